/*
 * Updates actMeetingMeal rows. UpdateSQL writes an UPDATE of all thirteen columns keyed on
 * acmYear, acmNo and acmNo1 into gSql and passes it, with pSET and pWHERE, to
 * DataBaseExt.UpdateSqlExtension. UpdateData then builds a fresh per-thread gCmd, binds parameters
 * from a dictionary or the DataRow, and returns the result of DBSQLTool.GetDBExec.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;

namespace DB.Act.DAT.SQL
{
    public partial class actMeetingMeal
    {
        #region UpdateSQL
        /// <summary>
        /// 傳回更新SQL字串
        /// </summary>
        /// <returns></returns>
        private static string UpdateSQL(string pSET, string pWHERE)
        {
            // The three key parameters serve both SET and WHERE, so in this base text a row
            // matched on non-NULL keys keeps its key values and only the other ten columns change.
            gSql = @"
UPDATE A
   SET acmYear = @acmYear
      ,acmNo = @acmNo
      ,acmNo1 = @acmNo1
      ,acmNo2 = @acmNo2
      ,acmMeetSTime = @acmMeetSTime
      ,acmMeetETime = @acmMeetETime
      ,acmMealDTime = @acmMealDTime
      ,acmMealPlace = @acmMealPlace
      ,acmAtt1 = @acmAtt1
      ,acmAtt2 = @acmAtt2
      ,acmAtt3 = @acmAtt3
      ,acmAtt4 = @acmAtt4
      ,acmAtt5 = @acmAtt5
  FROM actMeetingMeal A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acmNo = @acmNo OR @acmNo IS NULL)
   AND (A.acmNo1 = @acmNo1 OR @acmNo1 IS NULL)
";
            return MyLibrary.DataBaseExt.UpdateSqlExtension(gSql, pSET, pWHERE);
        }
        #endregion UpdateSQL

        #region UpdateData
        /// <summary>
        /// 更新資料
        /// </summary>
        /// <param name="pDr">DataRow</param>
        /// <returns></returns>
        public static int UpdateData(string pSET, string pWHERE, Dictionary<string, object> pParameters, string[] pMoneyField
            , DataRow pDr, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }

            gCmd.CommandText = UpdateSQL(pSET, pWHERE);
            // A non-empty pSET or pWHERE routes binding through pParameters and pMoneyField and
            // leaves pDr unread. With both empty, pDr supplies every value and, unlike actFee, no
            // money field is named.
            if (!string.IsNullOrEmpty(pSET) || !string.IsNullOrEmpty(pWHERE))
            {
                // 以 SET 與WHERE 參數
                DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                // 以dr對應參數的值
                DataBaseExt.SetParameters(gCmd, pDr);
            }
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion UpdateData
    }
}
