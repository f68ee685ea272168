/*
 * Lists 請購單 and 請修單 records with product details, form status, payment data and the requester's
 * region. SelectData reads six search values plus the year and binds each as a parameter to the
 * fixed query from getSqlString. It returns the table from DataBaseExt.SelectQueryData. Every
 * filter in the query is optional: an empty or NULL value, or year 0, switches that condition off.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Data.SqlClient;
using MyLibrary;

namespace DB.cysalinReports.DAT
{
    /// <summary>
    /// 請購單資料
    /// </summary>
    public class actReport02
    {
        /// <summary>
        /// Outer joins link base forms to re-sign (M1), award (M2), product detail (R) and payment
        /// (P) rows. A form therefore yields one row per combination of detail and payment, and a
        /// form with neither still yields one row with detail number 1 and quantity 1. Re-sign
        /// values take precedence over base values throughout.
        /// </summary>
        private string getSqlString()
        {
            // Status: a payment number above 0 gives 已核銷. Otherwise a non-'0' ready flag, or else
            // a pass flag of '1', gives 已決行; anything else is 審核中. The end date is compared with <
            // one day later, so the whole end day is included. The region is the BPMDB user Office
            // matched by account and defaults to 台北; it is filtered in the outer query because the
            // alias 地區 can only be referenced there.
            string sqlString = @"
--DECLARE
--	@acmYear as smallint
--	, @acmWordNum AS varchar(30) --動支編號
--	, @acmWorkUserNo AS nvarchar(30) --承辦人
--	, @cysalinSDate AS datetime --起始日期
--	, @cysalinEDate AS datetime --結束日期
--	, @actBuyKind AS varchar(1)
--	, @cysalinCityName AS nvarchar(20)

--SET @acmYear = 0
--SET @acmWordNum = ''
--SET @acmWorkUserNo = ''
--SET @cysalinEDate = '2016/1/1'
--SET @cysalinEDate = '2016/5/21'
--SET @actBuyKind = ''
--SET @cysalinCityName = N'台北'

--20170504 17.99 查詢條件增加 區域而因為區域在BPMDB所以加一層
SELECT * 
FROM
(
SELECT M.acmWordNum+'-'+LTRIM(ISNULL(M1.acmNo1,0))  as 動支編號 --1.查詢條件
 ,ISNULL(M1.acmFormName,M.acmFormName) as 單據種類
 ,ISNULL(M1.acmWorkUserNo,M.acmWorkUserNo) as 承辦人 --2.查詢條件
 ,ISNULL(M1.acmMarkDate,M.acmMarkDate) as 請示日期 --3.查詢條件(區間)
 ,ISNULL(R.acdNo,1) as 明細序號
 ,ISNULL(R.acdProdName,ISNULL(ISNULL(NULLIF(M1.acmSubMemo,''),M1.acmMemo),ISNULL(NULLIF(M.acmSubMemo,''),M.acmMemo))) as 品名
 ,ISNULL(R.acdMemo,'') as 用途說明
 ,ISNULL(R.acdProdQry,1) as 數量
 ,ISNULL(R.acdMoney,ISNULL(M1.acmMoney,M.acmMoney)) as 總價  
 ,REPLACE(ISNULL(ISNULL(NULLIF(M1.acmSubMemo,''),M1.acmMemo),ISNULL(NULLIF(M.acmSubMemo,''),M.acmMemo)),CHAR(13)+CHAR(10),';') as 請示事由 
 ,(CASE WHEN P.acpPayNo>0 THEN '已核銷' WHEN (CASE WHEN M1.acmNo>0 THEN ISNULL(NULLIF(M1.acmReadyFlag,'0'),M1.acmPassFlag) ELSE ISNULL(NULLIF(M.acmReadyFlag,'0'),M.acmPassFlag) END)='1' THEN '已決行' ELSE '審核中' END) 表單狀態 
 ,ISNULL(P.acpPayNo,0) as 報支次號
 ,P.acmDate as 報支日期
 ,REPLACE(ISNULL(ISNULL(NULLIF(P.acpSubMemo,''),P.acpMemo),''),CHAR(13)+CHAR(10),';') as 核銷事由
 ,ISNULL(P.acpMoney,0) as 核銷總金額
 ,ISNULL(P.acpPayName,ISNULL(M2.acmPayName,'')) as 廠商名稱 
 , CASE ISNULL(P.actBuyKind, '0')
	WHEN '0' THEN '無'
	WHEN '1' THEN '優先採購'
	WHEN '2' THEN '綠色採購'
	ELSE '' END AS 採購種類
 ,(CASE WHEN ISNULL(P.acpEtcPayment,ISNULL(M1.acmEtcPayment,M.acmEtcPayment))='1' THEN '電子支付'
   WHEN ISNULL(P.acpProdVisaKind,ISNULL(M1.acmProdVisaKind,M.acmProdVisaKind))='1' THEN '零用金'
   ELSE '一般' END) as 支付方式 --支付方式:一般、電子支付、零用金
 ,ISNULL((SELECT TOP 1 B.Office FROM BPMDB.dbo.BPMSysUsers B WHERE ISNULL(M1.acmEmpNo,M.acmEmpNo) LIKE B.Account),'台北') as 地區--取出地區Office --5.查詢條件:全部、台北、台中
FROM actMain M 
 LEFT OUTER JOIN actMain1 M1 ON M.acmYear=M1.acmYear and M.acmNo=M1.acmNo
 LEFT OUTER JOIN actMain2 M2 ON M.acmYear=M2.acmYear and M.acmNo=M2.acmNo and ISNULL(M1.acmNo1,0)=M2.acmNo1
 LEFT OUTER JOIN actDtlProd R ON M.acmYear=R.acmYear and M.acmNo=R.acmNo and R.acmNo1=ISNULL(M1.acmNo1,0) 
 LEFT OUTER JOIN actPay P ON P.acmYear=M.acmYear and P.acmNo=M.acmNo
WHERE ISNULL(M1.acmFormName,M.acmFormName) IN ('請購單','請修單')
	AND (ISNULL(@acmYear, 0) = 0 OR M.acmYear = @acmYear)
	--動支編號
	AND (ISNULL(@acmWordNum, '') = '' OR M.acmWordNum LIKE @acmWordNum + '%')
	--承辦人
	AND (ISNULL(@acmWorkUserNo, '') = '' OR ISNULL(M1.acmWorkUserNo,M.acmWorkUserNo) LIKE @acmWorkUserNo + '%')
	--日期區間
	AND	(ISNULL(@cysalinSDate, '') = '' OR ISNULL(M1.acmMarkDate,M.acmMarkDate) >= @cysalinSDate)
	AND (ISNULL(@cysalinEDate, '') = '' OR ISNULL(M1.acmMarkDate,M.acmMarkDate) < DATEADD(day, 1, @cysalinEDate)) --必須加1天
	--採購種類
	AND (ISNULL(@actBuyKind, '') = '' OR ISNULL(P.actBuyKind, '0') = @actBuyKind)
) AA
WHERE 
	(ISNULL(@cysalinCityName, '') = '' OR ISNULL(AA.地區, '') = @cysalinCityName)
ORDER BY 動支編號,請示日期
";
            return sqlString;
        }

        public DataTable SelectData(Dictionary<string, string> searchParam, short acmYear)
        {
            DataTable tmpDT = new DataTable();
            string strSQL = this.getSqlString();
            // Every key read here must exist, or the dictionary indexer throws
            // KeyNotFoundException. These two values are also trimmed, so they must not be null.
            string acmWordNum = searchParam["acmWordNum"].Trim();      // 輸入的請購單編號
            string acmWorkUserNo = searchParam["acmWorkUserNo"].Trim(); // 輸入的承辦人
            // The dates are passed as text and compared with datetime columns, so they must be
            // strings SQL Server can convert; an empty string turns that bound off.
            string strStartDate = searchParam["StartDate"]; // 輸入的請示日期
            string strEndDate = searchParam["EndDate"];     // 輸入的請示日期
            string actBuyKind = searchParam["actBuyKind"];  // 採購種類
            string cysalinCityName = searchParam["cysalinCityName"]; // 地區

            List<SqlParameter> sqlParams = new List<SqlParameter>();
            // An acmYear of 0 switches the year filter off.
            sqlParams.Add(new SqlParameter("@acmYear", acmYear));
            // The 動支編號 and 承辦人 values match as prefixes (LIKE value + '%').
            sqlParams.Add(new SqlParameter("@acmWordNum", acmWordNum));
            sqlParams.Add(new SqlParameter("@acmWorkUserNo", acmWorkUserNo));
            sqlParams.Add(new SqlParameter("@actBuyKind", actBuyKind));
            sqlParams.Add(new SqlParameter("@cysalinSDate", strStartDate));
            sqlParams.Add(new SqlParameter("@cysalinEDate", strEndDate));
            sqlParams.Add(new SqlParameter("@cysalinCityName", cysalinCityName));

            tmpDT = DataBaseExt.SelectQueryData(strSQL, sqlParams.ToArray());
            return tmpDT;
        }
    }
}
