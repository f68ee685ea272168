/*
 * Reads travel-plan code records and their budget rows from SQL Server and returns them as
 * DataTables, integers or text. Each method builds fixed SQL text, binds its arguments as
 * SqlParameters and runs one query through DataBaseExt.SelectQueryData. No state is kept between
 * calls, so the methods can be called in any order. The two plan queries join codTrlPlanCode to
 * bgtTrlBudget on plan code and year. The other methods list department biz codes, compute the
 * next budget number, count existing rows, or return one database function result as text.
 */
using System;
using System.Linq;
using System.Data.SqlClient;
using System.Data;


using MyLibrary;   //--共用function
//--硬資料維護所使用的table 共用Class  查詢修改(出國計畫視同案號)

namespace DB.TrlCodeMaintain.DAT
{
    /// <summary>
    /// Has no fields, and every method opens its own query, so one instance can serve any number of
    /// calls.
    /// </summary>
    public class TrlCodeMaintain01
    {
        #region  TrlPlanCode  出差計畫視同案號

        //--powerbuilder q_object :  TrlPlanCode() 
        public DataTable   getData_codTrlPlanCode(int tmptsbYear )  //--br_TrlPlanMaintainByDep /br_TrlPlanMaintainByCysalinYear
        {
            // The INNER JOIN drops plans that have no budget row passing the bgtKind,
            // bgtSourceCode and bgtInputKind filters. A plan with several matching budget rows
            // comes back once per row. bgtTransferMoneyOld sums the kind '4' rows and matches on
            // bgtYear when bgtOutlayYear is null. bgtTransferMoney is the function sum minus this
            // row's bgtMoney, with null money read as 0: for example, 1200 - 1000 = 200.
            // BalanceMoney is the budget sum minus the pay sum, such as 1200 - 450 = 750, and
            // becomes 0 if either function yields null.
            string sqlcmd = @"

SELECT
      --codTrlPlanCode
CP.codCodeVer        as    AcodCodeVer ,
CP.plnTrlPlanCode    as    AplnTrlPlanCode,
CP.plnTrlPlanName    as    AplnTrlPlanName,
CP.plnPlanCode       as    AplnPlanCode,  --分支計畫代碼 

CP.plnLevel          as    AplnLevel,
CP.plnLevelEnd       as    AplnLevelEnd,
CP.codTrlKindCode    as    AcodTrlKindCode,
CP.codPrjNo          as    AcodPrjNo,
CP.plnAliasNo        as    AplnAliasNo,
CP.plnTrlKind        as    AplnTrlKind,
     --bgtTrlBudget                   
BT.bgtYear          as    BbgtYear,
BT.bgtNo            as    BbgtNo,
BT.bgtMarkUnitNo    as    BbgtMarkUnitNo,
BT.bgtMarkUserNo    as    BbgtMarkUserNo,
BT.bgtDepCode       as    BbgtDepCode,
BT.bgtWorkUnitNo    as    BbgtWorkUnitNo,
BT.bgtOutlayYear    as    BbgtOutlayYear,   
BT.bgtTrlAppCode    as    BbgtTrlAppCode,   
BT.bgtTrlPlanCode   as    BbgtTrlPlanCode,  
BT.bgtSourceCode as       BbgtSourceCode,
BT.bgtAccKind       as    BbgtAccKind,      
BT.bgtBizCode       as    BbgtBizCode,      
BT.bgtKind          as    BbgtKind,         
BT.bgtIndepFlag     as    BbgtIndepFlag,    
BT.bgtMoney         as    BbgtMoney,        
BT.bgtFreezeMoney   as    BbgtFreezeMoney,  
BT.bgtDate          as    BbgtDate,         
BT.bgtMemo          as    BbgtMemo,         
BT.PassFlag         as    BPassFlag,        
BT.PassDTime        as    BPassDTime,       
BT.PassUser         as    BPassUser,        
BT.bgsNo            as    BbgsNo,           
BT.CreateDTime      as    BCreateDTime,     
BT.CreateUser       as    BCreateUser,      
BT.ModifyDTime      as    BModifyDTime,     
BT.ModifyUser       as    BModifyUser,      
BT.acmYear          as    BacmYear,         
BT.acmNo            as    BacmNo,           
BT.acmNo1           as    BacmNo1,          
BT.acmNo2           as    BacmNo2,          
BT.acvNo            as    BacvNo,           
BT.acvNo1           as    BacvNo1,          
BT.acvNo2           as    BacvNo2           



--2016.05.18
,(
   --流用金額
select  ISNULL (SUM ( BT2. bgtMoney ),0 )  from bgtTrlBudget  BT2  where
--BT2 .bgtOutlayYear = CP. codCodeVer
ISNULL(BT2.bgtOutlayYear,BT2.bgtYear)=CP. codCodeVer
and BT2. bgtTrlPlanCode = CP . plnTrlPlanCode
and BT2. bgtKind ='4'
) as   bgtTransferMoneyOld 


-- '原預算數+留用' 扣除 原預算數 等於留用
,(dbo.fn_GetTrlPlanAppBudgetDTSum (CP.codCodeVer,NULL, CP.codCodeVer , CP.plnTrlPlanCode ,0 )  -  ISNULL(BT.bgtMoney,0)  )as  bgtTransferMoney


, dbo.fn_GetTrlPlanAppBudgetDTSum (CP.codCodeVer,NULL, CP.codCodeVer , CP.plnTrlPlanCode ,0 )  as TrlPlanAppBudgetSum    -- '原預算數+留用'

, dbo.fn_GetTrlPlanAppPayDTSum (CP.codCodeVer,NULL, CP.codCodeVer , CP.plnTrlPlanCode ,0 ) as ApplyPayMoney  --'會簽數'

, isnull ( (dbo .fn_GetTrlPlanAppBudgetDTSum ( CP.codCodeVer ,NULL,CP.codCodeVer, CP.plnTrlPlanCode, 0 ) 
          - dbo. fn_GetTrlPlanAppPayDTSum (CP.codCodeVer,NULL, CP.codCodeVer , CP.plnTrlPlanCode, 0 ) ) , 0 ) as   BalanceMoney  --'餘額'

FROM
dbo.codTrlPlanCode AS CP
INNER JOIN dbo.bgtTrlBudget AS BT ON 
                             CP.plnTrlPlanCode = BT.bgtTrlPlanCode     -- 預算檔的bgtTrlPlanCode有多筆
                         AND CP.codCodeVer =   BT.bgtOutlayYear        -- BT.bgtYear 有結轉問題                          
where 
    BT.bgtKind='3'   
AND BT.bgtSourceCode = '10'                   -- 原預算
AND BT.bgtInputKind = '出國計畫案登打介面'        -- 登打來源(由出國計畫代碼維護登打的)     
      
AND   CP.codCodeVer=@cysalinYear ";


            // The SQL placeholder is named @cysalinYear, but it takes tmptsbYear and is compared
            // with codCodeVer, not with any budget year column.
            SqlParameter[] para = 
            {
                new SqlParameter("@cysalinYear"  , tmptsbYear ),
                };


            // The caller gets the table exactly as the query shapes it, with every column carrying
            // its A or B prefix alias.
            return DataBaseExt.SelectQueryData(sqlcmd, para);
        }  //--getData_codTrlPlanCode

        //--powerbuilder q_object :  TrlPlanCode() 
        public DataTable getData_codTrlPlanCodeByKey(int tmpcodCodeVer, string tmpplnTrlPlanCode, int tmpbgtYear, int tmpbgtNo)  //--br_TrlPlanMaintainByDep /br_TrlPlanMaintainByCysalinYear
        {
            // Uses the same join and fixed filters as getData_codTrlPlanCode but has no computed
            // sums, and it adds the two plnModify columns. It narrows the result to one plan code
            // in one code version and one budget key (bgtYear, bgtNo).
            string sqlcmd  = @"

SELECT
      --codTrlPlanCode
CP.codCodeVer        as    AcodCodeVer ,
CP.plnTrlPlanCode    as    AplnTrlPlanCode,
CP.plnTrlPlanName    as    AplnTrlPlanName,
CP.plnPlanCode       as    AplnPlanCode,  --分支計畫代碼 
CP.plnLevel          as    AplnLevel,
CP.plnLevelEnd       as    AplnLevelEnd,
CP.codTrlKindCode    as    AcodTrlKindCode,
CP.codPrjNo          as    AcodPrjNo,
CP.plnAliasNo        as    AplnAliasNo,
CP.plnTrlKind        as    AplnTrlKind,
CP.plnModifyDate     as    AplnModifyDate,
CP.plnModifyPrjNo    as    AplnModifyPrjNo,

     --bgtTrlBudget                   
BT.bgtYear          as    BbgtYear,
BT.bgtNo            as    BbgtNo,
BT.bgtMarkUnitNo    as    BbgtMarkUnitNo,
BT.bgtMarkUserNo    as    BbgtMarkUserNo,
BT.bgtDepCode       as    BbgtDepCode,
BT.bgtWorkUnitNo    as    BbgtWorkUnitNo,
BT.bgtOutlayYear    as    BbgtOutlayYear,   
BT.bgtTrlAppCode    as    BbgtTrlAppCode,   
BT.bgtTrlPlanCode   as    BbgtTrlPlanCode,  
BT.bgtSourceCode as    BbgtSourceCode,
BT.bgtAccKind       as    BbgtAccKind,      
BT.bgtBizCode       as    BbgtBizCode,      
BT.bgtKind          as    BbgtKind,         
BT.bgtIndepFlag     as    BbgtIndepFlag,    
BT.bgtMoney         as    BbgtMoney,        
BT.bgtFreezeMoney   as    BbgtFreezeMoney,  
BT.bgtDate          as    BbgtDate,         
BT.bgtMemo          as    BbgtMemo,         
BT.PassFlag         as    BPassFlag,        
BT.PassDTime        as    BPassDTime,       
BT.PassUser         as    BPassUser,        
BT.bgsNo            as    BbgsNo,           
BT.CreateDTime      as    BCreateDTime,     
BT.CreateUser       as    BCreateUser,      
BT.ModifyDTime      as    BModifyDTime,     
BT.ModifyUser       as    BModifyUser,      
BT.acmYear          as    BacmYear,         
BT.acmNo            as    BacmNo,           
BT.acmNo1           as    BacmNo1,          
BT.acmNo2           as    BacmNo2,          
BT.acvNo            as    BacvNo,           
BT.acvNo1           as    BacvNo1,          
BT.acvNo2           as    BacvNo2           

FROM
dbo.codTrlPlanCode AS CP
INNER JOIN dbo.bgtTrlBudget AS BT 
    ON CP.plnTrlPlanCode = BT.bgtTrlPlanCode   
   and CP.codCodeVer =   BT.bgtOutlayYear            -- BT.bgtYear

where BT.bgtKind='3'   
AND   BT.bgtSourceCode = '10'                   -- 原預算
AND   BT.bgtInputKind = '出國計畫案登打介面'        -- 登打來源(由出國計畫代碼維護登打的)
AND   CP.codCodeVer=@codCodeVer 
AND   CP.plnTrlPlanCode=@plnTrlPlanCode
AND   BT.bgtYear=@bgtYear
AND   BT.bgtNo=@bgtNo";


            // Each SqlParameter name must match its placeholder in the SQL text exactly, because
            // binding is by name and not by position.
            SqlParameter[] para =  
            { 
                new SqlParameter("@codCodeVer"  , tmpcodCodeVer ),
                new SqlParameter("@plnTrlPlanCode"    , tmpplnTrlPlanCode  ),
                new SqlParameter("@bgtYear", tmpbgtYear  ),
                new SqlParameter("@bgtNo"    , tmpbgtNo     ),
                };


            return DataBaseExt.SelectQueryData(sqlcmd, para);
        }  //--getData_codTrlPlanCodeByKey

        //--powerbuilder q_object : BizCode() 
        public DataTable getData_bgtBizCode(int tmpcodCodeVer )  //--br_TrlPlanMaintainByDep /br_TrlPlanMaintainByCysalinYear
        {
            // The codCodeVer, stop-flag and '01' conditions sit in the ON clause, so every
            // department is still returned. Its dpzBizCode is null when it has no matching row.
            // Moving these conditions into a WHERE clause would drop those departments. A
            // department with several matching biz rows appears once per row.
            string sqlcmd = @"

SELECT DN.dptName, 
       DN.dptCode, 
       DB.dpzBizCode 
FROM   codDepartName DN 
       LEFT JOIN codDepBiz DB 
              ON DB.codCodeVer = @codCodeVer 
                 AND DN.dptCode = DB.dpzDepCode 
                 AND DB.dpzBizCode != '01' 
                 AND DB.dpzStopFlag = '0' "; 


            SqlParameter[] para = 
            {
                new SqlParameter("@codCodeVer"  , tmpcodCodeVer ),
                };


            return DataBaseExt.SelectQueryData(sqlcmd, para);
        }  //--getData_bgtBizCode

        //--powerbuilder q_object :  MaxbgtNo() 
        public int get_MaxbgtNo( int tmpbgtYear  )  //--br_TrlPlanMaintainByDep /br_TrlPlanMaintainByCysalinYear
        {
          
            // The numbering is per bgtYear: if the highest bgtNo for the year is 57, the result is
            // 58. A year with no rows gives ISNULL(NULL, 0) + 1 = 1.
            string sqlcmd = @"
       select ISNULL(Max(bgtno), 0)+1  as MaxbgtNo from bgtTrlBudget B
where  B.bgtYear=@bgtYear";


            SqlParameter[] para = 
           {
                new SqlParameter("@bgtYear"  , tmpbgtYear ),
                };

            // The aggregate query always yields one row, so the value comes from the first cell.
            DataTable dt = DataBaseExt.SelectQueryData(sqlcmd, para);

            // The else branch returns 1, the same value the SQL gives for a year with no budget
            // rows.
            if (dt.Rows.Count > 0)
                return  int.Parse( dt.Rows[0][0].ToString() ) ;
            else
                return 1;
        }  //--get_MaxbgtNo

        //--powerbuilder q_object :  	chk_have_actPlanApprovalData() 
        public int chk_have_actPlanApprovalData(int tmpacmYear ,string tmpplnTrlPlanCode )  
        {
          
            // Counts approval rows that match both acmYear and plan code, so a plan code used only
            // in another year counts as 0.
            string sqlcmd = @"
       select count(*) as Count from actPlanApproval
where acmYear =@acmYear  and plnTrlPlanCode=@plnTrlPlanCode  ";


            SqlParameter[] para = 
           {
                new SqlParameter("@acmYear"  , tmpacmYear ),
                new SqlParameter("@plnTrlPlanCode"  , tmpplnTrlPlanCode ),
                };

            // COUNT(*) returns one row even when nothing matches, so the first cell holds 0 in
            // that case.
            DataTable dt = DataBaseExt.SelectQueryData(sqlcmd, para);

            // The raw count is returned, not a flag, and callers decide what a nonzero value
            // means.
            if (dt.Rows.Count > 0)
                return int.Parse(dt.Rows[0][0].ToString());
            else
                return 0 ;
        }  //--chk_have_actPlanApprovalData

        //--True then 表示已經有出差代碼資料
        public int chk_have_codTrlPlanCodeData(int tmpcodCodeVer,string tmpplnTrlPlanCode)
        {
            // Both the code version and the plan code must match, so the same plan code under
            // another codCodeVer is not counted.
            string sqlcmd = @"
       select count(*) as Count from codTrlPlanCode
where codCodeVer =@codCodeVer  and plnTrlPlanCode=@plnTrlPlanCode  ";


            SqlParameter[] para = 
           {
                new SqlParameter("@codCodeVer"  ,tmpcodCodeVer ),
                new SqlParameter("@plnTrlPlanCode"  ,tmpplnTrlPlanCode  ),
                };

            // As with the other counts, the single aggregate row is read and its cell is parsed
            // back to int.
            DataTable dt = DataBaseExt.SelectQueryData(sqlcmd, para);

            if (dt.Rows.Count > 0)
                return int.Parse(dt.Rows[0][0].ToString());
            else
                return 0;
        }  //--chk_have_codTrlPlanCodeData


        //------2016.05.03 共用---開始---
        public string Get_fn_GetTrlPlanAppOverCheckBudget(int codCodeVer, string plnTrlPlanCode ,int acmYear=0, int plnTrlAppCode=0)
        {
          
            // Placeholders in braces are replaced as text before the query runs. Numbers are
            // written straight into the SQL, while the plan code stays a bound parameter. For
            // example, codCodeVer 105, acmYear 0 and plnTrlAppCode 5 produce
            // fn_GetTrlPlanAppOverCheckBudget(105,@plnTrlPlanCode,default,5, 0).
            string sqlcmd = @"SELECT dbo.fn_GetTrlPlanAppOverCheckBudget({@codCodeVer},{@plnTrlPlanCode},{@acmYear},{@plnTrlAppCode}, 0) as D";


            if (codCodeVer>0)
                sqlcmd=sqlcmd.Replace("{@codCodeVer}",codCodeVer.ToString ());

            // An acmYear of zero or less becomes the SQL keyword default, so the function's own
            // default value for that argument is used.
            if (acmYear>0)
                sqlcmd=sqlcmd.Replace("{@acmYear}",acmYear.ToString());
            else
                sqlcmd=sqlcmd.Replace("{@acmYear}","default");

            // The plan code is a string, so it is swapped for a real parameter name rather than
            // pasted into the SQL text.
            sqlcmd=sqlcmd.Replace("{@plnTrlPlanCode}","@plnTrlPlanCode");


            // plnTrlAppCode follows the same rule as acmYear: zero or less passes default to the
            // function.
            if (plnTrlAppCode>0)
                sqlcmd=sqlcmd.Replace("{@plnTrlAppCode}",plnTrlAppCode.ToString());
            else
                sqlcmd=sqlcmd.Replace("{@plnTrlAppCode}","default");


            // The cast to object lets the ?? operator turn a null plan code into DBNull.Value.
            // This passes SQL NULL, since a parameter left with a C# null value would not be sent.
            SqlParameter[] para = 
           {
                new SqlParameter("@plnTrlPlanCode"  ,(object)plnTrlPlanCode ?? DBNull.Value ),
                };

            DataTable dt = DataBaseExt.SelectQueryData(sqlcmd, para);

            // Returns the first cell as text, whatever type the function returns, so callers must
            // parse or compare the string themselves.
            return dt.Rows[0][0].ToString();
        }
        //------2016.05.03 共用---結束---

        #endregion TrlPlanCode

    }//--class
}//-namespace
