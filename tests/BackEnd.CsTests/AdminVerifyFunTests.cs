/*
 * Checks, against shared database rows, the administrative-verification line list and the
 * check/pass stamping of budget rows. Facts seed rows under request numbers 58xxx of year 113, and
 * each read filters down to those rows so that rows from other tests in the same year cannot sway
 * the counts. The list facts share one seed, guarded by a lock and flags so that it is written
 * once per run. The Ecbudget facts insert their own rows and read them back through two small SQL
 * helpers.
 */
using System;
using System.Data;
using System.Linq;
using DB.AdminVerify.DAT;
using Xunit;

namespace BackEnd.CsTests
{
    /// <summary>
    /// 058 DBAdminVerifyDAT: the administrative-verification line list (AdminVerifyFun) and the
    /// check/pass flags of a budget row (VerifyList). Requests 58001..58099 of year 113, codes 58*,
    /// agent 58001.
    /// </summary>
    [Collection("Database")]
    public class AdminVerifyFunTests
    {
        /// <summary>
        /// Guards both seed flags, so facts that reach MakeRows or the stage seed together cannot
        /// insert the same rows twice.
        /// </summary>
        static readonly object Lock = new object();
        static bool _rowsMade, _stagesMade;

        /// <summary>
        /// Request 58001 (word number 1130058001, budget unit 5801) with two lines: line 1 of 1200 passed at
        /// 1000, prepaid, with plan, outlay, source, kind and business codes named in the code tables;
        /// line 2 of 300 carried over from request 58000 (acmNoPrv), not prepaid.
        /// </summary>
        static void MakeRows()
        {
            lock (Lock)
            {
                // A second call returns here, so neither list fact depends on which one runs
                // first.
                if (_rowsMade) return;
                _rowsMade = true;
                Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmBgtUnitNo, acmWorkUnitNo, acmPassFlag, acmMarkDate, acmWorkUserNo, acmMemo) VALUES " +
                        "(113, 58001, '1130058001', '5801', '5802', '1', '2024-04-01', 'u58', '五八審核')");
                Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtYear, acvBgtMonth, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvMoney, acvPassMoney, acvMemo, acmNoPrv, acvNextYearFlag) VALUES " +
                        "(113, 58001, 1, 113, 4, '58P1', 113, '58O1', '58S', '58K', '58B', '1', 1200, 1000, '五八一', NULL, '0'), " +
                        "(113, 58001, 2, 113, 4, '58P1', 113, '58O1', '58S', '58K', '58B', '0', 300, NULL, '五八二', 58000, '1')");
                Db.Exec("INSERT INTO codAccKindName (accKind, accKindName) VALUES ('58K', '五八類')");
                Db.Exec("INSERT INTO codBgtOrigin (orgCode, orgName) VALUES ('58S', '五八來源')");
                Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName) VALUES ('113', '58P1', '五八計畫')");
                Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('113', '58O1', '五八科目')");
                Db.Exec("INSERT INTO codBizName (codCodeVer, BizCode, bizName) VALUES ('113', '58B', '五八業務')");
                Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('5801', '五八處')");
            }
        }

        static DataRow[] Ours(DataTable dt) =>
            dt.Rows.Cast<DataRow>().Where(r => Convert.ToInt32(r["acmNo"]) / 1000 == 58).OrderBy(r => Convert.ToInt32(r["acmNo"]) * 100 + Convert.ToInt32(r["acvNo"])).ToArray();

        [Fact]
        public void TheLinesOfTheYearAreListedWithTheirCodeNamesAtTheFirstStage()
        {
            MakeRows();

            // With no stage given, the call returns the plain lines of actMain/actVisa.
            DataRow[] rows = Ours(AdminVerifyFun.GetAdminVerifyListDT(113));

            Assert.Equal(2, rows.Length);
            // A prepay flag of '1' is expected as "V". Plan and outlay names come back as code,
            // two spaces, then name. The NULL acmNoPrv is reported as the line's own number,
            // 58001.
            Assert.Equal("58001 1 V 1200 1000 58001 58P1  五八計畫 58O1  五八科目 五八類 五八來源 五八業務 五八處 1130058001", string.Join(" ", rows[0]["acmNo"], rows[0]["acvNo"],
                rows[0]["acvPrePayflag"], Convert.ToDecimal(rows[0]["acvMoney"]).ToString("0"), Convert.ToDecimal(rows[0]["acvPassMoney"]).ToString("0"), rows[0]["acmNoPrv"],
                rows[0]["PlanName"], rows[0]["OulName"], rows[0]["accKindName"], rows[0]["orgName"], rows[0]["bizName"], rows[0]["dptName"], rows[0]["acmWordNum"]));
            // A prepay flag of '0' is expected as an empty string. The stage numbers acmNo1 and
            // acpPayNo are 0 at this stage.
            Assert.Equal("2  58000 1 0 0", string.Join(" ", rows[1]["acvNo"], rows[1]["acvPrePayflag"], rows[1]["acmNoPrv"], rows[1]["acvNextYearFlag"], rows[1]["acmNo1"], rows[1]["acpPayNo"]));
        }

        [Fact]
        public void EachLaterStageListsTheLinesOfItsOwnStageWithTheNewestValues()
        {
            MakeRows();
            lock (Lock)
            {
                if (!_stagesMade)
                {
                    _stagesMade = true;
                    Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMarkDate) VALUES (113, 58001, 1, '2024-05-01')");
                    Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvBgtYear, acvBgtMonth, acvPlanCode, acvPrePayFlag, acvMoney, acvPassMoney) VALUES (113, 58001, 1, 1, 1, 113, 5, '58P1', '0', 900, 800)");
                    Db.Exec("INSERT INTO actmain2 (acmYear, acmNo, acmNo1, acmNo2) VALUES (113, 58001, 1, 1)");
                    Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvBgtMonth, acvPrePayFlag, acvMoney) VALUES (113, 58001, 1, 1, 1, 1, 1, 6, '1', 850)");
                    Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPassFlag, acpMemo) VALUES (113, 58001, 113, 3, '1', '五八付款')");
                    Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvPrePayFlag, acvMoney, acvMemo) VALUES " +
                            "(113, 58001, 1, 1, 1, 1, 1, 113, 3, 1, '58P1', 113, '58O1', '0', 700, '五八請款')");
                    Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPassFlag) VALUES (113, 58001, 113, 3, 2, '2')");
                    Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acvPrePayFlag, acvMoney) VALUES " +
                            "(113, 58001, 1, 1, 1, 1, 1, 113, 3, 1, 2, 1, '1', 50)");
                }
            }
            // Assert.Single fails on zero or several of our rows and otherwise hands back that one
            // row.
            Func<string, DataRow> only = stage => Assert.Single(Ours(AdminVerifyFun.GetAdminVerifyListDT(113, parVisaStageFlag: stage)));

            DataRow r2 = only("2");
            // Month 5 and pass money 800 come from the actVisa1 row. The amount is still the
            // original 1200, not the 900 inserted there.
            Assert.Equal("1 1 1 5  1200 800", string.Join(" ", r2["acvNo"], r2["acmNo1"], r2["acvNo1"], r2["acvBgtMonth"], r2["acvPrePayflag"], Convert.ToDecimal(r2["acvMoney"]).ToString("0"), Convert.ToDecimal(r2["acvPassMoney"]).ToString("0")));
            DataRow r3 = only("3");
            // Month 6 and the "V" come from the actVisa2 row, whose prepay flag is '1'.
            Assert.Equal("1 1 1 1 6 V", string.Join(" ", r3["acmNo1"], r3["acvNo1"], r3["acmNo2"], r3["acvNo2"], r3["acvBgtMonth"], r3["acvPrePayflag"]));
            DataRow r11 = only("11");
            // At stage 11 the pass flag and memo come from actPay and amount 700 from actPayVisa.
            // acmNoPrv is again the line's own request number, and acpPayNo1 is 0.
            Assert.Equal("113 3 1 1 1  700 58001 1 五八付款 58P1  五八計畫 58O1  五八科目 0", string.Join(" ", r11["acpPayYear"], r11["acpPayNo"], r11["acvSubNo"], r11["acmNo2"], r11["acvNo2"], r11["acvPrePayflag"],
                Convert.ToDecimal(r11["acvMoney"]).ToString("0"), r11["acmNoPrv"], r11["acmPassFlag"], r11["acmMemo"], r11["PlanName"], r11["OulName"], r11["acpPayNo1"]));
            DataRow r12 = only("12");
            // The plan, outlay year and outlay code are not inserted in actPayVisa1, so they are
            // taken from the matching actPayVisa line. The pass flag 2 comes from actPay1, but the
            // memo still comes from actPay.
            Assert.Equal("3 2 1 V 50 58P1 113 58O1 2 五八付款", string.Join(" ", r12["acpPayNo"], r12["acpPayNo1"], r12["acvSubNo1"], r12["acvPrePayflag"], Convert.ToDecimal(r12["acvMoney"]).ToString("0"),
                r12["acvPlanCode"], r12["acvOutlayYear"], r12["acvOutlayCode"], r12["acmPassFlag"], r12["acmMemo"]));
        }

        [Fact]
        public void AStageBeyondTheLastPaymentStageGivesNoList()
        {
            // Stage "13" yields null rather than an empty table.
            Assert.Null(AdminVerifyFun.GetAdminVerifyListDT(113, parVisaStageFlag: "13"));
        }
        /// <summary>
        /// Each NULL column reads as "-", so "- - - -" means neither check nor pass has been
        /// stamped.
        /// </summary>
        static string Flags(int bgtNo, string agentKind = "1") => (string)Db.Value("SELECT IsNull(ebgChkFlag, '-') + ' ' + IsNull(ebgChkUser, '-') + ' ' + IsNull(ebgPassFlag, '-') + ' ' + IsNull(ebgPassUser, '-') " +
                                                           "FROM Ecbudget WHERE ageAgentNo = 58001 AND ebgBgtNo = @p0 AND ebgAgentKind = @p1", bgtNo, agentKind);

        /// <summary>
        /// The column name is pasted into the SQL, so only the fixed date column names used here
        /// are passed.
        /// </summary>
        static object Date(string column, int bgtNo) => Db.Value("SELECT " + column + " FROM Ecbudget WHERE ageAgentNo = 58001 AND ebgBgtNo = @p0 AND ebgAgentKind = '1'", bgtNo);

        [Fact]
        public void CheckingABudgetRowStampsItsCheckFlagDateAndUserOnThatRowOnly()
        {
            // The three rows differ only in budget number or agent kind, so any stray update shows
            // up on a neighbour.
            Db.Exec("INSERT INTO Ecbudget (ageAgentNo, ebgAgentKind, ebgBgtYear, ebgBgtKind, ebgBgtVer, ebgBgtKeepNo, ebgBgtNo) VALUES " +
                    "(58001, '1', 113, 2, 1, 0, 58001), (58001, '1', 113, 2, 1, 0, 58002), (58001, '2', 113, 2, 1, 0, 58001)");

            // Arguments after the key are pass kind "1" (check) and flag "1". The user name
            // carries an apostrophe, and the assertion expects it back intact.
            VerifyList.UpdatePassFlag("Ecbudget", "58001", "1", 113, 2, 1, 0, 58001, "1", "1", "O'Neil");

            Assert.Equal("1 O'Neil - -", Flags(58001));
            // The stored date must equal DateTime.Today, so the stamp carries no time of day.
            Assert.Equal(DateTime.Today, Date("ebgChkDate", 58001));
            Assert.Equal("- - - -", Flags(58002));
            Assert.Equal("- - - -", Flags(58001, "2"));
        }

        [Fact]
        public void PassKindTwoStampsThePassColumnsAndAnyFlagButOneClearsThem()
        {
            // The row starts already checked, so the fact can show that pass kind 2 leaves the
            // check columns alone.
            Db.Exec("INSERT INTO Ecbudget (ageAgentNo, ebgAgentKind, ebgBgtYear, ebgBgtKind, ebgBgtVer, ebgBgtKeepNo, ebgBgtNo, ebgChkFlag, ebgChkDate, ebgChkUser) VALUES " +
                    "(58001, '1', 113, 2, 1, 0, 58011, '1', '2024-06-01', 'chk58')");

            VerifyList.UpdatePassFlag("Ecbudget", "58001", "1", 113, 2, 1, 0, 58011, "2", "1", "pass58");
            Assert.Equal("1 chk58 1 pass58", Flags(58011));
            Assert.Equal(DateTime.Today, Date("ebgPassDate", 58011));

            // Flag "2" with pass kind 1 clears the check flag, user and date, while the pass
            // columns stay.
            VerifyList.UpdatePassFlag("Ecbudget", "58001", "1", 113, 2, 1, 0, 58011, "1", "2", "chk58");
            Assert.Equal("- - 1 pass58", Flags(58011));
            Assert.Equal(DBNull.Value, Date("ebgChkDate", 58011));

            // The same flag with pass kind 2 then clears the pass columns too.
            VerifyList.UpdatePassFlag("Ecbudget", "58001", "1", 113, 2, 1, 0, 58011, "2", "2", "pass58");
            Assert.Equal("- - - -", Flags(58011));
        }
    }
}
