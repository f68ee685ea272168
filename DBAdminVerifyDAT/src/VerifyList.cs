/*
 * Writes the check or pass approval flag, date and user for one budget row by building an UPDATE
 * statement as text and handing it to MsDbFun.GetDbVal. String values are quoted through SqlText,
 * which doubles single quotes, and the table name through SqlName, which bracket-quotes it.
 * Integer keys are inserted as their decimal text.
 */
namespace DB.AdminVerify.DAT
{
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System.Data.SqlClient;
    using ToolsFun;

    public class VerifyList
    {
        /// <summary>
        /// 更新Ecbudget資料表內的審核or複核Pass Flag。
        /// </summary>
        /// <param name="parTableName">(Ecbudget, Evpay, EvpayDetail)</param>
        /// <param name="parAgentNo">單位代號</param>
        /// <param name="parAgentKind">單位種類</param>
        /// <param name="parBgtYear">年度</param>
        /// <param name="parBgtKind">預算類別</param>
        /// <param name="parBgtVer">預算版次</param>
        /// <param name="parBgtKeepNo">預算保留號</param>
        /// <param name="parBgtNo">預算編號</param>
        /// <param name="parPassKind">可為1:審核或2:複核</param>
        /// <param name="parPassFlag">可為1:審過或2:駁回</param>
        /// <param name="parLoginUserName">使用者代號</param>
        public static void UpdatePassFlag(string parTableName, string parAgentNo, string parAgentKind, int parBgtYear, int parBgtKind, int parBgtVer, int parBgtKeepNo, int parBgtNo, string parPassKind, string parPassFlag, string parLoginUserName)
        {
            string WhereUpdate = "";
            WhereUpdate = " Update " + SqlName(parTableName) + " Set ";
            // Pass kind "1" writes the ebgChk columns and any other value writes the ebgPass
            // columns. Within each branch, flag "1" stamps '1', today's date and the user, and any
            // other flag clears all three to Null. Both comparisons are case-sensitive binary
            // string compares.
            if (StringType.StrCmp(parPassKind, "1", false) == 0)
            {
                if (StringType.StrCmp(parPassFlag, "1", false) == 0)
                {
                    WhereUpdate = WhereUpdate + " \tebgChkFlag =" + (string)Interaction.IIf(StringType.StrCmp(parPassFlag, "1", false) == 0, "'1'", "Null");
                    // The date text comes from Conversions.ToString on today's date, so its format
                    // depends on the current culture.
                    WhereUpdate = WhereUpdate + " ,  ebgChkDate ='" + Conversions.ToString(DateAndTime.Today.Date) + "'";
                    // A null user name becomes '' here, because C# string concatenation treats the
                    // null from SqlText as empty.
                    WhereUpdate = WhereUpdate + " ,  ebgChkUser ='" + SqlText(parLoginUserName) + "'";
                }
                else
                {
                    WhereUpdate += " \tebgChkFlag = Null ";
                    WhereUpdate += " ,  ebgChkDate = Null ";
                    WhereUpdate += " ,  ebgChkUser = Null ";
                }
            }
            else
            {
                if (StringType.StrCmp(parPassFlag, "1", false) == 0)
                {
                    WhereUpdate = WhereUpdate + " \tebgPassFlag =" + (string)Interaction.IIf(StringType.StrCmp(parPassFlag, "1", false) == 0, "'1'", "Null");
                    WhereUpdate = WhereUpdate + " ,  ebgPassDate ='" + Conversions.ToString(DateAndTime.Today.Date) + "'";
                    WhereUpdate = WhereUpdate + " ,  ebgPassUser ='" + SqlText(parLoginUserName) + "'";
                }
                else
                {
                    WhereUpdate += " \tebgPassFlag = Null ";
                    WhereUpdate += " ,  ebgPassDate = Null ";
                    WhereUpdate += " ,  ebgPassUser = Null ";
                }
            }
            // Matches the row on ageAgentNo plus six ebg key columns. For example, parBgtKeepNo 0
            // appends "ebgBgtKeepNo =0".
            WhereUpdate = WhereUpdate + " Where ageAgentNo= '" + SqlText(parAgentNo) + "' And ebgAgentKind='" + SqlText(parAgentKind) + "' And ebgBgtYear= " + Conversions.ToString(parBgtYear) + " And ebgBgtKind=" + Conversions.ToString(parBgtKind) + " And ebgBgtVer =" + Conversions.ToString(parBgtVer) + " And ebgBgtKeepNo =" + Conversions.ToString(parBgtKeepNo) + " And ebgBgtNo= " + Conversions.ToString(parBgtNo);
            string sqlQuery = WhereUpdate;
            SqlConnection aConn = null;
            SqlTransaction aTrans = null;
            // aConn and aTrans start null and are passed by reference so GetDbVal may assign them;
            // neither is read after the call.
            MsDbFun.GetDbVal(sqlQuery, null, ref aConn, ref aTrans, -1);
        }

        private static string SqlText(string parValue)
        {
            // For example, O'Neil becomes O''Neil, and null stays null.
            return parValue == null ? null : parValue.Replace("'", "''");
        }

        private static string SqlName(string parName)
        {
            // With the default bracket quotes, QuoteIdentifier turns Evpay into [Evpay] and
            // doubles any ] inside the name. The builder is disposed right after use.
            using (SqlCommandBuilder aBuilder = new SqlCommandBuilder())
            {
                return aBuilder.QuoteIdentifier(parName);
            }
        }
    }
}
