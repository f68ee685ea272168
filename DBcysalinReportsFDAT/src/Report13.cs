/*
 * Builds and runs the query for one year's detail list of approved items that still have an unpaid
 * accrued amount or an unpaid prepayment at a cut-off date. SelectData turns the year, estimate
 * type and report type into three SQL parameters and takes the query text from SelectAnySQL. It
 * then runs both through SelectQueryData and returns that DataTable. All filtering and ordering
 * live in the query text.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using ShareFunc;

namespace DB.cysalinReportsF.DAT
{
    /// <summary>
    /// Detail list of accrued expenses still payable or prepaid for the approved items of one year.
    /// </summary>
    public class Report13
    {
        /// <summary>
        /// The query takes current-year approved items from fn_GetCysalinDecideDT and inner-joins
        /// the amounts from fn_GetMixDT on all five key columns (year, apply no and seq, decide no
        /// and seq), so an approved item with no amount row is left out. The payable column is
        /// estimate minus estimate offset minus overestimate offset. The prepaid column is
        /// prepayment minus prepayment offset minus returned prepayment, and the total adds both.
        /// </summary>
        protected string SelectAnySQL(string pSELECT, string pWHERE, string pORDER)
        {
            string SQL = "";
            // Worked row: estimate 100, offset 30 and overestimate 10 give payable 60; prepaid 50,
            // offset 20 and returned 30 give prepaid 0. The total is 60, and the row stays because
            // one side is above zero. RANK follows the same order as the final ORDER BY, so rows
            // tied on all five sort keys share one number. The contract amount falls back to
            // cysalinMoney when no contract money is set.
            SQL = @"
-- --基金_應付費用估列明細表(採用共用函數)
-- Declare @cysalinYear As Int
-- Set @cysalinYear = 105
-- Declare @cysalinEDate As datetime
-- Set @cysalinEDate = '2016/12/31'
-- Declare @isExchNo As VarChar(1)
-- Set @isExchNo = 1

SELECT  RANK() OVER (ORDER BY K.分支計畫代碼, K.用途別科目, K.cysalinYear, K.cysalinApplyNo, K.cysalinDecideSeq) AS 編號,
		K.*,
        K.應付未付費用 + K.預付費用 AS 合計
FROM
(
	--------  ★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★  --------
	SELECT  X.cysalinApplyWordNum as 動支編號,
            X.cysalinYear, X.cysalinApplyNo, X.cysalinApplySeq, X.cysalinDecideNo, X.cysalinDecideSeq,
            X.oulOutlayCode, X.oulOutlayName,
            X.業務計畫名稱 + char(13) + char(10) + X.工作計畫名稱 + char(13) + char(10) + X.分支計畫名稱 as 子計畫名稱, 
            X.業務計畫代碼, X.業務計畫名稱, 
            X.工作計畫代碼, X.工作計畫名稱,
            X.分支計畫代碼, X.分支計畫名稱, 
            X.dptCode, X.dptName as 組室,
            X.briraViaName AS 債權人或支付對象, X.cysalinTrustSubsidyName AS 計畫名稱,   
            X.oulOutlayCode + X.oulOutlayName AS 用途別科目,
            X.cysalinHostName AS 主持人, X.briraViaRoleNo, X.cysalinCityName as 縣市別,
            ISNULL(X.cysalinContractMoney, X.cysalinMoney) AS 合約金額,
            X.cysalinWorkUserNo as 承辦人, X.cysalinMemo as 備註1,
            Y.估列金額 - Y.估列沖銷金額 - Y.估列高估沖銷金額 AS 應付未付費用,
            Y.預撥金額 - Y.預撥沖銷金額 - Y.預撥繳回金額 AS 預付費用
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
                GTD.oulOutlayCode, GTD.oulOutlayName , 
                GTD.cysalinTrustSubsidyName, GTD.dptCode, GTD.dptName,
                GTD.cysalinMarkUserNo, GTD.cysalinMemo ,
                GTD.cysalinWorkUserNo, GTD.cysalinPassDTime, 
                GTD.briraViaRoleNo, GTD.briraViaRoleName, GTD.cysalinCityName,
                GTD.cysalinCityAreaName, GTD.cysalinHostName, GTD.cysalinMoney, GTD.cysalinDecideDate,
                GTD.cysalinContractDTime, GTD.cysalinContractMoney
        FROM dbo.fn_GetCysalinDecideDT(@cysalinYear, '1') GTD
        WHERE GTD.cysalinYear = GTD.cysalinOutlayYear -- 只顯示當年度資料
		------------------　　核定資料 End 　　-----------------
	) X
	INNER JOIN
	(
        -- 參數：（ 年度 , 計畫年度 , 計畫科目 , 用途別 , 起始日期 , 結束日期 , 案件類別 , 是否有傳票號碼 ）
        SELECT * FROM [dbo].[fn_GetMixDT](@cysalinYear, @cysalinYear, NULL, NULL, NULL, @cysalinEDate, NULL, @isExchNo, '0')
	) Y
    ON  X.cysalinYear = Y.cysalinYear 
    AND X.cysalinApplyNo = Y.cysalinApplyNo AND X.cysalinApplySeq = Y.cysalinApplySeq 
    AND X.cysalinDecideNo = Y.cysalinDecideNo AND X.cysalinDecideSeq = Y.cysalinDecideSeq
    -- ORDER BY X.cysalinApplyWordNum, X.cysalinDecideSeq
	--------  ★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★  --------
) K
WHERE (K.應付未付費用 > 0 OR K.預付費用 > 0)
ORDER BY K.分支計畫代碼, K.用途別科目, K.cysalinYear, K.cysalinApplyNo, K.cysalinDecideSeq

";
 
            // The three p arguments go to SelectExtension with the query text, and its result is
            // returned as is.
            return MyLibrary.DataBaseExt.SelectExtension(SQL, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// pSearchValue is not used, and no filter or extra columns are passed in.
        /// </summary>
        public System.Data.DataTable SelectData(Dictionary<string, string> pSearchValue, int tmpYear, string tmpEstimateType, int tmpReportType)
        {
            // All three parts are empty strings; the zero-balance filter and the ordering are
            // written in the query text itself.
            string SQL = SelectAnySQL("", "", "");

            DateTime tmpD;
            tmpD = default(DateTime);
            // The cut-off date is built from tmpYear as the year. An estimate type of "0" cuts off
            // at June 30, and any other value at December 31. The query compares tmpYear with
            // cysalinYear, so the same number serves both as the date's year and as the record year.
            if (tmpEstimateType == "0")
                tmpD = DBConvert.ToDate(tmpYear + "/06/30").Value;	
            else
                tmpD = DBConvert.ToDate(tmpYear + "/12/31").Value;	

            string tmpIsExchNo;
            // Report type 1 passes "0" for @isExchNo, and any other value passes "1".
            if (tmpReportType == 1)
                tmpIsExchNo = "0";
            else
                tmpIsExchNo = "1";

            // These names must match the @ variables in the query text; the Declare lines there
            // are SQL comments and set nothing.
            SqlParameter[] SqlParams ={ new SqlParameter("@cysalinYear", tmpYear), 
                                        new SqlParameter("@cysalinEDate", tmpD), 
                                        new SqlParameter("@isExchNo", tmpIsExchNo)
                                      };

            return MyLibrary.DataBaseExt.SelectQueryData(SQL, SqlParams);
        }

    }
}
