/*
 * Builds and runs the query for a year's offset report of accrued and prepaid expenses, counted up
 * to a chosen month. SelectData gets an empty filter from GetSearchFilterSQL and passes it with
 * the query text through SelectAnySQL. It then runs the result with five parameters through
 * SelectQueryData. Inside the query, per-item sums of payments, prepayments, prepayment returns,
 * estimates and overestimate offsets are joined to the approved items. Rows from
 * fn_GetActEstimateAbateDT are appended, and the whole set is sorted by plan code and outlay
 * subject.
 */
using System.Collections.Generic;
using System.Data.SqlClient;

namespace DB.cysalinReportsF.DAT
{
    /// <summary>
    /// Fiscal-year report of how accrued and prepaid expenses were offset, repaid or found
    /// overestimated, counted up to a chosen month of the year.
    /// </summary>
    public class Report14
    {

        protected string SelectAnySQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Inside D, the three sources are stacked with UNION ALL, each filling only its own
            // amount columns and zeros elsewhere, so the grouped SUMs add each kind on its own.
            // 預付餘額 is total prepaid minus prepayment offsets. The date tested follows @ReportType:
            // 1 uses the mark, receive, estimate or overestimate-offset date, and any other value
            // uses the pass date. For payments and prepayments, the month test falls back to the
            // mark date when the chosen date is null.
            string SQL = "";
            // Worked item: estimate 100, estimate offsets 20, prepaid 50 with 10 offset (balance
            // 40), 5 returned, cash 30, overestimate 10. The columns come out as estimated payable
            // 80, prepaid 40, prepaid offset 10, returned 5, prepaid balance 35, unpaid 40, spent
            // 30, overestimated 10, unpaid balance 40, and remaining estimate 80 - 35 - 40 = 5.
            // convert(decimal, ...) with no precision means decimal(18,0), so these amounts are
            // rounded to whole units.
            SQL = @"
--Declare @cysalinYear As Int
--Set @cysalinYear = 104
--Declare @cysalinEstimateType As NVarChar(2)
--Set @cysalinEstimateType = '0'
--Declare @cysalinExchPassMonth As Int
--Set @cysalinExchPassMonth = 6
--Declare @ReportType As Int
--Set @ReportType = 1
--Declare @cysalinPassFlag As NVarChar(2)
--Set @cysalinPassFlag = '1'

--應付費用沖銷明細表
--採用估列餘額，無設定@cysalinExchPassMonth1，計算核銷、預撥及估列資料

SELECT  K.*
from
(
	SELECT  C.業務計畫代碼,C.業務計畫名稱,C.工作計畫代碼,C.工作計畫名稱,
			C.分支計畫代碼, C.分支計畫名稱 as 子計畫名稱, 
			C.dptName AS 組室別, C.債權人或支付對象,C.摘要,
			--C.cysalinYear, C.cysalinApplyNo, C.cysalinApplySeq, C.cysalinDecideNo,C.cysalinDecideSeq, C.briraViaNo, 
			C.oulOutlayCode+C.oulOutlayName as 用途別科目,
			isnull(dbo.fn_GettsbPayExchNoOrExchPassDate(C.cysalinYear, C.cysalinApplyNo, C.cysalinApplySeq, 
				C.cysalinDecideNo, C.cysalinDecideSeq,'cysalinExchPassDate','1','Pay'),'') as 傳票日期,
			isnull(dbo.fn_GettsbPayExchNoOrExchPassDate(C.cysalinYear, C.cysalinApplyNo, C.cysalinApplySeq, 
				C.cysalinDecideNo, C.cysalinDecideSeq,'cysalinExchNo','1','Pay'),'') as 傳票號碼,
			C.cysalinApplyWordNum as 動支編號,--E.估列金額,D.沖抵估列金額合計,
			--估列應付費用金額=應付費用估列明細表的合計欄位資料
			convert(decimal, isnull(E.估列金額,0)-isnull(D.沖抵估列金額合計,0)) as 估列應付費用金額,
			--預付費用金額=應付費用估列明細表的預付費用
			convert(decimal, isnull(D.預付餘額,0)) as 預付費用金額,
			--預付費用沖銷金額=預控系統的預付費用沖銷金額
			isnull(D.沖抵預付金額合計,0) as 預付費用沖銷金額,
			--預付費用賸餘款繳回=預控系統的預付費用賸餘款繳回金額
			isnull(D.預撥繳回金額合計,0) as 預付費用賸餘款繳回,
			--預付費用沖銷情形_餘額=預付費用金額-預付費用沖銷金額-預付費用賸餘款繳回
			convert(decimal, isnull(D.預付餘額,0)-isnull(D.預撥繳回金額合計,0)) as 預付費用沖銷情形_餘額,
			--應付未付金額=應付費用估列明細表的應付未付費用
			convert(decimal, isnull(E.估列金額,0)-isnull(D.沖抵估列金額合計,0)-isnull(D.預付餘額,0)) as 應付未付金額,
			--支出金額=核銷金額(不含沖預付金額)
			convert(decimal, isnull(D.實支合計,0)) as 支出金額,
			--應付費用高估
			convert(decimal, isnull(F.估列高估沖銷金額,0)) as 應付費用高估,
			--餘額=應付未付金額-支出金額-應付費用高估
			convert(decimal, isnull(E.估列金額,0)-isnull(D.沖抵估列金額合計,0)-isnull(D.實支合計,0)-isnull(F.估列高估沖銷金額,0)) as 應付未付沖銷情形_餘額,
			--估列應付費用餘額=估列應付費用金額-預付費用沖銷情形/餘額-應付未付沖銷情形/餘額
			convert(decimal, isnull(E.估列金額,0)-isnull(D.沖抵估列金額合計,0)-(isnull(D.預付餘額,0)-isnull(D.預撥繳回金額合計,0))
							-(isnull(E.估列金額,0)-isnull(D.沖抵估列金額合計,0)-isnull(D.實支合計,0)-isnull(F.估列高估沖銷金額,0))
			) as 估列應付費用餘額,
			C.plnPlanCode
	from
	(
		--核定Join估列資料Start
		select GTD.cysalinYear, GTD.cysalinApplyNo, GTD.cysalinApplySeq, GTD.cysalinDecideNo, GTD.cysalinDecideSeq, 
			GTD.cysalinApplyWordNum,GTD.briraViaNo, GTD.briraViaName as 債權人或支付對象,  
			GTD.業務計畫代碼,GTD.業務計畫名稱,GTD.工作計畫代碼,GTD.工作計畫名稱,GTD.分支計畫代碼,GTD.有編號的分支計畫名稱 as 分支計畫名稱,
			GTD.plnPlanCode, GTD.plnPlanName, 
			GTD.oulOutlayCode, GTD.oulOutlayName , 
			GTD.cysalinTrustSubsidyName as 摘要,
			GTD.cysalinMarkUserNo,GTD.cysalinMemo, GTD.dptName 
		from dbo.fn_GetCysalinDecideJoinEstimateDT(@cysalinYear,@cysalinEstimateType,@cysalinPassFlag) GTD
		--核定Join估列資料End
	) C
	left join
	(
		select B.cysalinYear, B.cysalinApplyNo, B.cysalinApplySeq, B.cysalinDecideNo, B.cysalinDecideSeq, 
				-- 預撥金額合計-沖抵預付金額合計=預付餘額
				convert(decimal,sum(isnull(B.預撥金額合計,0))-sum(isnull(B.cysalinPreMoney,0))) as 預付餘額,
				-- 沖抵預付金額合計
				convert(decimal,sum(isnull(B.cysalinPreMoney,0))) as 沖抵預付金額合計,
				-- 實支合計
				convert(decimal,sum(isnull(B.cysalinCash,0))) as 實支合計,
				-- 沖抵估列金額合計
				convert(decimal,sum(isnull(B.cysalinEstimateMoney,0))) as 沖抵估列金額合計,
				-- 預撥金額合計
				convert(decimal,sum(isnull(B.預撥金額合計,0))) as 預撥金額合計,
				-- 預撥繳回金額合計
				convert(decimal,sum(isnull(B.cysalinReceiveMoney,0))) as 預撥繳回金額合計
		from
		(
			--核銷資料Start
			SELECT  GTP.cysalinYear, GTP.cysalinApplyNo, GTP.cysalinApplySeq, GTP.cysalinDecideNo, GTP.cysalinDecideSeq,		
				GTP.cysalinMoney,              -- 核銷金額合計		
				GTP.cysalinEstimateMoney,      -- 沖抵估列金額合計		
				GTP.cysalinFee,                -- 費用金額合計		
				GTP.cysalinPreMoney,           -- 沖抵預撥金額合計		
				GTP.cysalinCash,               -- 實支合計
				0 as 預撥金額合計,         -- 預撥金額合計
				0 as cysalinReceiveMoney       -- 預撥繳回金額合計
			from dbo.fn_GetCysalinPayDT(@cysalinYear,@cysalinPassFlag) GTP
			where (GTP.cysalinCaseKind='0' or GTP.cysalinCaseKind='1'  or GTP.cysalinCaseKind='2')
			and (month(isnull(case when @ReportType=1 then GTP.cysalinMarkDate else GTP.cysalinExchPassDate end, GTP.cysalinMarkDate))<=@cysalinExchPassMonth
			and year(case when @ReportType=1 then GTP.cysalinMarkDate else GTP.cysalinExchPassDate end)-1911=@cysalinYear)
			--核銷資料End
			union all
			--預撥資料Start
			SELECT  GTP.cysalinYear, GTP.cysalinApplyNo, GTP.cysalinApplySeq, GTP.cysalinDecideNo, GTP.cysalinDecideSeq,		
				0 as cysalinMoney,             -- 核銷金額合計		
				0 as cysalinEstimateMoney,     -- 沖抵估列金額合計		
				0 as cysalinFee,               -- 費用金額合計		
				0 as cysalinPreMoney,          -- 沖抵預撥金額合計		
				0 as cysalinCash,              -- 實支合計
				GTP.預撥金額合計,          -- 預撥金額合計
				0 as cysalinReceiveMoney       -- 預撥繳回金額合計
			from dbo.fn_GetCysalinPrePayDT(@cysalinYear,@cysalinPassFlag) GTP
			where (GTP.cysalinCaseKind='0' or GTP.cysalinCaseKind='1'  or GTP.cysalinCaseKind='2')
			and (month(isnull(case when @ReportType=1 then GTP.cysalinMarkDate else GTP.cysalinExchPassDate end, GTP.cysalinMarkDate))<=@cysalinExchPassMonth
			and year(case when @ReportType=1 then GTP.cysalinMarkDate else GTP.cysalinExchPassDate end)-1911=@cysalinYear)
			--預撥資料End
			union all
			--預撥繳回資料Start
			select GTR.cysalinYear, GTR.cysalinApplyNo, GTR.cysalinApplySeq, GTR.cysalinDecideNo, GTR.cysalinDecideSeq,  		
				0 as cysalinMoney,             -- 核銷金額合計		
				0 as cysalinEstimateMoney,     -- 沖抵估列金額合計		
				0 as cysalinFee,               -- 費用金額合計		
				0 as cysalinPreMoney,          -- 沖抵預撥金額合計		
				0 as cysalinCash,              -- 實支合計
				0 as 預撥金額合計,         -- 預撥金額合計
				GTR.cysalinReceiveMoney        -- 預撥繳回金額合計
			from dbo.fn_GetCysalinReceiptForPrePayDT(@cysalinYear,@cysalinPassFlag) GTR
			where (GTR.cysalinCaseKind='0' or GTR.cysalinCaseKind='1'  or GTR.cysalinCaseKind='2')
			and (month(case when @ReportType=1 then GTR.cysalinReceiveDate else GTR.cysalinExchPassDate end)<=@cysalinExchPassMonth
			and year(case when @ReportType=1 then GTR.cysalinReceiveDate else GTR.cysalinExchPassDate end)-1911=@cysalinYear)
		) B
		group by B.cysalinYear, B.cysalinApplyNo, B.cysalinApplySeq, B.cysalinDecideNo, B.cysalinDecideSeq
	) D
	on C.cysalinYear=D.cysalinYear and  C.cysalinApplyNo=D.cysalinApplyNo and C.cysalinApplySeq=D.cysalinApplySeq 
			and C.cysalinDecideNo=D.cysalinDecideNo and C.cysalinDecideSeq=D.cysalinDecideSeq
	left join
	(
		--估列資料Start
		SELECT  GTE.cysalinYear, GTE.cysalinApplyNo, GTE.cysalinApplySeq, GTE.cysalinDecideNo, GTE.cysalinDecideSeq, 
		sum(GTE.估列金額) as 估列金額
		from dbo.fn_GetCysalinEstimateDT(@cysalinYear,@cysalinEstimateType,@cysalinPassFlag) GTE
		where (GTE.cysalinCaseKind='0' or GTE.cysalinCaseKind='1'  or GTE.cysalinCaseKind='2')
		and (month(case when @ReportType=1 then GTE.cysalinEstimateDate else GTE.cysalinExchPassDate end)<=@cysalinExchPassMonth
		and year(case when @ReportType=1 then GTE.cysalinEstimateDate else GTE.cysalinExchPassDate end)-1911=@cysalinYear)
		group by GTE.cysalinYear, GTE.cysalinApplyNo, GTE.cysalinApplySeq, GTE.cysalinDecideNo, GTE.cysalinDecideSeq
		--估列資料End
	) E
	on C.cysalinYear=E.cysalinYear and  C.cysalinApplyNo=E.cysalinApplyNo and C.cysalinApplySeq=E.cysalinApplySeq 
			and C.cysalinDecideNo=E.cysalinDecideNo and C.cysalinDecideSeq=E.cysalinDecideSeq
	left join
	(
		--估列高估沖銷Start
		SELECT  GTO.cysalinYear, GTO.cysalinApplyNo, GTO.cysalinApplySeq, GTO.cysalinDecideNo, 
				GTO.cysalinDecideSeq, 
				sum(GTO.cysalinEstiOverAgainstMoney) as 估列高估沖銷金額
		FROM dbo.fn_GetCysalinEstimateOverAgainstDT(@cysalinYear,@cysalinEstimateType,@cysalinPassFlag) GTO
		where (GTO.cysalinCaseKind='0' or GTO.cysalinCaseKind='1'  or GTO.cysalinCaseKind='2')
		and (month(case when @ReportType=1 then GTO.cysalinEstiOverAgainstDate else GTO.tran_F_PassDate end)<=@cysalinExchPassMonth
		and year(case when @ReportType=1 then GTO.cysalinEstiOverAgainstDate else GTO.tran_F_PassDate end)-1911=@cysalinYear)
		group by GTO.cysalinYear, GTO.cysalinApplyNo, GTO.cysalinApplySeq, GTO.cysalinDecideNo, GTO.cysalinDecideSeq

		--估列高估沖銷End
	) F
	on C.cysalinYear=F.cysalinYear and  C.cysalinApplyNo=F.cysalinApplyNo and C.cysalinApplySeq=F.cysalinApplySeq 
			and C.cysalinDecideNo=F.cysalinDecideNo and C.cysalinDecideSeq=F.cysalinDecideSeq

	union all
	--基金一般案件
	--[fn_GetActEstimateAbateDT](@cysalinYear As Int=NULL,
	--						@cysalinEstimateType As NVarChar(2)='1',
	--						@cysalinExchPassMonth As Int=0,
	--						@ReportType As Int=1,
	--						@cysalinPassFlag varchar(1)='1')
	SELECT * FROM dbo.fn_GetActEstimateAbateDT(@cysalinYear,@cysalinEstimateType,@cysalinExchPassMonth,@ReportType,1)--年度，月份(0表期初)，報表型態：1核准2過帳日，

	union all
	--當年度12月需加計年底估列資料
	SELECT * FROM dbo.fn_GetActEstimateAbateDT(case when @cysalinExchPassMonth=12 then @cysalinYear+1 else 0 end,
										@cysalinEstimateType,0,@ReportType,1)--年度，月份(0表期初)，報表型態：1核准2過帳日，
) K
order by K.plnPlanCode, K.用途別科目

";

            // pSELECT, pWHERE and pORDER go to SelectExtension together with the query text.
            return MyLibrary.DataBaseExt.SelectExtension(SQL, pSELECT, pWHERE, pORDER);
        }




        /// <summary>
        /// Always returns an empty string. pSearchValue is never read, so callers get no extra
        /// filtering.
        /// </summary>
        private string GetSearchFilterSQL(Dictionary<string, string> pSearchValue)
        {
            string FilterSQL = ""; // 建立一個變數來接篩選條件
            return FilterSQL;
        }


        /// <summary>
        /// tmptsbYear is counted from 1911, to match the year test in the query.
        /// tmptsbExchPassMonth is the last month included, 1 to 12. Only 12 adds the next year's
        /// opening estimates. tmpReportType 1 filters by the approval or mark dates, and any other
        /// value filters by pass dates. The pass flag is always "1".
        /// </summary>
        public System.Data.DataTable SelectData(Dictionary<string, string> pSearchValue, int tmptsbYear, string tmptsbEstimateType, int tmptsbExchPassMonth, int tmpReportType)
        {
            // FilterSQL is always the empty string, so pSearchValue has no effect on the text
            // built by SelectAnySQL.
            string FilterSQL = GetSearchFilterSQL(pSearchValue); // 先取得SQL篩選條件
            string SQL = SelectAnySQL("",FilterSQL,"");
            // This one value feeds @cysalinPassFlag for every table function in the first branch
            // of the query.
            string tmppassFlag="1";
            // The two fn_GetActEstimateAbateDT branches read the year, estimate type, month and
            // report type but get a literal 1 for the pass flag. With month 12 the second branch
            // asks for year + 1 at month 0; with any other month it asks for year 0. Both are
            // appended with UNION ALL, so their columns must line up by position with the first
            // branch's list, which ends in plnPlanCode.
            SqlParameter[] SqlParams ={ new SqlParameter("@cysalinYear", tmptsbYear),
                                      new SqlParameter("@cysalinEstimateType", tmptsbEstimateType),
                                      new SqlParameter("@cysalinExchPassMonth", tmptsbExchPassMonth),
                                      new SqlParameter("@ReportType", tmpReportType),
                                      new SqlParameter("@cysalinPassFlag", tmppassFlag)
                                      
                                      };

            // Example: year 104, estimate type "0", month 6 and report type 1 count records whose
            // marked or approved dates fall in January to June of 2015, since 2015 - 1911 = 104.
            return MyLibrary.DataBaseExt.SelectQueryData(SQL, SqlParams);
        }
        


    }
}
