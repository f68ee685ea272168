/*
 * Loads one subsidy record as a single report row, joined to its apply, decision detail and
 * plan-code rows, with coded answers turned into Chinese labels. SelectData asks SelectAnySQL for
 * the fixed query with empty select, where and order parts. It binds the five int key values to
 * the parameters the WHERE clause names and passes both to MyLibrary.DataBaseExt.SelectQueryData.
 * No fields exist, so calls share no state.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace DB.cysalinReports.DAT
{
    /// <summary>
    /// Unlike cysalinReportPara01, SelectProcessMode keeps its own column name, and MutiPlanMode
    /// and isBgtProved come back raw instead of labelled. isBgt has a third code, '2', shown as
    /// 不勾選. There is no 無合約金額 column and no attachment-code column.
    /// </summary>
    public class cysalinReportPara02
    {
        /// <summary>
        /// 公用 SQL Select 指令製作(固定的 IN 與 OUT，置於程式起始與結束)
        /// </summary>
        /// <param name="pSELECT">欲擷取的欄位群</param>
        /// <param name="pWHERE">查詢條件</param>
        /// <param name="pORDER">排序條件</param>
        /// <returns>傳回可用的 SQL Select 指令</returns>
        protected string SelectAnySQL(string pSELECT, string pWHERE, string pORDER)
        {

            // The inner joins drop the record entirely when its apply, decision detail or
            // same-year codPlanCode row is missing; codPlanCode is matched on codCodeVer equal to
            // the detail's year. Each CASE yields an empty string for unlisted codes and NULL:
            // SubisdySelectMode '3' gives 來函申請, while '4' gives ''. A '0' in isThreeYSamePlan or
            // isPayAbroadExpenses makes the dependent columns show (免填). Any other value, NULL
            // included, shows ContinuteCause or the nested label. A NULL or empty
            // isCheckattachFilesCode gives 無 and anything else 有.
            string tmpSQL = @"
SELECT tsbficSubisdyPara.cysalinYear AS 會計年度
		,tsbficSubisdyPara.cysalinYear AS 會簽年度
		,cysalinApply.cysalinApplyWordNum AS 動支編號
		,tsbficSubisdyPara.cysalinDecideSeq AS 子案號
		,cysalinDecideDtl.briraViaName AS 受補助單位
		,cysalinApply.cysalinTrustSubsidyName AS 用途說明
		,('['+cysalinDecideDtl.cysalinPlanCode+']'+' '+codPlanCode.plnPlanName) AS 預算科目
	    ,ContractMoney  AS 合約金額
      ,(CASE WHEN SubisdySelectMode='1' THEN '法定預算已明列補(捐)助對象' 
		WHEN  SubisdySelectMode='2' THEN '公開徵選'
		WHEN  SubisdySelectMode='3' THEN '來函申請'
		ELSE '' END
		)AS 徵選方式
      ,BgtSubisdyCause AS 補捐助對象原因
      ,SelectProcessMode 
      ,ContractDate AS 補助日期
	  ,(CASE WHEN isStandard='0' THEN '否'
		  WHEN isStandard='1' THEN '是'
		  ELSE '' END
		) AS 是否明定補助條件標準
      ,ContractBDate AS 計畫執行期間起日
      ,ContractEDate AS 計畫執行期間迄日
	  ,(CASE WHEN isBgt='0' THEN '否'
		  WHEN isBgt='1' THEN '是'
		  WHEN isBgt='2' THEN '不勾選'
		  ELSE '' END
		) AS 是否納入受補助單位預算
      ,(CASE WHEN isFinish='0' THEN '未完成'
		  WHEN isFinish='1' THEN '已完成'
		  ELSE '' END
		)  AS 計畫執行情形
      ,isBgtMemo AS 是否納入受補助單位預算選否之備註
      ,(CASE WHEN isAssess='0' THEN '否'
		  WHEN isAssess='1' THEN '是'
		  ELSE '' END
		) AS  是否明定成果考核方式
      ,(CASE WHEN isCheck='0' THEN '否'
		  WHEN isCheck='1' THEN '是'
		  ELSE '' END
		) AS 是否派員就地抽查
      ,(CASE WHEN ISNULL(isCheckattachFilesCode,'')='' THEN '無'
		  ELSE '有' END
		) AS 檔案上傳
      ,isCheckMemo AS  備註
      ,(CASE WHEN isBenefitFlag='0' THEN '無'
		  WHEN isBenefitFlag='1' THEN '有'
		  ELSE '' END
		)  AS  有無簽定計畫執行效益衡量指標
      ,(CASE WHEN isReachBenefit='0' THEN '否'
		  WHEN isReachBenefit='1' THEN '是'
		  ELSE '' END
		) AS 是否達成預期效益及內容
      ,(CASE WHEN ExpenseDocKind='1' THEN '原始憑證'
		  WHEN ExpenseDocKind='2' THEN '領據'
		  ELSE '' END
		) AS 支出憑證種類
      ,isBgtProved AS 納入預算證明
      ,(CASE WHEN ExpenseDocCancelMode='1' THEN '經審計部同意就地審計，依領據辦理核銷'
		  WHEN ExpenseDocCancelMode='2' THEN '檢附原始憑證辦理核銷'
		  WHEN ExpenseDocCancelMode='3' THEN '檢附原始憑證影本辦理核銷'
		  ELSE '' END
		)  AS 支出憑證核銷方式
      ,(CASE WHEN isClose='0' THEN '否'
		  WHEN isClose='1' THEN '是'
		  ELSE '' END
		)AS 計畫結案與否
      ,CloseDate AS 結案日期
      ,unfinishMemo AS 計畫未完成原因
      ,unfinishMoney AS 計畫未完成金額
      ,(CASE WHEN isMutiPlan='0' THEN '否'
		  WHEN isMutiPlan='1' THEN '是'
		  ELSE '' END
		) AS 原定當年度完成多年期計畫
      ,(CASE WHEN isFinishMutiPlan='0' THEN '否'
		  WHEN isFinishMutiPlan='1' THEN '是'
		  ELSE '' END
		) AS 原定當年度完成多年期計畫是否如期完成
      ,MutiPlanMode AS 多年期計畫的完成狀況
      ,unfinishCause AS 多年期計畫未完成原因
      ,ExcuteEffects AS 執行績效
      ,(CASE WHEN isThreeYSamePlan='0' THEN '否 (以下免填)'
		  WHEN isThreeYSamePlan='1' THEN '是'
		  ELSE '' END
		) AS 是否為連續三年補助同一單位之計畫
      ,(CASE WHEN isThreeYSamePlan='0' THEN '(免填)'
		  ELSE ContinuteCause END
		) AS 連續補助之原因
      ,LastYSubMoney AS 上年度補助經費
      ,BeforeLastYSubMoney AS 前年度補助經費
      --,SubisdyMemo AS 備註
      ,(CASE WHEN tsbficSubisdyPara.cysalinPassFlag='0' THEN '否'
		  WHEN tsbficSubisdyPara.cysalinPassFlag='1' THEN '是'
		  ELSE '' END
		) AS 審核狀態
      ,tsbficSubisdyPara.inspect AS 就地審計
      ,(CASE WHEN isPayAbroadExpenses='0' THEN '無 (以下免填)'
		  WHEN isPayAbroadExpenses='1' THEN '有'
		  ELSE '' END
		) AS 計畫經費有無支出應出國旅費
      ,(CASE WHEN isPayAbroadExpenses='0' THEN '(免填)'
		  ELSE
		        CASE WHEN isAbroadExcutePlan='0' THEN '否' 
		        WHEN isAbroadExcutePlan='1' THEN '是' 
		        ELSE ''   END
		  END
		) AS 是否依計畫確實執行
      ,(CASE WHEN isPayAbroadExpenses='0' THEN '(免填)'
		  ELSE
		        CASE WHEN isAbroadReport='0' THEN '否' 
		        WHEN isAbroadReport='1' THEN '是' 
		        ELSE ''   END
		  END
		) AS 是否提交出國報告
      ,AbroadMoney AS 出國旅費金額
	  ,tsbficSubisdyPara.cysalinYear
	  ,tsbficSubisdyPara.cysalinApplyNo
	  ,tsbficSubisdyPara.cysalinApplySeq
      ,tsbficSubisdyPara.cysalinDecideNo
      ,tsbficSubisdyPara.cysalinDecideSeq
	  --,tsbficSubisdyPara.briraViaNo
      --,tsbficSubisdyPara.briraViaKind
	  --,tsbficSubisdyPara.cysalinCreateDTime
      --,tsbficSubisdyPara.cysalinCreateUser
      --,tsbficSubisdyPara.cysalinModifyDTime
      --,tsbficSubisdyPara.cysalinModifyUser
	  --,tsbficSubisdyPara.cysalinPassDTime
      --,tsbficSubisdyPara.cysalinPassUser
      --,tsbficSubisdyPara.cysalinHostName

  FROM tsbficSubisdyPara JOIN cysalinApply  ON tsbficSubisdyPara.cysalinYear=cysalinApply.cysalinYear 
  AND tsbficSubisdyPara.cysalinApplyNo=cysalinApply.cysalinApplyNo
 
  JOIN cysalinDecideDtl ON  tsbficSubisdyPara.cysalinYear=cysalinDecideDtl.cysalinYear
  AND tsbficSubisdyPara.cysalinApplyNo=cysalinDecideDtl.cysalinApplyNo
  AND tsbficSubisdyPara.cysalinApplySeq=cysalinDecideDtl.cysalinApplySeq
  AND tsbficSubisdyPara.cysalinDecideNo=cysalinDecideDtl.cysalinDecideNo
  AND tsbficSubisdyPara.cysalinDecideSeq=cysalinDecideDtl.cysalinDecideSeq

  JOIN codPlanCode ON cysalinDecideDtl.cysalinYear=codPlanCode.codCodeVer
  AND cysalinDecideDtl.cysalinPlanCode=codPlanCode.plnPlanCode

  
  WHERE tsbficSubisdyPara.cysalinYear=@cysalinYear
  AND tsbficSubisdyPara.cysalinApplyNo=@cysalinApplyNo
  AND tsbficSubisdyPara.cysalinApplySeq=@cysalinApplySeq
  AND tsbficSubisdyPara.cysalinDecideNo=@cysalinDecideNo
  AND tsbficSubisdyPara.cysalinDecideSeq=@cysalinDecideSeq

";

            // The budget label joins code and name, so code A1 with name X gives [A1] X. Either
            // part being NULL makes the whole label NULL under SQL Server's default concatenation
            // rule. The three arguments reach SelectExtension unchanged.
            return MyLibrary.DataBaseExt.SelectExtension(tmpSQL, pSELECT, pWHERE, pORDER);

        }
        /// <summary>
        /// 取得查詢過濾條件
        /// </summary>
        /// <param name="pSearchValue">查詢欄位，傳入搜尋用陣列</param>
        /// <returns>過濾條件 tmpSearchSql 語法，目前固定為空字串</returns>
        private string GetSearchFilterSQL(Dictionary<string, string> pSearchValue)
        {
            // pSearchValue is not read; the method returns an empty string for any argument, null
            // included.
            string tmpSearchSql = "";

            return tmpSearchSql;

        }

        /// <summary>
        /// Parameters bind by name, so these five names must match the query text exactly, or SQL
        /// Server reports an undeclared variable. Because int variables, unlike a literal 0, select
        /// the SqlParameter(string, object) constructor, the type is inferred as Int. A zero key
        /// therefore goes out as the value 0. The year is returned both under the aliases 會計年度 and
        /// 會簽年度 and as the raw cysalinYear column.
        /// </summary>
        public DataTable SelectData ( int tmptsbYear , int tmptsbApplyNo , int tmptsbApplySeq , int tmptsbDecideNo , int tmptsbDecideSeq  )
        {
                //SQL Select 指令內容
                string SQL = SelectAnySQL("", "", "");

                //SQL 參數值設定
                SqlParameter[] SP = new SqlParameter[]
                {
                    new SqlParameter("@cysalinYear",tmptsbYear),
					new SqlParameter("@cysalinApplyNo",tmptsbApplyNo),
					new SqlParameter("@cysalinApplySeq",tmptsbApplySeq),
					new SqlParameter("@cysalinDecideNo",tmptsbDecideNo),
					new SqlParameter("@cysalinDecideSeq",tmptsbDecideSeq)

                };

                //傳回 SQL Select 的 DataTable 表格物件
                DataTable rDataTable = MyLibrary.DataBaseExt.SelectQueryData(SQL, SP);

                return rDataTable;
            
        }
        /// <summary>
        /// Nothing to initialise: the class holds no fields.
        /// </summary>
        public cysalinReportPara02()
        {
            
        }
    }
}
