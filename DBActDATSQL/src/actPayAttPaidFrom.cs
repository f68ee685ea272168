/*
 * Builds parameterized SQL Server commands for two tables, actPayAttPaidFrom and actStudy, and
 * runs them through DBSQLTool to select, page, insert, update and delete rows. Both classes follow
 * the same path: a private method stores a fixed SQL template in the thread-static gSql and hands
 * it, with the caller's SELECT, WHERE, SET or ORDER strings, to a DataBaseExt helper. A public
 * method then creates a new SqlCommand in the thread-static gCmd, attaches a connection only when
 * a connection string is given, binds parameters and passes the command to DBSQLTool. Key filters
 * use the form column = @param OR @param IS NULL, so a parameter that reaches the server as NULL
 * turns its filter off. Because gCmd is replaced on every call, a command returned by one call
 * should be used before the next call on the same thread.
 */
using Sys;
using Sys.Standard;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using MyDBTools;
using MyLibrary;

namespace DB.Act.DAT.SQL
{
    /// <summary>
    /// 附加檔案
    /// <para>IN：105/07/20</para>
    /// <para>UP：105/07/20</para>
    /// </summary>
    public class actPayAttPaidFrom
    {
        /// <summary>
        /// These fields are static and kept per thread. Each method overwrites them, so the
        /// command returned by SelectCmd is replaced by the next call on the same thread.
        /// </summary>
        [System.ThreadStatic]
        private static string gSql = "";
        /// <summary>
        /// With ThreadStatic, the initializer runs only on the thread that initializes the class;
        /// on other threads this field starts as null, so every public method assigns a new command
        /// before reading it.
        /// </summary>
        [System.ThreadStatic]
        private static SqlCommand gCmd = null;
        // MS-SQL server 不允許資料表名稱為「保留名稱」，因此需要調整。  IN 105/07/20
        // ex. [order]
        private static string gDbName = typeof(actPayAttPaidFrom).Name;

        #region Select Metheds
        /// <summary>
        /// 查詢：全部
        /// <para>SELECT 選擇條件：TOP 100 PERCENT</para>
        /// </summary>
        /// <param name="pSELECT">特別的SELECT字串</param>
        /// <param name="pWHERE">特別的WHERE字串</param>
        /// <param name="pORDER">特別的ORDER字串</param>
        /// <returns>SQL</returns>
        private static string SelectSQL(string pSELECT, string pWHERE, string pORDER)
        {
            #region SQL
            // Each key filter is true when the parameter is NULL, so passing only pacmYear = 105
            // and leaving the rest NULL returns every row of year 105 for all other key values.
            gSql = @"
SELECT TOP 100 PERCENT *
  FROM actPayAttPaidFrom A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acmNo = @acmNo OR @acmNo IS NULL)
   AND (A.acmNo1 = @acmNo1 OR @acmNo1 IS NULL)
   AND (A.acpPayYear = @acpPayYear OR @acpPayYear IS NULL)
   AND (A.acpPayNo = @acpPayNo OR @acpPayNo IS NULL)
   AND (A.acpPayNo1 = @acpPayNo1 OR @acpPayNo1 IS NULL)
-- 付款說明因儲存時沒存到此欄位，而此表不需過濾此條件也沒關係，因此註解掉。  IN 105/07/20
   AND (A.acpPayNoPrv = @acpPayNoPrv OR @acpPayNoPrv IS NULL OR A.acpPayNoPrv IS NULL)
   AND (A.acpOption = @acpOption OR @acpOption IS NULL)
 ORDER BY A.acmYear, A.acmNo, A.acmNo1, A.acpPayYear, A.acpPayNo, A.acpPayNo1, A.acpPayNoPrv, A.acpOption
";
            #endregion
            // The template and the caller's pSELECT, pWHERE and pORDER go to
            // DataBaseExt.SelectExtension, and its returned string becomes the command text.
            return DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }
        /// <summary>
        /// Creates the select command without running it; SelectData and both paging methods build
        /// on it. Every key argument defaults to null, which leaves that filter off when it reaches
        /// the server as NULL.
        /// </summary>
        public static SqlCommand SelectCmd(string pSELECT = "*", string pWHERE = "", string pORDER = "", object pacmYear = null, object pacmNo = null, object pacmNo1 = null, object pacpPayYear = null, object pacpPayNo = null, object pacpPayNo1 = null, object pacpPayNoPrv = null, object pacpOption = null, string pConnectionString = "")
        {
            // A fresh command per call, stored in the per-thread field, so the one from the
            // previous call on this thread is no longer held here.
            gCmd = new SqlCommand();
            // With an empty or null string the command has no Connection, and running it then
            // depends on the executor supplying one.
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);

            // The eight parameter names match the @ placeholders in SelectSQL without the @
            // prefix, and all eight are always bound whether or not a value was given.
            DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
            DataBaseExt.SetParameter(gCmd, "acmNo", pacmNo);
            DataBaseExt.SetParameter(gCmd, "acmNo1", pacmNo1);
            DataBaseExt.SetParameter(gCmd, "acpPayYear", pacpPayYear);
            DataBaseExt.SetParameter(gCmd, "acpPayNo", pacpPayNo);
            DataBaseExt.SetParameter(gCmd, "acpPayNo1", pacpPayNo1);
            DataBaseExt.SetParameter(gCmd, "acpPayNoPrv", pacpPayNoPrv);
            DataBaseExt.SetParameter(gCmd, "acpOption", pacpOption);
            return gCmd;
        }

        /// <summary>
        /// 查詢：DataTable
        /// </summary>
        /// <param name="pSELECT"></param>
        /// <param name="pWHERE"></param>
        /// <param name="pORDER"></param>
        /// <param name="pacmYear"></param>
        /// <param name="pacmNo"></param>
        /// <param name="pacmNo1"></param>
        /// <param name="pacpPayYear"></param>
        /// <param name="pacpPayNo"></param>
        /// <param name="pacpPayNo1"></param>
        /// <param name="pacpPayNoPrv"></param>
        /// <param name="pacpOption"></param>
        /// <param name="pConnectionString"></param>
        /// <returns>DataTable</returns>
        public static DataTable SelectData(string pSELECT = "*", string pWHERE = "", string pORDER = "", object pacmYear = null, object pacmNo = null, object pacmNo1 = null, object pacpPayYear = null, object pacpPayNo = null, object pacpPayNo1 = null, object pacpPayNoPrv = null, object pacpOption = null, string pConnectionString = "")
        {
            // SelectCmd already assigns gCmd itself; this assignment stores the same command again
            // before it is passed by reference.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pacmYear, pacmNo, pacmNo1, pacpPayYear, pacpPayNo, pacpPayNo1, pacpPayNoPrv, pacpOption, pConnectionString);
            // GetDBTable takes the command by ref, so gCmd after this line holds whatever the
            // helper leaves in it.
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            // The table name comes from typeof(actPayAttPaidFrom).Name, so it is always
            // "actPayAttPaidFrom" whatever pSELECT returns.
            dt.TableName = gDbName;
            return dt;
        }

        /// <summary>
        /// TEMP TABLE：取得分頁資料
        /// </summary>
        /// <param name="pSELECT">特別的SELECT字串</param>
        /// <param name="pWHERE">特別的WHERE字串</param>
        /// <param name="pORDER">特別的ORDER字串</param>
        /// <param name="pPageIndex">第幾筆開始</param>
        /// <param name="pPageSize">取幾筆</param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static DataTable SelectPageDataByTempTable(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize, string pConnectionString = "")
        {
            // All eight key filters are passed as null, so only pWHERE narrows the rows that the
            // paging helper splits into pages.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, null, null, null, null, null, null, pConnectionString);
            // pORDER is given both to the SELECT text and to the paging helper, which receives the
            // page index and size unchanged.
            DataTable dt = DataBaseExt.GetPageDataByTempTable(ref gCmd, pORDER, pPageIndex, pPageSize);
            dt.TableName = gDbName;
            return dt;
        }

        /// <summary>
        /// RowNumber：取得分頁資料
        /// <para>SQL Server 2008 不支援Row Number功能，需使用TempTable處理。</para>
        /// </summary>
        /// <param name="pSELECT"></param>
        /// <param name="pWHERE"></param>
        /// <param name="pORDER"></param>
        /// <param name="pPageIndex"></param>
        /// <param name="pPageSize"></param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static DataTable SelectPageDataByRowNumber(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize, string pConnectionString = "")
        {
            // Same command as the temp-table variant; only the paging helper differs, and it also
            // receives pORDER.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, null, null, null, null, null, null, pConnectionString);
            DataTable dt = DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);
            dt.TableName = gDbName;
            return dt;
        }
        #endregion

        #region Insert Metheds
        /// <summary>
        /// 新增單筆資料
        /// </summary>
        /// <returns></returns>
        // 修改主鍵的欄位型態：欄位依序為：acmYear、acmNo、acmNo1、acpPayYear、acpPayNo、acpPayNo1、acpPayNoPrv、acpOption。  IN 105/07/20
        private static string InsertSQL()
        {
            #region SQL
            // Twelve columns with matching @ placeholders; the eight key columns come first and
            // the four acpWho/acpFullTxt columns follow.
            gSql = @"
INSERT INTO actPayAttPaidFrom
    (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo
    , acpPayNo1, acpPayNoPrv, acpOption, acpWho, acpWho2
    , acpWho3, acpFullTxt)
VALUES
    (@acmYear, @acmNo, @acmNo1, @acpPayYear, @acpPayNo
    , @acpPayNo1, @acpPayNoPrv, @acpOption, @acpWho, @acpWho2
    , @acpWho3, @acpFullTxt)
";
            #endregion
            // Unlike the select, delete and update templates, the insert text passes through no
            // DataBaseExt extension, so callers cannot alter it.
            return gSql;
        }

        /// <summary>
        /// 新增單筆資料。long byte[]也增加處理了。
        /// </summary>
        /// <param name="pDr"></param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static int InsertData(DataRow pDr, string pConnectionString = "")
        {
            // Each insert builds its own command, replacing this thread's gCmd.
            gCmd = new SqlCommand();
            // No connection string leaves Connection unset, as in SelectCmd.
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            // The insert text is fixed; all parameter values come from pDr on the next line.
            gCmd.CommandText = InsertSQL();
            //long 處理
            DataBaseExt.SetParameters(gCmd, pDr);
            // The int that GetDBExec returns is passed back unchanged.
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion

        #region Delete Metheds
        /// <summary>
        /// 編輯用DeleteSQL
        /// </summary>
        /// <returns></returns>
        private static string DeleteSQL(string pWHERE)
        {
            #region SQL
            // With no pWHERE and every key parameter NULL, every condition here is true and every
            // row of actPayAttPaidFrom matches the DELETE. A row whose acpPayNoPrv is NULL matches
            // any @acpPayNoPrv value.
            gSql = @"
DELETE A
  FROM actPayAttPaidFrom A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acmNo = @acmNo OR @acmNo IS NULL)
   AND (A.acmNo1 = @acmNo1 OR @acmNo1 IS NULL)
   AND (A.acpPayYear = @acpPayYear OR @acpPayYear IS NULL)
   AND (A.acpPayNo = @acpPayNo OR @acpPayNo IS NULL)
   AND (A.acpPayNo1 = @acpPayNo1 OR @acpPayNo1 IS NULL)
-- 付款說明因儲存時沒存到此欄位，而此表不需過濾此條件也沒關係，因此註解掉。  IN 105/07/20
   AND (A.acpPayNoPrv = @acpPayNoPrv OR @acpPayNoPrv IS NULL OR A.acpPayNoPrv IS NULL)
   AND (A.acpOption = @acpOption OR @acpOption IS NULL)
";
            #endregion
            // The caller's pWHERE is combined with this template by
            // DataBaseExt.DeleteSqlExtension, and its result becomes the command text.
            return DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
        }

        /// <summary>
        /// 編輯用DeleteSQL
        /// </summary>
        /// <param name="pWHERE"></param>
        /// <param name="pMoneyField">配合 DataBaseExt.SetParameters 的金額欄位的處理</param>
        /// <param name="pacmYear"></param>
        /// <param name="pacmNo"></param>
        /// <param name="pacmNo1"></param>
        /// <param name="pacpPayYear"></param>
        /// <param name="pacpPayNo"></param>
        /// <param name="pacpPayNo1"></param>
        /// <param name="pacpPayNoPrv"></param>
        /// <param name="pacpOption"></param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static int DeleteData(string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField, object pacmYear = null, object pacmNo = null, object pacmNo1 = null, object pacpPayYear = null, object pacpPayNo = null, object pacpPayNo1 = null, object pacpPayNoPrv = null, object pacpOption = null, string pConnectionString = "")
        {
            // Builds and runs the delete in one call; the key arguments and pParameters are
            // alternative sources of values, chosen below by whether pWHERE is empty.
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            // The text is built before parameters are bound, and its placeholders decide which
            // names the bound parameters must match.
            gCmd.CommandText = DeleteSQL(pWHERE);

            // When pWHERE is given, values come only from pParameters with pMoneyField, and the
            // eight key arguments are ignored even if set.
            if (!string.IsNullOrEmpty(pWHERE))
            {
                DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                // With no pWHERE, pParameters and pMoneyField are ignored and the eight keys are
                // bound; a key left null reaches SQL as the NULL that disables its filter.
                DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
                DataBaseExt.SetParameter(gCmd, "acmNo", pacmNo);
                DataBaseExt.SetParameter(gCmd, "acmNo1", pacmNo1);
                DataBaseExt.SetParameter(gCmd, "acpPayYear", pacpPayYear);
                DataBaseExt.SetParameter(gCmd, "acpPayNo", pacpPayNo);
                DataBaseExt.SetParameter(gCmd, "acpPayNo1", pacpPayNo1);
                DataBaseExt.SetParameter(gCmd, "acpPayNoPrv", pacpPayNoPrv);
                DataBaseExt.SetParameter(gCmd, "acpOption", pacpOption);
            }
            // The result of GetDBExec is returned unchanged.
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion

        #region Update Metheds
        /// <summary>
        /// 編輯用UpdateSQL
        /// </summary>
        /// <param name="pSET"></param>
        /// <param name="pWHERE"></param>
        /// <returns></returns>
        // 修改主鍵的欄位型態：欄位依序為：acmYear、acmNo、acmNo1、acpPayYear、acpPayNo、acpPayNo1、acpPayNoPrv、acpOption。  IN 105/07/20
        private static string UpdateSQL(string pSET, string pWHERE)
        {
            #region SQL
            // The same @ key parameters both set the key columns and filter the rows, so with
            // values from a DataRow the matching rows are rewritten with the keys they already
            // have. With every key NULL, every row is updated, and because NULL keys also feed the
            // SET, those key columns become NULL.
            gSql = @"
UPDATE A
   SET acmYear = @acmYear
      ,acmNo = @acmNo
      ,acmNo1 = @acmNo1
      ,acpPayYear = @acpPayYear
      ,acpPayNo = @acpPayNo
      ,acpPayNo1 = @acpPayNo1
      ,acpPayNoPrv = @acpPayNoPrv
      ,acpOption = @acpOption
      ,acpWho = @acpWho
      ,acpWho2 = @acpWho2
      ,acpWho3 = @acpWho3
      ,acpFullTxt = @acpFullTxt
  FROM actPayAttPaidFrom A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acmNo = @acmNo OR @acmNo IS NULL)
   AND (A.acmNo1 = @acmNo1 OR @acmNo1 IS NULL)
   AND (A.acpPayYear = @acpPayYear OR @acpPayYear IS NULL)
   AND (A.acpPayNo = @acpPayNo OR @acpPayNo IS NULL)
   AND (A.acpPayNo1 = @acpPayNo1 OR @acpPayNo1 IS NULL)
-- 付款說明因儲存時沒存到此欄位，而此表不需過濾此條件也沒關係，因此註解掉。  IN 105/07/20
   AND (A.acpPayNoPrv = @acpPayNoPrv OR @acpPayNoPrv IS NULL OR A.acpPayNoPrv IS NULL)
   AND (A.acpOption = @acpOption OR @acpOption IS NULL)
";
            #endregion
            // pSET and pWHERE are combined with this template by DataBaseExt.UpdateSqlExtension,
            // and its result becomes the command text.
            return DataBaseExt.UpdateSqlExtension(gSql, pSET, pWHERE);
        }

        /// <summary>
        /// 編輯用UpdateData
        /// </summary>
        /// <param name="pSET">特別的set字串</param>
        /// <param name="pWHERE">特別的where字串</param>
        /// <param name="pParameters">特別的where欄位參數</param>
        /// <param name="pMoneyField">配合 DataBaseExt.SetParameters 的金額欄位的處理</param>
        /// <param name="pDr"></param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static int UpdateData(string pSET, string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField, DataRow pDr, string pConnectionString = "")
        {
            // Each update builds its own command in this thread's gCmd.
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            // The custom SET and WHERE strings are applied to the text before any parameter is
            // bound.
            gCmd.CommandText = UpdateSQL(pSET, pWHERE);

            //long 處理
            if (!string.IsNullOrEmpty(pSET) || !string.IsNullOrEmpty(pWHERE))
            {
                // If either pSET or pWHERE is non-empty, every value comes from pParameters with
                // pMoneyField and pDr is not read. With both empty, the else branch binds from pDr
                // and ignores pParameters and pMoneyField.
                DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                // No money-field list is given for this table's row.
                DataBaseExt.SetParameters(gCmd, pDr);
            }
            // The result of GetDBExec is returned unchanged.
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion

        #region SelectMix
        /// <summary>
        /// 查詢：全部
        /// <para>SELECT 選擇條件：TOP 100 PERCENT</para>
        /// <para>實例：SelectMixData</para>
        /// </summary>
        /// <param name="pSELECT">特別的SELECT字串</param>
        /// <param name="pWHERE">特別的WHERE字串</param>
        /// <param name="pORDER">特別的ORDER字串</param>
        /// <returns>SQL</returns>
        private static string SelectMixSQL(string pSELECT, string pWHERE, string pORDER)
        {
            #region SQL
            // Rows with a NULL acpPayNoPrv pass through the last OR term whatever @acpPayNoPrv
            // holds, so they match here exactly as in SelectSQL; the other filters and the ORDER
            // BY are the same as SelectSQL's.
            gSql = @"
SELECT TOP 100 PERCENT *
  FROM actPayAttPaidFrom A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acmNo = @acmNo OR @acmNo IS NULL)
   AND (A.acmNo1 = @acmNo1 OR @acmNo1 IS NULL)
   AND (A.acpPayYear = @acpPayYear OR @acpPayYear IS NULL)
   AND (A.acpPayNo = @acpPayNo OR @acpPayNo IS NULL)
   AND (A.acpPayNo1 = @acpPayNo1 OR @acpPayNo1 IS NULL)
-- 付款說明因儲存時沒存到此欄位，而此表不需過濾此條件也沒關係，因此註解掉。  IN 105/07/20
   AND (ISNULL(A.acpPayNoPrv, 0)= @acpPayNoPrv OR @acpPayNoPrv IS NULL OR A.acpPayNoPrv IS NULL)
   AND (A.acpOption = @acpOption OR @acpOption IS NULL)
 ORDER BY A.acmYear, A.acmNo, A.acmNo1, A.acpPayYear, A.acpPayNo, A.acpPayNo1, A.acpPayNoPrv, A.acpOption
";
            #endregion
            // The SELECT, WHERE and ORDER strings go through the same SelectExtension helper as
            // SelectSQL.
            return DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }
        /// <summary>
        /// Positional callers must note that pacpOption comes before pacpPayNoPrv here, the reverse
        /// of SelectCmd, and that there is no connection-string parameter.
        /// </summary>
        public static SqlCommand SelectMixCmd(string pSELECT = "*", string pWHERE = "", string pORDER = "", object pacmYear = null, object pacmNo = null, object pacmNo1 = null, object pacpPayYear = null, object pacpPayNo = null, object pacpPayNo1 = null, object pacpOption = null, object pacpPayNoPrv = null)
        {
            // No Connection is assigned, so running this command depends on the executor supplying
            // one.
            gCmd = new SqlCommand();
            gCmd.CommandText = SelectMixSQL(pSELECT, pWHERE, pORDER);

            DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
            DataBaseExt.SetParameter(gCmd, "acmNo", pacmNo);
            DataBaseExt.SetParameter(gCmd, "acmNo1", pacmNo1);
            DataBaseExt.SetParameter(gCmd, "acpPayYear", pacpPayYear);
            DataBaseExt.SetParameter(gCmd, "acpPayNo", pacpPayNo);
            DataBaseExt.SetParameter(gCmd, "acpPayNo1", pacpPayNo1);
            // Bound by name, so the swapped argument order does not change which placeholder each
            // value fills.
            DataBaseExt.SetParameter(gCmd, "acpPayNoPrv", pacpPayNoPrv);
            DataBaseExt.SetParameter(gCmd, "acpOption", pacpOption);
            return gCmd;
        }

        /// <summary>
        /// Forwards its arguments to SelectMixCmd by position in the same order, so pacpOption and
        /// pacpPayNoPrv reach the right parameters.
        /// </summary>
        public static DataTable SelectMixData(string pSELECT = "*", string pWHERE = "", string pORDER = "", object pacmYear = null, object pacmNo = null, object pacmNo1 = null, object pacpPayYear = null, object pacpPayNo = null, object pacpPayNo1 = null, object pacpOption = null, object pacpPayNoPrv = null)
        {
            // The command reaches GetDBTable without a connection of its own.
            gCmd = SelectMixCmd(pSELECT, pWHERE, pORDER, pacmYear, pacmNo, pacmNo1, pacpPayYear, pacpPayNo, pacpPayNo1, pacpOption, pacpPayNoPrv);
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            dt.TableName = gDbName;
            return dt;
        }
        #endregion

    }

    /// <summary>
    /// 留職停薪、約聘人員申請留職停薪檔
    /// <para>IN：105/07/20</para>
    /// <para>UP：105/07/20</para>
    /// </summary>
    public class actStudy
    {
        /// <summary>
        /// These fields are static and kept per thread. Each method overwrites them.
        /// </summary>
        [System.ThreadStatic]
        private static string gSql = "";
        /// <summary>
        /// As in actPayAttPaidFrom, this field is null on any thread other than the one that ran
        /// the initializer until a method assigns it.
        /// </summary>
        [System.ThreadStatic]
        private static SqlCommand gCmd = null;
        // MS-SQL server 不允許資料表名稱為「保留名稱」，因此需要調整。  IN 105/07/20
        // ex. [order]
        private static string gDbName = typeof(actStudy).Name;

        #region Select Metheds
        /// <summary>
        /// 查詢：全部
        /// <para>SELECT 選擇條件：TOP 100 PERCENT</para>
        /// </summary>
        /// <param name="pSELECT">特別的SELECT字串</param>
        /// <param name="pWHERE">特別的WHERE字串</param>
        /// <param name="pORDER">特別的ORDER字串</param>
        /// <returns>SQL</returns>
        private static string SelectSQL(string pSELECT, string pWHERE, string pORDER)
        {
            #region SQL
            // Two key filters, each off when its parameter is NULL; rows come back ordered by year
            // and then acpStdNo.
            gSql = @"
SELECT TOP 100 PERCENT *
  FROM actStudy A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acpStdNo = @acpStdNo OR @acpStdNo IS NULL)
 ORDER BY A.acmYear, A.acpStdNo
";
            #endregion
            // The caller's strings are combined with the template by SelectExtension, as in the
            // other class.
            return DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }
        /// <summary>
        /// Builds but does not run the select. The two keys default to null, which leaves both
        /// filters off and selects every row.
        /// </summary>
        public static SqlCommand SelectCmd(string pSELECT = "*", string pWHERE = "", string pORDER = "", object pacmYear = null, object pacpStdNo = null, string pConnectionString = "")
        {
            // A new command per call replaces this thread's gCmd.
            gCmd = new SqlCommand();
            // Without a connection string the command has no Connection.
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);

            // Both parameters are always bound, with null when no key was given.
            DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
            DataBaseExt.SetParameter(gCmd, "acpStdNo", pacpStdNo);
            return gCmd;
        }

        /// <summary>
        /// 查詢：DataTable
        /// </summary>
        /// <param name="pSELECT"></param>
        /// <param name="pWHERE"></param>
        /// <param name="pORDER"></param>
        /// <param name="pacmYear">會計年度</param>
        /// <param name="pacpStdNo">循序*-經辦單位</param>
        /// <param name="pConnectionString"></param>
        /// <returns>DataTable</returns>
        public static DataTable SelectData(string pSELECT = "*", string pWHERE = "", string pORDER = "", object pacmYear = null, object pacpStdNo = null, string pConnectionString = "")
        {
            // Reuses SelectCmd and stores its command in gCmd again before passing it by
            // reference.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pacmYear, pacpStdNo, pConnectionString);
            // gCmd afterwards holds whatever GetDBTable leaves in it.
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            // Always named "actStudy", taken from typeof(actStudy).Name.
            dt.TableName = gDbName;
            return dt;
        }

        /// <summary>
        /// TEMP TABLE：取得分頁資料
        /// </summary>
        /// <param name="pSELECT">特別的SELECT字串</param>
        /// <param name="pWHERE">特別的WHERE字串</param>
        /// <param name="pORDER">特別的ORDER字串</param>
        /// <param name="pPageIndex">第幾筆開始</param>
        /// <param name="pPageSize">取幾筆</param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static DataTable SelectPageDataByTempTable(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize, string pConnectionString = "")
        {
            // Both key filters are passed as null, so only pWHERE limits the rows before paging.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);
            DataTable dt = DataBaseExt.GetPageDataByTempTable(ref gCmd, pORDER, pPageIndex, pPageSize);
            dt.TableName = gDbName;
            return dt;
        }

        /// <summary>
        /// RowNumber：取得分頁資料
        /// <para>SQL Server 2008 不支援Row Number功能，需使用TempTable處理。</para>
        /// </summary>
        /// <param name="pSELECT"></param>
        /// <param name="pWHERE"></param>
        /// <param name="pORDER"></param>
        /// <param name="pPageIndex"></param>
        /// <param name="pPageSize"></param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static DataTable SelectPageDataByRowNumber(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize, string pConnectionString = "")
        {
            // Same command as the temp-table variant; GetPageDataByRowNumber receives pORDER, the
            // page index and the size.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);
            DataTable dt = DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);
            dt.TableName = gDbName;
            return dt;
        }
        #endregion

        #region Insert Metheds
        /// <summary>
        /// 新增單筆資料
        /// </summary>
        /// <returns></returns>
        private static string InsertSQL()
        {
            #region SQL
            // Twenty-seven columns with matching @ placeholders, all filled from one DataRow.
            gSql = @"
INSERT INTO actStudy
    (acmYear, acpStdNo, acmNo, acpPayYear, acpPayNo
    , acpPayNoPrv, CaseNo, formtype, Applydate, sPersonalNo
    , empName, empDepCode, empDepName, sGrade, applyextension
    , stayyear, staymonth, applyyear, applyperiod, studyscore
    , studytype, studyschool, studymajor, studygrade, Payway
    , totamount, fdate)
VALUES
    (@acmYear, @acpStdNo, @acmNo, @acpPayYear, @acpPayNo
    , @acpPayNoPrv, @CaseNo, @formtype, @Applydate, @sPersonalNo
    , @empName, @empDepCode, @empDepName, @sGrade, @applyextension
    , @stayyear, @staymonth, @applyyear, @applyperiod, @studyscore
    , @studytype, @studyschool, @studymajor, @studygrade, @Payway
    , @totamount, @fdate)
";
            #endregion
            // Returned as is, with no extension hook, so inserts cannot be customized by the
            // caller.
            return gSql;
        }

        /// <summary>
        /// 新增單筆資料。long byte[]也增加處理了。
        /// </summary>
        /// <param name="pDr"></param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static int InsertData(DataRow pDr, string pConnectionString = "")
        {
            // Each insert uses a new command on this thread's gCmd.
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            // Parameters come from pDr, and "totamount" is passed as the only money field;
            // UpdateData's row path passes the same list.
            gCmd.CommandText = InsertSQL();
            //long 處理
            DataBaseExt.SetParameters(gCmd, pDr, new string[] { "totamount" });
            // GetDBExec's result is returned unchanged.
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion

        #region Delete Metheds
        /// <summary>
        /// 編輯用DeleteSQL
        /// </summary>
        /// <returns></returns>
        private static string DeleteSQL(string pWHERE)
        {
            #region SQL
            // With no pWHERE and both keys NULL, both conditions are true and every row of
            // actStudy matches the DELETE.
            gSql = @"
DELETE A
  FROM actStudy A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acpStdNo = @acpStdNo OR @acpStdNo IS NULL)
";
            #endregion
            // pWHERE is combined with the template by DeleteSqlExtension.
            return DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
        }

        /// <summary>
        /// 編輯用DeleteSQL
        /// </summary>
        /// <param name="pWHERE"></param>
        /// <param name="pMoneyField">配合 DataBaseExt.SetParameters 的金額欄位的處理</param>
        /// <param name="pacmYear">會計年度</param>
        /// <param name="pacpStdNo">循序*-經辦單位</param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static int DeleteData(string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField, object pacmYear = null, object pacpStdNo = null, string pConnectionString = "")
        {
            // The key arguments and pParameters are alternative value sources, chosen below by
            // whether pWHERE is empty.
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            gCmd.CommandText = DeleteSQL(pWHERE);

            // A non-empty pWHERE binds only pParameters with pMoneyField and ignores both key
            // arguments.
            if (!string.IsNullOrEmpty(pWHERE))
            {
                DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                // With no pWHERE, a null key stays unfiltered, so passing only pacmYear deletes
                // every acpStdNo row of that year.
                DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
                DataBaseExt.SetParameter(gCmd, "acpStdNo", pacpStdNo);
            }
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion

        #region Update Metheds
        /// <summary>
        /// 編輯用UpdateSQL
        /// </summary>
        /// <param name="pSET"></param>
        /// <param name="pWHERE"></param>
        /// <returns></returns>
        private static string UpdateSQL(string pSET, string pWHERE)
        {
            #region SQL
            // The two keys appear both in SET and in WHERE, so with values from a row the matched
            // rows keep their keys and have the other twenty-five columns rewritten.
            gSql = @"
UPDATE A
   SET acmYear = @acmYear
      ,acpStdNo = @acpStdNo
      ,acmNo = @acmNo
      ,acpPayYear = @acpPayYear
      ,acpPayNo = @acpPayNo
      ,acpPayNoPrv = @acpPayNoPrv
      ,CaseNo = @CaseNo
      ,formtype = @formtype
      ,Applydate = @Applydate
      ,sPersonalNo = @sPersonalNo
      ,empName = @empName
      ,empDepCode = @empDepCode
      ,empDepName = @empDepName
      ,sGrade = @sGrade
      ,applyextension = @applyextension
      ,stayyear = @stayyear
      ,staymonth = @staymonth
      ,applyyear = @applyyear
      ,applyperiod = @applyperiod
      ,studyscore = @studyscore
      ,studytype = @studytype
      ,studyschool = @studyschool
      ,studymajor = @studymajor
      ,studygrade = @studygrade
      ,Payway = @Payway
      ,totamount = @totamount
      ,fdate = @fdate
  FROM actStudy A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acpStdNo = @acpStdNo OR @acpStdNo IS NULL)
";
            #endregion
            // pSET and pWHERE are combined with the template by UpdateSqlExtension.
            return DataBaseExt.UpdateSqlExtension(gSql, pSET, pWHERE);
        }

        /// <summary>
        /// 編輯用UpdateData
        /// </summary>
        /// <param name="pSET">特別的set字串</param>
        /// <param name="pWHERE">特別的where字串</param>
        /// <param name="pParameters">特別的where欄位參數</param>
        /// <param name="pMoneyField">配合 DataBaseExt.SetParameters 的金額欄位的處理</param>
        /// <param name="pDr"></param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static int UpdateData(string pSET, string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField, DataRow pDr, string pConnectionString = "")
        {
            // Each update uses a new command on this thread's gCmd.
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            // The text is built from pSET and pWHERE before the branch below decides where
            // parameter values come from.
            gCmd.CommandText = UpdateSQL(pSET, pWHERE);

            //long 處理
            if (!string.IsNullOrEmpty(pSET) || !string.IsNullOrEmpty(pWHERE))
            {
                // Taken when pSET or pWHERE is non-empty; pDr is not read on this path.
                DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                // With both pSET and pWHERE empty, every value comes from pDr, and totamount is
                // again the only money field.
                DataBaseExt.SetParameters(gCmd, pDr, new string[] { "totamount" });
            }
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion

        #region SelectExt
        /// <summary>
        /// 查詢：全部
        /// <para>SELECT 選擇條件：TOP 100 PERCENT</para>
        /// <para>特別處理要呈現名稱的欄位代碼：用 LEFT OUTER JOIN 處理了。</para>
        /// </summary>
        /// <param name="pSELECT">特別的SELECT字串</param>
        /// <param name="pWHERE">特別的WHERE字串</param>
        /// <param name="pORDER">特別的ORDER字串</param>
        /// <returns>SQL</returns>
        private static string SelectExtSQL(string pSELECT, string pWHERE, string pORDER)
        {
            #region SQL
            // Each LEFT JOIN keeps every actStudy row; when no Commoncode row matches, ISNULL
            // falls back to the raw studytype or Payway code. The codekind literals select which
            // code list each join reads, and more than one Commoncode row with the same codekind
            // and code would repeat the actStudy row.
            gSql = @"
SELECT TOP 100 PERCENT
    A.*
    , ISNULL(C.codename, A.studytype) AS studytypeName
    , ISNULL(C2.codename, A.Payway) AS PaywayName
  FROM actStudy A
  LEFT JOIN Commoncode C ON C.codekind='2' AND A.studytype=C.code
  LEFT JOIN Commoncode C2 ON C2.codekind='1' AND A.Payway=C2.code
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acpStdNo = @acpStdNo OR @acpStdNo IS NULL)
 ORDER BY A.acmYear, A.acpStdNo
";
            #endregion
            // The joined template still goes through SelectExtension, so pSELECT, pWHERE and
            // pORDER can alter it.
            return DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }
        /// <summary>
        /// Has no connection-string parameter and sets no Connection, unlike SelectCmd.
        /// </summary>
        public static SqlCommand SelectExtCmd(string pSELECT = "*", string pWHERE = "", string pORDER = "", object pacmYear = null, object pacpStdNo = null)
        {
            // Replaces this thread's gCmd, as every method here does.
            gCmd = new SqlCommand();
            gCmd.CommandText = SelectExtSQL(pSELECT, pWHERE, pORDER);

            DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
            DataBaseExt.SetParameter(gCmd, "acpStdNo", pacpStdNo);
            return gCmd;
        }

        /// <summary>
        /// Returns the joined rows with the two extra name columns, under the table name
        /// "actStudy".
        /// </summary>
        public static DataTable SelectExtData(string pSELECT = "*", string pWHERE = "", string pORDER = "", object pacmYear = null, object pacpStdNo = null)
        {
            // GetDBTable receives a command that carries no connection of its own.
            gCmd = SelectExtCmd(pSELECT, pWHERE, pORDER, pacmYear, pacpStdNo);
            DataTable dt = DBSQLTool.GetDBTable(ref gCmd);
            dt.TableName = gDbName;
            return dt;
        }

        /// <summary>
        /// Paging over the joined query with both key filters off; pORDER is given to the SELECT
        /// text and again to the paging helper.
        /// </summary>
        public static DataTable SelectExtPageDataByTempTable(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize)
        {
            // The key arguments are omitted, so they take their null defaults and only pWHERE
            // filters.
            gCmd = SelectExtCmd(pSELECT, pWHERE, pORDER);
            DataTable dt = DataBaseExt.GetPageDataByTempTable(ref gCmd, pORDER, pPageIndex, pPageSize);
            dt.TableName = gDbName;
            return dt;
        }

        /// <summary>
        /// Same joined command as the temp-table variant, paged with GetPageDataByRowNumber
        /// instead.
        /// </summary>
        public static DataTable SelectExtPageDataByRowNumber(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize)
        {
            // Both keys use their null defaults here as well.
            gCmd = SelectExtCmd(pSELECT, pWHERE, pORDER);
            DataTable dt = DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);
            dt.TableName = gDbName;
            return dt;
        }
        #endregion
    }
}
