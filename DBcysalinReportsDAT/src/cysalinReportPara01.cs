/*
 * Loads one entrustment record as a single report row, joined to its apply, decision detail and
 * plan-code rows, with coded answers turned into Chinese labels. SelectData gets the fixed query
 * from SelectAnySQL with empty select, where and order parts. It then binds the five int key
 * values to the @-parameters named in the query's WHERE clause and hands query and parameters to
 * MyLibrary.DataBaseExt.SelectQueryData. The class has no fields, so calls share no state and need
 * no set order.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace DB.cysalinReports.DAT
{
    /// <summary>
    /// Each row lists the Chinese-aliased columns first and the five raw key columns last, so the
    /// year comes back three times: as 會計年度, as 會簽年度 and as plain cysalinYear. The plan name comes
    /// from the codPlanCode row whose codCodeVer equals the decision detail's year. Unqualified
    /// columns such as ContractMoney or isAuth must keep unique names across the four joined
    /// tables, since SQL Server rejects an ambiguous column name.
    /// </summary>
    public class cysalinReportPara01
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

            // Inner joins to cysalinApply, cysalinDecideDtl and codPlanCode mean a record with no matching
            // apply, decision detail or plan code for that year returns no row at all. The five
            // WHERE parameters match the full key, so the result holds at most one row per
            // matching join.
            string tmpSQL = @"
SELECT tsbficEntrustPara.cysalinYear AS 會計年度
		,tsbficEntrustPara.cysalinYear AS 會簽年度
		,cysalinApply.cysalinApplyWordNum AS 動支編號
		,tsbficEntrustPara.cysalinDecideSeq AS 子案號
		,cysalinDecideDtl.briraViaName AS 受委辦單位
		,cysalinApply.cysalinTrustSubsidyName AS 用途說明
		,('['+cysalinDecideDtl.cysalinPlanCode+']'+' '+codPlanCode.plnPlanName) AS 預算科目
		,ContractMoney  AS 合約金額
		,isUnContractMoney AS 無合約金額
		,(CASE WHEN EntrustSelectMode='1' THEN '直接委辦' 
		WHEN  EntrustSelectMode='2' THEN '公開徵選'
		ELSE '' END
		)AS 徵選方式
		,DirectEntrustCause AS 直接委辦之原因
		,SelectProcessMode AS 辦理方式
		,UnContractCause AS 無簽約原因
		,ContractDate AS 委辦日期
		,OverContractDateCause AS 逾期簽約之原因
		,ContractBDate AS 完成時間預定
		,ContractEDate AS 完成時間實際
		,OverFinishDateCause AS 逾期完成原因
		,(CASE WHEN isAuth='1' THEN '行政及政策類' 
		WHEN isAuth='2' THEN '科學及技術類' 
		WHEN  isAuth='3' THEN '其他委託事項'
		ELSE '' END
		)AS 委託辦理事項類別
		,(CASE WHEN isReport='0' THEN '無'
		  WHEN isReport='1' THEN '有'
		  ELSE '' END
		)AS 有無報告
		,isReportCause AS 有無報告原因
		,(CASE WHEN isJudge='0' THEN '無'
		  WHEN isJudge='1' THEN '有'
		  ELSE '' END
		)AS 有無評審
		,isJudgeCause AS 有無評審原因
		,(CASE WHEN isGov='0' THEN '否'
		  WHEN isGov='1' THEN '是'
		  ELSE '' END
		) AS 是否按政府採購法辦理
		,isGovCause AS  是否按政府採購法原因
		,(CASE WHEN isProc='1' THEN '存參'
		  WHEN isProc='2' THEN '納入計畫實施'
		  WHEN isProc='3' THEN '其他'
		  WHEN isProc='4' THEN '無需填寫'
		  ELSE '' END
		)  AS 委託事項處理
		,isProcCause  AS 委託事項處理原因
		,(CASE WHEN isCheck='0' THEN '否'
		  WHEN isCheck='1' THEN '是'
		  ELSE '' END
		)  AS 是否派員就地抽查
		,(CASE WHEN ISNULL(isCheckattachFilesCode,'')='' THEN '無'
		  ELSE '有' END
		) AS 檔案上傳
		,isCheckMemo AS 備註
		,(CASE WHEN ExpenseDocKind='1' THEN '原始憑證'
		  WHEN ExpenseDocKind='2' THEN '領據'
		  ELSE '' END
		)  AS 支出憑證之種類
		,(CASE WHEN isApplyInspect='0' THEN '無'
		  WHEN isApplyInspect='1' THEN '有'
		  ELSE '' END
		) AS 支出憑證有無申請就地審計
		,(CASE WHEN isClose='0' THEN '否'
		  WHEN isClose='1' THEN '是'
		  ELSE '' END
		)  AS 計畫結案與否
		,CloseDate AS 結案日期
		,unfinishMemo AS 計畫未完成原因
		,unfinishMoney AS 計畫未完成金額
		,(CASE WHEN isBenefitFlag='0' THEN '無'
		  WHEN isBenefitFlag='1' THEN '有'
		  ELSE '' END
		) AS 有無訂定計畫執行效益衡量指標
		,(CASE WHEN isReachBenefit='0' THEN '否'
		  WHEN isReachBenefit='1' THEN '是'
		  ELSE '' END
		)  AS 是否達成逾期效益及內容
		,(CASE WHEN isMutiPlan='0' THEN '無'
		  WHEN isMutiPlan='1' THEN '有'
		  ELSE '' END
		) AS 原訂當年度完成多年期計畫
		,(CASE WHEN isFinishMutiPlan='0' THEN '否'
		  WHEN isFinishMutiPlan='1' THEN '是'
		  ELSE '' END
		)  AS 原訂當年度完成多年期計畫是否如期完成
		,(CASE WHEN MutiPlanMode='1' THEN '延宕完成'
		  WHEN MutiPlanMode='2' THEN '註銷計畫'
		  ELSE '' END
		) AS 多年期計畫的完成狀況
		,unfinishCause AS 多年期計畫未完成原因
		,ExcuteEffects AS 執行績效
		,(CASE WHEN isThreeYSamePlan='0' THEN '否 (以下免填)'
		  WHEN isThreeYSamePlan='1' THEN '是'
		  ELSE '' END
		)  AS 是否為連續三年委辦同一單位之計畫
		,(CASE WHEN isThreeYSamePlan='0' THEN '(免填)'
		  ELSE ContinuteCause END
		)  AS 連續委辦之原因
		,LastYSubMoney AS 上年度委辦經費
		,BeforeLastYSubMoney AS 前年度委辦經費
		--,EntrustMemo AS 備註
		,attachFilesCode AS 檔案上傳附件代碼
		,(CASE WHEN tsbficEntrustPara.cysalinPassFlag='0' THEN '否'
		  WHEN tsbficEntrustPara.cysalinPassFlag='1' THEN '是'
		  ELSE '' END
		) AS 審核狀態
		,tsbficEntrustPara.inspect AS 就地審計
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
      ,tsbficEntrustPara.cysalinYear
	  ,tsbficEntrustPara.cysalinApplyNo
	  ,tsbficEntrustPara.cysalinApplySeq 
      ,tsbficEntrustPara.cysalinDecideNo 
      ,tsbficEntrustPara.cysalinDecideSeq
      --,tsbficEntrustPara.briraViaNo 
      --,tsbficEntrustPara.briraViaKind 
	  --,tsbficEntrustPara.cysalinCreateDTime
      --,tsbficEntrustPara.cysalinCreateUser
      --,tsbficEntrustPara.cysalinModifyDTime
      --,tsbficEntrustPara.cysalinModifyUser
	  --,tsbficEntrustPara.cysalinPassDTime
      --,tsbficEntrustPara.cysalinPassUser
      --,tsbficEntrustPara.cysalinHostName

  FROM tsbficEntrustPara 
  JOIN cysalinApply  ON tsbficEntrustPara.cysalinYear=cysalinApply.cysalinYear 
  AND tsbficEntrustPara.cysalinApplyNo=cysalinApply.cysalinApplyNo
 
  JOIN cysalinDecideDtl ON  tsbficEntrustPara.cysalinYear=cysalinDecideDtl.cysalinYear
  AND tsbficEntrustPara.cysalinApplyNo=cysalinDecideDtl.cysalinApplyNo
  AND tsbficEntrustPara.cysalinApplySeq=cysalinDecideDtl.cysalinApplySeq
  AND tsbficEntrustPara.cysalinDecideNo=cysalinDecideDtl.cysalinDecideNo
  AND tsbficEntrustPara.cysalinDecideSeq=cysalinDecideDtl.cysalinDecideSeq

  JOIN codPlanCode ON cysalinDecideDtl.cysalinYear=codPlanCode.codCodeVer
  AND cysalinDecideDtl.cysalinPlanCode=codPlanCode.plnPlanCode

  WHERE tsbficEntrustPara.cysalinYear=@cysalinYear
  AND tsbficEntrustPara.cysalinApplyNo=@cysalinApplyNo
  AND tsbficEntrustPara.cysalinApplySeq=@cysalinApplySeq
  AND tsbficEntrustPara.cysalinDecideNo=@cysalinDecideNo
  AND tsbficEntrustPara.cysalinDecideSeq=@cysalinDecideSeq

";

            // Every CASE in the query gives an empty string for a code it does not list, NULL
            // included: EntrustSelectMode '2' gives 公開徵選, while '3' gives ''. When
            // isThreeYSamePlan is '0' the cause column shows (免填); any other value, NULL too,
            // shows ContinuteCause. When isPayAbroadExpenses is '0', both abroad follow-up columns
            // show (免填). The budget label for code A1 and name X is [A1] X, and a NULL in either
            // part makes it NULL under SQL Server's default concatenation rule. The three
            // arguments go to SelectExtension unchanged.
            return MyLibrary.DataBaseExt.SelectExtension(tmpSQL, pSELECT, pWHERE, pORDER);

        }
        /// <summary>
        /// 取得查詢過濾條件
        /// </summary>
        /// <param name="pSearchValue">查詢欄位，傳入搜尋用陣列</param>
        /// <returns>過濾條件 tmpSearchSql 語法，目前固定為空字串</returns>
        private string GetSearchFilterSQL(Dictionary<string, string> pSearchValue)
        {
            // pSearchValue is never read, so any argument, null included, gives the same empty
            // result.
            string tmpSearchSql = "";

            return tmpSearchSql;

        }

        /// <summary>
        /// The five values bind by name, so each name here must match the query text exactly. If a
        /// name is changed on only one side, SQL Server reports an undeclared variable. Because the
        /// arguments are int variables rather than a literal 0, the SqlParameter(string, object)
        /// constructor is chosen and the type is inferred as Int. A zero key is therefore sent as
        /// the value 0. A NULL or empty isCheckattachFilesCode shows as 無 and anything else as 有.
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
        /// Nothing to set up, since the class holds no fields.
        /// </summary>
        public cysalinReportPara01()
        {
            
        }
    }
}
