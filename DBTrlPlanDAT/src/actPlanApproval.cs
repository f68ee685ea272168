/*
 * Builds SQL text over the actPlanApproval, actMain and codTrlMember tables and runs it through
 * MsDbFun.GetDbTable, returning tables, single text values or a flag. The query methods pair a
 * Get...Sql builder with a method that runs the built text. The insert and delete methods share
 * one transaction pattern: BaseFun.ChecMSDbCon sets a flag, and when it is true the method
 * commits, rolls back and closes the connection itself. When it is false, errors are rethrown to
 * the caller. InsertactMain1AssData calls DeleteactMain1AssData on the same command, transaction
 * and connection before writing one row per member.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using ToolsFun;


namespace  DB.TrlPlan.DAT
{
    public class actPlanApproval
    {
        public actPlanApproval()
        {

        }

        /// <summary>
        /// Passes null connection and transaction by ref, so the query is not part of any caller's
        /// transaction.
        /// </summary>
        public static DataTable GetPlanApprovalDT(int parAcmYear, int parplnTrlAppCode = -1, string parplnTrlPlanCode = null)
        {
            string Sql = actPlanApproval.GetPlanApprovalSql(parAcmYear, parplnTrlAppCode, parplnTrlPlanCode);

            SqlTransaction Trans = null;
            SqlConnection Cn = null;
 
            return MsDbFun.GetDbTable(Sql, null, ref Cn, ref Trans);
        }

        /// <summary>
        /// Year is always filtered; -1 for the app code or a null or empty plan code drops that
        /// filter. Example (100, 5, "A'1") adds "and plnTrlAppCode = 5" and "and plnTrlPlanCode =
        /// 'A''1'", since single quotes are doubled.
        /// </summary>
        public static string GetPlanApprovalSql(int parAcmYear, int parplnTrlAppCode = -1, string parplnTrlPlanCode = null)
        {
            // The plnTrlAppName column is a display label of code, space and name, e.g. code 5
            // with name X gives "5 X".
            string Sql = " Select A.plnTrlAppCode, (CONVERT(nvarchar(120), A.plnTrlAppCode)+' '+A.plnTrlAppName) as plnTrlAppName, A.plnTrlPlanCode, A.codTrlKindCode \r\n";
            Sql += ", A.plnModifyFlag, A.plnModifyPrjNo, A.plnModifyDate \r\n";
            Sql += " FROM actPlanApproval A \r\n";
            // "1=1" lets every later condition be appended starting with "and".
            Sql += " Where 1=1 \r\n";
            Sql += " and  acmYear = " + parAcmYear + "\r\n";
            if (parplnTrlAppCode != -1) Sql += " and  plnTrlAppCode = " + parplnTrlAppCode + "\r\n";
            if (!string.IsNullOrEmpty(parplnTrlPlanCode)) Sql += " and  plnTrlPlanCode = '" + parplnTrlPlanCode.Replace("'", "''") + "'\r\n";

            return Sql;
        }

        /// <summary>
        /// Returns plnTrlAppMemo from the first row of the table function, or an empty string when
        /// it returns no rows.
        /// </summary>
        public static string GetTrlPlanAppNameDT(int parAcmYear, int parplnTrlAppCode = -1)
        {
            string _result = "";
            DataTable dt;

            string Sql;
            string _AcmYear = "null";
            string _plnTrlAppCode = "null";
            // A year or code of zero or less is sent to the function as SQL null.
            if (parAcmYear > 0) _AcmYear = parAcmYear.ToString();
            if (parplnTrlAppCode > 0) _plnTrlAppCode = parplnTrlAppCode.ToString();
            Sql = "Select * From dbo.fn_GetTrlPlanAppNameDT (" + _AcmYear + "," + _plnTrlAppCode + ")";

            SqlTransaction Trans = null;
            SqlConnection Cn = null;

            dt = MsDbFun.GetDbTable(Sql, null, ref Cn, ref Trans);
            if (dt.Rows.Count > 0) _result = dt.Rows[0]["plnTrlAppMemo"].ToString();
            return (_result);
        }

        /// <summary>
        /// Returns the first cell of the first row as text, or an empty string if there is no row;
        /// runs on the caller's connection and transaction when they are given.
        /// </summary>
        public static string GetTrlPlanAppOverCheckBudget(int parAcmYear, int parplnTrlAppCode = -1, SqlCommand parSqlCm = null, SqlTransaction parTrans = null, SqlConnection parCn = null)
        {
            string _result = "";
            DataTable dt;

            string Sql;
            string _AcmYear = "null";
            string _plnTrlAppCode = "null";
            string _GovBudget = "null";
            string _prjAcmAppCode = "null";
            if (parAcmYear > 0) _AcmYear = parAcmYear.ToString();
            if (parAcmYear > 0) _GovBudget = parAcmYear.ToString();
            if (parplnTrlAppCode > 0) _prjAcmAppCode = parplnTrlAppCode.ToString();
            // Example (100, 5) builds "Select
            // dbo.fn_GetTrlPlanAppOverCheckBudget(100,null,100,5,0)": the year fills the first and
            // third arguments and the app code the fourth.
            Sql = "Select dbo.fn_GetTrlPlanAppOverCheckBudget(" + _AcmYear + "," + _plnTrlAppCode + "," + _GovBudget + "," + _prjAcmAppCode + ",0)";


            dt = MsDbFun.GetDbTable(Sql, null, ref parCn, ref parTrans);
            if (dt.Rows.Count > 0) _result = dt.Rows[0][0].ToString();
            return (_result);
        }

        public static string InsertactMain1AssData(int parAcmYear, int parAcmNo, int parAcmNo1=0,
                                               int parplnTrlAppCode = -1, string parAssModifyUser = null,
                                               SqlCommand parSqlCm = null, SqlTransaction parTrans = null, SqlConnection parCn = null)
        {
            string _Result = "";
            bool flag = false;
            flag = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(ref parSqlCm, ref parTrans, ref parCn);
            try
            {
                // Existing rows are removed first, so repeated calls replace the previous set
                // rather than adding to it.
                actPlanApproval.DeleteactMain1AssData(parAcmYear, parAcmNo, parAcmNo1, parplnTrlAppCode, parAssModifyUser,
                                                   parSqlCm, parTrans, parCn);
                // The member list is read without passing this method's connection or transaction.
                System.Data.DataTable dt = DB.TrlPlan.DAT.codTrlMember.GetTrlMemberDT(parAcmYear, parplnTrlAppCode);
                for (int i = 0; i <= dt.Rows.Count - 1; i++)
                {
                    string _ctmPayUnitNo = dt.Rows[i]["ctmPayUnitNo"].ToString();
                    string _ctmPayUserName = dt.Rows[i]["ctmPayUserName"].ToString();

                    // Members are numbered 1 to n in table order, and that number is the row's
                    // sequence key.
                    DB.VelvaVio.DAT.DAL.ActMain1Ass.InsertData(parAcmYear, parAcmNo, parAcmNo1, (i + 1),
                                                            0, 0, _ctmPayUnitNo, _ctmPayUserName, null, null, null,
                                                            ref parSqlCm, ref parCn, ref parTrans);
                }

                if (flag) parTrans.Commit();
                _Result ="Y";
            }
            catch (System.Exception ex)
            {
                // With flag false the exception is rethrown, so "N" is only returned after this
                // method's own rollback.
                if (flag)
                {
                    parTrans.Rollback();
                    WebMsgFun.Show(ex.Message);
                }
                else
                    throw ex;
                _Result = "N";
            }
            finally
            {
                if (flag)
                {
                    parSqlCm.Dispose();
                    parCn.Close();
                    parCn.Dispose();
                }
            }

            return (_Result);
        }
        /// <summary>
        /// Deletes sequence numbers 1 to n, where n is the current member count for the year and
        /// app code; rows numbered above n are left in place.
        /// </summary>
        public static string DeleteactMain1AssData(int parAcmYear, int parAcmNo, int parAcmNo1 = 0,
                                               int parplnTrlAppCode = -1, string parAssModifyUser = null,
                                               SqlCommand parSqlCm = null, SqlTransaction parTrans = null, SqlConnection parCn = null)
        {
            string _Result = "";
            bool flag = false;
            flag = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(ref parSqlCm, ref parTrans, ref parCn);
            try
            {
                System.Data.DataTable dt = DB.TrlPlan.DAT.codTrlMember.GetTrlMemberDT(parAcmYear, parplnTrlAppCode);
                //如果有會勘委員才進行刪除, 資料會全部消失
                if (dt.Rows.Count > 0)
                {
                    for (int i = 0; i <= dt.Rows.Count - 1; i++)
                        DB.VelvaVio.DAT.DAL.ActMain1Ass.DeleteData(parAcmYear, parAcmNo, parAcmNo1, i + 1,
                                                                System.DateTime.Now.ToShortTimeString(), parAssModifyUser,
                                                                ref parSqlCm, ref parCn, ref parTrans);
                }
                else
                {
                    //無會勘委員，就不刪除會勘審查資料
                }

                if (flag) parTrans.Commit();
                _Result = "Y";
            }
            catch (System.Exception ex)
            {
                if (flag)
                {
                    parTrans.Rollback();
                    WebMsgFun.Show(ex.Message);
                }
                else
                    throw ex;
                _Result = "N";
            }
            finally
            {
                if (flag)
                {
                    parSqlCm.Dispose();
                    parCn.Close();
                    parCn.Dispose();
                }
            }

            return (_Result);
        }
        /// <summary>
        /// Returns false only when the main row and its approval row both exist, plnModifyFlag is
        /// "1" and plnModifyPrjNo is empty; any missing row leaves the result true.
        /// </summary>
        public static bool CheckPlanApprovalData(int parAcmYear, int parAcmNo,int parAcmNo1=-1)
        {
            bool _result = true;

            string Sql = actPlanApproval.GetAcmTrlAppCodeSql(parAcmYear, parAcmNo, parAcmNo1);

            SqlTransaction Trans = null;
            SqlConnection Cn = null;
            System.Data.DataTable dt;

            dt = MsDbFun.GetDbTable(Sql, null, ref Cn, ref Trans);
            if (dt.Rows.Count > 0)
            {
                string _acmTrlAppCode = dt.Rows[0]["acmTrlAppCode"].ToString();
                // Only the first main row is used, and its text code is converted with atoi for
                // the approval lookup.
                int _plnTrlAppCode = (int)ToolsFun.StrFun.atoi(_acmTrlAppCode);

                System.Data.DataTable dt1  =actPlanApproval.GetPlanApprovalDT(parAcmYear, _plnTrlAppCode);
                if (dt1.Rows.Count > 0)
                {
                    string _plnModifyFlag = dt1.Rows[0]["plnModifyFlag"].ToString();
                    string _plnModifyPrjNo = dt1.Rows[0]["plnModifyPrjNo"].ToString();
                    if (_plnModifyFlag == "1")
                        if ((_plnModifyPrjNo ?? "") == "") _result = false;
                }
            }
            return (_result);
        }

        /// <summary>
        /// Filters by year and number only.
        /// </summary>
        public static string GetAcmTrlAppCodeSql(int parAcmYear, int parAcmNo,int parAcmNo1 = -1)
        {
            string Sql = " Select acmTrlAppCode \r\n";
            Sql += " From actMain \r\n";
            Sql += " Where 1=1 \r\n";
            Sql += " And  acmYear = " + parAcmYear + "\r\n";
            Sql += " And  acmno = " + parAcmNo + "\r\n";

            return Sql;
        }

    }
}
