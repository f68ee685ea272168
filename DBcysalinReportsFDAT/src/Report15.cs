/*
 * Builds and runs a detail report of approved items whose outlay codes fall in the 72 family,
 * joined to spending amounts for one year and date range. SelectData first turns optional search
 * values into AND clauses with bound parameters. It passes them and a sort list to SelectAnySQL,
 * which hands the base query to DataBaseExt.SelectExtension. SelectAnySQL2 then wraps that text as
 * a derived table and adds ROLLUP subtotals. The year, date and audit parameters are added last,
 * and the combined SQL runs through DataBaseExt.SelectQueryData.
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
    public class Report15
    {
        /// <summary>
        /// X holds the approved records for the year, and the INNER JOIN to fn_GetMixDT keeps only
        /// records that have a Y row matching on all five keys: year, apply no/seq and decide
        /// no/seq. For outlay years up to 105, codes beginning 721 or 722, or exactly 723, qualify.
        /// After 105, any code beginning 721, 722, 723 or 724 qualifies, so 7231 passes only in a
        /// later year. 實際支用金額 is 估列金額 + 費用 − 估列高估沖銷金額 − 核銷繳回金額, e.g. 100 + 50 − 20 − 10 = 120. It
        /// is NULL if any term is NULL.
        /// </summary>
        protected String SelectAnySQL(String pSELECT, String pWHERE, String pORDER)
        {
            // The approved amount uses ContractMoney from tsbficEntrustPara when it exists, and
            // cysalinMoney otherwise. The scalar subquery fails if one key matches more than one row
            // in that table.
            String tmpSQL = @"
    -- --基金_補(捐)助經費明細表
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
            X.briraViaName AS 受補捐助單位名稱, X.cysalinTrustSubsidyName AS 補捐助事項或用途,   
            X.oulOutlayCode + X.oulOutlayName AS 用途別,
		    ISNULL( CONVERT(decimal(12,0), ( SELECT  ContractMoney FROM tsbficEntrustPara FE 
                                             WHERE FE.cysalinYear=X.cysalinYear and FE.cysalinApplyNo=X.cysalinApplyNo 
                                             AND FE.cysalinApplySeq=X.cysalinApplySeq and FE.cysalinDecideNo=X.cysalinDecideNo 
                                             AND FE.cysalinDecideSeq=X.cysalinDecideSeq ) )
                  , CONVERT(decimal(12,0), X.cysalinMoney) ) AS 補捐助計畫核定金額,
		    Y.估列金額 + Y.費用 - Y.估列高估沖銷金額 - Y.核銷繳回金額 AS 實際支用金額,
		    Y.繳回金額 AS 賸餘款繳回金額,
		    X.briraViaRoleNo , X.cysalinCityName AS 縣市別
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
                GTD.cysalinTrustSubsidyName, GTD.cysalinDecideDate, 
                GTD.dptCode, GTD.dptName,
                GTD.cysalinMarkUserNo, GTD.cysalinMemo ,
                GTD.cysalinWorkUserNo, GTD.cysalinPassDTime, 
                GTD.briraViaRoleNo, GTD.briraViaRoleName, 
                GTD.cysalinCityName, GTD.cysalinCityAreaName,
                GTD.cysalinHostName, GTD.cysalinMoney,
			    GTD.cysalinContractDTime, GTD.cysalinContractMoney
		FROM dbo.fn_GetCysalinDecideDT(@cysalinYear, '1') GTD
		WHERE GTD.cysalinYear = GTD.cysalinOutlayYear -- 只顯示當年度資料
		    --20161108 AND ( GTD.oulOutlayCode = N'721' OR GTD.oulOutlayCode = N'722' OR GTD.oulOutlayCode = N'723' )
            --721 -> 724，722 -> 722、723，723 -> 721
			AND ( ((GTD.oulOutlayCode LIKE N'721%' OR GTD.oulOutlayCode LIKE N'722%' OR GTD.oulOutlayCode = N'723') AND GTD.cysalinOutlayYear <= 105)
				OR ((GTD.oulOutlayCode LIKE N'724%' OR GTD.oulOutlayCode LIKE N'722%' OR GTD.oulOutlayCode LIKE N'723%'
					OR GTD.oulOutlayCode LIKE N'721%') AND GTD.cysalinOutlayYear > 105)
			)
		------------------　　核定資料 End 　　-----------------
	) X
	INNER JOIN
    (
        -- 只顯示當年度資料(cysalinYear = cysalinOutlayYear)，且只抓 72 向下用途別。（核定再更細部去抓。）
        -- 參數：（ 年度 , 計畫年度 , 計畫科目 , 用途別 , 起始日期 , 結束日期 , 案件類別 , 是否有傳票號碼 ）
        SELECT * FROM [dbo].[fn_GetMixDT](@cysalinYear, @cysalinYear, NULL, '72', @DateStart, @DateEnd, NULL, '1', @cysalinIsAudit)
	) Y
    ON  X.cysalinYear = Y.cysalinYear 
    AND X.cysalinApplyNo = Y.cysalinApplyNo AND X.cysalinApplySeq = Y.cysalinApplySeq 
    AND X.cysalinDecideNo = Y.cysalinDecideNo AND X.cysalinDecideSeq = Y.cysalinDecideSeq
    -- ORDER BY X.cysalinApplyWordNum, X.cysalinDecideSeq
	--------  ★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★  --------
";

             // The voucher date and number columns turn each comma in the function's result into
             // CR LF, so several values stack in one cell, and a NULL result becomes ''. The
             // aliases defined in this query are the names that GetSearchFilterSQL, the sort list
             // and SelectAnySQL2 refer to, so renaming one means changing those too.
             return DataBaseExt.SelectExtension(tmpSQL, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// Turns optional search values into SQL AND clauses and adds one SqlParameter to pParms
        /// per clause, so user text is bound rather than spliced in. A null or empty dictionary, a
        /// missing key or an empty value adds nothing, and with no filters the result is an empty
        /// string.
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
                    // This is a contains match: an input of 72 matches any 用途別 text holding 72
                    // anywhere, code or name.
                    tmpSQL += "AND 用途別 LIKE '%' + @fltOutlayCode + '%' " + Environment.NewLine;
                    pParms.Add(new SqlParameter("@fltOutlayCode", pSearchValue[tmpCol]));
                }

                //分支計畫
                tmpCol = "cysalinPlanCode";
                if (pSearchValue.ContainsKey(tmpCol) && !String.IsNullOrEmpty(pSearchValue[tmpCol]))
                {
                    // The value must contain an underscore, and only the second segment is used:
                    // 'P_0101' filters on '0101', and 'P_01_02' on '01'. A value with no
                    // underscore makes tmpPlanArr[1] throw.
                    String[] tmpPlanArr = pSearchValue[tmpCol].Split('_');
                    tmpSQL += "AND A.分支計畫代碼 LIKE '%' + @fltPlanCode + '%' " + Environment.NewLine;
                    pParms.Add(new SqlParameter("@fltPlanCode", tmpPlanArr[1]));
                }

                //承辦單位(科室)
                tmpCol = "codDepartName";
                if (pSearchValue.ContainsKey(tmpCol) && !String.IsNullOrEmpty(pSearchValue[tmpCol]))
                {
                    // Department is an exact match on dptCode, unlike the LIKE filters around it.
                    tmpSQL += "AND A.dptCode = @fltDepartCode " + Environment.NewLine;
                    pParms.Add(new SqlParameter("@fltDepartCode", pSearchValue[tmpCol]));
                }

                //受補捐助事項或用途
                tmpCol = "cysalinTrustSubsidyName";
                if (pSearchValue.ContainsKey(tmpCol) && !String.IsNullOrEmpty(pSearchValue[tmpCol]))
                {
                    tmpSQL += "AND A.補捐助事項或用途 LIKE '%' + @fltTrustSubsidyName + '%' " + Environment.NewLine;
                    pParms.Add(new SqlParameter("@fltTrustSubsidyName", pSearchValue[tmpCol]));
                }

                //受補捐助單位名稱
                tmpCol = "briraViaName";
                if (pSearchValue.ContainsKey(tmpCol) && !String.IsNullOrEmpty(pSearchValue[tmpCol]))
                {
                    tmpSQL += "AND A.受補捐助單位名稱 LIKE '%' + @fltPayeeName + '%' " + Environment.NewLine;
                    pParms.Add(new SqlParameter("@fltPayeeName", pSearchValue[tmpCol]));
                }
            }

            return tmpSQL;
        }

        /// <summary>
        /// Wraps pSELECT as derived table D. It does this by plain text replacement of the
        /// @{ReplaceSQL} marker, which is not a SQL parameter. WITH ROLLUP over six columns
        /// produces a subtotal row for each prefix of the GROUP BY list. HAVING drops the grand
        /// total and keeps a level only when 動支編號 and 受補捐助單位名稱 are both grouped or both not. What
        /// survives is detail rows plus subtotals per 分支計畫, 工作計畫 and 業務計畫.
        /// </summary>
        protected string SelectAnySQL2(String pSELECT)
        {
            string tmpSQL = @"
SELECT  (CASE WHEN GROUPING(動支編號)=0 THEN MAX(組室) ELSE '' END) as 組室別
        ,(CASE WHEN GROUPING(業務計畫代碼)=1 THEN '合計'
               WHEN GROUPING(工作計畫代碼)=1 THEN MAX(業務計畫名稱)
               WHEN GROUPING(分支計畫代碼)=1 THEN MAX(工作計畫名稱)
		       WHEN GROUPING(動支編號)=1 THEN MAX(分支計畫名稱)
		       ELSE '' END) as 計畫名稱 
        ,(CASE WHEN GROUPING(動支編號)=0 THEN MAX(受補捐助單位名稱) ELSE '' END) as 受補捐助單位名稱
        ,(CASE WHEN GROUPING(動支編號)=0 THEN MAX(補捐助事項或用途) ELSE '' END) as 補捐助事項或用途
        ,(CASE WHEN GROUPING(動支編號)=0 THEN MAX(用途別) ELSE '' END) as 用途別
        ,(CASE WHEN GROUPING(動支編號)=0 THEN MAX(傳票日期) ELSE '' END) as 傳票日期
        ,(CASE WHEN GROUPING(動支編號)=0 THEN MAX(傳票號碼) ELSE '' END) as 傳票號碼
        ,(CASE WHEN GROUPING(動支編號)=0 THEN MAX(縣市別) ELSE '' END) as 縣市別
        ,(CASE WHEN GROUPING(動支編號)=0 THEN MAX(分支計畫代碼) ELSE '' END) as 分支計畫代號
        ,(CASE WHEN GROUPING(動支編號)=0 THEN MAX(oulOutlayCode) ELSE '' END) as oulOutlayCode
        ,SUM(補捐助計畫核定金額) as 補捐助計畫核定金額--,(CASE WHEN GROUPING(動支編號)=0 THEN MAX(預付費用沖轉字號) ELSE '' END) as 預付費用沖轉字號
        ,SUM(實際支用金額) as 實際支用金額,
        SUM(賸餘款繳回金額) as 賸餘款繳回金額
FROM 
(
@{ReplaceSQL}
) D
GROUP BY 業務計畫代碼, 工作計畫代碼, 分支計畫代碼, 動支編號, 用途別, 受補捐助單位名稱 WITH ROLLUP 
HAVING GROUPING(業務計畫代碼)=0 and (GROUPING(動支編號) = GROUPING(受補捐助單位名稱))
ORDER BY 業務計畫代碼, 工作計畫代碼, 分支計畫代碼, 用途別, 組室別, 動支編號 ,傳票日期
";
            // 計畫名稱 names the level being totalled: a 分支計畫 subtotal shows 分支計畫名稱, and a 工作計畫
            // subtotal shows 工作計畫名稱. Detail rows get ''. Rolled-up codes are NULL, and SQL Server
            // sorts NULL first in ascending order, so each subtotal comes before the detail rows
            // it sums.
            tmpSQL = tmpSQL.Replace("@{ReplaceSQL}", pSELECT);

            return tmpSQL;


        }

        /// <summary>
        /// DateStart, DateEnd and cysalinIsAudit are required keys in pSearchValue. A missing key
        /// throws before any query runs.
        /// </summary>
        public DataTable SelectData(Dictionary<string, string> pSearchValue, int tmptsbYear)
        {
            List<SqlParameter> tmpFilterParms = new List<SqlParameter>();
            // The filter is built first so that tmpFilterParms is already filled when the full
            // parameter list is assembled below.
            String tmpFilter = GetSearchFilterSQL(pSearchValue, tmpFilterParms);

            String tmpSQL = SelectAnySQL("", tmpFilter, "業務計畫代碼, 工作計畫代碼, 分支計畫代碼, 用途別, dptCode, 動支編號");

            string sSQL = "";
            sSQL = SelectAnySQL2(tmpSQL);

            // tmptsbYear feeds @cysalinYear, which the SQL uses for the decide data and for both
            // year arguments of fn_GetMixDT.
            List<SqlParameter> parms = new List<SqlParameter>{
                    new SqlParameter("@cysalinYear", tmptsbYear),
                    new SqlParameter("@DateStart", ShareFunc.DBConvert.ToDate(pSearchValue["DateStart"])),
                    new SqlParameter("@DateEnd", ShareFunc.DBConvert.ToDate(pSearchValue["DateEnd"])),
                    new SqlParameter("@cysalinIsAudit", pSearchValue["cysalinIsAudit"])
                };
            // Filter parameters are appended after the four fixed ones, and their @flt prefix
            // keeps their names distinct from them.
            parms.AddRange(tmpFilterParms);

            return DataBaseExt.SelectQueryData(sSQL, parms.ToArray());
        }
    }
}
