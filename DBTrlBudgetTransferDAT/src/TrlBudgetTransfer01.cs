/*
 * Data-access methods for budget transfer sets, each building parameterised SQL and handing it
 * with its parameters to DataBaseExt.SelectQueryData, which returns a DataTable. A transfer set is
 * a bgtTrlBudgetSet row, and its lines are bgtTrlBudget rows joined on year and bgsNo. A negative
 * bgtMoney marks the outflow side and a zero or positive one the inflow side. The list query
 * filters sets by plan and approval code, while the detail methods read one set by year and
 * number. Other methods reserve sequence numbers inside their own transaction, recompute approval
 * totals, call a database check function, and compare plan codes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using MyLibrary;
using System.Data.SqlClient;

namespace DB.TrlBudgetTransfer.DAT
{
    public class TrlBudgetTransfer01
    {

        /// <summary>
        /// Returns every transfer set of tmpYear that has at least one outflow or inflow line
        /// matching the filters, newest bgsNo first. Each row also carries a ready-made HTML Memo
        /// and the comma-joined line memos in MemoSub.
        /// </summary>
        public DataTable getData_bgtBudgetSet(int tmpYear, Dictionary<string, string> pSearchValue)
        {
            List<System.Data.SqlClient.SqlParameter> listSqlPara = new List<SqlParameter>();
            listSqlPara.Add(new SqlParameter("@tmpYear", tmpYear));

            string tmpkey = "";
            // Both filter parameters are always sent, since the SQL below always reads them. A null
            // or empty dictionary, like a missing or empty value, means "no filter".
            if (pSearchValue == null)
                pSearchValue = new Dictionary<string, string>();

            tmpkey = "bgtTrlPlanCode"; // 流入 流出
            // A non-empty code becomes a prefix filter in the SQL. For example, "301" matches line
            // codes "301" and "30101", while DBNull turns into LIKE '%', which matches any
            // non-null code.
            if (pSearchValue.ContainsKey(tmpkey) && (!(string.IsNullOrEmpty(pSearchValue[tmpkey]))))
                listSqlPara.Add(new SqlParameter("@bgtTrlPlanCode", pSearchValue[tmpkey]));
            else
                listSqlPara.Add(new SqlParameter("@bgtTrlPlanCode", DBNull.Value));

            // The approval code is compared for exact equality, and DBNull disables this filter.
            tmpkey = "bgtTrlAppCode"; // 流入 流出
            if (pSearchValue.ContainsKey(tmpkey) && (!(string.IsNullOrEmpty(pSearchValue[tmpkey]))))
                listSqlPara.Add(new SqlParameter("@bgtTrlAppCode", pSearchValue[tmpkey]));
            else
                listSqlPara.Add(new SqlParameter("@bgtTrlAppCode", DBNull.Value));

            // The amount in Memo is formatted with CONVERT style 1, which adds thousands
            // separators and two decimals, and a trailing ".00" is then removed. For example,
            // 12345 becomes "12,345.00" and then "12,345". Each Out_/In_ subquery uses TOP 1 with
            // no ORDER BY, so a set with several lines on one side shows only one of them. FOR XML
            // PATH('') joins the kind-4 line memos, each with a trailing comma, as in "A,B,".
            string mySql = @"

select 

  ('[流出]'+ isnull(D.Out_plnTrlPlanName,'')  + '<span style=""color:#cc7a00"">'  +isnull(D.Out_plnTrlAppName,'')+ '</span>'+ '<br/>'
 + '[流入]' +isnull(D.In_plnTrlPlanName,'')   + '<span style=""color:#cc7a00"">'  +isnull(D.In_plnTrlAppName,'')+ '</span>'+ '<br/>'
 + '[金額]'+ '<span style=""color:#B00000"">' + Replace(Convert(Varchar(30),CONVERT(money,isnull(In_bgtMoney,0)),1),'.00','')  +'元'+ '</span>'   --流出不指定會議會撈不到錢因此用流入金額
 
  ) as Memo
    
	,D.*
 
 from (
    ----- [內層起始]

SELECT 
--*
S.bgsYear           as  AbgsYear,
S.bgsNo             as  AbgsNo,
S.bgsDate           as  AbgsDate,
S.bgsCreateDTime    as  AbgsCreateDTime,
S.bgsCreateUser     as  AbgsCreateUser,
S.bgsModifyDTime    as  AbgsModifyDTime,
S.bgsModifyUser     as  AbgsModifyUser,
S.bgsOutlayYear     as  AbgsOutlayYear,
S.bgsBgtSourceCode  as  AbgsBgtSourceCode,
S.bgsKind           as  AbgsKind,
S.bgsValKind        as  AbgsValKind,
S.bgsTotal          as  AbgsTotal,
S.bgsMemo           as  AbgsMemo,
S.acmYear           as  AacmYear,
S.acmNo             as  AacmNo,
S.acmNo1            as  AacmNo1,
S.acmNo2            as  AacmNo2,
S.acvNo             as  AacvNo,
S.acvNo1            as  AacvNo1,
S.acvNo2            as  AacvNo2,
S.acmNoPrv          as  AacmNoPrv




,(SELECT TOP 1 Z.plnTrlPlanName 
  FROM codTrlPlanCode Z JOIN bgtTrlBudget B ON Z.codCodeVer=ISNULL(B.bgtOutlayYear,B.bgtYear) AND Z.plnTrlPlanCode=B.bgtTrlPlanCode
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney<0  
  ) as Out_plnTrlPlanName
,(SELECT TOP 1 Z.plnTrlAppName 
  FROM actPlanApproval Z JOIN bgtTrlBudget B ON Z.acmYear=B.bgtYear AND Z.plnTrlAppCode=B.bgtTrlAppCode 
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney<0  
  ) as Out_plnTrlAppName
,(SELECT TOP 1 B.bgtMoney
  FROM actPlanApproval Z JOIN bgtTrlBudget B ON Z.acmYear=B.bgtYear AND Z.plnTrlAppCode=B.bgtTrlAppCode 
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney<0  
  ) as Out_bgtMoney

,(SELECT TOP 1 Z.plnTrlPlanName 
  FROM codTrlPlanCode Z JOIN bgtTrlBudget B ON Z.codCodeVer=ISNULL(B.bgtOutlayYear,B.bgtYear) AND Z.plnTrlPlanCode=B.bgtTrlPlanCode
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney>=0  
  ) as In_plnTrlPlanName
,(SELECT TOP 1 Z.plnTrlAppName 
  FROM actPlanApproval Z JOIN bgtTrlBudget B ON Z.acmYear=B.bgtYear AND Z.plnTrlAppCode=B.bgtTrlAppCode 
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney>=0  
  ) as In_plnTrlAppName
,(SELECT TOP 1  B.bgtMoney
  FROM actPlanApproval Z JOIN bgtTrlBudget B ON Z.acmYear=B.bgtYear AND Z.plnTrlAppCode=B.bgtTrlAppCode 
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney>=0  
  ) as In_bgtMoney

, (
   select  BT.bgtMemo +',' from  bgtTrlBudget as BT
  where BT.bgtYear = S.bgsYear 
   AND BT.bgsNo = S.bgsNo
   AND bt.bgtKind =4  --限定流用
    for xml path('')
 )  as MemoSub



FROM bgtTrlBudgetSet S
WHERE S.bgsYear=@tmpYear 
AND 
(
     EXISTS (SELECT * FROM bgtTrlBudget B
             WHERE B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney<0 --查流出              
                  --  AND ISNULL(B.bgtOutlayYear,B.bgtYear)=@tmpYear   --鎖定的話 bgtTrlBudget 的bgtOutlayYear 跟 @tmpYear 年不同會查不到  
					AND B.bgtTrlPlanCode LIKE    ISNULL(@bgtTrlPlanCode,'')  +  '%'    --AND B.bgtTrlPlanCode LIKE '301'+'%' 
			        AND (B.bgtTrlAppCode = @bgtTrlAppCode	or   @bgtTrlAppCode is NULL) 		    --8
		   ) 
    OR 
     EXISTS (SELECT * FROM bgtTrlBudget B
             WHERE B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney>=0 --查流入              
                 --   AND ISNULL(B.bgtOutlayYear,B.bgtYear)=@tmpYear       --鎖定的話 bgtTrlBudget 的bgtOutlayYear 跟 @tmpYear 年不同會查不到
					AND B.bgtTrlPlanCode LIKE ISNULL(@bgtTrlPlanCode,'') +'%' 
			        AND (B.bgtTrlAppCode =@bgtTrlAppCode	or   @bgtTrlAppCode is NULL) 
		    )
			
)	
    ----- [內層結束]
) D
order by AbgsNo   desc 
";

            // The outer query adds Memo in front of every inner column (D.*), so callers get both
            // the HTML text and the raw fields.
            return DataBaseExt.SelectQueryData(mySql, listSqlPara.ToArray());
        }


        /// <summary>
        /// Reads a single set by year and bgsNo for editing. Besides names, it returns each side's
        /// plan code, approval code, amount and outlay year, and Memo here is the comma-joined list
        /// of kind-4 line memos.
        /// </summary>
        public DataTable getData_bgtBudgetSet_M(int tmpYear, int tmpbgsNo)
        {
            List<System.Data.SqlClient.SqlParameter> listSqlPara = new List<SqlParameter>();
            listSqlPara.Add(new SqlParameter("@tmpYear", tmpYear));
            listSqlPara.Add(new SqlParameter("@bgsNo", tmpbgsNo));
            // An unknown year and number pair gives an empty table. Side values come from TOP 1
            // subqueries, so they are NULL when that side has no matching line.
            string mySql = @"
SELECT 
--*
S.bgsYear           as  AbgsYear,
S.bgsNo             as  AbgsNo,
S.bgsDate           as  AbgsDate,
S.bgsCreateDTime    as  AbgsCreateDTime,
S.bgsCreateUser     as  AbgsCreateUser,
S.bgsModifyDTime    as  AbgsModifyDTime,
S.bgsModifyUser     as  AbgsModifyUser,
S.bgsOutlayYear     as  AbgsOutlayYear,
S.bgsBgtSourceCode  as  AbgsBgtSourceCode,
S.bgsKind           as  AbgsKind,
S.bgsValKind        as  AbgsValKind,
S.bgsTotal          as  AbgsTotal,
S.bgsMemo           as  AbgsMemo,
S.acmYear           as  AacmYear,
S.acmNo             as  AacmNo,
S.acmNo1            as  AacmNo1,
S.acmNo2            as  AacmNo2,
S.acvNo             as  AacvNo,
S.acvNo1            as  AacvNo1,
S.acvNo2            as  AacvNo2,
S.acmNoPrv          as  AacmNoPrv


, (SELECT TOP 1 B.bgtOutlayYear
  FROM  bgtTrlBudget B where
  B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney<0  
  ) as Out_bgtOutlayYear


, (SELECT TOP 1 Z.plnTrlPlanCode 
  FROM codTrlPlanCode Z JOIN bgtTrlBudget B ON Z.codCodeVer=ISNULL(B.bgtOutlayYear,B.bgtYear) AND Z.plnTrlPlanCode=B.bgtTrlPlanCode
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney<0  
  ) as Out_plnTrlPlanCode


,(SELECT TOP 1 Z.plnTrlPlanName 
  FROM codTrlPlanCode Z JOIN bgtTrlBudget B ON Z.codCodeVer=ISNULL(B.bgtOutlayYear,B.bgtYear) AND Z.plnTrlPlanCode=B.bgtTrlPlanCode
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney<0  
  ) as Out_plnTrlPlanName


  ,(SELECT TOP 1 Z.plnTrlAppCode 
  FROM actPlanApproval Z JOIN bgtTrlBudget B ON Z.acmYear=B.bgtYear AND Z.plnTrlAppCode=B.bgtTrlAppCode 
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney<0  
  ) as Out_plnTrlAppCode



,(SELECT TOP 1 Z.plnTrlAppName 
  FROM actPlanApproval Z JOIN bgtTrlBudget B ON Z.acmYear=B.bgtYear AND Z.plnTrlAppCode=B.bgtTrlAppCode 
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney<0  
  ) as Out_plnTrlAppName


,(SELECT TOP 1 B.bgtMoney
  FROM actPlanApproval Z JOIN bgtTrlBudget B ON Z.acmYear=B.bgtYear AND Z.plnTrlAppCode=B.bgtTrlAppCode 
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney<0  
  ) as Out_bgtMoney



  ,(SELECT TOP 1 B.bgtOutlayYear
  FROM  bgtTrlBudget B where
  B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney>0  
  ) as In_bgtOutlayYear



  
,(SELECT TOP 1 Z.plnTrlPlanCode 
  FROM codTrlPlanCode Z JOIN bgtTrlBudget B ON Z.codCodeVer=ISNULL(B.bgtOutlayYear,B.bgtYear) AND Z.plnTrlPlanCode=B.bgtTrlPlanCode
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney>=0  
  ) as In_plnTrlPlanCode


,(SELECT TOP 1 Z.plnTrlPlanName 
  FROM codTrlPlanCode Z JOIN bgtTrlBudget B ON Z.codCodeVer=ISNULL(B.bgtOutlayYear,B.bgtYear) AND Z.plnTrlPlanCode=B.bgtTrlPlanCode
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney>=0  
  ) as In_plnTrlPlanName


  ,(SELECT TOP 1 Z.plnTrlAppCode 
  FROM actPlanApproval Z JOIN bgtTrlBudget B ON Z.acmYear=B.bgtYear AND Z.plnTrlAppCode=B.bgtTrlAppCode 
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney>=0  
  ) as In_plnTrlAppCode


,(SELECT TOP 1 Z.plnTrlAppName 
  FROM actPlanApproval Z JOIN bgtTrlBudget B ON Z.acmYear=B.bgtYear AND Z.plnTrlAppCode=B.bgtTrlAppCode 
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney>=0  
  ) as In_plnTrlAppName



,(SELECT TOP 1  B.bgtMoney
  FROM actPlanApproval Z JOIN bgtTrlBudget B ON Z.acmYear=B.bgtYear AND Z.plnTrlAppCode=B.bgtTrlAppCode 
  AND B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney>=0  
  ) as In_bgtMoney

, (
   select  BT.bgtMemo +',' from  bgtTrlBudget as BT
  where BT.bgtYear = S.bgsYear 
   AND BT.bgsNo = S.bgsNo
   AND bt.bgtKind =4  --限定流用
    for xml path('')
 )  as Memo


FROM bgtTrlBudgetSet S
WHERE S.bgsYear=@tmpYear  And bgsNo=@bgsNo

--AND 
--(
  --   EXISTS (SELECT * FROM bgtTrlBudget B
    --         WHERE B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney<0 --查流出              
      --              AND ISNULL(B.bgtOutlayYear,B.bgtYear)=@tmpYear
				--	AND B.bgtTrlPlanCode LIKE    ISNULL(@bgtTrlPlanCode,'')  +  '%'    --AND B.bgtTrlPlanCode LIKE '301'+'%' 
			    --    AND (B.bgtTrlAppCode = @bgtTrlAppCode	or   @bgtTrlAppCode is NULL) 		    --8
		  -- ) 
   -- OR 
     --EXISTS (SELECT * FROM bgtTrlBudget B
       --      WHERE B.bgtYear=S.bgsYear and B.bgsNo=S.bgsNo AND B.bgtMoney>=0 --查流入              
         --           AND ISNULL(B.bgtOutlayYear,B.bgtYear)=@tmpYear    --B.bgtTrlPlanCode LIKE '109'+'%' 
				--	AND B.bgtTrlPlanCode LIKE ISNULL(@bgtTrlPlanCode,'') +'%' 
			  --      AND (B.bgtTrlAppCode =@bgtTrlAppCode	or   @bgtTrlAppCode is NULL) 
		   -- )
			
--)	

";

            return DataBaseExt.SelectQueryData(mySql, listSqlPara.ToArray());
        }



        /// <summary>
        /// Returns all kind-4 lines of one set from bgtTrlBudget, with every column.
        /// </summary>
        public DataTable getData_bgtTrlBudgetBySet(int tmpYear, int tmpbgsNo)
        {
            List<System.Data.SqlClient.SqlParameter> listSqlPara = new List<SqlParameter>();
            listSqlPara.Add(new SqlParameter("@tmpYear", tmpYear));
            listSqlPara.Add(new SqlParameter("@bgsNo", tmpbgsNo));
            string mySql = @"
select *  from bgtTrlBudget  BT

where  BT.bgtYear =@tmpYear  
   and BT.bgsNo=@bgsNo
    and bt.bgtKind=4";

            return DataBaseExt.SelectQueryData(mySql, listSqlPara.ToArray());
        }


        /// <summary>
        /// Same filter as getData_bgtTrlBudgetBySet, but it reads the bgtBudget table instead.
        /// </summary>
        public DataTable getData_bgtBudgetBySet(int tmpYear, int tmpbgsNo)
        {
            List<System.Data.SqlClient.SqlParameter> listSqlPara = new List<SqlParameter>();
            listSqlPara.Add(new SqlParameter("@tmpYear", tmpYear));
            listSqlPara.Add(new SqlParameter("@bgsNo", tmpbgsNo));
            string mySql = @"
select *  from bgtBudget  BT
where  BT.bgtYear =@tmpYear  
   and BT.bgsNo=@bgsNo
    and bt.bgtKind=4";

            return DataBaseExt.SelectQueryData(mySql, listSqlPara.ToArray());
        }


        /// <summary>
        /// Builds dropdown items of approval codes for a year, optionally limited to one plan code.
        /// tmpplnTrlPlanCode must not be null, because .Length is read.
        /// </summary>
        public DataTable get_TrlAppCode_ByPlanCode(int tmpacmYear, string tmpplnTrlPlanCode)
        {
            List<System.Data.SqlClient.SqlParameter> listSqlPara = new List<SqlParameter>();
            listSqlPara.Add(new SqlParameter("@acmYear", tmpacmYear));

            // An empty string sends DBNull, which makes the SQL return every approval of the year.
            if (tmpplnTrlPlanCode.Length > 0)
                listSqlPara.Add(new SqlParameter("@plnTrlPlanCode", tmpplnTrlPlanCode));
            else
                listSqlPara.Add(new SqlParameter("@plnTrlPlanCode", DBNull.Value));

            // IText puts the code in brackets before the name, so code 8 becomes "【8】 " followed
            // by the name. DISTINCT removes repeated code and name pairs.
            string mySql = @"
select distinct
     -- P.plnTrlAppName  as IText,
'【'+ Convert(nvarchar(10),  P.plnTrlAppCode)+'】' +' '+ P.plnTrlAppName  as IText,
	P.plnTrlAppCode  as Ivalue

from actPlanApproval  P

--where  P.acmYear =105  
 --and P.plnTrlPlanCode=103
where  P.acmYear =@acmYear  
 and ( P.plnTrlPlanCode=@plnTrlPlanCode  or @plnTrlPlanCode IS NULL )

";

            return DataBaseExt.SelectQueryData(mySql, listSqlPara.ToArray());
        }


        /// <summary>
        /// Reserves sequence numbers through ToolsFun.MsDbFun.GetDbTableYearInc on a private
        /// connection, and returns the value from the first call. Both calls share one transaction,
        /// which is committed before returning, and the connection is closed in finally whether or
        /// not a call throws.
        /// </summary>
        public int getSystemNo(string TsbleName, string Key_YearName, string Key_NoName, int count, int tmpDefault_Year, string tmpConnectionTxt)
        {
            SqlConnection Conn = new SqlConnection(tmpConnectionTxt);
            SqlTransaction ts = null;
            Conn.Open();
            ts = Conn.BeginTransaction();
            try
            {
                int ifAppNo_Cou_1 = ToolsFun.MsDbFun.GetDbTableYearInc(TsbleName, Key_YearName, tmpDefault_Year,
                                                                Key_NoName, 1, false, ref Conn, ref ts);

                // When more than one number is requested, a second call passes first + count − 1
                // as its increment argument. For example, count 3 with a first result of 10 passes
                // 12.
                if (count > 1)
                {
                    int ifAppNo_Cou_0 = ToolsFun.MsDbFun.GetDbTableYearInc(TsbleName, Key_YearName, tmpDefault_Year,
                                                               Key_NoName, ifAppNo_Cou_1 + count - 1, false, ref Conn, ref ts);
                }

                // The commit must come before return, because the finally block closes the
                // connection.
                ts.Commit();

                return ifAppNo_Cou_1;
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                Conn.Close();
            }
        }


        /// <summary>
        /// 更新 actPlanApproval 的 appTrlVirement 為該行政科目流用金額合計
        /// </summary>
        /// <param name="tmpacmYear"></param>
        /// <param name="tmpLS_bgtTrlAppCode"></param>
        public void Update_actPlanApproval(int tmpacmYear, List<int> tmpLS_bgtTrlAppCode)
        {
            List<System.Data.SqlClient.SqlParameter> listSqlPara = new List<SqlParameter>();
            listSqlPara.Add(new SqlParameter("@acmYear", tmpacmYear));


            string mySql = "";

            // An empty list leaves mySql as an empty string, which is still passed to
            // SelectQueryData.
            if (tmpLS_bgtTrlAppCode.Count > 0)
            {

                for (int lp = 0; lp < tmpLS_bgtTrlAppCode.Count; lp++)
                {
                    // Numbered parameter names keep the statements apart. Codes [5, 9] give
                    // @plnTrlAppCode0 = 5 and @plnTrlAppCode1 = 9, and all statements share
                    // @acmYear.
                    string tmpkey = "@plnTrlAppCode" + lp;


                    // SUM over no matching kind-4 lines yields NULL, so an approval with no
                    // transfers gets NULL rather than 0. A duplicate code in the list just repeats
                    // the same update.
                    string myOneSql = @"
Update  actPlanApproval
set  
appTrlVirement =(

select 
--bgsNo,bgtTrlPlanCode,bgtTrlAppCode, bgtMoney ,*
 SUM (bgtMoney)  from bgtTrlBudget
where bgtKind=4
 and bgtYear=@acmYear
 and bgtTrlAppCode =@{plnTrlAppCode}
)
 where acmYear =@acmYear and plnTrlAppCode = @{plnTrlAppCode}
";

                    // The placeholder is swapped for the numbered name before the statement is
                    // appended, so each copy of the template points at its own parameter.
                    myOneSql = myOneSql.Replace("@{plnTrlAppCode}", tmpkey);

                    listSqlPara.Add(new SqlParameter(tmpkey, tmpLS_bgtTrlAppCode[lp]));
                    mySql += myOneSql + Environment.NewLine;
                }

            }

            DataBaseExt.SelectQueryData(mySql, listSqlPara.ToArray());
        }


        /// <summary>
        /// Calls the scalar function fn_GetTrlPlanAppOverCheckBudget and returns its single result
        /// as text. A NULL result becomes an empty string through ToString on DBNull.
        /// </summary>
        public string Get_fn_GetTrlPlanAppOverCheckBudget(int codCodeVer, string plnTrlPlanCode, int acmYear, int plnTrlAppCode)
        {
            List<System.Data.SqlClient.SqlParameter> listSqlPara = new List<SqlParameter>();

            // Positive integer arguments are written into the SQL text as literals. Only the plan
            // code goes through a parameter, and the last argument is always 0.
            string mySql = "SELECT dbo.fn_GetTrlPlanAppOverCheckBudget({@codCodeVer},{@plnTrlPlanCode},{@acmYear},{@plnTrlAppCode},0) as D";
            if (codCodeVer > 0)
                mySql = mySql.Replace("{@codCodeVer}", codCodeVer.ToString());

            if (acmYear > 0)
                mySql = mySql.Replace("{@acmYear}", acmYear.ToString());
            mySql = mySql.Replace("{@plnTrlPlanCode}", "@plnTrlPlanCode");
            // plnTrlPlanCode must not be null, because ToString is called on it.
            listSqlPara.Add(new SqlParameter("@plnTrlPlanCode", plnTrlPlanCode.ToString()));


            // A non-positive approval code passes the SQL keyword default, so the function uses
            // its own default for that argument. For example, (105, "301", 105, 0) produces
            // fn_GetTrlPlanAppOverCheckBudget(105,@plnTrlPlanCode,105,default,0).
            if (plnTrlAppCode > 0)
                mySql = mySql.Replace("{@plnTrlAppCode}", plnTrlAppCode.ToString());
            else
                mySql = mySql.Replace("{@plnTrlAppCode}", "default");

            DataTable dt = DataBaseExt.SelectQueryData(mySql, listSqlPara.ToArray());
            return dt.Rows[0][0].ToString();
        }

        /// <summary>
        /// Returns true when both plan codes fall under exactly one shared level-3 code of the
        /// year's codPlanCode version.
        /// </summary>
        public Boolean Check_TransferByPlanCode(int tmpYear, string tmpPlancode, string tmpPlancode2)
        {
            List<System.Data.SqlClient.SqlParameter> listSqlPara = new List<SqlParameter>();
            listSqlPara.Add(new SqlParameter("@tmpYear", tmpYear));
            listSqlPara.Add(new SqlParameter("@PlanCode", tmpPlancode));
            listSqlPara.Add(new SqlParameter("@PlanCode2", tmpPlancode2));
            // Each half keeps the level-3 rows whose plnPlanCode is a prefix of the given code,
            // and INTERSECT keeps only the rows found in both halves. For example, "30101" and
            // "30102" both match a level-3 "301", so the count is 1 and the result is 1.
            string mySql = @"
select
     --比對有一筆代表相同
     case when isnull(count(*),0)=1   then  1  else 0  end    as Result 
from

(
--找該plancode的3級用途別代碼
select 
*
from codPlanCode
where codCodeVer =@tmpYear
and 
(
  @PlanCode  like (plnPlanCode+'%')
)
and  plnLevel =3

INTERSECT

select  *
from codPlanCode
where codCodeVer =@tmpYear
and 
(
  @PlanCode2  like (plnPlanCode+'%')
)
and  plnLevel =3

)D";
            DataTable dt = DataBaseExt.SelectQueryData(mySql, listSqlPara.ToArray());

            // An aggregate query without GROUP BY always returns one row, so this check only
            // guards against an unexpected empty result. Any value other than "1" means false.
            if (dt.Rows.Count > 0)
            {
                if (dt.Rows[0][0].ToString().Equals("1"))
                    return true;
                else
                    return false;
            }
            else
                return false;

        }

    }

}
