/*
 * Builds and runs SQL Server queries over payable voucher tables and writes exchange numbers back
 * to them. GetSelectSql produces one SELECT that unions visa rows from actPayVisa (joined to
 * actPay) with transfer rows from actPayVisa1 (joined to actPay1) and then adds lookups for main,
 * plan, outlay and department. The GetSelectDT overloads run that SELECT as a full table, as one
 * page read through a global temp table, or on a connection and transaction the caller passes in.
 * The Batch* methods copy make and pass codes and dates from the per-year Y{year}_AccMain and
 * Y{year}_AccExch tables into rows whose exchange columns are still empty. The UpdateAcvExch*
 * methods write caller-supplied values into one row, inside the caller's transaction.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using MyExtensionsTools;
using MyDBTools.DBBaseTool;
using MyDBTools;

namespace DB.CymeRa.DAT
{
    /// <summary>
    /// actPayData
    /// 應付憑單，主檔
    /// </summary>
    public class actPayData
    {

        #region "GetSelectDT & GetSelectSql"

        /// <summary>
        /// 得到符合條件的 DataTable
        /// </summary>
        /// <param name="parWhereTxt"> Where 條件</param>
        /// <param name="parOrderTxt">OrderBy 條件</param>
        /// <param name="parParams">查詢時 Where 條件是否用參數的方式處理</param>
        /// <returns></returns>
        public static DataTable GetSelectDT(string parWhereTxt, string parOrderTxt, ParameterCollection parParams)
        {
            DataTable tMyDataTable = null;
            SqlConnection tSqlCn = null;
            SqlTransaction tSqlTrans = null;

            // Both references start as null and are passed by ref, so whatever the shared overload
            // and DBSQLTool put in them stays in these locals and is not handed back to the
            // caller.
            tMyDataTable = GetSelectDT(parWhereTxt, parOrderTxt, parParams, ref tSqlCn, ref tSqlTrans);

            return tMyDataTable;
        }

        /// <summary>
        /// [分頁功能]得到符合條件的 DataTable
        /// </summary>
        /// <param name="parBDataNo">開始列數</param>
        /// <param name="parEDataNo">結束列數</param>
        /// <param name="parWhereTxt">Where查詢字串</param>
        /// <param name="parOrderTxt">Order字串</param>
        /// <param name="parDataQty">總資料數(OUTPUT)</param>
        /// <param name="parParams">參數</param>
        /// <returns></returns>
        public static DataTable GetSelectDT(int parBDataNo, int parEDataNo, string parWhereTxt, string parOrderTxt, ref int parDataQty, ParameterCollection parParams)
        {
            DataTable tMyDataTable = null;
            SqlConnection tSqlCn = null;
            SqlTransaction tSqlTrans = null;

            //檢查連線
            bool tIsOK = false;
            // The connection and transaction set up here are passed by ref to the temp-table
            // creation, the count and the page query below, so all three run on the same session.
            tIsOK = DBSQLTool.CheckConnection(ref tSqlCn, ref tSqlTrans);

            //資料庫
            string tSql = GetSelectSql(parWhereTxt, parOrderTxt);
            // tSql already holds the full statement, ORDER BY included. GetSqlTempDTName receives
            // it with the "##MyTempDT" prefix, the order text and the parameters by ref, and
            // returns the name of the temp table that the count and the page query read from.
            // parDataQty is the Count(*) of that whole table, not of the page.
            string tTempDTName = "";

            //取得暫時存放資料用的temp dt名稱
            tTempDTName = DBCreateTempDT.GetSqlTempDTName(tSql, "##MyTempDT", true, parOrderTxt, ref parParams, ref tSqlCn, ref tSqlTrans);

            //取得資料總數
            parDataQty = DBSQLTool.GetDBVal(" Select Count(*) From " + tTempDTName, null, ref tSqlCn, ref tSqlTrans).ToString().ToMyInteger();

            //拼sql
            tSql = " Select * From " + tTempDTName + " Where DataNo >=@parBDataNo And DataNo <=@parEDataNo ";
            // The page query keeps rows whose DataNo lies between the two bounds, both ends
            // included, so the temp table must carry a DataNo column. For example, bounds 11 and
            // 20 return at most ten rows. The caller's order text is applied again because the
            // temp table gives no order on its own.
            tSql += " Order By ";
            // With no order text, ORDER BY 1 sorts by the first selected column.
            if (string.IsNullOrEmpty(parOrderTxt)) tSql += " 1 ";
            else tSql += parOrderTxt;

            //參數
            ParameterCollection tParams = new ParameterCollection();
            // The bounds go in as SmallInt parameters, so page numbers above 32767 cannot be
            // passed this way.
            tParams.Add(DBSQLTool.GetSqlParameter("@parBDataNo", parBDataNo, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parEDataNo", parEDataNo, SqlDbType.SmallInt));

            //執行
            tMyDataTable = DBSQLTool.GetDBTable(tSql, tParams, ref tSqlCn, ref tSqlTrans);

            // Only the requested page is returned. The total row count reaches the caller through
            // parDataQty.
            return tMyDataTable;
        }

        /// <summary>
        /// 給其他BL呼叫的 得到符合條件的 DataTable (可以塞之前連線的connection和transaction)
        /// </summary>
        public static DataTable GetSelectDT(string parWhereTxt, string parOrderTxt, ParameterCollection parParams
                                            , ref SqlConnection parSqlCn, ref SqlTransaction parSqlTrans)
        {
            DataTable tMyDataTable = null;
            // parWhereTxt is pasted into the statement as raw text. Any @names it uses must have
            // matching entries in parParams.
            string tSql = GetSelectSql(parWhereTxt, parOrderTxt);

            // Wrapping the statement as derived table "data" is allowed only because the inner
            // SELECT uses Top 100 Percent. SQL Server rejects an ORDER BY inside a derived table
            // that has no TOP.
            tSql = "Select * from ( " + tSql + " ) as data";
            // Runs on the caller's connection and transaction, passed by ref, so the read can take
            // part in work the caller already started.
            tMyDataTable = DBSQLTool.GetDBTable(tSql, parParams, ref parSqlCn, ref parSqlTrans);

            return tMyDataTable;
        }

        //組dt所需sql
        private static string GetSelectSql(string parWhereTxt, string parOrderTxt)
        {
            // Builds the text line by line. The outer SELECT reads derived table DS, which is the
            // Union All of the visa branch and the transfer branch, and then left-joins lookup
            // tables.
            StringBuilder tStrBuilder = new StringBuilder();

            tStrBuilder.AppendLine("");
            // Top 100 Percent is what allows the ORDER BY appended at the end to stay legal when
            // this text is used as a derived table.
            tStrBuilder.AppendLine("Select Top 100 Percent");
            // Takes the first non-null of acmTopWordNum, acmSourWordNum and acmWordNum. For
            // example, a main row with only acmWordNum set shows that value.
            tStrBuilder.AppendLine("      IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum"); // '來文文號：有來文日期則顯示來文文號，若無則顯示自行填寫文號
            tStrBuilder.AppendLine("      , WD.dptName As WorkDepName"); // '機關單位：使用者設定、作業單位
            tStrBuilder.AppendLine("      , PN.plnPlanName As PlanName"); // '綱節科目名
            tStrBuilder.AppendLine("      , O.oulOutlayName As OulName"); // '業務科目名
            // A work unit from actMain1 wins over the one from actMain, and '' is used when both
            // are null, so this column is never null. The same expression drives the department
            // join below.
            tStrBuilder.AppendLine("      , IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), '') As acmWorkUnitNo");
            // The user number and mark date also prefer the actMain1 row, which exists only when
            // DS.acmNo1 matches one.
            tStrBuilder.AppendLine("      , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo"); // '經辦人員：付款內容之經辦人員
            tStrBuilder.AppendLine("      , IsNull(M1.acmMarkDate, M.acmMarkDate) As acmMarkDate"); // '應付憑單日期
            tStrBuilder.AppendLine("      , DS.acvAccKind, DS.acvBgtSourceCode, DS.acvBgtDepCode");
            tStrBuilder.AppendLine("      , DS.acvOutlayYear, DS.acvPlanCode, DS.acvOutlayCode");
            tStrBuilder.AppendLine("      , DS.acvPlanCodePN, DS.acvOutlayCodePN");
            tStrBuilder.AppendLine("      , DS.acvPrePayFlag");
            // acvMoney is non-zero only for visa-branch rows, and acvOffSetMoney only for
            // transfer-branch rows. acvAdjustMoney is always 0 in the visa branch.
            tStrBuilder.AppendLine("      , DS.acvMoney, DS.acvOffSetMoney, DS.acvAdjustMoney");
            // Uses the line memo and falls back to the header memo when the line has none.
            tStrBuilder.AppendLine("      , IsNull(DS.acvMemo, DS.acpMemo) As acvMemo"); // '摘要
            tStrBuilder.AppendLine("      , DS.acmYear");
            tStrBuilder.AppendLine("      , DS.acmNo, DS.acvNo");
            tStrBuilder.AppendLine("      , DS.acmNo1, DS.acvNo1");
            tStrBuilder.AppendLine("      , DS.acmNo2, DS.acvNo2");
            tStrBuilder.AppendLine("      , DS.acpPayYear, DS.acpPayNo, DS.acvSubNo");
            tStrBuilder.AppendLine("      , DS.acpPayYear1, DS.acpPayNo1, DS.acvSubNo1");
            tStrBuilder.AppendLine("      , DS.acmNoPrv, DS.acpPayNoPrv");
            tStrBuilder.AppendLine("      , DS.acvExchNo, DS.acvExchMakeDate, DS.acvExchPassDate");
            tStrBuilder.AppendLine("      , DS.acvExchNo1, DS.acvExchMakeDate1, DS.acvExchPassDate1");
            tStrBuilder.AppendLine("      , DS.acpPayName, DS.acpMarkDate, DS.acpGroupNo");
            tStrBuilder.AppendLine("      , DS.acmDate "); // '傳票日期
            // DS is the Union All below. Both branches must list their columns in the same order
            // and number, because Union All pairs columns by position, not by name.
            tStrBuilder.AppendLine("From (");
            
            //================應付
            tStrBuilder.AppendLine("      Select ");
            // Visa branch: one row per actPayVisa line joined to its actPay header.
            tStrBuilder.AppendLine("          PV.acmYear");
            tStrBuilder.AppendLine("          , PV.acmNo, PV.acvNo");
            tStrBuilder.AppendLine("          , PV.acmNo1, PV.acvNo1");
            tStrBuilder.AppendLine("          , PV.acmNo2, PV.acvNo2");
            tStrBuilder.AppendLine("          , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo");
            // The transfer-only columns are filled with 0 here so that the column positions line
            // up with the transfer branch.
            tStrBuilder.AppendLine("          , 0 As acpPayYear1, 0 As acpPayNo1, 0 As acvSubNo1");
            tStrBuilder.AppendLine("          , PV.acmNoPrv, PV.acpPayNoPrv");
            tStrBuilder.AppendLine("          , PV.acvAccKind, PV.acvBgtSourceCode, PV.acvBgtDepCode");
            tStrBuilder.AppendLine("          , PV.acvOutlayYear, PV.acvPlanCode, PV.acvOutlayCode");
            tStrBuilder.AppendLine("          , PV.acvPlanCodePN, PV.acvOutlayCodePN");
            // A null prepay flag is reported as '0'.
            tStrBuilder.AppendLine("          , IsNull(PV.acvPrePayFlag, '0') As acvPrePayFlag");
            tStrBuilder.AppendLine("          , PV.acvMoney, 0 As acvOffSetMoney, 0 As acvAdjustMoney");
            tStrBuilder.AppendLine("          , PV.acvExchNo, PV.acvExchMakeDate, PV.acvExchPassDate");
            // The second set of exchange columns exists only on actPayVisa1, so this branch
            // supplies Nulls in their place.
            tStrBuilder.AppendLine("          , Null As acvExchNo1, Null As acvExchMakeDate1, Null As acvExchPassDate1");
            tStrBuilder.AppendLine("          , PV.acvMemo, P.acpMemo");
            tStrBuilder.AppendLine("          , P.acpMarkDate, P.acpPayName, P.acpGroupNo ");
            tStrBuilder.AppendLine("          , P.acmDate ");
            tStrBuilder.AppendLine("      From actPay P ");
            // The header is matched on acmNoPrv when the line has one, and on acmNo otherwise.
            tStrBuilder.AppendLine("      \tJoin actPayVisa PV On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo)");
            tStrBuilder.AppendLine("      \t\tAnd P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo");
            // Lines with zero or null money are left out of the result.
            tStrBuilder.AppendLine("      Where IsNull(PV.acvMoney,0) <>0 ");

            // Union All keeps duplicate rows and does not sort them.
            tStrBuilder.AppendLine("      Union All");
            //================轉帳
            tStrBuilder.AppendLine("      Select ");
            // Transfer branch: one row per actPayVisa1 line joined to its actPay1 header.
            tStrBuilder.AppendLine("          PV1.acmYear");
            tStrBuilder.AppendLine("          , PV1.acmNo, PV1.acvNo");
            tStrBuilder.AppendLine("          , PV1.acmNo1, PV1.acvNo1");
            tStrBuilder.AppendLine("          , PV1.acmNo2, PV1.acvNo2");
            tStrBuilder.AppendLine("          , PV1.acpPayYear, PV1.acpPayNo, PV1.acvSubNo");
            tStrBuilder.AppendLine("          , PV1.acpPayYear1, PV1.acpPayNo1, PV1.acvSubNo1");
            tStrBuilder.AppendLine("          , PV1.acmNoPrv, PV1.acpPayNoPrv");
            // Each budget and code column uses the actPayVisa1 value and falls back to the
            // matching actPayVisa line when that value is null. The left join leaves these columns
            // null when no such line exists.
            tStrBuilder.AppendLine("          , IsNull(PV1.acvAccKind, PV.acvAccKind) As acvAccKind");
            tStrBuilder.AppendLine("          , IsNull(PV1.acvBgtSourceCode, PV.acvBgtSourceCode) As acvBgtSourceCode");
            tStrBuilder.AppendLine("          , IsNull(PV1.acvBgtDepCode, PV.acvBgtDepCode) As acvBgtDepCode");
            tStrBuilder.AppendLine("          , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear");
            tStrBuilder.AppendLine("          , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode");
            tStrBuilder.AppendLine("          , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode");
            tStrBuilder.AppendLine("          , IsNull(PV1.acvPlanCodePN, PV.acvPlanCodePN) As acvPlanCodePN");
            tStrBuilder.AppendLine("          , IsNull(PV1.acvOutlayCodePN, PV.acvOutlayCodePN) As acvOutlayCodePN");
            // Transfer rows always report the prepay flag as '0'.
            tStrBuilder.AppendLine("          , '0' As acvPrePayFlag");
            // The transfer line's money is reported as the offset amount, and acvMoney is set to 0
            // so the two branches' amounts stay in separate columns.
            tStrBuilder.AppendLine("          , 0 As acvMoney, PV1.acvMoney As acvOffSetMoney, PV1.acvAdjustMoney");
            tStrBuilder.AppendLine("          , PV1.acvExchNo, PV1.acvExchMakeDate, PV1.acvExchPassDate");
            tStrBuilder.AppendLine("          , PV1.acvExchNo1, PV1.acvExchMakeDate1, PV1.acvExchPassDate1");
            tStrBuilder.AppendLine("          , PV1.acvMemo, P1.acpMemo");
            tStrBuilder.AppendLine("          , P1.acpMarkDate, P1.acpPayName, P1.acpGroupNo");
            tStrBuilder.AppendLine("          , P1.acmDate ");
            tStrBuilder.AppendLine("      From actPay1 P1 ");
            tStrBuilder.AppendLine("      \tJoin actPayVisa1 PV1 On P1.acmYear=PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo)");
            tStrBuilder.AppendLine("      \t\tAnd P1.acpPayYear=PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo");
            // Unlike the visa branch, the header must also match on acpPayYear1 and acpPayNo1.
            tStrBuilder.AppendLine("      \t\tAnd P1.acpPayYear1=PV1.acpPayYear1 And P1.acpPayNo1=PV1.acpPayNo1");
            // The original visa line is matched on the full key of year, the three main and visa
            // number pairs, pay year, pay number and sub number.
            tStrBuilder.AppendLine("      \tLeft Join actPayVisa PV On PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo");
            tStrBuilder.AppendLine("      \t\tAnd PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1");
            tStrBuilder.AppendLine("      \t\tAnd PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2");
            tStrBuilder.AppendLine("      \t\tAnd PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo");
            // A transfer row is kept when either its money or its adjustment is non-zero.
            tStrBuilder.AppendLine("      Where (IsNull(PV1.acvMoney,0) <>0 Or IsNull(PV1.acvAdjustMoney,0)<>0)");
            tStrBuilder.AppendLine("  ) DS");
            
            // All lookups are left joins, so a DS row is kept even when no main, plan, outlay or
            // department row matches.
            tStrBuilder.AppendLine("\t    Left Join actMain M On M.acmYear=DS.acmYear And M.acmNo=DS.acmNo");            
            tStrBuilder.AppendLine("\t    Left Join actMain1 M1 On M1.acmYear=DS.acmYear And M1.acmNo=DS.acmNo And M1.acmNo1=DS.acmNo1");
            tStrBuilder.AppendLine("\t    Left Join actMain2 M2 On M2.acmYear=DS.acmYear And M2.acmNo=DS.acmNo And M2.acmNo1=DS.acmNo1 And M2.acmNo2=DS.acmNo2");
            // Plan and outlay names are looked up by code version, which is the outlay year, plus
            // the code.
            tStrBuilder.AppendLine("\t    Left Join codPlanCode PN On PN.codCodeVer = DS.acvOutlayYear And PN.plnPlanCode = DS.acvPlanCode    ");
            tStrBuilder.AppendLine("\t    Left Join codOutlayCode O On O.codCodeVer = DS.acvOutlayYear And O.oulOutlayCode = DS.acvOutlayCode");
            // Uses the same non-null work-unit expression as the acmWorkUnitNo column, so the
            // department name matches the unit shown.
            tStrBuilder.AppendLine("\t    Left Join codDepartName WD On WD.dptCode = IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), '')");
            // Where 1=1 lets parWhereTxt be appended as-is. It must therefore start with And or
            // Or.
            tStrBuilder.AppendLine("Where 1=1 ");

            // Without a where text, the result holds every row of the union.
            if (!string.IsNullOrEmpty(parWhereTxt)) tStrBuilder.AppendLine(parWhereTxt);

            tStrBuilder.AppendLine(" Order By ");
            // Without order text, the result is sorted by ordinal 1, the acmWordNum column.
            if (!string.IsNullOrEmpty(parOrderTxt)) tStrBuilder.AppendLine(parOrderTxt);
            else tStrBuilder.AppendLine(" 1 ");            

            return tStrBuilder.ToString();
        }
        #endregion
        #region "BatchUpdateAcvExchNo"
        /// <summary>
        /// 批次更新沖轉字號(簽證資料產製需要)
        /// </summary>
        /// <param name="parAcmYear"></param>
        public static void BatchUpdateAcvExchNo(int parAcmYear)
        {
            // Fills the make number and make date first, then the pass number and pass date. Each
            // step runs as its own DBSQLTool.GetDBExec call.
            BatchUpdateAcvExchMakeNo(parAcmYear);
            BatchUpdateAcvExchPassNo(parAcmYear);
        }
        
        /// <summary>
        /// 批次更新沖轉字號_轉帳起票
        /// </summary>
        /// <param name="parAcmYear"></param>
        public static void BatchUpdateAcvExchMakeNo(int parAcmYear)
        {
            StringBuilder tStrBuilder = new StringBuilder();
            // NullIF stores NULL in place of the fixed spaces-and-slashes text that stands for an
            // empty date in F_MakeDate.
            tStrBuilder.AppendLine("  Update actPayVisa Set acvExchNo= AM.F_MakeCode, acvExchMakeDate=NullIF(AM.F_MakeDate, '    /  /  ') ");
            tStrBuilder.AppendLine("    From actPayVisa PV ");
            tStrBuilder.AppendLine("    Left Join   ");
            tStrBuilder.AppendLine("     ( ");
            // The year is concatenated into the table names. For example, parAcmYear 100 reads
            // Y100_AccMain and Y100_AccExch.
            tStrBuilder.AppendLine("         Y" + parAcmYear + "_AccMain AM  ");
            tStrBuilder.AppendLine("              Join Y" + parAcmYear + "_AccExch AE ON AM.F_VouKind = AE.F_VouKind AND AM.PK_MainNo = AE.PFK_MainNo  ");
            // An exchange detail matches a visa line when its abated voucher kind is 1 and its
            // abated main and detail numbers equal the line's FK_VisaNo and FK_DetailNo.
            tStrBuilder.AppendLine("      )   On  (AE.F_AbatedVouKind = 1) AND (AE.F_AbatedMainNo =  PV.FK_VisaNo) And (AE.F_AbatedDetailNo = PV.FK_DetailNo ) ");

            // Only lines of the given year whose acvExchNo is still null or empty are updated, so
            // running the method again leaves numbers already filled untouched.
            tStrBuilder.AppendLine(" Where acmYear=@parAcmYear And IsNull(acvExchNo,'')='' ");
            // Requiring a non-empty F_MakeCode drops lines with no exchange match, so the left
            // join acts like an inner join here.
            tStrBuilder.AppendLine("      And IsNull(AM.F_MakeCode,'')<>''");
            // Lines whose pay year differs from their main year are skipped.
            tStrBuilder.AppendLine("      And acpPayYear=acmYear");            
            
            ParameterCollection tParams = new ParameterCollection();
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt));
            // Passes no connection or transaction, unlike the single-row updates further down.
            DBSQLTool.GetDBExec(tStrBuilder.ToString(), tParams);
        }

        /// <summary>
        /// 批次更新沖轉字號_轉帳沖轉登帳
        /// </summary>
        /// <param name="parAcmYear"></param>
        public static void BatchUpdateAcvExchPassNo(int parAcmYear)
        {
            StringBuilder tStrBuilder = new StringBuilder();
            // Same statement as the make variant, but it copies F_PassCode and F_PassDate into
            // acvExchPassNo and acvExchPassDate.
            tStrBuilder.AppendLine("  Update actPayVisa Set acvExchPassNo= AM.F_PassCode, acvExchPassDate=NullIF(AM.F_PassDate, '    /  /  ')");
            tStrBuilder.AppendLine("    From actPayVisa PV ");
            tStrBuilder.AppendLine("    Left Join   ");
            tStrBuilder.AppendLine("     ( ");
            tStrBuilder.AppendLine("         Y" + parAcmYear + "_AccMain AM  ");
            tStrBuilder.AppendLine("              Join Y" + parAcmYear + "_AccExch AE ON AM.F_VouKind = AE.F_VouKind AND AM.PK_MainNo = AE.PFK_MainNo  ");
            tStrBuilder.AppendLine("      )   On  (AE.F_AbatedVouKind = 1) AND (AE.F_AbatedMainNo =  PV.FK_VisaNo) And (AE.F_AbatedDetailNo = PV.FK_DetailNo ) ");

            // Skips lines that already have a pass number. This is checked independently of the
            // make number.
            tStrBuilder.AppendLine(" Where acmYear=@parAcmYear And IsNull(acvExchPassNo,'')='' ");
            // Lines are updated only when the matched voucher has a non-empty pass code.
            tStrBuilder.AppendLine("      And IsNull(AM.F_PassCode,'')<>''");
            tStrBuilder.AppendLine("      And acpPayYear=acmYear");            
            
            ParameterCollection tParams = new ParameterCollection();
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt));
            DBSQLTool.GetDBExec(tStrBuilder.ToString(), tParams);
        }

        /// <summary>
        /// 更新沖轉字號_不分起票登帳
        /// </summary>
        /// <param name="parAcmYear"></param>
        /// <param name="parAcmNo"></param>
        /// <param name="parAcvNo"></param>
        /// <param name="parAcmNo1"></param>
        /// <param name="parAcvNo1"></param>
        /// <param name="parAcmNo2"></param>
        /// <param name="parAcvNo2"></param>
        /// <param name="parAcpPayYear"></param>
        /// <param name="parAcpPayNo"></param>
        /// <param name="parAcvSubNo"></param>
        /// <param name="parAcpPayNo1"></param>
        /// <param name="parAcvSubNo1"></param>
        /// <param name="parAcvExchNo"></param>
        /// <param name="parAcvExchMakeDate"></param>
        /// <param name="parAcvExchNo1"></param>
        /// <param name="parAcvExchMakeDate1"></param>
        /// <param name="parSqlCn"></param>
        /// <param name="parSqlTrans"></param>
        public static void UpdateAcvExchNo(int parAcmYear, int parAcmNo, int parAcvNo, int parAcmNo1, int parAcvNo1, int parAcmNo2, int parAcvNo2
                               , int parAcpPayYear, int parAcpPayNo, int parAcvSubNo, int parAcpPayNo1, int parAcvSubNo1
                               , string parAcvExchNo, string parAcvExchMakeDate, string parAcvExchNo1, string parAcvExchMakeDate1
                               , SqlConnection parSqlCn, SqlTransaction parSqlTrans)
        {
            // Both calls receive the same four strings, so the pass number and pass date are
            // written with the values given for the make number and make date.
            UpdateAcvExchMakeNo(parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2
                               , parAcpPayYear, parAcpPayNo, parAcvSubNo, parAcpPayNo1, parAcvSubNo1
                               , parAcvExchNo, parAcvExchMakeDate, parAcvExchNo1, parAcvExchMakeDate1, parSqlCn, parSqlTrans);
            UpdateAcvExchPassNo(parAcmYear, parAcmNo, parAcvNo, parAcmNo1, parAcvNo1, parAcmNo2, parAcvNo2
                               , parAcpPayYear, parAcpPayNo, parAcvSubNo, parAcpPayNo1, parAcvSubNo1
                               , parAcvExchNo, parAcvExchMakeDate, parAcvExchNo1, parAcvExchMakeDate1, parSqlCn, parSqlTrans);
        }
        
        /// <summary>
        /// 更新沖轉字號(轉帳起票)_不分起票登帳
        /// </summary>
        /// <param name="parAcmYear"></param>
        /// <param name="parAcmNo"></param>
        /// <param name="parAcvNo"></param>
        /// <param name="parAcmNo1"></param>
        /// <param name="parAcvNo1"></param>
        /// <param name="parAcmNo2"></param>
        /// <param name="parAcvNo2"></param>
        /// <param name="parAcpPayYear"></param>
        /// <param name="parAcpPayNo"></param>
        /// <param name="parAcvSubNo"></param>
        /// <param name="parAcpPayNo1"></param>
        /// <param name="parAcvSubNo1"></param>
        /// <param name="parAcvExchNo"></param>
        /// <param name="parAcvExchMakeDate"></param>
        /// <param name="parAcvExchNo1"></param>
        /// <param name="parAcvExchMakeDate1"></param>
        /// <param name="parSqlCn"></param>
        /// <param name="parSqlTrans"></param>
        public static void UpdateAcvExchMakeNo(int parAcmYear, int parAcmNo, int parAcvNo, int parAcmNo1, int parAcvNo1, int parAcmNo2, int parAcvNo2
                               , int parAcpPayYear, int parAcpPayNo, int parAcvSubNo, int parAcpPayNo1, int parAcvSubNo1
                               , string parAcvExchNo, string parAcvExchMakeDate, string parAcvExchNo1, string parAcvExchMakeDate1
                               , SqlConnection parSqlCn, SqlTransaction parSqlTrans)
        {
            string tSql = null;

            // A positive parAcpPayNo1 selects the actPayVisa1 row and both sets of columns. For
            // example, 3 updates actPayVisa1, while 0 or a negative value updates only the first
            // set on actPayVisa.
            if (parAcpPayNo1 > 0)
            {
                // The actPayVisa1 row is located by the full key, including acpPayNo1 and
                // acvSubNo1.
                tSql = @" Update actPayVisa1 Set acvExchNo=@parAcvExchNo, acvExchMakeDate=@parAcvExchMakeDate
                                            , acvExchNo1=@parAcvExchNo1, acvExchMakeDate1=@parAcvExchMakeDate1
                                Where acmYear=@parAcmYear And acmNo=@parAcmNo And acvNo=@parAcvNo
                                    And acmNo1=@parAcmNo1 And acvNo1=@parAcvNo1
                                    And acmNo2=@parAcmNo2 And acvNo2=@parAcvNo2
                                    And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo And acvSubNo=@parAcvSubNo
                                    And acpPayNo1=@parAcpPayNo1 And acvSubNo1=@parAcvSubNo1 
                            ";
            }
            else
            {
                // The actPayVisa branch also requires acpPayYear to equal acmYear, as in the batch
                // updates.
                tSql = @" Update actPayVisa Set acvExchNo=@parAcvExchNo, acvExchMakeDate=@parAcvExchMakeDate
                            Where acmYear=@parAcmYear And acmNo=@parAcmNo And acvNo=@parAcvNo
                                    And acmNo1=@parAcmNo1 And acvNo1=@parAcvNo1
                                    And acmNo2=@parAcmNo2 And acvNo2=@parAcvNo2
                                    And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo And acvSubNo=@parAcvSubNo
                                    And acpPayYear=acmYear
                           ";
            }

            ParameterCollection tParams = new ParameterCollection();
            // Every parameter is added in both branches. The actPayVisa statement simply does not
            // reference the transfer-only ones.
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo", parAcvNo, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo1", parAcmNo1, SqlDbType.Int));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo1", parAcvNo1, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo2", parAcmNo2, SqlDbType.Int));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo2", parAcvNo2, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo", parAcpPayNo, SqlDbType.Int));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvSubNo", parAcvSubNo, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo1", parAcpPayNo1, SqlDbType.Int));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvSubNo1", parAcvSubNo1, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvExchNo", parAcvExchNo, SqlDbType.VarChar));
            // An empty or null date is written as NULL. Any other value is converted with
            // ToMyWesternDate and sent as VarChar.
            if (string.IsNullOrEmpty(parAcvExchMakeDate)) tParams.Add(DBSQLTool.GetSqlParameter("@parAcvExchMakeDate", DBNull.Value, SqlDbType.VarChar));
            else tParams.Add(DBSQLTool.GetSqlParameter("@parAcvExchMakeDate", parAcvExchMakeDate.ToMyWesternDate(), SqlDbType.VarChar));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvExchNo1", parAcvExchNo1, SqlDbType.VarChar));
            // The second date follows the same rule. It only has an effect in the actPayVisa1
            // branch.
            if (string.IsNullOrEmpty(parAcvExchMakeDate1)) tParams.Add(DBSQLTool.GetSqlParameter("@parAcvExchMakeDate1", DBNull.Value, SqlDbType.VarChar));
            else tParams.Add(DBSQLTool.GetSqlParameter("@parAcvExchMakeDate1", parAcvExchMakeDate1.ToMyWesternDate(), SqlDbType.VarChar));

            // Runs on the caller's connection and transaction, so committing or rolling back is
            // left to the caller. The value GetDBVal returns is ignored.
            DBSQLTool.GetDBVal(tSql, tParams, ref parSqlCn, ref parSqlTrans);
        }
             
        /// <summary>
        /// 更新沖轉字號(轉帳沖轉登帳)_不分起票登帳
        /// </summary>
        /// <param name="parAcmYear"></param>
        /// <param name="parAcmNo"></param>
        /// <param name="parAcvNo"></param>
        /// <param name="parAcmNo1"></param>
        /// <param name="parAcvNo1"></param>
        /// <param name="parAcmNo2"></param>
        /// <param name="parAcvNo2"></param>
        /// <param name="parAcpPayYear"></param>
        /// <param name="parAcpPayNo"></param>
        /// <param name="parAcvSubNo"></param>
        /// <param name="parAcpPayNo1"></param>
        /// <param name="parAcvSubNo1"></param>
        /// <param name="parAcvExchPassNo"></param>
        /// <param name="parAcvExchPassDate"></param>
        /// <param name="parAcvExchPassNo1"></param>
        /// <param name="parAcvExchPassDate1"></param>
        /// <param name="parSqlCn"></param>
        /// <param name="parSqlTrans"></param>
        public static void UpdateAcvExchPassNo(int parAcmYear, int parAcmNo, int parAcvNo, int parAcmNo1, int parAcvNo1, int parAcmNo2, int parAcvNo2
                               , int parAcpPayYear, int parAcpPayNo, int parAcvSubNo, int parAcpPayNo1, int parAcvSubNo1
                               , string parAcvExchPassNo, string parAcvExchPassDate, string parAcvExchPassNo1, string parAcvExchPassDate1
                               , SqlConnection parSqlCn, SqlTransaction parSqlTrans)
        {
            string tSql = null;

            // The same branching as in UpdateAcvExchMakeNo: a positive parAcpPayNo1 targets
            // actPayVisa1, anything else targets actPayVisa.
            if (parAcpPayNo1 > 0)
            {
                // Writes both sets of pass number and pass date on the actPayVisa1 row that
                // matches every key part.
                tSql = @" Update actPayVisa1 Set acvExchPassNo=@parAcvExchPassNo, acvExchPassDate=@parAcvExchPassDate
                                            , acvExchPassNo1=@parAcvExchPassNo1, acvExchPassDate1=@parAcvExchPassDate1
                                Where acmYear=@parAcmYear And acmNo=@parAcmNo And acvNo=@parAcvNo
                                    And acmNo1=@parAcmNo1 And acvNo1=@parAcvNo1
                                    And acmNo2=@parAcmNo2 And acvNo2=@parAcvNo2
                                    And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo And acvSubNo=@parAcvSubNo
                                    And acpPayNo1=@parAcpPayNo1 And acvSubNo1=@parAcvSubNo1 
                            ";
            }
            else
            {
                // On actPayVisa only the first pass number and pass date are set, and only when
                // the pay year equals the main year.
                tSql = @" Update actPayVisa Set acvExchPassNo=@parAcvExchPassNo, acvExchPassDate=@parAcvExchPassDate
                            Where acmYear=@parAcmYear And acmNo=@parAcmNo And acvNo=@parAcvNo
                                    And acmNo1=@parAcmNo1 And acvNo1=@parAcvNo1
                                    And acmNo2=@parAcmNo2 And acvNo2=@parAcvNo2
                                    And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo And acvSubNo=@parAcvSubNo
                                    And acpPayYear=acmYear
                           ";
            }

            ParameterCollection tParams = new ParameterCollection();
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo", parAcmNo, SqlDbType.Int));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo", parAcvNo, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo1", parAcmNo1, SqlDbType.Int));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo1", parAcvNo1, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmNo2", parAcmNo2, SqlDbType.Int));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvNo2", parAcvNo2, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcpPayYear", parAcpPayYear, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo", parAcpPayNo, SqlDbType.Int));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvSubNo", parAcvSubNo, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo1", parAcpPayNo1, SqlDbType.Int));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvSubNo1", parAcvSubNo1, SqlDbType.SmallInt));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvExchPassNo", parAcvExchPassNo, SqlDbType.VarChar));
            // An empty pass date becomes NULL. Any other value goes through ToMyWesternDate first.
            if (string.IsNullOrEmpty(parAcvExchPassDate)) tParams.Add(DBSQLTool.GetSqlParameter("@parAcvExchPassDate", DBNull.Value, SqlDbType.VarChar));
            else tParams.Add(DBSQLTool.GetSqlParameter("@parAcvExchPassDate", parAcvExchPassDate.ToMyWesternDate(), SqlDbType.VarChar));
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcvExchPassNo1", parAcvExchPassNo1, SqlDbType.VarChar));
            if (string.IsNullOrEmpty(parAcvExchPassDate1)) tParams.Add(DBSQLTool.GetSqlParameter("@parAcvExchPassDate1", DBNull.Value, SqlDbType.VarChar));
            else tParams.Add(DBSQLTool.GetSqlParameter("@parAcvExchPassDate1", parAcvExchPassDate1.ToMyWesternDate(), SqlDbType.VarChar));

            // Executes inside the caller's transaction. No result is used.
            DBSQLTool.GetDBVal(tSql, tParams, ref parSqlCn, ref parSqlTrans);
        }

        /// <summary>
        /// 批次更新沖轉字號(包含轉帳起票與轉帳沖轉登帳)
        /// </summary>
        /// <param name="parAcmYear"></param>
        public static void BatchUpdateAllAcvExchNoInPV1(int parAcmYear)
        {
            // Fills the first set of exchange columns on actPayVisa1 from the original visa link,
            // then the second set from the transfer exchange match.
            BatchUpdateAcvExchNoPV1(parAcmYear);
            BatchUpdateAcvExchNo1PV1(parAcmYear);
        }

        #region 批次更新沖轉字號1

        /// <summary>
        /// 批次更新沖轉字號 (原有PV的資料)
        /// </summary>
        /// <param name="parAcmYear"></param>
        public static void BatchUpdateAcvExchNoPV1(int parAcmYear)
        {
            // Fills the make columns first, then the pass columns, for actPayVisa1 rows that carry
            // money.
            BatchUpdateAcvExchMakeNoPV1(parAcmYear);
            BatchUpdateAcvExchPassNoPV1(parAcmYear);
        }
        
        /// <summary>
        /// 批次更新沖轉字號(原在PV的資料)_轉帳起票
        /// </summary>
        /// <param name="parAcmYear"></param>
        public static void BatchUpdateAcvExchMakeNoPV1(int parAcmYear)
        {
            StringBuilder tStrBuilder = new StringBuilder();
            // Updates actPayVisa1 lines by reaching the exchange tables through the matching
            // actPayVisa line's FK_VisaNo and FK_DetailNo.
            tStrBuilder.AppendLine("  Update actPayVisa1 Set actPayVisa1.acvExchNo= AM.F_MakeCode, actPayVisa1.acvExchMakeDate=NullIF(AM.F_MakeDate, '    /  /  ') ");
            tStrBuilder.AppendLine("      From actPayVisa1 PV1  ");
            // The left join means lines with no matching actPayVisa row get null keys, and the
            // exchange conditions in the WHERE clause then drop them.
            tStrBuilder.AppendLine("          Left Join actPayVisa PV On PV1.acmYear=PV.acmYear and PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo ");
            tStrBuilder.AppendLine("              And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1");
            tStrBuilder.AppendLine("              And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2");
            tStrBuilder.AppendLine("              And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo= PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo");
            tStrBuilder.AppendLine("      Left Join  ");
            tStrBuilder.AppendLine("      (   ");
            // Uses the same per-year tables, for example Y100_AccMain and Y100_AccExch when
            // parAcmYear is 100.
            tStrBuilder.AppendLine("      Y" + parAcmYear + "_AccMain AM   ");
            tStrBuilder.AppendLine("      Join Y" + parAcmYear + "_AccExch AE ON AM.F_VouKind = AE.F_VouKind AND AM.PK_MainNo = AE.PFK_MainNo    ");
            tStrBuilder.AppendLine("      )  On F_AbatedMainNo=PV.FK_VisaNo And F_AbatedDetailNo=PV.FK_DetailNo ");
            // Only exchange details with voucher kind 8, F_DC '1' and abated voucher kind 1 are
            // considered.
            tStrBuilder.AppendLine("      Where AE.F_VouKind=8  AND AE.F_DC='1' ");
            tStrBuilder.AppendLine("      AND F_AbatedVouKind=1  ");
            // The EXISTS requires another detail in the same exchange voucher with F_DC '0' whose
            // abated detail Z2 itself abates the same visa detail as AE with the same F_Money.
            tStrBuilder.AppendLine("      AND EXISTS   ");
            tStrBuilder.AppendLine("      (SELECT * --F_DC='0'另一方沖轉字號原指定的簽證號需與目前的簽證號相同且金額一致 ");
            tStrBuilder.AppendLine("       FROM Y" + parAcmYear + "_accExch Z JOIN Y" + parAcmYear + "_accExch Z2 ");
            tStrBuilder.AppendLine("       ON Z.F_AbatedVouKind=Z2.F_VouKind AND Z.F_AbatedMainNo=Z2.PFK_MainNo AND Z.F_AbatedDetailNo=Z2.PK_DetailNo ");
            tStrBuilder.AppendLine("       AND Z.F_VouKind=AE.F_VouKind AND Z.PFK_MainNo=AE.PFK_MainNo AND Z.F_DC='0' ");
            tStrBuilder.AppendLine("       AND Z2.F_AbatedVouKind=AE.F_AbatedVouKind AND Z2.F_AbatedMainNo=AE.F_AbatedMainNo AND Z2.F_AbatedDetailNo=AE.F_AbatedDetailNo ");
            tStrBuilder.AppendLine("       AND Z2.F_Money=AE.F_Money ");
            tStrBuilder.AppendLine("       ) ");
            // Only lines of the year with an empty acvExchNo and positive acvMoney are updated.
            tStrBuilder.AppendLine("  And PV1.acmYear=@parAcmYear And IsNull(PV1.acvExchNo,'')=''  And IsNull(PV1.acvMoney,0)>0  ");
            // A non-empty make code is required, so an exchange match without a code changes
            // nothing.
            tStrBuilder.AppendLine("      And IsNull(AM.F_MakeCode,'')<>''");

            ParameterCollection tParams = new ParameterCollection();
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt));
            // Runs without a caller transaction. It is called from BatchUpdateAcvExchNoPV1 before
            // the pass step.
            DBSQLTool.GetDBExec(tStrBuilder.ToString(), tParams);
        }

        /// <summary>
        /// 批次更新沖轉字號(原在PV的資料)_轉帳沖轉登帳
        /// </summary>
        /// <param name="parAcmYear"></param>
        public static void BatchUpdateAcvExchPassNoPV1(int parAcmYear)
        {
            StringBuilder tStrBuilder = new StringBuilder();
            // Same joins and filters as BatchUpdateAcvExchMakeNoPV1, but it copies the pass code
            // and pass date.
            tStrBuilder.AppendLine("  Update actPayVisa1 Set acvExchPassNo= AM.F_PassCode, acvExchPassDate=NullIF(AM.F_PassDate, '    /  /  ')");
            tStrBuilder.AppendLine("      From actPayVisa1 PV1  ");
            tStrBuilder.AppendLine("          Left Join actPayVisa PV On PV1.acmYear=PV.acmYear and PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo ");
            tStrBuilder.AppendLine("              And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1");
            tStrBuilder.AppendLine("              And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2");
            tStrBuilder.AppendLine("              And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo= PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo");
            tStrBuilder.AppendLine("      Left Join  ");
            tStrBuilder.AppendLine("      (   ");
            tStrBuilder.AppendLine("      Y" + parAcmYear + "_AccMain AM   ");
            tStrBuilder.AppendLine("      Join Y" + parAcmYear + "_AccExch AE ON AM.F_VouKind = AE.F_VouKind AND AM.PK_MainNo = AE.PFK_MainNo    ");
            tStrBuilder.AppendLine("      )  On F_AbatedMainNo=PV.FK_VisaNo And F_AbatedDetailNo=PV.FK_DetailNo ");
            // The voucher kind, F_DC and abated kind filters match the make variant, so both
            // columns are filled from the same exchange detail.
            tStrBuilder.AppendLine("      Where AE.F_VouKind=8  AND AE.F_DC='1' ");
            tStrBuilder.AppendLine("      AND F_AbatedVouKind=1  ");
            tStrBuilder.AppendLine("      AND EXISTS   ");
            tStrBuilder.AppendLine("      (SELECT * --F_DC='0'另一方沖轉字號原指定的簽證號需與目前的簽證號相同且金額一致 ");
            tStrBuilder.AppendLine("       FROM Y" + parAcmYear + "_accExch Z JOIN Y" + parAcmYear + "_accExch Z2 ");
            tStrBuilder.AppendLine("       ON Z.F_AbatedVouKind=Z2.F_VouKind AND Z.F_AbatedMainNo=Z2.PFK_MainNo AND Z.F_AbatedDetailNo=Z2.PK_DetailNo ");
            tStrBuilder.AppendLine("       AND Z.F_VouKind=AE.F_VouKind AND Z.PFK_MainNo=AE.PFK_MainNo AND Z.F_DC='0' ");
            tStrBuilder.AppendLine("       AND Z2.F_AbatedVouKind=AE.F_AbatedVouKind AND Z2.F_AbatedMainNo=AE.F_AbatedMainNo AND Z2.F_AbatedDetailNo=AE.F_AbatedDetailNo ");
            tStrBuilder.AppendLine("       AND Z2.F_Money=AE.F_Money ");
            tStrBuilder.AppendLine("       ) ");
            // Lines that already have a pass number, or whose acvMoney is not positive, are
            // skipped.
            tStrBuilder.AppendLine("  And PV1.acmYear=@parAcmYear And IsNull(PV1.acvExchPassNo,'')=''  And IsNull(PV1.acvMoney,0)>0  ");
            // Requires a non-empty pass code, so a voucher that has a make code but no pass code
            // yet leaves acvExchPassNo empty.
            tStrBuilder.AppendLine("      And IsNull(AM.F_PassCode,'')<>''");
            
            ParameterCollection tParams = new ParameterCollection();
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt));
            DBSQLTool.GetDBExec(tStrBuilder.ToString(), tParams);
        }


        #endregion

        #region 批次更新沖轉字號2(轉帳才會有)
        /// <summary>
        /// 批次更新沖轉字號 (轉帳沖轉XX資料)
        /// </summary>
        /// <param name="parAcmYear"></param>
        public static void BatchUpdateAcvExchNo1PV1(int parAcmYear)
        {
            // Fills acvExchNo1 and its date first, then acvExchPassNo1 and its date.
            BatchUpdateAcvExchMakeNo1PV1(parAcmYear);
            BatchUpdateAcvExchPassNo1PV1(parAcmYear);
        }

        /// <summary>
        /// 批次更新沖轉字號_轉帳起票
        /// </summary>
        /// <param name="parAcmYear"></param>
        public static void BatchUpdateAcvExchMakeNo1PV1(int parAcmYear)
        {
            StringBuilder tStrBuilder = new StringBuilder();

            // Writes the second set of exchange columns. The make date again passes through
            // NullIF, so the empty-date text becomes NULL.
            tStrBuilder.AppendLine("  Update actPayVisa1 Set acvExchNo1= AM.F_MakeCode, acvExchMakeDate1=NullIF(AM.F_MakeDate, '    /  /  ') ");
            tStrBuilder.AppendLine("      From ");
            // Each transfer line must match its actPay1 header, including acpPayNo1, because the
            // header's acpMarkDate is used below.
            tStrBuilder.AppendLine("      (actPayVisa1 PV1 Join actPay1 P1 On P1.acmYear=PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo)");
            tStrBuilder.AppendLine("      And P1.acpPayYear=PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo And P1.acpPayNo1=PV1.acpPayNo1");
            tStrBuilder.AppendLine("      )");
            tStrBuilder.AppendLine("      Left Join actPayVisa PV On PV1.acmYear=PV.acmYear and PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo ");
            tStrBuilder.AppendLine("      And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1");
            tStrBuilder.AppendLine("      And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2");
            tStrBuilder.AppendLine("      And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo= PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo");
            // This join is an inner join, so only lines whose original visa line is abated by an
            // exchange detail with abated kind '6' and F_DC '1' take part.
            tStrBuilder.AppendLine("      Join ");
            tStrBuilder.AppendLine("      \t(\t Y" + parAcmYear + "_AccMain AM  ");
            tStrBuilder.AppendLine("      \t\tJoin Y" + parAcmYear + "_AccExch AE ON AM.F_VouKind = AE.F_VouKind AND AM.PK_MainNo = AE.PFK_MainNo");
            tStrBuilder.AppendLine("      \t) On  AE.F_AbatedMainNo=PV.FK_VisaNo And AE.F_AbatedDetailNo=PV.FK_DetailNo");
            tStrBuilder.AppendLine("      \t\tAnd AE.F_AbatedVouKind='6'");
            tStrBuilder.AppendLine("      \t\tAnd AE.F_DC='1' ");
            tStrBuilder.AppendLine("      Where 1=1");
            // Only vouchers made on or after the transfer header's mark date count.
            tStrBuilder.AppendLine("      And AM.F_MakeDate >= P1.acpMarkDate");
            tStrBuilder.AppendLine("      And PV1.acmYear=@parAcmYear");
            // Targets lines with an empty acvExchNo1 and a positive adjustment amount, whatever
            // their acvMoney.
            tStrBuilder.AppendLine("      And IsNull(PV1.acvExchNo1,'')='' And IsNull(PV1.acvAdjustMoney,0)>0");
            // A matched voucher with no make code leaves the line unchanged.
            tStrBuilder.AppendLine("      And IsNull(AM.F_MakeCode,'')<>''");
            
            ParameterCollection tParams = new ParameterCollection();
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt));
            DBSQLTool.GetDBExec(tStrBuilder.ToString(), tParams);
        }

        /// <summary>
        /// 批次更新沖轉字號(原在PV的資料)_轉帳沖轉登帳
        /// </summary>
        /// <param name="parAcmYear"></param>
        public static void BatchUpdateAcvExchPassNo1PV1(int parAcmYear)
        {
            StringBuilder tStrBuilder = new StringBuilder();

            // Same joins as BatchUpdateAcvExchMakeNo1PV1, but it copies the pass code and pass
            // date into the second set of pass columns.
            tStrBuilder.AppendLine("  Update actPayVisa1 Set acvExchPassNo1= AM.F_PassCode, acvExchPassDate1=NullIF(AM.F_PassDate, '    /  /  ')");
            tStrBuilder.AppendLine("      From ");
            tStrBuilder.AppendLine("      (actPayVisa1 PV1 Join actPay1 P1 On P1.acmYear=PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo)");
            tStrBuilder.AppendLine("      And P1.acpPayYear=PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo And P1.acpPayNo1=PV1.acpPayNo1");
            tStrBuilder.AppendLine("      )");
            tStrBuilder.AppendLine("      Left Join actPayVisa PV On PV1.acmYear=PV.acmYear and PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo ");
            tStrBuilder.AppendLine("      And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1");
            tStrBuilder.AppendLine("      And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2");
            tStrBuilder.AppendLine("      And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo= PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo");
            tStrBuilder.AppendLine("      Join ");
            tStrBuilder.AppendLine("      \t(\t Y" + parAcmYear + "_AccMain AM  ");
            tStrBuilder.AppendLine("      \t\tJoin Y" + parAcmYear + "_AccExch AE ON AM.F_VouKind = AE.F_VouKind AND AM.PK_MainNo = AE.PFK_MainNo");
            tStrBuilder.AppendLine("      \t) On  AE.F_AbatedMainNo=PV.FK_VisaNo And AE.F_AbatedDetailNo=PV.FK_DetailNo");
            tStrBuilder.AppendLine("      \t\tAnd AE.F_AbatedVouKind='6'");
            tStrBuilder.AppendLine("      \t\tAnd AE.F_DC='1' ");
            tStrBuilder.AppendLine("      Where 1=1");
            // The date check still compares the voucher's make date, not its pass date, with the
            // header's mark date.
            tStrBuilder.AppendLine("      And AM.F_MakeDate >= P1.acpMarkDate");
            tStrBuilder.AppendLine("      And PV1.acmYear=@parAcmYear");
            // Lines that already have acvExchPassNo1, or whose adjustment is not positive, are
            // skipped.
            tStrBuilder.AppendLine("      And IsNull(PV1.acvExchPassNo1,'')='' And IsNull(PV1.acvAdjustMoney,0)>0");
            tStrBuilder.AppendLine("      And IsNull(AM.F_PassCode,'')<>''");
            
            ParameterCollection tParams = new ParameterCollection();
            tParams.Add(DBSQLTool.GetSqlParameter("@parAcmYear", parAcmYear, SqlDbType.SmallInt));
            // Runs on its own, without a caller connection or transaction.
            DBSQLTool.GetDBExec(tStrBuilder.ToString(), tParams);
        }
        #endregion


        #endregion
    }
}
