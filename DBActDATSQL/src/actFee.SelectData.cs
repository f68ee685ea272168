using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;

namespace DB.Act.DAT.SQL
{
    public partial class actFee
    {
        #region SelectSQL
        /// <summary>
        /// 傳回查詢SQL字串(Select 部分可自訂)
        /// </summary>
        /// <returns></returns>
        private static string SelectSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Each filter line reads "column = @param OR @param IS NULL", so a parameter left null
            // drops its filter, and with every key null the query returns all rows. TOP 100
            // PERCENT keeps the ORDER BY legal should this text be wrapped as a subquery.
            gSql = @"
SELECT TOP 100 PERCENT *
  FROM actFee A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acpFeeNo = @acpFeeNo OR @acpFeeNo IS NULL)
 ORDER BY A.acmYear, A.acpFeeNo
";
            // The caller's SELECT, WHERE and ORDER text is merged into the base query by
            // SelectExtension; what the merge does with empty strings is decided there.
            return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }
        #endregion SelectSQL

        #region SelectCmd
        /// <summary>
        /// 傳回查詢SqlCommand，依pWhere條件
        /// </summary>
        /// <param name="pWhere">WHERE字串</param>
        /// <param name="pacmYear">參數 acmYear int</param>
        /// <param name="pacpFeeNo">參數 acpFeeNo int</param>
        /// <returns></returns>
        public static SqlCommand SelectCmd(string pSELECT, string pWHERE, string pORDER
            , object pacmYear, object pacpFeeNo, string pConnectionString)
        {
            // A new command on each call, stored in the static gCmd, which is kept per thread.
            gCmd = new SqlCommand();
            // With no connection string the command has no connection, and opening one is left to
            // whatever runs it.
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }

            gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);
            // acmYear
            DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
            // acpFeeNo
            DataBaseExt.SetParameter(gCmd, "acpFeeNo", pacpFeeNo);
            return gCmd;
        }
        #endregion SelectCmd

        #region SelectData
        /// <summary>
        /// 傳回查詢DataTable
        /// </summary>
        /// <param name="pacmYear">參數 acmYear int</param>
        /// <param name="pacpFeeNo">參數 acpFeeNo int</param>
        /// <returns></returns>
        public static DataTable SelectData(string pSELECT, string pWHERE, string pORDER
            , object pacmYear, object pacpFeeNo, string pConnectionString)
        {
            // Both key values are bound, so null keys mean no key filter and only pWHERE limits
            // the rows.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pacmYear, pacpFeeNo, pConnectionString);
            DataTable returnTable = DBSQLTool.GetDBTable(ref gCmd);
            // The table is named after the class, here actFee, so callers can find it by name in a
            // DataSet.
            returnTable.TableName = gDbName;
            return returnTable;
        }

        /// <summary>
        /// 查詢某一分頁的資料，以 tempTable 方式，傳回 pPageIndex 那一個分頁的資料(不含最後一筆)
        /// </summary>
        /// <param name="pWHERE">WHERE字串</param>
        /// <param name="pORDER">ORDER字串</param>
        /// <param name="pPageIndex">第幾頁，第一頁:0</param>
        /// <param name="pPageSize">一頁幾筆</param>
        /// <returns></returns>
        public static DataTable SelectPageDataByTempTable(string pSELECT, string pWHERE, string pORDER
            , int pPageIndex, int pPageSize, string pConnectionString)
        {
            // Paging passes null for both keys, so only pWHERE filters; pORDER is passed again to
            // fix the order within each page. Page 0 is the first.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);
            DataTable returnTable = DataBaseExt.GetPageDataByTempTable(ref gCmd, pORDER, pPageIndex, pPageSize);
            returnTable.TableName = gDbName;
            return returnTable;
        }

        /// <summary>
        /// 查詢某一分頁的資料，以 rowNumber 方式，傳回 pPageIndex 那一個分頁的資料(不含最後一筆)
        /// </summary>
        /// <param name="pPageIndex">第幾頁，第一頁:0</param>
        /// <param name="pPageSize">一頁幾筆</param>
        /// <returns></returns>
        public static DataTable SelectPageDataByRowNumber(string pSELECT, string pWHERE, string pORDER
            , int pPageIndex, int pPageSize, string pConnectionString)
        {
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);
            DataTable returnTable = DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);
            returnTable.TableName = gDbName;
            return returnTable;
        }
        #endregion SelectData
    }
}
