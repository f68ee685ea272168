/*
 * Builds and runs a detail report of commissioned items with outlay codes 281, 286, 287, 288 and
 * 28A, joined to spending amounts for one year and date range. SelectData turns optional search
 * values into parameterised AND clauses and passes them with a sort list to SelectAnySQL.
 * SelectAnySQL enriches approved records with contract data from tsbficEntrustPara and hands the
 * query to DataBaseExt.SelectExtension. SelectAnySQL2 wraps that text in a ROLLUP query giving
 * plan-level subtotals. The fixed year, date and audit parameters join the filter parameters
 * before DataBaseExt.SelectQueryData runs it.
 */
using System;
using System.Collections.Generic;

using System.Data;
using System.Data.SqlClient;

//資料存取
using MyLibrary;
using ShareFunc;

namespace DB.cysalinReportsF.DAT
{
    public class Report16
    {
        /// <summary>
        /// The LEFT JOIN keeps approved records that have no tsbficEntrustPara row, and each
        /// contract column then falls back to the GTD value. 合約金額 falls back further to
        /// cysalinMoney. PlanDate subtracts 1911 from the year and zero-pads month and day through
        /// RIGHT(100 + n, 2). For example, 2016-03-05 to 2016-12-31 gives '1050305-1051231'. A NULL
        /// in either date makes PlanDate NULL, and 計畫執行期間 then shows ''. Dates in style 111 read
        /// yyyy/mm/dd.
        /// </summary>
        protected String SelectAnySQL(String pSELECT, String pWHERE, String pORDER)
        {
            String tmpSQL = @"
    -- --基金_委託辦理計畫(事項)經費明細表
    -- Declare @cysalinYear As Int
    -- Set @cysalinYear = 105
    -- Declare @DateStart As datetime
    -- Set @DateStart = '2016/01/01'
    -- Declare @DateEnd As datetime
    -- Set @DateEnd = '2016/09/30'
	--------  ★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★  --------
	SELECT  X.cysalinApplyWordNum as 動支編號,
            X.cysalinYear, X.cysalinApplyNo, X.cysalinApplySeq, X.cysalinDecideNo, X.cysalinDecideSeq,
            X.oulOutlayCode, X.oulOutlayName,
            X.業務計畫代碼, X.業務計畫名稱, 
            X.工作計畫代碼,X.工作計畫名稱,
            X.分支計畫代碼, X.分支計畫名稱, 
            X.dptCode, X.dptName as 組室,
            ISNULL( REPLACE( dbo.fn_GettsbPayExchNoOrExchPassDate(X.cysalinYear, X.cysalinApplyNo, X.cysalinApplySeq, 
                                                                    X.cysalinDecideNo,X.cysalinDecideSeq,
			                                                        'cysalinExchPassDate','1','PayAndEstimate') , ',' , char(13)+char(10) 
                            ) , '' ) as 傳票日期,
            ISNULL( REPLACE( dbo.fn_GettsbPayExchNoOrExchPassDate(X.cysalinYear, X.cysalinApplyNo, X.cysalinApplySeq, 
                                                                    X.cysalinDecideNo,X.cysalinDecideSeq,
			                                                        'cysalinExchNo','1','PayAndEstimate') , ',' , char(13)+char(10) 
                            ) , '' ) as 傳票號碼,
            X.briraViaName AS 接受委託單位或個人名稱, X.cysalinTrustSubsidyName AS 委託辦理事項,   
            X.oulOutlayCode + X.oulOutlayName AS 用途別,
            X.cysalinHostName AS 主持人, X.briraViaRoleNo, X.cysalinCityName as 縣市別,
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
                GTD.oulOutlayCode, GTD.oulOutlayName , 
                GTD.cysalinTrustSubsidyName, GTD.dptCode, GTD.dptName,
                GTD.cysalinMarkUserNo, GTD.cysalinMemo ,
                GTD.cysalinWorkUserNo, GTD.cysalinPassDTime, 
                GTD.briraViaRoleNo, GTD.briraViaRoleName, GTD.cysalinCityName,
                GTD.cysalinCityAreaName, GTD.cysalinHostName, GTD.cysalinMoney, GTD.cysalinDecideDate,
                CAST( DATEPART(YY, FEP.PlanBDate) -1911 AS VARCHAR) +  
                RIGHT(CAST(100 + DATEPART(MM, FEP.PlanBDate) AS VARCHAR), 2) +   
                RIGHT(CAST(100 + DATEPART(DD, FEP.PlanBDate) AS VARCHAR), 2) + '-' +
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
        SELECT * FROM [dbo].[fn_GetMixDT](@cysalinYear, @cysalinYear, NULL, '28', @DateStart, @DateEnd, NULL, '1', @cysalinIsAudit)
	) Y
    ON  X.cysalinYear = Y.cysalinYear 
    AND X.cysalinApplyNo = Y.cysalinApplyNo AND X.cysalinApplySeq = Y.cysalinApplySeq 
    AND X.cysalinDecideNo = Y.cysalinDecideNo AND X.cysalinDecideSeq = Y.cysalinDecideSeq
    -- ORDER BY X.cysalinApplyWordNum, X.cysalinDecideSeq
	--------  ★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★  --------
";

             // 金額 is 估列金額 + 費用 − 估列高估沖銷金額 − 核銷繳回金額, e.g. 100 + 50 − 20 − 10 = 120. It is NULL when
             // any term is NULL. The INNER JOIN keeps only records with a matching fn_GetMixDT row
             // for the '28' family on all five keys.
             return DataBaseExt.SelectExtension(tmpSQL, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// Produces AND clauses and fills pParms with one bound parameter per clause. A null or
        /// empty dictionary, a missing key or an empty value contributes nothing, and with no
        /// filters the result is an empty string.
        /// </summary>
        private string GetSearchFilterSQL(Dictionary<String, String> pSearchValue, List<SqlParameter> pParms)
        {
            String tmpSQL = "";
            String tmpCol = "";
            
            if (pSearchValue != null && pSearchValue.Count > 0)
            {
                //用途別
                tmpCol = "OutlayCode";
                if (pSearchValue.ContainsKey(tmpCol) && !String.IsNullOrEmpty(pSearchValue[tmpCol]))
                {
                    // Contains match, so part of an outlay code or name is enough to select it.
                    tmpSQL += "AND 用途別 LIKE '%' + @fltOutlayCode + '%' " + Environment.NewLine;
                    pParms.Add(new SqlParameter("@fltOutlayCode", pSearchValue[tmpCol]));
                }

                //分支計畫
                tmpCol = "cysalinPlanCode";
                if (pSearchValue.ContainsKey(tmpCol) && !String.IsNullOrEmpty(pSearchValue[tmpCol]))
                {
                    // Only the text between the first and second underscore is used: 'P_0101'
                    // filters on '0101'. The value must contain an underscore, or tmpPlanArr[1]
                    // throws.
                    String[] tmpPlanArr = pSearchValue[tmpCol].Split('_');
                    tmpSQL += "AND A.分支計畫代碼 LIKE '%' + @fltPlanCode + '%' " + Environment.NewLine;
                    pParms.Add(new SqlParameter("@fltPlanCode", tmpPlanArr[1]));
                }

                //承辦單位(科室)
                tmpCol = "codDepartName";
                if (pSearchValue.ContainsKey(tmpCol) && !String.IsNullOrEmpty(pSearchValue[tmpCol]))
                {
                    // Exact match on dptCode, where the other filters use LIKE.
                    tmpSQL += "AND A.dptCode = @fltDepartCode " + Environment.NewLine;
                    pParms.Add(new SqlParameter("@fltDepartCode", pSearchValue[tmpCol]));
                }

                //委託辦理事項
                tmpCol = "cysalinTrustSubsidyName";
                if (pSearchValue.ContainsKey(tmpCol) && !String.IsNullOrEmpty(pSearchValue[tmpCol]))
                {
                    tmpSQL += "AND A.委託辦理事項 LIKE '%' + @fltTrustSubsidyName + '%' " + Environment.NewLine;
                    pParms.Add(new SqlParameter("@fltTrustSubsidyName", pSearchValue[tmpCol]));
                }

                //接受委託單位或個人名稱
                tmpCol = "briraViaName";
                if (pSearchValue.ContainsKey(tmpCol) && !String.IsNullOrEmpty(pSearchValue[tmpCol]))
                {
                    tmpSQL += "AND A.接受委託單位或個人名稱 LIKE '%' + @fltPayeeName + '%' " + Environment.NewLine;
                    pParms.Add(new SqlParameter("@fltPayeeName", pSearchValue[tmpCol]));
                }
            }

            return tmpSQL;
        }

        /// <summary>
        /// The marker is swapped in as text, so pSELECT must be a complete query that can stand as
        /// derived table D. HAVING removes the grand total and the partial levels where only
        /// 接受委託單位或個人名稱 is rolled up. That leaves detail rows and subtotals per 分支計畫, 工作計畫 and 業務計畫.
        /// On a subtotal, 計畫名稱 shows the name of the level being summed, and 合約金額 and 金額 add up
        /// every detail row below it.
        /// </summary>
        protected string SelectAnySQL2(String pSELECT)
        {
            string tmpSQL = @"
SELECT  (CASE WHEN GROUPING(動支編號)=0 THEN MAX(組室) ELSE '' END) as 組室別,
        (CASE WHEN GROUPING(業務計畫代碼)=1 THEN '合計'
              WHEN GROUPING(工作計畫代碼)=1 THEN MAX(業務計畫名稱)
              WHEN  GROUPING(分支計畫代碼)=1 THEN MAX(工作計畫名稱)
              WHEN  GROUPING(動支編號)=1 THEN MAX(分支計畫名稱)
              ELSE '' END) as 計畫名稱,
        (CASE WHEN GROUPING(動支編號)=0 THEN MAX(動支編號) ELSE '' END) as 動支編號,
        (CASE WHEN GROUPING(動支編號)=0 THEN MAX(傳票日期) ELSE '' END) as 傳票日期,
        (CASE WHEN GROUPING(動支編號)=0 THEN MAX(傳票號碼) ELSE '' END) as 傳票號碼,
        (CASE WHEN GROUPING(動支編號)=0 THEN MAX(接受委託單位或個人名稱) ELSE '' END) as 接受委託單位或個人名稱,
        (CASE WHEN GROUPING(動支編號)=0 THEN MAX(委託辦理事項) ELSE '' END) as 委託辦理事項,
        (CASE WHEN GROUPING(動支編號)=0 THEN MAX(用途別) ELSE '' END) as 用途別,
        (CASE WHEN GROUPING(動支編號)=0 THEN MAX(主持人) ELSE '' END) as 主持人,
        SUM(合約金額) as 合約金額,
        (CASE WHEN GROUPING(動支編號)=0 THEN MAX(訂約日期) ELSE '' END) as 訂約日期,
        (CASE WHEN GROUPING(動支編號)=0 THEN MAX(完成時間_預訂) ELSE '' END) as 完成時間_預訂,
        (CASE WHEN GROUPING(動支編號)=0 THEN MAX(完成時間_實際) ELSE '' END) as 完成時間_實際,
        (CASE WHEN GROUPING(動支編號)=0 THEN MAX(計畫執行期間) ELSE '' END) as 計畫執行期間,
        SUM(金額) as 金額,
        (CASE WHEN GROUPING(動支編號)=0 THEN MAX(縣市別) ELSE '' END) as 縣市別
FROM 
(
@{ReplaceSQL}
) D
GROUP BY 業務計畫代碼, 工作計畫代碼, 分支計畫代碼, 動支編號, 用途別, 接受委託單位或個人名稱 WITH ROLLUP 
HAVING GROUPING(業務計畫代碼)=0 and (GROUPING(動支編號) = GROUPING(接受委託單位或個人名稱))
ORDER BY 業務計畫代碼, 工作計畫代碼, 分支計畫代碼, 用途別, 組室別, 動支編號 ,傳票日期

";
            // Rolled-up codes are NULL and sort first in ascending order, so each subtotal is
            // listed before the detail rows it covers.
            tmpSQL = tmpSQL.Replace("@{ReplaceSQL}", pSELECT);

            return tmpSQL; 
        }

        /// <summary>
        /// pSearchValue must hold DateStart, DateEnd and cysalinIsAudit. A missing key throws
        /// KeyNotFoundException, even though GetSearchFilterSQL accepts null.
        /// </summary>
        public DataTable SelectData(Dictionary<string, string> pSearchValue, int tmptsbYear)
        {
            List<SqlParameter> tmpFilterParms = new List<SqlParameter>();
            // The filter is built first so that its parameters exist when the parameter list is
            // assembled.
            String tmpFilter = GetSearchFilterSQL(pSearchValue, tmpFilterParms);

            // The sort list names aliases of the inner query and is handed to SelectExtension
            // along with the filter.
            String tmpSQL = SelectAnySQL("", tmpFilter, "用途別, 業務計畫代碼,工作計畫代碼,分支計畫代碼,dptCode");

            string sSQL = "";
            sSQL = SelectAnySQL2(tmpSQL);

            // @cysalinYear comes from tmptsbYear and serves both the decide data and both year
            // arguments of fn_GetMixDT.
            List<SqlParameter> parms = new List<SqlParameter>{
                    new SqlParameter("@cysalinYear", tmptsbYear),
                    new SqlParameter("@DateStart", ShareFunc.DBConvert.ToDate(pSearchValue["DateStart"])),
                    new SqlParameter("@DateEnd", ShareFunc.DBConvert.ToDate(pSearchValue["DateEnd"])),
                    new SqlParameter("@cysalinIsAudit", pSearchValue["cysalinIsAudit"])
                };
            // The @flt names of the filter parameters never collide with the four fixed names
            // above.
            parms.AddRange(tmpFilterParms);

            return DataBaseExt.SelectQueryData(sSQL, parms.ToArray());
        }
    }
}
