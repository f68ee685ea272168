/*
 * Builds and runs the SQL Server queries behind a yearly report of subsidies and grants to other
 * bodies, plus lookups for the remarks and attachments that report rows point to. The report path
 * runs through SelectData. It puts the @tmpExch text from getExchSqlStr in front of the body from
 * SelectAnySQL, turns the year, dates, flags and search-dictionary entries into named parameters,
 * and runs the combined text as one batch through DataBaseExt.SelectQueryData. The remark and file
 * lookups take two steps. Get_Memo_Sql, Get_File_Sql or Show_File_Sql writes SQL text with an IN
 * list built from dictionary keys, and the matching SelectMemoData, SelectFileData or
 * SelectShowFileData runs that text with the parameters it expects. The class holds no fields, so
 * each call depends only on its arguments and the database.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using ShareFunc;

namespace DB.cysalinReports.DAT
{
    /// <summary>
    /// Data access for the yearly subsidy and grant report. It builds one large T-SQL batch for the
    /// report body, plus separate queries for the remarks and attached files that the report rows
    /// refer to. Every query runs through DataBaseExt.SelectQueryData.
    /// </summary>
    public class cysalinReport02
    {
        private string getExchSqlStr()
        {
            // The column list of @tmpExch must match, in count and order, what
            // fn_GetVoucherMergeDT returns, because the insert uses SELECT *. The three
            // varchar(500) columns hold comma-joined lists, and the body later strips their last
            // character.
            String ExecSql
                = @"
--公務_補、捐（獎）助其他政府機關或團體私人經費報告表 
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
INSERT INTO @tmpExch
SELECT * FROM dbo.fn_GetVoucherMergeDT(@cysalinYear, NULL, '3', '04', @SDate, @EDate, @PassFlag, @cysalinIsAudit) B
";


            // Uses @cysalinYear, @SDate, @EDate, @PassFlag and @cysalinIsAudit. SelectData supplies these
            // parameters for the whole combined batch.
            return ExecSql;
        }


    

        /// <summary>
        /// Builds the report body as two SELECTs joined by UNION ALL. The first half covers the
        /// current year's approved cases. The second half covers cases whose approval year differs
        /// from their outlay year, and relabels them under category names from earlier code
        /// versions.
        /// </summary>
        protected String SelectAnySQL(String pSELECT, String pWHERE, String pORDER)
        {
            // The subsidy category list G is the driving side, and it is left-joined to the case
            // data H. Categories with no matching case still produce a row with blank or zero
            // amounts in the current-year half. Each H row repeats once for every category row
            // that shares its outlay code and outlay year.
            String ExecSql
                = @"
--公務_補、捐（獎）助其他政府機關或團體私人經費報告表 
--Declare @cysalinYear As Int
--Set @cysalinYear = 105
--Declare @SDate As NVarChar(20)
--Set @SDate = '2016/01/01'
--Declare @EDate As NVarChar(20)
--Set @EDate = '2016/12/31'
--Declare @PrePayCash As NVarChar(2)
--Set @PrePayCash = '3'
--Declare @PassFlag As NVarChar(1)
--Set @PassFlag = '1' 
--Declare @dptCode As NVarChar(1)
--Set @dptCode = Null 
--Declare @dptCode1 As NVarChar(1)
--Set @dptCode1 = Null 
--Declare @cysalinApplyWordNum As NVarChar(1)
--Set @cysalinApplyWordNum = Null 
--Declare @cysalinWorkUserNo As NVarChar(1)
--Set @cysalinWorkUserNo = Null 
--Declare @plnPlanCode As NVarChar(1)
--Set @plnPlanCode = Null 
--Declare @oulOutlayCode As NVarChar(1)
--Set @oulOutlayCode = Null 
--Declare @briraViaName As NVarChar(1)
--Set @briraViaName = Null 
--Declare @cysalinIsAudit As NVarChar(1)
--Set @cysalinIsAudit = '0' 
--本年度Start
select 
	isnull(H.經費單位,'') as 組室,isnull(H.cysalinCityName,'') as 縣市,G.codCodeVer as 年度,
	convert(int,isnull(H.預撥金額,0)) as 預撥金額,convert(int,isnull(H.cysalinCashTot,0)) as cysalinCashTot,
	G.SubCatName, isnull(H.受補捐獎助單位名稱,'') as 受補捐獎助單位名稱, isnull(H.動支編號,'') as 動支編號,
	isnull(H.承辦人,'') as 承辦人,--isnull(H.oulOutlayCode,'') as oulOutlayCode,
	isnull(H.經費單位,'') as 經費單位,
	isnull(H.列支科目名稱,'') as 列支科目名稱,isnull(H.補捐獎助計畫名稱,'') as 補捐獎助計畫名稱,
	(SUBSTRING(H.plnPlanCode,LEN(H.plnPlanCode)-1,2)+H.plnPlanName) as 分支計畫名稱,
	(H.oulOutlayCode+H.oulOutlayName) as 用途別名稱,
	isnull(H.預算數,0) as 預算數,isnull(H.已撥數,'') as 已撥數,isnull(H.未撥數,'') as 未撥數,
	isnull(H.合計,0) as 合計,
	isnull(H.預算數,0)-isnull(H.合計,0) as 預決算比較增減數,
	H.計畫執行情形Y, H.計畫執行情形N, 
	H.是否納入受補助單位預算Y, 
	H.是否納入受補助單位預算N, 
	H.計畫未完成原因,
	isnull(H.計畫完成結餘款_金額,'') as 計畫完成結餘款_金額,isnull(H.收回繳庫日期,'') as 收回繳庫日期,
	H.是否派員就地抽查Y, H.是否派員就地抽查N, 
	H.是否派員就地抽查選否之備註,
	H.是否納入受補助單位預算選否之備註,
	H.是否派員就地抽查檔案上傳附件代碼,
	H.分項計畫代碼,H.oulOutlayCode,H.briraViaRoleName,G.SubCatCode,G.SubCatLevel,
	ISNULL(H.日期, '') 日期,
	ISNULL(H.傳票號碼, '') 傳票號碼,
	--isnull(replace(H.日期,',',char(13)+char(10)),'') as 日期,
	--isnull(replace(H.傳票號碼,',',char(13)+char(10)),'') as 傳票號碼,
	isnull(replace(H.沖轉號碼,',',char(13)+char(10)),'') as 沖轉號碼--,
	--(
	--SELECT      distinct     isnull(SubCatCode,'') as SubCatCode--, SubCatName, SubCatLevel, SubStopFlag
	--FROM              codSubsidyCatName
	--WHERE          (codCodeVer = @cysalinYear) AND (G.SubCatCode = SubCatCode and briraViaRoleName is not null and G.SubCatLevel<=SubCatLevel) 
	--)

from
(
	select B.codCodeVer,B.SubCatName, B.OutlayCode,
			B.SubCatCode,B.SubCatLevel
	from
	(
		select distinct cysalinYear, cysalinOutlayYear from cysalinApplyDtl
		where cysalinYear=@cysalinYear
	) A
	inner join
	(
		SELECT  codSubsidyCatName.codCodeVer,codSubsidyCatName.SubCatName, 
				isnull(codSubsidyOutlay.OutlayCode,'') as OutlayCode,
				codSubsidyCatName.SubCatCode,codSubsidyCatName.SubCatLevel
		FROM    codSubsidyCatName LEFT OUTER JOIN
				codSubsidyOutlay ON codSubsidyCatName.codCodeVer = codSubsidyOutlay.codCodeVer AND 
				codSubsidyCatName.SubCatCode = codSubsidyOutlay.SubCatCode
		--WHERE   (codSubsidyCatName.codCodeVer = @cysalinYear)
		and isnull(codSubsidyCatName.SubStopFlag,0)=0
	) B
	on A.cysalinOutlayYear=B.codCodeVer
	--order by B.codCodeVer desc
) G
left join
(
	select 
	受補捐獎助單位名稱,動支編號,組室,承辦人,oulOutlayCode,oulOutlayName,經費單位,列支科目名稱,補捐獎助計畫名稱,plnPlanCode,plnPlanName,
	預算數,已撥數,未撥數,S.已撥數+S.未撥數 as 合計,計畫執行情形Y,計畫執行情形N,是否納入受補助單位預算Y,是否納入受補助單位預算N,計畫未完成原因,
	計畫完成結餘款_金額,收回繳庫日期,是否派員就地抽查Y,是否派員就地抽查N,是否派員就地抽查選否之備註,是否納入受補助單位預算選否之備註,
	是否派員就地抽查檔案上傳附件代碼,分項計畫代碼,briraViaRoleName,預撥金額,cysalinCashTot,cysalinOutlayYear,cysalinCityName,日期,傳票號碼,沖轉號碼
	from
	(
		SELECT  
			X.briraViaName as 受補捐獎助單位名稱,X.cysalinApplyWordNum as 動支編號, 
			X.dptName as 組室,X.cysalinWorkUserNo as 承辦人,X.oulOutlayCode,X.oulOutlayName, X.經費單位,
			X.工作計畫名稱 as 列支科目名稱,X.cysalinTrustSubsidyName as 補捐獎助計畫名稱,
			X. plnPlanCode,X.plnPlanName,
			convert(int,isnull(X.cysalinMoney,0)) as 預算數,
			convert(int,isnull(Y.cysalinPayMoneyTot,0)-isnull(Y.cysalinReceiveMoneyTot,0)) as 已撥數,
			--convert(int,X.cysalinMoney-isnull(Y.cysalinPayMoneyTot,0)) as 未撥數,
			--2015/12/24修改：未撥數=保留數，由下年度的核定資料撈取
			--2016/01/25變更：未撥數=保留數，由下年度的核定資料撈取再扣除預撥金額
			convert(int,isnull((
				select 
				--A.cysalinYear, A.cysalinApplyNo, A.cysalinApplySeq, A.cysalinDecideNo, A.cysalinDecideSeq, 
				A.cysalinMoney 
				from
				(
					select tdd.cysalinYear, tdd.cysalinApplyNo, tdd.cysalinApplySeq, tdd.cysalinDecideNo, tdd.cysalinDecideSeq, 
						   isnull(tdd.cysalinMoney,0)-isnull(tpp.cysalinMoney,0) as cysalinMoney
					from cysalinDecideDtl tdd left join cysalinPrePayDtl tpp
					on tdd.cysalinYear=tpp.cysalinYear
					and tdd.cysalinApplyNo=tpp.cysalinApplyNo
					and tdd.cysalinApplySeq=tpp.cysalinApplySeq
					and tdd.cysalinDecideNo=tpp.cysalinDecideNo
					and tdd.cysalinDecideSeq=tpp.cysalinDecideSeq
					where tdd.cysalinYear=X.cysalinYear+1
					and tdd.cysalinCaseKind='4'
				) A
				inner join
				(
					SELECT  cysalinNewYear, cysalinNewApplyNo, cysalinNewApplySeq, cysalinNewDecideNo, cysalinNewDecideSeq, 
							cysalinNewApplyWordNum
					FROM    cysalinTransfer
					where cysalinOldYear=X.cysalinYear
					and cysalinOldApplyNo=X.cysalinApplyNo 
					and cysalinOldApplySeq=X.cysalinApplySeq 
					and cysalinOldDecideNo=X.cysalinDecideNo 
					and cysalinOldDecideSeq=X.cysalinDecideSeq
				) B
				on A.cysalinYear=B.cysalinNewYear
				and A.cysalinApplyNo=B.cysalinNewApplyNo
				and A.cysalinApplySeq=B.cysalinNewApplySeq
				and A.cysalinDecideNo=B.cysalinNewDecideNo
				and A.cysalinDecideSeq=B.cysalinNewDecideSeq
			),0)) as 未撥數,
			--convert(int,X.cysalinMoney) as 合計,
			X.計畫執行情形Y, X.計畫執行情形N,X.是否納入受補助單位預算Y, X.是否納入受補助單位預算N,X.計畫未完成原因,
			convert(int,Y.cysalinReceiveMoneyTot,0) as 計畫完成結餘款_金額, 
			isnull(Y.cysalinReceiveDate,'') as 收回繳庫日期 ,
			X.是否派員就地抽查Y,X.是否派員就地抽查N, X.是否派員就地抽查選否之備註, X.是否納入受補助單位預算選否之備註,
			X.是否派員就地抽查檔案上傳附件代碼,
			X.分項計畫代碼,X.briraViaRoleName,Y.預撥金額,Y.cysalinCashTot,X.cysalinOutlayYear,X.cysalinCityName,
			case when len(Y.cysalinMarkDate)>0 then
				substring(Y.cysalinMarkDate,1,len(Y.cysalinMarkDate)-1)
			else '' end as 日期,
			case when len(Y.cysalinExchNo)>0 then
				substring(Y.cysalinExchNo,1,len(Y.cysalinExchNo)-1)
			else '' end as 傳票號碼,
			case when len(Y.cysalinExchNo1)>0 then
				substring(Y.cysalinExchNo1,1,len(Y.cysalinExchNo1)-1)
			else '' end as 沖轉號碼
		from
		(
			select A.cysalinApplyWordNum, A.cysalinYear, A.cysalinApplyNo, A.cysalinApplySeq, A.cysalinDecideNo, A.cysalinDecideSeq,
				A.工作計畫名稱, A.分支計畫代碼, A.分項計畫代碼,A.plnPlanCode, A.plnPlanName,  A.經費單位,
				A.oulOutlayCode, A.oulOutlayName, A.cysalinTrustSubsidyName, A.dptName, A.cysalinWorkUserNo, 
				A.briraViaNo, A.briraViaName, A.cysalinMoney, A.briraViaRoleNo, A.cysalinCityAreaName, 
				A.cysalinCityName, A.cysalinContractDTime, B.計畫執行情形Y, B.計畫執行情形N,
				B.是否納入受補助單位預算Y,B.是否納入受補助單位預算N,
				B.計畫未完成原因, B.是否派員就地抽查Y,B.是否派員就地抽查N, B.是否派員就地抽查選否之備註, 
				B.是否納入受補助單位預算選否之備註,B.是否派員就地抽查檔案上傳附件代碼,A.briraViaRoleName,A.cysalinOutlayYear
			from
			(
				--核定資料Start
				SELECT DISTINCT 
						cysalinApply.cysalinApplyWordNum, cysalinDecideDtl.cysalinYear, cysalinDecideDtl.cysalinApplyNo, 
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
						(SELECT  plnPlanCode 
							FROM codPlanCode
							WHERE (codCodeVer = cysalinApplyDtl.cysalinBgtYear) AND (cysalinApplyDtl.cysalinPlanCode LIKE plnPlanCode + '%') 
							AND (plnLevel = 5) AND (plnPlanCode like '3%')
						) 
						AS 分項計畫代碼,   
						cysalinApplyDtl.cysalinOutlayYear,codPlanCode.plnPlanCode, codPlanCode.plnPlanName, 
						codOutlayCode.oulOutlayCode, codOutlayCode.oulOutlayName, cysalinApply.cysalinTrustSubsidyName, 
						codDepartName.dptName, cysalinDecide.cysalinWorkUserNo, briraVia.briraViaNo, briraVia.briraViaName, 
						cysalinDecideDtl.cysalinMoney, briraViaRole.briraViaRoleNo, cysalinCityArea.cysalinCityAreaName, 
						cysalinCity.cysalinCityName, convert(varchar(10),cysalinDecideDtl.cysalinContractDTime,111) as cysalinContractDTime,
						codDepartName_1.dptName AS 經費單位,briraViaRole.briraViaRoleName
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
						codOutlayCode.oulOutlayCode = cysalinDecideDtl.cysalinOutlayCode INNER JOIN
						codDepartName ON cysalinDecide.cysalinWorkUnitNo = codDepartName.dptCode INNER JOIN
						codDepartName AS codDepartName_1 ON cysalinDecideDtl.cysalinBgtDepCode = codDepartName_1.dptCode
						INNER JOIN codSubsidyOutlay SO
							ON SO.codCodeVer = @cysalinYear AND codOutlayCode.oulOutlayCode =  SO.OutlayCode
				where (cysalinApplyDtl.cysalinPlanCode like N'3%')
				and cysalinDecideDtl.cysalinYear=@cysalinYear
				--and cysalinApply.cysalinKindNum='Case'
				and (cysalinDecide.cysalinWorkUnitNo like '%'+@dptCode+'%' or @dptCode is null)
				and (cysalinDecideDtl.cysalinBgtDepCode like '%'+@dptCode1+'%' or @dptCode1 is null)
				and (cysalinApply.cysalinApplyWordNum like '%'+@cysalinApplyWordNum+'%' or @cysalinApplyWordNum is null)
				and (cysalinDecide.cysalinWorkUserNo like '%'+@cysalinWorkUserNo+'%' or @cysalinWorkUserNo is null)
				and (cysalinApplyDtl.cysalinPlanCode like '%'+@plnPlanCode+'%' or @plnPlanCode is null)
				and (cysalinDecideDtl.cysalinOutlayCode like '%'+@oulOutlayCode+'%' or @oulOutlayCode is null)
				and (briraVia.briraViaName like '%'+@briraViaName+'%' or @briraViaName is null)

				--核定資料End
			) A
			left join
			(
				--補捐助參數設定Start
				SELECT  cysalinYear, cysalinApplyNo, cysalinDecideNo, cysalinApplySeq, cysalinDecideSeq, 
						case when isFinish='1' then 'V' else '' end AS 計畫執行情形Y,
						case when isFinish<>'1' then 'V' else '' end AS 計畫執行情形N,
						case when isBgt='1' then 'V' else '' end AS 是否納入受補助單位預算Y,
						case when isBgt<>'1' then 'V' else '' end AS 是否納入受補助單位預算N,
						unfinishMemo AS 計畫未完成原因,    
						case when isCheck='1' then 'V' else '' end AS 是否派員就地抽查Y,   
						case when isCheck<>'1' then 'V' else '' end AS 是否派員就地抽查N,
						isCheckMemo AS 是否派員就地抽查選否之備註, 
						isBgtMemo AS 是否納入受補助單位預算選否之備註,
						isCheckattachFilesCode AS 是否派員就地抽查檔案上傳附件代碼
				FROM    tsbficSubisdyPara
				where cysalinYear = @cysalinYear
				--補捐助參數設定End
			) B
			on A.cysalinYear=B.cysalinYear and  A.cysalinApplyNo=B.cysalinApplyNo  and A.cysalinApplySeq=B.cysalinApplySeq
				and A.cysalinDecideNo=B.cysalinDecideNo and A.cysalinDecideSeq=B.cysalinDecideSeq
		) X
		inner join
		(
			SELECT * FROM
			(
				SELECT  A.cysalinYear, 
						A.cysalinApplyNo, A.cysalinApplySeq, 
						A.cysalinDecideNo, A.cysalinDecideSeq, 
						A.cysalinOutlayYear, A.cysalinPlanCode, A.cysalinOutlayCode, 
						A.briraViaNo, A.briraViaName,
						SUM(A.預撥金額) AS 預撥金額,
						--sum(A.cysalinMoneyTot) + sum(A.cysalinCashTot) as cysalinPayMoneyTot, 
						SUM(A.預撥金額) + SUM(A.付現) AS cysalinPayMoneyTot,
						--sum(A.cysalinPreMoneyTot) as cysalinPreMoneyTot, sum(A.cysalinCashtot) as cysalinCashtot , 
						SUM(A.預撥沖銷金額) AS cysalinPreMoneyTot,
						SUM(A.付現) AS cysalinCashTot,
		--				sum(A.cysalinReceiveMoneyTot) as cysalinReceiveMoneyTot,
						SUM(A.繳回金額) AS cysalinReceiveMoneyTot,
						MAX(A.繳回日期) AS cysalinReceiveDate,
						T.cysalinMarkDate,
						T.cysalinExchNo,
						T.cysalinExchNo1
				FROM
					dbo.fn_GetMixDT(@cysalinYear, NULL, '3', '04', @SDate, @EDate, NULL, @PassFlag, @cysalinIsAudit) A
					INNER JOIN @tmpExch T
						ON T.cysalinYear = A.cysalinYear
							AND T.cysalinApplyNo = A.cysalinApplyNo AND T.cysalinApplySeq = A.cysalinApplySeq
							AND T.cysalinDecideNo = A.cysalinDecideNo AND T.cysalinDecideSeq = A.cysalinDecideSeq
					INNER JOIN codSubsidyOutlay SO
						ON A.cysalinOutlayYear =  SO.codCodeVer AND A.cysalinOutlayCode = SO.OutlayCode
				GROUP BY A.cysalinYear, A.cysalinApplyNo, A.cysalinApplySeq, A.cysalinDecideNo, A.cysalinDecideSeq,
					A.cysalinOutlayYear, A.cysalinPlanCode, A.cysalinOutlayCode,
					A.briraViaNo, A.briraViaName,
					T.cysalinMarkDate, T.cysalinExchNo, T.cysalinExchNo1
			) A
			--是預撥=1,是實支=2,不區分=3
			WHERE 
				(CASE WHEN @PrePayCash=1 THEN A.預撥金額
					WHEN @PrePayCash=2 THEN A.cysalinCashtot
					ELSE @PrePayCash end)>0
		) Y
		on X.cysalinYear=Y.cysalinYear AND  X.cysalinApplyNo=Y.cysalinApplyNo AND X.cysalinApplySeq=Y.cysalinApplySeq
				AND X.cysalinDecideNo=Y.cysalinDecideNo AND X.cysalinDecideSeq=Y.cysalinDecideSeq
	) S
) H
on G.OutlayCode=H.oulOutlayCode and G.codCodeVer=H.cysalinOutlayYear
where G.codCodeVer=@cysalinYear
--本年度End
union all
--以前年度Start
select 
	case when AL.SubCatName=CSC.SubCatName then AL.組室 else '' end as 組室,isnull(AL.縣市,'') as 縣市,
	AL.年度,convert(int,isnull(AL.預撥金額,0)) as 預撥金額,convert(int,isnull(AL.cysalinCashTot,0)) as cysalinCashTot,
	CSC.SubCatName as SubCatName,
	case when AL.SubCatName=CSC.SubCatName then AL.受補捐獎助單位名稱 else '' end as 受補捐獎助單位名稱, 
	case when AL.SubCatName=CSC.SubCatName then AL.動支編號 else '' end as 動支編號,
	case when AL.SubCatName=CSC.SubCatName then AL.承辦人 else '' end as 承辦人,
	case when AL.SubCatName=CSC.SubCatName then AL.經費單位 else '' end as 經費單位,
	case when AL.SubCatName=CSC.SubCatName then AL.列支科目名稱 else '' end as 列支科目名稱,
	case when AL.SubCatName=CSC.SubCatName then AL.補捐獎助計畫名稱 else '' end as 補捐獎助計畫名稱,
	case when AL.SubCatName=CSC.SubCatName then AL.分支計畫名稱 else '' end as 分支計畫名稱,
	case when AL.SubCatName=CSC.SubCatName then AL.用途別名稱 else '' end as 用途別名稱,
	case when AL.SubCatName=CSC.SubCatName then AL.預算數 else 0 end as 預算數,
	case when AL.SubCatName=CSC.SubCatName then AL.已撥數 else 0 end as 已撥數,
	case when AL.SubCatName=CSC.SubCatName then AL.未撥數 else 0 end as 未撥數,
	case when AL.SubCatName=CSC.SubCatName then AL.合計 else 0 end as 合計,
	case when AL.SubCatName=CSC.SubCatName then AL.預決算比較增減數 else 0 end as 預決算比較增減數,
	--case when AL.SubCatName=CSC.SubCatName then AL.計畫執行情形Y else '' end as 計畫執行情形Y,
	--case when AL.SubCatName=CSC.SubCatName then AL.計畫執行情形N else '' end as 計畫執行情形N,
	AL.計畫執行情形Y,
	AL.計畫執行情形N,
	--case when AL.SubCatName=CSC.SubCatName then AL.是否納入受補助單位預算Y else '' end as 是否納入受補助單位預算Y,
	--case when AL.SubCatName=CSC.SubCatName then AL.是否納入受補助單位預算N else '' end as 是否納入受補助單位預算N,
	AL.是否納入受補助單位預算Y,
	AL.是否納入受補助單位預算N,
	--case when AL.SubCatName=CSC.SubCatName then AL.計畫未完成原因 else '' end as 計畫未完成原因,
	AL.計畫未完成原因,
	case when AL.SubCatName=CSC.SubCatName then AL.計畫完成結餘款_金額 else 0 end as 計畫完成結餘款_金額,
	case when AL.SubCatName=CSC.SubCatName then AL.收回繳庫日期 else '' end as 收回繳庫日期,
	--case when AL.SubCatName=CSC.SubCatName then AL.是否派員就地抽查Y else '' end as 是否派員就地抽查Y,
	--case when AL.SubCatName=CSC.SubCatName then AL.是否派員就地抽查N else '' end as 是否派員就地抽查N,
	--case when AL.SubCatName=CSC.SubCatName then AL.是否派員就地抽查選否之備註 else '' end as 是否派員就地抽查選否之備註,
	--case when AL.SubCatName=CSC.SubCatName then AL.是否納入受補助單位預算選否之備註 else '' end as 是否納入受補助單位預算選否之備註,
	--case when AL.SubCatName=CSC.SubCatName then AL.是否派員就地抽查檔案上傳附件代碼 else '' end as 是否派員就地抽查檔案上傳附件代碼,
	AL.是否派員就地抽查Y,
	AL.是否派員就地抽查N,
	AL.是否派員就地抽查選否之備註,
	AL.是否納入受補助單位預算選否之備註,
	AL.是否派員就地抽查檔案上傳附件代碼,
	case when AL.SubCatName=CSC.SubCatName then AL.分項計畫代碼 else '' end as 分項計畫代碼,
	case when AL.SubCatName=CSC.SubCatName then AL.oulOutlayCode else '' end as oulOutlayCode,
	case when AL.SubCatName=CSC.SubCatName then AL.briraViaRoleName else '' end as briraViaRoleName,
	AL.SubCatCode,
	AL.SubCatLevel,
	isnull(AL.日期,'') as 日期,isnull(AL.傳票號碼,'') as 傳票號碼,isnull(AL.沖轉號碼,'') as 沖轉號碼	 
from
(
	select 
		G.codCodeVer as 年度,H.預撥金額,H.cysalinCashTot,H.縣市,
		G.SubCatName, isnull(H.受補捐獎助單位名稱,'') as 受補捐獎助單位名稱, isnull(H.動支編號,'') as 動支編號,
		isnull(H.經費單位,'') as 組室,isnull(H.承辦人,'') as 承辦人,--isnull(H.oulOutlayCode,'') as oulOutlayCode,
		isnull(H.經費單位,'') as 經費單位,
		isnull(H.列支科目名稱,'') as 列支科目名稱,isnull(H.補捐獎助計畫名稱,'') as 補捐獎助計畫名稱,
		(SUBSTRING(H.plnPlanCode,LEN(H.plnPlanCode)-1,2)+H.plnPlanName) as 分支計畫名稱,
		(H.oulOutlayCode+H.oulOutlayName) as 用途別名稱,
		isnull(H.預算數,0) as 預算數,isnull(H.已撥數,'') as 已撥數,isnull(H.未撥數,'') as 未撥數,
		isnull(H.合計,0) as 合計,
		isnull(H.預算數,0)-isnull(H.合計,0) as 預決算比較增減數,
		isnull(H.計畫執行情形Y,'') as 計畫執行情形Y, isnull(H.計畫執行情形N,'') as 計畫執行情形N, 
		isnull(H.是否納入受補助單位預算Y,'') as 是否納入受補助單位預算Y, 
		isnull(H.是否納入受補助單位預算N,'') as 是否納入受補助單位預算N, 
		isnull(H.計畫未完成原因,'') as 計畫未完成原因,
		isnull(H.計畫完成結餘款_金額,'') as 計畫完成結餘款_金額,isnull(H.收回繳庫日期,'') as 收回繳庫日期,
		isnull(H.是否派員就地抽查Y,'') as 是否派員就地抽查Y, isnull(H.是否派員就地抽查N,'') as 是否派員就地抽查N, 
		isnull(H.是否派員就地抽查選否之備註,'') as 是否派員就地抽查選否之備註,
		isnull(H.是否納入受補助單位預算選否之備註,'') as 是否納入受補助單位預算選否之備註,
		isnull(H.是否派員就地抽查檔案上傳附件代碼,'') as 是否派員就地抽查檔案上傳附件代碼,
		H.分項計畫代碼,H.oulOutlayCode,H.briraViaRoleName,G.SubCatCode,G.SubCatLevel,
		H.日期,
		H.傳票號碼,
		--replace(H.日期,',',char(13)+char(10)) as 日期,
		--replace(H.傳票號碼,',',char(13)+char(10)) as 傳票號碼,
		replace(H.沖轉號碼,',',char(13)+char(10)) as 沖轉號碼
	from
	(
		select B.codCodeVer,B.SubCatName, B.OutlayCode,
				B.SubCatCode,B.SubCatLevel
		from
		(
			select distinct cysalinYear, cysalinOutlayYear from cysalinApplyDtl
			where cysalinYear=@cysalinYear
		) A
		inner join
		(
			SELECT  codSubsidyCatName.codCodeVer,codSubsidyCatName.SubCatName, 
					isnull(codSubsidyOutlay.OutlayCode,'') as OutlayCode,
					codSubsidyCatName.SubCatCode,codSubsidyCatName.SubCatLevel
			FROM    codSubsidyCatName LEFT OUTER JOIN
					codSubsidyOutlay ON codSubsidyCatName.codCodeVer = codSubsidyOutlay.codCodeVer AND 
					codSubsidyCatName.SubCatCode = codSubsidyOutlay.SubCatCode
			--WHERE   (codSubsidyCatName.codCodeVer = @cysalinYear)
			and isnull(codSubsidyCatName.SubStopFlag,0)=0
		) B
		on A.cysalinOutlayYear=B.codCodeVer
		--order by B.codCodeVer desc
	) G
	left join
	(
		select 
		受補捐獎助單位名稱,動支編號,組室,承辦人,oulOutlayCode,oulOutlayName,經費單位,列支科目名稱,補捐獎助計畫名稱,plnPlanCode,plnPlanName,
		預算數,已撥數,未撥數,S.已撥數+S.未撥數 as 合計,計畫執行情形Y,計畫執行情形N,是否納入受補助單位預算Y,是否納入受補助單位預算N,計畫未完成原因,
		計畫完成結餘款_金額,收回繳庫日期,是否派員就地抽查Y,是否派員就地抽查N,是否派員就地抽查選否之備註,是否納入受補助單位預算選否之備註,
		是否派員就地抽查檔案上傳附件代碼,分項計畫代碼,briraViaRoleName,預撥金額,cysalinCashTot,cysalinOutlayYear,縣市,日期,傳票號碼,沖轉號碼
		from
		(
			SELECT  
				X.briraViaName as 受補捐獎助單位名稱,X.cysalinApplyWordNum as 動支編號, 
				X.dptName as 組室,X.cysalinWorkUserNo as 承辦人,X.oulOutlayCode,X.oulOutlayName, X.經費單位,
				X.工作計畫名稱 as 列支科目名稱,X.cysalinTrustSubsidyName as 補捐獎助計畫名稱,
				X.plnPlanCode,X.plnPlanName,
				convert(int,isnull(X.cysalinMoney,0)) as 預算數, 
				convert(int,isnull(Y.cysalinPayMoneyTot,0)-isnull(Y.cysalinReceiveMoneyTot,0)) as 已撥數,
				--convert(int,X.cysalinMoney-isnull(Y.cysalinPayMoneyTot,0)) as 未撥數,
				--2015/12/24修改：未撥數=保留數，由下年度的核定資料撈取
				--2016/01/25變更：未撥數=保留數，由下年度的核定資料撈取再扣除預撥金額
				convert(int,isnull((
					select 
					--A.cysalinYear, A.cysalinApplyNo, A.cysalinApplySeq, A.cysalinDecideNo, A.cysalinDecideSeq, 
					A.cysalinMoney 
					from
					(
						select tdd.cysalinYear, tdd.cysalinApplyNo, tdd.cysalinApplySeq, tdd.cysalinDecideNo, tdd.cysalinDecideSeq, 
							   isnull(tdd.cysalinMoney,0)-isnull(tpp.cysalinMoney,0) as cysalinMoney
						from cysalinDecideDtl tdd left join cysalinPrePayDtl tpp
						on tdd.cysalinYear=tpp.cysalinYear
						and tdd.cysalinApplyNo=tpp.cysalinApplyNo
						and tdd.cysalinApplySeq=tpp.cysalinApplySeq
						and tdd.cysalinDecideNo=tpp.cysalinDecideNo
						and tdd.cysalinDecideSeq=tpp.cysalinDecideSeq
						where tdd.cysalinYear=X.cysalinYear+1
						and tdd.cysalinCaseKind='4'
					) A
					inner join
					(
						SELECT  cysalinNewYear, cysalinNewApplyNo, cysalinNewApplySeq, cysalinNewDecideNo, cysalinNewDecideSeq, 
								cysalinNewApplyWordNum
						FROM    cysalinTransfer
						where cysalinOldYear=X.cysalinYear
						and cysalinOldApplyNo=X.cysalinApplyNo 
						and cysalinOldApplySeq=X.cysalinApplySeq 
						and cysalinOldDecideNo=X.cysalinDecideNo 
						and cysalinOldDecideSeq=X.cysalinDecideSeq
					) B
					on A.cysalinYear=B.cysalinNewYear
					and A.cysalinApplyNo=B.cysalinNewApplyNo
					and A.cysalinApplySeq=B.cysalinNewApplySeq
					and A.cysalinDecideNo=B.cysalinNewDecideNo
					and A.cysalinDecideSeq=B.cysalinNewDecideSeq
				),0)) as 未撥數,
				--convert(int,X.cysalinMoney) as 合計,
				X.計畫執行情形Y, X.計畫執行情形N,X.是否納入受補助單位預算Y, X.是否納入受補助單位預算N,X.計畫未完成原因,
				convert(int,Y.cysalinReceiveMoneyTot,0) as 計畫完成結餘款_金額, isnull(Y.cysalinReceiveDate,'') as 收回繳庫日期 ,
				X.是否派員就地抽查Y,X.是否派員就地抽查N, X.是否派員就地抽查選否之備註, X.是否納入受補助單位預算選否之備註,
				X.是否派員就地抽查檔案上傳附件代碼,
				X.分項計畫代碼,X.briraViaRoleName,Y.預撥金額,Y.cysalinCashTot,X.cysalinOutlayYear,X.cysalinCityName as 縣市,
				case when len(Y.cysalinMarkDate)>0 then
					substring(Y.cysalinMarkDate,1,len(Y.cysalinMarkDate)-1)
				else '' end as 日期,
				case when len(Y.cysalinExchNo)>0 then
					substring(Y.cysalinExchNo,1,len(Y.cysalinExchNo)-1)
				else '' end as 傳票號碼,
				case when len(Y.cysalinExchNo1)>0 then
					substring(Y.cysalinExchNo1,1,len(Y.cysalinExchNo1)-1)
				else '' end as 沖轉號碼
			from
			(
				select A.cysalinApplyWordNum, A.cysalinYear, A.cysalinApplyNo, A.cysalinApplySeq, A.cysalinDecideNo, A.cysalinDecideSeq,
					A.工作計畫名稱, A.分支計畫代碼, A.分項計畫代碼,A.plnPlanCode, A.plnPlanName,  A.經費單位,
					A.oulOutlayCode, A.oulOutlayName, A.cysalinTrustSubsidyName, A.dptName, A.cysalinWorkUserNo, 
					A.briraViaNo, A.briraViaName, A.cysalinMoney, A.briraViaRoleNo, A.cysalinCityAreaName, 
					A.cysalinCityName, A.cysalinContractDTime, B.計畫執行情形Y, B.計畫執行情形N,
					B.是否納入受補助單位預算Y,B.是否納入受補助單位預算N,
					B.計畫未完成原因, B.是否派員就地抽查Y,B.是否派員就地抽查N, B.是否派員就地抽查選否之備註, 
					B.是否納入受補助單位預算選否之備註,B.是否派員就地抽查檔案上傳附件代碼,A.briraViaRoleName,A.cysalinOutlayYear
				from
				(
					--核定資料Start
					SELECT DISTINCT 
							cysalinApply.cysalinApplyWordNum, cysalinDecideDtl.cysalinYear, cysalinDecideDtl.cysalinApplyNo, 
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
							(SELECT  plnPlanCode 
								FROM codPlanCode
								WHERE (codCodeVer = cysalinApplyDtl.cysalinBgtYear) AND (cysalinApplyDtl.cysalinPlanCode LIKE plnPlanCode + '%') 
								AND (plnLevel = 5) AND (plnPlanCode like '3%')
							) 
							AS 分項計畫代碼,   
							cysalinApplyDtl.cysalinOutlayYear,codPlanCode.plnPlanCode, codPlanCode.plnPlanName, 
							codOutlayCode.oulOutlayCode, codOutlayCode.oulOutlayName, cysalinApply.cysalinTrustSubsidyName, 
							codDepartName.dptName, cysalinDecide.cysalinWorkUserNo, briraVia.briraViaNo, briraVia.briraViaName, 
							cysalinDecideDtl.cysalinMoney, briraViaRole.briraViaRoleNo, cysalinCityArea.cysalinCityAreaName, 
							cysalinCity.cysalinCityName, convert(varchar(10),cysalinDecideDtl.cysalinContractDTime,111) as cysalinContractDTime,
							codDepartName_1.dptName AS 經費單位,briraViaRole.briraViaRoleName,cysalinDecideDtl.cysalinMoneyTotal
						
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
							codOutlayCode.oulOutlayCode = cysalinDecideDtl.cysalinOutlayCode INNER JOIN
							codDepartName ON cysalinDecide.cysalinWorkUnitNo = codDepartName.dptCode INNER JOIN
							codDepartName AS codDepartName_1 ON cysalinDecideDtl.cysalinBgtDepCode = codDepartName_1.dptCode
						INNER JOIN codSubsidyOutlay SO
							ON SO.codCodeVer = @cysalinYear AND codOutlayCode.oulOutlayCode =  SO.OutlayCode
					where (cysalinApplyDtl.cysalinPlanCode like N'3%') 
						-- 保留案件
						and cysalinDecideDtl.cysalinYear <> cysalinDecideDtl.cysalinOutlayYear
						and cysalinDecideDtl.cysalinYear = @cysalinYear
						--and cysalinApply.cysalinKindNum='Case'
						and (cysalinDecide.cysalinWorkUnitNo like '%'+@dptCode+'%' or @dptCode is null)
						and (cysalinDecideDtl.cysalinBgtDepCode like '%'+@dptCode1+'%' or @dptCode1 is null)
						and (cysalinApply.cysalinApplyWordNum like '%'+@cysalinApplyWordNum+'%' or @cysalinApplyWordNum is null)
						and (cysalinDecide.cysalinWorkUserNo like '%'+@cysalinWorkUserNo+'%' or @cysalinWorkUserNo is null)
						and (cysalinApplyDtl.cysalinPlanCode like '%'+@plnPlanCode+'%' or @plnPlanCode is null)
						and (cysalinDecideDtl.cysalinOutlayCode like '%'+@oulOutlayCode+'%' or @oulOutlayCode is null)
						and (briraVia.briraViaName like '%'+@briraViaName+'%' or @briraViaName is null)

					--核定資料End
				) A
				left join
				(
					--補捐助參數設定Start
					SELECT  cysalinYear, cysalinApplyNo, cysalinDecideNo, cysalinApplySeq, cysalinDecideSeq, 
							case when isFinish='1' then 'V' else '' end AS 計畫執行情形Y,
							case when isFinish<>'1' then 'V' else '' end AS 計畫執行情形N,
							case when isBgt='1' then 'V' else '' end AS 是否納入受補助單位預算Y,
							case when isBgt<>'1' then 'V' else '' end AS 是否納入受補助單位預算N,
							unfinishMemo AS 計畫未完成原因,    
							case when isCheck='1' then 'V' else '' end AS 是否派員就地抽查Y,   
							case when isCheck<>'1' then 'V' else '' end AS 是否派員就地抽查N,
							isCheckMemo AS 是否派員就地抽查選否之備註, 
							isBgtMemo AS 是否納入受補助單位預算選否之備註,
							isCheckattachFilesCode AS 是否派員就地抽查檔案上傳附件代碼
					FROM    tsbficSubisdyPara
					where cysalinYear=@cysalinYear
					--補捐助參數設定End
				) B
				on A.cysalinYear=B.cysalinYear and  A.cysalinApplyNo=B.cysalinApplyNo  and A.cysalinApplySeq=B.cysalinApplySeq
					and A.cysalinDecideNo=B.cysalinDecideNo and A.cysalinDecideSeq=B.cysalinDecideSeq
			) X
			inner join
			(
				SELECT * FROM
				(
					SELECT  A.cysalinYear, 
							A.cysalinApplyNo, A.cysalinApplySeq, 
							A.cysalinDecideNo, A.cysalinDecideSeq, 
							A.cysalinOutlayYear, A.cysalinPlanCode, A.cysalinOutlayCode, 
							A.briraViaNo, A.briraViaName,
							SUM(A.預撥金額) AS 預撥金額,
							--sum(A.cysalinMoneyTot) + sum(A.cysalinCashTot) as cysalinPayMoneyTot, 
							SUM(A.預撥金額) + SUM(A.付現) AS cysalinPayMoneyTot,
							--sum(A.cysalinPreMoneyTot) as cysalinPreMoneyTot, sum(A.cysalinCashtot) as cysalinCashtot , 
							SUM(A.預撥沖銷金額) AS cysalinPreMoneyTot,
							SUM(A.付現) AS cysalinCashTot,
			--				sum(A.cysalinReceiveMoneyTot) as cysalinReceiveMoneyTot,
							SUM(A.繳回金額) AS cysalinReceiveMoneyTot,
							MAX(A.繳回日期) AS cysalinReceiveDate,
							T.cysalinMarkDate,
							T.cysalinExchNo,
							T.cysalinExchNo1
					FROM
						dbo.fn_GetMixDT(@cysalinYear, NULL, '3', '04', @SDate, @EDate, NULL, @PassFlag, @cysalinIsAudit) A
						INNER JOIN @tmpExch T
							ON T.cysalinYear = A.cysalinYear
								AND T.cysalinApplyNo = A.cysalinApplyNo AND T.cysalinApplySeq = A.cysalinApplySeq
								AND T.cysalinDecideNo = A.cysalinDecideNo AND T.cysalinDecideSeq = A.cysalinDecideSeq
						INNER JOIN codSubsidyOutlay SO
							ON A.cysalinOutlayYear =  SO.codCodeVer AND A.cysalinOutlayCode = SO.OutlayCode
					GROUP BY A.cysalinYear, A.cysalinApplyNo, A.cysalinApplySeq, A.cysalinDecideNo, A.cysalinDecideSeq,
						A.cysalinOutlayYear, A.cysalinPlanCode, A.cysalinOutlayCode,
						A.briraViaNo, A.briraViaName,
						T.cysalinMarkDate, T.cysalinExchNo, T.cysalinExchNo1
				) A
				--是預撥=1,是實支=2,不區分=3
				WHERE 
					(CASE WHEN @PrePayCash=1 THEN A.預撥金額
						WHEN @PrePayCash=2 THEN A.cysalinCashtot
						ELSE @PrePayCash end)>0
			) Y
			on X.cysalinYear=Y.cysalinYear and  X.cysalinApplyNo=Y.cysalinApplyNo  and X.cysalinApplySeq=Y.cysalinApplySeq
					and X.cysalinDecideNo=Y.cysalinDecideNo and X.cysalinDecideSeq=Y.cysalinDecideSeq
		) S
	) H
	on G.OutlayCode=H.oulOutlayCode and G.codCodeVer=H.cysalinOutlayYear
	where 
	(G.codCodeVer<@cysalinYear and briraViaRoleName is not null)
) AL
inner join 
(
	SELECT codCodeVer, SubCatCode, SubCatName, SubCatLevel, SubStopFlag
	FROM   codSubsidyCatName
	WHERE  (codCodeVer < @cysalinYear)
) CSC
on AL.年度=CSC.codCodeVer and AL.SubCatCode like CSC.SubCatCode+'%'
--以前年度End
order by 年度 desc, SubCatCode, 補捐獎助計畫名稱, 列支科目名稱
";

            // pSELECT, pWHERE and pORDER are handed to DataBaseExt.SelectExtension together with
            // the body text. SelectData passes empty select and order strings.
            return DataBaseExt.SelectExtension(ExecSql, pSELECT, pWHERE, pORDER);
        }


        /*條件判斷查詢使用的SQL字串*/
        private string GetSearchFilterSQL(System.Collections.Generic.Dictionary<String, String> pSearchValue)
        {
            // The text starts empty and is returned unchanged, so SelectAnySQL receives an empty
            // where string from SelectData. Row filtering in the report comes from the
            // parameter-driven conditions written inside the SQL body.
            String ExecSql = "";

            return ExecSql;
        }

        /// <summary>
        /// 以 查詢條件字典檔 查詢資料
        /// SearchValue 為查詢條件的 key 和 value
        /// </summary>
        public DataTable SelectData
        (
            System.Collections.Generic.Dictionary<String, String> pSearchValue
            , int tmptsbYear
            , string tmpSDate
            , string tmpEDate
            , string tmpPassFlag
            , string tmpPrePayCash
        )
        {
            // The search values reach the SQL as parameters, built further below. The where text
            // from GetSearchFilterSQL is passed through unchanged.
            String WHERE = GetSearchFilterSQL(pSearchValue);
            // Empty select and order strings are passed here. The body text already ends with its
            // own ORDER BY on 年度 descending, then SubCatCode, 補捐獎助計畫名稱 and 列支科目名稱, and it lists
            // every output column itself.
            String ExecSql = SelectAnySQL("", WHERE, "");
            // The @tmpExch declaration goes first, followed by a line break and then the body, so
            // that one batch declares the table and then reads from it.
            ExecSql = getExchSqlStr() + @"
" + ExecSql;

            // @PassFlag is sent as DBNull when the value is null or empty. Otherwise the string is
            // passed as given.
            SqlParameter myParameter5 = new SqlParameter();
            // @PassFlag is handed to both fn_GetVoucherMergeDT and fn_GetMixDT, so one flag
            // governs both the voucher lists and the summed amounts. Whitespace-only text counts
            // as a value here, not as empty.
            if (string.IsNullOrEmpty(tmpPassFlag))
            {
                myParameter5.ParameterName = "@PassFlag";
                // DBNull is used rather than a C# null. A SqlParameter whose Value is null is not
                // sent at all, and the batch would then fail because @PassFlag is never declared.
                myParameter5.Value = System.DBNull.Value;
            }
            else
            {
                myParameter5.ParameterName = "@PassFlag";
                // Any non-empty string is passed through untouched. The SQL functions decide what
                // each flag value means, and nothing is checked on this side.
                myParameter5.Value = tmpPassFlag;
            }

            // Each parameter from here to @briraViaName gets its value only inside the dictionary
            // block below. The mapping from dictionary keys to SQL parameters is not by name:
            // cysalinMarkUnitNo feeds @dptCode, cysalinBgtUnitNo feeds @dptCode1, and cysalinMarkUserNo feeds
            // @cysalinWorkUserNo.
            SqlParameter myParameter6 = new SqlParameter();
            // These seven parameters get only a name at this point. Their value, and with it the
            // inferred SQL type (a string or DBNull), is set in the dictionary block below. Each
            // one appears in both halves of the UNION, so a filter narrows current-year rows and
            // carried-over rows alike.
            myParameter6.ParameterName = "@dptCode";
            SqlParameter myParameter7 = new SqlParameter();
            myParameter7.ParameterName = "@dptCode1";
            SqlParameter myParameter8 = new SqlParameter();
            // @cysalinApplyWordNum is matched as a substring of cysalinApply.cysalinApplyWordNum,
            // the value the report shows as 動支編號.
            myParameter8.ParameterName = "@cysalinApplyWordNum";
            SqlParameter myParameter9 = new SqlParameter();
            myParameter9.ParameterName = "@cysalinWorkUserNo";
            SqlParameter myParameter10 = new SqlParameter();
            // @plnPlanCode is matched as a substring of cysalinApplyDtl.cysalinPlanCode. That
            // column must also start with 3 for a row to appear, whatever this filter holds.
            myParameter10.ParameterName = "@plnPlanCode";
            SqlParameter myParameter11 = new SqlParameter();
            // @oulOutlayCode is matched as a substring of cysalinDecideDtl.cysalinOutlayCode. The
            // joins make that column equal to the code shown at the start of 用途別名稱.
            myParameter11.ParameterName = "@oulOutlayCode";
            SqlParameter myParameter12 = new SqlParameter();
            myParameter12.ParameterName = "@briraViaName";

            // Holds the key under test. It is reassigned before each check, so every filter below
            // repeats the same ContainsKey-then-index pattern.
            String tmpSearchValue = "";
            // Within each check, a key that is missing and a key holding an empty string are
            // treated the same way. Both send DBNull, which turns off that substring filter in the
            // SQL.
            if (pSearchValue != null && pSearchValue.Count > 0)
            {
                // The budget unit filter is matched against cysalinDecideDtl.cysalinBgtDepCode through
                // @dptCode1.
                tmpSearchValue = "cysalinBgtUnitNo";
                // ContainsKey is tested first, so the indexer never runs for a missing key and
                // cannot throw KeyNotFoundException inside this block.
                if (pSearchValue.ContainsKey(tmpSearchValue) && !string.IsNullOrEmpty(pSearchValue[tmpSearchValue]))
                {
                    // The raw value goes into LIKE '%'+value+'%' in the SQL. A budget unit value
                    // of 01 therefore keeps any code that contains 01 anywhere, such as A01B, and
                    // any % or _ in the value keeps its LIKE meaning.
                    myParameter7.Value = pSearchValue[tmpSearchValue];
                }
                else
                {
                    // DBNull makes the '@dptCode1 is null' alternative true in the SQL, so rows
                    // from every budget unit pass this condition.
                    myParameter7.Value = System.DBNull.Value;
                }

                // An application word number is matched as a substring, so part of a number, such
                // as its numeric tail, is enough to find a case.
                tmpSearchValue = "cysalinApplyWordNum";
                if (pSearchValue.ContainsKey(tmpSearchValue) && !string.IsNullOrEmpty(pSearchValue[tmpSearchValue]))
                {
                    myParameter8.Value = pSearchValue[tmpSearchValue];
                }
                else
                {
                    // With DBNull, the '@cysalinApplyWordNum is null' alternative holds and no
                    // application number filter applies.
                    myParameter8.Value = System.DBNull.Value;
                }

                // The handling unit filter is matched against cysalinDecide.cysalinWorkUnitNo through
                // @dptCode.
                tmpSearchValue = "cysalinMarkUnitNo";
                if (pSearchValue.ContainsKey(tmpSearchValue) && !string.IsNullOrEmpty(pSearchValue[tmpSearchValue]))
                {
                    myParameter6.Value = pSearchValue[tmpSearchValue];
                }
                else
                {
                    // DBNull here turns off the handling unit condition on
                    // cysalinDecide.cysalinWorkUnitNo.
                    myParameter6.Value = System.DBNull.Value;
                }

                // The handler filter is matched against cysalinDecide.cysalinWorkUserNo through
                // @cysalinWorkUserNo.
                tmpSearchValue = "cysalinMarkUserNo";
                if (pSearchValue.ContainsKey(tmpSearchValue) && !string.IsNullOrEmpty(pSearchValue[tmpSearchValue]))
                {
                    myParameter9.Value = pSearchValue[tmpSearchValue];
                }
                else
                {
                    // DBNull here turns off the handler condition on
                    // cysalinDecide.cysalinWorkUserNo.
                    myParameter9.Value = System.DBNull.Value;
                }

                // The plan value arrives as text made of underscore-joined segments. Only one
                // segment reaches the SQL, where it is matched as a substring of
                // cysalinApplyDtl.cysalinPlanCode.
                tmpSearchValue = "cysalinPlanCode";
                if (pSearchValue.ContainsKey(tmpSearchValue) && !string.IsNullOrEmpty(pSearchValue[tmpSearchValue]))
                {
                    // The plan value must contain an underscore. Only the second '_' segment is
                    // sent as @plnPlanCode: "X_3012" sends "3012", and "A_B_C" sends "B". A value
                    // with no underscore makes arrCate[1] throw IndexOutOfRangeException.
                    string[] arrCate = pSearchValue[tmpSearchValue].Split(new Char[] { '_' });
                    // Because the SQL match is a substring test, a value such as X_30 keeps plan
                    // codes 3012 and 5130 alike, as long as the code also starts with 3.
                    myParameter10.Value = arrCate[1];
                }
                else
                {
                    // DBNull here removes the plan filter, leaving only the fixed rule that plan
                    // codes start with 3.
                    myParameter10.Value = System.DBNull.Value;
                }

                // The outlay code filter uses the dictionary value as given, with no splitting,
                // unlike the plan filter above.
                tmpSearchValue = "cysalinOutlayCode";
                if (pSearchValue.ContainsKey(tmpSearchValue) && !string.IsNullOrEmpty(pSearchValue[tmpSearchValue]))
                {
                    myParameter11.Value = pSearchValue[tmpSearchValue];
                }
                else
                {
                    // DBNull here turns off the outlay code condition in both halves of the
                    // report.
                    myParameter11.Value = System.DBNull.Value;
                }

                // Payee names are matched as a substring of briraVia.briraViaName.
                tmpSearchValue = "briraViaName";
                if (pSearchValue.ContainsKey(tmpSearchValue) && !string.IsNullOrEmpty(pSearchValue[tmpSearchValue]))
                {
                    myParameter12.Value = pSearchValue[tmpSearchValue];
                }
                else
                {
                    // DBNull here turns off the payee name condition on briraVia.briraViaName.
                    myParameter12.Value = System.DBNull.Value;
                }
            }

            // The year, both dates and @PrePayCash are always sent as given. pSearchValue must
            // contain the key "cysalinIsAudit": the indexer throws KeyNotFoundException without it,
            // and a null dictionary throws NullReferenceException here. The names in this array
            // must cover every @ name used in the combined batch.
            SqlParameter[] myParameters = new SqlParameter[] { new SqlParameter("@cysalinYear", tmptsbYear),
                                                               new SqlParameter("@SDate", tmpSDate),
                                                               new SqlParameter("@EDate", tmpEDate),
                                                               new SqlParameter("@PrePayCash", tmpPrePayCash),
                                                               new SqlParameter("@cysalinIsAudit", pSearchValue["cysalinIsAudit"]),
                                                               myParameter5,
                                                               myParameter6,
                                                               myParameter7,
                                                               myParameter8,
                                                               myParameter9,
                                                               myParameter10,
                                                               myParameter11,
                                                               myParameter12
            };

            // The whole batch runs as one command: the @tmpExch declaration first, then the UNION
            // body. @PrePayCash chooses which summed amount must be above zero. With '1', only
            // cases whose 預撥金額 sum is above zero are kept. With '2', only cases whose cash sum is
            // above zero are kept. With '3', the ELSE branch compares 3 > 0, which is true, so
            // every case passes. The other parameters are never null here, because the required
            // cysalinIsAudit lookup forces the dictionary block to have run.
            return DataBaseExt.SelectQueryData(ExecSql
                                                , myParameters);
        }

        /// <summary>
        /// 用備註的ID查出對應的備註
        /// </summary>
        public String Get_Memo_Sql(System.Collections.Generic.Dictionary<String, String> memo_list)
        {
            // Loads the type '2' remarks for one year. The caller passes @cysalinYear through
            // SelectMemoData.
            String ExecSql = @"
SELECT cysalinYear
      ,cysalinMemoNo
      ,cysalinMemoName
      ,cysalinAliasNo
  FROM cysalinMemo
  WHERE cysalinYear=@cysalinYear
  AND cysalinType='2'
";
            // Collects the optional alias filter. It stays empty when memo_list has no keys.
            // memo_list itself must not be null, because its Count is read with no check.
            String where = "";

            // With an empty dictionary, no IN filter is added, and every type '2' remark for the
            // year is returned.
            if (memo_list.Count > 0)
            {
                // A foreach over a dictionary gives no index, so this counter is compared with
                // Count to find the last key, which takes no trailing comma.
                int count = 0;
                // Builds the comma-separated list of quoted keys that goes inside the IN
                // parentheses.
                String tmp_str = "";

                // The loop reads only the keys. Whatever values the caller stored in memo_list
                // play no part in the query.
                foreach (System.Collections.Generic.KeyValuePair<String, String> item in memo_list)
                { 
                    count++;
                    // The dictionary keys are written as quoted literals, and the values are
                    // ignored. Each embedded single quote is doubled, so O'Neil becomes 'O''Neil'
                    // and stays one literal. Keys are unique because they come from a dictionary,
                    // so the list never repeats an item.
                    tmp_str = tmp_str + @"'" + item.Key.Replace("'", "''") + @"'";

                    // A comma is added after every item except the last, so three keys give
                    // 'a','b','c'.
                    if (count != memo_list.Count)
                    { 
                        tmp_str = tmp_str + @",";
                    }
                }

                // Each key adds at least its two quote marks, so this test holds whenever the loop
                // ran at least once.
                if (!string.IsNullOrEmpty(tmp_str))
                {
                    where = where + @" AND cysalinAliasNo IN ( " + tmp_str + @" )";
                }
            }

            // The alias filter follows the type '2' condition, so it becomes one more AND on the
            // same WHERE. A row must match the year, the type and one of the aliases together.
            if (!string.IsNullOrEmpty(where))
            {
                // The filter is appended before the line break and ORDER BY added below, so the
                // text still ends in a valid ORDER BY clause.
                ExecSql = ExecSql + where;
            }

            ExecSql = ExecSql + @"
";
            // The line break before ORDER BY keeps it separate from the last condition, whether or
            // not the IN filter was added.
            ExecSql = ExecSql + @" ORDER BY cysalinMemoNo "; 
            
            // The returned text still contains @cysalinYear. It has to be run through
            // SelectMemoData, or through any other caller that binds that parameter.
            return ExecSql;
        }


        /// <summary>
        /// 查詢備註設定用的sql
        /// </summary>
        public DataTable SelectMemoData(String exec_sql, int tmptsbYear)
        {
            // exec_sql is expected to come from Get_Memo_Sql, which uses only @cysalinYear.
            String ExecSql = exec_sql;
            // Only @cysalinYear is bound. If exec_sql names any other @ variable, SQL Server
            // rejects the batch because that variable is not declared.
            SqlParameter[] myParameters = new SqlParameter[] { new SqlParameter("@cysalinYear", tmptsbYear) };
            return DataBaseExt.SelectQueryData(ExecSql
                                                , myParameters);
        }

        /// <summary>
        /// 用檔案的ID查出對應的檔案
        /// </summary>
        public String Get_File_Sql(System.Collections.Generic.Dictionary<String, String> file_list)
        {
            // Lists attached files ordered by creation time. With an empty dictionary, no WHERE is
            // added and every row of fileDetail is returned.
            String ExecSql = @"
SELECT fimPK
      ,fidDNo
      ,fidName
      ,fidExtension
      ,fidCreateDTime
 FROM fileDetail
";
            // Gets its WHERE clause only when file_list has keys. The base query has no condition,
            // so an empty dictionary lists every attached file.
            String where = "";

            // file_list must not be null, because Count is read directly.
            if (file_list.Count > 0)
            {
                int count = 0;
                String tmp_str = "";

                // The order in which the dictionary gives up its keys sets their order in the IN
                // list. The result does not depend on it, because the query sorts by
                // fidCreateDTime.
                foreach (System.Collections.Generic.KeyValuePair<String, String> item in file_list)
                {
                    count++;
                    // Each key is quoted and has its single quotes doubled, in the same way as the
                    // remark list.
                    tmp_str = tmp_str + @"'" + item.Key.Replace("'", "''") + @"'";

                    if (count != file_list.Count)
                    {
                        tmp_str = tmp_str + @",";
                    }
                }

                // The base query has no WHERE of its own, so this filter opens with WHERE, where
                // the remark query opens its filter with AND.
                if (!string.IsNullOrEmpty(tmp_str))
                {
                    where = where + @" WHERE fimPK IN ( " + tmp_str + @" )";
                }
            }

            if (!string.IsNullOrEmpty(where))
            {
                ExecSql = ExecSql + where;
            }

            // A line break is added before ORDER BY, so the ORDER BY stays separate from the
            // closing parenthesis of the IN list or from the FROM line.
            ExecSql = ExecSql + @"
";
            // Files with the same fidCreateDTime have no second sort key, so SQL Server decides
            // their order among themselves.
            ExecSql = ExecSql + @" ORDER BY fidCreateDTime ";

            // The text uses no @ parameters, so SelectFileData can run it with an empty parameter
            // array.
            return ExecSql;
        }

        /// <summary>
        /// 查詢附件設定用的sql
        /// </summary>
        public DataTable SelectFileData(String exec_sql)
        {
            // exec_sql is expected to come from Get_File_Sql, which has no parameters, so an empty
            // parameter array is passed.
            String ExecSql = exec_sql;
            // No parameters are bound. Text that refers to any @ variable would fail here, so only
            // output from Get_File_Sql, or similar parameter-free SQL, fits.
            SqlParameter[] myParameters = new SqlParameter[] {};
            return DataBaseExt.SelectQueryData(ExecSql
                                                , myParameters);
        }

        /// <summary>
        /// 用檔案的ID查出對應的檔案
        /// </summary>
        public String Show_File_Sql(System.Collections.Generic.Dictionary<String, String> file_list)
        {
            // Joins the on-site check attachments to their cases and builds a link and a display
            // name for each file. The link is @Url_v, then the first 12 characters of fidDNo, then
            // @Url_k, then the rest of fidDNo from the 13th character on, up to 128 characters.
            String ExecSql = @"
SELECT  E.cysalinYear,E.cysalinApplyNo,cysalinApplySeq,E.cysalinDecideNo,cysalinDecideSeq
        ,(SELECT Z.cysalinApplyWordNum FROM cysalinApply Z WHERE Z.cysalinYear=E.cysalinYear And Z.cysalinApplyNo=E.cysalinApplyNo) as cysalinApplyWordNum        
  ,(SELECT Z.briraViaName FROM cysalinDecideDtl Z WHERE Z.cysalinYear=E.cysalinYear And Z.cysalinApplyNo=E.cysalinApplyNo 
             and Z.cysalinApplySeq=E.cysalinApplySeq and Z.cysalinDecideNo=E.cysalinDecideNo and Z.cysalinDecideSeq=E.cysalinDecideSeq) as briraViaName
        ,@Url_v+Left(fidDNo,12)+@Url_k+substring(fidDNo,13,128) as Url
        ,fidName+fidExtension+' ('+LTRIM(convert(money,fidLength/1024000.0))+'MB)' as FName
FROM  tsbficSubisdyPara E 
   JOIN fileDetail F ON E.isCheckattachFilesCode=F.fimPK
";
            // FName is fidName and fidExtension joined with nothing between them, then the size in
            // brackets. For example, fidLength 512000 gives 512000/1024000.0 = 0.5, converted to
            // money and shown as (0.50MB), and fidLength 2048000 shows (2.00MB).
            String where = "";

            // The JOIN is an inner join, so a parameter row whose isCheckattachFilesCode matches
            // no file is dropped. One file linked to several cases appears once per case. Each
            // scalar subquery in the select list must find at most one row, or SQL Server raises
            // an error. When it finds none, the column is NULL.
            if (file_list.Count > 0)
            {
                int count = 0;
                String tmp_str = "";

                // Only the keys are read. They name the attachment codes whose files and cases
                // should be listed.
                foreach (System.Collections.Generic.KeyValuePair<String, String> item in file_list)
                {
                    count++;
                    // The keys are matched against fimPK, which is the same column as
                    // tsbficSubisdyPara.isCheckattachFilesCode in the join.
                    tmp_str = tmp_str + @"'" + item.Key.Replace("'", "''") + @"'";

                    // The last key gets no comma, so three keys give 'a','b','c' inside the IN
                    // list.
                    if (count != file_list.Count)
                    {
                        tmp_str = tmp_str + @",";
                    }
                }

                // The WHERE follows the JOIN, so it keeps only those joined rows whose file key is
                // in the list.
                if (!string.IsNullOrEmpty(tmp_str))
                {
                    where = where + @" WHERE fimPK IN ( " + tmp_str + @" )";
                }
            }

            if (!string.IsNullOrEmpty(where))
            {
                // Without keys the text keeps no filter, and every parameter row with an
                // attachment is returned.
                ExecSql = ExecSql + where;
            }

            ExecSql = ExecSql + @"
";
            // The ORDER BY is appended on its own line after the optional WHERE.
            ExecSql = ExecSql + @" ORDER BY fidCreateDTime ";

            // The text still contains @Url_v and @Url_k. SelectShowFileData binds both of them.
            return ExecSql;
        }

        /// <summary>
        /// 查詢附件設定用的sql
        /// </summary>
        public DataTable SelectShowFileData(String exec_sql, String tmpUrl_v, String tmpUrl_k)
        {
            // exec_sql is expected to come from Show_File_Sql. Both URL parts must be supplied,
            // because the Url column concatenates @Url_v and @Url_k.
            String ExecSql = exec_sql;
            // The Url column is built as @Url_v, then the first 12 characters of fidDNo, then
            // @Url_k, then the rest of fidDNo. With @Url_v = v/, @Url_k = /k/ and fidDNo
            // ABCDEFGHIJKL0001, Url is v/ABCDEFGHIJKL/k/0001. A fidDNo of 12 characters or fewer
            // leaves nothing after @Url_k.
            SqlParameter[] myParameters = new SqlParameter[] { new SqlParameter("@Url_v", tmpUrl_v),
                                                               new SqlParameter("@Url_k", tmpUrl_k)
            };
            return DataBaseExt.SelectQueryData(ExecSql
                                                , myParameters);
        }
    }
}
