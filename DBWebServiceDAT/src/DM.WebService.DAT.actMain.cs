/*
 * Reads, updates, deletes and totals rows of actMain, actMain1, actVisa and actVisa1 by building
 * parameterized T-SQL text and running it on SQL Server. Rows are keyed by year (acmYear) plus
 * either acmNo or acmWordNum. When a positive acmNo1 is given, the methods work on actMain1 and
 * actVisa1 and find acmNo in actMain through a subquery. UpdateactMainData2, UpdateData and
 * DeleteData run through myRunSQLCmd, which opens a new connection for each call and logs the
 * statement with WriteSqlLog before executing it. WriteSqlLog renders the parameters as
 * DECLARE/SET lines, and WriteFile appends the text to a size-capped log file under a shared lock.
 */
namespace DB.WebService.DAT
{
    using System;
    using System.Collections.Generic;
    using System.Configuration;
    using System.Data;
    using System.Data.SqlClient;
    using System.IO;
    using System.Linq;
    using System.Text;
    using System.Web;
    using MyLibrary;

    public partial class actMain
    {
        /// <summary>
        /// 取得 
        /// </summary>
        /// <param name="tmpacmYear">年度</param>
        /// <param name="tmpacmNo">批號</param>
        public DataTable getactMainData(int tmpacmYear, int tmpacmNo)
        {
            // Returns every column of actMain for one year and batch number, run by
            // MyLibrary.DataBaseExt.SelectQueryData with the two bound parameters.
            string tmpsql = @"
Select * from actMain as M
where M.acmYear =@acmYear
AND   M.acmNo =@acmNo ";

            SqlParameter[] tmpsqlparam = new SqlParameter[] {
                  new SqlParameter("@acmYear", tmpacmYear),
                  new SqlParameter("@acmNo", tmpacmNo),
            };
            return MyLibrary.DataBaseExt.SelectQueryData(tmpsql, tmpsqlparam);
        }
        /// <summary>
        /// 更新主檔
        /// </summary>
        /// <param name="tmpRow">更新的資料</param>
        public void UpdateactMainData(DataRow tmpRow)
        {
            // Only the four pass columns are set, since every other column in the list is
            // commented out in the SQL. TOP(1) limits the change to a single row even if the year
            // and number match several.
            string tmpsql = @"
UPDATE TOP(1) actMain SET 

--[acmYear]='103', 
--[acmNo]='10', 
--[acmKidNum]=NULL, 
--[acmMonth]='2', 
--[acmDay]='6', 
--[acmBgtKind]=NULL, 
--[acmBgtYear]=NULL, 
--[acmBgtMonth]=NULL, 
--[acmBgtAcmNo]='0', 
--[acmBgtUnitNo]='09', 
--[acmBgtUnitSubNo]=NULL, 
--[acmWord]=NULL, 
--[acmWordNum]='10300001', 
--[acmWordNumSubNo]='0', 
--[acmSourWordNum]=NULL, 
--[acmTopWordNum]=NULL, 
--[acmMarkDate]='2014-02-06 00:00:00.000', 
--[acmTeaCode]=NULL, 
--[acmMarkUnitNo]='14', 
--[acmMarkUnitSubNo]=NULL, 
--[acmMarkUserNo]=NULL, 
--[acmWorkUnitNo]='13', 
--[acmWorkUnitSubNo]=NULL, 
--[acmWorkUserNo]=N'王小明', 
--[acmWorkRankNo]=NULL, 
--[acmWorkLevelNo]=NULL, 
--[acmWorkLevelName]=NULL, 
--[acmWorkRankKind]=NULL, 
--[acmWorkLevelKind]=NULL, 
--[acmWorkMapNo]=NULL, 
--[acmMoney]='8200.0000', 
--[acmMemo]=N'最有利決標、限制性招標課程--陳大文、林志強1030900035', 
--[acmSubMemo]=N'最有利決標、限制性招標課程--陳大文、林志強1030900035', 
--[acmBillCnt]=NULL, 
--[acmRepayKind]=NULL, 
--[acmDtlMoney]=NULL, 
--[acmProdLevelKind]='1', 
--[acmProdVisaKind]='0', 
--[acmProdKind]='0', 
--[acmPayName]=NULL, 
--[acmPayReMoney]=NULL, 
--[acmPayReMemo]=NULL, 
--[acmCreateDTime]='2014-02-18 14:39:59.097', 
--[acmCreateUser]=N'程式維護人員', 
--[acmModifyDTime]='2014-02-18 15:40:03.277', 
--[acmModifyUser]=N'程式維護人員', 
acmPassFlag= @acmPassFlag                          --'1',          
,acmPassDate= @acmPassDate                       --'2014-02-06 00:00:00.000', 
,acmPassDTime= @acmPassDTime                    --'2014-02-18 15:40:03.277', 
,acmPassUser= @acmPassUser                   -- N'程式維護人員', 
--[acmFinalKind]=NULL, 
--[acmFinalDate]=NULL, 
--[acmSubsidyCode]=NULL, 
--[acmPassMoney]=NULL, 
--[acmPassMemo]=NULL, 
--[acmEmpNo]=NULL, 
--[acmAutoBidFlag]='0', 
--[acmDate]='2014-02-06 00:00:00.000', 
--[acmUnitPassFlag]='1', 
--[acmUnitPassDate]='2014-02-18 00:00:00.000', 
--[acmUnitPassDTime]='2014-02-18 14:39:59.647', 
--[acmUnitPassUser]=N'程式維護人員-(代)', 
--[acmUnitPassMoney]=NULL, 
--[acmUnitPassMemo]=NULL, 
--[acmBgtKindSet]=NULL, 
--[inspect]=NULL, 
--[FK_VisaNo]=NULL, 
--[acmEtcPayment]='0', 
--[acmAutoPrePayFlag]='0', 
--[acmReadyFlag]='0', 
--[acmProdDepCode]=NULL, 
--[acmVisaKindCode]=NULL, 
--[acmProdMethodCode]=NULL, 
--[acmUserModifyDTime]='2014-02-18 15:40:03.000', 
--[acmBaseItemsKindCode]=NULL, 
--[acmPayHour]=NULL, 
--[acmReturnDate]=NULL, 
--[acmPrePayDate]=NULL, 
--[acmRequireDepCode]=NULL, 
--[acmRequireUserName]=NULL, 
--[acmCateGrpFlag]='0', 
--[acmRequireDate]='2014-02-18 00:00:00.000', 
--[acmSelfProdFlag]=NULL, 
--[acmReserveWordNum]=NULL, 
--[acmReserveFlag]=NULL, 
--[acmBatchMemo]=NULL, 
--[acmProcessType]=NULL, 
--[acmActKind]='0', 
--[acmAutoApplyFlag]=NULL, 
--[acmPayMethodCode]=NULL, 
--[acmFimPK]=NULL, 
--[acmExt]=NULL, 
--[acmOutsideFlag]=NULL, 
--[acmPayeeNo]=NULL, 
--[acmFormName]=NULL 

WHERE 
    acmYear=@acmYear 
AND acmNo=@acmNo;";

            // The key comes from the row's acmYear and acmNo, while the new values are read from
            // columns named acpPassFlag, acpPassDate, acpPassDTime and acpPassUser. The row must
            // carry columns with those names, or the DataRow indexer throws. Dates go through
            // NullToDBNullValue_DateTime so they bind as DateTime.
            SqlParameter[] tmpsqlparam = new SqlParameter[] {
                  new SqlParameter("@acmYear", tmpRow["acmYear"]), 
                  new SqlParameter("@acmNo", tmpRow["acmNo"]), 
                  new SqlParameter("@acmPassFlag", NullToDBNullValue(tmpRow["acpPassFlag"])), 
                  new SqlParameter("@acmPassDate", NullToDBNullValue_DateTime(tmpRow["acpPassDate"])), 
                  new SqlParameter("@acmPassDTime", NullToDBNullValue_DateTime(tmpRow["acpPassDTime"])), 
                  new SqlParameter("@acmPassUser", NullToDBNullValue(tmpRow["acpPassUser"])), 
            };

            DataTable MyCusterTable = MyLibrary.DataBaseExt.SelectQueryData(tmpsql, tmpsqlparam);
        }

        public void UpdateactMainData2(DataRow tmpRow)
        {
            // Same pass-column update as UpdateactMainData plus acmPassMoney, but the row is
            // matched by year and acmWordNum instead of acmNo.
            string tmpsql = @"
UPDATE TOP(1) actMain SET 

--[acmYear]='103', 
--[acmNo]='10', 
--[acmKidNum]=NULL, 
--[acmMonth]='2', 
--[acmDay]='6', 
--[acmBgtKind]=NULL, 
--[acmBgtYear]=NULL, 
--[acmBgtMonth]=NULL, 
--[acmBgtAcmNo]='0', 
--[acmBgtUnitNo]='09', 
--[acmBgtUnitSubNo]=NULL, 
--[acmWord]=NULL, 
--[acmWordNum]='10300001', 
--[acmWordNumSubNo]='0', 
--[acmSourWordNum]=NULL, 
--[acmTopWordNum]=NULL, 
--[acmMarkDate]='2014-02-06 00:00:00.000', 
--[acmTeaCode]=NULL, 
--[acmMarkUnitNo]='14', 
--[acmMarkUnitSubNo]=NULL, 
--[acmMarkUserNo]=NULL, 
--[acmWorkUnitNo]='13', 
--[acmWorkUnitSubNo]=NULL, 
--[acmWorkUserNo]=N'王小明', 
--[acmWorkRankNo]=NULL, 
--[acmWorkLevelNo]=NULL, 
--[acmWorkLevelName]=NULL, 
--[acmWorkRankKind]=NULL, 
--[acmWorkLevelKind]=NULL, 
--[acmWorkMapNo]=NULL, 
--[acmMoney]='8200.0000', 
--[acmMemo]=N'最有利決標、限制性招標課程--陳大文、林志強1030900035', 
--[acmSubMemo]=N'最有利決標、限制性招標課程--陳大文、林志強1030900035', 
--[acmBillCnt]=NULL, 
--[acmRepayKind]=NULL, 
--[acmDtlMoney]=NULL, 
--[acmProdLevelKind]='1', 
--[acmProdVisaKind]='0', 
--[acmProdKind]='0', 
--[acmPayName]=NULL, 
--[acmPayReMoney]=NULL, 
--[acmPayReMemo]=NULL, 
--[acmCreateDTime]='2014-02-18 14:39:59.097', 
--[acmCreateUser]=N'程式維護人員', 
--[acmModifyDTime]='2014-02-18 15:40:03.277', 
--[acmModifyUser]=N'程式維護人員', 
acmPassFlag= @acmPassFlag                          --'1',          
,acmPassDate= @acmPassDate                       --'2014-02-06 00:00:00.000', 
,acmPassDTime= @acmPassDTime                    --'2014-02-18 15:40:03.277', 
,acmPassUser= @acmPassUser                   -- N'程式維護人員', 
--[acmFinalKind]=NULL, 
--[acmFinalDate]=NULL, 
--[acmSubsidyCode]=NULL, 
,[acmPassMoney]=@acmPassMoney   --,
--[acmPassMemo]=NULL, 
--[acmEmpNo]=NULL, 
--[acmAutoBidFlag]='0', 
--[acmDate]='2014-02-06 00:00:00.000', 
--[acmUnitPassFlag]='1', 
--[acmUnitPassDate]='2014-02-18 00:00:00.000', 
--[acmUnitPassDTime]='2014-02-18 14:39:59.647', 
--[acmUnitPassUser]=N'程式維護人員-(代)', 
--[acmUnitPassMoney]=NULL, 
--[acmUnitPassMemo]=NULL, 
--[acmBgtKindSet]=NULL, 
--[inspect]=NULL, 
--[FK_VisaNo]=NULL, 
--[acmEtcPayment]='0', 
--[acmAutoPrePayFlag]='0', 
--[acmReadyFlag]='0', 
--[acmProdDepCode]=NULL, 
--[acmVisaKindCode]=NULL, 
--[acmProdMethodCode]=NULL, 
--[acmUserModifyDTime]='2014-02-18 15:40:03.000', 
--[acmBaseItemsKindCode]=NULL, 
--[acmPayHour]=NULL, 
--[acmReturnDate]=NULL, 
--[acmPrePayDate]=NULL, 
--[acmRequireDepCode]=NULL, 
--[acmRequireUserName]=NULL, 
--[acmCateGrpFlag]='0', 
--[acmRequireDate]='2014-02-18 00:00:00.000', 
--[acmSelfProdFlag]=NULL, 
--[acmReserveWordNum]=NULL, 
--[acmReserveFlag]=NULL, 
--[acmBatchMemo]=NULL, 
--[acmProcessType]=NULL, 
--[acmActKind]='0', 
--[acmAutoApplyFlag]=NULL, 
--[acmPayMethodCode]=NULL, 
--[acmFimPK]=NULL, 
--[acmExt]=NULL, 
--[acmOutsideFlag]=NULL, 
--[acmPayeeNo]=NULL, 
--[acmFormName]=NULL 

WHERE 
    acmYear=@acmYear 
AND acmWordNum=@acmWordNum;";

            // The year and the pass money are constants here rather than row values, so only rows
            // with acmYear 105 can match; the money constant is passed through
            // ToolsFun.StrFun.atof.
            SqlParameter[] tmpsqlparam = new SqlParameter[] {
                  new SqlParameter("@acmYear", 105), 
                  new SqlParameter("@acmWordNum", tmpRow["acmWordNum"]), 
                  new SqlParameter("@acmPassFlag", NullToDBNullValue(tmpRow["acmPassFlag"])), 
                  new SqlParameter("@acmPassDate", NullToDBNullValue_DateTime(tmpRow["acmPassDate"])), 
                  new SqlParameter("@acmPassMoney", ToolsFun.StrFun.atof("251.21")), 
                  new SqlParameter("@acmPassDTime", NullToDBNullValue_DateTime(tmpRow["acmPassDTime"])), 
                  new SqlParameter("@acmPassUser", NullToDBNullValue("")), 
            };

            // Unlike UpdateactMainData, this runs through myRunSQLCmd on the SqlDbConnStr
            // database, so the statement is also written to the SQL log.
            int myrunSQLRetVal = this.myRunSQLCmd(tmpsql, tmpsqlparam.ToList(), ConfigExt.GetConnectionString("SqlDbConnStr"));
        }

        /// <summary>
        /// 更新DB
        /// </summary>
        /// <param name="tmpUpdateData">更新資料</param>
        /// <param name="tmpYear">年度</param>
        /// <param name="tmpacmWordNum">立決號</param>
        /// <param name="tmpacmNo1">項次</param>
        /// <returns></returns>
        public int UpdateData(Dictionary<string, object> tmpUpdateData, int tmpYear, string tmpacmWordNum, string tmpDBselect, int tmpacmNo1 = 0)
        {
            // {@tmpfield} is a text placeholder that is replaced below with the generated SET
            // list; it is plain string replacement, not a SQL parameter.
            string tmpsql = @"
UPDATE TOP(1) 
         actMain 
SET 
      {@tmpfield}
WHERE 
    acmYear=@acmYear 
AND acmWordNum=@acmWordNum;";

            // Item-level variant: acmNo is looked up in actMain by year and acmWordNum, then
            // narrowed by acmNo1. If no actMain row matches, the subquery yields NULL, the
            // comparison is never true, and nothing is updated.
            string tmpsql2 = @"
UPDATE TOP(1) 
      actMain1 
SET 
      {@tmpfield}
WHERE 
    acmYear=@acmYear 
AND acmNo=
      (
        select top 1 acmNo from  actMain       
        where
           acmYear=@acmYear AND acmWordNum=@acmWordNum       
      )
AND acmNo1=@acmNo1 ;";

            // Appended only when acmPassFlag is being set to "0". It sets acvMoney to NULL for
            // every actVisa row under the resolved acmNo, with no TOP limit.
            string tmpsql_sub = @"
--更新actVisa  
UPDATE  
         actVisa 
SET 
       acvMoney = null
      --,acvPlanCode = null
      --,acvOutlayCode = null
      --,acvOutlayYear = null
      
WHERE 
    acmYear=@acmYear 
AND acmNo=
      (
        select top 1 acmNo from  actMain       
        where
           acmYear=@acmYear AND acmWordNum=@acmWordNum       
      )";

            // Item-level counterpart: it sets acvMoney to 0, not NULL, for the actVisa1 rows of
            // the given acmNo1.
            string tmpsql_sub2 = @"
--更新actVisa1  
UPDATE  
         actVisa1 
SET 
       acvMoney = 0    
WHERE 
    acmYear=@acmYear 
AND acmNo=
      (
        select top 1 acmNo from  actMain       
        where
           acmYear=@acmYear AND acmWordNum=@acmWordNum       
      )
AND acmNo1=@acmNo1 ";

            // A positive tmpacmNo1 targets one actMain1 item; zero or a negative value updates the
            // actMain header row found by year and acmWordNum.
            string myRunSQL = tmpsql;
            if (tmpacmNo1>0)
            {
                myRunSQL = tmpsql2;
            }

            // The value under the acmPassFlag key must be non-null, because ToString is called on
            // it. Its text must be exactly "0" (for example the integer 0 or the string "0") to
            // trigger the visa clearing.
            bool tmpisall0 = false;
            if (tmpUpdateData.ContainsKey("acmPassFlag"))
            {
                if (tmpUpdateData["acmPassFlag"].ToString().Equals("0"))
                {
                    tmpisall0 = true;
                }
            }

            // The extra statement joins the same batch, so one ExecuteNonQuery runs both and
            // returns the rows touched by the two statements together.
            if (tmpisall0)
            {
                if (tmpacmNo1 > 0)
                    myRunSQL += System.Environment.NewLine + tmpsql_sub2;
                else
                    myRunSQL += System.Environment.NewLine + tmpsql_sub;
            }

            List<SqlParameter> mytmpParameter = new List<SqlParameter>();
        
            
            mytmpParameter.Add(
                new SqlParameter("@acmYear", tmpYear)
            );

            mytmpParameter.Add(
                new SqlParameter("@acmWordNum", tmpacmWordNum)
            );

            // @acmNo1 is added even when the chosen statement does not use it; the batch runs with
            // the extra declared parameter left unreferenced.
            mytmpParameter.Add(
                new SqlParameter("@acmNo1", tmpacmNo1)
            );

            string SQLfield = "";

            //組SQL
            if (tmpUpdateData.Count > 0)
            {
                // Each key becomes a bracket-quoted column name with any "]" doubled, and each
                // value is bound as a numbered parameter. Example: {acmPassFlag:"1",
                // acmPassMoney:100} gives "[acmPassFlag]= @updField0," and "[acmPassMoney]=
                // @updField1," with @updField0="1" and @updField1=100.
                string tmpSQLPage1 = @"[{@Field}]= {@Param}";
                int tmpParamIndex = 0;

                foreach (var SQLFieldName in tmpUpdateData.Keys)
                {
                    string tmpParamName = "@updField" + tmpParamIndex;
                    tmpParamIndex++;

                    SQLfield += tmpSQLPage1.Replace("{@Param}", tmpParamName).Replace("{@Field}", SQLFieldName.Replace("]", "]]")) + @"," + System.Environment.NewLine;

                    mytmpParameter.Add(
                        new SqlParameter(tmpParamName, NullToDBNullValue(tmpUpdateData[SQLFieldName]))
                    );
                }

                // Removes the comma after the last assignment and keeps the newline, which SQL
                // ignores. Any comma inside a bracketed name comes before the trailing one, so
                // LastIndexOf finds the trailing comma.
                if (SQLfield.Length > 0)
                    SQLfield = SQLfield.Remove(SQLfield.LastIndexOf(','), 1);

            }

            // With an empty dictionary the SQL is cleared, so the method returns 0 without opening
            // a connection.
            if (SQLfield.Length > 0)
            {
                myRunSQL = myRunSQL.Replace("{@tmpfield}", SQLfield);
            }
            else
            {
                myRunSQL = "";
            }

            int myrunSQLRetVal = 0;
            if (myRunSQL.Length > 0)
            {
                // tmpDBselect must be non-null: "F" selects the SqlDbConnStrFC connection string,
                // and any other value selects SqlDbConnStr.
                if(tmpDBselect.Equals("F"))
                    myrunSQLRetVal = this.myRunSQLCmd(myRunSQL, mytmpParameter, ConfigExt.GetConnectionString("SqlDbConnStrFC"));
                else
                    myrunSQLRetVal = this.myRunSQLCmd(myRunSQL, mytmpParameter, ConfigExt.GetConnectionString("SqlDbConnStr"));
            }

            // Rows affected as reported by ExecuteNonQuery; 0 means either no matching row or
            // nothing to update.
            return myrunSQLRetVal;
        }

        /// <summary>
        /// 刪除DB
        /// </summary>
        /// <param name="tmpYear">年度</param>
        /// <param name="tmpacmWordNum">立決號</param>
        /// <param name="tmpacmNo1">項次</param>
        /// <returns></returns>
        public int DeleteData(int tmpYear, string tmpacmWordNum, string tmpDBselect, int tmpacmNo1 = 0)
        {
            // actVisa rows go first because their acmNo is resolved through actMain. Deleting the
            // actMain row first would make the subquery return NULL and leave the visa rows in
            // place. Both deletes remove every match, with no TOP limit.
            string tmpsql = @"
--刪除actvisa
Delete From  actVisa
WHERE 
    acmYear=@acmYear 
AND acmNo=
      (
        select top 1 acmNo from  actMain       
        where
           acmYear=@acmYear AND acmWordNum=@acmWordNum       
      ) ;

--刪除actMain
Delete  From  actMain 
WHERE 
    acmYear=@acmYear 
AND acmWordNum=@acmWordNum;

";
            // Item-level variant: it removes the actVisa1 and actMain1 rows for acmNo1 under the
            // acmNo found in actMain, and keeps the actMain row itself.
            string tmpsql2 = @"
--刪除actvisa1
Delete From  actVisa1
WHERE 
    acmYear=@acmYear 
AND acmNo=
      (
        select top 1 acmNo from  actMain       
        where
           acmYear=@acmYear AND acmWordNum=@acmWordNum       
      )
AND acmNo1 = @acmNo1;

--刪除actMain1
Delete  From  actMain1 WHERE 
    acmYear=@acmYear 
AND acmNo=
      (
        select top 1 acmNo from  actMain       
        where
           acmYear=@acmYear AND acmWordNum=@acmWordNum       
      )
AND acmNo1 = @acmNo1


";

            string myRunSQL = tmpsql;
            if (tmpacmNo1 > 0)
            {
                myRunSQL = tmpsql2;
            }

            List<SqlParameter> mytmpParameter = new List<SqlParameter>();

            mytmpParameter.Add(
                new SqlParameter("@acmYear", tmpYear)
            );

            mytmpParameter.Add(
                new SqlParameter("@acmWordNum", tmpacmWordNum)
            );

            mytmpParameter.Add(
                new SqlParameter("@acmNo1", tmpacmNo1)
            );

            int myrunSQLRetVal = 0;
            if (myRunSQL.Length > 0)
            {
                // Same connection choice as UpdateData; the result is the total number of rows
                // deleted across both statements.
                if(tmpDBselect.Equals("F"))
                    myrunSQLRetVal = this.myRunSQLCmd(myRunSQL, mytmpParameter, ConfigExt.GetConnectionString("SqlDbConnStrFC"));
                else
                    myrunSQLRetVal = this.myRunSQLCmd(myRunSQL, mytmpParameter, ConfigExt.GetConnectionString("SqlDbConnStr"));
            }

            return myrunSQLRetVal;
        }

        /// <summary>
        /// 檢查資料
        /// </summary>
        /// <param name="tmpUpdateData">更新資料</param>
        /// <param name="tmpYear">年度</param>
        /// <param name="tmpacmWordNum">立決號</param>
        /// <param name="tmpacmNo1">項次</param>
        /// <returns></returns>
        public DataTable checkData(Dictionary<string, object> tmpUpdateData, int tmpYear, string tmpacmWordNum, string tmpDBselect, int tmpacmNo1 = 0)
        {
            // ISNULL turns the NULL that SUM gives for zero rows, or for all-NULL amounts, into 0.
            // An aggregate with no GROUP BY yields exactly one row, so TotalMoney is always
            // present.
            string tmpsql_sub = @"
--更新actVisa  
select ISNULL(SUM(acvMoney), 0)  as  TotalMoney 

from  
         actVisa 

WHERE 
    acmYear=@acmYear 
AND acmNo=
      (
        select top 1 acmNo from  actMain       
        where
           acmYear=@acmYear AND acmWordNum=@acmWordNum       
      )";

            string tmpsql_sub2 = @"
--更新actVisa1  
select ISNULL(SUM(acvMoney), 0)   as   TotalMoney 
from  
         actVisa1 
WHERE 
    acmYear=@acmYear 
AND acmNo=
      (
        select top 1 acmNo from  actMain       
        where
           acmYear=@acmYear AND acmWordNum=@acmWordNum       
      )
AND acmNo1=@acmNo1 ";

            // A positive tmpacmNo1 switches to the item-level total over actVisa1 for that acmNo1.
            string myRunSQL = tmpsql_sub;
            if (tmpacmNo1 > 0)
            {
                myRunSQL = tmpsql_sub2;
            }

            List<SqlParameter> mytmpParameter = new List<SqlParameter>();


            mytmpParameter.Add(
                new SqlParameter("@acmYear", tmpYear)
            );

            mytmpParameter.Add(
                new SqlParameter("@acmWordNum", tmpacmWordNum)
            );

            mytmpParameter.Add(
                new SqlParameter("@acmNo1", tmpacmNo1)
            );


            DataTable returndata = new DataTable();
            string myDBCS = "";
            if (myRunSQL.Length > 0)
            {
                if (tmpDBselect.Equals("F"))
                    myDBCS = ConfigExt.GetConnectionString("SqlDbConnStrFC");
                else
                    myDBCS = ConfigExt.GetConnectionString("SqlDbConnStr");
            }

            //連線DB
            SqlConnection SQLDBConie = new SqlConnection(myDBCS);

            SqlTransaction SQLTran = null;

            SQLDBConie.Open();
            // The read runs inside a transaction that getDatatable receives by ref together with
            // the connection, and it is committed after the read. If getDatatable throws, the
            // exception propagates uncommitted, and closing the connection rolls the transaction
            // back.
            SQLTran = SQLDBConie.BeginTransaction();

            try
            {

                returndata = this.getDatatable(myRunSQL, ref SQLDBConie, ref SQLTran, mytmpParameter);

                SQLTran.Commit();

                return returndata;

            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // Runs on every path, including after the return inside try, so the connection is
                // not left open.
                SQLDBConie.Close();
            }
        }

        /// <summary>
        /// Runs one batch with ExecuteNonQuery on a new connection that is opened here and closed
        /// in finally. The list must hold fresh SqlParameter objects, because a parameter already
        /// held by another command's collection makes AddRange throw.
        /// </summary>
        public int myRunSQLCmd(string tmpSQL, List<SqlParameter> tmpParameter, string SQLDBConnectionString)
        {
            SqlConnection SQLDBConie = new SqlConnection(SQLDBConnectionString);

            try
            {
                SqlCommand SQLDBCmd = new SqlCommand();
                //塞入參數
                SQLDBCmd.Parameters.AddRange(tmpParameter.ToArray());

                SQLDBCmd.CommandText = tmpSQL;
                SQLDBCmd.CommandType = CommandType.Text;
                SQLDBCmd.Connection = SQLDBConie;

                SQLDBConie.Open();

                // Logging happens after Open and before execution, so a statement that then fails
                // still appears in the log; an exception while logging stops the command from
                // running.
                WriteSqlLog(tmpSQL, SQLDBCmd);
                return SQLDBCmd.ExecuteNonQuery();
            }
            catch (Exception sqlex)
            {
                throw sqlex;
            }

            finally
            {
                SQLDBConie.Close();
            }
        }

        /// <summary>
        /// 來源值為空視為設置為DBNull.Value,其他回傳原始值
        /// <para>不可用於DateTime型態</para>
        /// </summary>
        /// <param name="originalObject"></param>
        public object NullToDBNullValue(object originalObject)
        {
            // Only a C# null becomes DBNull.Value; DBNull and every other value pass through
            // unchanged, and SqlParameter then infers its type from that value.
            return (originalObject ?? DBNull.Value);
        }

        /// <summary>
        /// 來源值為空視為設置為DBNull.Value,其他回傳原始值
        /// <para>用於DateTime型態</para>
        /// </summary>
        /// <param name="originalObject"></param>
        public object NullToDBNullValue_DateTime(object originalObject)
        {
            // Non-null values go through Convert.ToDateTime, so strings are parsed with the
            // current culture and unparseable text throws FormatException. Returning a DateTime
            // makes SqlParameter infer SqlDbType.DateTime.
            if (!(originalObject == null) && !(originalObject == DBNull.Value))
            {
                return Convert.ToDateTime(originalObject);
            }
            else
            {
                return DBNull.Value;
            }
        }

        /// <summary>
        /// Static, so every instance in the process shares it and appends to the log file one at a
        /// time.
        /// </summary>
        private static readonly object sqlLogLock = new object();

        /// <summary>
        /// 寫入SQLLog
        /// </summary>
        /// <param name="pContent">內容</param>
        private static void WriteFile(string pContent)
        {
            // SQLLogFile may be a virtual path, which is mapped to a physical one during a web
            // request and used as given otherwise. A missing or empty setting skips writing
            // entirely.
            string tmpLogFilePath = System.Configuration.ConfigurationManager.AppSettings["SQLLogFile"];

            string aspxFilePath = tmpLogFilePath;

            //取得 Http 目錄路徑
            if (System.Web.HttpContext.Current != null && !string.IsNullOrEmpty(tmpLogFilePath))
            {
                aspxFilePath = System.Web.HttpContext.Current.Server.MapPath(tmpLogFilePath);
            }

            if (!string.IsNullOrEmpty(aspxFilePath))
            lock (sqlLogLock)
            {

                if (File.Exists(aspxFilePath))
                {
                    FileInfo file = new FileInfo(aspxFilePath);
                    // Once the file exceeds 5,120,000 bytes it is deleted and the append below
                    // starts a new file, so older entries are discarded rather than rotated.
                    if (file.Length > 5120000)
                    //!  原本是512000 byte 5萬行SQL,
                    //!  1024000 1MB 差不多10萬行SQL,
                    //!  5120000 5MB 差不多50萬行SQL
                    {
                        file.Delete();
                    }
                }

                File.AppendAllText(aspxFilePath, pContent);
            }
        }

        private static string GetSqlParasDeclare(dynamic xDataModel)
        {
            //* 取得宣告SQL Declare Parameter
            if (xDataModel == null)
            {
                throw new ArgumentNullException("xDataModel");
            }
            var builder = new StringBuilder();

            foreach (var a in xDataModel.Parameters)
            {
                dynamic xParameterName = a.ParameterName;

                dynamic dbType = a.SqlDbType;
                dynamic dbValue = a.Value;

                // Dates are re-parsed from their text and printed with milliseconds; text that
                // does not parse prints as the default DateTime.
                if (dbType == System.Data.SqlDbType.DateTime || dbType == System.Data.SqlDbType.Date || dbType == System.Data.SqlDbType.DateTime2)
                {
                    if (Convert.IsDBNull(dbValue))
                        dbValue = "NULL";
                    else
                    {
                        DateTime dbDateValue = default(DateTime);
                        DateTime.TryParse(dbValue.ToString(), out dbDateValue);
                        dbValue = string.Format("'{0}'", dbDateValue.ToString("yyyy/MM/dd HH:mm:ss.fff"));
                    }
                }
                else if (dbType == System.Data.SqlDbType.NVarChar)
                {
                    if (Convert.IsDBNull(dbValue))
                        dbValue = "NULL";
                    else
                    {
                        int dbValueLen = 0;
                        // The declared length is the text length plus 2, so "abc" gives
                        // NVARCHAR(5) and the value N'abc'.
                        dbValueLen = dbValue.ToString().Length + 2;
                        if (dbValueLen > 0)
                        {
                            dbType = "NVARCHAR(" + dbValueLen.ToString() + ")";
                        }

                        dbValue = string.Format("N'{0}'", dbValue);
                    }

                }
                else if (dbType == System.Data.SqlDbType.VarChar)
                {
                    if (Convert.IsDBNull(dbValue))
                        dbValue = "NULL";
                    else
                    {
                        int dbValueLen = 0;
                        // VarChar gets the length plus 1, and its value is still written with the
                        // N prefix.
                        dbValueLen = dbValue.ToString().Length + 1;
                        if (dbValueLen > 0)
                        {
                            dbType = "VarChar(" + dbValueLen.ToString() + ")";
                        }

                        dbValue = string.Format("N'{0}'", dbValue);
                    }
                }

                builder.AppendLine(string.Format("DECLARE {0} AS {1}", xParameterName, dbType));
                builder.AppendLine(string.Format("SET {0} = {1}", xParameterName, dbValue));
            }

            return builder.ToString();
        }

        /// <summary>
        /// 寫入 Log 檔。
        /// </summary>
        /// <param name="pSql"></param>
        /// <param name="SqlCommand"></param>
        protected static void WriteSqlLog(string pSql, dynamic SqlCommand)
        {
            // Any password is replaced with ****** before the connection string goes into the log;
            // the other keys are written as they stand.
            string ConnectionString = SqlCommand.Connection.ConnectionString;
            SqlConnectionStringBuilder tmpConnBuilder = new SqlConnectionStringBuilder(ConnectionString);
            if (!string.IsNullOrEmpty(tmpConnBuilder.Password))
            {
                tmpConnBuilder.Password = "******";
                ConnectionString = tmpConnBuilder.ConnectionString;
            }
            StringBuilder builder = new StringBuilder();

            // Each entry has a header with the time and connection string, a separator, the
            // DECLARE/SET lines, a blank line, the SQL, a closing separator and two blank lines.
            builder.AppendLine(string.Format("-- 執行時間：{0} ", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fff")));
            builder.AppendLine(string.Format("-- 連線字串：{0} ", ConnectionString));
            builder.AppendLine("--==============================================================================================================================--");
            if (SqlCommand != null)
            {
                builder.AppendLine(GetSqlParasDeclare(SqlCommand));
            }
            builder.AppendLine();  //* 命令行。
            builder.AppendLine(pSql);
            builder.AppendLine("--==============================================================================================================================--");

            builder.AppendLine();
            builder.AppendLine();

            WriteFile(builder.ToString());
        }
    }
}
