using System.Data.SqlClient;
using MyLibrary;
using MyDBTools;
using System.Reflection;

namespace DB.Act.DAT.SQL
{
    #region actFee
    public partial class actFee
    {
        /// <summary>暫存SQL字串</summary>
        [System.ThreadStatic]
        private static string gSql = "";

        /// <summary>暫存SqlCommand</summary>
        [System.ThreadStatic]
        private static SqlCommand gCmd = null;

        /// <summary>暫存DataTable名稱</summary>
        private static string gDbName = MethodInfo.GetCurrentMethod().DeclaringType.Name;
    }
    #endregion actFee

    #region actMeetingMeal
    public partial class actMeetingMeal
    {
        /// <summary>暫存SQL字串</summary>
        [System.ThreadStatic]
        private static string gSql = "";

        /// <summary>暫存SqlCommand</summary>
        [System.ThreadStatic]
        private static SqlCommand gCmd = null;

        /// <summary>暫存DataTable名稱</summary>
        private static string gDbName = MethodInfo.GetCurrentMethod().DeclaringType.Name;
    }
    #endregion actMeetingMeal
}
