/*
 * Reads budget rows filtered by optional year and number. SelectData builds the text through
 * SelectSQL, binds both filters on a fresh per-thread command, runs it, and names the returned
 * table after the class.
 */
using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;

namespace DB.BudgetCS.DAT.SQL
{
    public class bgtBudget
    {
        [System.ThreadStatic]
        static string gSql = "";
        [System.ThreadStatic]
        static SqlCommand gCmd = null;
        static string gDbName = typeof(bgtBudget).Name;

        private static string SelectSQL(string pSELECT, string pWHERE, string pORDER, string pTableName)
        {
            // Each filter reads "column = @p OR @p IS NULL", so a SQL NULL value drops that
            // condition; an empty pTableName falls back to the class name.
            gSql = @"
SELECT TOP 100 PERCENT *
  FROM " + (string.IsNullOrEmpty(pTableName)?gDbName:pTableName) + @" A
 WHERE 1 = 1
   AND (A.bgtYear = @bgtYear OR @bgtYear IS NULL)
   AND (A.bgtNo = @bgtNo OR @bgtNo IS NULL)
 ORDER BY A.bgtYear, A.bgtNo
";
            return DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }

        public static DataTable SelectData(string pSELECT, string pWHERE, string pORDER
            , object pbgtYear, object pbgtNo
            , string pTableName)
        {
            gCmd = new SqlCommand();
            gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER, pTableName);
            DataBaseExt.SetParameter(gCmd, "bgtYear", pbgtYear);
            DataBaseExt.SetParameter(gCmd, "bgtNo", pbgtNo);
            DataTable tbT = DBSQLTool.GetDBTable(ref gCmd);
            tbT.TableName = gDbName;
            return tbT;
        }
    }

}
