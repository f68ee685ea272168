/*
 * Reads and writes rows of the codOutlayCode table through static methods, each of which builds a
 * SQL text, wraps it in a new SqlCommand and hands it to the shared MyLibrary and MyDBTools
 * helpers. Select, delete and update statements filter on codCodeVer and oulOutlayCode, and a key
 * whose parameter is NULL in SQL places no limit on the rows. The SelectAllLevel methods instead
 * match, within one version, every code that is a prefix of a given code. Each SQL builder writes
 * gSql before returning, and each public method replaces gCmd with a fresh command, so no command
 * carries over between calls. Select methods return a DataTable named after the class, and the
 * write methods return whatever GetDBExec returns.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace DB.Act.DAT.SQL
{
    /// <summary>
    /// Static data access for codOutlayCode. It uses per-thread static gSql and gCmd, and it
    /// adds a query for the parent levels of an outlay code.
    /// </summary>
    public class codOutlayCode
    {
        /// <summary>
        /// Every method assigns gSql and gCmd before reading them, so their starting values are
        /// never relied on.
        /// </summary>
        [ThreadStatic]
        static string gSql = "";
        [ThreadStatic]
        static SqlCommand gCmd = null;
        /// <summary>
        /// Evaluates to "codOutlayCode" and is stamped onto every DataTable this class returns as
        /// its TableName.
        /// </summary>
        static string gDbName = typeof(codOutlayCode).Name;

        /// <summary>
        /// Select SQL
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        private static string SelectSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Each filter line has the form "column = @p OR @p IS NULL", so a NULL parameter turns
            // that line true for every row. For example, a version with a NULL code lists all
            // codes of that version.
            gSql = @"
SELECT TOP 100 PERCENT *
  FROM codOutlayCode A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.oulOutlayCode = @oulOutlayCode OR @oulOutlayCode IS NULL)
 ORDER BY A.codCodeVer, A.oulOutlayCode
";
            // The fixed text is only a base: the caller's select list, extra condition and order
            // are merged into it by SelectExtension.
            return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// Select Command
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        /// <param name="pcodCodeVer">codCodeVer (object)</param>
        /// <param name="poulOutlayCode">oulOutlayCode (object)</param>
        /// <param name="pConnectionString">DB Connection</param>
        public static SqlCommand SelectCmd(string pSELECT, string pWHERE, string pORDER, object pcodCodeVer, object poulOutlayCode, string pConnectionString)
        {
            gCmd = new SqlCommand();
            // With a null or empty connection string the command is returned without a Connection,
            // so whoever runs it must supply one.
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = (new SqlConnection(pConnectionString));
            }
            gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);
            // The parameter names must match the @codCodeVer and @oulOutlayCode markers in the SQL
            // text, and CommandText is set first so both travel on the same command.
            MyLibrary.DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "oulOutlayCode", poulOutlayCode);
            return gCmd;
        }

        /// <summary>
        /// Select Data
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        /// <param name="pcodCodeVer">codCodeVer (object)</param>
        /// <param name="poulOutlayCode">oulOutlayCode (object)</param>
        /// <param name="pConnectionString">DB Connection</param>
        public static DataTable SelectData(string pSELECT, string pWHERE, string pORDER, object pcodCodeVer, object poulOutlayCode, string pConnectionString)
        {
            // The command is built through SelectCmd, so filtering and connection rules are the
            // same as when a caller builds the command itself.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pcodCodeVer, poulOutlayCode, pConnectionString);
            DataTable dt = MyDBTools.DBSQLTool.GetDBTable(ref gCmd);
            // Naming the table gives callers that merge several results a stable name for this
            // one.
            dt.TableName = gDbName;
            return dt;
        }

        /// <summary>
        /// GetPageDataByTempTable
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        /// <param name="pPageIndex">Page Index</param>
        /// <param name="pPageSize">Page Size</param>
        public static DataTable SelectPageDataByTempTable(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize, string pConnectionString)
        {
            // Both keys are passed as null, so their filter lines match every row and only pWHERE
            // narrows the page.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);
            // pORDER goes to the paging helper as well as into the SQL, since the helper needs an
            // order to number or cut the pages.
            DataTable dt = MyLibrary.DataBaseExt.GetPageDataByTempTable(ref gCmd, pORDER, pPageIndex, pPageSize);
            dt.TableName = gDbName;
            return dt;
        }
        /// <summary>
        /// GetPageDataByRowNumber
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        /// <param name="pPageIndex">Page Index</param>
        /// <param name="pPageSize">Page Size</param>
        public static DataTable SelectPageDataByRowNumber(string pSELECT, string pWHERE, string pORDER, int pPageIndex, int pPageSize, string pConnectionString)
        {
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);
            DataTable dt = MyLibrary.DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);
            dt.TableName = gDbName;
            return dt;
        }

        /// <summary>
        /// Insert SQL
        /// </summary>
        private static string InsertSQL()
        {
            // Lists 20 columns, and every one must be present as a parameter built from the
            // DataRow, because each appears as an @ marker in VALUES.
            gSql = @"
INSERT INTO codOutlayCode
    (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel, oulLevelEnd
    , oulAccKind, oulCodeKind, oulCodeFinal, oulMapMainCode, oulMapPlanCode
    , oulMapWorkCode, oulCheckNo, oulAliasNo, oulAliasName, oulCreateDate
    , oulStopFlag, oulStopDate, oulChildCnt, oulAbateKind, oulCategory
    )
VALUES
    (@codCodeVer, @oulOutlayCode, @oulOutlayName, @oulLevel, @oulLevelEnd
    , @oulAccKind, @oulCodeKind, @oulCodeFinal, @oulMapMainCode, @oulMapPlanCode
    , @oulMapWorkCode, @oulCheckNo, @oulAliasNo, @oulAliasName, @oulCreateDate
    , @oulStopFlag, @oulStopDate, @oulChildCnt, @oulAbateKind, @oulCategory
    )
";
            return gSql;
        }

        /// <summary>
        /// Insert Data
        /// </summary>
        /// <param name="pDr">DataRow</param>
        public static int InsertData(DataRow pDr, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = (new SqlConnection(pConnectionString));
            }
            gCmd.CommandText = InsertSQL();
            // Unlike actTaxi, no money-field list is passed here, so the values are taken from the
            // row's columns with the default handling of SetParameters.
            MyLibrary.DataBaseExt.SetParameters(gCmd, pDr);
            return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
        }

        /// <summary>
        /// delete SQL
        /// </summary>
        /// <param name="pWHERE">Where condition</param>
        private static string DeleteSQL(string pWHERE)
        {
            // With an empty extra condition and both keys NULL in SQL, every filter line is true
            // and the statement removes every row of the table.
            gSql = @"
DELETE A
  FROM codOutlayCode A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.oulOutlayCode = @oulOutlayCode OR @oulOutlayCode IS NULL)
";
            return MyLibrary.DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
        }

        /// <summary>
        /// Delete Data
        /// </summary>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pParameters">parameter</param>
        /// <param name="pcodCodeVer">codCodeVer (object)</param>
        /// <param name="poulOutlayCode">oulOutlayCode (object)</param>
        public static int DeleteData(string pWHERE, System.Collections.Generic.Dictionary<string, object> pParameters, string[] pMoneyField, object pcodCodeVer, object poulOutlayCode, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = (new SqlConnection(pConnectionString));
            }
            gCmd.CommandText = DeleteSQL(pWHERE);
            // A non-empty pWHERE means its parameters come from the dictionary (with pMoneyField
            // for money columns). The two key arguments are then not set by this method.
            if (!string.IsNullOrEmpty(pWHERE))
            {
                MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                // This path is used only when pWHERE is null or empty, so the key arguments alone
                // decide which rows are deleted.
                MyLibrary.DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
                MyLibrary.DataBaseExt.SetParameter(gCmd, "oulOutlayCode", poulOutlayCode);
            }
            return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
        }


        /// <summary>
        /// update
        /// </summary>
        /// <param name="pSET">Set field</param>
        /// <param name="pWHERE">Where condition</param>
        private static string UpdateSQL(string pSET, string pWHERE)
        {
            // When the full statement is used, the key parameters appear in both SET and WHERE.
            // The row is found by its current keys and they are written back unchanged, so this
            // form cannot move a row to new key values.
            gSql = @"
UPDATE A
   SET codCodeVer = @codCodeVer
      ,oulOutlayCode = @oulOutlayCode
      ,oulOutlayName = @oulOutlayName
      ,oulLevel = @oulLevel
      ,oulLevelEnd = @oulLevelEnd
      ,oulAccKind = @oulAccKind
      ,oulCodeKind = @oulCodeKind
      ,oulCodeFinal = @oulCodeFinal
      ,oulMapMainCode = @oulMapMainCode
      ,oulMapPlanCode = @oulMapPlanCode
      ,oulMapWorkCode = @oulMapWorkCode
      ,oulCheckNo = @oulCheckNo
      ,oulAliasNo = @oulAliasNo
      ,oulAliasName = @oulAliasName
      ,oulCreateDate = @oulCreateDate
      ,oulStopFlag = @oulStopFlag
      ,oulStopDate = @oulStopDate
      ,oulChildCnt = @oulChildCnt
      ,oulAbateKind = @oulAbateKind
      ,oulCategory = @oulCategory
  FROM codOutlayCode A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.oulOutlayCode = @oulOutlayCode OR @oulOutlayCode IS NULL)
";
            return MyLibrary.DataBaseExt.UpdateSqlExtension(gSql, pSET, pWHERE);
        }

        /// <summary>
        /// Update Data
        /// </summary>
        /// <param name="pSET">Set field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pParameters">parameter</param>
        /// <param name="pDr">DataRow</param>
        public static int UpdateData(string pSET, string pWHERE, System.Collections.Generic.Dictionary<string, object> pParameters, string[] pMoneyField, DataRow pDr, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = (new SqlConnection(pConnectionString));
            }
            gCmd.CommandText = UpdateSQL(pSET, pWHERE);
            // If either pSET or pWHERE has text, every parameter must come from pParameters. Only
            // when both are empty does the DataRow fill all 20 markers.
            if (!string.IsNullOrEmpty(pSET) || !string.IsNullOrEmpty(pWHERE))
            {
                MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                // The DataRow's key columns become the match condition as well as the new values.
                // For example, a row holding version V and code C updates only the rows keyed V
                // and C.
                MyLibrary.DataBaseExt.SetParameters(gCmd, pDr);
            }
            return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
        }


        /// <summary>
        /// Select SQL
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        private static string SelectAllLevelSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Unlike the other queries, both conditions here have no IS NULL fallback, so NULL for
            // either parameter returns no rows. The reversed LIKE keeps rows whose own code is a
            // prefix of the given code. For example, 123 matches stored codes 1, 12 and 123 but
            // not 124 or 1234.
            gSql = @"
SELECT TOP 100 PERCENT
    A.*
  FROM codOutlayCode A
 WHERE 1 = 1
   AND A.codCodeVer = @codCodeVer
   AND @oulOutlayCode LIKE A.oulOutlayCode + '%'
 ORDER BY A.codCodeVer, A.oulLevel, A.oulLevelEnd, A.oulOutlayCode
";
            // The result is sorted by oulLevel, then oulLevelEnd, before the code itself, unless
            // the caller's pORDER changes it through SelectExtension.
            return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// Select Command
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        /// <param name="pcodCodeVer">codCodeVer (object)</param>
        /// <param name="poulOutlayCode">oulOutlayCode (object)</param>
        public static SqlCommand SelectAllLevelCmd(string pSELECT, string pWHERE, string pORDER, object pcodCodeVer, object poulOutlayCode,string pConnectionString)
        {
            gCmd = new SqlCommand();
            // The connection rule is the same as in SelectCmd: no connection string leaves the
            // command without a Connection.
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = (new SqlConnection(pConnectionString));
            }
            gCmd.CommandText = SelectAllLevelSQL(pSELECT, pWHERE, pORDER);
            // Both values are needed because the SQL uses both parameters unconditionally.
            MyLibrary.DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "oulOutlayCode", poulOutlayCode);
            return gCmd;
        }

        /// <summary>
        /// Select Data
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        /// <param name="pcodCodeVer">codCodeVer (object)</param>
        /// <param name="poulOutlayCode">oulOutlayCode (object)</param>
        public static DataTable SelectAllLevelData(string pSELECT, string pWHERE, string pORDER, object pcodCodeVer, object poulOutlayCode, string pConnectionString)
        {
            // The command is stored in gCmd and passed by reference to GetDBTable, then the result
            // is given the class name like the other select results.
            gCmd = SelectAllLevelCmd(pSELECT, pWHERE, pORDER, pcodCodeVer, poulOutlayCode, pConnectionString);
            DataTable dt = MyDBTools.DBSQLTool.GetDBTable(ref gCmd);
            dt.TableName = gDbName;
            return dt;
        }

    }
}
