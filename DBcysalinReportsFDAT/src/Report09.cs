/*
 * Builds and runs the queries behind report 9, the quarterly statement of the fund's donations to
 * domestic groups, public-welfare spending included. SelectData takes a ROC year, a month window,
 * a season type and a report type, gets the report SQL from SelectAnySQL, binds seven named
 * parameters and hands both to MyLibrary.DataBaseExt.SelectQueryData, returning its DataTable.
 * SelectShareOrgNameData does the same with SelectShareOrgNameSQL, listing the cost-sharing
 * agencies of one approved item identified by year, apply number and sequence, and decide number
 * and sequence. The class keeps no fields, so the methods can be called in any order.
 */
using System;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using MyLibrary;

namespace DB.cysalinReportsF.DAT
{
    /// <summary>
    /// 9-對國內團體捐助（含公益支出）資料  -- 資料存取層
    /// </summary>
    public class Report09
    {
        /// <summary>
        /// 定義對國內團體捐助（含公益支出）情形季報表SQL
        /// </summary>
        protected string SelectAnySQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Two halves are joined on the five-part key of year, apply number and sequence, and
            // decide number and sequence. C holds approved items of case kind 0, 1 or 2 whose
            // outlay code starts with 722 (outlay year up to 105) or with 722 or 723 (after 105),
            // and whose outlay year equals the budget year. To these it adds the other-agency and
            // self-paid amounts and the comma-joined sharing agencies. D sums four UNION ALL
            // sources: write-offs, refunds, estimates and estimate over-statement offsets. Each
            // source fills only its own columns and sets the rest to 0. The inner join drops
            // approved items that have no activity in the window.
            string mySql = @"
--Declare @cysalinYear As Int
--Set @cysalinYear = 104
--Declare @startMonth As Int
--Set @startMonth = 7
--Declare @endMonth As Int
--Set @endMonth = 9
--Declare @seasonType As Int
--Set @seasonType = 1
--Declare @ReportType As Int
--Set @ReportType = 2
--Declare @cysalinEstimateType As NVarChar(2)
--Set @cysalinEstimateType = '0'
--Declare @cysalinPassFlag As NVarChar(2)
--Set @cysalinPassFlag = '1'

--基金_對國內團體捐助（含公益支出）情形季報表    
SELECT  C.cysalinApplyWordNum, C.cysalinYear,C.cysalinApplyNo,C.cysalinApplySeq,C.cysalinDecideNo,C.cysalinDecideSeq, 
	C.業務計畫代碼,C.業務計畫,C.plnPlanCode as 分支計畫代碼, C.plnPlanName as 分支計畫,
	C.業務計畫+char(13)+char(10)+C.plnPlanName as 基金捐助計畫或項目名稱,
	--累計核銷金額-截至本月累計實支繳回金額若為0，則預算數需扣除(2015/11/09核對王專報表時加入)
	--(case when D.cysalinMoney-D.截至本月累計實支繳回金額=0 then 0 else C.cysalinMoney end) as 預算數,
	--累計核銷金額(2015/12/22再次修改)
    --20160128 [mdf]:修正預算數為0
	--isnull(C.cysalinContractMoney,C.cysalinMoney) as 預算數,
    isnull((case when C.cysalinContractMoney>0 then C.cysalinContractMoney else C.cysalinMoney end),0) as 預算數,
	C.cysalinTrustSubsidyName as 捐助事項或用途,
	C.briraViaName as 捐助對象,
	C.cysalinMoney as 本基金核定捐助數, 
	isnull(C.cysalinOtherNumTot,0) as 計畫案他機關捐助數,
	isnull(C.cysalinSelfNum,0) as 計畫案團體自付數,
	isnull(C.cysalinMoney,0)+isnull(C.cysalinOtherNumTot,0)+isnull(C.cysalinSelfNum,0) as 合計,  
	--本季=本季估列金額-本季估列高估沖銷金額+本季費用-本季實支繳回金額(2015/11/09核對王專報表時加入) 
	--本季=本季估列金額+本季費用-本季實支繳回金額(2015/12/29再次修改)
	--isnull(D.cysalinSeasonEstimateMoney,0)+isnull(D.cysalinSeasonFee,0)-isnull(D.本季實支繳回金額,0) as 本季, 
	--***註:本季=本季估列金額-本季估列高估沖銷金額+本季費用-本季實支繳回金額(2016/01/29核對王專報表時加入)	
	isnull(D.cysalinSeasonEstimateMoney,0)+isnull(D.cysalinSeasonFee,0)-isnull(D.本季實支繳回金額,0)-isnull(D.本季估列高估沖銷金額,0) as 本季, --***註:(2016/01/29核對王專報表時加入)	 
	--截至本季累計撥款數=截至本季累計估列金額-截至本季累計估列高估沖銷金額+截至本季累計費用金額-截至本季累計實支繳回金額(2015/11/09核對王專報表時加入)
	--截至本季累計撥款數=截至本季累計估列金額+截至本季累計費用金額-截至本季累計實支繳回金額(2015/12/29再次修改)
	--isnull(D.cysalinEstimateMoneyTot,0)+isnull(D.cysalinFee,0)-isnull(D.截至本季累計實支繳回金額,0) as 截至本季累計撥款數 , 
	--***註:截至本季累計撥款數=截至本季累計估列金額-截至本季累計估列高估沖銷金額+截至本季累計費用金額-截至本季累計實支繳回金額(2016/01/29核對王專報表時加入)	
	isnull(D.cysalinEstimateMoneyTot,0)+isnull(D.cysalinFee,0)-isnull(D.截至本季累計實支繳回金額,0)-isnull(D.截至本季累計估列高估沖銷金額,0) as 截至本季累計撥款數 ,  --***註:(2016/01/29核對王專報表時加入)	
	'' as 受委託撥款機關,
	C.cysalinShareOrgName as 計畫案分攤捐助款機關名稱
from
(
    select E.cysalinApplyWordNum ,isnull(E.cysalinYear,@cysalinYear) as cysalinYear ,
			E.cysalinApplyNo ,E.cysalinApplySeq , E.cysalinDecideNo ,E.cysalinDecideSeq ,
			E.業務計畫代碼 ,E.業務計畫 ,E.plnPlanCode ,E.plnPlanName ,
			E.oulOutlayCode ,E.oulOutlayName ,E.cysalinTrustSubsidyName ,
			D.cysalinOtherNumTot, D.cysalinSelfNum,
			case when len(D.cysalinShareOrgName)>0 then
				substring(D.cysalinShareOrgName,1,len(D.cysalinShareOrgName)-1)
			else '' end as cysalinShareOrgName,	
			E.cysalinWorkUserNo ,E.briraViaNo, E.briraViaName,
			E.cysalinMoney,E.cysalinContractMoney 				
    from
	(
		--核定join季報設定資料Start
		SELECT  tD.cysalinApplyWordNum, tD.cysalinYear, tD.cysalinApplyNo, 
				tD.cysalinApplySeq,tD.cysalinDecideNo, tD.cysalinDecideSeq,
				tD.業務計畫代碼, 
				tD.業務計畫名稱 as 業務計畫,
				tD.plnPlanCode, tD.plnPlanName, tD.oulOutlayCode, 
				tD.oulOutlayName, tD.cysalinTrustSubsidyName, tD.cysalinWorkUserNo,
				convert(decimal,tD.cysalinMoney) as cysalinMoney,
				convert(decimal,tD.cysalinContractMoney) as cysalinContractMoney,
				convert(decimal,isnull(IDM.cysalinOtherNumTot,0)) as cysalinOtherNumTot,
				convert(decimal,isnull(IDM.cysalinSelfNum,0)) as cysalinSelfNum,
				tD.briraViaNo, tD.briraViaName 
		from
		(
			--核定資料Start
			select GTD.cysalinApplyWordNum, GTD.cysalinYear, GTD.cysalinApplyNo, GTD.cysalinApplySeq, GTD.cysalinDecideNo, 
				GTD.cysalinDecideSeq, GTD.briraViaNo, GTD.briraViaName, 
				GTD.業務計畫代碼,GTD.業務計畫名稱,--GTD.工作計畫名稱,GTD.分支計畫代碼,GTD.分支計畫名稱,
				GTD.plnPlanCode, GTD.plnPlanName, GTD.cysalinMoney,GTD.cysalinContractMoney,
				GTD.oulOutlayCode, GTD.oulOutlayName , 
				GTD.cysalinTrustSubsidyName ,
				GTD.cysalinMarkUserNo,GTD.cysalinMemo ,
				GTD.cysalinWorkUserNo,GTD.cysalinPassDTime, 
				GTD.briraViaRoleNo, GTD.briraViaRoleName, GTD.cysalinCityName
			from dbo.fn_GetCysalinDecideDT(@cysalinYear,@cysalinPassFlag) GTD
			where (GTD.cysalinCaseKind='0' or GTD.cysalinCaseKind='1'  or GTD.cysalinCaseKind='2')
			    --20161108 AND   (GTD.oulOutlayCode = N'722' and GTD.cysalinOutlayYear=GTD.cysalinBgtYear)
                --722 -> 722、723
                AND ( (GTD.oulOutlayCode LIKE N'722%' AND GTD.cysalinOutlayYear <= 105)
	                OR ((GTD.oulOutlayCode LIKE N'722%' OR GTD.oulOutlayCode LIKE N'723%') AND GTD.cysalinOutlayYear > 105)
                )
                AND GTD.cysalinOutlayYear = GTD.cysalinBgtYear
					--FUNCTION  [dbo].[fn_GetCysalinDecideDT]
					--(
					-- @cysalinYear As smallint,                   --年度
					-- @cysalinPassFlag as varchar(1)='1'          --審核通過(1:是 0:否)
					--)
			--核定資料End
		) tD
		LEFT OUTER JOIN
        cysalinRptInputDataM IDM ON tD.cysalinYear = IDM.cysalinYear AND 
        tD.cysalinApplyNo = IDM.cysalinApplyNo AND 
        tD.cysalinApplySeq = IDM.cysalinApplySeq AND 
        tD.cysalinDecideNo = IDM.cysalinDecideNo AND 
        tD.cysalinDecideSeq = IDM.cysalinDecideSeq
	) E
	left join
	(
		SELECT  RDM.cysalinYear, RDM.cysalinApplyNo, RDM.cysalinApplySeq, 
				RDM.cysalinDecideNo, RDM.cysalinDecideSeq, 
				convert(decimal,isnull(RDM.cysalinOtherNumTot,0)) as cysalinOtherNumTot,
				convert(decimal,isnull(RDM.cysalinSelfNum,0)) as cysalinSelfNum,
				(SELECT  RDD.cysalinShareOrgName +','
				FROM cysalinRptInputDataDtl RDD 
					where RDD.cysalinYear=RDM.cysalinYear and  RDD.cysalinApplyNo=RDM.cysalinApplyNo  and RDD.cysalinApplySeq=RDM.cysalinApplySeq
						and RDD.cysalinDecideNo=RDM.cysalinDecideNo and RDD.cysalinDecideSeq=RDM.cysalinDecideSeq
					FOR XML PATH('')) as cysalinShareOrgName
		FROM    cysalinRptInputDataM RDM
	) D
	on E.cysalinYear=D.cysalinYear and  E.cysalinApplyNo=D.cysalinApplyNo  and E.cysalinApplySeq=D.cysalinApplySeq
			and E.cysalinDecideNo=D.cysalinDecideNo and E.cysalinDecideSeq=D.cysalinDecideSeq
) C
inner join
(
	SELECT  R.cysalinYear,R.cysalinApplyNo, R.cysalinApplySeq, R.cysalinDecideNo, R.cysalinDecideSeq, 
			R.cysalinOutlayYear, R.cysalinOutlayCode,R.briraViaNo,R.briraViaName, 
			--截至本季 累計核銷金額
			convert(decimal,sum(R.cysalinMoney)) as cysalinMoney,
			--截至本季 沖抵估列金額
			convert(decimal,sum(R.cysalinEstimateMoney)) as cysalinEstimateMoney,
			--截至本季 累計費用金額＊
			convert(decimal,sum(R.cysalinFee)) as cysalinFee,
			--截至本季 沖抵預撥金額
			convert(decimal,sum(R.cysalinPreMoney)) as cysalinPreMoney,
			--截至本季 付現金額
			convert(decimal,sum(R.cysalinCash)) as cysalinCash,
			--本季費用＊
			convert(decimal,sum(R.cysalinSeasonFee)) as cysalinSeasonFee,
			--本季沖抵估列金額
			convert(decimal,sum(R.本季沖抵估列金額)) as 本季沖抵估列金額,
			--截至本季 累計估列金額＊
			convert(decimal,sum(R.cysalinEstimateMoneyTot)) as cysalinEstimateMoneyTot,
			--本季估列金額＊
			convert(decimal,sum(R.cysalinSeasonEstimateMoney)) as cysalinSeasonEstimateMoney,
			--截至本季累計估列高估沖銷金額
			convert(decimal,sum(R.截至本季累計估列高估沖銷金額)) as 截至本季累計估列高估沖銷金額,
			--本季估列高估沖銷金額
			convert(decimal,sum(R.本季估列高估沖銷金額)) as 本季估列高估沖銷金額,
			--截至本季累計實支繳回金額
			convert(decimal,sum(R.截至本季累計實支繳回金額)) as 截至本季累計實支繳回金額,
			--本季實支繳回金額
			convert(decimal,sum(R.本季實支繳回金額)) as 本季實支繳回金額
	from 
	(
		--核銷資料Start
		SELECT  GTD.cysalinYear,GTD.cysalinApplyNo, GTD.cysalinApplySeq, GTD.cysalinDecideNo, GTD.cysalinDecideSeq, 
				GTD.cysalinOutlayYear, GTD.cysalinOutlayCode,GTD.briraViaNo,GTD.briraViaName,
				--截至本季 累計核銷金額
				GTD.cysalinMoney,
				--截至本季 沖抵估列金額
				GTD.cysalinEstimateMoney,
				--截至本季 累計費用金額
				GTD.cysalinFee,
				--截至本季 沖抵預撥金額
				GTD.cysalinPreMoney, 
				--截至本季 付現金額
				GTD.cysalinCash,
				--本季費用
				case when (month(isnull(case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate end,
										case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate1 end))>=@startMonth and 
							month(isnull(case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate end,
										case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate1 end))<=@endMonth and
							year(isnull(case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate end,
										case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate1 end))-1911=@cysalinYear)
						then  GTD.cysalinFee 
						else 0 end as cysalinSeasonFee,
				--本季沖抵估列金額
				case when (month(isnull(case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate end,
										case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate1 end))>=@startMonth and 
							month(isnull(case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate end,
										case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate1 end))<=@endMonth and
							year(isnull(case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate end,
										case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate1 end))-1911=@cysalinYear)
						then  GTD.cysalinEstimateMoney 
						else 0 end as 本季沖抵估列金額,
				--截至本季 累計估列金額
				0 as cysalinEstimateMoneyTot,
				--本季估列金額
				0 as cysalinSeasonEstimateMoney,
				--截至本季累計估列高估沖銷金額
				0 as 截至本季累計估列高估沖銷金額,
				--本季估列高估沖銷金額
				0 as 本季估列高估沖銷金額,
				--截至本季累計實支繳回金額
				0 as 截至本季累計實支繳回金額 ,
				--本季實支繳回金額
				0 as 本季實支繳回金額
		FROM dbo.fn_GetCysalinPayDT(@cysalinYear,@cysalinPassFlag) GTD
		where (GTD.cysalinCaseKind='0' or GTD.cysalinCaseKind='1'  or GTD.cysalinCaseKind='2')
			--20161108 AND  (GTD.cysalinOutlayCode = N'722' and GTD.cysalinOutlayYear=GTD.cysalinBgtYear)
            --722 -> 722、723
            AND ( (GTD.cysalinOutlayCode LIKE N'722%' AND GTD.cysalinOutlayYear <= 105)
	            OR ((GTD.cysalinOutlayCode LIKE N'722%' OR GTD.cysalinOutlayCode LIKE N'723%') AND GTD.cysalinOutlayYear > 105)
            )
            AND GTD.cysalinOutlayYear = GTD.cysalinBgtYear
		--and (GTD.cysalinExchPassDate is not null or GTD.cysalinExchPassDate1 is not null)
		--截至本季累計(季報用)Start
		and (month(isnull(case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate end,
							case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate1 end))>=1 and 
				month(isnull(case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate end,
							case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate1 end))<=@endMonth and
				year(isnull(case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate end,
							case when @ReportType='1' then GTD.cysalinPassDTime else GTD.cysalinExchPassDate1 end))-1911=@cysalinYear
			)
		--截至本季累計(季報用)End
				--FUNCTION  [dbo].[fn_GetCysalinPayDT]
				--(
				-- @cysalinYear As smallint,                   --年度
				-- @cysalinPassFlag as varchar(1)='1'          --審核通過(1:是 0:否)
				--)
		--核銷資料Start
		union all
		--實支繳回資料Start
		select GTR.cysalinYear, GTR.cysalinApplyNo, GTR.cysalinApplySeq, GTR.cysalinDecideNo, GTR.cysalinDecideSeq,  
				GTR.cysalinOutlayYear, GTR.oulOutlayCode as cysalinOutlayCode,GTR.briraViaNo,GTR.briraViaName, 
				--截至本季 累計核銷金額
				0 as cysalinMoney,
				--截至本季 沖抵估列金額合計
				0 as cysalinEstimateMoney,
				--截至本季 累計費用
				0 as cysalinFee, 
				--截至本季 沖抵預撥金額
				0 as cysalinPreMoney,
				--截至本季 付現金額
				0 as cysalinCash, 
				--本季費用
				0 as cysalinSeasonFee,
				--本季沖抵估列金額
				0 as 本季沖抵估列金額,
				--截至本季 累計估列金額
				0 as cysalinEstimateMoneyTot,
				--本季估列金額
				0 as cysalinSeasonEstimateMoney,
				--截至本季累計估列高估沖銷金額
				0 as 截至本季累計估列高估沖銷金額,
				--本季估列高估沖銷金額
				0 as 本季估列高估沖銷金額,
				--截至本季累計實支繳回金額
				GTR.cysalinReceiveMoney as 截至本季累計實支繳回金額 ,
				--本季實支繳回金額
				case when month((case when @ReportType='1' then GTR.cysalinReceiveDate else GTR.cysalinExchPassDate end)) >=@startMonth 
						and month((case when @ReportType='1' then GTR.cysalinReceiveDate else GTR.cysalinExchPassDate end)) <=@endMonth 
						and year(case when @ReportType='1' then GTR.cysalinReceiveDate else GTR.cysalinExchPassDate end)-1911=@cysalinYear
					then GTR.cysalinReceiveMoney else 0 end as 本季實支繳回金額
				--case when GTR.inspect='2' then GTR.cysalinReceiveMoney else 0 end as 納入預算扣除金額
		from dbo.fn_GetCysalinReceiptForPayDT(@cysalinYear,@cysalinPassFlag) GTR
		where (GTR.cysalinCaseKind='0' or GTR.cysalinCaseKind='1'  or GTR.cysalinCaseKind='2')
			--20161108 AND   (GTR.oulOutlayCode = N'722' and GTR.cysalinOutlayYear=GTR.cysalinBgtYear)
            --722 -> 722、723
            AND ( (GTR.oulOutlayCode LIKE N'722%' AND GTR.cysalinOutlayYear <= 105)
	            OR ((GTR.oulOutlayCode LIKE N'722%' OR GTR.oulOutlayCode LIKE N'723%') AND GTR.cysalinOutlayYear > 105)
            )
            AND GTR.cysalinOutlayYear = GTR.cysalinBgtYear
		--截至本季累計
		and (month(case when @ReportType='1' then GTR.cysalinReceiveDate else GTR.cysalinExchPassDate end)<=@endMonth
		and year(case when @ReportType='1' then GTR.cysalinReceiveDate else GTR.cysalinExchPassDate end)-1911=@cysalinYear)
		--實支繳回資料End
		union all
		--估列應付費用Start
		SELECT  GTE.cysalinYear, GTE.cysalinApplyNo, GTE.cysalinApplySeq, GTE.cysalinDecideNo, GTE.cysalinDecideSeq, 
				GTE.cysalinOutlayYear, GTE.cysalinOutlayCode,GTE.briraViaNo,GTE.briraViaName,  
				--截至本季 累計核銷金額
				0 as cysalinMoney,
				--截至本季 沖抵估列金額合計
				0 as cysalinEstimateMoney,
				--截至本季 累計費用
				0 as cysalinFee, 
				--截至本季 沖抵預撥金額
				0 as cysalinPreMoney,
				--截至本季 付現金額
				0 as cysalinCash, 
				--本季費用
				0 as cysalinSeasonFee,
				--本季沖抵估列金額
				0 as 本季沖抵估列金額,
				--截至本季 累計估列金額
				GTE.估列金額 as cysalinEstimateMoneyTot,
				--本季估列金額
				case when month((case when @ReportType='1' then GTE.cysalinPassDTime else GTE.cysalinExchPassDate end)) >=@startMonth 
						and month((case when @ReportType='1' then GTE.cysalinPassDTime else GTE.cysalinExchPassDate end)) <=@endMonth 
						and year(case when @ReportType='1' then GTE.cysalinPassDTime else GTE.cysalinExchPassDate end)-1911=@cysalinYear
					then GTE.估列金額 else 0 end as cysalinSeasonEstimateMoney,
				--截至本季累計估列高估沖銷金額
				0 as 截至本季累計估列高估沖銷金額,
				--本季估列高估沖銷金額
				0 as 本季估列高估沖銷金額,
				--截至本季累計實支繳回金額
				0 as 截至本季累計實支繳回金額 ,
				--本季實支繳回金額
				0 as 本季實支繳回金額
		FROM dbo.fn_GetCysalinEstimateDT(@cysalinYear,@cysalinEstimateType,@cysalinPassFlag) GTE
		where (GTE.cysalinCaseKind='0' or GTE.cysalinCaseKind='1'  or GTE.cysalinCaseKind='2')
			--20161108 AND   (GTE.cysalinOutlayCode = N'722' and GTE.cysalinOutlayYear=GTE.cysalinBgtYear)
            --722 -> 722、723
            AND ( (GTE.cysalinOutlayCode LIKE N'722%' AND GTE.cysalinOutlayYear <= 105)
	            OR ((GTE.cysalinOutlayCode LIKE N'722%' OR GTE.cysalinOutlayCode LIKE N'723%') AND GTE.cysalinOutlayYear > 105)
            )
            AND GTE.cysalinOutlayYear = GTE.cysalinBgtYear
		--and GTE.cysalinExchPassDate is not null	
		--截至本季累計
		and (month(case when @ReportType='1' then GTE.cysalinPassDTime else GTE.cysalinExchPassDate end)<=@endMonth
		and year(case when @ReportType='1' then GTE.cysalinPassDTime else GTE.cysalinExchPassDate end)-1911=@cysalinYear)
				--FUNCTION  [dbo].[fn_GetCysalinEstimateDT]
				--(
				-- @cysalinYear As smallint,                   --年度
				-- @cysalinEstimateType as NVarChar(2)=NULL,   --估列期間區分(0:年中  1:年底)
				-- @cysalinPassFlag as varchar(1)='1'          --審核通過(1:是 0:否)
				--)
		--估列應付費用End
		union all
		--估列高估沖銷Start ---***註:要啟用估列高估沖銷計算(2016/01/29核對王專報表時加入)
		SELECT  GTO.cysalinYear, GTO.cysalinApplyNo, GTO.cysalinApplySeq, GTO.cysalinDecideNo, GTO.cysalinDecideSeq,
				GTO.cysalinOutlayYear, GTO.cysalinOutlayCode,GTO.briraViaNo,GTO.briraViaName,  
				--截至本季 累計核銷金額
				0 as cysalinMoney,
				--截至本季 沖抵估列金額合計
				0 as cysalinEstimateMoney,
				--截至本季 累計費用
				0 as cysalinFee, 
				--截至本季 沖抵預撥金額
				0 as cysalinPreMoney,
				--截至本季 付現金額
				0 as cysalinCash, 
				--本季費用
				0 as cysalinSeasonFee,
				--本季沖抵估列金額
				0 as 本季沖抵估列金額,
				--截至本季 累計估列金額
				0 as cysalinEstimateMoneyTot,
				--本季估列金額
				0 as cysalinSeasonEstimateMoney,
				--截至本季累計估列高估沖銷金額
				GTO.cysalinEstiOverAgainstMoney as 截至本季累計估列高估沖銷金額,
				--本季估列高估沖銷金額
				case when month(case when @ReportType='1' then GTO.cysalinEstiOverAgainstDate else GTO.tran_F_PassDate end)>=@startMonth
					and month(case when @ReportType='1' then GTO.cysalinEstiOverAgainstDate else GTO.tran_F_PassDate end)<=@endMonth
					and year(case when @ReportType='1' then GTO.cysalinEstiOverAgainstDate else GTO.tran_F_PassDate end)-1911=@cysalinYear
					then GTO.cysalinEstiOverAgainstMoney else 0 end as 本季估列高估沖銷金額,
				--截至本季累計實支繳回金額
				0 as 截至本季累計實支繳回金額 ,
				--本季實支繳回金額
				0 as 本季實支繳回金額
		FROM dbo.fn_GetCysalinEstimateOverAgainstDT(@cysalinYear,@cysalinEstimateType,@cysalinPassFlag) GTO ---***註:要變更函數內[or @cysalinEstimateType='1')]為[or @cysalinEstimateType is null)]才能含入年中及年底的估列高估沖銷
		where (GTO.cysalinCaseKind='0' or GTO.cysalinCaseKind='1'  or GTO.cysalinCaseKind='2')
			--20161108 AND   (GTO.cysalinOutlayCode = N'722' and GTO.cysalinOutlayYear=GTO.cysalinBgtYear)
            --722 -> 722、723
            AND ( (GTO.cysalinOutlayCode LIKE N'722%' AND GTO.cysalinOutlayYear <= 105)
	            OR ((GTO.cysalinOutlayCode LIKE N'722%' OR GTO.cysalinOutlayCode LIKE N'723%') AND GTO.cysalinOutlayYear > 105)
            )
            AND GTO.cysalinOutlayYear = GTO.cysalinBgtYear
		--截至本季累計
		and (month(case when @ReportType='1' then GTO.cysalinEstiOverAgainstDate else GTO.tran_F_PassDate end)<=@endMonth
		and year(case when @ReportType='1' then GTO.cysalinEstiOverAgainstDate else GTO.tran_F_PassDate end)-1911=@cysalinYear)
		----估列高估沖銷End
	) R
	group by R.cysalinYear,R.cysalinApplyNo, R.cysalinApplySeq, R.cysalinDecideNo, R.cysalinDecideSeq, 
		R.cysalinOutlayYear, R.cysalinOutlayCode,R.briraViaNo,R.briraViaName

) D
on C.cysalinYear=D.cysalinYear and  C.cysalinApplyNo=D.cysalinApplyNo  and C.cysalinApplySeq=D.cysalinApplySeq
		and C.cysalinDecideNo=D.cysalinDecideNo and C.cysalinDecideSeq=D.cysalinDecideSeq
";
            //卡WHERE條件
            return MyLibrary.DataBaseExt.SelectExtension(mySql, pSELECT, pWHERE, pORDER);
        } //function

        /// <summary>
        /// 取SelectDT
        /// </summary>
        public DataTable SelectData(int tmptsbYear, int tmpstartMonth, int tmpendMonth, int seasonType, int tmpReportType)
        {
            // Only the order fragment has content. Its names, 業務計畫代碼 and 分支計畫代碼, are aliases
            // created by the outer SELECT of the report query, not table columns. Renaming or
            // removing those aliases in the SQL therefore means changing this string as well, or
            // the ordering will name columns that no longer exist.
            string mySel = SelectAnySQL("", "", "業務計畫代碼,分支計畫代碼"); //業務面->欄位名稱有業務計畫 

            //*****定義條件資料=VALUE(可放在畫面也另外處理)    
            SqlParameter mytsbEstimateType = new SqlParameter();
            // The parameter is built in steps instead of inline because its value depends on
            // seasonType. The SQL passes it only to fn_GetCysalinEstimateDT and
            // fn_GetCysalinEstimateOverAgainstDT. The notes beside those calls describe 0 as
            // mid-year and 1 as year-end estimates. It therefore affects only the estimate and
            // over-statement columns, not write-offs or refunds.
            mytsbEstimateType.ParameterName = "@cysalinEstimateType";
            // Season type 4 sends NULL as the estimate type. Every other value, including ones
            // outside 1 to 4, sends '0'.
            if (seasonType == 4) //一季到末月份
            {
                // DBNull.Value is what makes ADO.NET send an SQL NULL. A C# null Value would leave
                // the parameter unsupplied, and the command would fail with a missing-parameter
                // error instead of running with NULL.
                mytsbEstimateType.Value = DBNull.Value;
            }
            else
            {
                // '0' is passed as a string, matching the NVarChar(2) type that the SQL notes give
                // for @cysalinEstimateType.
                mytsbEstimateType.Value = "0";
            }
            // The pass flag is fixed at '1', which the notes on the SQL functions describe as
            // approved records only. Callers of SelectData cannot ask for unapproved records.
            string mytsbPassFlag = "1";
            // Parameters bind by name, so every name here must match an @ variable in the SQL. A
            // dated row counts toward the to-date totals only when its calendar year minus 1911
            // equals @cysalinYear and its month is 1 to @endMonth. It also counts in the season
            // columns when the month is at least @startMonth. With year 104 and months 7 to 9, a
            // fee passed in August 2015 lands in both; one passed in March 2015 lands only in the
            // to-date total. @ReportType 1 dates rows by pass, receipt or offset date; other
            // values use exchange pass dates, and write-offs fall back to cysalinExchPassDate1
            // when the first date is null.
            SqlParameter[] mySqlParameter = 
		    {
                new SqlParameter("@cysalinYear", tmptsbYear),
                new SqlParameter("@startMonth", tmpstartMonth),
                new SqlParameter("@endMonth", tmpendMonth),
                new SqlParameter("@seasonType", seasonType),
                new SqlParameter("@ReportType", tmpReportType),
                mytsbEstimateType,
                new SqlParameter("@cysalinPassFlag", mytsbPassFlag)        
            };

            //*****處理SQL 並傳回 表格資料
            DataTable myDT = MyLibrary.DataBaseExt.SelectQueryData(mySel, mySqlParameter);
            // 預算數 is the contract amount when it is positive, otherwise the approved amount, or 0
            // when both are null. 合計 adds the approved, other-agency and self-paid amounts,
            // treating nulls as 0. 本季 is season estimate plus season fee minus season refund minus
            // season over-statement offset: 100 + 50 - 10 - 5 gives 135. 截至本季累計撥款數 applies the
            // same formula to the to-date sums. A null item year is replaced by the requested year
            // before joining. 受委託撥款機關 is always an empty string in this table.
            return myDT;
        }

        /// <summary>
        /// 定義受委託撥款機關SQL
        /// </summary>
        protected string SelectShareOrgNameSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Returns one row per record in cysalinRptInputDataDtl matching all five key values.
            // The report query reads the same table but concatenates the names with FOR XML
            // PATH('') and trims the last character, turning "A,B," into "A,B". This query keeps
            // each agency as a separate row with no commas added.
            string mySql = @"
SELECT cysalinShareOrgName
FROM cysalinRptInputDataDtl

WHERE cysalinYear=@cysalinYear
AND cysalinApplyNo=@cysalinApplyNo
AND cysalinApplySeq=@cysalinApplySeq
AND cysalinDecideNo=@cysalinDecideNo
AND cysalinDecideSeq=@cysalinDecideSeq

";
            //卡WHERE條件
            return MyLibrary.DataBaseExt.SelectExtension(mySql, pSELECT, pWHERE, pORDER);
        } 

        /// <summary>
        /// 取受委託撥款機關資料
        /// </summary>
        public DataTable SelectShareOrgNameData(int tmptsbYear, int tmptsbApplyNo,int tmptsbApplySeq, int tmptsbDecideNo, int tmptsbDecideSeq)
        {
            // All three fragments are empty, and the query text has no ORDER BY of its own, so no
            // row order is requested for the agency names.
            string mySel = SelectShareOrgNameSQL("", "", ""); //業務面 

            //*****定義條件資料=VALUE(可放在畫面也另外處理)    
            SqlParameter[] mySqlParameter = 
		    {
                new SqlParameter("@cysalinYear", tmptsbYear),
                new SqlParameter("@cysalinApplyNo", tmptsbApplyNo),
                new SqlParameter("@cysalinApplySeq", tmptsbApplySeq),
                new SqlParameter("@cysalinDecideNo", tmptsbDecideNo),
                new SqlParameter("@cysalinDecideSeq", tmptsbDecideSeq)
            };

            //*****處理SQL 並傳回 表格資料
            DataTable myDT = MyLibrary.DataBaseExt.SelectQueryData(mySel, mySqlParameter);
            // Each returned row holds one agency name for the item identified by the five
            // parameters, giving the agencies separately rather than as the single comma-joined
            // string the report query builds.
            return myDT;
        }
    } //class
} //namespace
