/*
 * Runs the fiscal-year audit detail query and returns its rows as a DataTable. SelectData picks a
 * cut-off date, then gets the finished query text from SelectAnySQL, which passes the fixed report
 * SQL through DataBaseExt.SelectExtension. It binds the year and cut-off as parameters and runs
 * the query with DataBaseExt.SelectQueryData. The SQL matches approved decision detail lines
 * against their summed prepayments and payments up to the cut-off.
 */
using System;
using System.Collections.Generic;
using System.Data;        //for DataTable
using System.Data.SqlClient;
using MyLibrary;

namespace DB.cysalinReports.DAT
{
    /// <summary>
    /// Builds the on-site audit detail report for one fiscal year, listing only items whose
    /// disbursed total is above zero.
    /// </summary>
    public class cysalinReport09
    {
        /// <summary>
        /// Subquery A lists decision detail lines of approved decisions. Subquery B unions
        /// prepayment amounts and payment cash, giving each branch a zero in the other column, then
        /// sums per five-part key. For example, prepayments of 100 and 50 plus cash of 30 give 180.
        /// Rows count only when approved, when they have an exchange number and when their pass
        /// date is on or before the cut-off. Lines with no such rows get a NULL total from the LEFT
        /// JOIN, and the final WHERE drops them along with zero totals.
        /// </summary>
        protected string SelectAnySQL(string pSELECT, string pWHERE, string pORDER) {
            // The SQL needs @cysalinYear and @cysalinEDate, bound in SelectData. Only items with inspect =
            // '1' and outlay codes starting with 04 (補助) or 0251 (委辦) are listed.
            string tmpSQL = @"
-- --就地審計明細表
-- Declare @cysalinYear As Int
-- Set @cysalinYear = 105
-- Declare @cysalinOutlayCode As nvarchar(10)
-- SET @cysalinOutlayCode = '7'

-- Declare	@cysalinEDate As date
-- Set @cysalinEDate = GETDATE()

SELECT 
	A.cysalinYear, A.cysalinApplyNo, A.cysalinApplySeq, A.cysalinDecideNo, A.cysalinDecideSeq, 
	A.cysalinOutlayCode,  A.cysalinTrustSubsidyName, 
    A.briraViaNo, A.briraViaName,
	B.累計核撥金額,
    (CASE WHEN A.cysalinOutlayCode LIKE '04%' THEN '補助' 
          WHEN A.cysalinOutlayCode LIKE '0251%' THEN '委辦' 
     END) 類別
FROM
(
	SELECT
		A.cysalinYear, A.cysalinApplyNo, AD.cysalinApplySeq, D.cysalinDecideNo, DD.cysalinDecideSeq, 
        DD.cysalinOutlayCode, A.cysalinTrustSubsidyName, 
		DD.briraViaNo, DD.briraViaName
	FROM 
		cysalinApply A
		INNER JOIN cysalinApplyDtl AD ON A.cysalinYear=AD.cysalinYear AND A.cysalinApplyNo=AD.cysalinApplyNo
		INNER JOIN cysalinDecide D 
			ON A.cysalinYear=D.cysalinYear AND A.cysalinApplyNo=D.cysalinApplyNo
				AND D.cysalinPassFlag = '1'
		--核定明細的資料對應會簽明細的tsbApplySeq
		INNER JOIN cysalinDecideDtl DD
			ON A.cysalinYear=DD.cysalinYear AND A.cysalinApplyNo=DD.cysalinApplyNo
				AND D.cysalinDecideNo=DD.cysalinDecideNo AND AD.cysalinApplySeq=DD.cysalinApplySeq
				AND DD.inspect='1'
	WHERE A.cysalinYear = @cysalinYear
		AND (DD.cysalinOutlayCode LIKE '04%' OR DD.cysalinOutlayCode LIKE '0251%')
) A
LEFT JOIN
(
	SELECT  P.cysalinYear, P.cysalinApplyNo, P.cysalinApplySeq, P.cysalinDecideNo, P.cysalinDecideSeq, 
            SUM(cysalinPreMoney) + SUM(cysalinCash) AS 累計核撥金額
	FROM
	(
		--預撥
		SELECT
			PPD.cysalinYear, PPD.cysalinApplyNo, PPD.cysalinApplySeq, PPD.cysalinDecideNo, PPD.cysalinDecideSeq,
			PPD.cysalinMoney AS cysalinPreMoney, 0 AS cysalinCash
		FROM
			cysalinPrePay PP 
			INNER JOIN cysalinPrePayDtl PPD 
				ON PPD.cysalinYear = PP.cysalinYear
					AND PPD.cysalinApplyNo = PP.cysalinApplyNo AND PPD.cysalinDecideNo = PP.cysalinDecideNo
					AND PPD.cysalinPrePayYear = PP.cysalinPrePayYear AND PPD.cysalinPrePayNo = PP.cysalinPrePayNo
					AND PP.cysalinPassFlag = '1'
					AND PP.cysalinYear = @cysalinYear
		WHERE
			PPD.cysalinExchNo IS NOT NULL AND PPD.cysalinExchPassDate <= @cysalinEDate AND PPD.cysalinExchPassDate IS NOT NULL
		UNION ALL
		--核銷
		SELECT
			PD.cysalinYear, PD.cysalinApplyNo, PD.cysalinApplySeq, PD.cysalinDecideNo, PD.cysalinDecideSeq,
			0 AS cysalinPreMoney, PD.cysalinCash
		FROM
			cysalinPay P
			INNER JOIN cysalinPayDtl PD
				ON PD.cysalinYear = P.cysalinYear
					AND PD.cysalinApplyNo = P.cysalinApplyNo AND PD.cysalinDecideNo = P.cysalinDecideNo
					AND PD.cysalinPayYear = P.cysalinPayYear AND PD.cysalinPayNo = P.cysalinPayNo
					AND P.cysalinPassFlag = '1'
					AND P.cysalinYear = @cysalinYear
		WHERE 
			PD.cysalinExchNo IS NOT NULL AND PD.cysalinExchPassDate <= @cysalinEDate AND PD.cysalinExchPassDate IS NOT NULL
	) P
	GROUP BY 
		P.cysalinYear, P.cysalinApplyNo, P.cysalinApplySeq, P.cysalinDecideNo, P.cysalinDecideSeq
) B
ON A.cysalinYear = B.cysalinYear
				AND A.cysalinApplyNo = B.cysalinApplyNo AND A.cysalinDecideNo = B.cysalinDecideNo
				AND A.cysalinApplySeq = B.cysalinApplySeq AND A.cysalinDecideSeq = B.cysalinDecideSeq
WHERE B.累計核撥金額 > 0 AND B.累計核撥金額 IS NOT NULL
";
            // SelectData executes the string returned here, not the raw SQL text above.
            return DataBaseExt.SelectExtension(tmpSQL, pSELECT, pWHERE, pORDER);
        }

        private string GetSearchFilterSQL(Dictionary<string, string> pSearchValue) {
            string tmpWHERE = "";
            return tmpWHERE;
        }

        public DataTable SelectData(Dictionary<string, string> pSearchValue, Int32 tmptsbYear)
        {
            // The cut-off is today's date and time unless cysalinEDate is supplied.
            DateTime tmptsbEDate = DateTime.Now;
            // A null dictionary throws here. An empty one leaves the cut-off at the current time.
            if (pSearchValue.ContainsKey("cysalinEDate"))
            {
                string tmpStr = pSearchValue["cysalinEDate"];
                // TryParse sets the output to DateTime.MinValue when parsing fails, so it must be
                // reset here. Otherwise no pass date could be on or before the cut-off, and every
                // line would be dropped.
                if (!DateTime.TryParse(tmpStr, out tmptsbEDate)) tmptsbEDate = DateTime.Now;
            }
            // The result becomes the pWHERE part given to SelectAnySQL.
            String tmpWHERE = GetSearchFilterSQL(pSearchValue);
            // Rows are sorted by category first, so all 補助 rows appear together before or after
            // all 委辦 rows.
            String tmpSQL = SelectAnySQL("", tmpWHERE, " 類別, cysalinYear, cysalinApplyNo ");
            // These names must match the parameters used inside the SQL text.
            SqlParameter[] tmpParam ={
                                      new SqlParameter("@cysalinYear", (object) tmptsbYear)
                                     ,new SqlParameter("@cysalinEDate", (object) tmptsbEDate)
                                     };
            // The SQL uses the same parameter array for both the prepayment and payment branches.
            return DataBaseExt.SelectQueryData(tmpSQL, tmpParam);
        }

    }
}
