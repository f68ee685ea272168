/*
 * Reads and writes rows of the codLocalAuditName table on SQL Server through the MyDBTools
 * helpers. The Get...Sql methods build the SQL text. The data methods fill parameters from
 * TableDBParameter, get a connection, transaction and command from DBSQLTool.CheckConnection, and
 * run the statement. Every data method takes its SqlConnection, SqlTransaction and often its
 * SqlCommand by ref, so a caller can chain several calls in one transaction; the flag that
 * CheckConnection returns decides whether the method itself commits, rolls back and closes.
 * Select, where and order fragments from callers are pasted into the SQL text as they are, after a
 * Where 1=1 base.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;

using MyDBTools;
using DBBaseTool = MyDBTools.DBBaseTool;
using DataModule.codLocalAuditName;
using MyDataTableTool;

namespace DAL
{
    public class CodLocalAuditName
    {
        #region 資料表名稱
        /// <summary>
        /// This value is set as the TableName of every DataTable this class returns, and
        /// AutoUpdateDataToDBSrv hands a table's own TableName on to SqlDmlPreparation, so tables
        /// built here already carry the name that update path receives.
        /// </summary>
        public static string TableName
        {
            get 
            {
                return "codLocalAuditName";
            }
        }
        #endregion



        #region 編修，修改資料
        /// <summary>
        /// 將資料更新至資料庫server
        /// </summary>
        /// <param name="parLaCode">當地稽核人員工號</param>
        /// <param name="parLaName">當地稽核人員姓名</param>
        /// <param name="parLaCreateDate">建立日期</param>
        /// <param name="parLaStopFlag">停用註記</param>
        /// <param name="parLaSoptDate">停用日期</param>
        /// <param name="parLaMemo">註記</param>
        /// <param name="parLaDesc">說明欄</param>
        /// <param name="parOldLaCode">舊の當地稽核人員工號</param>
        public static void UpdateData(string parLaCode, string parLaName, string parLaCreateDate, string parLaStopFlag, string parLaSoptDate, string parLaMemo, string parLaDesc, string parOldLaCode,
                                        ref SqlCommand parSqlCm, ref SqlConnection parSqlCn, ref SqlTransaction parSqlTrans)
        {
            #region SqlParameter設定
            // CheckConnection attaches these SqlParameters to the command together with the update
            // text, so their names must match the @par placeholders written in GetEditSql.
            DBBaseTool.ParameterCollection parameterCollection = new DBBaseTool.ParameterCollection();            
            parameterCollection.Add(TableDBParameter.laCode(parLaCode));
						
            // A null old code means the key is not being changed, and the Where clause then finds
            // the row by its current laCode. To rename A01 to A02, pass parLaCode A02 and
            // parOldLaCode A01; the statement sets laCode to A02 on the row whose laCode is A01.
            if (parOldLaCode == null)
            {
                parOldLaCode = parLaCode;
            }
            parameterCollection.Add(TableDBParameter.OldlaCode(parOldLaCode));
            parameterCollection.Add(TableDBParameter.laName(parLaName));
            parameterCollection.Add(TableDBParameter.laCreateDate(parLaCreateDate));
            parameterCollection.Add(TableDBParameter.laStopFlag(parLaStopFlag));
            parameterCollection.Add(TableDBParameter.laSoptDate(parLaSoptDate));
            parameterCollection.Add(TableDBParameter.laMemo(parLaMemo));
            parameterCollection.Add(TableDBParameter.laDesc(parLaDesc));
						
            #endregion

            // CheckConnection prepares parSqlCn, parSqlTrans and parSqlCm with the SQL and
            // parameters. A true result means this call owns the transaction: it commits on
            // success, rolls back on failure and closes in finally. On false nothing here commits
            // or closes, so the work stays in the caller's transaction until the caller ends it.
            bool autoCloseCn = DBSQLTool.CheckConnection(ref parSqlCn, ref parSqlTrans, ref parSqlCm, parameterCollection, GetEditSql());
            try
            {
                // Runs the update as a non-query; an old code that matches no row leaves the table
                // unchanged without raising an error here.
                DBSQLTool.GetDBExec(ref parSqlCm);
                if (autoCloseCn != false)
                {
                    parSqlTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                if (autoCloseCn != false)
                {
                    parSqlTrans.Rollback();
                }
                throw ex;
            }
            finally
            {
                if (autoCloseCn != false)
                {
                    DBSQLTool.CloseCn(ref parSqlCn, ref parSqlTrans, ref parSqlCm);               
                }                
            }
        }
        /// <summary>      
        /// 更新資料之Sql語法
        /// (即 update codLocalAuditName Set Field1..., Where 1=1 And Pk...)
        /// </summary>      
        /// <returns>sqlstring</returns>
        public static string GetEditSql()
        {
            StringBuilder retSb = new StringBuilder();

            // laCode is itself in the Set list, so this statement can change the key, while the
            // row to change is found through the separately bound old value @parOldlaCode.
            retSb.AppendLine(" Update CodLocalAuditName Set ");
            
            retSb.AppendLine("laCode = @parlaCode");
            retSb.AppendLine(", laName = @parlaName");
            retSb.AppendLine(", laCreateDate = @parlaCreateDate");
            retSb.AppendLine(", laStopFlag = @parlaStopFlag");
            retSb.AppendLine(", laSoptDate = @parlaSoptDate");
            retSb.AppendLine(", laMemo = @parlaMemo");
            retSb.AppendLine(", laDesc = @parlaDesc");
			
            // Where 1=1 lets every following condition line start with And, whether or not any
            // other condition comes before it.
            retSb.AppendLine(" Where  1=1 ");
            retSb.AppendLine(" And laCode = @parOldlaCode");
            
            return retSb.ToString();
        } 
        #endregion

        #region 新增，資料
        /// <summary>
        /// 將資料更新至資料庫server
        /// </summary>
        /// <param name="parLaCode">當地稽核人員工號</param>
        /// <param name="parLaName">當地稽核人員姓名</param>
        /// <param name="parLaCreateDate">建立日期</param>
        /// <param name="parLaStopFlag">停用註記</param>
        /// <param name="parLaSoptDate">停用日期</param>
        /// <param name="parLaMemo">註記</param>
        /// <param name="parLaDesc">說明欄</param>
        public static void InsertData(string parLaCode, string parLaName, string parLaCreateDate, string parLaStopFlag, string parLaSoptDate, string parLaMemo, string parLaDesc,
                                        ref SqlCommand parSqlCm, ref SqlConnection parSqlCn, ref SqlTransaction parSqlTrans)
        {
            #region SqlParameter設定
            // The same parameter set as UpdateData without the old key, since an insert has no
            // existing row to find; laCode is bound as given, and GetNewPKCode can supply a next
            // code beforehand.
            DBBaseTool.ParameterCollection parameterCollection = new DBBaseTool.ParameterCollection();            
            parameterCollection.Add(TableDBParameter.laCode(parLaCode));
			
            parameterCollection.Add(TableDBParameter.laName(parLaName));
            parameterCollection.Add(TableDBParameter.laCreateDate(parLaCreateDate));
            parameterCollection.Add(TableDBParameter.laStopFlag(parLaStopFlag));
            parameterCollection.Add(TableDBParameter.laSoptDate(parLaSoptDate));
            parameterCollection.Add(TableDBParameter.laMemo(parLaMemo));
            parameterCollection.Add(TableDBParameter.laDesc(parLaDesc));
			
            #endregion

            // The same ownership rule as in UpdateData applies: commit, rollback and close happen
            // here only when CheckConnection returns true.
            bool autoCloseCn = DBSQLTool.CheckConnection(ref parSqlCn, ref parSqlTrans, ref parSqlCm, parameterCollection, GetInsertSql());
            try
            {
                DBSQLTool.GetDBExec(ref parSqlCm);
                if (autoCloseCn != false)
                {
                    parSqlTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                if (autoCloseCn != false)
                {
                    parSqlTrans.Rollback();
                }
                throw ex;
            }
            finally
            {
                if (autoCloseCn != false)
                {
                    DBSQLTool.CloseCn(ref parSqlCn, ref parSqlTrans, ref parSqlCm);               
                }                
            }
        }
        /// <summary>      
        /// 新增資料之Sql語法
        /// (即 Insert Into codLocalAuditName (Field1, Field2...) Values (Value1, Value2...))
        /// </summary>      
        /// <returns>sqlstring</returns>
        public static string GetInsertSql()
        {
            StringBuilder retSb = new StringBuilder();
            // Column names come from TableColName and the value list names the matching @par
            // placeholders in the same order; a new column needs an entry at the same position in
            // both lists and a TableDBParameter builder.
            retSb.AppendLine( "Insert Into CodLocalAuditName (" );
            retSb.AppendLine(TableColName.laCode);
            retSb.AppendLine( ", " + TableColName.laName );
            retSb.AppendLine( ", " + TableColName.laCreateDate );
            retSb.AppendLine( ", " + TableColName.laStopFlag );
            retSb.AppendLine( ", " + TableColName.laSoptDate );
            retSb.AppendLine( ", " + TableColName.laMemo );
            retSb.AppendLine( ", " + TableColName.laDesc );
            retSb.AppendLine( " ) Values ( ");
            retSb.AppendLine("@parlaCode");
            retSb.AppendLine( ", @parlaName");
            retSb.AppendLine( ", @parlaCreateDate");
            retSb.AppendLine( ", @parlaStopFlag");
            retSb.AppendLine( ", @parlaSoptDate");
            retSb.AppendLine( ", @parlaMemo");
            retSb.AppendLine( ", @parlaDesc");
            retSb.AppendLine( " )");
            return retSb.ToString();
        }
        #endregion

        #region 選取資料
        /// <summary>       
        /// 依參數條件產生SelectSql語法字串
        /// </summary>
        /// <param name="parLaCode">當地稽核人員工號</param>
        /// <param name="parSelectTxt">Select 語法區</param>
        /// <param name="parWhereTxt">Where 語法區</param>
        /// <param name="parOrderTxt">Order By 語法區</param>
        /// <returns>sqlstring</returns>
        public static string GetSelectSql(string parLaCode, string parSelectTxt, string parWhereTxt, string parOrderTxt)
        {
            // A null parSelectTxt selects every column; callers that pass their own select list,
            // such as GetPrimaryKeyDataDT and GetSelectDTForDDL, replace only this first part,
            // while From, Where and Order By stay fixed.
            StringBuilder retSb = new StringBuilder();
            if(parSelectTxt!=null)
                retSb.AppendLine(parSelectTxt);
            else
                retSb.AppendLine(" Select Top 100 Percent * ");

            retSb.AppendLine(" From CodLocalAuditName");
            retSb.AppendLine(" Where 1=1");
            
            // The laCode condition is written only for a non-null code, and every caller adds the
            // laCode parameter under the same null check, so the placeholder and its parameter
            // appear together.
            if (parLaCode != null)
            {
                retSb.AppendLine(" And laCode =  @parLaCode");
            }
            
            // parWhereTxt is appended word for word after Where 1=1, so it must begin with And or
            // Or, and any parameter it names must be in the collection bound to the command.
            // GetEmptyDT, for example, passes ' And 1=2 ' to get the columns with no rows.
            if(parWhereTxt!=null)
                retSb.AppendLine(parWhereTxt);

            retSb.AppendLine(" Order By ");
            // Without parOrderTxt the text ends in Order By 1, which sorts by the first selected
            // column.
            if (parOrderTxt != null)
            {
                retSb.AppendLine(parOrderTxt);
            }
            else
            {
                retSb.AppendLine(" 1 ");
            }
            return retSb.ToString();
        }         
        /// <summary>
        /// 取得資料集DataTable
        /// </summary>
        /// <param name="parLaCode">當地稽核人員工號</param>
        /// <param name="parSelectTxt">Select 語法區</param>
        /// <param name="parWhereTxt">Where 語法區</param>
        /// <param name="parOrderTxt">Order By 語法區</param>
        /// <param name="parParams">傳遞參數集合，若無設定請給null</param>
        /// <param name="parSqlCm">SqlCommand 傳址</param>
        /// <param name="parSqlCn">SqlConnection 傳址</param>
        /// <param name="parSqlTrans">SqlTransaction 傳址</param>
        /// <returns>DataTable</returns>
        public static DataTable GetSelectDT(string parLaCode, string parSelectTxt, string parWhereTxt, string parOrderTxt, 
                                            ref DBBaseTool.ParameterCollection parParams, ref SqlCommand parSqlCm, ref SqlConnection parSqlCn, ref SqlTransaction parSqlTrans)
        {            
            // parParams is passed by ref, so a null collection is replaced by a new one that the
            // caller then holds. The laCode parameter added below also stays in the caller's
            // collection, so reusing one collection for a second call with a code adds laCode a
            // second time.
            if (parParams==null)
            {
                parParams = new DBBaseTool.ParameterCollection();
            }           
            
            if (parLaCode != null)
            {
                parParams.Add(TableDBParameter.laCode(parLaCode));
            }
            
        	
            // This CheckConnection overload gets no SQL text; the command is built below by
            // CreateSqlCommand once the statement is known.
            bool autoCloseCn = DBSQLTool.CheckConnection(ref parSqlCn, ref parSqlTrans, ref parSqlCm);
            
            try
            {
                // The returned command is assigned back to parSqlCm, so the caller's reference
                // points to the command that actually ran.
                parSqlCm = DBSQLTool.CreateSqlCommand(GetSelectSql(parLaCode, parSelectTxt, parWhereTxt, parOrderTxt), parParams, ref parSqlCm, ref parSqlCn, ref parSqlTrans);                
                DataTable retDT = DBSQLTool.GetDBTable(ref parSqlCm);
                // Setting the name lets the table be passed back into AutoUpdateDataToDBSrv, which
                // takes its target name from TableName.
                retDT.TableName = TableName;
                if (autoCloseCn != false)
                {
                    parSqlTrans.Commit();
                }
                return retDT;
            }
            catch (Exception ex)
            {
                if (autoCloseCn != false)
                {
                    parSqlTrans.Rollback();
                }
                throw ex;
            }
            finally
            {
                if (autoCloseCn != false)
                {
                    DBSQLTool.CloseCn(ref parSqlCn, ref parSqlTrans, ref parSqlCm);               
                }                
            }
        }

        /// <summary>
        /// 取得自定空白資料集DataTable
        /// </summary>
        /// <returns>DataTable</returns>
        public static DataTable GetEmptyDT()
        {
            SqlConnection parSqlCn = null;
            SqlCommand parSqlCm = null;
            SqlTransaction parSqlTrans = null;
            DBBaseTool.ParameterCollection parParams=null;
            // All connection objects start as null, so the caller's connection plays no part; with
            // ' And 1=2 ' the query returns the table's column schema and zero rows.
            return GetSelectDT(null, null, " And 1=2 ", null, ref parParams, ref parSqlCm, ref parSqlCn, ref parSqlTrans);
        }

        /// <summary>
        /// 取得自定空白資料集DataTable，將所有欄位類型設為String
        /// </summary>
        /// <returns>DataTable</returns>
        public static DataTable GetEmptyDTByStringType()
        {
            // Unlike GetEmptyDT, this builds the columns locally without a database call, types
            // every one as string, and adds an OldlaCode column the table does not have, matching
            // UpdateData's parameters so one row can carry both the new and the old code.
            DataTable retDT = new DataTable();
            retDT.Columns.Add(DataColumnTool.GetNewDataColumnObj(TableColName.laCode, DataColumnTool.DataColumnDataType.TypeString));
            retDT.Columns.Add(DataColumnTool.GetNewDataColumnObj(TablePKColNameOld.OldlaCode, DataColumnTool.DataColumnDataType.TypeString));
            retDT.Columns.Add(DataColumnTool.GetNewDataColumnObj(TableColName.laName, DataColumnTool.DataColumnDataType.TypeString));
            retDT.Columns.Add(DataColumnTool.GetNewDataColumnObj(TableColName.laCreateDate, DataColumnTool.DataColumnDataType.TypeString));
            retDT.Columns.Add(DataColumnTool.GetNewDataColumnObj(TableColName.laStopFlag, DataColumnTool.DataColumnDataType.TypeString));
            retDT.Columns.Add(DataColumnTool.GetNewDataColumnObj(TableColName.laSoptDate, DataColumnTool.DataColumnDataType.TypeString));
            retDT.Columns.Add(DataColumnTool.GetNewDataColumnObj(TableColName.laMemo, DataColumnTool.DataColumnDataType.TypeString));
            retDT.Columns.Add(DataColumnTool.GetNewDataColumnObj(TableColName.laDesc, DataColumnTool.DataColumnDataType.TypeString));
            retDT.TableName = TableName;
            return retDT;
        }

        /// <summary>
        /// 取得某資料內容
        /// </summary>
        /// <param name="parLaCode">當地稽核人員工號</param>
        /// <param name="parSelectTxt">Select 語法區</param>
        /// <param name="parWhereTxt">Where 語法區</param>
        /// <param name="parOrderTxt">Order By 語法區</param>
        /// <param name="parParams">傳遞參數集合，若無設定請給null</param>
        /// <param name="parSqlCm">SqlCommand 傳址</param>
        /// <param name="parSqlCn">SqlConnection 傳址</param>
        /// <param name="parSqlTrans">SqlTransaction 傳址</param>
        /// <returns>DataTable</returns>
        public static DataTable GetPrimaryKeyDataDT(string parLaCode, string parSelectTxt, string parWhereTxt, string parOrderTxt,
                                        ref DBBaseTool.ParameterCollection parParams, ref SqlCommand parSqlCm, ref SqlConnection parSqlCn, ref SqlTransaction parSqlTrans)
        {
            // Parameters are built fresh from parLaCode alone, and the select list below is fixed
            // to laCode; the caller's parSelectTxt and parParams are not used for this command.
            DBBaseTool.ParameterCollection retParams = new DBBaseTool.ParameterCollection();
            if (parLaCode != null)
            {
                retParams.Add(TableDBParameter.laCode(parLaCode));
            }
            
            string sqlSelect = " Select laCode";
            bool autoCloseCn = DBSQLTool.CheckConnection(ref parSqlCn, ref parSqlTrans, ref parSqlCm);
            try
            {              
                parSqlCm = DBSQLTool.CreateSqlCommand(GetSelectSql(parLaCode, sqlSelect, parWhereTxt, parOrderTxt), retParams, ref parSqlCm, ref parSqlCn, ref parSqlTrans);    
                DataTable retDT = DBSQLTool.GetDBTable(ref parSqlCm);
                retDT.TableName = TableName;
                return retDT;
            }
            catch (Exception ex)
            {                
                throw ex;
            }
            finally
            {                    
                // This closes parSqlCn only when it was opened here, never a connection the caller passed in.
                if (autoCloseCn != false)
                {
                    DBSQLTool.CloseCn(ref parSqlCn, ref parSqlTrans, ref parSqlCm);
                }
            }
        }

        /// <summary>
        /// 建立某一主索引字串
        /// </summary>      
        /// <returns>DataTable</returns>
        public static DataTable GetPrimaryKeyEmptyDT()
        {            
            DataTable retPKDT = new DataTable();
            DataColumn retPKCol = new DataColumn();        

			// The single string column is named after the key column laCode, so the result is an
			// empty table of keys with no rows.
			retPKCol.ColumnName = TablePKColName.laCode;
			retPKCol.DataType = System.Type.GetType("System.String");
          
            retPKDT.Columns.Add(retPKCol);
            
            return retPKDT;
        }

        /// <summary>
        /// 建立某一主索引Key，(用於新資料建立前之用)
        /// </summary>
        /// <param name="parLaCode">當地稽核人員工號</param>
        /// <param name="parSqlCm">SqlCommand 傳址</param>
        /// <param name="parSqlCn">SqlConnection 傳址</param>
        /// <param name="parSqlTrans">SqlTransaction 傳址</param>
        /// <returns>NewPK</returns>
        public static string GetNewPKCode(string parLaCode,
                                        ref SqlCommand parSqlCm, ref SqlConnection parSqlCn, ref SqlTransaction parSqlTrans)
        {
            // The code filter works as in GetSelectDT: with a non-null parLaCode the maximum is
            // taken over that one code only, so an existing code 15 yields 16.
            DBBaseTool.ParameterCollection retParams = new DBBaseTool.ParameterCollection();
            
            if (parLaCode != null)
            {
                retParams.Add(TableDBParameter.laCode(parLaCode));
            }
            

            // Traced through the SQL below: codes 9, 10 and A7 give a numeric maximum of 10,
            // returned as the string 10. With codes A7 and B2 alone, no code is digits only, so
            // the Case yields NULL and Coalesce falls back to the text maximum B2.
            string sqlSelect = string.Empty;
            // Digit-only codes are compared as numbers, so "10" sorts above "9". When there are no
            // such codes, the maximum is taken as a string.
            sqlSelect = " Select Coalesce(Convert(varchar(20), Max(Case When laCode Not Like '%[^0-9]%' Then Convert(bigint, laCode) End)), Max(laCode)) As laCode";
            // No CheckConnection or CloseCn is called here, so this method neither commits, rolls
            // back nor closes; it works with the connection objects as passed in.
            try
            {
                string maxPK = string.Empty;
                parSqlCm = DBSQLTool.CreateSqlCommand(GetSelectSql(parLaCode, sqlSelect, null, null), retParams, ref parSqlCm, ref parSqlCn, ref parSqlTrans);

                maxPK = DBSQLTool.GetDBVal(ref parSqlCm).ToString();
                // An empty result string, as from an empty table or a code with no match, gives 1
                // as the first code.
                if (string.IsNullOrEmpty(maxPK) == true)//當table內無傳送之參數  	
                {
                    maxPK = "1";
                }
                else//當table有資料時。
                {
                    // IsNumeric comes from the Visual Basic runtime; a numeric maximum such as 10
                    // is parsed as Int64 and becomes 11.
                    if (Microsoft.VisualBasic.Information.IsNumeric(maxPK) == true) //為數值時
                    {
                        maxPK = (Int64.Parse(maxPK) + 1).ToString();
                    }
                    else  //為文字，自行以邏輯
                    {
                        // String plus int concatenates here, so a text maximum gets the character
                        // 1 appended: B2 becomes B21, not B3.
                        maxPK = maxPK + 1;
                    }
                }

                return maxPK;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// 問DB Server填入選取之值
        /// </summary>
        /// <param name="parLaCode">當地稽核人員工號</param>        
        /// <param name="parSelectTxt">Select 語法區</param>
        /// <param name="parWhereTxt">Where 語法區</param>
        /// <param name="parOrderTxt">Order By 語法區</param>
        /// <param name="parParams">傳遞參數集合，若無設定請給null</param>
        /// <param name="parSqlCm">SqlCommand 傳址</param>
        /// <param name="parSqlCn">SqlConnection 傳址</param>
        /// <param name="parSqlTrans">SqlTransaction 傳址</param>
        /// <returns>list</returns>
        public static DataTable GetSelectDTForDDL(string parLaCode, string parSelectTxt, string parWhereTxt, string parOrderTxt,
                                        ref DBBaseTool.ParameterCollection parParams, ref SqlCommand parSqlCm, ref SqlConnection parSqlCn, ref SqlTransaction parSqlTrans)
        {
            DBBaseTool.ParameterCollection retParams = parParams;

            //sqlSelect:最主要之index欄位在DDL則將其前置寫入，DDL在進行selectValue時將其set來源    
            string sqlSelect = string.Empty;
            // LTrim strips leading spaces from the code, so the result has two columns, the
            // trimmed code under the alias DataCode and laName.
            sqlSelect = " Select LTrim(" + TableColName.laCode + ") As DataCode, " + TableColName.laName;
            try
            {
                // The caller's parParams is passed on, so the where clause may use its parameters.
                // When it is null, GetSelectDT builds a new parameter collection.
                return GetSelectDT(parLaCode, sqlSelect, parWhereTxt, parOrderTxt, ref retParams, ref parSqlCm, ref parSqlCn, ref parSqlTrans);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion

        #region 刪除資料
        /// <summary>       
        /// 刪除Sql語法
        /// (即 delete from CodLocalAuditName Where 1=1 And PK...)
        /// </summary>      
        /// <returns>sqlstring</returns>
        public static string GetDeleteSql()
        {
            StringBuilder retSb = new StringBuilder();
            // Removes the rows whose laCode equals @parlaCode; the trailing semicolon ends the
            // statement.
            retSb.AppendLine(" Delete From  CodLocalAuditName");
            retSb.AppendLine(" Where 1=1 ");
            retSb.AppendLine(" And laCode = @parlaCode");
            retSb.AppendLine( "; ");
            return retSb.ToString();
        }

        /// <summary>
        /// 刪除資料
        /// </summary>
        /// <param name="parLaCode">當地稽核人員工號</param>
        /// <param name="parSqlCm">SqlCommand 傳址</param>
        /// <param name="parSqlCn">SqlConnection 傳址</param>
        /// <param name="parSqlTrans">SqlTransaction 傳址</param>        
        public static void DeleteData(string parLaCode,
                                        ref SqlCommand parSqlCm, ref SqlConnection parSqlCn, ref SqlTransaction parSqlTrans)
        {
            
            #region SqlParameter設定
            DBBaseTool.ParameterCollection parameterCollection = new DBBaseTool.ParameterCollection();
            // Only the key is bound. The transaction belongs to this call under the same
            // CheckConnection flag as in UpdateData.
            parameterCollection.Add(TableDBParameter.laCode(parLaCode));            
            #endregion

            bool autoCloseCn = DBSQLTool.CheckConnection(ref parSqlCn, ref parSqlTrans, ref parSqlCm, parameterCollection, GetDeleteSql());
            try
            {
                DBSQLTool.GetDBExec(ref parSqlCm);
                if (autoCloseCn != false)
                {
                    parSqlTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                if (autoCloseCn != false)
                {
                    parSqlTrans.Rollback();
                }
                throw ex;
            }
            finally
            {
                if (autoCloseCn != false)
                {
                    DBSQLTool.CloseCn(ref parSqlCn, ref parSqlTrans, ref parSqlCm);
                }        
            }
        }
        #endregion

        #region 將CodLocalAuditName自動更新至DB Server用
        /// <summary>
        /// 自動將DataTable組成對應之sql交易語法，自動於DB Server交易。
        /// </summary>
        /// <param name="parDT">DataTable</param>
        /// <param name="parSqlDMLType">預期產生之SqlDML類型：Auto自動、Insert、Update、Delete</param>
        /// <param name="parSqlCn">SqlConnection 傳址參數</param>
        /// <param name="parSqlTrans">SqlTransaction 傳址參數</param>
        public static void AutoUpdateDataToDBSrv(DataTable parDT, MyAutoUpdateDBData.EnumClass.SqlDMLType parSqlDMLType,
                                                    ref SqlConnection parSqlCn, ref SqlTransaction parSqlTrans)
        {
            // A null table is skipped without opening or touching any connection.
            if (parDT != null)
            {
                // This overload prepares only the connection and transaction; SqlDmlPreparation
                // works from the table's rows rather than from SQL built in this class.
                bool autoCloseCn = DBSQLTool.CheckConnection(ref parSqlCn, ref parSqlTrans);
                try
                {
                    MyAutoUpdateDBData.SqlDmlPreparation SqlDmlPre = new MyAutoUpdateDBData.SqlDmlPreparation();

                    SqlDmlPre.DataSource = parDT;
                    SqlDmlPre.SqlCn = parSqlCn;
                    SqlDmlPre.SqlTrans = parSqlTrans;

                    // The DML type is one of the kinds listed in the parameter documentation. The
                    // TableName handed on is the DataTable's own, so a table built elsewhere needs
                    // its TableName set before this call.
                    SqlDmlPre.SetSqlDMLType = parSqlDMLType;
                    SqlDmlPre.TableName = parDT.TableName;
                    SqlDmlPre.UpdateData();
                                        
                    if (autoCloseCn != false)
                    {
                        parSqlTrans.Commit();
                    }
                }
                catch (Exception ex)
                {                    
                    if (autoCloseCn != false)
                    {
                        parSqlTrans.Rollback();
                    }
                    throw ex;
                }
                finally
                {
                    if (autoCloseCn != false)
                    {
                        DBSQLTool.CloseCn(ref parSqlCn, ref parSqlTrans);                       
                    }
                }
            }
        }

        /// <summary>
        /// 自動將DataSet組成對應之sql交易語法，自動於DB Server交易。
        /// </summary>
        /// <param name="parDS">DataSet</param>
        /// <param name="parSqlDMLType">預期產生之SqlDML類型：Auto自動、Insert、Update、Delete</param>
        /// <param name="parSqlCn">SqlConnection 傳址參數</param>
        /// <param name="parSqlTrans">SqlTransaction 傳址參數</param>
        public static void AutoUpdateDataToDBSrv(DataSet parDS, MyAutoUpdateDBData.EnumClass.SqlDMLType parSqlDMLType,
                                                    ref SqlConnection parSqlCn, ref SqlTransaction parSqlTrans)
        {
            if (parDS != null)
            {
                bool autoCloseCn = DBSQLTool.CheckConnection(ref parSqlCn, ref parSqlTrans);
                try
                {                    
                    // Each table goes through the DataTable overload with the connection and
                    // transaction prepared here, so when this call owns the transaction, one
                    // commit or rollback covers the writes of all tables.
                    foreach (DataTable tempDT in parDS.Tables)
                    {
                        AutoUpdateDataToDBSrv(tempDT, parSqlDMLType, ref parSqlCn, ref parSqlTrans);
                    }

                    if (autoCloseCn != false)
                    {
                        parSqlTrans.Commit();
                    }
                }
                catch (Exception ex)
                {                    
                    if (autoCloseCn != false)
                    {
                        parSqlTrans.Rollback();
                    }
                    throw ex;
                }
                finally
                {
                    if (autoCloseCn != false)
                    {
                        DBSQLTool.CloseCn(ref parSqlCn, ref parSqlTrans);                       
                    }
                }
            }
        }

        #endregion

    }
}
