/*
 * Deletes actFee rows by key. DeleteSQL writes the base DELETE into the per-thread gSql and passes
 * it, with the caller's WHERE text, to DataBaseExt.DeleteSqlExtension. DeleteData then builds a
 * new per-thread gCmd, binds parameters and returns the int from DBSQLTool.GetDBExec.
 */
using System.Collections.Generic;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;

namespace DB.Act.DAT.SQL
{
    public partial class actFee
    {
        #region DeleteSQL
        /// <summary>
        /// 傳回刪除SQL字串
        /// </summary>
        /// <returns></returns>
        private static string DeleteSQL(string pWHERE)
        {
            // Each key test reads "column = @p OR @p IS NULL", so a key whose parameter is NULL
            // places no limit. With acmYear 5 and acpFeeNo NULL, every row whose acmYear is 5
            // matches.
            gSql = @"
DELETE A
  FROM actFee A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acpFeeNo = @acpFeeNo OR @acpFeeNo IS NULL)
";
            return MyLibrary.DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
        }
        #endregion DeleteSQL

        #region DeleteData
        /// <summary>
        /// 刪除資料
        /// </summary>
        /// <param name="pacmYear">參數 acmYear int</param>
        /// <param name="pacpFeeNo">參數 acpFeeNo int</param>
        /// <returns></returns>
        public static int DeleteData(string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField
            , object pacmYear, object pacpFeeNo, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }

            gCmd.CommandText = DeleteSQL(pWHERE);
            // A non-empty pWHERE takes all values from pParameters and pMoneyField, and pacmYear
            // and pacpFeeNo are then ignored; otherwise only the two key parameters are bound.
            if (!string.IsNullOrEmpty(pWHERE))
            {
                // 以 WHERE 參數
                DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                // acmYear
                DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
                // acpFeeNo
                DataBaseExt.SetParameter(gCmd, "acpFeeNo", pacpFeeNo);
            }
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion DeleteData
    }
}
