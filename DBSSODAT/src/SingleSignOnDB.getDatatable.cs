using System;
using System.Data.SqlClient;

namespace DB.SSO.DAT
{
    public partial class SingleSignOnDB
    {
        /// <summary>
        /// Runs the SQL with its parameters on the caller's open connection and transaction and
        /// returns its rows (none for an insert). The caller commits and closes.
        /// </summary>
        private System.Data.DataTable getDatatable(String sqlStr, ref SqlConnection objConnection, SqlTransaction objTransaction, SqlParameter[] param)
        {
            return shareFunction01.DBfun.getDatatable(sqlStr, ref objConnection, ref objTransaction, param);
        }
    }
}
