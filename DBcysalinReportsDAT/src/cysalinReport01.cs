/*
 * Builds and runs SQL Server report queries through the SelectQueryData and SelectExtension string
 * extensions. SelectData sends a single batch. The batch first fills the table variable @tmpExch
 * from fn_GetVoucherMergeDT. It then selects one row per decision line, joining decision data,
 * tsbficEntrustPara settings and money totals from fn_GetMixDT. Optional LIKE filters built from a
 * search dictionary are bound as parameters. Get_Memo_Sql, Get_File_Sql and Show_File_Sql each
 * build SQL text from dictionary keys. Each is paired with a Select*Data method that binds the
 * parameters that text needs (@cysalinYear, none, or @Url_v and @Url_k) and runs it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MyLibrary;
using System.Data.SqlClient;
using ShareFunc;
using System.Data;

namespace DB.cysalinReports.DAT
{
    /// <summary>
    /// Has no fields, so every method builds its SQL text and parameter array fresh on each call.
    /// </summary>
    public class cysalinReport01
    {
        private string getExchSqlStr()
        {
            string sqlStr = @"
DECLARE @tmpExch AS TABLE
(
	cysalinYear smallint, 
	cysalinApplyNo int,
	cysalinApplySeq int,
	cysalinDecideNo int,
	cysalinDecideSeq smallint,
	cysalinOutlayYear smallint,
	cysalinPlanCode varchar(30),
	cysalinOutlayCode nvarchar(30), 
	briraViaNo varchar(30),
	briraViaName nvarchar(50),
	cysalinMarkDate varchar(500),
	cysalinExchNo varchar(500),
	cysalinExchNo1 varchar(500)		
)
--建立暫存Table儲存傳票資料
INSERT INTO @tmpExch
SELECT * FROM dbo.fn_GetVoucherMergeDT(@cysalinYear, NULL, '3', '0251', @SDate, @EDate, @PassFlag, @cysalinIsAudit) B
";
            return sqlStr;
        }


        protected string SelectAnySQL(string pSELECT, string pWHERE, string pORDER)
        {
            // 實現數 is paid minus returned, where paid is 預撥金額 plus 付現; e.g. 800 + 200 paid and 100
            // returned gives 900, and a 保留數 of 50 then makes 合計 950. 合約金額 and 訂約日期 fall back to
            // cysalinMoney and the decision date when NULL. Each B flag puts 'V' in the one column
            // matching its value, or in none for any other value. 計畫執行期間 writes each date as year
            // − 1911 followed by a two-digit month and day; a month of 7 becomes 107, then '07'.
            // The voucher strings lose their last character, with LEN > 0 guarding empty values.
            string sqlStr = @"
--Declare @cysalinYear As Int
--Set @cysalinYear = 105
--Declare @SDate As NVarChar(20)
--Set @SDate = '2012/01/01'
--Declare @EDate As NVarChar(20)
--Set @EDate = '2017/02/02'
--Declare @PassFlag As NVarChar(1)
--Set @PassFlag = '1' 
--Declare @cysalinIsAudit As NVarChar(1)
--Set @cysalinIsAudit = '0' 
--委託辦理計畫（事項）經費報告表

SELECT  
	H.縣市 as 縣市,G.cysalinYear as 年度, G.cysalinOutlayYear as 用途別年度 ,H.接受委託單位或個人名稱,H.動支編號, 
	H.組室, H.dptCode, H.承辦人,H.oulOutlayCode,(H.oulOutlayCode+H.oulOutlayName) as 用途別名稱,H.委託辦理事項, H.主持人 ,
	H.合約金額, H.無合約金額 ,H.訂約日期, H.經費單位, H.dptCode1,
	H.預定完成時間, H.實際完成時間,H.計畫執行期間,H.科目,
    H.plnPlanCode,(SUBSTRING(H.plnPlanCode,LEN(H.plnPlanCode)-1,2)+H.plnPlanName) as 分支計畫名稱,
	H.實現數, H.應付數,
	H.保留數,
	CONVERT(decimal, ISNULL(H.實現數, 0) + ISNULL(H.保留數, 0) )  AS 合計,
	H.按政府採購法辦理Y,H.按政府採購法辦理N, H.行政及政策類, H.科學及技術類, H.其他委託事項,
	H.報告Y, H.報告N, H.評審Y, H.評審N, H.存參, H.納入計畫實施, H.其他,
	H.是否派員就地抽查Y, H.是否派員就地抽查N, H.無簽約原因, H.訂約日期超過當年度0630者之原因,
	H.完成時間若超過當年度1231者之原因,
	H.按政府採購法辦理選否之原因,
	H.有無報告選無之原因,
	H.有無評審選無之原因,
	H.委託事項報告處理選存參或其他之原因,
	H.是否派員就地抽查選否之備註, 
	H.是否派員就地抽查檔案上傳附件代碼,
	H.計畫未完成原因,
	H.日期,H.傳票號碼,H.沖轉號碼
FROM
(
	select distinct cysalinYear, cysalinOutlayYear from cysalinApplyDtl
	where cysalinYear=@cysalinYear
) G
LEFT JOIN
(
	SELECT  
		X.cysalinCityName as 縣市,X.dptName as 組室, X.cysalinYear as 年度別, X.cysalinOutlayYear as 用途別年度 ,X.briraViaName as 接受委託單位或個人名稱,
		X.cysalinApplyWordNum as 動支編號, X.dptCode, X.cysalinWorkUserNo as 承辦人,
        X.oulOutlayCode, X.oulOutlayName,
        X.cysalinTrustSubsidyName as 委託辦理事項, 
		isnull(X.cysalinContractMoney,X.cysalinMoney) as 合約金額, isnull(X.無合約金額,'0') as 無合約金額 ,
		isnull(X.cysalinContractDTime,X.cysalinDecideDate) as 訂約日期, X.經費單位, X.dptCode1,
		isnull(X.ContractBDate,'') as 預定完成時間, isnull(X.ContractEDate,'') as 實際完成時間,X.計畫執行期間,X.工作計畫名稱 as 科目,X.plnPlanName,
		X.plnPlanCode,X.cysalinHostName as 主持人,
		convert(decimal,isnull(Y.cysalinPayMoneyTot,0)-isnull(Y.cysalinReceiveMoneyTot,0)) as 實現數,
        0 as 應付數,
        -- 某's ： 不要抓剩餘數，而是應該抓已保留數（隔年核定金額）。 in 105/07/27
		-- convert(int,X.cysalinMoney-isnull(Y.cysalinPayMoneyTot,0)+isnull(Y.cysalinReceiveMoneyTot,0)) as 保留數,
        --[dbo].[fn_GetReserveMoney](X.cysalinYear, X.cysalinApplyNo, X.cysalinApplySeq, X.cysalinDecideNo, X.cysalinDecideSeq) as 保留數,
        [dbo].[fn_GetReserveMoney](X.cysalinYear, X.cysalinApplyWordNum, X.cysalinDecideSeq) as 保留數,
		'' as 合計,
		X.按政府採購法辦理Y,X.按政府採購法辦理N, X.行政及政策類, X.科學及技術類, X.其他委託事項,
		X.報告Y, X.報告N, X.評審Y, X.評審N, X.存參, X.納入計畫實施, X.其他,
		X.是否派員就地抽查Y, X.是否派員就地抽查N, X.無簽約原因, X.訂約日期超過當年度0630者之原因,
		X.完成時間若超過當年度1231者之原因,
		X.按政府採購法辦理選否之原因,
		X.有無報告選無之原因,
		X.有無評審選無之原因,
		X.委託事項報告處理選存參或其他之原因,
		X.是否派員就地抽查選否之備註, 
		X.是否派員就地抽查檔案上傳附件代碼,
		X.計畫未完成原因,
		CASE WHEN LEN(Y.cysalinMarkDate) > 0 
            THEN SUBSTRING(Y.cysalinMarkDate,1,len(Y.cysalinMarkDate)-1) ELSE '' 
        END AS 日期,
		CASE WHEN LEN(Y.cysalinExchNo) > 0 
            THEN SUBSTRING(Y.cysalinExchNo,1,len(Y.cysalinExchNo)-1) ELSE '' 
        END AS 傳票號碼,
		CASE WHEN LEN(Y.cysalinExchNo1) > 0 
            THEN SUBSTRING(Y.cysalinExchNo1,1,len(Y.cysalinExchNo1)-1) ELSE '' 
        END AS 沖轉號碼
	FROM
	(
		SELECT  A.cysalinApplyWordNum, A.cysalinYear, A.cysalinOutlayYear, A.cysalinApplyNo, A.cysalinApplySeq, A.cysalinDecideNo, A.cysalinDecideSeq,
			    A.工作計畫名稱, A.分支計畫代碼, 
			    --A.分項計畫代碼,
			    A.plnPlanCode, A.plnPlanName, A.經費單位,
			    A.oulOutlayCode, A.oulOutlayName, A.cysalinTrustSubsidyName, A.dptName, A.cysalinWorkUserNo, 
			    A.briraViaNo, A.briraViaName, A.cysalinMoney, A.briraViaRoleNo, A.cysalinCityAreaName, A.cysalinHostName,
			    A.cysalinCityName, A.cysalinContractDTime,A.cysalinDecideDate,A.cysalinContractMoney, A.dptCode, A.dptCode1, 
			    B.無合約金額,B.ContractBDate, B.ContractEDate, 
			    B.按政府採購法辦理Y, B.按政府採購法辦理N ,B.行政及政策類, B.科學及技術類, B.其他委託事項,
			    B.報告Y, B.報告N, B.評審Y, B.評審N, B.存參, B.納入計畫實施, B.其他,
			    B.是否派員就地抽查Y, B.是否派員就地抽查N, B.無簽約原因, B.訂約日期超過當年度0630者之原因,
			    B.完成時間若超過當年度1231者之原因,
			    B.按政府採購法辦理選否之原因,
			    B.有無報告選無之原因,
			    B.有無評審選無之原因,
			    B.委託事項報告處理選存參或其他之原因,
			    B.是否派員就地抽查選否之備註, 
			    B.是否派員就地抽查檔案上傳附件代碼,
			    B.計畫未完成原因,
			    B.計畫執行期間
		FROM
		(
			--核定資料Start
			SELECT DISTINCT 
					cysalinApply.cysalinApplyWordNum, cysalinDecideDtl.cysalinYear, cysalinApplyDtl.cysalinOutlayYear, cysalinDecideDtl.cysalinApplyNo, 
					cysalinDecideDtl.cysalinApplySeq, cysalinDecideDtl.cysalinDecideNo, cysalinDecideDtl.cysalinDecideSeq,
					(SELECT  plnPlanName
						FROM codPlanCode
						WHERE (codCodeVer = cysalinApplyDtl.cysalinBgtYear) AND (cysalinApplyDtl.cysalinPlanCode LIKE plnPlanCode + '%') 
						AND (plnLevel = 3) AND (plnPlanCode like '3%')
					) 
					AS 工作計畫名稱, 
					(SELECT  plnPlanCode
						FROM codPlanCode
						WHERE (codCodeVer = cysalinApplyDtl.cysalinBgtYear) AND (cysalinApplyDtl.cysalinPlanCode LIKE plnPlanCode + '%') 
						AND (plnLevel = 4) AND (plnPlanCode like '3%')
					) 
					AS 分支計畫代碼,
					codPlanCode.plnPlanCode, codPlanCode.plnPlanName, cysalinDecideDtl.cysalinContractMoney,
					codOutlayCode.oulOutlayCode, codOutlayCode.oulOutlayName, cysalinApply.cysalinTrustSubsidyName, 
					codDepartName.dptName, cysalinDecide.cysalinWorkUserNo, briraVia.briraViaNo, briraVia.briraViaName, 
					cysalinDecideDtl.cysalinMoney, briraViaRole.briraViaRoleNo, cysalinCityArea.cysalinCityAreaName, 
					cysalinCity.cysalinCityName, convert(varchar(10),cysalinDecideDtl.cysalinContractDTime,111) as cysalinContractDTime,
					convert(varchar(10),cysalinDecide.cysalinDecideDate,111) as cysalinDecideDate,
					codDepartName_1.dptName AS 經費單位,
					codDepartName_1.dptCode AS dptCode1,
					codDepartName.dptCode AS dptCode,cysalinDecideDtl.cysalinHostName
			FROM  codOutlayCode INNER JOIN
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
					codOutlayCode.oulOutlayCode = cysalinDecideDtl.cysalinOutlayCode INNER JOIN
					codDepartName ON cysalinDecide.cysalinWorkUnitNo = codDepartName.dptCode INNER JOIN
					codDepartName AS codDepartName_1 ON cysalinDecideDtl.cysalinBgtDepCode = codDepartName_1.dptCode
			where cysalinApplyDtl.cysalinPlanCode like N'3%'
			and codOutlayCode.oulOutlayCode like '0251%'
			and cysalinDecideDtl.cysalinYear=@cysalinYear
			--and cysalinApply.cysalinKindNum='Case'
			--核定資料End
		) A
		left join
		(
			--委託辦理參數設定Start
			SELECT  cysalinYear, cysalinApplyNo, cysalinDecideNo, cysalinApplySeq, cysalinDecideSeq, isUnContractMoney AS 無合約金額,
					convert(varchar(10),ContractBDate,111) as ContractBDate, 
					convert(varchar(10),ContractEDate,111) as ContractEDate, 
					case when isGov='1' then 'V' else '' end AS 按政府採購法辦理Y, 
					case when isGov='0' then 'V' else '' end AS 按政府採購法辦理N,
					case when isAuth='1' then 'V' else '' end AS 行政及政策類,
					case when isAuth='2' then 'V' else '' end AS 科學及技術類,
					case when isAuth='3' then 'V' else '' end AS 其他委託事項,
					case when isReport='1' then 'V' else '' end AS 報告Y,
					case when isReport='0' then 'V' else '' end AS 報告N,
					case when isJudge='1' then 'V' else '' end AS 評審Y,
					case when isJudge='0' then 'V' else '' end AS 評審N,
					case when isProc='1' then 'V' else '' end AS 存參,
					case when isProc='2' then 'V' else '' end AS 納入計畫實施,
					case when isProc='3' then 'V' else '' end AS 其他,
					case when isCheck='1' then 'V' else '' end AS 是否派員就地抽查Y,
					case when isCheck='0' then 'V' else '' end AS 是否派員就地抽查N,
					UnContractCause AS 無簽約原因, OverContractDateCause as 訂約日期超過當年度0630者之原因,
					OverFinishDateCause AS 完成時間若超過當年度1231者之原因,
					isGovCause AS 按政府採購法辦理選否之原因,
					isReportCause AS 有無報告選無之原因,
					isJudgeCause AS 有無評審選無之原因,
					isProcCause AS 委託事項報告處理選存參或其他之原因,
					isCheckMemo As 是否派員就地抽查選否之備註,
					isCheckattachFilesCode AS 是否派員就地抽查檔案上傳附件代碼 ,
					unfinishMemo As 計畫未完成原因,
					case when len(PlanBDate)>0 then
						CAST(DATEPART(YY, PlanBDate)-1911 AS VARCHAR) +   
						+ RIGHT(CAST(100 + DATEPART(MM, PlanBDate) AS VARCHAR), 2) +   
						+ RIGHT(CAST(100 + DATEPART(DD, PlanBDate) AS VARCHAR), 2) +'-'+
						CAST(DATEPART(YY, PlanEDate)-1911 AS VARCHAR) +   
						+ RIGHT(CAST(100 + DATEPART(MM, PlanEDate) AS VARCHAR), 2) +   
						+ RIGHT(CAST(100 + DATEPART(DD, PlanEDate) AS VARCHAR), 2)
					else '' end as 計畫執行期間
			FROM    tsbficEntrustPara
			where cysalinYear=@cysalinYear
			--委託辦理參數設定End
		) B
		on A.cysalinYear=B.cysalinYear and  A.cysalinApplyNo=B.cysalinApplyNo  and A.cysalinApplySeq=B.cysalinApplySeq
			and A.cysalinDecideNo=B.cysalinDecideNo and A.cysalinDecideSeq=B.cysalinDecideSeq
	) X
	inner join
	(
	    SELECT  A.cysalinYear, 
                A.cysalinApplyNo, A.cysalinApplySeq, 
			    A.cysalinDecideNo, A.cysalinDecideSeq, 
			    A.cysalinOutlayYear, A.cysalinPlanCode, A.cysalinOutlayCode, 
			    A.briraViaNo, A.briraViaName,
				--sum(A.cysalinMoneyTot) + sum(A.cysalinCashTot) as cysalinPayMoneyTot, 
				SUM(A.預撥金額) + SUM(A.付現) as cysalinPayMoneyTot,
				--sum(A.cysalinPreMoneyTot) as cysalinPreMoneyTot, sum(A.cysalinCashtot) as cysalinCashtot , 
				SUM(A.預撥沖銷金額) as cysalinPreMoneyTot,
				SUM(A.付現) as cysalinCashtot,
                --sum(A.cysalinReceiveMoneyTot) as cysalinReceiveMoneyTot,
				SUM(A.繳回金額) as cysalinReceiveMoneyTot,
				T.cysalinMarkDate,
				T.cysalinExchNo,
				T.cysalinExchNo1
		FROM dbo.fn_GetMixDT(@cysalinYear, NULL, '3', '0251', @SDate, @EDate, NULL, @PassFlag, @cysalinIsAudit) A
            INNER JOIN @tmpExch T 
            ON T.cysalinYear = A.cysalinYear
			    AND T.cysalinApplyNo = A.cysalinApplyNo AND T.cysalinApplySeq = A.cysalinApplySeq
                AND T.cysalinDecideNo = A.cysalinDecideNo AND T.cysalinDecideSeq = A.cysalinDecideSeq
        GROUP BY A.cysalinYear, A.cysalinApplyNo, A.cysalinApplySeq, A.cysalinDecideNo, A.cysalinDecideSeq,
            A.cysalinOutlayYear, A.cysalinPlanCode, A.cysalinOutlayCode,
            A.briraViaNo, A.briraViaName,
			T.cysalinMarkDate, T.cysalinExchNo, T.cysalinExchNo1
	) Y
	on X.cysalinYear=Y.cysalinYear and  X.cysalinApplyNo=Y.cysalinApplyNo  and X.cysalinApplySeq=Y.cysalinApplySeq
			and X.cysalinDecideNo=Y.cysalinDecideNo and X.cysalinDecideSeq=Y.cysalinDecideSeq
) H
ON G.cysalinOutlayYear = H.用途別年度
WHERE 接受委託單位或個人名稱 IS NOT NULL
";

            // The outer query exposes H's aliases (用途別年度, plnPlanCode, oulOutlayCode, 接受委託單位或個人名稱,
            // dptCode1, 動支編號, 承辦人), so any pWHERE and pORDER text must use those names.
            // GetSearchFilterSQL prefixes them with "A.", which only resolves if SelectExtension
            // wraps this statement under the alias A; renaming a column in the SELECT list breaks
            // the filters that name it.
            return sqlStr.SelectExtension(pSELECT, pWHERE, pORDER);
        }

        #region "查詢用" SQL 條件

        /// <summary>
        /// Each non-empty search value adds one "AND ... LIKE '%value%'" line and its matching
        /// parameter to pFilterParms. The user values are passed as parameters and are never
        /// concatenated into the SQL. A null or empty dictionary yields "" and adds no parameters.
        /// </summary>
        private string GetSearchFilterSQL(Dictionary<string, string> pSearchValue, List<SqlParameter> pFilterParms)
        {
            string sqlStr = "";
            string keyName = "";

            if (pSearchValue != null && pSearchValue.Count > 0)
            {
                // 預算單位
                keyName = "cysalinBgtUnitNo";
                // Each block reads one fixed key and filters one column of the report's outer
                // query. cysalinBgtUnitNo filters dptCode1, the budget department of the decision
                // line. cysalinMarkUnitNo and cysalinMarkUserNo filter dptCode and 承辦人, the work
                // unit and work user of the decision.
                if (pSearchValue.ContainsKey(keyName) && !string.IsNullOrEmpty(pSearchValue[keyName]))
                {
                    // The value sits between '%' wildcards, so it matches anywhere in the column,
                    // and a % or _ inside the value also acts as a wildcard. Each line starts with
                    // AND, so it has to follow an existing condition.
                    sqlStr += "AND A.dptCode1 LIKE '%' + @fltBgtUnitNo + '%' " + Environment.NewLine;
                    // Each filter has its own parameter name, so all seven can be bound in one
                    // command.
                    pFilterParms.Add(new SqlParameter("@fltBgtUnitNo", pSearchValue[keyName]));
                }

                // 動支編號
                keyName = "cysalinApplyWordNum";
                if (pSearchValue.ContainsKey(keyName) && !string.IsNullOrEmpty(pSearchValue[keyName]))
                {
                    sqlStr += "AND A.動支編號 LIKE '%' + @fltApplyWordNum + '%' " + Environment.NewLine;
                    pFilterParms.Add(new SqlParameter("@fltApplyWordNum", pSearchValue[keyName]));
                }

                //經管單位 
                keyName = "cysalinMarkUnitNo";
                if (pSearchValue.ContainsKey(keyName) && !string.IsNullOrEmpty(pSearchValue[keyName]))
                {
                    sqlStr += "AND A.dptCode LIKE '%' + @fltMarkUnitNo + '%' " + Environment.NewLine;
                    pFilterParms.Add(new SqlParameter("@fltMarkUnitNo", pSearchValue[keyName]));
                }

                // 經管人
                keyName = "cysalinMarkUserNo";
                if (pSearchValue.ContainsKey(keyName) && !string.IsNullOrEmpty(pSearchValue[keyName]))
                {
                    sqlStr += "AND A.承辦人 LIKE '%' + @fltMarkUserNo + '%' " + Environment.NewLine;
                    pFilterParms.Add(new SqlParameter("@fltMarkUserNo", pSearchValue[keyName]));
                }


                // 分支計畫
                keyName = "cysalinPlanCode";
                if (pSearchValue.ContainsKey(keyName) && !string.IsNullOrEmpty(pSearchValue[keyName]))
                {
                    // Split breaks at every underscore and only element 1 is used, so "a_3101_x"
                    // also filters on "3101".
                    string[] tmpArray = pSearchValue[keyName].Split('_');
                    sqlStr += "AND A.plnPlanCode LIKE '%' + @fltPlanCode + '%' " + Environment.NewLine;
                    // The plan code is the part after the first underscore, e.g. "xx_3101" filters
                    // on "3101". A value without an underscore makes tmpArray[1] throw
                    // IndexOutOfRangeException.
                    pFilterParms.Add(new SqlParameter("@fltPlanCode", tmpArray[1]));
                }

                // 用途別科目”為0251%，“政務調查費”
                keyName = "cysalinOutlayCode";
                if (pSearchValue.ContainsKey(keyName) && !string.IsNullOrEmpty(pSearchValue[keyName]))
                {
                    // The outlay code is matched with LIKE too, so a partial code matches any
                    // outlay code that contains it.
                    sqlStr += "AND A.oulOutlayCode LIKE '%' + @fltOutlayCode + '%' " + Environment.NewLine;
                    pFilterParms.Add(new SqlParameter("@fltOutlayCode", pSearchValue[keyName]));
                }

                // 受託人名稱 
                keyName = "briraViaName";
                if (pSearchValue.ContainsKey(keyName) && !string.IsNullOrEmpty(pSearchValue[keyName]))
                {
                    // The payee name is matched against 接受委託單位或個人名稱, which carries
                    // briraVia.briraViaName from the decision rows.
                    sqlStr += "AND A.接受委託單位或個人名稱 LIKE '%' + @fltPayeeName + '%' " + Environment.NewLine;
                    pFilterParms.Add(new SqlParameter("@fltPayeeName", pSearchValue[keyName]));
                }
            }

            // Each line ends with a space and a newline, so the lines stay separate; when no key
            // has a non-empty value the result is the empty string.
            return sqlStr;
        }

        #endregion

        /// <summary>
        /// The year, dates and audit flag are bound as parameters, and the result is sorted by
        /// outlay year descending, then by plan code and outlay code.
        /// </summary>
        public DataTable SelectData(Dictionary<string, string> pSearchValue, int tmptsbYear, string tmpSDate, string tmpEDate, string tmpPassFlag)
        {
            // 查詢用 SQL 條件
            List<SqlParameter> filterParms = new List<SqlParameter>();
            // filterParms is filled as a side effect of this call, so the call has to run before
            // the parameter array is assembled at the return.
            string selectSQL = GetSearchFilterSQL(pSearchValue, filterParms);

            // The @tmpExch declaration must come first in the same batch, because the SELECT joins
            // @tmpExch and a table variable is only visible within the batch that declares it.
            // Sending the two strings as separate commands would fail.
            string sqlCmd = getExchSqlStr() +
                            SelectAnySQL(""
                                      , selectSQL
                                      , " 用途別年度 desc,  plnPlanCode , oulOutlayCode ");
            // Built apart from the others because its value depends on tmpPassFlag; the other four
            // parameters are set inline below.
            SqlParameter cPassFlag = new SqlParameter();
            // An empty or null pass flag goes to SQL as NULL rather than '', and the voucher and
            // mix functions receive that NULL for @PassFlag.
            if (string.IsNullOrEmpty(tmpPassFlag))
            {
                cPassFlag.ParameterName = "@PassFlag";
                cPassFlag.Value = DBNull.Value;
            }
            else
            {
                cPassFlag.ParameterName = "@PassFlag";
                cPassFlag.Value = tmpPassFlag;
            }


            // tmptsbYear is bound to @cysalinYear, which both table functions and the G, A and B
            // subqueries read. The pSearchValue["cysalinIsAudit"] lookup requires a non-null
            // dictionary that holds that key, otherwise the indexer throws, even though
            // GetSearchFilterSQL accepts a null dictionary.
            SqlParameter[] cmdParms_Like = new SqlParameter[]
            {
                new SqlParameter("@cysalinYear",tmptsbYear),
                new SqlParameter("@SDate",tmpSDate),
                new SqlParameter("@EDate",tmpEDate),
                new SqlParameter("@cysalinIsAudit",pSearchValue["cysalinIsAudit"]),
                cPassFlag
            };

            // The fixed parameters come first and the optional filter parameters are appended.
            // Each filter name is added at most once, since every key is checked once.
            return sqlCmd.SelectQueryData(cmdParms_Like.Concat(filterParms).ToArray());
        }

        public string Get_Memo_Sql(Dictionary<string, string> memo_list) // 調出備註檔資料
        {
            StringBuilder sqlStr = new StringBuilder();

            sqlStr.Append(@"
SELECT cysalinYear
      ,cysalinMemoNo
      ,cysalinMemoName
      ,cysalinAliasNo
  FROM cysalinMemo
  WHERE cysalinYear=@cysalinYear
  AND cysalinType='1'
");

            string tmp_Where = "";
            // With an empty dictionary no IN filter is added, and the query returns every type-1
            // memo for the year rather than none.
            if (memo_list.Count > 0)
            {
                int in_rows = 0;
                string in_string = "";
                foreach (var li in memo_list)
                {
                    in_rows = in_rows + 1;
                    // Keys are inlined as quoted literals with single quotes doubled, e.g. O'Brien
                    // becomes 'O''Brien'. Only the keys are used; the dictionary values are
                    // ignored.
                    in_string += "'" + li.Key.Replace("'", "''") + "'";
                    // in_rows counts the keys, so a comma follows every key but the last: keys A
                    // and B give 'A','B'.
                    if (in_rows != memo_list.Count)
                    {
                        in_string += ",";
                    }
                }

                // Once the dictionary has a key this string is never empty, because even an empty
                // key adds its two quotes.
                if (!string.IsNullOrEmpty(in_string))
                {
                    tmp_Where += " AND cysalinAliasNo IN ( " + in_string + " )";
                }
            }

            if (!string.IsNullOrEmpty(tmp_Where))
            {
                sqlStr.Append(tmp_Where);
            }

            // The line break keeps ORDER BY off the end of the last condition line.
            sqlStr.AppendLine();


            sqlStr.Append(" ORDER BY cysalinMemoNo ");



            return sqlStr.ToString();
        }

        public DataTable SelectMemoData(string exec_sql, int tmptsbYear)
        {
            string sqlCmd = exec_sql;


            SqlParameter[] cmdParms_Like = new SqlParameter[]
            {
                new SqlParameter("@cysalinYear",tmptsbYear)
            };

            return sqlCmd.SelectQueryData(cmdParms_Like);
        }



        /// <summary>
        /// This returns SQL with no parameters, so it is meant to be run through SelectFileData.
        /// </summary>
        public string Get_File_Sql(Dictionary<string, string> file_list)
        {
            StringBuilder sqlStr = new StringBuilder();

            // Files are matched on fimPK, so one fimPK can return several file rows, earliest
            // fidCreateDTime first.
            sqlStr.Append(@"
SELECT fimPK
      ,fidDNo
      ,fidName
      ,fidExtension
      ,fidCreateDTime
 FROM fileDetail
");

            string tmp_Where = "";
            // With an empty dictionary no WHERE is added, so the query returns every row of
            // fileDetail.
            if (file_list.Count > 0)
            {
                int in_rows = 0;
                string in_string = "";
                foreach (var li in file_list)
                {
                    in_rows = in_rows + 1;
                    in_string += "'" + li.Key.Replace("'", "''") + "'";

                    if (in_rows != file_list.Count)
                    {
                        in_string += ",";
                    }
                }

                if (!string.IsNullOrEmpty(in_string))
                {
                    // Unlike Get_Memo_Sql, which adds AND to a WHERE already in its text, this
                    // base text has no WHERE, so the filter starts one.
                    tmp_Where += " WHERE fimPK IN ( " + in_string + " )";
                }
            }

            if (!string.IsNullOrEmpty(tmp_Where))
            {
                sqlStr.Append(tmp_Where);
            }

            sqlStr.AppendLine();


            sqlStr.Append(" ORDER BY fidCreateDTime ");


            return sqlStr.ToString();
        }


        /// <summary>
        /// No parameters are bound here, so exec_sql must be fully literal.
        /// </summary>
        public DataTable SelectFileData(string exec_sql)
        {
            string sqlCmd = exec_sql;


            SqlParameter[] cmdParms_Like = new SqlParameter[] { };

            return sqlCmd.SelectQueryData(cmdParms_Like);
        }


        public string Show_File_Sql(Dictionary<string, string> file_list)
        {
            StringBuilder sqlStr = new StringBuilder();

            // Url is @Url_v, the first 12 characters of fidDNo, @Url_k, then fidDNo from character
            // 13 for up to 128 characters; a 20-character fidDNo gives v + characters 1–12 + k +
            // characters 13–20. FName divides fidLength by 1024000.0, so 2048000 gives 2 before it
            // is written into the MB suffix. Each of the two scalar subqueries must find at most
            // one row per entrust row, or the statement fails.
            sqlStr.Append(@"
SELECT  E.cysalinYear,E.cysalinApplyNo,cysalinApplySeq,E.cysalinDecideNo,cysalinDecideSeq
        ,(SELECT Z.cysalinApplyWordNum FROM cysalinApply Z WHERE Z.cysalinYear=E.cysalinYear And Z.cysalinApplyNo=E.cysalinApplyNo) as cysalinApplyWordNum        
  ,(SELECT Z.briraViaName FROM cysalinDecideDtl Z WHERE Z.cysalinYear=E.cysalinYear And Z.cysalinApplyNo=E.cysalinApplyNo 
             and Z.cysalinApplySeq=E.cysalinApplySeq and Z.cysalinDecideNo=E.cysalinDecideNo and Z.cysalinDecideSeq=E.cysalinDecideSeq) as briraViaName
        ,@Url_v+Left(fidDNo,12)+@Url_k+substring(fidDNo,13,128) as Url
        ,fidName+fidExtension+' ('+LTRIM(convert(money,fidLength/1024000.0))+'MB)' as FName
FROM  tsbficEntrustPara E 
   JOIN fileDetail F ON E.isCheckattachFilesCode=F.fimPK
");

            string tmp_Where = "";
            // With an empty dictionary no WHERE is added, so every entrust row that has an
            // attached file is returned.
            if (file_list.Count > 0)
            {
                int in_rows = 0;
                string in_string = "";
                foreach (var li in file_list)
                {
                    in_rows = in_rows + 1;
                    in_string += "'" + li.Key.Replace("'", "''") + "'";

                    if (in_rows != file_list.Count)
                    {
                        in_string += ",";
                    }
                }

                if (!string.IsNullOrEmpty(in_string))
                {
                    tmp_Where += " WHERE fimPK IN ( " + in_string + " )";
                }
            }

            if (!string.IsNullOrEmpty(tmp_Where))
            {
                sqlStr.Append(tmp_Where);
            }

            sqlStr.AppendLine();


            sqlStr.Append(" ORDER BY fidCreateDTime ");


            return sqlStr.ToString();
        }


        /// <summary>
        /// tmpUrl_v and tmpUrl_k supply the prefix and middle segment concatenated around fidDNo.
        /// If either is null, SqlParameter sends no value and the command fails.
        /// </summary>
        public DataTable SelectShowFileData(string exec_sql, string tmpUrl_v, string tmpUrl_k)
        {
            string sqlCmd = exec_sql;


            // These names must match @Url_v and @Url_k in the text from Show_File_Sql; no other
            // parameter is bound.
            SqlParameter[] cmdParms_Like = new SqlParameter[]
            {   
                new SqlParameter("@Url_v",tmpUrl_v),
                new SqlParameter("@Url_k",tmpUrl_k)
            };

            return sqlCmd.SelectQueryData(cmdParms_Like);
        }
    }
}
