/*
 * Returns verification list rows for an accounting year as a DataTable. It picks a column list and
 * an extra filter according to the visa stage flag and hands both to
 * BaseSql.DAT.BaseAct.GetAllVisaDT, which runs the query. The stage flag is parsed as a number
 * first, and flags above 12 skip the query and yield null. Stages 2 and 3 overlay later-stage
 * values onto the base rows with nested IsNull, while stages 11 and 12 read payment rows instead.
 * Only the year, the built select and where text, and the stage flag reach the query call.
 */
using System.Data;

namespace DB.AdminVerify.DAT
{
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System.Data.SqlClient;

    public class AdminVerifyFun
    {
        public AdminVerifyFun()
        {
        }

        public static DataTable GetAdminVerifyListDT(int parAcmYear, int parAcmNo = 0
                                                , int parAcmNo1 = 0, int parOulYear = 0
                                                , string parPlanCode = null, string parOulCode = null, string parBgtSourceCode = null
                                                , string parAcvBizCode = null, string parAccKindCode = null, string parAcvMemo = null
                                                , double parAcvMoney = 0, string parAcvPrePayFlag = null, string parAcmWordNum = null
                                                , string parVisaStageFlag = "0"
                                                , string parSelectTxt = null     // 給表格欄位用.
                                                , string parWhereTxt = null      // Where 後面的條件.
                                                , string parOrderTxt = null      // Order By 後面的條件.
                                                , System.Data.SqlClient.SqlCommand parSqlCm = null
                                                , System.Data.SqlClient.SqlConnection parCn = null
            )
        {
            // Stays null when the stage is above 12, and that null is what the caller receives.
            DataTable aDt = null;
            // Both stay null for any stage that no case below matches, such as "1" or "5", and are
            // then passed to GetAllVisaDT as null.
            string aSelect = null, aWhere = null;

            // The guard compares numerically but the switch compares the original string. So "012"
            // passes the guard, matches no case, and runs the query with null select and where
            // text.
            if (Conversions.ToDouble(parVisaStageFlag) <= 12d)
            {
                switch (parVisaStageFlag)
                {
                    // Stage 0 reads only the base alias V. The numbering columns acmNo1 through
                    // acvSubNo1 are fixed to 0, acvPrePayflag shows 'V' when the flag is set and
                    // an empty string when it is null or '0', and no extra filter is added.
                    case "0":
                        aSelect = " SELECT Top 100 Percent \r\n                     V.acmYear, V.acmNo, V.acvNo, V.acvBgtYear                   , V.acvBgtMonth, V.acvPlanCode  \r\n                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind \r\n                  , V.acvBizCode, (Case When IsNull(V.acvPrePayFlag,'0')='0' Then  '' Else  'V' End ) As acvPrePayflag, V.acvMoney, V.acvMemo, IsNull(V.acmNoPrv, V.acmNo) As acmNoPrv  \r\n                  , V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag  \r\n                  , K.accKindName, BO.orgName, PN.plnPlanCode + '  ' + PN.plnPlanName As PlanName , O.oulOutlayCode + '  ' + O.oulOutlayName As OulName \r\n                  , BZ.bizName, BD.dptName \r\n                  , M.acmBgtUnitNo, M.acmWorkUnitNo, M.acmPassFlag  \r\n                  , M.acmMarkDate, M.acmWordNum, M.acmWorkUserNo, M.acmMemo, 0 As DoneFlag \r\n                  , 0 As acmNo1, 0 As acvNo1, 0 As acmNo2, 0 As acvNo2, 0 As acpPayYear, 0 As acpPayNo, 0 as acvSubNo, 0 As acpPayNo1, 0 As acvSubNo1  \r\n                   , V.acvPassMoney \r\n";
                        break;
                    // Stage 2 prefers the V1 value and falls back to V for the key, budget period,
                    // plan, prepay and pass money columns. For example, a row with V1.acmNo null
                    // and V.acmNo 7 reports acmNo 7. acmNo1 and acvNo1 come from V1, with 0 when
                    // missing.
                    case "2":
                        aSelect = " SELECT Top 100 Percent \r\n                    IsNull(V1.acmYear, V.acmYear) As acmYear, IsNull(V1.acmNo, V.acmNo) As acmNo, IsNull(V1.acvNo, V.acvNo) As acvNo, IsNull(V1.acvBgtYear, V.acvBgtYear) As acvBgtYear \r\n                  , IsNull(V1.acvBgtMonth, V.acvBgtMonth) As acvBgtMonth, IsNull(V1.acvPlanCode,  V.acvPlanCode) As acvPlanCode  \r\n                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind \r\n                  , V.acvBizCode, ( Case When IsNull(IsNull(V1.acvPrePayFlag, V.acvPrePayFlag),'0')='0' Then '' Else 'V' end ) as acvPrePayflag, V.acvMoney, V.acvMemo, IsNull(V.acmNoPrv, V.acmNo) As acmNoPrv  \r\n                  , V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag  \r\n                  , K.accKindName, BO.orgName, PN.plnPlanCode + '  ' + PN.plnPlanName As PlanName , O.oulOutlayCode + '  ' + O.oulOutlayName As OulName \r\n                  , BZ.bizName, BD.dptName \r\n                  , M.acmBgtUnitNo, M.acmWorkUnitNo, M.acmPassFlag  \r\n                  , M.acmMarkDate, M.acmWordNum, M.acmWorkUserNo, M.acmMemo, 0 As DoneFlag \r\n                  , IsNull(V1.acmNo1,0) as acmNo1, IsNull(V1.acvNo1, 0) As acvNo1, 0 As acmNo2, 0 As acvNo2, 0 As acpPayYear, 0 As acpPayNo, 0 as acvSubNo, 0 As acpPayNo1, 0 As acvSubNo1  \r\n                  , IsNull(V1.acvPassMoney, V.acvPassMoney) As acvPassMoney ";
                        // Keeps only rows that have a V1 match with a positive acmNo1, so base
                        // rows without a second-stage record drop out.
                        aWhere = " And IsNull(V1.acmNo1,0)>0 ";
                        break;
                    // Stage 3 chains three levels, V2 then V1 then V. With V2.acvNo null and
                    // V1.acvNo 3, the result is 3. The plan code still falls back only from V1 to
                    // V, and acmNo2 and acvNo2 come from V2 with 0 when missing.
                    case "3":
                        aSelect = " SELECT Top 100 Percent \r\n                    IsNull(IsNull(V2.acmYear, V1.acmYear), V.acmYear) As acmYear, IsNull(IsNull(V2.acmNo, V1.acmNo), V.acmNo) As acmNo  \r\n                  , IsNull(IsNull(V2.acvNo, V1.acvNo), V.acvNo) As acvNo, IsNull(IsNull(V2.acvBgtYear, V1.acvBgtYear), V.acvBgtYear) As acvBgtYear                   , IsNull(IsNull(V2.acvBgtMonth, V1.acvBgtMonth), V.acvBgtMonth) As acvBgtMonth, IsNull(V1.acvPlanCode,  V.acvPlanCode) As acvPlanCode  \r\n                  , V.acvOutlayYear, V.acvOutlayCode, V.acvBgtSourceCode, V.acvAccKind \r\n                  , V.acvBizCode, ( Case When IsNull(IsNull(IsNull(V2.acvPrePayFlag, V1.acvPrePayFlag), V.acvPrePayFlag),'0')='0' Then '' Else 'V' end ) as acvPrePayflag, V.acvMoney, V.acvMemo, IsNull(V.acmNoPrv, V.acmNo) As acmNoPrv  \r\n                  , V.inspect, V.acvPassAdjustMoney, V.acvNextYearFlag  \r\n                  , K.accKindName, BO.orgName, PN.plnPlanCode + '  ' + PN.plnPlanName As PlanName , O.oulOutlayCode + '  ' + O.oulOutlayName As OulName                   , BZ.bizName, BD.dptName \r\n                  , M.acmBgtUnitNo, M.acmWorkUnitNo, M.acmPassFlag  \r\n                  , M.acmMarkDate, M.acmWordNum, M.acmWorkUserNo, M.acmMemo, 0 As DoneFlag  \r\n                  , IsNull(IsNull(V2.acmNo1, V1.acmNo1),0) as acmNo1, IsNull(IsNull(V2.acvNo1, V1.acvNo1), 0) As acvNo1  \r\n                  , IsNull(V2.acmNo2, 0) As acmNo2, IsNull(V2.acvNo2,  0) As acvNo2, 0 As acpPayYear, 0 As acpPayNo, 0 as acvSubNo, 0 As acpPayNo1, 0 As acvSubNo1  ";
                        // Restricts the list to rows whose V2.acmNo2 is positive, so only records
                        // that reached the third stage are listed.
                        aWhere = " And IsNull(V2.acmNo2,0)>0 ";
                        break;
                    // Stage 11 lists payment rows from PV. The pass flag and memo come from P, and
                    // the unit numbers and mark date come from M1 when present, else from M. No
                    // budget year or month column is selected here.
                    case "11":
                        aSelect = " SELECT Top 100 Percent \r\n                    PV.acmYear, PV.acmNo, PV.acvNo  \r\n                  , PV.acvPlanCode  \r\n                  , PV.acvOutlayYear, PV.acvOutlayCode, PV.acvBgtSourceCode, PV.acvAccKind \r\n                  , PV.acvBizCode, ( Case When IsNull(PV.acvPrePayFlag,'0')='0' Then '' Else 'V' end ) as acvPrePayflag  \r\n                  , PV.acvMoney, PV.acvMemo, IsNull(PV.acmNoPrv, PV.acmNo) As acmNoPrv  \r\n                  , PV.inspect, PV.acvPassAdjustMoney   \r\n                  , K.accKindName, BO.orgName, PN.plnPlanCode + '  ' + PN.plnPlanName As PlanName , O.oulOutlayCode + '  ' + O.oulOutlayName As OulName                   , BZ.bizName, BD.dptName \r\n                  , IsNull(M1.acmBgtUnitNo, M.acmBgtUnitNo) As acmBgtUnitNo , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo , P.acpPassFlag As acmPassFlag  \r\n                  , IsNull(M1.acmMarkDate, M.acmMarkDate) As acmMarkDate, M.acmWordNum, M.acmWorkUserNo, P.acpMemo As acmMemo, 0 As DoneFlag  \r\n                  , PV.acmNo1, PV.acvNo1  \r\n                  , PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, 0 As acpPayNo1, 0 As acvSubNo1  ";
                        // Requires a positive PV.acpPayNo, dropping rows that have no payment
                        // number.
                        aWhere = " And IsNull(PV.acpPayNo,0)>0 ";
                        break;
                    // Stage 12 reads PV1 and falls back to PV for plan, outlay, budget source and
                    // account kind, taking the pass flag from P1. It is the only stage whose
                    // acpPayNo1 and acvSubNo1 come from data rather than a constant 0.
                    case "12":
                        aSelect = " SELECT Top 100 Percent \r\n                    PV1.acmYear, PV1.acmNo, PV1.acvNo  \r\n                  , IsNull(PV1.acvPlanCode,  PV.acvPlanCode) As  acvPlanCode \r\n                  , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear  \r\n                  , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode  \r\n                  , IsNull(PV1.acvBgtSourceCode, PV.acvBgtSourceCode) As acvBgtSourceCode  \r\n                  , IsNull(PV1.acvAccKind, PV.acvAccKind) As acvAccKind \r\n                  , PV1.acvBizCode, ( Case When IsNull(PV1.acvPrePayFlag,'0')='0' Then '' Else 'V' end ) as acvPrePayflag  \r\n                  , PV1.acvMoney, PV1.acvMemo, IsNull(PV1.acmNoPrv, PV1.acmNo) As acmNoPrv  \r\n                  , PV1.inspect, PV1.acvPassAdjustMoney   \r\n                  , K.accKindName, BO.orgName, PN.plnPlanCode + '  ' + PN.plnPlanName As PlanName , O.oulOutlayCode + '  ' + O.oulOutlayName As OulName                   , BZ.bizName, BD.dptName \r\n                  , M.acmBgtUnitNo, M.acmWorkUnitNo, P1.acpPassFlag As acmPassFlag  \r\n                  , IsNull(M1.acmMarkDate, M.acmMarkDate) As acmMarkDate , M.acmWordNum, M.acmWorkUserNo, IsNull(P.acpMemo, M.acmMemo) As acmMemo, 0 As DoneFlag  \r\n                  , PV1.acmNo1, PV1.acvNo1  \r\n                  , PV1.acmNo2, PV1.acvNo2, PV1.acpPayYear, PV1.acpPayNo, PV1.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo1  ";
                        // Requires a positive PV1.acpPayNo.
                        aWhere = " And IsNull(PV1.acpPayNo,0)>0 ";
                        break;
                }

                // The select text names aliases (V, V1, V2, PV, PV1, M, M1, P, P1, K, BO, PN, O,
                // BZ, BD) that are not declared here. The query GetAllVisaDT assembles must
                // therefore declare each one for the chosen stage, or the database rejects the
                // statement.
                aDt = BaseSql.DAT.BaseAct.GetAllVisaDT(parAcmYear
                                    , parSelectTxt: aSelect, parWhereTxt: aWhere
                                    , parVisaStageFlag: parVisaStageFlag
                                    );
            }

            return aDt;
        }
    }
}
