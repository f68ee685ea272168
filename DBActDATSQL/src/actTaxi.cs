using System;
using System.Data;
using System.Data.SqlClient;

namespace DB.Act.DAT.SQL
{
    /// <summary>
    /// Static data access for the actTaxi table. Every method writes the static gSql and gCmd
    /// fields, which are kept per thread, so each thread calling into this class works with its
    /// own SQL text and command.
    /// </summary>
    public class actTaxi
    {
        /// <summary>
        /// Holds the SQL text most recently built by any method of this class on the current
        /// thread. It is overwritten on each call and has no meaning between calls.
        /// </summary>
        [ThreadStatic]
        static string gSql = "";
        [ThreadStatic]
        static SqlCommand gCmd = null;
        /// <summary>
        /// Every returned DataTable is named after this class, so callers see "actTaxi" as the
        /// table name.
        /// </summary>
        static string gDbName = typeof(actTaxi).Name;

        /// <summary>
        /// Select SQL
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        private static string SelectSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Each key filter has the form "column = @p OR @p IS NULL", so a parameter passed as
            // null drops that condition. With all three keys null, every row matches.
            gSql = @"
SELECT TOP 100 PERCENT *
  FROM actTaxi A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acpTaxiNo = @acpTaxiNo OR @acpTaxiNo IS NULL)
   AND (A.acpTaxiDNo = @acpTaxiDNo OR @acpTaxiDNo IS NULL)
 ORDER BY A.acmYear, A.acpTaxiNo, A.acpTaxiDNo
";
            // SelectExtension combines pSELECT, pWHERE and pORDER with this base text. The
            // caller-supplied pieces become part of the SQL itself rather than being passed as
            // parameters.
            return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// Select Command
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        /// <param name="pacmYear">acmYear (object)</param>
        /// <param name="pacpTaxiNo">acpTaxiNo (object)</param>
        /// <param name="pacpTaxiDNo">acpTaxiDNo (object)</param>
        /// <param name="pConnectionString">DB Connection</param>
        public static SqlCommand SelectCmd(string pSELECT, string pWHERE, string pORDER, object pacmYear, object pacpTaxiNo, object pacpTaxiDNo, string pConnectionString)
        {
            // The command gets a connection only when a connection string is given. With null or
            // empty, the returned command has no connection, so the caller must attach one before
            // running it.
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = (new SqlConnection(pConnectionString));
            }
            gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);
            // All three key parameters are always added, even when null, because the SQL text
            // refers to each of them.
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acpTaxiNo", pacpTaxiNo);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acpTaxiDNo", pacpTaxiDNo);
            return gCmd;
        }

        /// <summary>
        /// Select Data
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        /// <param name="pacmYear">acmYear (object)</param>
        /// <param name="pacpTaxiNo">acpTaxiNo (object)</param>
        /// <param name="pacpTaxiDNo">acpTaxiDNo (object)</param>
        /// <param name="pConnectionString">DB Connection</param>
        public static DataTable SelectData(string pSELECT, string pWHERE, string pORDER, object pacmYear, object pacpTaxiNo, object pacpTaxiDNo, string pConnectionString)
        {
            // The command is rebuilt on every call, and the last one built stays in gCmd after the
            // call returns.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pacmYear, pacpTaxiNo, pacpTaxiDNo, pConnectionString);
            DataTable dt = MyDBTools.DBSQLTool.GetDBTable(ref gCmd);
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
            // No key filters are passed here, so the row set is limited only by pWHERE. pORDER is
            // passed again to the paging helper so it can order the rows it pages.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, null, pConnectionString);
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
            // Works like SelectPageDataByTempTable, but the paging step is done by
            // GetPageDataByRowNumber.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, null, pConnectionString);
            DataTable dt = MyLibrary.DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);
            dt.TableName = gDbName;
            return dt;
        }

        /// <summary>
        /// Insert SQL
        /// </summary>
        private static string InsertSQL()
        {
            // The column list and the VALUES list must stay in the same order and have the same
            // length. Each @name has to match a column of the DataRow that SetParameters reads
            // from.
            gSql = @"
INSERT INTO actTaxi
    (acmYear, acpTaxiNo, acpTaxiDNo, acmNo, acpPayYear
    , acpPayNo, acpPayNoPrv, CaseNo, formtype, Applydate
    , sPersonalNo, empName, empDepCode, empDepName, sGrade
    , applyextension, sBranch, nseqno, subapplydate, destinationS
    , destinationE, sReason, Payway, amount, totamount
    , fdate)
VALUES
    (@acmYear, @acpTaxiNo, @acpTaxiDNo, @acmNo, @acpPayYear
    , @acpPayNo, @acpPayNoPrv, @CaseNo, @formtype, @Applydate
    , @sPersonalNo, @empName, @empDepCode, @empDepName, @sGrade
    , @applyextension, @sBranch, @nseqno, @subapplydate, @destinationS
    , @destinationE, @sReason, @Payway, @amount, @totamount
    , @fdate)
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
            // amount and totamount are named as money fields, so SetParameters can give them
            // different parameter handling from the other columns.
            MyLibrary.DataBaseExt.SetParameters(gCmd, pDr, new string[] { "amount", "totamount" });
            return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
        }

        /// <summary>
        /// delete SQL
        /// </summary>
        /// <param name="pWHERE">Where condition</param>
        private static string DeleteSQL(string pWHERE)
        {
            // If every key parameter is null and pWHERE adds no condition, this statement deletes
            // every row in actTaxi.
            gSql = @"
DELETE A
  FROM actTaxi A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acpTaxiNo = @acpTaxiNo OR @acpTaxiNo IS NULL)
   AND (A.acpTaxiDNo = @acpTaxiDNo OR @acpTaxiDNo IS NULL)
";
            return MyLibrary.DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
        }

        /// <summary>
        /// Delete Data
        /// </summary>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pParameters">parameter</param>
        /// <param name="pacmYear">acmYear (object)</param>
        /// <param name="pacpTaxiNo">acpTaxiNo (object)</param>
        /// <param name="pacpTaxiDNo">acpTaxiDNo (object)</param>
        public static int DeleteData(string pWHERE, System.Collections.Generic.Dictionary<string, object> pParameters, string[] pMoneyField, object pacmYear, object pacpTaxiNo, object pacpTaxiDNo, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = (new SqlConnection(pConnectionString));
            }
            gCmd.CommandText = DeleteSQL(pWHERE);
            // A non-empty pWHERE switches parameters to the pParameters dictionary, and the key
            // arguments are then ignored. Every @name in the key filters must still be supplied by
            // that dictionary.
            if (!string.IsNullOrEmpty(pWHERE))
            {
                MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                // When pWHERE is empty, the key arguments act as the filter. Passing all three as
                // null matches every row.
                MyLibrary.DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
                MyLibrary.DataBaseExt.SetParameter(gCmd, "acpTaxiNo", pacpTaxiNo);
                MyLibrary.DataBaseExt.SetParameter(gCmd, "acpTaxiDNo", pacpTaxiDNo);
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
            // The SET list also assigns the key columns from the same parameters that filter the
            // WHERE clause. So without a pSET override, a row's keys can only be set to values it
            // already matches, unless a key parameter is null. A null key parameter both widens
            // the match and writes NULL into that key.
            gSql = @"
UPDATE A
   SET acmYear = @acmYear
      ,acpTaxiNo = @acpTaxiNo
      ,acpTaxiDNo = @acpTaxiDNo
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
      ,sBranch = @sBranch
      ,nseqno = @nseqno
      ,subapplydate = @subapplydate
      ,destinationS = @destinationS
      ,destinationE = @destinationE
      ,sReason = @sReason
      ,Payway = @Payway
      ,amount = @amount
      ,totamount = @totamount
      ,fdate = @fdate
  FROM actTaxi A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acpTaxiNo = @acpTaxiNo OR @acpTaxiNo IS NULL)
   AND (A.acpTaxiDNo = @acpTaxiDNo OR @acpTaxiDNo IS NULL)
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
            // If either pSET or pWHERE is given, parameters come only from pParameters, and pDr is
            // ignored. The DataRow is used only when both are empty.
            if (!string.IsNullOrEmpty(pSET) || !string.IsNullOrEmpty(pWHERE))
            {
                MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                // These are the same money fields as in InsertData, so a whole-row update binds
                // amount and totamount the same way an insert does.
                MyLibrary.DataBaseExt.SetParameters(gCmd, pDr, new string[] { "amount", "totamount" });
            }
            return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
        }


        /// <summary>
        /// Select SQL
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        private static string SelectExtSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // The LEFT JOIN keeps claims that have no matching code in Commoncode kind '1'. In
            // that case ISNULL falls back to the raw Payway value, so PaywayName is never null
            // unless Payway is null too.
            gSql = @"
SELECT TOP 100 PERCENT
    A.*
    , ISNULL(C2.codename, A.Payway) AS PaywayName
  FROM actTaxi A
  LEFT JOIN Commoncode C2 ON C2.codekind='1' AND A.Payway=C2.code
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acpTaxiNo = @acpTaxiNo OR @acpTaxiNo IS NULL)
   AND (A.acpTaxiDNo = @acpTaxiDNo OR @acpTaxiDNo IS NULL)
 ORDER BY A.acmYear, A.acpTaxiNo, A.acpTaxiDNo
";
            return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// Select Command
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        /// <param name="pacmYear">acmYear (object)</param>
        /// <param name="pacpTaxiNo">acpTaxiNo (object)</param>
        /// <param name="pacpTaxiDNo">acpTaxiDNo (object)</param>
        public static SqlCommand SelectExtCmd(string pSELECT, string pWHERE, string pORDER, object pacmYear, object pacpTaxiNo, object pacpTaxiDNo)
        {
            // Unlike SelectCmd, this command never gets a connection here. The caller, or
            // GetDBTable in SelectExtData, has to supply one.
            gCmd = new SqlCommand();
            gCmd.CommandText = SelectExtSQL(pSELECT, pWHERE, pORDER);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acpTaxiNo", pacpTaxiNo);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acpTaxiDNo", pacpTaxiDNo);
            return gCmd;
        }

        /// <summary>
        /// Select Data
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        /// <param name="pacmYear">acmYear (object)</param>
        /// <param name="pacpTaxiNo">acpTaxiNo (object)</param>
        /// <param name="pacpTaxiDNo">acpTaxiDNo (object)</param>
        public static DataTable SelectExtData(string pSELECT, string pWHERE, string pORDER, object pacmYear, object pacpTaxiNo, object pacpTaxiDNo)
        {
            gCmd = SelectExtCmd(pSELECT, pWHERE, pORDER, pacmYear, pacpTaxiNo, pacpTaxiDNo);
            DataTable dt = MyDBTools.DBSQLTool.GetDBTable(ref gCmd);
            dt.TableName = gDbName;
            return dt;
        }

    }
}
