/*
 * Returns one year's grant report as a DataTable, split by whether each grant has an audited
 * inspection. SelectData binds the year and asks SelectAnySQL for the query text. SelectAnySQL
 * fills the in or not-in placeholder from the type argument and passes the text through
 * DataBaseExt.SelectExtension. SelectData then runs the result with DataBaseExt.SelectQueryData.
 * The same type value therefore decides which of the two complementary grant sets comes back for
 * that year.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Web;

using MyLibrary;
using ShareFunction;

namespace DB.cysalinReportsF.DAT
{
    /// <summary>
    /// Has no fields, so one instance can serve repeated calls with different years and types.
    /// </summary>
    public class Report07
    {

        /// <summary>
        /// Builds the grant list for one year. Rows are compared with the inspected set by a
        /// composite key, word number-apply no-apply seq-decide no-decide seq, for example
        /// "X-3-1-2-1". Payee kind 2 is excluded, and the outlay year must match both budget years.
        /// After the ROLLUP, the outer filter keeps only detail rows and the per-work-plan subtotal
        /// rows. The grand total row and the partial subtotals per plan name are dropped. The ORDER
        /// BY puts each subtotal, whose null columns sort first, ahead of its detail rows.
        /// </summary>
        protected string SelectAnySQL(string pSELECT, string pWHERE, string pORDER, string type)
        {
            // For example, say plan P, grant N, paid 100 to agency A1 and 50 to A2. The ROLLUP
            // yields P/N/A1 100, P/N/A2 50, P/N/null 150, P/null/null 150 and null/null/null 150.
            // The outer filter keeps P/null/null 150, then P/N/A1 100 and P/N/A2 50, in that
            // order.
            string stSQL;
            // Rows whose briraVia join finds no match are also dropped, because a null
            // briraViaKind fails the <> N'2' test. The 工作計畫 scalar subquery must find at most one
            // level-3 plan per row, or SQL Server raises an error. When it finds none, the work
            // plan is null, and the outer filter removes that grant, since its rows look like the
            // grand total. Budget table F is grouped on both join columns, so each grant matches
            // at most one F row and its amount is not counted twice. Grants sharing work plan,
            // name and agency merge into one summed row.
            stSQL = @"
--Declare @cysalinYear As Int
--Set @cysalinYear = 105

select K.工作計畫名稱及編號,K.補助委辦計畫名稱,
	K.受補助或代辦機關名稱, K.補助計畫委辦費金額
from
(
	select G.工作計畫名稱及編號,G.補助委辦計畫名稱,
		G.受補助或代辦機關名稱, sum(補助計畫委辦費金額) as 補助計畫委辦費金額
	from
	(
		SELECT E.工作計畫 as 工作計畫名稱及編號,E.plnPlanName as 分支計畫,
			E.cysalinTrustSubsidyName as 補助委辦計畫名稱,
			E.briraViaName as 受補助或代辦機關名稱, E.cysalinMoney as 補助計畫委辦費金額
		from
		(
			SELECT  cysalinDecideDtl.cysalinYear, cysalinDecideDtl.cysalinApplyNo, 
					cysalinDecideDtl.cysalinApplySeq, cysalinDecideDtl.cysalinDecideNo, cysalinDecideDtl.cysalinDecideSeq,
					cysalinDecideDtl.briraViaNo, cysalinApply.cysalinApplyWordNum, 
					cysalinApply.cysalinApplyWordNum +'-'+ convert(varchar,cysalinDecideDtl.cysalinApplyNo) +'-'+ 
					convert(varchar,cysalinDecideDtl.cysalinApplySeq) +'-'+ convert(varchar,cysalinDecideDtl.cysalinDecideNo) +'-'+ 
					convert(varchar,cysalinDecideDtl.cysalinDecideSeq) as 會簽編號,
					codDepartName.dptName,   
					dbo.fn_GetLevelPlan(cysalinApplyDtl.cysalinOutlayYear, cysalinApplyDtl.cysalinPlanCode, 'code' , 2) AS 業務計畫代碼,
					dbo.fn_GetLevelPlan(cysalinApplyDtl.cysalinOutlayYear, cysalinApplyDtl.cysalinPlanCode, 'name' , 2) AS 業務計畫名稱,
					dbo.fn_GetLevelPlan(cysalinApplyDtl.cysalinOutlayYear, cysalinApplyDtl.cysalinPlanCode, 'code' , 3) AS 工作計畫代碼,
					(SELECT  plnAliasNo+char(13)+char(10)+plnPlanName
						FROM codPlanCode
						WHERE (codCodeVer = cysalinApplyDtl.cysalinBgtYear) AND (cysalinApplyDtl.cysalinPlanCode LIKE plnPlanCode + '%') 
						AND (plnLevel = 3) 
					) 
					AS 工作計畫,
					ISNULL(cysalinApplyDtl.cysalinPlanCode,cysalinApply.cysalinPlanCode) as cysalinPlanCode, 
					codPlanCode.plnPlanName, cysalinApply.cysalinTrustSubsidyName, CONVERT(decimal,cysalinDecideDtl.cysalinMoney) AS cysalinMoney,  
					briraVia.briraViaName, briraVia.briraViaKind, 
					cysalinDecideDtl.cysalinOutlayCode 
			FROM    codOutlayCode INNER JOIN
					cysalinApplyDtl INNER JOIN
					cysalinApply ON cysalinApplyDtl.cysalinYear = cysalinApply.cysalinYear AND 
					cysalinApplyDtl.cysalinApplyNo = cysalinApply.cysalinApplyNo LEFT OUTER JOIN
					codPlanCode AS codPlanCode ON codPlanCode.codCodeVer = ISNULL(cysalinApplyDtl.cysalinOutlayYear, 
					cysalinApply.cysalinBgtYear) AND codPlanCode.plnPlanCode = ISNULL(cysalinApplyDtl.cysalinPlanCode, 
					cysalinApply.cysalinPlanCode) INNER JOIN
					cysalinDecide INNER JOIN
					cysalinDecideDtl ON cysalinDecide.cysalinYear = cysalinDecideDtl.cysalinYear AND 
					cysalinDecide.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
					cysalinDecide.cysalinDecideNo = cysalinDecideDtl.cysalinDecideNo ON 
					cysalinApplyDtl.cysalinYear = cysalinDecideDtl.cysalinYear AND 
					cysalinApplyDtl.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
					cysalinApplyDtl.cysalinApplySeq = cysalinDecideDtl.cysalinApplySeq ON 
					codOutlayCode.codCodeVer = cysalinDecideDtl.cysalinOutlayYear AND 
					codOutlayCode.oulOutlayCode = cysalinDecideDtl.cysalinOutlayCode LEFT OUTER JOIN
					codDepartName ON cysalinDecide.cysalinWorkUnitNo = codDepartName.dptCode LEFT OUTER JOIN
					briraVia ON cysalinDecideDtl.briraViaNo = briraVia.briraViaNo
			WHERE   cysalinApply.cysalinYear=@cysalinYear  and  (briraVia.briraViaKind <> N'2') 
			and cysalinApply.cysalinBgtYear=cysalinDecideDtl.cysalinOutlayYear
			and cysalinDecideDtl.cysalinOutlayYear=cysalinDecideDtl.cysalinBgtYear 
			and cysalinApply.cysalinApplyWordNum +'-'+ convert(varchar,cysalinDecideDtl.cysalinApplyNo) +'-'+ 
					convert(varchar,cysalinDecideDtl.cysalinApplySeq) +'-'+ convert(varchar,cysalinDecideDtl.cysalinDecideNo) +'-'+ 
					convert(varchar,cysalinDecideDtl.cysalinDecideSeq)  
                @{tmpInorNorNot}   --not in
			(
				SELECT   
						cysalinApply.cysalinApplyWordNum +'-'+ convert(varchar,cysalinInspect.cysalinApplyNo) +'-'+ 
						convert(varchar,cysalinInspect.cysalinApplySeq) +'-'+ convert(varchar,cysalinInspect.cysalinDecideNo) +'-'+ 
						convert(varchar,cysalinInspect.cysalinDecideSeq) as 會簽編號
				FROM    codOutlayCode INNER JOIN
						cysalinApplyDtl INNER JOIN
						cysalinApply ON cysalinApplyDtl.cysalinYear = cysalinApply.cysalinYear AND 
						cysalinApplyDtl.cysalinApplyNo = cysalinApply.cysalinApplyNo LEFT OUTER JOIN
						codPlanCode AS codPlanCode ON codPlanCode.codCodeVer = ISNULL(cysalinApplyDtl.cysalinOutlayYear, 
						cysalinApply.cysalinBgtYear) AND codPlanCode.plnPlanCode = ISNULL(cysalinApplyDtl.cysalinPlanCode, 
						cysalinApply.cysalinPlanCode) INNER JOIN
						cysalinDecide INNER JOIN
						cysalinDecideDtl ON cysalinDecide.cysalinYear = cysalinDecideDtl.cysalinYear AND 
						cysalinDecide.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
						cysalinDecide.cysalinDecideNo = cysalinDecideDtl.cysalinDecideNo ON 
						cysalinApplyDtl.cysalinYear = cysalinDecideDtl.cysalinYear AND 
						cysalinApplyDtl.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
						cysalinApplyDtl.cysalinApplySeq = cysalinDecideDtl.cysalinApplySeq ON 
						codOutlayCode.codCodeVer = cysalinDecideDtl.cysalinOutlayYear AND 
						codOutlayCode.oulOutlayCode = cysalinDecideDtl.cysalinOutlayCode INNER JOIN
						cysalinInspect ON cysalinDecideDtl.cysalinYear = cysalinInspect.cysalinYear AND 
						cysalinDecideDtl.cysalinApplyNo = cysalinInspect.cysalinApplyNo AND 
						cysalinDecideDtl.cysalinApplySeq = cysalinInspect.cysalinApplySeq AND 
						cysalinDecideDtl.cysalinDecideNo = cysalinInspect.cysalinDecideNo AND 
						cysalinDecideDtl.cysalinDecideSeq = cysalinInspect.cysalinDecideSeq LEFT OUTER JOIN
						codDepartName ON cysalinDecide.cysalinWorkUnitNo = codDepartName.dptCode LEFT OUTER JOIN
						briraVia ON cysalinDecideDtl.briraViaNo = briraVia.briraViaNo
				WHERE   cysalinInspect.cysalinYear=@cysalinYear  and  (briraVia.briraViaKind <> N'2') 
				and cysalinApply.cysalinBgtYear=cysalinDecideDtl.cysalinOutlayYear
				AND cysalinDecideDtl.cysalinOutlayYear=cysalinDecideDtl.cysalinBgtYear 
				and (cysalinDecideDtl.cysalinCaseKind='0' or cysalinDecideDtl.cysalinCaseKind='1' )
				--and cysalinApply.cysalinKindNum='Case'
				and isnull(cysalinInspect.cysalinAuditFlag,'0')='1'
			)
		) E
		left join 
		(
			SELECT  bgtYear,bgtPlanCode, sum(convert(decimal,bgtMoney)) as bgtMoney
			FROM    bgtBudget
			where bgtYear=@cysalinYear
			--and (bgtOutlayCode like '72%' or bgtOutlayCode like '04%')
			and (bgtBudget.bgtKind = '3' or bgtBudget.bgtKind = '4')
			group by bgtYear,bgtPlanCode
		) F
		on E.cysalinYear=F.bgtYear and  E.cysalinPlanCode=F.bgtPlanCode 
	) G
	group by 
	rollup (G.工作計畫名稱及編號,G.補助委辦計畫名稱,G.受補助或代辦機關名稱)
	--order by G.工作計畫名稱及編號,G.補助委辦計畫名稱,G.受補助或代辦機關名稱
) K
where (K.工作計畫名稱及編號 is not null
and K.補助委辦計畫名稱 is not null 
and K.受補助或代辦機關名稱 is not null)
or (K.工作計畫名稱及編號 is not null
and K.補助委辦計畫名稱 is null 
and K.受補助或代辦機關名稱 is null)
order by K.工作計畫名稱及編號,K.補助委辦計畫名稱,K.受補助或代辦機關名稱
";
            // Type "1" puts "not in" in the placeholder, so the report lists decided grants that
            // have no audited inspection. Type "2" puts "in", so it lists only grants with an
            // inspection whose audit flag is 1. Any other value leaves "@{tmpInorNorNot}" in the
            // text, and the SQL then fails to parse.
            if (type == "1")
            {
                // The placeholder sits between the composite key and the parenthesised subquery,
                // so only a bare operator fits there. With NOT IN, a single null key from the
                // subquery makes the test unknown for every row, and the report comes back empty.
                // Such a null key arises when the word number is null and string concatenation
                // with null yields null.
                stSQL = stSQL.Replace("@{tmpInorNorNot}", " not in");
            }
            else if (type == "2")
            {
                stSQL = stSQL.Replace("@{tmpInorNorNot}", "in");
            }           

            // pSELECT, pWHERE and pORDER are handed to SelectExtension unchanged. SelectData
            // always passes empty strings for them.
            return DataBaseExt.SelectExtension(stSQL, pSELECT, pWHERE, pORDER);
        }

        public DataTable SelectData(int tmptsbYear, string type)
        {
            string stSQL = SelectAnySQL("", "", "", type);

            // tmptsbYear is a variable, not the literal 0, so this binds through the (string,
            // object) constructor. SQL Server then receives an Int value even when the year is 0.
            SqlParameter[] pParms = new SqlParameter[]
            {
                new SqlParameter("@cysalinYear", tmptsbYear)
            };

            // The single @cysalinYear parameter feeds three places: the decided-grant year, the
            // inspection year inside the key subquery, and the bgtBudget year filter. All three
            // therefore always refer to the same year.
            return DataBaseExt.SelectQueryData(stSQL, pParms);
        }
    }
}
