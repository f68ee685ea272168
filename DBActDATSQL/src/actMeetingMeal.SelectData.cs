using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;

namespace DB.Act.DAT.SQL
{
    public partial class actMeetingMeal
    {
        #region SelectSQL
        /// <summary>
        /// 傳回查詢SQL字串(Select 部分可自訂)
        /// </summary>
        /// <returns></returns>
        private static string SelectSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // Three key parts each filter only when given; a null acmNo1 selects every acmNo1
            // under the given year and number.
            gSql = @"
SELECT TOP 100 PERCENT *
  FROM actMeetingMeal A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acmNo = @acmNo OR @acmNo IS NULL)
   AND (A.acmNo1 = @acmNo1 OR @acmNo1 IS NULL)
 ORDER BY A.acmYear, A.acmNo, A.acmNo1
";
            return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }
        #endregion SelectSQL

        #region SelectCmd
        /// <summary>
        /// 傳回查詢SqlCommand，依pWhere條件
        /// </summary>
        /// <param name="pWhere">WHERE字串</param>
        /// <param name="pacmYear">參數 acmYear int</param>
        /// <param name="pacmNo">參數 acmNo int</param>
        /// <param name="pacmNo1">參數 acmNo1 int</param>
        /// <returns></returns>
        public static SqlCommand SelectCmd(string pSELECT, string pWHERE, string pORDER
            , object pacmYear, object pacmNo, object pacmNo1, string pConnectionString)
        {
            // The static gCmd, kept per thread, is shared by all methods of actMeetingMeal.
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }

            gCmd.CommandText = SelectSQL(pSELECT, pWHERE, pORDER);
            // acmYear
            DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
            // acmNo
            DataBaseExt.SetParameter(gCmd, "acmNo", pacmNo);
            // acmNo1
            DataBaseExt.SetParameter(gCmd, "acmNo1", pacmNo1);
            return gCmd;
        }
        #endregion SelectCmd

        #region SelectData
        /// <summary>
        /// 傳回查詢DataTable
        /// </summary>
        /// <param name="pacmYear">參數 acmYear int</param>
        /// <param name="pacmNo">參數 acmNo int</param>
        /// <param name="pacmNo1">參數 acmNo1 int</param>
        /// <returns></returns>
        public static DataTable SelectData(string pSELECT, string pWHERE, string pORDER
            , object pacmYear, object pacmNo, object pacmNo1, string pConnectionString)
        {
            // Passing only pacmYear with nulls for the others returns all of that year's records.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, pacmYear, pacmNo, pacmNo1, pConnectionString);
            DataTable returnTable = DBSQLTool.GetDBTable(ref gCmd);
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
            // All three keys are null here, so the page draws from every row that pWHERE admits.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, null, pConnectionString);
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
            // Row-number paging; page 0 is the first and pPageSize sets the rows per page.
            gCmd = SelectCmd(pSELECT, pWHERE, pORDER, null, null, null, pConnectionString);
            DataTable returnTable = DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);
            returnTable.TableName = gDbName;
            return returnTable;
        }
        #endregion SelectData
    }
}
