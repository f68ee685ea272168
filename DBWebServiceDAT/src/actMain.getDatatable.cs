using System;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace DB.WebService.DAT
{
    public partial class actMain
    {
        /// <summary>
        /// Runs the SQL with its parameters on the caller's open connection and transaction and
        /// returns its rows. The caller commits and closes.
        /// </summary>
        private System.Data.DataTable getDatatable(String sqlStr, ref SqlConnection objConnection, ref SqlTransaction objTransaction, List<SqlParameter> param)
        {
            return shareFunction01.DBfun.getDatatable(sqlStr, ref objConnection, ref objTransaction, param.ToArray());
        }
    }
}
