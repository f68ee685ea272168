/*
 * Builds and runs the SQL for codPlanCodePN, whose statements key on codCodeVer and plnPlanCode.
 * It provides filtered and paged selects, insert, delete, update, and a query for the rows whose
 * plan code is a prefix of a given code. Each data method creates a new SqlCommand and gives it a
 * connection when a connection string is present. It takes the text from a private builder that
 * passes caller fragments to MyLibrary.DataBaseExt, sets parameters through that library, and
 * executes through MyDBTools.DBSQLTool. The fixed select, delete and update filters stop filtering
 * on a key whose parameter reaches the server as NULL. SQL text and commands travel through
 * per-thread static fields.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace DB.Act.DAT.SQL
{
	/// <summary>
	/// 科目规划主表
	/// </summary>
	public class codPlanCodePN
	{
		/// <summary>
		/// These fields are kept per thread, and each method reassigns them
		/// before use instead of relying on an earlier value.
		/// </summary>
		[System.ThreadStatic]
		private static string gSql = "";
		/// <summary>
		/// The null initializer applies only on the thread that first initializes the class. Each
		/// method assigns gCmd itself before using it.
		/// </summary>
		[System.ThreadStatic]
		private static SqlCommand gCmd = null;
        /// <summary>
        /// This field is shared by all threads: it is set once to "codPlanCodePN" and becomes the
        /// TableName of every returned DataTable.
        /// </summary>
        private static string gDbName = typeof(codPlanCodePN).Name;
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
			// Each key filter is skipped when its parameter is NULL. For example, with @codCodeVer
			// NULL and @plnPlanCode 'X', rows with plan code X match in every version. TOP 100
			// PERCENT is what SQL Server needs to accept this ORDER BY if the text is used inside
			// a derived table or view.
			gSql = @"
SELECT TOP 100 PERCENT *
  FROM codPlanCodePN A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.plnPlanCode = @plnPlanCode OR @plnPlanCode IS NULL)
 ORDER BY A.codCodeVer, A.plnPlanCode
";
			// The base text, including its ORDER BY, goes with the caller's fragments to
			// SelectExtension.
			return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
		}

        /// <summary>
        /// Select SqlCommand
        /// </summary>
        /// <param name="pSELECT"></param>
        /// <param name="pWHERE"></param>
        /// <param name="pORDER"></param>
        /// <param name="pcodCodeVer">objeto</param>
        /// <param name="pplnPlanCode">objeto</param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static SqlCommand SelectCmd(string pSELECT, string pWHERE, string pORDER,
	        object pcodCodeVer, 
	        object pplnPlanCode, 
           string pConnectionString)
		{
			gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
			gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);
			// Both key parameters are set on every call, null or not, because the base text names
			// @codCodeVer and @plnPlanCode unconditionally. They are added after the text is set.
			MyLibrary.DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
			MyLibrary.DataBaseExt.SetParameter(gCmd, "plnPlanCode", pplnPlanCode);
			return gCmd;
		}

		/// <summary>
        /// Select DataTable
		/// </summary>
		/// <returns></returns>
		public static DataTable SelectData(string pSELECT, string pWHERE, string pORDER,
	        object pcodCodeVer, 
	        object pplnPlanCode, 
           string pConnectionString)
		{
			// The table comes back named "codPlanCodePN". A null result from GetDBTable would
			// throw on the next line.
			gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pcodCodeVer, pplnPlanCode, pConnectionString);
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
            // Both keys are passed as null because this method takes no key arguments, so any key
            // filtering must come through pWHERE.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);
            // pORDER is used twice: inside the select text and again by the paging helper.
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
            // This builds the same command as the temp-table variant; only the paging helper
            // differs.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);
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
			// The 27 columns each take a parameter of the same name.
			gSql = @"
INSERT INTO codPlanCodePN
    (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnLevelEnd
    , plnCreateDate, plnStopFlag, plnStopDate, plnAliasNo, plnAliasNo1
    , plnAliasNo2, plnAliasNo3, plnAliasName, plnCodeSide, plnAccKind
    , plnCodeKind, plnCodeType, plnCodeFinal, plnCheckNo, plnAbatedKind
    , plnAbateKind, plnChildCnt, plnCreateDpt, plnPlanMemo, plnExpeMemo
    , plnWorker, plnCategory)
VALUES
    (@codCodeVer, @plnPlanCode, @plnPlanName, @plnLevel, @plnLevelEnd
    , @plnCreateDate, @plnStopFlag, @plnStopDate, @plnAliasNo, @plnAliasNo1
    , @plnAliasNo2, @plnAliasNo3, @plnAliasName, @plnCodeSide, @plnAccKind
    , @plnCodeKind, @plnCodeType, @plnCodeFinal, @plnCheckNo, @plnAbatedKind
    , @plnAbateKind, @plnChildCnt, @plnCreateDpt, @plnPlanMemo, @plnExpeMemo
    , @plnWorker, @plnCategory)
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
			// Every value, including both keys, comes from pDr through SetParameters.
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
			// With a key parameter NULL, its filter passes every row. Deleting with both keys NULL
			// and no where fragment removes every row in the table.
			gSql = @"
DELETE A
  FROM codPlanCodePN A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.plnPlanCode = @plnPlanCode OR @plnPlanCode IS NULL)
";
			return MyLibrary.DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
		}

		/// <summary>
		/// Delete SqlCommand
		/// </summary>
		/// <param name="pWHERE"></param>
		/// <param name="pParameters"></param>
		/// <param name="pMoneyField"></param>
		/// <param name="pcodCodeVer">objeto</param>
		/// <param name="pplnPlanCode">objeto</param>
		/// <returns></returns>
        public static int DeleteData(string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField,
	        object pcodCodeVer, 
	        object pplnPlanCode, 
           string pConnectionString)
  		{
			gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            gCmd.CommandText = DeleteSQL(pWHERE);
			// When a where fragment is given, pcodCodeVer and pplnPlanCode are ignored. The base
			// text still names @codCodeVer and @plnPlanCode, so on that path their values come
			// only from pParameters.
			if (!string.IsNullOrEmpty(pWHERE))
			{
				MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
			}
			else
			{
        		// For example, pcodCodeVer "V1" with pplnPlanCode reaching the server as NULL
        		// deletes every plan code of version V1.
        		MyLibrary.DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
        		MyLibrary.DataBaseExt.SetParameter(gCmd, "plnPlanCode", pplnPlanCode);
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
			// @codCodeVer and @plnPlanCode feed both the SET list and the filter. Matched rows are
			// therefore rewritten with the same key values they were selected by, so this
			// statement cannot move a row to a different key.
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
      ,plnCreateDpt = @plnCreateDpt
      ,plnPlanMemo = @plnPlanMemo
      ,plnExpeMemo = @plnExpeMemo
      ,plnWorker = @plnWorker
      ,plnCategory = @plnCategory
  FROM codPlanCodePN A
 WHERE 1 = 1
   AND (A.codCodeVer = @codCodeVer OR @codCodeVer IS NULL)
   AND (A.plnPlanCode = @plnPlanCode OR @plnPlanCode IS NULL)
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
			// If either fragment is non-empty, every parameter, keys included, comes from
			// pParameters with pMoneyField. Only when both are null or empty does pDr supply them.
			if (!string.IsNullOrEmpty(pSET) || !string.IsNullOrEmpty(pWHERE))
			{
				MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
			}
			else
			{
        		// On this path the row's own key values select the row to update and are written
        		// back unchanged.
        		MyLibrary.DataBaseExt.SetParameters(gCmd, pDr);
			}
            return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
		}
		#endregion

        /// <summary>
        /// 科目规划主表
        /// </summary>
        /// <param name="pSELECT"></param>
        /// <param name="pWHERE"></param>
        /// <param name="pORDER"></param>
        /// <returns></returns>
        private static string SelectAllLevelSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // This keeps the rows whose plan code is a prefix of @plnPlanCode within one version.
            // For example, '110201' matches stored codes '1', '11', '1102' and '110201' where they
            // exist, ordered by level. Unlike SelectSQL, neither filter has an IS NULL escape, so
            // a NULL version or code returns no rows.
            gSql = @"
SELECT TOP 100 PERCENT
    A.*
  FROM codPlanCodePN A
 WHERE 1 = 1
   AND A.codCodeVer = @codCodeVer
   AND @plnPlanCode LIKE A.plnPlanCode + '%'
 ORDER BY A.codCodeVer, A.plnLevel, A.plnLevelEnd, A.plnPlanCode
";
            // The caller's fragments are applied to this text in the same way as in SelectSQL.
            return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// 科目规划主表
        /// </summary>
        /// <param name="pSELECT"></param>
        /// <param name="pWHERE"></param>
        /// <param name="pORDER"></param>
        /// <param name="pcodCodeVer"></param>
        /// <param name="pplnPlanCode"></param>
        /// <param name="pConnectionString"></param>
        /// <returns></returns>
        public static SqlCommand SelectAllLevelCmd(string pSELECT, string pWHERE, string pORDER,
            object pcodCodeVer,
            object pplnPlanCode,
           string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }
            gCmd.CommandText = SelectAllLevelSQL(pSELECT, pWHERE, pORDER);
            // Both parameters are set on every call; the prefix test needs @plnPlanCode as the
            // full code being looked up.
            MyLibrary.DataBaseExt.SetParameter(gCmd, "codCodeVer", pcodCodeVer);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "plnPlanCode", pplnPlanCode);
            return gCmd;
        }

        /// <summary>
        /// 科目规划主表
        /// </summary>
        /// <returns></returns>
        public static DataTable SelectAllLevelData(string pSELECT, string pWHERE, string pORDER,
            object pcodCodeVer,
            object pplnPlanCode,
           string pConnectionString)
        {
            // This returns under the same TableName as SelectData, so the two results cannot be
            // told apart by name.
            gCmd = SelectAllLevelCmd(pSELECT, pWHERE, pORDER, pcodCodeVer, pplnPlanCode, pConnectionString);
            DataTable dt = MyDBTools.DBSQLTool.GetDBTable(ref gCmd);
			dt.TableName = gDbName;
			return dt;
        }
	    /// <summary>
	    /// Every member is static, so an instance holds no state.
	    /// </summary>
	    public codPlanCodePN()
	    {
	    }
	}
}
