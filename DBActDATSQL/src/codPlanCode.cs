/*
 * Builds and runs parameterized SQL Server commands that read, insert, update and delete rows of
 * the codPlanCode table, plus a lookup of one plan code together with the stored codes that are
 * its prefixes. Each public method puts a new SqlCommand in the per-thread gCmd and attaches a
 * connection only when a connection string is given. It takes the command text from a private
 * method that fills gSql with a template and, except for the insert, passes it through a
 * DataBaseExt helper. It then binds parameters and hands the command to DBSQLTool or a DataBaseExt
 * paging helper. Returned tables are renamed to the class name.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;

namespace DB.Act.DAT.SQL
{
    /// <summary>
    /// Ext_codPlanCode -- 
    /// 新增修改刪除查詢:ad1,as1.
    /// </summary>
    public class codPlanCode
    {
        /// <summary>
        /// ThreadStatic gives each thread its own copy of the last SQL template. The "" initializer
        /// runs only on the thread that first initializes the class, so other threads start with
        /// null. Every method assigns it before reading it.
        /// </summary>
        [ThreadStatic]
        static string gSql = "";
        /// <summary>
        /// This is the command under construction for the current thread, so calls on different
        /// threads never share a command. Each public method replaces it, and SelectData assigns it
        /// the same object that SelectCmd already stored.
        /// </summary>
        [ThreadStatic]
        static SqlCommand gCmd = null;
        /// <summary>
        /// This field is not thread-static: it holds one shared value, "codPlanCode", used as the
        /// TableName of every returned DataTable.
        /// </summary>
        static string gDbName = typeof(codPlanCode).Name;
        #region ★取select.
        /// <summary>
        /// select:ad1-0.
        /// (必須自行定義新資料庫命名Function名稱,不要使用此制式內含的名稱)
        /// </summary>
        /// <param name="pSELECT">select內容說明</param>
        /// <param name="pWHERE">where限制條件</param>
        /// <param name="pORDER">order排序條件</param>
        /// <returns></returns>
        private static string SelectSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Each key filter has the form (column = @p OR @p IS NULL), so a key bound as SQL NULL
            // drops that filter, and with both keys NULL every row matches. TOP 100 PERCENT is
            // what lets SQL Server accept the ORDER BY if this text is ever placed inside a
            // derived table.
            gSql = @"
SELECT TOP 100 PERCENT *
  FROM codPlanCode A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.plnPlanCode = @plnPlanCode OR @plnPlanCode IS NULL)
 ORDER BY A.codCodeVer, A.plnPlanCode
";
            // The caller's pSELECT, pWHERE and pORDER are handed to DataBaseExt.SelectExtension
            // together with the template, and its return value, not the raw template, becomes the
            // command text.
            return DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// select:ad1-1.
        /// </summary>
        /// <param name="pSELECT">select內容說明</param>
        /// <param name="pWHERE">where限制條件</param>
        /// <param name="pORDER">order排序條件</param>
        /// <param name="pcodCodeVer">$pDbField_Prompt</param>
        /// <param name="pplnPlanCode">$pDbField_Prompt</param>
        /// <param name="pConnectionString">DB Connection String</param>
        /// <returns></returns>
        public static SqlCommand SelectCmd(string pSELECT, string pWHERE, string pORDER, object pcodCodeVer, object pplnPlanCode, string pConnectionString)
        {
            // A fresh command is made for every call; the connection created below is only
            // attached, not opened.
            gCmd = new SqlCommand();
            // With a null or empty connection string the command is returned with Connection left
            // unset.
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            // The text is set before the keys are bound. Both keys go to SetParameter even when
            // null, and the template's IS NULL checks then decide, depending on how null is bound,
            // whether each filter applies.
            gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);
            DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
            DataBaseExt.SetParameter(gCmd, "plnPlanCode", pplnPlanCode);
            return gCmd;
        }

        /// <summary>
        /// select:ad1-1.
        /// </summary>
        /// <param name="pSELECT">select內容說明</param>
        /// <param name="pWHERE">where限制條件</param>
        /// <param name="pORDER">order排序條件</param>
        /// <param name="pcodCodeVer">$pDbField_Prompt</param>
        /// <param name="pplnPlanCode">$pDbField_Prompt</param>
        /// <param name="pConnectionString">DB Connection String</param>
        /// <returns></returns>
        public static DataTable SelectData(string pSELECT, string pWHERE, string pORDER, object pcodCodeVer, object pplnPlanCode, string pConnectionString)
        {
            // Reusing SelectCmd keeps the query text and key binding identical between the command
            // form and the table form; the ref argument lets DBSQLTool.GetDBTable replace the
            // command variable.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pcodCodeVer, pplnPlanCode, pConnectionString);
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            // The result is renamed to "codPlanCode" whatever name the helper gave it.
            dt.TableName = gDbName;
            return dt;
        }

        /// <summary>
        /// select:ad1-1.
        /// 使用'暫存表'方式執行分頁(Paging)查詢.
        /// </summary>
        /// <param name="pSELECT">select內容說明</param>
        /// <param name="pWHERE">where限制條件</param>
        /// <param name="pORDER">order排序條件</param>
        /// <param name="pPageIndex">目前頁碼[1起始].(-1:不分頁)</param>
        /// <param name="pPageSize">每頁顯示[資料幾筆].(-1:不分頁)</param>
        /// <param name="pConnectionString">DB Connection String</param>
        /// <returns></returns>
        public static DataTable SelectPageDataByTempTable(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize, string pConnectionString)
        {
            // Both keys are passed as null, so rows are limited by pWHERE and the template's IS
            // NULL branches. pORDER goes to the paging helper as well, along with the 1-based page
            // number and the page size; per the parameter notes, -1 means no paging.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);
            DataTable dt = DataBaseExt.GetPageDataByTempTable(ref gCmd, pORDER, pPageIndex, pPageSize);
            dt.TableName = gDbName;
            return dt;
        }

        /// <summary>
        /// select:ad1-1.
        /// 使用'ROW_NUMBER'方式執行分頁(Paging)查詢.
        /// </summary>
        /// <param name="pSELECT">select內容說明</param>
        /// <param name="pWHERE">where限制條件</param>
        /// <param name="pORDER">order排序條件</param>
        /// <param name="pPageIndex">目前頁碼[1起始].(-1:不分頁)</param>
        /// <param name="pPageSize">每頁顯示[資料幾筆].(-1:不分頁)</param>
        /// <param name="pConnectionString">DB Connection String</param>
        /// <returns></returns>
        public static DataTable SelectPageDataByRowNumber(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize, string pConnectionString)
        {
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);
            DataTable dt = DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);
            dt.TableName = gDbName;
            return dt;
        }
        #endregion

        #region ★新增資料.
        /// <summary>
        /// Insert:as1-0.
        /// (必須自行定義新資料庫命名Function名稱,不要使用此制式內含的名稱)
        /// </summary>
        private static string InsertSQL()
        {
            // The column list and the value list hold 27 entries each, in the same order, and each
            // @name is spelled like its column. A new column has to be added to both lists at the
            // same position.
            gSql = @"
INSERT INTO codPlanCode
    (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnLevelEnd
    , plnCreateDate, plnStopFlag, plnStopDate, plnAliasNo, plnAliasNo1
    , plnAliasNo2, plnAliasNo3, plnAliasName, plnCodeSide, plnAccKind
    , plnCodeKind, plnCodeType, plnCodeFinal, plnCheckNo, plnAbatedKind
    , plnAbateKind, plnChildCnt, plnCategory, plnCreateDpt, plnExpeMemo
    , plnPlanMemo, plnWorker)
VALUES
    (@codCodeVer, @plnPlanCode, @plnPlanName, @plnLevel, @plnLevelEnd
    , @plnCreateDate, @plnStopFlag, @plnStopDate, @plnAliasNo, @plnAliasNo1
    , @plnAliasNo2, @plnAliasNo3, @plnAliasName, @plnCodeSide, @plnAccKind
    , @plnCodeKind, @plnCodeType, @plnCodeFinal, @plnCheckNo, @plnAbatedKind
    , @plnAbateKind, @plnChildCnt, @plnCategory, @plnCreateDpt, @plnExpeMemo
    , @plnPlanMemo, @plnWorker)
";
            // Unlike the other builders, the insert text is returned unchanged, with no
            // DataBaseExt helper applied.
            return gSql;
        }

        /// <summary>
        /// Insert:as1-1.
        /// </summary>
        /// <param name="pDr">$pDbTable_Prompt 資料表單筆資料</param>
        /// <param name="pConnectionString">DB Connection String</param>
        /// <returns></returns>
        public static int InsertData(DataRow pDr, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            gCmd.CommandText = InsertSQL();
            // Every value comes from the DataRow through SetParameters; no money-field list is
            // passed for this table.
            DataBaseExt.SetParameters(gCmd, pDr);
            // The method returns the int result of DBSQLTool.GetDBExec for the single INSERT.
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion

        #region ★刪除資料.
        /// <summary>
        /// Delete:ds1-0.
        /// (必須自行定義新資料庫命名Function名稱,不要使用此制式內含的名稱)
        /// </summary>
        /// <param name="pWHERE">where限制條件</param>
        /// <returns></returns>
        private static string DeleteSQL(string pWHERE)
        {
            // The key filters match the select, so with both keys bound as NULL and no extra
            // condition the statement matches every row. pWHERE is handed to
            // DataBaseExt.DeleteSqlExtension together with this text.
            gSql = @"
DELETE A
  FROM codPlanCode A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.plnPlanCode = @plnPlanCode OR @plnPlanCode IS NULL)
";
            return DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
        }

        /// <summary>
        /// Delete:ds1-1.
        /// pWHERE為空字串: 使用(pcodCodeVer、pplnPlanCode)參數進行搜尋.
        /// </summary>
        /// <param name="pWHERE">where限制條件</param>
        /// <param name="pParameters">查詢條件參數資訊(key:序號, value:內容)</param>
        /// <param name="pMoneyField">限制在查詢條件中金額需要使用money格式的欄位名稱(不含@)</param>
        /// <param name="pcodCodeVer">$pDbField_Prompt</param>
        /// <param name="pplnPlanCode">$pDbField_Prompt</param>
        /// <param name="pConnectionString">DB Connection String</param>
        /// <returns></returns>
        public static int DeleteData(string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField, object pcodCodeVer, object pplnPlanCode, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            gCmd.CommandText = DeleteSQL(pWHERE);

            // A non-empty pWHERE switches binding to pParameters and pMoneyField, and the two key
            // arguments are ignored. An empty or null pWHERE binds only the keys. For example, an
            // empty pWHERE with keys "A" and "X" deletes the rows with that key pair.
            if (!string.IsNullOrEmpty(pWHERE))
            {//只要有傳入Where,就表示欲使用自訂條件;反之則使用帶入特定參數值條件
                DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
                DataBaseExt.SetParameter(gCmd, "plnPlanCode", pplnPlanCode);
            }
            //執行動作
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion

        #region ★更新資料.
        /// <summary>
        /// Update:as1-0.
        /// 使用(pDr)更新指定資訊.
        /// (必須自行定義新資料庫命名Function名稱,不要使用此制式內含的名稱)
        /// </summary>
        /// <param name="pSET">set欲更新欄位與內容</param>
        /// <param name="pWHERE">where限制條件(輸入字串時不要含"WHERE")</param>
        /// <returns></returns>
        private static string UpdateSQL(string pSET, string pWHERE)
        {
            // The SET list writes the key columns from the same @codCodeVer and @plnPlanCode that
            // the WHERE clause matches on, so this template leaves a row's key as it was. For
            // example, keys "A"/"X" select the row and write "A"/"X" back.
            gSql = @"
UPDATE A
   SET codCodeVer = @codCodeVer
      ,plnPlanCode = @plnPlanCode
      ,plnPlanName = @plnPlanName
      ,plnLevel = @plnLevel
      ,plnLevelEnd = @plnLevelEnd
      ,plnCreateDate = @plnCreateDate
      ,plnStopFlag = @plnStopFlag
      ,plnStopDate = @plnStopDate
      ,plnAliasNo = @plnAliasNo
      ,plnAliasNo1 = @plnAliasNo1
      ,plnAliasNo2 = @plnAliasNo2
      ,plnAliasNo3 = @plnAliasNo3
      ,plnAliasName = @plnAliasName
      ,plnCodeSide = @plnCodeSide
      ,plnAccKind = @plnAccKind
      ,plnCodeKind = @plnCodeKind
      ,plnCodeType = @plnCodeType
      ,plnCodeFinal = @plnCodeFinal
      ,plnCheckNo = @plnCheckNo
      ,plnAbatedKind = @plnAbatedKind
      ,plnAbateKind = @plnAbateKind
      ,plnChildCnt = @plnChildCnt
      ,plnCategory = @plnCategory
      ,plnCreateDpt = @plnCreateDpt
      ,plnExpeMemo = @plnExpeMemo
      ,plnPlanMemo = @plnPlanMemo
      ,plnWorker = @plnWorker
  FROM codPlanCode A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.plnPlanCode = @plnPlanCode OR @plnPlanCode IS NULL)
";
            return DataBaseExt.UpdateSqlExtension(gSql, pSET, pWHERE);
        }

        /// <summary>
        /// Update:as1-1.
        /// 當pDr有送值時:使用此連線(pDr)取代更新指定資料.
        /// 當pDr未送值,則pSET, pWHERE：若pSET, pWHERE有個欄位未送值,亦表示欲更新全表;反之,若pSET、pWHERE都有送值,則表示僅更新指定資料(依照pSET、pWHERE內容進行更新).
        /// </summary>
        /// <param name="pSET">set欲更新欄位與內容</param>
        /// <param name="pWHERE">where限制條件(輸入字串時不要含"WHERE")</param>
        /// <param name="pParameters">查詢條件參數資訊(key:序號, value:內容)</param>
        /// <param name="pMoneyField">限制在查詢條件中金額需要使用money格式的欄位名稱(不含@)</param>
        /// <param name="pDr">欲強制更新的指定資訊</param>
        /// <param name="pConnectionString">DB Connection String</param>
        /// <returns></returns>
        public static int UpdateData(string pSET, string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField, DataRow pDr, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            // The text is built before the branch below, and the choice of parameter source does
            // not change it.
            gCmd.CommandText = UpdateSQL(pSET, pWHERE);

            // Parameters come from pDr only when both pSET and pWHERE are null or empty. If either
            // one is given, pParameters and pMoneyField are used and pDr is ignored; for example,
            // an empty pSET with a non-empty pWHERE binds from pParameters.
            if (string.IsNullOrEmpty(pSET) && string.IsNullOrEmpty(pWHERE))
            {//當pSET, pWHERE皆未送值,則表示欲更新pDr有列舉的欄位;反之則使用帶入設定值條件
                DataBaseExt.SetParameters(gCmd, pDr);
            }
            else
            {
                DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }

            //執行動作
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion

        #region ★所有層級-查詢
        /// <summary>
        /// select:ad2-0.
        /// 規劃碼共用層級查詢.
        /// </summary>
        /// <param name="pSELECT">select內容說明</param>
        /// <param name="pWHERE">where限制條件</param>
        /// <param name="pORDER">order排序條件</param>
        /// <returns></returns>
        private static string SelectAllLevelSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Within one exact code version, this returns the given code and every stored code
            // that is a prefix of it. For @plnPlanCode "0102", rows "01" and "0102" match and
            // "0103" does not. Because the stored code acts as the LIKE pattern, any % or _ in it
            // works as a wildcard. Rows are ordered by level, level end, then code.
            gSql = @"
SELECT TOP 100 PERCENT
    A.*
  FROM codPlanCode A
 WHERE 1 = 1
   AND A.codCodeVer = @codCodeVer
   AND @plnPlanCode LIKE A.plnPlanCode + '%'
 ORDER BY A.codCodeVer, A.plnLevel, A.plnLevelEnd, A.plnPlanCode
";
            // Caller fragments go through the same SelectExtension helper used by the plain
            // select.
            return DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// select:ad2-1.
        /// 規劃碼共用層級查詢.
        /// </summary>
        /// <param name="pSELECT">select內容說明</param>
        /// <param name="pWHERE">where限制條件</param>
        /// <param name="pORDER">order排序條件</param>
        /// <param name="pcodCodeVer">$pDbField_Prompt</param>
        /// <param name="pplnPlanCode">$pDbField_Prompt</param>
        /// <param name="pConnectionString">DB Connection String</param>
        /// <returns></returns>
        public static SqlCommand SelectAllLevelCmd(string pSELECT, string pWHERE, string pORDER, object pcodCodeVer, object pplnPlanCode, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            gCmd.CommandText = SelectAllLevelSQL(pSELECT, pWHERE, pORDER);
            // Both values matter here: this template has no IS NULL branch, so a NULL version or
            // code makes the = and LIKE tests unknown and no rows return.
            DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
            DataBaseExt.SetParameter(gCmd, "plnPlanCode", pplnPlanCode);
            return gCmd;
        }

        /// <summary>
        /// select:ad2-1.
        /// 規劃碼共用層級查詢.
        /// </summary>
        /// <param name="pSELECT">select內容說明</param>
        /// <param name="pWHERE">where限制條件</param>
        /// <param name="pORDER">order排序條件</param>
        /// <param name="pcodCodeVer">$pDbField_Prompt</param>
        /// <param name="pplnPlanCode">$pDbField_Prompt</param>
        /// <param name="pConnectionString">DB Connection String</param>
        /// <returns></returns>
        public static DataTable SelectAllLevelData(string pSELECT, string pWHERE, string pORDER, object pcodCodeVer, object pplnPlanCode, string pConnectionString)
        {
            // This follows the same steps as SelectData, but with the prefix-lookup command.
            gCmd = SelectAllLevelCmd(pSELECT, pWHERE, pORDER, pcodCodeVer, pplnPlanCode, pConnectionString);
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            dt.TableName = gDbName;
            return dt;
        }
        #endregion
    }
}
