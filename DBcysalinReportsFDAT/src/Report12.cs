/*
 * Builds and runs a yearly report on entrusted work cases, returning a DataTable with one row per
 * case and rows that sum each plan level. SelectData gets the SQL text from SelectAnySQL, binds
 * the year and audit flag, and hands both to DataBaseExt.SelectQueryData. Inside the query, case
 * data for outlay codes 281, 286, 287, 288 and 28A is joined to amounts from fn_GetMixDT on year,
 * apply number and seq, and decide number and seq. No state is kept between calls.
 */
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using MyLibrary;

namespace DB.cysalinReportsF.DAT
{
    /// <summary>
    /// Has no fields. Each SelectData call builds the SQL text anew, so an instance carries nothing
    /// from one call to the next. SelectAnySQL is protected, so a subclass can reuse the base query
    /// with its own fragments.
    /// </summary>
    public class Report12
    {
        /// <summary>
        /// Subquery X left joins tsbficEntrustPara, so its contract date and money win when a row
        /// exists there. Otherwise the values fall back to the case data; contract money then falls
        /// back again to cysalinMoney. PlanDate puts dates in year-minus-1911 form with month and
        /// day padded to two digits, so 2016-03-05 becomes 1050305. The start and end dates are
        /// joined by CR LF. Voucher dates and numbers come back comma-separated. Their commas
        /// become CR LF so several values stack in one cell, and a NULL becomes ''. 金額 is 估列金額 plus
        /// 費用, less 估列高估沖銷金額 and 核銷繳回金額. Because the join to Y is INNER, a case with no matching Y
        /// row is left out of the report.
        /// </summary>
        protected string SelectAnySQL(string pSELECT,string pWHERE,string pORDER)
        {
            // WITH ROLLUP yields one row per case (動支編號), then subtotal rows for 分支, 工作 and 業務
            // plan levels and a grand total; GROUPING() tells which level a row is.
            string cmdText = @"
-- --基金_委託辦理計畫(事項)經費報告表_年報(採用共用函數) - 有分層(含保留結轉資料)
-- Declare @cysalinYear As Int
-- Set @cysalinYear = 105

SELECT 
    (CASE WHEN GROUPING(動支編號)=0 THEN ISNULL(MAX(組室), '') ELSE '' END) as 組室別
    , (CASE WHEN GROUPING(業務計畫代碼)=1 THEN '合計'
            WHEN GROUPING(工作計畫代碼)=1 THEN MAX(業務計畫名稱)
            WHEN GROUPING(分支計畫代碼)=1 THEN MAX(工作計畫名稱)
            WHEN GROUPING(動支編號)=1 THEN MAX(分支計畫名稱)
		    ELSE '' END) as 計畫名稱
    , (CASE WHEN GROUPING(動支編號)=0 THEN MAX(動支編號) ELSE '' END) as 動支編號
    , (CASE WHEN GROUPING(動支編號)=0 THEN MAX(接受委託單位或個人名稱) ELSE '' END) as 接受委託單位或個人名稱
    , (CASE WHEN GROUPING(動支編號)=0 THEN MAX(委託辦理事項) ELSE '' END) as 委託辦理事項
    , (CASE WHEN GROUPING(動支編號)=0 THEN MAX(用途別) ELSE '' END) as 用途別
    , (CASE WHEN GROUPING(動支編號)=0 THEN MAX(傳票日期) ELSE '' END) as 傳票日期
    , (CASE WHEN GROUPING(動支編號)=0 THEN MAX(傳票號碼) ELSE '' END) as 傳票號碼
    , (CASE WHEN GROUPING(動支編號)=0 THEN MAX(主持人) ELSE '' END) as 主持人
    , SUM(合約金額) as 合約金額
    , (CASE WHEN GROUPING(動支編號)=0 THEN dbo.fn_GetDateStr(MAX(訂約日期)) ELSE '' END) as 訂約日期
    , (CASE WHEN GROUPING(動支編號)=0 THEN dbo.fn_GetDateStr(MAX(完成時間_預訂))  ELSE '' END) as 完成時間_預訂
    , (CASE WHEN GROUPING(動支編號)=0 THEN dbo.fn_GetDateStr(MAX(完成時間_實際))  ELSE '' END) as 完成時間_實際
    , (CASE WHEN GROUPING(動支編號)=0 THEN MAX(計畫執行期間) ELSE '' END) as 計畫執行期間
    , SUM(金額) as 金額
    , (CASE WHEN GROUPING(動支編號)=0 THEN MAX(縣市別) ELSE '' END) as 縣市別
FROM 
(
	--------  ★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★  --------
	SELECT  X.cysalinApplyWordNum AS 動支編號,
            X.cysalinYear, X.cysalinApplyNo, X.cysalinApplySeq, X.cysalinDecideNo, X.cysalinDecideSeq,
            X.cysalinOutlayYear, X.oulOutlayCode, X.oulOutlayName,
            X.業務計畫代碼, X.業務計畫名稱, 
            X.工作計畫代碼, X.工作計畫名稱,
            X.分支計畫代碼, X.分支計畫名稱, 
            X.dptCode, X.dptName AS 組室,
		    X.briraViaRoleNo, X.briraViaNo, X.briraViaName AS 接受委託單位或個人名稱,
            X.cysalinTrustSubsidyName AS 委託辦理事項,   
            ISNULL( REPLACE( dbo.fn_GettsbPayExchNoOrExchPassDate(X.cysalinYear, X.cysalinApplyNo, X.cysalinApplySeq, X.cysalinDecideNo,X.cysalinDecideSeq,
			                                                      'cysalinExchPassDate','1','PayAndEstimate') , ',' , char(13)+char(10) 
                            ) , '' ) as 傳票日期,
            ISNULL( REPLACE( dbo.fn_GettsbPayExchNoOrExchPassDate(X.cysalinYear, X.cysalinApplyNo, X.cysalinApplySeq, X.cysalinDecideNo,X.cysalinDecideSeq,
			                                                      'cysalinExchNo','1','PayAndEstimate') , ',' , char(13)+char(10) 
                            ) , '' ) as 傳票號碼,
            X.oulOutlayCode + X.oulOutlayName AS 用途別,
            X.cysalinHostName AS 主持人, X.cysalinCityName as 縣市別,
            ISNULL(X.cysalinContractMoney, X.cysalinMoney) AS 合約金額,
            ISNULL(X.PlanDate, '') AS 計畫執行期間,
            CONVERT(varchar, ISNULL(X.cysalinContractDTime,X.cysalinDecideDate), 111) AS 訂約日期,
            X.ContractBDate AS 完成時間_預訂,
            X.ContractEDate AS 完成時間_實際,
		    Y.估列金額 + Y.費用 - Y.估列高估沖銷金額 - Y.核銷繳回金額 as 金額 -- 累計實際支用金額
	FROM
	(
		------------------　　核定資料Start　　-----------------
        SELECT  GTD.cysalinApplyWordNum, GTD.cysalinYear, 
                GTD.cysalinApplyNo, GTD.cysalinApplySeq, 
                GTD.cysalinDecideNo, GTD.cysalinDecideSeq, 
                GTD.briraViaNo, GTD.briraViaName, 
                GTD.業務計畫代碼, GTD.業務計畫名稱 ,GTD.工作計畫代碼, GTD.工作計畫名稱, GTD.分支計畫代碼,
                GTD.有編號的分支計畫名稱 AS 分支計畫名稱,
                GTD.plnPlanCode, GTD.plnPlanName, 
                GTD.cysalinOutlayYear, GTD.oulOutlayCode, GTD.oulOutlayName , 
                GTD.cysalinTrustSubsidyName, GTD.dptCode, GTD.dptName,
                GTD.cysalinMarkUserNo, GTD.cysalinMemo ,
                GTD.cysalinWorkUserNo, GTD.cysalinPassDTime, 
                GTD.briraViaRoleNo, GTD.briraViaRoleName, GTD.cysalinCityName,
                GTD.cysalinCityAreaName, GTD.cysalinHostName, GTD.cysalinMoney, GTD.cysalinDecideDate,
                CAST( DATEPART(YY, FEP.PlanBDate) -1911 AS VARCHAR) +  
                RIGHT(CAST(100 + DATEPART(MM, FEP.PlanBDate) AS VARCHAR), 2) +   
                RIGHT(CAST(100 + DATEPART(DD, FEP.PlanBDate) AS VARCHAR), 2) + char(13)+char(10) +
                CAST( DATEPART(YY, FEP.PlanEDate)-1911 AS VARCHAR) +  
                RIGHT(CAST(100 + DATEPART(MM, FEP.PlanEDate) AS VARCHAR), 2) +   
                RIGHT(CAST(100 + DATEPART(DD, FEP.PlanEDate) AS VARCHAR), 2) AS PlanDate,
                ISNULL( CONVERT(varchar, FEP.ContractBDate, 111), '') AS ContractBDate,
                ISNULL( CONVERT(varchar, FEP.ContractEDate, 111), '') AS ContractEDate,
                ISNULL(FEP.ContractDate, GTD.cysalinContractDTime) AS cysalinContractDTime,
                ISNULL(FEP.ContractMoney, GTD.cysalinContractMoney) AS cysalinContractMoney
		FROM dbo.fn_GetCysalinDecideDT(@cysalinYear, '1') GTD
        LEFT JOIN tsbficEntrustPara FEP
            ON  GTD.cysalinYear = FEP.cysalinYear 
            AND GTD.cysalinApplyNo = FEP.cysalinApplyNo AND GTD.cysalinApplySeq = FEP.cysalinApplySeq 
            AND GTD.cysalinDecideNo = FEP.cysalinDecideNo AND GTD.cysalinDecideSeq = FEP.cysalinDecideSeq
		WHERE GTD.cysalinYear = GTD.cysalinOutlayYear -- 只顯示當年度資料
		AND (GTD.oulOutlayCode = N'281' OR GTD.oulOutlayCode = N'286' OR GTD.oulOutlayCode = N'287' OR
             GTD.oulOutlayCode = N'288' OR GTD.oulOutlayCode = N'28A')
		------------------　　核定資料 End 　　-----------------
	) X
	INNER JOIN
	(
        -- 只顯示當年度資料(cysalinYear = cysalinOutlayYear)，且只抓 ２８ 向下用途別。（核定再更細部去抓。）
        -- 參數：（ 年度 , 計畫年度 , 計畫科目 , 用途別 , 起始日期 , 結束日期 , 案件類別 , 是否有傳票號碼 ）
        SELECT * FROM [dbo].[fn_GetMixDT](@cysalinYear, NULL, NULL, '28', NULL, NULL, NULL, '1', @cysalinIsAudit)
	) Y
    ON  X.cysalinYear = Y.cysalinYear 
    AND X.cysalinApplyNo = Y.cysalinApplyNo AND X.cysalinApplySeq = Y.cysalinApplySeq 
    AND X.cysalinDecideNo = Y.cysalinDecideNo AND X.cysalinDecideSeq = Y.cysalinDecideSeq
    -- ORDER BY X.cysalinApplyWordNum, X.cysalinDecideSeq
	--------  ★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★  --------
) D
GROUP BY 業務計畫代碼, 工作計畫代碼, 分支計畫代碼, 動支編號 WITH ROLLUP  
HAVING GROUPING(業務計畫代碼)=0
ORDER BY 業務計畫代碼, 工作計畫代碼, 分支計畫代碼, 用途別, 組室別, 動支編號 ,傳票日期

";

            // The SELECT, WHERE and ORDER fragments are handed to SelectExtension together with
            // the base query.
            return DataBaseExt.SelectExtension(cmdText,pSELECT, pWHERE, pORDER);

        }
        /// <summary>
        /// pSearchValue must contain the key "cysalinIsAudit", or the indexer throws
        /// KeyNotFoundException.
        /// </summary>
        public DataTable SelectData(Dictionary<string, string> pSearchValue, int tmptsbYear)
        {

            // SelectData always runs the base query with no extra fragments. Only the
            // cysalinIsAudit key of pSearchValue is read.
            string str;

            // Empty fragments leave the built query as written.
            str = SelectAnySQL("",
                               "",
                               "");



            // @cysalinYear and @cysalinIsAudit are referenced inside the SQL text and must be supplied
            // here under these exact names.
            SqlParameter[] PSS ={
                                 new SqlParameter("@cysalinYear", tmptsbYear),
                                 new SqlParameter("@cysalinIsAudit",pSearchValue["cysalinIsAudit"])
                                 };

            // The DataTable from SelectQueryData is returned unchanged. In subtotal rows, the
            // rolled-up codes are NULL and 用途別 and 組室別 are ''. SQL Server sorts these values
            // first, so each subtotal row comes before the rows it sums.
            return DataBaseExt.SelectQueryData(str, PSS);

        }

    }
}
