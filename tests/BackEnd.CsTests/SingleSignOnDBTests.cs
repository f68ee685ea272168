/*
 * Checks how SingleSignOnDB records a signed-on employee in two ways. The employee becomes a
 * sysBaseUser user and a basPayName payee, and also gets a department of its own with a
 * codExchangeDepCode entry that maps the employee number to that department. Each test reads the
 * existence checks and next-number getters before and after the inserts. The insert methods take
 * the connection string explicitly, while the checks and getters take none.
 */
using System;
using DB.SSO.DAT;
using Xunit;

namespace BackEnd.CsTests
{
    [Collection("Database")]
    public class SingleSignOnDBTests
    {
        static string ConnStr => Db.Connection().ConnectionString;

        [Fact]
        public void ASignedOnEmployeeBecomesAUserAndAPayeeAndIsFoundOnlyOnceAdded()
        {
            var sso = new SingleSignOnDB();
            Assert.False(sso.Check_sysBaseUser_Exists_SSOUser("E9001"));
            // The getter yields the number the next user will take. The inserted user is read back
            // under PK_usrNo = next, and afterwards the getter yields next + 1.
            int next = sso.GetMaxUsrNo_From_sysBaseUser();

            sso.Insert_sysBaseUser(ConnStr, "sso-9001", "E9001", "陳小華", "A01");
            // The SSO number is text, not always a number: payAliasNo keeps it as it is.
            sso.Insert_basPayName(ConnStr, "SSO-91", "E9001", "陳小華", "A01");

            Assert.True(sso.Check_sysBaseUser_Exists_SSOUser("E9001"));
            Assert.Equal(next + 1, sso.GetMaxUsrNo_From_sysBaseUser());
            // The employee number E9001 fills both usrAlias and payCode, and the SSO id fills
            // usrUserID. The insert itself sets payKind 1 and usrLevel 9.
            Assert.Equal("陳小華|E9001|sso-9001|E9001|1|9|A01", Db.Value(
                "SELECT usrName + '|' + usrAlias + '|' + usrUserID + '|' + payCode + '|' + payKind + '|' + CONVERT(varchar, usrLevel) + '|' + depCode FROM sysBaseUser WHERE PK_usrNo = @p0", next));
            Assert.Equal("陳小華|1|SSO-91|SSO-91|A01", Db.Value(
                "SELECT payName + '|' + payKind + '|' + payID + '|' + CONVERT(varchar, payAliasNo) + '|' + dptCode FROM basPayName WHERE payCode = 'E9001'"));
        }

        [Fact]
        public void AnEmployeesOwnDepartmentTakesTheNextCodeAndIsMappedFromTheEmployeeNumber()
        {
            // Department codes 9xxx are this part's; 9001 is the highest so far.
            Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('9001', '資訊室')");
            var sso = new SingleSignOnDB();
            Assert.Equal("9001", sso.Check_codDepartName_Exists_DepName("資訊室"));
            // A name that isn't found gives an empty string, not null.
            Assert.Equal("", sso.Check_codDepartName_Exists_DepName("林志明"));
            Assert.Equal("", sso.Check_codExchangeDepCode_Exists_excDepCode("E9002"));
            // The next department code is one above the highest, 9001 → 9002, returned as text.
            Assert.Equal("9002", sso.GetMaxDptCode_From_codDepartName());

            sso.Insert_codDepartName(ConnStr, "林志明");
            sso.Insert_codExchangeDepCode(ConnStr, "E9002", "林志明");

            Assert.Equal("9002", sso.Check_codDepartName_Exists_DepName("林志明"));
            // The mapping stores the department name, which is checked below. The lookup yields
            // 9002, the code of the department with that name.
            Assert.Equal("9002", sso.Check_codExchangeDepCode_Exists_excDepCode("E9002"));
            Assert.Equal("9003", sso.GetMaxDptCode_From_codDepartName());
            // The new department gets level 0, stop flag '0' and year 0.
            Assert.Equal("0|0|0", Db.Value("SELECT CONVERT(varchar, dptLevel) + '|' + dptStopFlag + '|' + CONVERT(varchar, dptYear) FROM codDepartName WHERE dptCode = '9002'"));
            Assert.Equal("林志明", Db.Value("SELECT excDepName FROM codExchangeDepCode WHERE excDepCode = 'E9002'"));
        }
    }
}
