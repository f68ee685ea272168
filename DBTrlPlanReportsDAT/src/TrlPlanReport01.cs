/*
 * Builds and runs read-only SQL for a yearly overseas travel plan report and two related lookups.
 * SelectData turns search options into an AND fragment through GetSearchFilterSQL, gets the full
 * report query from SelectAnySQL with a fixed sort order, and runs it through
 * DataBaseExt.SelectQueryData with the year bound to @acmYear. The travel kind list and the budget
 * offset lookup follow the same pattern: a method returns the SQL text and a Data method runs it
 * with its parameters. No state is kept between calls, and every query string is built fresh.
 */
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;

using MyLibrary;

namespace DB.TrlPlanReports.DAT
{
    //事務紀錄
    public class TrlPlanReport01
    {
        /// <summary>
        /// The report starts from approvals for the year that have an application code. Left joins
        /// keep approvals that have no member or no payment, and acpMoney falls back to 0 for them.
        /// Payments combine actual payments (prepay flag null or '0') with converted prepayments
        /// from actPay1. Each branch sums visa money per payment, plan and outlay code, and keeps
        /// only main records of kind 'Trl2'. A member whose payments span several plan or outlay
        /// rows therefore appears once per row.
        /// </summary>
        protected string SelectAnySQL(string pSELECT, string pWHERE, string pORDER)
        {
            /*@acmYear：決算年度*/
            //constsql
            string vSQLcommand = @"
--actpay			100	 1預借50 不列入    2實支50
--    		union    1-1轉正30
--出國計畫報表
--DECLARE @acmYear AS int
--SET @acmYear=105

SELECT 
	--年度別 
	apa.acmYear, ap.acmNo
	-- 決算金額
	, btb.bgtMoney
	-- 決算(報支)金額
	, ISNULL(ap.acpMoney, 0) AS acpMoney
	-- 出國人員姓名
	, tm.ctmUserName
	-- 報支明細計畫代碼
	, TPC.plnPlanCode
	-- 3級工作計畫名稱
	, (SELECT TOP 1 cpc2.plnPlanName FROM codPlanCode cpc2 
		WHERE PC.plnPlanCode LIKE cpc2.plnPlanCode + '%' AND cpc2.plnLevel=3 AND cpc2.codCodeVer=PC.codCodeVer) AS plnPlanName
	-- 工作計畫編號(列印代號)
	, TPC.plnAliasNo
	-- 5級工作計畫
	--, ap.plnPlanName
	-- 2級用途別科目編號
	, (SELECT TOP 1 coc2.oulOutlayCode FROM codOutlayCode coc2 
		WHERE OC.oulOutlayCode LIKE coc2.oulOutlayCode + '%' AND coc2.oulLevel=2 AND coc2.codCodeVer=OC.codCodeVer) AS oulOutlayCode
	--用途別科目
	, (SELECT TOP 1 coc2.oulOutlayName FROM codOutlayCode coc2 
		WHERE OC.oulOutlayCode LIKE coc2.oulOutlayCode + '%' AND coc2.oulLevel=2 AND coc2.codCodeVer=OC.codCodeVer) AS oulOutlayName
	-- 代表人員
	, tm.ctmDelegateFlag
	-- 部門名稱
	, tm.ctmUnitName
	-- 職稱
	, tm.ctmUserTitle
	-- 出國計畫簽代碼     出國計畫簽名稱
	, apa.plnTrlAppCode --, apa.plnTrlAppName, 
    , apa.plnTrlPlanCode
	, tm.ctmUserName + '赴' + apa.appTrlCountry + apa.appTrlCity + apa.plnTrlAppName plnTrlAppName
	-- 出國類別編號       
	, TPC.codTrlKindCode
	-- 國家                   城市
	, apa.appTrlCountry, apa.appTrlCity
	-- 起日期           迄日期
	, apa.appTrlSDate, apa.appTrlEDate
	-- 報告未填寫原因，報告提出日期沒有則在年度填入
	, ISNULL(NULLIF(apa.ptdTrlCause, ''), '出國計畫仍在執行中') AS ptdTrlCause
	-- 報告提出日期
	, apa.ptdTrlRPTDate
	, YEAR(apa.ptdTrlRPTDate) ptdTrlRPTDate_Year
	, MONTH(apa.ptdTrlRPTDate) ptdTrlRPTDate_Month
	, DAY(apa.ptdTrlRPTDate) ptdTrlRPTDate_Day
	-- 報告建議項數
	, apa.ptdTrlRecomItem
	-- 報告已採行項數
	, apa.ptdTrlAdoptionItem
	-- 報告未採行項數
	, apa.ptdTrlNoAdoptionItem
	-- 報告研議中項數
	, apa.ptdTrlDiscussItem
	-- 備註
	, apa.ptdTrlMemo
	-- 案件號       
	, TPC.codPrjNo
	-- 案件種類
	, TPC.plnTrlKind
	-- 變更核准文號
	, apa.plnModifyPrjNo
    -- 報告逾期原因
    , apa.ptdOverdueCause
FROM 
	actPlanApproval apa
	-- 出國人員 
	LEFT JOIN codTrlMember tm 
        ON apa.acmYear = tm.acmYear 
        AND apa.plnTrlAppCode = tm.plnTrlAppCode 
        -- 欄位名No存的是名字 
        -- AND tm.ctmPayUserNo = p.acpMarkUserNo 
        -- 部門代碼 
        --    AND tm.codTrlUnitNo=P.acpMarkUnitNo 
	LEFT JOIN (
			SELECT P.acmYear, P.acmNo, ISNULL(P.acmNo1, 0) AS acmNo1
				, ISNULL(M1.acmTrlAppCode, P.acmTrlAppCode) AS acmTrlAppCode
				, P.acpMoney
				, ISNULL(PT.acpTrlEmpName, P.acpMarkUserNo) AS acpMarkUserNo
				, P.acpMarkUnitNo
				, P.acvPlanCode
				, P.acvOutlayYear
			FROM 
			(
				--2 實支
				SELECT P.acmYear, P.acmNo, ISNULL(P.acmNo1, 0) AS acmNo1
					, P.acpPayYear
					, ISNULL(P.acpPayNoPrv, P.acpPayNo) AS acpPayNo
					, M.acmTrlAppCode
					--決算(報支)金額   actPayTrl actPay 取其中之一
					, SUM(PV.acvMoney) AS acpMoney
					, P.acpMarkUserNo
					, P.acpMarkUnitNo
					, PV.acvPlanCode
					, PV.acvOutlayYear
					, PV.acvOutlayCode
				--金額:acpMoney
				-- actPay(包含預借和實支的資料)
				FROM actPay P 
					--預借後報支 計畫科目代碼:acvPlanCode 加簽時的原簽號:acmNoPrv
					INNER JOIN actPayVisa PV
						ON P.acmYear = PV.acmYear 
						AND P.acmNo = ISNULL(PV.acmNoPrv, PV.acmNo)
						AND P.acmNo1 = PV.acmNo1
						AND P.acpPayYear = PV.acpPayYear 
						AND P.acpPayNo = PV.acpPayNo
					INNER JOIN actMain M 
						ON M.acmYear = P.acmYear AND M.acmNo = P.acmNo 
						AND M.acmKidNum = 'Trl2'
				WHERE  P.acmYear = @acmYear 
					AND P.acpMarkUserNo IS NOT NULL --AND P.acmNo=6024
					AND ISNULL(PV.acvPrePayFlag,'0')='0'--實支
				GROUP  BY P.acmYear, 
					P.acmNo,
					ISNULL(P.acmNo1, 0),
					ISNULL(P.acpPayNoPrv, P.acpPayNo),
					M.acmTrlAppCode,
					P.acpMarkUserNo,
					P.acpPayYear, 
					P.acpPayNo, 
					P.acpMoney, 
					P.acpMarkUnitNo,
					PV.acvPlanCode,
					PV.acvOutlayYear,
					PV.acvOutlayCode
				UNION All
				--轉正
				SELECT P1.acmYear, P1.acmNo, ISNULL(P1.acmNo1, 0) AS acmNo1
					, P1.acpPayYear
					, ISNULL(P1.acpPayNoPrv, P1.acpPayNo) AS acpPayNo
					, M.acmTrlAppCode
					--決算(報支)金額   actPayTrl actPay 取其中之一
					, SUM(PV1.acvMoney) AS acpMoney
					, P1.acpMarkUserNo
					, P1.acpMarkUnitNo
					, PV1.acvPlanCode
					, PV1.acvOutlayYear
					, PV1.acvOutlayCode
				-- 金額:acpMoney
				-- actPay1(包含轉正)
				FROM actPay1 P1
					-- 預借轉正名細
					LEFT JOIN actPayVisa1 PV1
						ON P1.acmYear = PV1.acmYear
						AND P1.acmNo = ISNULL(PV1.acmNoPrv, PV1.acmNo)
						AND P1.acmNo1 = PV1.acmNo1
						AND P1.acpPayYear = PV1.acpPayYear 
						AND P1.acpPayNo = PV1.acpPayNo
					INNER JOIN actMain M 
						ON M.acmYear = P1.acmYear AND M.acmNo = P1.acmNo 
						AND M.acmKidNum = 'Trl2'
				WHERE  P1.acmYear = @acmYear 
					AND P1.acpMarkUserNo IS NOT NULL --AND P1.acmNo=6024 
				GROUP  BY P1.acmYear, 
					P1.acmNo, 
					ISNULL(P1.acmNo1, 0),
					ISNULL(P1.acpPayNoPrv, P1.acpPayNo),
					M.acmTrlAppCode,
					P1.acpMarkUserNo,
					P1.acpPayYear, 
					P1.acpPayNo, 
					P1.acpMoney, 
					P1.acpMarkUnitNo,
					PV1.acvPlanCode,
					PV1.acvOutlayYear,
					PV1.acvOutlayCode
			) P 
			-- 再簽
			LEFT JOIN actMain1 M1
				ON P.acmYear = M1.acmYear AND P.acmNo = M1.acmNo AND P.acmNo1 = M1.acmNo1
			LEFT JOIN actPayTrl PT 
				ON P.acmYear = PT.acmYear AND P.acmNo = PT.acmNo 
					AND P.acpPayNo = PT.acpPayNoPrv 
					AND P.acpPayYear = PT.acpPayYear 
					AND P.acmNo1 = ISNULL(PT.acmNo1, 0)
	   ) ap
	   --                                                     -- 欄位名No存的是名字
            ON ap.acmTrlAppCode = apa.plnTrlAppCode AND tm.ctmPayUserName = ap.acpMarkUserNo
       -- 出國計畫案代碼 
       INNER JOIN codTrlPlanCode TPC 
			ON apa.codCodeVer = TPC.codCodeVer 
            AND TPC.plnTrlPlanCode = apa.plnTrlPlanCode 
		--計畫科目 工作計畫代碼:plnAliasNo, 工作計畫名稱:plnPlanName, 計畫年度:acvOutlayYear
		LEFT JOIN codPlanCode PC 
			ON PC.plnPlanCode = TPC.plnPlanCode 
				AND PC.codCodeVer = TPC.codCodeVer 
		--用途別  用途別代碼:oulOutlayCode, 用途別科目:oulOutlayName 
		LEFT JOIN codOutlayCode OC
			ON OC.oulOutlayCode = TPC.plnTrlKind 
				AND OC.codCodeVer = TPC.codCodeVer 
		-- 出國計畫預算 
		LEFT JOIN bgtTrlBudget btb 
			ON btb.bgtYear = apa.acmYear 
            AND btb.bgtOutlayYear = TPC.codCodeVer AND btb.bgtTrlPlanCode = TPC.plnTrlPlanCode 
            --bgtSourceCode:10:原預算, bgtKind:3:原預算 
            AND btb.bgtSourceCode = 10 AND btb.bgtKind = 3 
            AND btb.PassFlag = 1 
WHERE  apa.acmYear = @acmYear 
       AND apa.plnTrlAppCode IS NOT NULL

";

            // The SQL declares @acmYear only inside comments, so every caller must supply it as a
            // parameter. It is used in both payment branches and in the outer WHERE.
            return MyLibrary.DataBaseExt.SelectExtension(vSQLcommand, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// Returns an empty string when the dictionary is null or empty, or when "trlKind" is
        /// missing or blank, so no extra filter is applied.
        /// </summary>
        private string GetSearchFilterSQL(Dictionary<string, string> pSearchValue)
        {
            string vResult = "";
            string vFieldName = "";
            //規則 :1-所有案件(綜合部管理除外); 0-綜合部管理的案件
            if (pSearchValue != null && pSearchValue.Count > 0)
            {
                vFieldName = "trlKind";
                if (pSearchValue.ContainsKey(vFieldName) && !string.IsNullOrEmpty(pSearchValue[vFieldName]))
                {
                    // Only the exact value "0" selects the equality branch; "1", "2" or any other
                    // non-blank text takes the exclusion branch.
                    if (pSearchValue[vFieldName] == "0")
                    {
                        // Each fragment begins with AND and ends with a newline, so it cannot
                        // stand alone as a condition and several fragments can be concatenated.
                        vResult += "AND plnTrlKind = '029201'" + System.Environment.NewLine;
                    }
                    else
                    {
                        vResult += "AND plnTrlKind <> '029201'" + System.Environment.NewLine;
                    }
                }
            }
            return vResult;
        }

        /// <summary>
        /// tmpTrlYear is the settlement year; for example, 105 limits approvals and both payment
        /// branches to year 105.
        /// </summary>
        public DataTable SelectData(Dictionary<string, string> pSearchValue, int tmpTrlYear)
        {
            string vWhereFilterSQLcommand = GetSearchFilterSQL(pSearchValue);
            // Sorting by outlay code, plan code and application code groups each travel
            // application's rows together. The descending delegate flag puts higher flag values
            // first within each group.
            string vSQLcommand = SelectAnySQL("", vWhereFilterSQLcommand, "oulOutlayCode, plnTrlPlanCode, plnTrlAppCode, ctmDelegateFlag DESC ");
            // The year is passed as a parameter rather than spliced into the text, and the same
            // @acmYear name is read in three places in the query.
            SqlParameter[] param = {new SqlParameter("@acmYear", tmpTrlYear)};
            return DataBaseExt.SelectQueryData(vSQLcommand, param);
        }

        #region 出國類別
        /// <summary>
        /// Returns every row and column of codTrlKind, so the SQL needs no parameters.
        /// </summary>
        public DataTable SelectTrlKindData()
        {
            string vSQLcommand = SelectTrlKindSql();
            SqlParameter[] param = {};
            return DataBaseExt.SelectQueryData(vSQLcommand, param);
        }

        public string SelectTrlKindSql()
        {
            string vSQLcommand = @"
SELECT *
FROM codTrlKind

";

            return vSQLcommand;
        }
        #endregion
       
        #region 修正案號前置條件
        /// <summary>
        /// Finds the entries that offset a given application code's budget. Rows are matched
        /// through their shared bgsNo group rather than through the application code itself.
        /// </summary>
        public DataTable SelectTrlBudgetSetData(int tmpbgtTrlAppCode)
        {
            string vSQLcommand = SelectTrlBudgetSetSql();
            SqlParameter[] param = { new SqlParameter("@bgtTrlAppCode", tmpbgtTrlAppCode) };
            return DataBaseExt.SelectQueryData(vSQLcommand, param);
        }

        public string SelectTrlBudgetSetSql()
        {
            // The subquery collects groups that hold a positive kind '4' entry for the application
            // code, and the outer query returns the negative entries in those groups. For example,
            // a group with +50 for the code and -50 under another plan yields that other plan's
            // code. codPrjNo stays null when no plan code row exists for that year.
            string vSQLcommand = @"
select TB.bgtTrlPlanCode,CP.codPrjNo from bgtTrlBudget TB
left join codTrlPlanCode CP
	ON TB.bgtYear=CP.codCodeVer and TB.bgtTrlPlanCode=CP.plnTrlPlanCode
where bgsNo in 
(
	select bgsNo from bgtTrlBudget where bgtMoney>0 and bgtKind = '4' and bgtTrlAppCode = @bgtTrlAppCode
)
and bgtMoney < 0

";
            return vSQLcommand;
        }

        #endregion
    }
}
