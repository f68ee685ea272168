using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;

namespace DB.Act.DAT.SQL
{
    public partial class actFee
    {
        #region SelectExtSQL
        /// <summary>
        /// 傳回查詢SQL字串(Select 部分可自訂)
        /// </summary>
        /// <returns></returns>
        private static string SelectExtSQL(string pSELECT, string pWHERE, string pORDER)
        {
            // The joined columns come after A.*, and PaywayName falls back to the raw Payway code
            // when no Commoncode row of kind '1' matches.
            gSql = @"
SELECT TOP 100 PERCENT
    A.*
    , ISNULL(C2.codename, A.Payway) AS PaywayName
    , E.empID, E.empBirthday, E.empEMail
  FROM actFee A
  LEFT JOIN Commoncode C2 ON C2.codekind='1' AND A.Payway=C2.code
  LEFT JOIN basEmployee E ON E.empNum=A.sPersonalNo
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acpFeeNo = @acpFeeNo OR @acpFeeNo IS NULL)
 ORDER BY A.acmYear, A.acpFeeNo
";
            return MyLibrary.DataBaseExt.SelectExtension(gSql, pSELECT, pWHERE, pORDER);
        }
        #endregion SelectExtSQL

        #region SelectExtCmd
        /// <summary>
        /// 傳回查詢SqlCommand，依pWhere條件
        /// </summary>
        /// <param name="pWhere">WHERE字串</param>
        /// <param name="pacmYear">參數 acmYear int</param>
        /// <param name="pacpFeeNo">參數 acpFeeNo int</param>
        /// <returns></returns>
        public static SqlCommand SelectExtCmd(string pSELECT, string pWHERE, string pORDER
            , object pacmYear, object pacpFeeNo, string pConnectionString)
        {
            // Shares the static gCmd, kept per thread, with the plain select, so a call to either
            // one replaces the other's command.
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }

            gCmd.CommandText = SelectExtSQL(pSELECT, pWHERE, pORDER);
            // acmYear
            DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
            // acpFeeNo
            DataBaseExt.SetParameter(gCmd, "acpFeeNo", pacpFeeNo);
            return gCmd;
        }
        #endregion SelectExtCmd

        #region SelectExtData
        /// <summary>
        /// 傳回查詢DataTable
        /// </summary>
        /// <param name="pacmYear">參數 acmYear int</param>
        /// <param name="pacpFeeNo">參數 acpFeeNo int</param>
        /// <returns></returns>
        public static DataTable SelectExtData(string pSELECT, string pWHERE, string pORDER
            , object pacmYear, object pacpFeeNo, string pConnectionString)
        {
            // Null key arguments remove their filters, just as in SelectData.
            gCmd = SelectExtCmd(pSELECT, pWHERE, pORDER, pacmYear, pacpFeeNo, pConnectionString);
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
        public static DataTable SelectExtPageDataByTempTable(string pSELECT, string pWHERE, string pORDER
            , int pPageIndex, int pPageSize, string pConnectionString)
        {
            // Both keys are null, so only pWHERE filters the joined rows before paging.
            gCmd = SelectExtCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);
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
        public static DataTable SelectExtPageDataByRowNumber(string pSELECT, string pWHERE, string pORDER
            , int pPageIndex, int pPageSize, string pConnectionString)
        {
            // Same as the temp-table variant except that GetPageDataByRowNumber does the paging;
            // pORDER should name columns with an unambiguous alias, because three tables are
            // joined.
            gCmd = SelectExtCmd(pSELECT, pWHERE, pORDER, null, null, pConnectionString);
            DataTable returnTable = DataBaseExt.GetPageDataByRowNumber(ref gCmd, pORDER, pPageIndex, pPageSize);
            returnTable.TableName = gDbName;
            return returnTable;
        }
        #endregion SelectExtData

    }
}
