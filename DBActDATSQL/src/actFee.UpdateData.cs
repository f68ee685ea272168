/*
 * Updates actFee rows. UpdateSQL writes a full-row UPDATE keyed on acmYear and acpFeeNo into gSql
 * and lets DataBaseExt.UpdateSqlExtension combine it with the caller's SET and WHERE text.
 * UpdateData then builds a new per-thread gCmd, fills parameters from either a dictionary or a
 * DataRow, and returns the int from DBSQLTool.GetDBExec.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;

namespace DB.Act.DAT.SQL
{
    public partial class actFee
    {
        #region UpdateSQL
        /// <summary>
        /// 傳回更新SQL字串
        /// </summary>
        /// <returns></returns>
        private static string UpdateSQL(string pSET, string pWHERE)
        {
            // The key parameters serve both SET and WHERE, so in this base text a row matched on
            // non-NULL keys keeps those key values and only the other columns change.
            gSql = @"
UPDATE A
   SET acmYear = @acmYear
      ,acpFeeNo = @acpFeeNo
      ,acmNo = @acmNo
      ,acpPayYear = @acpPayYear
      ,acpPayNo = @acpPayNo
      ,acpPayNoPrv = @acpPayNoPrv
      ,CaseNo = @CaseNo
      ,formtype = @formtype
      ,Applydate = @Applydate
      ,sPersonalNo = @sPersonalNo
      ,empName = @empName
      ,empDepCode = @empDepCode
      ,empDepName = @empDepName
      ,sGrade = @sGrade
      ,applyextension = @applyextension
      ,Payway = @Payway
      ,sReason = @sReason
      ,totamount = @totamount
      ,fdate = @fdate
  FROM actFee A
 WHERE 1 = 1
   AND (A.acmYear = @acmYear OR @acmYear IS NULL)
   AND (A.acpFeeNo = @acpFeeNo OR @acpFeeNo IS NULL)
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
            // Custom SET or WHERE text, either one, switches binding to pParameters with the
            // caller's money fields, and pDr is then not read. Only when both are empty does the
            // DataRow supply the values, with totamount named as the money field.
            if (!string.IsNullOrEmpty(pSET) || !string.IsNullOrEmpty(pWHERE))
            {
                // 以 SET 與WHERE 參數
                DataBaseExt.SetParameters(gCmd, pParameters, pMoneyField);
            }
            else
            {
                // 以dr對應參數的值
                DataBaseExt.SetParameters(gCmd, pDr, new string[] { "totamount" });
            }
            return DBSQLTool.GetDBExec(ref gCmd);
        }
        #endregion UpdateData
    }
}
