/*
 * Inserts one actFee row. InsertSQL returns a fixed nineteen-column INSERT, also left in the
 * per-thread gSql, and InsertData hands the DataRow to DataBaseExt.SetParameters to fill its
 * parameters before DBSQLTool.GetDBExec runs the command.
 */
using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;

namespace DB.Act.DAT.SQL
{
    public partial class actFee
    {
        #region InsertSQL
        /// <summary>
        /// 傳回新增SQL字串
        /// </summary>
        /// <returns></returns>
        private static string InsertSQL()
        {
            // The column list and the VALUES list must keep the same order and count, so a new
            // column has to be added to both.
            gSql = @"
INSERT INTO actFee
    (acmYear, acpFeeNo, acmNo, acpPayYear, acpPayNo
    , acpPayNoPrv, CaseNo, formtype, Applydate, sPersonalNo
    , empName, empDepCode, empDepName, sGrade, applyextension
    , Payway, sReason, totamount, fdate)
VALUES
    (@acmYear, @acpFeeNo, @acmNo, @acpPayYear, @acpPayNo
    , @acpPayNoPrv, @CaseNo, @formtype, @Applydate, @sPersonalNo
    , @empName, @empDepCode, @empDepName, @sGrade, @applyextension
    , @Payway, @sReason, @totamount, @fdate)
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
            // The command goes into the static gCmd, which is kept per thread.
            gCmd = new SqlCommand();
            // An empty or null connection string leaves gCmd.Connection unset, and the command
            // goes to GetDBExec without one.
            if (!string.IsNullOrEmpty(pConnectionString))
            {
                gCmd.Connection = new SqlConnection(pConnectionString);
            }

            gCmd.CommandText = InsertSQL();
            // 以dr對應參數的值
            DataBaseExt.SetParameters(gCmd, pDr, new string[] { "totamount" });
            // The int comes straight from GetDBExec; this method adds no check of its own.
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion InsertData
    }
}
