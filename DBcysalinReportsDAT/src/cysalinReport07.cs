/*
 * Builds and runs a report query that lists approved subsidy amounts beside executed amounts, for
 * one year and a range of contract months, one row per plan branch and recipient. SelectData first
 * calls GetSearchFilterSQL, which turns the optional search dictionary into AND fragments and
 * fills a matching list of SqlParameters. SelectData then asks SelectAnySQL for the full query
 * text with that filter and a fixed sort. Last, it sends the text to DataBaseExt.SelectQueryData
 * with the year, month and filter parameters. The class has no fields, so every call builds its
 * own parameter lists and nothing carries over between calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using ShareClass;

namespace DB.cysalinReports.DAT
{
    /// <summary>
    /// 各計畫年度之補助計畫(暨相關子計畫)經費執行績效進度表(單位別)
    /// 分科目子目
    /// 查詢按鈕
    /// </summary>
    public class cysalinReport07
    {
        /// <summary>
        /// Builds the report text and hands it, with the caller's select list, extra conditions and
        /// sort, to DataBaseExt.SelectExtension; nothing is executed here. In Y, three UNION ALL
        /// branches each give amounts per decision line: paid amounts (returns set to 0), returns
        /// on pre-payments, and returns on actual payments (both with paid set to 0). 執行數 is paid
        /// minus returned, so 1000 paid with 150 and 50 returned gives 850. The LEFT JOIN keeps
        /// approved lines that have no payments, and ISNULL turns their 執行數 into 0. The outer GROUP
        /// BY sums both amounts per branch, recipient, summary, role and city, so lines of 500 and
        /// 300 become one row of 800.
        /// </summary>
        protected string SelectAnySQL(string pSELECT, string pWHERE, string pORDER)
        {
            // X keeps a decision line only when all of these hold: its outlay code starts with 72
            // or 04, its outlay year equals its budget year, its year is @cysalinYear, and MONTH
            // of its contract date is between @cysalinSMonth and @cysalinEMonth. A NULL contract
            // date fails the month test, and a start month above the end month returns no rows.
            // The scalar subqueries pick the codPlanCode row at level 3 or 4 whose code is a
            // prefix of the applied plan code. 科目分支 adds the last two characters of the level-4
            // code to the level-3 name: for a 6-character code, SUBSTRING starts at 6-2+1 = 5 and
            // takes characters 5 and 6.
            string sql = @"
select G.科目分支, G.分支計畫代碼, G.受補助單位, G.摘要, G.briraViaRoleNo, G.cysalinCityName, sum(G.核定數) as 核定數, sum(G.執行數) as 執行數
from
(
	SELECT  X.cysalinApplyWordNum, X.cysalinYear,X.cysalinApplyNo,X.cysalinApplySeq,X.cysalinDecideNo,X.cysalinDecideSeq,
		X.工作計畫名稱+SUBSTRING(X.分支計畫代碼,len(X.分支計畫代碼)-2+1,2) as 科目分支,
		X.分支計畫代碼,
		X.briraViaName as 受補助單位,X.cysalinTrustSubsidyName as 摘要,   
		convert(int,X.cysalinMoney) as 核定數,convert(int,isnull(Y.cysalinExecuteMoney,0)) as 執行數,
		X.briraViaRoleNo , X.cysalinCityName
	from
	(
		--核定資料Start
		SELECT DISTINCT 
                cysalinApply.cysalinApplyWordNum, cysalinDecideDtl.cysalinYear, cysalinDecideDtl.cysalinApplyNo, 
                cysalinDecideDtl.cysalinApplySeq, cysalinDecideDtl.cysalinDecideNo, cysalinDecideDtl.cysalinDecideSeq,
				(SELECT  plnPlanName
					FROM codPlanCode
					WHERE (codCodeVer = cysalinApplyDtl.cysalinBgtYear) AND (cysalinApplyDtl.cysalinPlanCode LIKE plnPlanCode + '%') 
					AND (plnLevel = 3) --AND (plnPlanCode like '3%')
				) 
				AS 工作計畫名稱,  
				(SELECT  plnPlanCode
					FROM codPlanCode
					WHERE (codCodeVer = cysalinApplyDtl.cysalinBgtYear) AND (cysalinApplyDtl.cysalinPlanCode LIKE plnPlanCode + '%') 
					AND (plnLevel = 4) --AND (plnPlanCode like '3%')
				) 
				AS 分支計畫代碼, 
				(SELECT  plnPlanName
					FROM codPlanCode
					WHERE (codCodeVer = cysalinApplyDtl.cysalinBgtYear) AND (cysalinApplyDtl.cysalinPlanCode LIKE plnPlanCode + '%') 
					AND (plnLevel = 4) --AND (plnPlanCode like '3%')
				) 
				AS 分支計畫名稱,
				codPlanCode.plnPlanCode, codPlanCode.plnPlanName, 
                codOutlayCode.oulOutlayCode, codOutlayCode.oulOutlayName, cysalinApply.cysalinTrustSubsidyName, 
                cysalinDecide.cysalinWorkUserNo, briraVia.briraViaNo, briraVia.briraViaName, 
                cysalinDecideDtl.cysalinMoney, briraViaRole.briraViaRoleNo, cysalinCityArea.cysalinCityAreaName, 
                cysalinCity.cysalinCityName
		FROM    codOutlayCode INNER JOIN
                cysalinApplyDtl INNER JOIN
                cysalinApply ON cysalinApplyDtl.cysalinYear = cysalinApply.cysalinYear AND 
                cysalinApplyDtl.cysalinApplyNo = cysalinApply.cysalinApplyNo INNER JOIN
                codPlanCode AS codPlanCode ON cysalinApplyDtl.cysalinOutlayYear = codPlanCode.codCodeVer AND 
                cysalinApplyDtl.cysalinPlanCode = codPlanCode.plnPlanCode INNER JOIN
                briraVia INNER JOIN
                cysalinDecide INNER JOIN
                cysalinDecideDtl ON cysalinDecide.cysalinYear = cysalinDecideDtl.cysalinYear AND 
                cysalinDecide.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
                cysalinDecide.cysalinDecideNo = cysalinDecideDtl.cysalinDecideNo ON 
                briraVia.briraViaNo = cysalinDecideDtl.briraViaNo INNER JOIN
                briraViaRole ON briraVia.briraViaRoleNo = briraViaRole.briraViaRoleNo INNER JOIN
                cysalinCityArea ON briraVia.cysalinCityID = cysalinCityArea.cysalinCityID AND 
                briraVia.cysalinCityAreaNo = cysalinCityArea.cysalinCityAreaNo INNER JOIN
                cysalinCity ON cysalinCityArea.cysalinCityID = cysalinCity.cysalinCityID ON 
                cysalinApplyDtl.cysalinYear = cysalinDecideDtl.cysalinYear AND 
                cysalinApplyDtl.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
                cysalinApplyDtl.cysalinApplySeq = cysalinDecideDtl.cysalinApplySeq ON 
                codOutlayCode.codCodeVer = cysalinDecideDtl.cysalinOutlayYear AND 
                codOutlayCode.oulOutlayCode = cysalinDecideDtl.cysalinOutlayCode
		--where (cysalinApplyDtl.cysalinPlanCode like N'3%') 
		where ((codOutlayCode.oulOutlayCode like N'72%' or codOutlayCode.oulOutlayCode like N'04%') and cysalinDecideDtl.cysalinOutlayYear=cysalinDecideDtl.cysalinBgtYear)
		and cysalinDecideDtl.cysalinYear=@cysalinYear and cysalinDecideDtl.cysalinBgtYear=cysalinDecideDtl.cysalinOutlayYear
		and (month(cysalinDecideDtl.cysalinContractDTime)>=@cysalinSMonth and month(cysalinDecideDtl.cysalinContractDTime)<=@cysalinEMonth)
		--核定資料End
	) X
	left join
	(
		SELECT  C.cysalinYear, C.cysalinApplyNo, C.cysalinApplySeq, C.cysalinDecideNo, C.cysalinDecideSeq, 
				C.cysalinOutlayYear, C.oulOutlayCode, C.oulOutlayName, 
				C.cysalinPlanCode,--C.briraViaNo,C.briraViaName,
				sum(C.cysalinMoney)-sum(C.cysalinReceiveMoney) as cysalinExecuteMoney, 
				sum(C.cysalinPreMoney) as cysalinPreMoney, sum(C.cysalinCash) as cysalinCash ,  
				max(C.cysalinReceiveDate) as cysalinReceiveDate
		from
		(
			--核銷資料Start
			select M.cysalinYear, M.cysalinApplyNo, M.cysalinApplySeq, M.cysalinDecideNo, M.cysalinDecideSeq, 
					M.cysalinOutlayYear, M.oulOutlayCode, M.oulOutlayName, 
					M.cysalinPlanCode, --M.briraViaNo,M.briraViaName,
					sum(M.cysalinMoney) as cysalinMoney,sum(M.cysalinPreMoney) as cysalinPreMoney, 
					sum(M.cysalinCash) as cysalinCash , sum(M.cysalinReceiveMoney) as cysalinReceiveMoney,null as cysalinReceiveDate
			from
			(
				SELECT  cysalinDecideDtl.cysalinYear, cysalinDecideDtl.cysalinApplyNo, cysalinDecideDtl.cysalinApplySeq, 
                        cysalinDecideDtl.cysalinDecideNo, cysalinDecideDtl.cysalinDecideSeq, cysalinDecideDtl.cysalinOutlayYear, 
                        codOutlayCode.oulOutlayCode, codOutlayCode.oulOutlayName, cysalinApplyDtl.cysalinPlanCode, 
						--briraVia.briraViaNo,briraVia.briraViaName,
                        cysalinPayDtl.cysalinMoney, cysalinPayDtl.cysalinPreMoney, cysalinPayDtl.cysalinCash, 0 AS cysalinReceiveMoney
				FROM    briraVia INNER JOIN
						cysalinPayDtl INNER JOIN
						cysalinPay ON cysalinPayDtl.cysalinYear = cysalinPay.cysalinYear AND 
						cysalinPayDtl.cysalinApplyNo = cysalinPay.cysalinApplyNo AND cysalinPayDtl.cysalinDecideNo = cysalinPay.cysalinDecideNo AND 
						cysalinPayDtl.cysalinPayYear = cysalinPay.cysalinPayYear AND 
						cysalinPayDtl.cysalinPayNo = cysalinPay.cysalinPayNo INNER JOIN
						cysalinDecide INNER JOIN
						cysalinDecideDtl ON cysalinDecide.cysalinYear = cysalinDecideDtl.cysalinYear AND 
						cysalinDecide.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
						cysalinDecide.cysalinDecideNo = cysalinDecideDtl.cysalinDecideNo ON 
						cysalinPayDtl.cysalinYear = cysalinDecideDtl.cysalinYear AND 
						cysalinPayDtl.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
						cysalinPayDtl.cysalinDecideNo = cysalinDecideDtl.cysalinDecideNo AND 
						cysalinPayDtl.cysalinApplySeq = cysalinDecideDtl.cysalinApplySeq AND 
						cysalinPayDtl.cysalinDecideSeq = cysalinDecideDtl.cysalinDecideSeq ON 
						briraVia.briraViaNo = cysalinDecideDtl.briraViaNo INNER JOIN
						cysalinApplyDtl INNER JOIN
						cysalinApply ON cysalinApplyDtl.cysalinYear = cysalinApply.cysalinYear AND 
						cysalinApplyDtl.cysalinApplyNo = cysalinApply.cysalinApplyNo ON cysalinDecideDtl.cysalinYear = cysalinApplyDtl.cysalinYear AND 
						cysalinDecideDtl.cysalinApplyNo = cysalinApplyDtl.cysalinApplyNo AND 
						cysalinDecideDtl.cysalinApplySeq = cysalinApplyDtl.cysalinApplySeq INNER JOIN
						codOutlayCode ON cysalinDecideDtl.cysalinOutlayYear = codOutlayCode.codCodeVer AND 
						cysalinDecideDtl.cysalinOutlayCode = codOutlayCode.oulOutlayCode
				--where (cysalinApplyDtl.cysalinPlanCode like N'3%')				
				where ((codOutlayCode.oulOutlayCode like N'72%' or codOutlayCode.oulOutlayCode like N'04%') and cysalinDecideDtl.cysalinOutlayYear=cysalinDecideDtl.cysalinBgtYear)
				and cysalinPayDtl.cysalinYear=@cysalinYear and cysalinDecideDtl.cysalinBgtYear=cysalinDecideDtl.cysalinOutlayYear
				and (month(cysalinDecideDtl.cysalinContractDTime)>=@cysalinSMonth and month(cysalinDecideDtl.cysalinContractDTime)<=@cysalinEMonth)
			) M
			group by M.cysalinYear, M.cysalinApplyNo, M.cysalinApplySeq, M.cysalinDecideNo, M.cysalinDecideSeq, 
					M.cysalinOutlayYear, M.oulOutlayCode, M.oulOutlayName, 
					M.cysalinPlanCode--, M.briraViaNo,M.briraViaName
			--核銷資料End
			union all
			--預撥繳回資料Start
			select M.cysalinYear, M.cysalinApplyNo, M.cysalinApplySeq, M.cysalinDecideNo, M.cysalinDecideSeq, 
					M.cysalinOutlayYear, M.oulOutlayCode, M.oulOutlayName, 
					M.cysalinPlanCode, --M.briraViaNo,M.briraViaName, 
					sum(M.cysalinMoney) as cysalinMoney, sum(M.cysalinPreMoney) as cysalinPreMoney, sum(M.cysalinCash) as cysalinCash , 
					sum(M.cysalinReceiveMoney) as cysalinReceiveMoney,max(cysalinReceiveDate) as cysalinReceiveDate
			from
			(
				SELECT DISTINCT 
                        cysalinReceipt.cysalinYear, cysalinReceipt.cysalinApplyNo, cysalinReceipt.cysalinApplySeq, cysalinReceipt.cysalinDecideNo, 
                        cysalinReceipt.cysalinDecideSeq, cysalinDecideDtl.cysalinOutlayYear, codOutlayCode.oulOutlayCode, 
                        codOutlayCode.oulOutlayName, cysalinApplyDtl.cysalinPlanCode, 
						--briraVia.briraViaNo, briraVia.briraViaName, 
						0 AS cysalinMoney, 0 AS cysalinPreMoney, 0 AS cysalinCash, 
                        cysalinReceipt.cysalinReceiveMoney , CONVERT(varchar(10), 
						cysalinReceipt.cysalinReceiveDate, 111) AS cysalinReceiveDate
				FROM    cysalinApplyDtl INNER JOIN
						cysalinApply ON cysalinApplyDtl.cysalinYear = cysalinApply.cysalinYear AND 
						cysalinApplyDtl.cysalinApplyNo = cysalinApply.cysalinApplyNo INNER JOIN
						cysalinPrePayDtl INNER JOIN
						cysalinPrePay ON cysalinPrePayDtl.cysalinYear = cysalinPrePay.cysalinYear AND 
						cysalinPrePayDtl.cysalinApplyNo = cysalinPrePay.cysalinApplyNo AND 
						cysalinPrePayDtl.cysalinDecideNo = cysalinPrePay.cysalinDecideNo AND 
						cysalinPrePayDtl.cysalinPrePayYear = cysalinPrePay.cysalinPrePayYear AND 
						cysalinPrePayDtl.cysalinPrePayNo = cysalinPrePay.cysalinPrePayNo INNER JOIN
						cysalinDecide INNER JOIN
						cysalinDecideDtl ON cysalinDecide.cysalinYear = cysalinDecideDtl.cysalinYear AND 
						cysalinDecide.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
						cysalinDecide.cysalinDecideNo = cysalinDecideDtl.cysalinDecideNo ON 
						cysalinPrePayDtl.cysalinYear = cysalinDecideDtl.cysalinYear AND 
						cysalinPrePayDtl.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
						cysalinPrePayDtl.cysalinDecideNo = cysalinDecideDtl.cysalinDecideNo AND 
						cysalinPrePayDtl.cysalinApplySeq = cysalinDecideDtl.cysalinApplySeq AND 
						cysalinPrePayDtl.cysalinDecideSeq = cysalinDecideDtl.cysalinDecideSeq INNER JOIN
						briraVia ON cysalinDecideDtl.briraViaNo = briraVia.briraViaNo ON 
						cysalinApplyDtl.cysalinYear = cysalinDecideDtl.cysalinYear AND 
						cysalinApplyDtl.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
						cysalinApplyDtl.cysalinApplySeq = cysalinDecideDtl.cysalinApplySeq INNER JOIN
						cysalinReceipt ON cysalinPrePayDtl.cysalinYear = cysalinReceipt.cysalinYear AND 
						cysalinPrePayDtl.cysalinApplyNo = cysalinReceipt.cysalinApplyNo AND 
						cysalinPrePayDtl.cysalinApplySeq = cysalinReceipt.cysalinApplySeq AND 
						cysalinPrePayDtl.cysalinDecideNo = cysalinReceipt.cysalinDecideNo AND 
						cysalinPrePayDtl.cysalinDecideSeq = cysalinReceipt.cysalinDecideSeq AND 
						cysalinPrePayDtl.cysalinPrePayYear = cysalinReceipt.cysalinPrePayYear AND 
						cysalinPrePayDtl.cysalinPrePayNo = cysalinReceipt.cysalinPrePayNo INNER JOIN
						codOutlayCode ON cysalinDecideDtl.cysalinOutlayYear = codOutlayCode.codCodeVer AND 
						cysalinDecideDtl.cysalinOutlayCode = codOutlayCode.oulOutlayCode
				--where (cysalinApplyDtl.cysalinPlanCode like N'3%')				
				where ((codOutlayCode.oulOutlayCode like N'72%' or codOutlayCode.oulOutlayCode like N'04%') and cysalinDecideDtl.cysalinOutlayYear=cysalinDecideDtl.cysalinBgtYear)
				and cysalinReceipt.cysalinYear=@cysalinYear and cysalinDecideDtl.cysalinBgtYear=cysalinDecideDtl.cysalinOutlayYear
				and (month(cysalinDecideDtl.cysalinContractDTime)>=@cysalinSMonth and month(cysalinDecideDtl.cysalinContractDTime)<=@cysalinEMonth)
			) M
			group by M.cysalinYear, M.cysalinApplyNo, M.cysalinApplySeq, M.cysalinDecideNo, M.cysalinDecideSeq, 
					M.cysalinOutlayYear, M.oulOutlayCode, M.oulOutlayName, 
					M.cysalinPlanCode--, M.briraViaNo,M.briraViaName
			--預撥繳回資料End
			union all
			--實支繳回資料Start
			select M.cysalinYear, M.cysalinApplyNo, M.cysalinApplySeq, M.cysalinDecideNo, M.cysalinDecideSeq, 
					M.cysalinOutlayYear, M.oulOutlayCode, M.oulOutlayName, 
					M.cysalinPlanCode, --M.briraViaNo,M.briraViaName,
					sum(M.cysalinMoney) as cysalinMoney, sum(M.cysalinPreMoney) as cysalinPreMoney, 
					sum(M.cysalinCash) as cysalinCash , sum(M.cysalinReceiveMoney) as cysalinReceiveMoney,
					max(cysalinReceiveDate) as cysalinReceiveDate
			from
			(
				SELECT DISTINCT 
                        cysalinReceipt.cysalinYear, cysalinReceipt.cysalinApplyNo, cysalinReceipt.cysalinApplySeq, cysalinReceipt.cysalinDecideNo, 
                        cysalinReceipt.cysalinDecideSeq, cysalinDecideDtl.cysalinOutlayYear, codOutlayCode.oulOutlayCode, 
                        codOutlayCode.oulOutlayName, cysalinApplyDtl.cysalinPlanCode, 
						--briraVia.briraViaNo, briraVia.briraViaName, 
						0 AS cysalinMoney, 0 AS cysalinPreMoney, 0 AS cysalinCash, cysalinReceipt.cysalinReceiveMoney, 
                        CONVERT(varchar(10), cysalinReceipt.cysalinReceiveDate, 111) AS cysalinReceiveDate
				FROM    briraVia INNER JOIN
						cysalinPayDtl INNER JOIN
						cysalinPay ON cysalinPayDtl.cysalinYear = cysalinPay.cysalinYear AND 
						cysalinPayDtl.cysalinApplyNo = cysalinPay.cysalinApplyNo AND cysalinPayDtl.cysalinDecideNo = cysalinPay.cysalinDecideNo AND 
						cysalinPayDtl.cysalinPayYear = cysalinPay.cysalinPayYear AND 
						cysalinPayDtl.cysalinPayNo = cysalinPay.cysalinPayNo INNER JOIN
						cysalinDecide INNER JOIN
						cysalinDecideDtl ON cysalinDecide.cysalinYear = cysalinDecideDtl.cysalinYear AND 
						cysalinDecide.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
						cysalinDecide.cysalinDecideNo = cysalinDecideDtl.cysalinDecideNo ON 
						cysalinPayDtl.cysalinYear = cysalinDecideDtl.cysalinYear AND 
						cysalinPayDtl.cysalinApplyNo = cysalinDecideDtl.cysalinApplyNo AND 
						cysalinPayDtl.cysalinDecideNo = cysalinDecideDtl.cysalinDecideNo AND 
						cysalinPayDtl.cysalinApplySeq = cysalinDecideDtl.cysalinApplySeq AND 
						cysalinPayDtl.cysalinDecideSeq = cysalinDecideDtl.cysalinDecideSeq ON 
						briraVia.briraViaNo = cysalinDecideDtl.briraViaNo INNER JOIN
						cysalinReceipt ON cysalinPayDtl.cysalinYear = cysalinReceipt.cysalinYear AND 
						cysalinPayDtl.cysalinApplyNo = cysalinReceipt.cysalinApplyNo AND 
						cysalinPayDtl.cysalinApplySeq = cysalinReceipt.cysalinApplySeq AND 
						cysalinPayDtl.cysalinDecideNo = cysalinReceipt.cysalinDecideNo AND 
						cysalinPayDtl.cysalinDecideSeq = cysalinReceipt.cysalinDecideSeq AND 
						cysalinPayDtl.cysalinPayYear = cysalinReceipt.cysalinPayYear AND 
						cysalinPayDtl.cysalinPayNo = cysalinReceipt.cysalinPayNo INNER JOIN
						cysalinApplyDtl INNER JOIN
						cysalinApply ON cysalinApplyDtl.cysalinYear = cysalinApply.cysalinYear AND 
						cysalinApplyDtl.cysalinApplyNo = cysalinApply.cysalinApplyNo ON cysalinDecideDtl.cysalinYear = cysalinApplyDtl.cysalinYear AND 
						cysalinDecideDtl.cysalinApplyNo = cysalinApplyDtl.cysalinApplyNo AND 
						cysalinDecideDtl.cysalinApplySeq = cysalinApplyDtl.cysalinApplySeq INNER JOIN
						codOutlayCode ON cysalinDecideDtl.cysalinOutlayYear = codOutlayCode.codCodeVer AND 
						cysalinDecideDtl.cysalinOutlayCode = codOutlayCode.oulOutlayCode
				--where (cysalinApplyDtl.cysalinPlanCode like N'3%')				
				where ((codOutlayCode.oulOutlayCode like N'72%' or codOutlayCode.oulOutlayCode like N'04%') and cysalinApplyDtl.cysalinOutlayYear=cysalinApplyDtl.cysalinBgtYear)
				and cysalinReceipt.cysalinYear=@cysalinYear and cysalinDecideDtl.cysalinBgtYear=cysalinDecideDtl.cysalinOutlayYear
				and (month(cysalinDecideDtl.cysalinContractDTime)>=@cysalinSMonth and month(cysalinDecideDtl.cysalinContractDTime)<=@cysalinEMonth)
			) M
			group by M.cysalinYear, M.cysalinApplyNo, M.cysalinApplySeq, M.cysalinDecideNo, M.cysalinDecideSeq, 
					M.cysalinOutlayYear, M.oulOutlayCode, M.oulOutlayName, 
					M.cysalinPlanCode--, M.briraViaNo,M.briraViaName
			--實支繳回資料End
		) C
		group by C.cysalinYear, C.cysalinApplyNo, C.cysalinApplySeq, C.cysalinDecideNo, C.cysalinDecideSeq, 
				C.cysalinOutlayYear, C.oulOutlayCode, C.oulOutlayName, 
				C.cysalinPlanCode--,C.briraViaNo,C.briraViaName
	) Y
	on X.cysalinYear=Y.cysalinYear and  X.cysalinApplyNo=Y.cysalinApplyNo  and X.cysalinApplySeq=Y.cysalinApplySeq
			and X.cysalinDecideNo=Y.cysalinDecideNo and X.cysalinDecideSeq=Y.cysalinDecideSeq
) G
group by G.科目分支, G.分支計畫代碼, G.受補助單位, G.摘要, G.briraViaRoleNo, G.cysalinCityName

--order by G.科目分支, G.受補助單位
";
            // The ORDER BY inside the text is commented out, so row order comes only from pORDER.
            return DataBaseExt.SelectExtension(sql, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// 取得WHERE;
        /// pSearchValue[briraViaRoleType]; pSearchValue[cysalinCityName];  pSearchValue[cysalinPlanCode]
        /// </summary>
        /// <param name="pSearchValue"></param>
        /// <param name="pParas"></param>
        /// <returns></returns>
        private string GetSearchFilterSQL(Dictionary<string, string> pSearchValue, List<SqlParameter> pParas)
        {
            // An empty result means no extra filtering, which happens when the dictionary is null,
            // empty, or has only blank values.
            string filterSQL = "";
            // Only the three keys checked below are read, and any other key in the dictionary is
            // ignored. Lookups use the dictionary's own comparer, so with the default comparer a
            // key must match exactly in case; for example, "cysalincityname" would be skipped
            // without any error.
            string keyName = "";

            // Parameters are added only for filters that are actually written, so the SQL text and
            // pParas stay in step.
            if (pSearchValue != null && pSearchValue.Count > 0)
            {

                //受補助單位類型
                keyName = "briraViaRoleType";
                // A missing key and an empty value are treated the same, and that filter is
                // skipped.
                if (pSearchValue.ContainsKey(keyName) && !string.IsNullOrEmpty(pSearchValue[keyName]))
                {
                    // The value goes into a parameter, not into the text. The leading and trailing
                    // % make this a substring match, so "1" also matches "10" and "21".
                    filterSQL += "AND A.briraViaRoleNo LIKE '%' + @briraViaRoleType + '%' " + Environment.NewLine;
                    // The fragments name A.briraViaRoleNo, A.cysalinCityName and A.分支計畫代碼, which
                    // are output columns of the query from SelectAnySQL. The condition text is
                    // only valid where that result can be reached under the alias A, and renaming
                    // those output columns means changing these strings too. The parameter is
                    // built from a string, so it is sent as NVarChar and compared as text with the
                    // role number.
                    pParas.Add(new SqlParameter("@briraViaRoleType", pSearchValue[keyName]));
                }

                //縣市別
                keyName = "cysalinCityName";
                // The value is joined into the LIKE pattern without escaping, so a % or _ typed
                // into it also works as a wildcard; for example, "_" alone matches every non-empty
                // city name. How case is matched depends on the database collation, not on this
                // code.
                if (pSearchValue.ContainsKey(keyName) && !string.IsNullOrEmpty(pSearchValue[keyName]))
                {
                    // Substring match on the city name, built the same way as the recipient type
                    // filter.
                    filterSQL += "AND A.cysalinCityName LIKE '%' + @cysalinCityName + '%' " + Environment.NewLine;
                    // The parameter is added only when its fragment was written, so each @name in
                    // the text is paired with exactly one parameter. If the same name were added
                    // twice, the command would reject the duplicate declaration.
                    pParas.Add(new SqlParameter("@cysalinCityName", pSearchValue[keyName]));
                }

                //科目分支
                keyName = "cysalinPlanCode";
                // This compares against 分支計畫代碼, the level-4 code found by the query, not the raw
                // applied plan code, even though the key is named cysalinPlanCode. When no level-4
                // prefix exists in codPlanCode, that column is NULL, and NULL LIKE any pattern is
                // not true, so those rows drop out once this filter is set.
                if (pSearchValue.ContainsKey(keyName) && !string.IsNullOrEmpty(pSearchValue[keyName]))
                {
                    // Substring match on the plan code.
                    filterSQL += "AND A.分支計畫代碼 LIKE '%' + @cysalinPlanCode + '%' " + Environment.NewLine;
                    // The value is bound as a parameter, the same as the other two filters. A
                    // partial code such as "12" matches every branch code that contains those two
                    // characters anywhere, not just at the start.
                    pParas.Add(new SqlParameter("@cysalinPlanCode", pSearchValue[keyName]));
                }
            }

            // Each fragment starts with AND and ends with a newline, so fragments can be joined in
            // any order and added after an existing condition.
            return filterSQL;
        }

        /// <summary>
        /// 取得資料
        /// </summary>
        public DataTable SelectData(Dictionary<string, string> pSearchValue, int tmptsbYear, int tmpstartMonth, int tmpendMonth)
        {
            // Filter parameters are collected separately and appended to the fixed year and month
            // parameters below.
            List<SqlParameter> filterParas = new List<SqlParameter>();
            // GetSearchFilterSQL fills filterParas as it builds the text, so it has to run before
            // that list is merged below. A null dictionary, an empty one, or one with only empty
            // values gives an empty filter and no extra parameters, and then only the year and
            // month tests limit the rows.
            string filterSQL = GetSearchFilterSQL(pSearchValue, filterParas);
            // Sorted by branch, then recipient.
            string sql = SelectAnySQL("", filterSQL, "科目分支, 受補助單位");
            // The month values are compared with MONTH(cysalinContractDTime), so they must be 1 to 12.
            List<SqlParameter> paras = new List<SqlParameter> { new SqlParameter("@cysalinYear", tmptsbYear),
									 new SqlParameter("@cysalinSMonth", tmpstartMonth),
									 new SqlParameter("@cysalinEMonth", tmpendMonth)
								   };
            // The names @briraViaRoleType, @cysalinCityName and @cysalinPlanCode never clash with
            // @cysalinYear, @cysalinSMonth or @cysalinEMonth, so adding them to the same list is safe.
            paras.AddRange(filterParas);
            // ToArray copies the merged list into the array the call takes, so the year and month
            // parameters come first and the filter parameters after them. The result has one row
            // per group, and 核定數 and 執行數 are sums of values already converted to int inside the
            // query.
            return DataBaseExt.SelectQueryData(sql, paras.ToArray());
        }
    }
}
