/*
 * Builds a data table for a quarterly report of subsidy items. It takes approved items whose plan
 * code starts with 3 and whose outlay code starts with 0437, 0438 or 0476, and joins them with
 * payment totals and voucher numbers for a date range. getExchSqlStr supplies a prefix that
 * declares and fills the @tmpExch table variable. SelectData appends its main query to that prefix
 * and runs the combined script once. The prefix must come first, because the main query reads
 * @tmpExch.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace DB.cysalinReports.DAT
{
    /// <summary>
    ///選定團體或團體主管機關以捐助一定金額方式支助之項目報表
    /// </summary>
    public class cysalinReport05
    {
        /// <summary>
        /// 傳票資料之SQL字串
        /// </summary>
        /// <returns></returns>
        private string getExchSqlStr()
        {
            // SELECT * inserts the function's columns by position, so the declared column list
            // must match the order of fn_GetVoucherMergeDT's output. The four @ parameters are not
            // bound here; the caller must supply them.
            string SqlStr = @"
DECLARE @tmpExch AS TABLE
(
	cysalinYear smallint, 
	cysalinApplyNo int,
	cysalinApplySeq int,
	cysalinDecideNo int,
	cysalinDecideSeq smallint,
	cysalinOutlayYear smallint,
	cysalinPlanCode varchar(30),
	cysalinOutlayCode nvarchar(30), 
	briraViaNo varchar(30),
	briraViaName nvarchar(50),
	cysalinMarkDate varchar(500),
	cysalinExchNo varchar(500),
	cysalinExchNo1 varchar(500)		
)
--建立暫存Table儲存傳票資料
INSERT INTO @tmpExch
SELECT * FROM dbo.fn_GetVoucherMergeDT(@cysalinYear, NULL, '3', '04', @cysalinSDate, @cysalinEDate, '1', @cysalinIsAudit) B
";
            return SqlStr;
        }

        /// <summary>
        /// 選定團體或團體主管機關以捐助一定金額方式支助之項目
        /// 只顯示年度內的資料（資料：核定、請款）
        /// </summary>
        public DataTable SelectData(int cysalinYear, int tmpSMonth, int tmpEMonth, string cysalinIsAudit)
        {
            // Both joins are inner joins, so an approved item appears only if it has payment rows
            // in the range and matching voucher rows. Category code 1 is for outlay codes starting
            // with 0437 and 3 for those starting with 0476. Every other row gets code 2, which
            // here means 0438. 本季金額 is the period prepayment plus cash minus refunds; for example,
            // 100 + 50 − 20 gives 130. 傳票號碼 drops the last character of cysalinExchNo, so
            // "A01,A02," becomes "A01,A02"; an empty value stays ''.
            string SqlStr = @"
-- --公款補(捐)助團體、縣市政府及個人情形季報表
-- Declare @cysalinYear As Int
-- Set @cysalinYear = 105
-- Declare @cysalinSDate As datetime
-- Set @cysalinSDate = '2016/10/01'
-- Declare @cysalinEDate As datetime
-- Set @cysalinEDate = '2016/12/31'
-- Declare @cysalinIsAudit As VarChar(1)
-- Set @cysalinIsAudit = '1'

SELECT 
    G.受補助單位, G.補助日期, G.本季金額, G.核准日期, G.累計金額, G.補助事項或支出用途, 
    G.列支科目名稱, G.傳票號碼, G.縣市別, G.承辦單位, G.受補助單位類別代碼, G.受補助單位類別
FROM
(
	SELECT  X.cysalinApplyWordNum AS 動支編號,
            X.cysalinYear, X.cysalinApplyNo, X.cysalinApplySeq, X.cysalinDecideNo, X.cysalinDecideSeq,
            X.cysalinOutlayYear, X.oulOutlayCode, X.oulOutlayName,
            X.業務計畫代碼, X.業務計畫名稱,
            X.plnPlanCode, X.plnPlanName, 
            X.dptCode, X.dptName AS 承辦單位,
            X.briraViaRoleNo, X.briraViaNo, X.briraViaName AS 受補助單位,
            X.cysalinTrustSubsidyName AS 補助事項或支出用途,  
            X.cysalinCityName as 縣市別, 
            ISNULL(X.cysalinContractDTime, cysalinDecideDate) as 核准日期,
            CASE WHEN X.oulOutlayCode LIKE '0437%' THEN 1
                    WHEN X.oulOutlayCode LIKE '0476%' THEN 3 ELSE 2
            END AS 受補助單位類別代碼,
            CASE WHEN X.oulOutlayCode LIKE '0437%' THEN '團體'
                    WHEN X.oulOutlayCode LIKE '0476%' THEN '個人' ELSE '私校'
            END AS 受補助單位類別,
            列支科目名稱 = X.工作計畫名稱 + char(13) + char(10) + SUBSTRING(X.分支計畫代碼, LEN(X.分支計畫代碼)-1, 2) + 
                            X.分支計畫名稱 + char(13) + char(10) + X.oulOutlayCode + X.oulOutlayName,
            CONVERT(int, X.cysalinMoney) AS 核定數,
            Y.期間撥付數 AS 本季金額,
            Y.累計撥付數 AS 累計金額,
            Y.補助日期,
            CASE WHEN LEN(Y.cysalinExchNo) > 0 
                THEN SUBSTRING(Y.cysalinExchNo, 1, LEN(Y.cysalinExchNo)-1 ) ELSE '' 
            END AS 傳票號碼
	FROM
	(
		--核定資料Start
		SELECT * FROM dbo.fn_GetCysalinDecideDT(@cysalinYear, '1') GTD
		WHERE GTD.plnPlanCode LIKE '3%'
        AND (GTD.oulOutlayCode LIKE N'0437%' OR GTD.oulOutlayCode LIKE N'0438%' OR GTD.oulOutlayCode LIKE N'0476%')
		--核定資料End
	) X
	INNER JOIN
	(
        -- 只顯示當年度資料(cysalinYear = cysalinOutlayYear)，且只抓 04 向下用途別。（核定再更細部去抓。）
        -- 參數：（ 年度 , 計畫年度 , 計畫科目 , 用途別 , 起始日期 , 結束日期 , 案件類別 , 是否有傳票號碼 , 是否包含審定資料 ）
        SELECT 
            A.期間預撥金額 + A.期間付現 - A.期間繳回金額 AS 期間撥付數,
            A.預撥金額 + A.付現 - A.繳回金額 AS 累計撥付數,
            CONVERT(varchar(10), A.日期, 111) AS 補助日期,
            B.cysalinExchNo,
            B.cysalinExchNo1,
            A.*
		FROM [dbo].[fn_GetMixDT](@cysalinYear, NULL, '3', '04', @cysalinSDate, @cysalinEDate, NULL, '1', @cysalinIsAudit) A
            INNER JOIN @tmpExch B
                ON B.cysalinYear = A.cysalinYear
                AND B.cysalinApplyNo = A.cysalinApplyNo AND B.cysalinApplySeq = A.cysalinApplySeq
                AND B.cysalinDecideNo = A.cysalinDecideNo AND B.cysalinDecideSeq = A.cysalinDecideSeq
    ) Y
    ON  X.cysalinYear = Y.cysalinYear 
    AND X.cysalinApplyNo = Y.cysalinApplyNo AND X.cysalinApplySeq = Y.cysalinApplySeq 
    AND X.cysalinDecideNo = Y.cysalinDecideNo AND X.cysalinDecideSeq = Y.cysalinDecideSeq
) G
ORDER BY G.受補助單位類別代碼,G.核准日期,G.受補助單位
";

            // The "1" and "2" arguments select the start and end date forms of the month
            // conversion for the fiscal year cysalinYear.
            DateTime tmpSDate = ShareFunc.DBConvert.MonthToDate(tmpSMonth, cysalinYear, "1");
            DateTime tmpEDate = ShareFunc.DBConvert.MonthToDate(tmpEMonth, cysalinYear, "2");
            // An end month of 1 moves the start date back one year. This runs after both
            // conversions and before the dates are bound, so the query receives the shifted start
            // date.
            if (tmpEMonth == 1) tmpSDate = tmpSDate.AddYears(-1);
            // When the end month is 12, the end date is moved forward one year, so the range
            // passed as @cysalinSDate and @cysalinEDate no longer equals the raw month conversion.
            if (tmpEMonth == 12) tmpEDate = tmpEDate.AddYears(1);

            // The names must match the @ variables in both SQL parts, since one parameter set
            // serves the whole concatenated script. tmpSMonth and tmpEMonth reach SQL only through
            // the converted dates.
            SqlParameter[] ThisParameter = { 
                                                new SqlParameter("@cysalinYear",cysalinYear),
                                                new SqlParameter("@cysalinSDate",tmpSDate),
                                                new SqlParameter("@cysalinEDate",tmpEDate),
                                                new SqlParameter("@cysalinIsAudit", cysalinIsAudit)
                                           };
            // The result columns and order are set by the final SELECT: by category code, then
            // approval date, then recipient.
            return MyLibrary.DataBaseExt.SelectQueryData(getExchSqlStr() + SqlStr, ThisParameter);
        }
    }
}
