using System;
using System.Data;
using System.Data.SqlClient;

namespace DB.Act.DAT.SQL
{
    /// <summary>
    /// Static data access for codActKidOutlayCode. Its static gSql and gCmd fields are kept
    /// per thread, so concurrent callers do not share them.
    /// </summary>
    public class codActKidOutlayCode
    {
        [ThreadStatic]
        static string gSql = "";
        [ThreadStatic]
        static SqlCommand gCmd = null;
        static string gDbName = typeof(codActKidOutlayCode).Name;

        /// <summary>
        /// Select SQL
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        private static string SelectSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // The filter covers four key columns, and a null parameter removes its condition. With
            // all four null, every row is selected.
            gSql = @"
SELECT TOP 100 PERCENT *
  FROM codActKidOutlayCode A
 WHERE 1 = 1
   AND (A.acmKidNum = @acmKidNum OR @acmKidNum IS NULL)
   AND (A.SubKid = @SubKid OR @SubKid IS NULL)
   AND (A.acvOutlayYear = @acvOutlayYear OR @acvOutlayYear IS NULL)
   AND (A.acvOutlayCode = @acvOutlayCode OR @acvOutlayCode IS NULL)
 ORDER BY A.acmKidNum, A.SubKid, A.acvOutlayYear, A.acvOutlayCode
";
            // pSELECT, pWHERE and pORDER are merged into the SQL text by SelectExtension.
            return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        /// <summary>
        /// Select Command
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        /// <param name="pacmKidNum">acmKidNum (object)</param>
        /// <param name="pSubKid">SubKid (object)</param>
        /// <param name="pacvOutlayYear">acvOutlayYear (object)</param>
        /// <param name="pacvOutlayCode">acvOutlayCode (object)</param>
        /// <param name="pConnectionString">DB Connection</param>
        public static SqlCommand SelectCmd(string pSELECT, string pWHERE, string pORDER, object pacmKidNum, object pSubKid, object pacvOutlayYear, object pacvOutlayCode, string pConnectionString)
        {
            // When the connection string is null or empty, the command is left without a
            // connection.
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = (new SqlConnection(pConnectionString));
            }
            gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);
            // All four parameters must always be added, because the SQL refers to each of them
            // even when their value is null.
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acmKidNum", pacmKidNum);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "SubKid", pSubKid);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acvOutlayYear", pacvOutlayYear);
            MyLibrary.DataBaseExt.SetParameter(gCmd, "acvOutlayCode", pacvOutlayCode);
            return gCmd;
        }

        /// <summary>
        /// Select Data
        /// </summary>
        /// <param name="pSELECT">Select field</param>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pORDER">Order field</param>
        /// <param name="pacmKidNum">acmKidNum (object)</param>
        /// <param name="pSubKid">SubKid (object)</param>
        /// <param name="pacvOutlayYear">acvOutlayYear (object)</param>
        /// <param name="pacvOutlayCode">acvOutlayCode (object)</param>
        /// <param name="pConnectionString">DB Connection</param>
        public static DataTable SelectData(string pSELECT, string pWHERE, string pORDER, object pacmKidNum, object pSubKid, object pacvOutlayYear, object pacvOutlayCode, string pConnectionString)
        {
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pacmKidNum, pSubKid, pacvOutlayYear, pacvOutlayCode, pConnectionString);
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
            // The key filters are all null here, so only pWHERE narrows the rows being paged.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, null, null, pConnectionString);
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
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, null, null, pConnectionString);
            DataTable dt = MyLibrary.DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);
            dt.TableName = gDbName;
            return dt;
        }

        /// <summary>
        /// Insert SQL
        /// </summary>
        private static string InsertSQL()
        {
            // The column order has to match the VALUES order. Each @name is filled from the
            // DataRow column of the same name.
            gSql = @"
INSERT INTO codActKidOutlayCode
    (acmKidNum, SubKid, acvOutlayYear, acvOutlayCode, acvOutlayName
    )
VALUES
    (@acmKidNum, @SubKid, @acvOutlayYear, @acvOutlayCode, @acvOutlayName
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
            // No money fields are passed here, unlike actTaxi, so every column is bound the same
            // way.
            MyLibrary.DataBaseExt.SetParameters(gCmd, pDr);
            return MyDBTools.DBSQLTool.GetDBExec(ref gCmd);
        }

        /// <summary>
        /// delete SQL
        /// </summary>
        /// <param name="pWHERE">Where condition</param>
        private static string DeleteSQL(string pWHERE)
        {
            // If all four key parameters are null and pWHERE is empty, every row in the table is
            // deleted.
            gSql = @"
DELETE A
  FROM codActKidOutlayCode A
 WHERE 1 = 1
   AND (A.acmKidNum = @acmKidNum OR @acmKidNum IS NULL)
   AND (A.SubKid = @SubKid OR @SubKid IS NULL)
   AND (A.acvOutlayYear = @acvOutlayYear OR @acvOutlayYear IS NULL)
   AND (A.acvOutlayCode = @acvOutlayCode OR @acvOutlayCode IS NULL)
";
            return MyLibrary.DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
        }

        /// <summary>
        /// Delete Data
        /// </summary>
        /// <param name="pWHERE">Where condition</param>
        /// <param name="pParameters">parameter</param>
        /// <param name="pacmKidNum">acmKidNum (object)</param>
        /// <param name="pSubKid">SubKid (object)</param>
        /// <param name="pacvOutlayYear">acvOutlayYear (object)</param>
        /// <param name="pacvOutlayCode">acvOutlayCode (object)</param>
        public static int DeleteData(string pWHERE, System.Collections.Generic.Dictionary<string, object> pParameters, string[] pMoneyField, object pacmKidNum, object pSubKid, object pacvOutlayYear, object pacvOutlayCode, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = (new SqlConnection(pConnectionString));
            }
            gCmd.CommandText = DeleteSQL(pWHERE);
            // When pWHERE is given, the key arguments are ignored. pParameters must then cover
            // every @name used in the SQL.
            if (!string.IsNullOrEmpty(pWHERE))
            {
                MyLibrary.DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                MyLibrary.DataBaseExt.SetParameter(gCmd, "acmKidNum", pacmKidNum);
                MyLibrary.DataBaseExt.SetParameter(gCmd, "SubKid", pSubKid);
                MyLibrary.DataBaseExt.SetParameter(gCmd, "acvOutlayYear", pacvOutlayYear);
                MyLibrary.DataBaseExt.SetParameter(gCmd, "acvOutlayCode", pacvOutlayCode);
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
            // The key columns are written from the same parameters that match the row, so a null
            // key parameter both widens the match and sets that column to NULL.
            gSql = @"
UPDATE A
   SET acmKidNum = @acmKidNum
      ,SubKid = @SubKid
      ,acvOutlayYear = @acvOutlayYear
      ,acvOutlayCode = @acvOutlayCode
      ,acvOutlayName = @acvOutlayName
  FROM codActKidOutlayCode A
 WHERE 1 = 1
   AND (A.acmKidNum = @acmKidNum OR @acmKidNum IS NULL)
   AND (A.SubKid = @SubKid OR @SubKid IS NULL)
   AND (A.acvOutlayYear = @acvOutlayYear OR @acvOutlayYear IS NULL)
   AND (A.acvOutlayCode = @acvOutlayCode OR @acvOutlayCode IS NULL)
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
            // Parameters come from pParameters whenever pSET or pWHERE is non-empty. pDr is used
            // only when both are empty.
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
    }
}
