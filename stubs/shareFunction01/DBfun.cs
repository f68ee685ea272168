// Stands in for the outside library shareFunction01 (DBfun), written from the parts' call sites.
using System.Data;
using System.Data.SqlClient;

namespace shareFunction01
{
    public static class DBfun
    {
        /// <summary>Runs the query with its parameters on the caller's open connection and transaction and returns its rows.</summary>
        public static DataTable getDatatable(string sql, ref SqlConnection cn, ref SqlTransaction trans, SqlParameter[] parameters)
        {
            using (var cm = new SqlCommand(sql, cn, trans))
            {
                if (parameters != null) cm.Parameters.AddRange(parameters);
                var dt = new DataTable();
                new SqlDataAdapter(cm).Fill(dt);
                cm.Parameters.Clear();
                return dt;
            }
        }
    }
}
