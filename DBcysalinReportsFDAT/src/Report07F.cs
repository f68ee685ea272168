/*
 * Builds and runs a SQL Server query that totals approved amounts for one year, grouped down a
 * six-level hierarchy: business plan, work plan, branch plan, outlay, subsidy plan name and
 * recipient. SelectAnySQL writes the query text and hands it, with optional SELECT, WHERE and
 * ORDER parts, to DataBaseExt.SelectExtension. SelectData asks for that text with a fixed report
 * order. It then binds the year and an audit flag, and runs the query through
 * DataBaseExt.SelectQueryData. The class keeps no state, so each call builds the text again.
 */
using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using System.Collections.Generic;

namespace DB.cysalinReportsF.DAT
{
    /// <summary>
    //原始憑證留存各領受機關明細表
    /// </summary>
    public class Report07F
    {
        /// <summary>       
        /// 查詢-可下SELECT WHERE ORDER條件
        /// </summary>
        /// <param name="pSELECT">SELECT</param>
        /// <param name="pWHERE">WHERE</param>
        /// <param name="pORDER">ORDER</param>
        /// <returns>DataTable</returns>
        protected string SelectAnySQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Each record's business, work and branch plan names come from codPlanCode rows at
            // levels 2, 3 and 4 whose code is a prefix of the record's plan code. A scalar
            // subquery errors if two rows match. ROLLUP adds subtotal rows with trailing NULL
            // columns, and 層 records the depth as 'A', the first character of the business plan
            // name, and a digit from 1 to 5. For example, a work plan subtotal gives 'A' + that
            // character + '2'. The grand total ('A0') and the ROLLUP rows with a subsidy name but
            // no recipient (層 '') are removed by the outer WHERE.
            string SQL = "";
            // The query returns two parts joined by UNION ALL. Outlay codes starting with 72 go to
            // the subsidy part and every other outlay code to the commissioned part. A row whose
            // outlay code join finds nothing has a NULL OC.oulOutlayCode, so both LIKE and NOT
            // LIKE reject it and it appears in neither part.
            SQL = @"
-- -- 基金_原始憑證留存各領受機關明細表(就地審計)
-- Declare @cysalinYear As Int
-- Set @cysalinYear = 105
-- Declare @cysalinAuditFlag As NVarChar(1)
-- Set @cysalinAuditFlag = ''

---------------------------------------------------------------------------------------------------------
SELECT 'A補助' as 區分, H.* 
FROM
(
	SELECT CASE WHEN k.業務計畫名稱 IS NULL 
										AND k.工作計畫名稱 IS NULL 
										AND k.分支計畫名稱 IS NULL 
										AND k.用途別 IS NULL 
										AND k.補助計畫名稱 IS NULL 
										AND k.受補助機關名稱 IS NULL THEN 'A' + '0' 
						 WHEN k.業務計畫名稱 IS NOT NULL -- NOT 
										AND k.工作計畫名稱 IS NULL 
										AND k.分支計畫名稱 IS NULL 
										AND k.用途別 IS NULL 
										AND k.補助計畫名稱 IS NULL 
										AND k.受補助機關名稱 IS NULL 
						 THEN 'A' + LEFT(k.業務計畫名稱, 1) + '1' 
						 WHEN k.業務計畫名稱 IS NOT NULL -- NOT 
										AND k.工作計畫名稱 IS NOT NULL -- NOT 
										AND k.分支計畫名稱 IS NULL 
										AND k.用途別 IS NULL 
										AND k.補助計畫名稱 IS NULL 
										AND k.受補助機關名稱 IS NULL 
						 THEN 'A' + LEFT(k.業務計畫名稱, 1) + '2' 
						 WHEN k.業務計畫名稱 IS NOT NULL -- NOT 
										AND k.工作計畫名稱 IS NOT NULL -- NOT 
										AND k.分支計畫名稱 IS NOT NULL -- NOT 
										AND k.用途別 IS NULL 
										AND k.補助計畫名稱 IS NULL 
										AND k.受補助機關名稱 IS NULL
						 THEN 'A' + LEFT(k.業務計畫名稱, 1) + '3' 
						 WHEN k.業務計畫名稱 IS NOT NULL -- NOT 
										AND k.工作計畫名稱 IS NOT NULL -- NOT 
										AND k.分支計畫名稱 IS NOT NULL -- NOT 
										AND k.用途別 IS NOT NULL -- NOT 
										AND k.補助計畫名稱 IS NULL 
										AND k.受補助機關名稱 IS NULL
						 THEN 'A' + LEFT(k.業務計畫名稱, 1) + '4' 
						 WHEN k.業務計畫名稱 IS NOT NULL -- NOT 
										AND k.工作計畫名稱 IS NOT NULL -- NOT 
										AND k.分支計畫名稱 IS NOT NULL -- NOT 
										AND k.用途別 IS NOT NULL -- NOT 
										AND k.補助計畫名稱 IS NOT NULL -- NOT 
										AND k.受補助機關名稱 IS NOT NULL -- NOT 
						 THEN 'A' + LEFT(k.業務計畫名稱, 1) + '5' 
						 ELSE '' 
		END AS 層, 		 
		K.業務計畫名稱,
		K.工作計畫名稱,
        K.分支計畫名稱,
        K.用途別, 
        K.補助計畫名稱,
        K.受補助機關名稱,
		K.補助計畫金額,
		'' as 預決算均經立法院審議,
		'' as 訂有會計制度,
		'' as 年度決算經會計師查核簽證,
		'' as 已設有會計單位,
		'' as 備註,
		'' as 屬公開徵求計畫,
		'' as 詢問衛生署醫事處醫療法人部分申報有無不良紀錄
	FROM
	(
		SELECT  G.業務計畫名稱, G.工作計畫名稱,
                G.分支計畫名稱, G.用途別, 
                G.補助計畫名稱, G.受補助機關名稱,
                SUM( ISNULL(G.補助計畫金額, 0) ) as 補助計畫金額
		FROM
		(
			SELECT  E.業務計畫代碼, E.業務計畫名稱,
				    E.工作計畫代碼, E.工作計畫名稱,
				    E.分支計畫代碼, E.分支計畫名稱, E.用途別,
				    E.補助計畫名稱,
				    E.受補助機關名稱, 
				    E.補助計畫金額
			FROM
			(
                SELECT  H.cysalinYear, H.plnPlanCode,
                        H.業務計畫代碼, H.業務計畫名稱,
				        H.工作計畫代碼, H.工作計畫名稱,
				        H.plnPlanCode as 分支計畫代碼, H.分支計畫名稱, H.用途別, 
				        H.cysalinTrustSubsidyName as 補助計畫名稱,
				        H.briraViaName as 受補助機關名稱, 
				        SUM(H.cysalinMoney) as 補助計畫金額
                FROM
                (
	                SELECT  DD.cysalinApplyWordNum, DD.cysalinYear, 
					        DD.cysalinApplyNo, DD.cysalinApplySeq, 
					        DD.cysalinDecideNo, DD.cysalinDecideSeq,
					        DD.cysalinApplyWordNum +'-'+ 
					        convert(varchar,DD.cysalinApplyNo) +'-'+ convert(varchar,DD.cysalinApplySeq) +'-'+ 
					        convert(varchar,DD.cysalinDecideNo) +'-'+ convert(varchar,DD.cysalinDecideSeq) as 會簽編號,
					        (	SELECT  plnPlanCode FROM codPlanCode
						        WHERE (codCodeVer = PC.codCodeVer) AND (PC.plnPlanCode LIKE plnPlanCode + '%') 
						        AND (plnLevel = 2) 
					        ) AS 業務計畫代碼,   
					        ( SELECT  dbo.fn_NumToCNum(right(plnPlanCode,1)) + '、' + plnPlanName
						        FROM codPlanCode
						        WHERE (codCodeVer = PC.codCodeVer) AND (PC.plnPlanCode LIKE plnPlanCode + '%') 
						        AND (plnLevel = 2) 
					        ) AS 業務計畫名稱, 
					        ( SELECT  plnPlanCode FROM codPlanCode
						        WHERE (codCodeVer = PC.codCodeVer) AND (PC.plnPlanCode LIKE plnPlanCode + '%') 
						        AND (plnLevel = 3) 
					        ) AS 工作計畫代碼,
					        ( SELECT  '(' + dbo.fn_NumToCNum(right(plnPlanCode,1)) + ')' + plnPlanName
						        FROM codPlanCode
						        WHERE (codCodeVer = PC.codCodeVer) AND (PC.plnPlanCode LIKE plnPlanCode + '%') 
						        AND (plnLevel = 3) 
					        ) AS 工作計畫名稱,
					        ( SELECT  right(plnPlanCode,1) + '.' + plnPlanName
						        FROM codPlanCode
						        WHERE (codCodeVer = PC.codCodeVer) AND (PC.plnPlanCode LIKE plnPlanCode + '%') 
						        AND (plnLevel = 4) 
					        ) AS 分支計畫名稱,
					        OC.oulOutlayCode + OC.oulOutlayName as 用途別,
					        PC.codCodeVer, PC.plnPlanCode, PC.plnPlanName, 
					        OC.oulOutlayCode, OC.oulOutlayName,
					        DD.briraViaName, 
					        CONVERT(DECIMAL, DD.核定金額) AS cysalinMoney, 
					        DD.cysalinTrustSubsidyName,
					        DD.cysalinWorkUnitNo, DN.dptName,
					        I.cysalinAuditFlag
	                FROM  vw_InspectData DD
		                LEFT OUTER JOIN codOutlayCode OC 
				                ON OC.codCodeVer = DD.cysalinOutlayYear
				                AND OC.oulOutlayCode = DD.cysalinOutlayCode
		                LEFT OUTER JOIN codPlanCode PC
				                ON PC.codCodeVer = DD.cysalinOutlayYear
				                AND PC.plnPlanCode = DD.cysalinPlanCode
		                LEFT OUTER JOIN codDepartName DN
				                ON DD.cysalinWorkUnitNo = DN.dptCode
		                LEFT OUTER JOIN cysalinInspect I 
				                ON I.cysalinYear = DD.cysalinYear 
				                AND I.cysalinApplyNo = DD.cysalinApplyNo
				                AND I.cysalinApplySeq = DD.cysalinApplySeq
				                AND I.cysalinDecideNo = DD.cysalinDecideNo
				                AND I.cysalinDecideSeq = DD.cysalinDecideSeq
	                WHERE DD.cysalinYear = @cysalinYear
		            AND OC.oulOutlayCode LIKE N'72%'
		            AND ISNULL(I.cysalinAuditFlag, '') = @cysalinAuditFlag -- 判斷審計狀態
                ) H
                GROUP BY H.cysalinYear, H.plnPlanCode,
                         H.業務計畫代碼, H.業務計畫名稱,
					     H.工作計畫代碼, H.工作計畫名稱,
					     H.plnPlanCode , H.分支計畫名稱, H.用途別, 
					     H.cysalinTrustSubsidyName, 
					     H.briraViaName
			) E
		) G
		GROUP BY
		ROLLUP (G.業務計畫名稱, G.工作計畫名稱, G.分支計畫名稱, G.用途別, G.補助計畫名稱, G.受補助機關名稱)
	) K
)H
WHERE H.業務計畫名稱 IS NOT NULL AND H.層 <> ''
---------------------------------------------------------------------------------------------------------

UNION ALL

---------------------------------------------------------------------------------------------------------
SELECT 'B委辦' as 區分,H.* from
(
	SELECT CASE WHEN k.業務計畫名稱 IS NULL 
										AND k.工作計畫名稱 IS NULL 
										AND k.分支計畫名稱 IS NULL 
										AND k.用途別 IS NULL 
										AND k.補助計畫名稱 IS NULL 
										AND k.受補助機關名稱 IS NULL THEN 'A' + '0' 
						 WHEN k.業務計畫名稱 IS NOT NULL -- NOT 
										AND k.工作計畫名稱 IS NULL 
										AND k.分支計畫名稱 IS NULL 
										AND k.用途別 IS NULL 
										AND k.補助計畫名稱 IS NULL 
										AND k.受補助機關名稱 IS NULL 
						 THEN 'A' + LEFT(k.業務計畫名稱, 1) + '1' 
						 WHEN k.業務計畫名稱 IS NOT NULL -- NOT 
										AND k.工作計畫名稱 IS NOT NULL -- NOT 
										AND k.分支計畫名稱 IS NULL 
										AND k.用途別 IS NULL 
										AND k.補助計畫名稱 IS NULL 
										AND k.受補助機關名稱 IS NULL 
						 THEN 'A' + LEFT(k.業務計畫名稱, 1) + '2' 
						 WHEN k.業務計畫名稱 IS NOT NULL -- NOT 
										AND k.工作計畫名稱 IS NOT NULL -- NOT 
										AND k.分支計畫名稱 IS NOT NULL -- NOT 
										AND k.用途別 IS NULL 
										AND k.補助計畫名稱 IS NULL 
										AND k.受補助機關名稱 IS NULL
						 THEN 'A' + LEFT(k.業務計畫名稱, 1) + '3' 
						 WHEN k.業務計畫名稱 IS NOT NULL -- NOT 
										AND k.工作計畫名稱 IS NOT NULL -- NOT 
										AND k.分支計畫名稱 IS NOT NULL -- NOT 
										AND k.用途別 IS NOT NULL -- NOT 
										AND k.補助計畫名稱 IS NULL 
										AND k.受補助機關名稱 IS NULL
						 THEN 'A' + LEFT(k.業務計畫名稱, 1) + '4' 
						 WHEN k.業務計畫名稱 IS NOT NULL -- NOT 
										AND k.工作計畫名稱 IS NOT NULL -- NOT 
										AND k.分支計畫名稱 IS NOT NULL -- NOT 
										AND k.用途別 IS NOT NULL -- NOT 
										AND k.補助計畫名稱 IS NOT NULL -- NOT 
										AND k.受補助機關名稱 IS NOT NULL -- NOT 
						 THEN 'A' + LEFT(k.業務計畫名稱, 1) + '5' 
						 ELSE '' 
		END AS 層, 		
		K.業務計畫名稱,
		K.工作計畫名稱,
        K.分支計畫名稱,
        K.用途別, 
        K.補助計畫名稱,
        K.受補助機關名稱,   
		K.補助計畫金額,
		'' as 預決算均經立法院審議,
		'' as 訂有會計制度,
		'' as 年度決算經會計師查核簽證,
		'' as 已設有會計單位,
		'' as 備註,
		'' as 屬公開徵求計畫,
		'' as 詢問衛生署醫事處醫療法人部分申報有無不良紀錄
	FROM
	(
		SELECT  G.業務計畫名稱, G.工作計畫名稱,
                G.分支計畫名稱, G.用途別,
                G.補助計畫名稱, G.受補助機關名稱,
			    SUM( ISNULL(G.補助計畫金額, 0) ) as 補助計畫金額
		FROM
		(
			SELECT  E.業務計畫代碼, E.業務計畫名稱,
                    E.工作計畫代碼, E.工作計畫名稱,
				    E.分支計畫代碼, E.分支計畫名稱, E.用途別,
				    E.補助計畫名稱,
				    E.受補助機關名稱, 
                    E.補助計畫金額
			FROM
			(
                SELECT  H.cysalinYear, H.plnPlanCode,
                        H.業務計畫代碼, H.業務計畫名稱,
				        H.工作計畫代碼, H.工作計畫名稱,
				        H.plnPlanCode as 分支計畫代碼, H.分支計畫名稱, H.用途別, 
				        H.cysalinTrustSubsidyName as 補助計畫名稱,
				        H.briraViaName as 受補助機關名稱, 
				        SUM(H.cysalinMoney) as 補助計畫金額
                FROM
                (
	                SELECT  DD.cysalinApplyWordNum, DD.cysalinYear, 
					        DD.cysalinApplyNo, DD.cysalinApplySeq, 
					        DD.cysalinDecideNo, DD.cysalinDecideSeq,
					        DD.cysalinApplyWordNum +'-'+ 
					        convert(varchar,DD.cysalinApplyNo) +'-'+ convert(varchar,DD.cysalinApplySeq) +'-'+ 
					        convert(varchar,DD.cysalinDecideNo) +'-'+ convert(varchar,DD.cysalinDecideSeq) as 會簽編號,
					        (	SELECT  plnPlanCode FROM codPlanCode
						        WHERE (codCodeVer = PC.codCodeVer) AND (PC.plnPlanCode LIKE plnPlanCode + '%') 
						        AND (plnLevel = 2) 
					        ) AS 業務計畫代碼,   
					        ( SELECT  dbo.fn_NumToCNum(right(plnPlanCode,1)) + '、' + plnPlanName
						        FROM codPlanCode
						        WHERE (codCodeVer = PC.codCodeVer) AND (PC.plnPlanCode LIKE plnPlanCode + '%') 
						        AND (plnLevel = 2) 
					        ) AS 業務計畫名稱, 
					        ( SELECT  plnPlanCode FROM codPlanCode
						        WHERE (codCodeVer = PC.codCodeVer) AND (PC.plnPlanCode LIKE plnPlanCode + '%') 
						        AND (plnLevel = 3) 
					        ) AS 工作計畫代碼,
					        ( SELECT  '(' + dbo.fn_NumToCNum(right(plnPlanCode,1)) + ')' + plnPlanName
						        FROM codPlanCode
						        WHERE (codCodeVer = PC.codCodeVer) AND (PC.plnPlanCode LIKE plnPlanCode + '%') 
						        AND (plnLevel = 3) 
					        ) AS 工作計畫名稱,
					        ( SELECT  right(plnPlanCode,1) + '.' + plnPlanName
						        FROM codPlanCode
						        WHERE (codCodeVer = PC.codCodeVer) AND (PC.plnPlanCode LIKE plnPlanCode + '%') 
						        AND (plnLevel = 4) 
					        ) AS 分支計畫名稱,
					        OC.oulOutlayCode + OC.oulOutlayName as 用途別,
					        PC.codCodeVer, PC.plnPlanCode, PC.plnPlanName, 
					        OC.oulOutlayCode, OC.oulOutlayName,
					        DD.briraViaName, 
					        CONVERT(DECIMAL, DD.核定金額) AS cysalinMoney, 
					        DD.cysalinTrustSubsidyName,
					        DD.cysalinWorkUnitNo, DN.dptName,
					        I.cysalinAuditFlag
	                FROM  vw_InspectData DD
		                LEFT OUTER JOIN codOutlayCode OC 
				                ON OC.codCodeVer = DD.cysalinOutlayYear
				                AND OC.oulOutlayCode = DD.cysalinOutlayCode
		                LEFT OUTER JOIN codPlanCode PC
				                ON PC.codCodeVer = DD.cysalinOutlayYear
				                AND PC.plnPlanCode = DD.cysalinPlanCode
		                LEFT OUTER JOIN codDepartName DN
				                ON DD.cysalinWorkUnitNo = DN.dptCode
		                LEFT OUTER JOIN cysalinInspect I 
				                ON I.cysalinYear = DD.cysalinYear 
				                AND I.cysalinApplyNo = DD.cysalinApplyNo
				                AND I.cysalinApplySeq = DD.cysalinApplySeq
				                AND I.cysalinDecideNo = DD.cysalinDecideNo
				                AND I.cysalinDecideSeq = DD.cysalinDecideSeq
	                WHERE DD.cysalinYear = @cysalinYear
		            AND OC.oulOutlayCode NOT LIKE N'72%'
		            AND ISNULL(I.cysalinAuditFlag, '') = @cysalinAuditFlag -- 判斷審計狀態
                ) H
                GROUP BY H.cysalinYear, H.plnPlanCode,
                         H.業務計畫代碼, H.業務計畫名稱,
					     H.工作計畫代碼, H.工作計畫名稱,
					     H.plnPlanCode , H.分支計畫名稱, H.用途別, 
					     H.cysalinTrustSubsidyName, 
					     H.briraViaName
			) E
		) G
		GROUP BY
		ROLLUP (G.業務計畫名稱, G.工作計畫名稱, G.分支計畫名稱, G.用途別, G.補助計畫名稱, G.受補助機關名稱)
	) K
)H
WHERE H.業務計畫名稱 IS NOT NULL AND H.層 <> ''
---------------------------------------------------------------------------------------------------------
-- ORDER BY 區分, H.業務計畫名稱, H.工作計畫名稱, H.分支計畫名稱, H.用途別, H.補助計畫名稱, H.受補助機關名稱

";

            //字串結合
            return DataBaseExt.SelectExtension(SQL, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// 列印所有支領單位明細表
        /// </summary>
        /// <param name="pSearchValue"></param>
        public DataTable SelectData(Dictionary<string, string> pSearchValue, int tmptsbYear, string type)
        {
            // The report order is passed as the ORDER argument, because a UNION ALL has no order
            // of its own. 區分 comes first, so every 'A補助' row sorts ahead of every 'B委辦' row.
            // Within each part, the ROLLUP subtotal rows sort ahead of their detail rows because
            // SQL Server places NULLs first in ascending order.
            string SQL = SelectAnySQL("", "", "區分, 業務計畫名稱, 工作計畫名稱, 分支計畫名稱, 用途別, 補助計畫名稱, 受補助機關名稱");
            // A type of "1" selects records whose audit flag is empty or missing. Any other value,
            // including null, selects flag "1".
            string AuditFlag = "";
            // The audit flag is matched against ISNULL(I.cysalinAuditFlag, ''), and tmptsbYear is
            // matched against DD.cysalinYear. The type test is an exact string comparison, so " 1"
            // or "01" also selects flag "1".
            if (type == "1")
                AuditFlag = "";
            else
                AuditFlag = "1";

            // Both parameters must be supplied, because the SQL text declares neither variable;
            // the DECLARE lines in it are commented out.
            SqlParameter[] Params = new SqlParameter[]
            {
                new SqlParameter("@cysalinYear",tmptsbYear),
                new SqlParameter("@cysalinAuditFlag",AuditFlag)
            };
            // pSearchValue is never used, so the result depends only on the year and the type.
            return DataBaseExt.SelectQueryData(SQL, Params);
        }
    }
}
