using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Web;

using MyLibrary;
using ShareFunction;

namespace DB.cysalinReportsF.DAT
{
    /// <summary>
    /// Monthly report of subsidies to local governments, together with the city lookup.
    /// </summary>
    public class Report08
    {
        /// <summary>
        /// The result has one row per plan, outlay code and city. Budget is the contract money
        /// unless that is '0' or null, in which case the decided money is used. Executed equals
        /// expenses minus refunds plus estimates minus estimate write-backs. Payable is always 0
        /// because estimates are already counted in spent. Executed amounts split into 納入預算 when
        /// inspect is '2' and 代收代付 otherwise. Outlay code 723 applies up to year 105 and 721 after
        /// it, so fn_GetMixDT is passed their common prefix '72'.
        /// </summary>
        protected string SelectAnySQL(string pSELECT, string pWHERE, string pORDER)
        {
            string stSQL;
            stSQL = @"
-- --基金_對地方政府補助（含公益支出）情形月報表
-- Declare @cysalinYear As Int
-- Set @cysalinYear = 105
-- Declare @cysalinSDate As datetime
-- Set @cysalinSDate = '2016/01/01'
-- Declare @cysalinEDate As datetime
-- Set @cysalinEDate = '2016/9/30'
-- --是否有傳票號碼 0: 無，不抓傳票日期改抓核銷日期
-- Declare @isExchNo As varchar(1)
-- SET @isExchNo = '1'

SELECT  X.plnPlanCode,
	    X.業務計畫,
	    X.分支計畫,
	    SUM(X.預算數) as 預算數,
	    X.用途別代碼,
	    X.用途別名稱,
	    SUM(X.實支數) as 實支數,
	    SUM(X.受補助機關累計執行數) as 受補助機關累計執行數,
	    X.縣市別,
	    SUM (應付數) AS 暫付數,
	    SUM (X.納入預算) AS 納入預算,
	    SUM(X.代收代付) as 代收代付
FROM
(     
	select 
		A.cysalinYear, A.cysalinApplyNo, A.cysalinApplySeq
		, A.cysalinDecideNo, A.cysalinDecideSeq,

		A.plnPlanCode,
		A.業務計畫名稱 as 業務計畫,A.分支計畫名稱 as 分支計畫,
        ISNULL(NULLIF(A.cysalinContractMoney,'0'), A.cysalinMoney) as 預算數,
		A.oulOutlayCode as 用途別代碼,A.oulOutlayName as 用途別名稱,
		A.cysalinCityName as 縣市別,
		-- 實支加應付
		B.實支數 + B.應付數 as 受補助機關累計執行數 ,
		-- 因為估列金額併入實支數內所以應付數為0，實支數為2者相加
		B.實支數 as 實支數,
		B.應付數 AS 應付數,
		-- A.cysalinMoney = cysalinDecideDtl.cysalinMoney ，cysalinDecideDtl.inspect = '2' : 納入地方政府預算
		(CASE WHEN A.inspect = '2' THEN B.實支數 + B.應付數 ELSE 0 END) 納入預算,
		(CASE WHEN A.inspect <> '2' THEN B.實支數 + B.應付數 ELSE 0 END) 代收代付
	from
	(
		--核定資料Start
		select GTD.cysalinApplyWordNum, GTD.cysalinYear, GTD.cysalinApplyNo, GTD.cysalinApplySeq, GTD.cysalinDecideNo, 
			GTD.cysalinDecideSeq, GTD.briraViaNo, GTD.briraViaName, 
			GTD.業務計畫代碼,GTD.業務計畫名稱,GTD.工作計畫名稱,GTD.分支計畫代碼,GTD.分支計畫名稱,
			GTD.plnPlanCode, GTD.plnPlanName, 
			GTD.oulOutlayCode, GTD.oulOutlayName , 
			GTD.cysalinTrustSubsidyName ,GTD.cysalinMoney,GTD.cysalinContractMoney,
			GTD.cysalinMarkUserNo,GTD.cysalinMemo ,
			GTD.cysalinWorkUserNo,GTD.cysalinPassDTime, 
			GTD.briraViaRoleNo, GTD.briraViaRoleName, GTD.cysalinCityName, 
			GTD.inspect
		from dbo.fn_GetCysalinDecideDT(@cysalinYear, '1') GTD
		where GTD.cysalinYear = GTD.cysalinOutlayYear
			--20161108 AND GTD.oulOutlayCode = N'723'
            --723 -> 721	
            AND ( (GTD.oulOutlayCode = N'723' AND GTD.cysalinOutlayYear <= 105)
	            OR (GTD.oulOutlayCode = N'721' AND GTD.cysalinOutlayYear > 105) )
            AND GTD.briraViaRoleNo = 'B'
		--核定資料End
	) A
	INNER JOIN
	(
		SELECT 
			B.*,
			-- 因為估列金額併入實支數內所以應付數為0，實支數為2者相加
			B.費用 - B.核銷繳回金額 + B.估列金額 - B.估列高估沖銷金額 as 實支數 ,
			0 AS 應付數
		FROM dbo.fn_GetMixDT(@cysalinYear, @cysalinYear, NULL, '72', @cysalinSDate, @cysalinEDate, NULL, @isExchNo, '0') B
	) B
	ON A.cysalinYear = B.cysalinYear AND A.cysalinApplyNo = B.cysalinApplyNo AND A.cysalinApplySeq = B.cysalinApplySeq 
    AND A.cysalinDecideNo = B.cysalinDecideNo AND A.cysalinDecideSeq = B.cysalinDecideSeq
) X
group by X.plnPlanCode, X.業務計畫,X.分支計畫,X.用途別代碼,X.用途別名稱,X.縣市別
";

            return DataBaseExt.SelectExtension(stSQL, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// Builds an ExportType LIKE clause, doubling single quotes. A null or empty dictionary, or
        /// a missing or empty key, gives "".
        /// </summary>
        private string GetSearchFilterSQL(Dictionary<string, string> pSearchValue)
        {
            string stSQL = "";
            string stKey = "";

            if (pSearchValue != null && pSearchValue.Count > 0)
            {
                //匯出類型
                stKey = "ExportType";
                if (pSearchValue.ContainsKey(stKey) && !string.IsNullOrEmpty(pSearchValue[stKey]))
                {
                    stSQL += "AND A.ExportType LIKE '%" + pSearchValue[stKey].Replace("'", "''") + "%' " + Environment.NewLine;
                }
            }

            return stSQL;
        }

        /// <summary>
        /// 抓出資料
        /// </summary>
        /// <param name="pSearchValue">查詢條件陣列</param>
        public DataTable SelectData(Dictionary<string, string> pSearchValue, short cysalinYear, DateTime cysalinSDate, DateTime cysalinEDate)
        {
            string stSQL = "";
            string stWHERE = "";

            // The where text passed here is always empty, so GetSearchFilterSQL does not affect
            // this query.
            stSQL = SelectAnySQL("", stWHERE, "");

            // ReportType "1" sends @isExchNo "0", which, according to the SQL header comment, uses
            // the write-off date instead of the voucher date. Any other value sends "1".
            // pSearchValue must hold the "ReportType" key, otherwise the indexer throws
            // KeyNotFoundException, and a null dictionary throws before that.
            string exchNo = "1".Equals(pSearchValue["ReportType"]) ? "0" : "1";

            // @cysalinYear is used twice in the SQL, both for decisions and for the fn_GetMixDT year
            // range. The start and end dates bound only fn_GetMixDT.
            SqlParameter[] pParms = new SqlParameter[]
            {
                new SqlParameter("@cysalinYear", cysalinYear),
                new SqlParameter("@cysalinSDate", cysalinSDate),
                new SqlParameter("@cysalinEDate", cysalinEDate),
                new SqlParameter("@isExchNo", exchNo)
            };

            return DataBaseExt.SelectQueryData(stSQL, pParms);
        }

        /// <summary>
        /// 取得縣市名稱
        /// </summary>
        public DataTable SelectCityData()
        {
            // Reads every city with no filter or ordering, so the row order is whatever SQL Server
            // returns.
            string stSQL = "SELECT cysalinCityID, cysalinCityName FROM cysalinCity";

            SqlParameter[] pParms = new SqlParameter[]
            {
                
            };

            return DataBaseExt.SelectQueryData(stSQL, pParms);
        }
    }
}
