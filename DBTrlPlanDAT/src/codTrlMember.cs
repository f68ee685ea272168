/*
 * Reads committee member rows from codTrlMember for one year, optionally narrowed by app code and
 * user. GetTrlMemberSql builds the text and GetTrlMemberDT runs it, on the caller's connection and
 * transaction when they are passed.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using ToolsFun;
using DB.BaseSql.DAT;

namespace DB.TrlPlan.DAT
{
    public class codTrlMember
    {
        public codTrlMember()
        {

        }
        public static DataTable GetTrlMemberDT(int parcodCodeVer, int parplnTrlAppCode = -1,
                                                string parcodTrlUser =null,
                                              SqlCommand parSqlCm = null, SqlTransaction parTrans=null, SqlConnection parCn = null)
        {
            // The transaction and connection parameters are passed through so the query
            // runs on the caller's connection and inside its transaction when given.
            string Sql = codTrlMember.GetTrlMemberSql(parcodCodeVer, parplnTrlAppCode, parcodTrlUser);

            SqlTransaction Trans = parTrans;
            SqlConnection Cn = parCn;

            return MsDbFun.GetDbTable(Sql, null, ref Cn, ref Trans);
        }

        /// <summary>
        /// The parcodCodeVer value is compared with the acmYear column. A code of -1 or a null or
        /// empty user skips that filter, and quotes in the user are doubled.
        /// </summary>
        public static string GetTrlMemberSql(int parcodCodeVer, int parplnTrlAppCode = -1, string parcodTrlUser =null)
        {
            // All columns are returned; callers read ctmPayUnitNo and ctmPayUserName from them.
            string Sql = " Select A.* ";
            Sql += " FROM codTrlMember A \r\n";
            Sql += " Where 1=1 \r\n";
            Sql += " and  acmYear = " + parcodCodeVer + "\r\n";
            if (parplnTrlAppCode != -1) Sql += " and  plnTrlAppCode = " + parplnTrlAppCode + "\r\n";
            if (!string.IsNullOrEmpty(parcodTrlUser)) Sql += " and  codTrlUser = '" + parcodTrlUser.Replace("'", "''") + "'\r\n";

            return Sql;
        }


    }
}
