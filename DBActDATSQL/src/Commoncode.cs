/*
 * Builds and runs the SQL for the Commoncode table: plain and paged selects, insert, delete and
 * update. Each data method creates a new SqlCommand and attaches a fresh SqlConnection when a
 * connection string is given. It takes the command text from a private builder that starts from
 * fixed SQL and passes the caller's fragments to MyLibrary.DataBaseExt, fills parameters, then
 * runs the command through MyDBTools.DBSQLTool. SQL text and commands pass through per-thread
 * static fields, which each method overwrites before reading. Selects return DataTables named
 * after the class, and writes return the integer from GetDBExec.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace DB.Act.DAT.SQL
{
	/// <summary>
	/// 代码表
	/// </summary>
	public class Commoncode
	{
		/// <summary>
		/// Being ThreadStatic, each thread has its own copy. The = "" and = null initializers run
		/// only for the thread that first initializes the class, but every method assigns these
		/// fields before reading them, so no result depends on that.
		/// </summary>
		[System.ThreadStatic]
		private static string gSql = "";
		[System.ThreadStatic]
		private static SqlCommand gCmd = null;
        /// <summary>
        /// This field is not per-thread. It is set once to the class name, "Commoncode", and
        /// becomes the TableName of every DataTable this class returns.
        /// </summary>
        private static string gDbName = typeof(Commoncode).Name;
        #region "select"
        /// <summary>
        /// Select SQL
        /// </summary>
        /// <param name="pSELECT"></param>
        /// <param name="pWHERE"></param>
        /// <param name="pORDER"></param>
        /// <returns></returns>
        private static string SelectSQL(string pSELECT, string pWHERE, string pORDER)
		{
			// WHERE 1 = 1 is always true, so the statement is valid with no further filter, and
			// any added condition can follow it as an AND clause.
			gSql = @"
SELECT TOP 100 PERCENT *
  FROM Commoncode A
 WHERE 1 = 1
";
			// The caller's select, where and order fragments go with this base text to
			// SelectExtension, and its result becomes the command text.
			return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
		}

        /// <summary>
        /// Select SqlCommand
        /// </summary>
        /// <param name="pSELECT"></param>
        /// <param name="pWHERE"></param>
        /// <param name="pORDER"></param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static SqlCommand SelectCmd(string pSELECT, string pWHERE, string pORDER, 
           string pConnectionString)
		{
			// A new command is made on each call, so text and parameters from an earlier call
			// never carry over.
			gCmd = new SqlCommand();
            // With a null or empty connection string, the command comes back with no connection
            // attached.
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
			gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);
			return gCmd;
		}

		/// <summary>
        /// Select DataTable
		/// </summary>
		/// <returns></returns>
		public static DataTable SelectData(string pSELECT, string pWHERE, string pORDER, 
           string pConnectionString)
		{
			// SelectCmd builds the command and GetDBTable runs it. A null table would throw at the
			// TableName assignment below.
			gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pConnectionString);
			DataTable dt = MyDBTools.DBSQLTool.GetDBTable(ref gCmd);
			dt.TableName = gDbName;
			return dt;
		}

        /// <summary>
        /// Select PageData ByTempTable
        /// </summary>
        /// <param name="pSELECT"></param>
        /// <param name="pWHERE"></param>
        /// <param name="pORDER"></param>
        /// <param name="pPageIndex"></param>
        /// <param name="pPageSize"></param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static DataTable SelectPageDataByTempTable(string pSELECT, string pWHERE, string pORDER, 
            int pPageIndex, int pPageSize, string pConnectionString)
        {
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pConnectionString);
            // pORDER goes both into the select text through SelectCmd and to the paging helper,
            // along with the page index and size.
            DataTable dt = MyLibrary.DataBaseExt.GetPageDataByTempTable(ref gCmd, pORDER, pPageIndex, pPageSize);
			dt.TableName = gDbName;
			return dt;
        }

        /// <summary>
        /// Select PageData ByRowNumber
        /// </summary>
        /// <param name="pSELECT"></param>
        /// <param name="pWHERE"></param>
        /// <param name="pORDER"></param>
        /// <param name="pPageIndex"></param>
        /// <param name="pPageSize"></param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static DataTable SelectPageDataByRowNumber(string pSELECT, string pWHERE, string pORDER,
            int pPageIndex, int pPageSize, string pConnectionString)
        {
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pConnectionString);
            // This uses the same command as the temp-table variant; only the paging helper
            // differs.
            DataTable dt = MyLibrary.DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);
			dt.TableName = gDbName;
			return dt;
        }
		#endregion

		#region "insert"
		/// <summary>
		/// Insert SQL
		/// </summary>
		/// <returns></returns>
		private static string InsertSQL()
		{
			// Each @name parameter matches its column name, and SetParameters fills them from the
			// row given to InsertData.
			gSql = @"
INSERT INTO Commoncode
    (pid, code, codename, codekind, codekindname
    , xorder)
VALUES
    (@pid, @code, @codename, @codekind, @codekindname
    , @xorder)
";
			return gSql;
		}
		/// <summary>
		/// Insert SqlCommand
		/// </summary>
		/// <returns></returns>
		public static int InsertData(DataRow pDr, string pConnectionString)
		{
			gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            gCmd.CommandText = InsertSQL();
			MyLibrary.DataBaseExt.SetParameters(gCmd, pDr);
            return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
		}
		#endregion

		#region "delete"
		/// <summary>
		/// Delete SQL
		/// </summary>
		/// <param name="pWHERE"></param>
		/// <returns></returns>
		private static string DeleteSQL(string pWHERE)
		{
			gSql = @"
DELETE A
  FROM Commoncode A
 WHERE 1 = 1
";
			return MyLibrary.DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
		}

		/// <summary>
		/// Delete SqlCommand
		/// </summary>
		/// <param name="pWHERE"></param>
		/// <param name="pParameters"></param>
		/// <param name="pMoneyField"></param>
		/// <returns></returns>
        public static int DeleteData(string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField,
           string pConnectionString)
  		{
			gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            gCmd.CommandText = DeleteSQL(pWHERE);
			// The base DELETE text has no parameters of its own, so pParameters and pMoneyField
			// are applied only when a where fragment is given. With none, the command carries no
			// parameters.
			if (!string.IsNullOrEmpty(pWHERE))
			{
				MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
			}
            return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
		}
		#endregion

		#region "update"
		/// <summary>
		/// Update SQL
		/// </summary>
		/// <param name="pSET"></param>
		/// <param name="pWHERE"></param>
		/// <returns></returns>
		private static string UpdateSQL(string pSET, string pWHERE)
		{
			gSql = @"
UPDATE A
   SET pid = @pid
      ,code = @code
      ,codename = @codename
      ,codekind = @codekind
      ,codekindname = @codekindname
      ,xorder = @xorder
  FROM Commoncode A
 WHERE 1 = 1
";
			return MyLibrary.DataBaseExt.UpdateSqlExtension(gSql, pSET, pWHERE);
		}

		/// <summary>
		/// Update SqlCommand
		/// </summary>
		/// <param name="pSET"></param>
		/// <param name="pWHERE"></param>
		/// <param name="pParameters"></param>
		/// <param name="pMoneyField"></param>
		/// <param name="pDr"></param>
		/// <returns></returns>
        public static int UpdateData(string pSET, string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField, DataRow pDr,
           string pConnectionString)
		{
			gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            gCmd.CommandText = UpdateSQL(pSET, pWHERE);
			// If either fragment is non-empty, values come from pParameters with pMoneyField. Only
			// when both are null or empty are the six SET parameters filled from pDr. For example,
			// pSET null with pWHERE "" takes the pDr branch.
			if (!string.IsNullOrEmpty(pSET) || !string.IsNullOrEmpty(pWHERE))
			{
				MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
			}
			else
			{
        		MyLibrary.DataBaseExt.SetParameters(gCmd, pDr);
			}
            return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
		}
		#endregion

	    /// <summary>
	    /// Every member is static, so an instance holds no state.
	    /// </summary>
	    public Commoncode()
	    {
	    }
	}
}
