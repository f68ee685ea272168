/*
 * Inserts one actMeetingMeal row. InsertSQL returns a fixed thirteen-column INSERT, also left in
 * the per-thread gSql, and InsertData fills its parameters from the DataRow and runs the command
 * with DBSQLTool.GetDBExec.
 */
using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;

namespace DB.Act.DAT.SQL
{
    public partial class actMeetingMeal
    {
        #region InsertSQL
        /// <summary>
        /// 傳回新增SQL字串
        /// </summary>
        /// <returns></returns>
        private static string InsertSQL()
        {
            gSql = @"
INSERT INTO actMeetingMeal
    (acmYear, acmNo, acmNo1, acmNo2, acmMeetSTime
    , acmMeetETime, acmMealDTime, acmMealPlace, acmAtt1, acmAtt2
    , acmAtt3, acmAtt4, acmAtt5)
VALUES
    (@acmYear, @acmNo, @acmNo1, @acmNo2, @acmMeetSTime
    , @acmMeetETime, @acmMealDTime, @acmMealPlace, @acmAtt1, @acmAtt2
    , @acmAtt3, @acmAtt4, @acmAtt5)
";
            return gSql;
        }
        #endregion InsertSQL

        #region InsertData
        /// <summary>
        /// 新增資料
        /// </summary>
        /// <param name="pDr">DataRow</param>
        /// <returns></returns>
        public static int InsertData(DataRow pDr, string pConnectionString)
        {
            gCmd = new SqlCommand();
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }

            // The parameters are filled from pDr after the text is set, with no money-field list,
            // unlike the actFee insert, which names totamount.
            gCmd.CommandText = InsertSQL();
            // 以dr對應參數的值
            DataBaseExt.SetParameters(gCmd, pDr);
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion InsertData
    }
}
