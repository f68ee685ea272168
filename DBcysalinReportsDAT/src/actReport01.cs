/*
 * Builds a report of prepayments and payments made against approved 動支 (spending) records, and
 * returns it as a DataTable. SelectData first turns the search dictionary into extra LIKE clauses
 * through GetSearchFilterSQL. It passes those clauses and a fixed seven-key sort order to
 * SelectAnySQL, which hands the embedded query to DataBaseExt.SelectExtension. It then runs the
 * result with six parameters: the year, a date window from the start of that year to now, and
 * three report-type switches. The query joins approved 動支 lines to per-line sums of prepayments,
 * adjustments, refunds and cash payments, then filters the rows by the switches.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;

using MyLibrary;

namespace DB.cysalinReports.DAT
{
    public class actReport01
    {
        protected string SelectAnySQL(string pSELECT, string pWHERE, string pORDER)
        {
            // A keeps only approved lines (acmPassFlag '1') whose latest approval date falls
            // inside the date window; a NULL @acmYear matches every year. B unions two kinds of
            // rows per seven-part key: prepay rows (acvPrePayFlag '1', carrying approved
            // adjustment and refund amounts) and cash rows (flag '0'). In the outer filter, a NULL
            // or non-'1' switch falls to the CASE ELSE, which keeps everything except rows with a
            // negative prepay balance. Example: 核定 1000, 轉正 300, 付現 200 gives 未核銷 500, kept when
            // @notClose is '1'. A prepay of 400 minus 300 and a refund of 50 leaves 預撥餘額 50, kept
            // when @IsPrePay is '1'.
            string TSQL = @"
---- 暫付款明細表
-- Declare @acmYear As Int
-- Set @acmYear = 105
-- Declare	@cysalinSDate As date
-- Set @cysalinSDate = '2016-1-1'
-- Declare	@cysalinEDate As date
-- Set @cysalinEDate = GETDATE()
----7 判斷是否為決標案件  決標案件: 1
--Declare @IsDecide AS varchar(1)
--Set @IsDecide = '0'
---- 判斷未結案案件
--Declare @notClose AS varchar(1)
--Set @notClose = '1'
---- 是否有預撥餘額
--Declare @IsPrePay AS varchar(1)
--Set @IsPrePay = '0'

SELECT 
	A.acmYear, 
	A.acmNo, A.acmNo1, A.acmNo2, A.acmNoPrv,
	A.acvNo, A.acvNo1, A.acvNo2,
	A.動支編號, A.acmWorkUnitNo, 
	A.codCodeVer, A.plnPlanCode, A.oulOutlayCode, 
	A.計畫科目名稱, A.用途別科目名稱,
	ISNULL(B.傳票日期, '') AS 傳票日期,
	ISNULL(B.摘要,'') AS 摘要,
	ISNULL(B.廠商,'') AS 廠商名稱, 
	--ISNULL(A.核定金額, 0) AS 核定金額,
	Convert(varchar, A.核定金額, 1) 核定金額,
	--ISNULL(B.預撥金額, 0) AS 預撥金額,
	Convert(varchar, B.預撥金額, 1) 預撥金額,
	ISNULL(B.轉正金額, 0) AS 轉正金額,
	ISNULL(B.繳回金額, 0) AS 繳回金額,
	--ISNULL(B.預撥餘額, 0) AS 預撥餘額,
	Convert(varchar, B.預撥餘額, 1) 預撥餘額,
	ISNULL(B.付現, 0) AS 付現,
	ISNULL(B.轉正金額, 0) + ISNULL(B.付現, 0) AS 支付數,
	--
	A.核定金額 - ISNULL(B.轉正金額, 0) - ISNULL(B.付現, 0) AS 未核銷金額
FROM
(
	SELECT 
	 M.acmYear
	 ,ISNULL(ISNULL(V.acmNoPrv,V.acmNo),M.acmNo) as acmNo
	 ,ISNULL(V2.acvNo,ISNULL(V1.acvNo,V.acvNo)) as acvNo
	 ,ISNULL(ISNULL(V2.acmNo1,V1.acmNo1),0) as acmNo1
	 ,ISNULL(ISNULL(V2.acvNo1,V1.acvNo1),0) as acvNo1
	 ,ISNULL(V2.acmNo2,0) as acmNo2
	 ,ISNULL(V2.acvNo2,0) as acvNo2
	 ,ISNULL(ISNULL(ISNULL(V2.acmNoPrv,V1.acmNoPrv),V.acmNoPrv),V.acmNo) as acmNoPrv
	 ,ISNULL(ISNULL( V2.acvOutlayYear, V1.acvOutlayYear),V.acvOutlayYear) as codCodeVer
	 ,ISNULL(ISNULL( V2.acvPlanCode, V1.acvPlanCode),V.acvPlanCode) as plnPlanCode
	 ,ISNULL(ISNULL( V2.acvOutlayCode, V1.acvOutlayCode),V.acvOutlayCode) as oulOutlayCode
	 ---------------------------------------------
	 ,ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) as acmWorkUnitNo 
	 ,ISNULL(ISNULL(M2.acmPayName, M1.acmPayName), M.acmPayName) as acmPayName 
	 ,ISNULL(ISNULL(M2.acmSubMemo, M1.acmSubMemo), M.acmSubMemo) as 摘要
	 ,ISNULL(ISNULL(M2.acmPassDate, M1.acmPassDate), M.acmPassDate) as 審核日期
	 ,ISNULL(ISNULL(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) as 動支編號
	 ,ISNULL(ISNULL(V2.acvMoney, V1.acvMoney), V.acvMoney) as 核定金額
	 ,(SELECT TOP 1 plnPlanName FROM codPlanCode
			WHERE codCodeVer = ISNULL( ISNULL( V2.acvOutlayYear, V1.acvOutlayYear ), V.acvOutlayYear )
            AND ISNULL( ISNULL( V2.acvPlanCode, V1.acvPlanCode), V.acvPlanCode) LIKE plnPlanCode 
		) AS 計畫科目名稱 
	 ,(SELECT TOP 1 oulOutlayName FROM codOutlayCode Z
			WHERE codCodeVer = ISNULL(ISNULL( V2.acvOutlayYear, V1.acvOutlayYear),V.acvOutlayYear) 
            AND ISNULL(ISNULL( V2.acvOutlayCode, V1.acvOutlayCode),V.acvOutlayCode) LIKE oulOutlayCode
		 ) AS 用途別科目名稱
	-- 動支科目明細檔
	FROM actVisa V
	-- 動支主檔
	INNER JOIN actMain M
		ON M.acmYear = V.acmYear
		AND M.acmNo = ISNULL(V.acmNoPrv, V.acmNo)
		AND M.acmYear = ISNULL(@acmYear, M.acmYear)
		AND ISNULL(M.acmPassFlag,'0') = '1' -- 已審核
	-- 動支科目再簽明細檔
	LEFT JOIN actVisa1 V1
		ON V1.acmYear = V.acmYear 
		AND V1.acmNo = V.acmNo   
		AND V1.acvNo = V.acvNo
	-- 再簽主檔
	LEFT JOIN actMain1 M1
		ON M1.acmYear=V1.acmYear 
		AND M1.acmNo=ISNULL(V1.acmNoPrv, V1.acmNo) 
		AND M1.acmNo1=V1.acmNo1 
		AND ISNULL(M1.acmPassFlag,'0') = '1' -- 已審核
	-- 動支科目決標明細檔	
	LEFT JOIN actVisa2 V2
		ON V2.acmYear = ISNULL(V1.acmYear, V.acmYear) 
		AND V2.acmNo = ISNULL(V1.acmNo, V.acmNo)  
		AND V2.acvNo = ISNULL(V1.acvNo, V.acvNo)  
		AND V2.acmNo1 = ISNULL(V1.acmNo1, 0) 
		AND V2.acvNo1 = ISNULL(V1.acvNo1, 0)
	-- 決標主檔
	LEFT JOIN actMain2 M2
		ON M2.acmYear = V2.acmYear 
		AND M2.acmNo = ISNULL(V2.acmNoPrv, V2.acmNo) 
		AND M2.acmNo1 = V2.acmNo1 
		AND M2.acmNo2 = V2.acmNo2 
		AND ISNULL(M2.acmPassFlag,'0') = '1' -- 已審核
	WHERE 
		ISNULL(ISNULL(M2.acmPassDate, M1.acmPassDate), M.acmPassDate) >= @cysalinSDate
		AND ISNULL(ISNULL(M2.acmPassDate, M1.acmPassDate), M.acmPassDate) <= @cysalinEDate
) A
LEFT JOIN
(
	SELECT
		P.acmYear, 
		-- 動支系統號
		P.acmNo, P.acmNo1, P.acmNo2, 
		P.acvNo, P.acvNo1, P.acvNo2, 
		MAX(P.廠商) AS 廠商,
		MAX(P.摘要) AS 摘要, 
		MAX(P.傳票日期) AS 傳票日期,
		SUM(P.預撥金額) AS 預撥金額,
		SUM(P.轉正金額) AS 轉正金額,
		SUM(P.繳回金額) AS 繳回金額,
		SUM(P.預撥金額 - P.轉正金額 - P.繳回金額) AS 預撥餘額,
		SUM(P.付現) AS 付現,
		SUM(P.未審核付現) AS 未審核付現
	FROM
	(
		--------　　　 預撥 Start 　　　--------
		SELECT
			P.acmYear,
			P.acmNo, P.acmNo1, PVD.acmNo2, 
			PVD.acvNo, PVD.acvNo1, PVD.acvNo2, 
			ISNULL(P.acpPayName, '') as 廠商, 
			ISNULL(P.acpSubMemo, '') as 摘要,
			IsNull(PVD.acvExchMakeDate,P.acpPassDate) as 傳票日期, 
			IsNull(PVD.acvMoney,0) as 預撥金額,
			IsNull(P1.轉正金額,0) as 轉正金額,
			IsNull(P1.繳回金額,0) as 繳回金額,
			0 as 付現,
			PVD.acvMoney as 未審核付現
			-- 報支
		FROM actPayVisa PVD 
			JOIN actPay P 
				ON P.acmYear=PVD.acmYear 
					AND P.acmNo=ISNULL(PVD.acmNoPrv,PVD.acmNo) 
					AND P.acpPayYear=PVD.acpPayYear 
					AND P.acpPayNo=PVD.acpPayNo
					AND ISNULL(PVD.acvPrePayFlag,'0') = '1' -- 有預撥 = 有轉正
					AND ISNULL(P.acpPassFlag,'0') = '1' -- 已審核
					AND PVD.acmYear = ISNULL(@acmYear, PVD.acmYear)
			LEFT JOIN
			(
				--------　　轉正＋繳回 Start　　--------
				SELECT 
					PVD.acmYear, 
					PVD.acmNo, PVD.acmNo1, PVD.acmNo2, 
					PVD.acvNo, PVD.acvNo1, PVD.acvNo2,
					PVD.acpPayYear, PVD.acpPayNo,
					IsNull(PVD.acvMoney,0) as 轉正金額, 
					IsNull(PVD.acvAdjustmoney,0) as 繳回金額
				-- 轉正科目明細檔
				FROM actPayVisa1 PVD
				-- 轉正主檔
					JOIN actPay1 P
					ON P.acmYear = PVD.acmYear 
						AND P.acmNo = ISNULL(PVD.acmNoPrv,PVD.acmNo) 
						AND P.acpPayYear = PVD.acpPayYear 
						AND P.acpPayNo = PVD.acpPayNo
						AND P.acpPayNo1 = PVD.acpPayNo1
				WHERE P.acpPassFlag = '1' -- 已審核
				--------　　 轉正＋繳回 End　　 --------
			) P1
			ON P.acmYear = P1.acmYear
				AND P.acmNo = P1.acmNo AND P.acmNo1 = P1.acmNo1 AND PVD.acmNo2 = P1.acmNo2
				AND PVD.acvNo = P1.acvNo AND PVD.acvNo1 = P1.acvNo1 AND PVD.acvNo2 = P1.acvNo2
				AND P.acpPayYear = P1.acpPayYear AND P.acpPayNo = P1.acpPayNo
		WHERE IsNull(PVD.acvExchMakeDate,P.acpPassDate) >= @cysalinSDate 
          AND IsNull(PVD.acvExchMakeDate,P.acpPassDate) <= @cysalinEDate
		--------　　　　預撥 End　　 　 --------
		UNION ALL
		-------- 　 核銷(付現) Start　　--------
		SELECT
			P.acmYear,
			P.acmNo, P.acmNo1, PVD.acmNo2, 
			PVD.acvNo, PVD.acvNo1, PVD.acvNo2, 
			ISNULL(P.acpPayName, '') as 廠商, 
			ISNULL(P.acpSubMemo, '') as 摘要,
			IsNull(PVD.acvExchMakeDate,P.acpPassDate) as 傳票日期, -- 傳票日期或是會計核支日期
			0 as 預撥金額,
			0 as 轉正金額, 
			0 as 繳回金額,
			IsNull(PVD.acvMoney,0) as 付現, -- 預撥有資料是付現
			0 as 未審核付現
			-- 報支明細
		FROM actPayVisa PVD 
			-- 報支主檔
			JOIN actPay P 
				ON P.acmYear = PVD.acmYear 
					AND P.acmNo = ISNULL(PVD.acmNoPrv,PVD.acmNo) 
					AND P.acpPayYear = PVD.acpPayYear 
					AND P.acpPayNo = PVD.acpPayNo
					AND ISNULL(PVD.acvPrePayFlag,'0') = '0' -- 是是有預撥 沒有預撥 = 付現
					AND ISNULL(P.acpPassFlag,'0') = '1' -- 已審核
					AND PVD.acmYear = ISNULL(@acmYear, PVD.acmYear)
		WHERE IsNull(PVD.acvExchMakeDate,P.acpPassDate) >= @cysalinSDate 
          AND IsNull(PVD.acvExchMakeDate,P.acpPassDate) <= @cysalinEDate
		-------- 　　核銷(付現) End 　　--------
	) P
	GROUP BY P.acmYear, P.acmNo, P.acmNo1, P.acmNo2, P.acvNo, P.acvNo1, P.acvNo2
) B
ON B.acmYear = A.acmYear
  AND B.acmNo = A.acmNo AND B.acmNo1 = A.acmNo1 AND B.acmNo2 = A.acmNo2
  AND B.acvNo = A.acvNo AND B.acvNo1 = A.acvNo1 AND B.acvNo2 = A.acvNo2
WHERE 
	--已決標未結案件	
	A.acmNo2 >= CASE @IsDecide 
		WHEN '1' THEN 1
		ELSE 0 END
	--未結案案件
	AND 0 < CASE @notClose 
		WHEN '1' THEN (A.核定金額 - ISNULL(B.轉正金額, 0) - ISNULL(B.付現, 0))
		ELSE 1 END
	AND ISNULL(B.預撥餘額, 0) >= CASE @IsPrePay
		WHEN '1' THEN 1
		ELSE 0 END
--ORDER BY A.acmYear, A.acmNo, A.acmNo1, A.acmNo2, A.acvNo, A.acvNo1, A.acvNo2

";
            // pSELECT,pWHERE,pORDER
            return DataBaseExt.SelectExtension(TSQL, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// 查詢條件
        /// </summary>
        /// <param name="pSearchValue"></param>
        /// <returns></returns>
        private String GetSearchFilterSQL(Dictionary<string, string> pSearchValue)
        {
            // Returns an empty string when the dictionary is null, empty, or has no usable keys,
            // so no extra filter is added.
            String _returnFilterSQL = "";
            String tmpKey = "";
            if ((pSearchValue != null) && (0 < pSearchValue.Count))
            {
                tmpKey = "acmWordNum";
                if ((pSearchValue.ContainsKey(tmpKey)) && (!string.IsNullOrEmpty(pSearchValue[tmpKey])))
                {
                    // Each clause starts with AND and ends with a newline so clauses can be
                    // chained. The value is wrapped in % for a substring match, and each single
                    // quote is doubled so the text stays inside the literal; for example ab'c
                    // becomes LIKE '%ab''c%'.
                    _returnFilterSQL += "AND A.動支編號 LIKE '%" + pSearchValue[tmpKey].Replace("'", "''") + "%' " + Environment.NewLine;
                }

                tmpKey = "plnPlanCode";
                if ((pSearchValue.ContainsKey(tmpKey)) && (!string.IsNullOrEmpty(pSearchValue[tmpKey])))
                {
                    // The plan code filter works the same way, against the plnPlanCode column
                    // resolved in subquery A.
                    _returnFilterSQL += "AND A.plnPlanCode LIKE '%" + pSearchValue[tmpKey].Replace("'", "''") + "%' " + Environment.NewLine;
                }
            }

            return _returnFilterSQL;
        }

        // 查詢
        public DataTable SelectData(Dictionary<string, string> pSearchValue, int tmpacmYear)
        {
            // The search filter and the sort order on the seven key columns are fixed into the SQL
            // text here; everything else reaches the query as parameters.
            string tmpWHERE = GetSearchFilterSQL(pSearchValue);
            string tmpSELECT = SelectAnySQL("", tmpWHERE, "acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2");

            DateTime tmpSDate, tmpEDate;
            tmpEDate = default(DateTime);
            // tmpacmYear is offset by 1911 to get the Gregorian start of the year; for example,
            // 105 gives "2016-01-01", midnight on January 1.
            tmpSDate = Convert.ToDateTime((tmpacmYear + 1911) + "-01-01");
            // The end bound is the current moment, so records approved later today are not yet
            // included.
            tmpEDate = DateTime.Now;

            // 傳參數 (防SQL Injection攻擊)
            SqlParameter paramtsbSDate = new SqlParameter();
            paramtsbSDate.ParameterName = "@cysalinSDate";
            paramtsbSDate.Value = tmpSDate;
            SqlParameter paramtsbEDate = new SqlParameter();
            paramtsbEDate.ParameterName = "@cysalinEDate";
            paramtsbEDate.Value = tmpEDate;

            // When Type is missing or not 1-3, these three parameters are sent as NULL.
            SqlParameter parm4 = new SqlParameter();
            parm4.ParameterName = "@IsDecide";
            parm4.Value = DBNull.Value;
            SqlParameter parm5 = new SqlParameter();
            parm5.ParameterName = "@notClose";
            parm5.Value = DBNull.Value;
            SqlParameter parm6 = new SqlParameter();
            parm6.ParameterName = "@IsPrePay";
            parm6.Value = DBNull.Value;

            // 查詢條件
            string tmpKey = "";
            if ((pSearchValue != null) && (0 < pSearchValue.Count))
            {
                tmpKey = "Type";

                // Only the Type key is read here; the acmWordNum and plnPlanCode keys were already
                // used by GetSearchFilterSQL.
                if ((pSearchValue.ContainsKey(tmpKey)) && (!string.IsNullOrEmpty(pSearchValue[tmpKey])))
                {
                    switch (pSearchValue[tmpKey])
                    {
                        case "1": // 有未核銷金額，有預撥餘額（未決標案件）
                            parm4.Value = "0";
                            parm5.Value = "1";
                            parm6.Value = "1";
                            break;
                        case "2": // 有未核銷金額（未決標案件）
                            parm4.Value = "0";
                            parm5.Value = "1";
                            parm6.Value = "0";
                            break;
                        case "3": // 有未核銷金額（決標案件）
                            // @IsDecide '1' requires acmNo2 >= 1. A only produces that when an
                            // award (actVisa2) row exists, because acmNo2 defaults to 0 otherwise.
                            parm4.Value = "1";
                            parm5.Value = "1";
                            parm6.Value = "0";
                            break;
                    }
                }
            }

            // 傳參數 (防SQL Injection攻擊)
            SqlParameter[] _selectPara = { new SqlParameter("@acmYear", tmpacmYear), paramtsbSDate, paramtsbEDate, parm4, parm5, parm6 };
            // @acmYear always carries the given year here, so the query's fallback of a NULL year
            // matching every year is never reached from this method.
            return DataBaseExt.SelectQueryData(tmpSELECT, _selectPara);
        }
    }
}
