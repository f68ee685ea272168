/*
 * Deletes actMeetingMeal rows matched on acmYear, acmNo and acmNo1. DeleteSQL writes the base
 * DELETE into the per-thread gSql and hands it, with pWHERE, to DataBaseExt.DeleteSqlExtension.
 * DeleteData then builds a fresh per-thread gCmd, binds parameters and returns the int from
 * DBSQLTool.GetDBExec.
 */
using System.Collections.Generic;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;

namespace DB.Act.DAT.SQL
{
    public partial class actMeetingMeal
    {
        #region DeleteSQL
        /// <summary>
        /// 傳回刪除SQL字串
        /// </summary>
        /// <returns></returns>
        private static string DeleteSQL(string pWHERE)
        {
            // Each of the three key tests drops out when its parameter is NULL, so narrowing by
            // acmYear alone means passing NULL for acmNo and acmNo1. With all three NULL, every
            // row matches.
            gSql = @"
DELETE A
  FROM actMeetingMeal A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acmNo = @acmNo OR @acmNo IS NULL)
   AND (A.acmNo1 = @acmNo1 OR @acmNo1 IS NULL)
";
            return MyLibrary.DataBaseExt.DeleteSqlExtension(gSql, pWHERE);
        }
        #endregion DeleteSQL

        #region DeleteData
        /// <summary>
        /// 刪除資料
        /// </summary>
        /// <param name="pacmYear">參數 acmYear int</param>
        /// <param name="pacmNo">參數 acmNo int</param>
        /// <param name="pacmNo1">參數 acmNo1 int</param>
        /// <returns></returns>
        public static int DeleteData(string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField
            , object pacmYear, object pacmNo, object pacmNo1, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }

            gCmd.CommandText = DeleteSQL(pWHERE);
            // With pWHERE set, the three key arguments are ignored and pParameters with
            // pMoneyField supply the values; with it empty, only the three key parameters are
            // bound.
            if (!string.IsNullOrEmpty(pWHERE))
            {
                // 以 WHERE 參數
                DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                // acmYear
                DataBaseExt.SetParameter(gCmd, "acmYear", pacmYear);
                // acmNo
                DataBaseExt.SetParameter(gCmd, "acmNo", pacmNo);
                // acmNo1
                DataBaseExt.SetParameter(gCmd, "acmNo1", pacmNo1);
            }
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion DeleteData
    }
}
