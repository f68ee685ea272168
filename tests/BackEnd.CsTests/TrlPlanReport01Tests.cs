/*
 * Runs TrlPlanReport01's queries against a shared database: the plan report, its trip-kind filter,
 * the trip-kind list and the lookup of budget rows that funded a transfer to an approval. The plan
 * report lists each traveller of a trip approval with claimed money, budget, plan and outlay
 * names. The two report tests share one seed routine, guarded by a lock and a static flag, so its
 * rows go in once whichever test runs first. Mine then narrows each result to approvals 1001 and
 * 1002, so rows left by other tests in the Database collection do not disturb the assertions.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using DB.TrlPlanReports.DAT;
using Xunit;

namespace BackEnd.CsTests
{
    [Collection("Database")]
    public class TrlPlanReport01Tests
    {
        /// <summary>
        /// Shared by both tests that call MakePlanRows, in whatever order or on whatever thread
        /// xUnit runs them.
        /// </summary>
        static readonly object Lock = new object();
        /// <summary>
        /// Static, so once set it stays set for the rest of the test process.
        /// </summary>
        static bool _planRowsMade;

        /// <summary>
        /// Two trip approvals of year 113: 1001 (plan 1001, kind 029201) with travellers 王大明 (the
        /// representative) and 李小華, and 1002 (plan 1002, kind 029202) with 陳一, who claimed nothing.
        /// 王大明 claimed 30000 + 12000 on actPay (his name comes from actPayTrl) beside a 99999 advance;
        /// 李小華 claimed 20000 through a converted actPay1 line.
        /// </summary>
        static void MakePlanRows()
        {
            lock (Lock)
            {
                // Checked and set while the lock is held. A second caller therefore waits until
                // the first has finished inserting and then skips, instead of inserting the rows
                // again and doubling every sum.
                if (_planRowsMade) return;
                _planRowsMade = true;
                Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('113', '51001', 3, '一般行政'), ('113', '5100101', 5, '國際交流')");
                Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel, oulOutlayName) VALUES ('113', '0292', 2, '國外旅費'), ('113', '029201', 3, '考察'), ('113', '029202', 3, '開會')");
                Db.Exec("INSERT INTO codTrlPlanCode (codCodeVer, plnTrlPlanCode, plnPlanCode, plnAliasNo, codTrlKindCode, codPrjNo, plnTrlKind) VALUES ('113', '1001', '5100101', 1001, '1', 1001, '029201'), ('113', '1002', '5100101', 1002, '2', 1002, '029202')");
                // Only the row with PassFlag '1' reaches the report, so 300000 is expected rather
                // than 300000 + 5. Plan 1002 has no budget row, so its traveller's bgtMoney comes
                // out as DBNull.
                Db.Exec("INSERT INTO bgtTrlBudget (bgtYear, bgtOutlayYear, bgtTrlPlanCode, bgtSourceCode, bgtKind, PassFlag, bgtMoney) VALUES (113, 113, '1001', '10', '3', '1', 300000), (113, 113, '1001', '10', '3', '0', 5)");
                // Approval 1001 has a report date but a NULL cause, which the report replaces with
                // a fixed text. Approval 1002 has a cause and no date.
                Db.Exec("INSERT INTO actPlanApproval (acmYear, plnTrlAppCode, plnTrlPlanCode, codCodeVer, plnTrlAppName, appTrlCountry, appTrlCity, ptdTrlRPTDate, ptdTrlCause) VALUES (113, '1001', '1001', '113', '考察', '日本', '東京', @p0, NULL), (113, '1002', '1002', '113', '開會', '法國', '巴黎', NULL, '會議延期')", new DateTime(2024, 9, 20));
                Db.Exec("INSERT INTO codTrlMember (acmYear, plnTrlAppCode, ctmUserName, ctmPayUserName, ctmDelegateFlag) VALUES (113, '1001', '李小華', '李小華', '0'), (113, '1001', '王大明', '王大明', '1'), (113, '1002', '陳一', '陳一', '1')");
                Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmTrlAppCode) VALUES (113, 1001, 'Trl2', '1001')");
                Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpMarkUserNo, acpMoney) VALUES (113, 1001, 0, 113, 1, 'E1001', 42000)");
                // The expected 42000 equals the actPay amount and also 30000 + 12000, the visa
                // lines whose prepay flag is '0' or NULL. The 99999 line flagged '1' is not added.
                Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPrePayFlag, acvMoney) VALUES (113, 1001, 113, 1, 1, 0, 0, 0, 0, 0, '0', 30000), (113, 1001, 113, 1, 2, 0, 0, 0, 0, 0, NULL, 12000), (113, 1001, 113, 1, 3, 0, 0, 0, 0, 0, '1', 99999)");
                Db.Exec("INSERT INTO actPayTrl (acmYear, acpTrlNo, acmTrlNo, acmNo, acmNo1, acpPayYear, acpPayNoPrv, acpTrlEmpName) VALUES (113, 1001, 1, 1001, 0, 113, 1, '王大明')");
                // The second traveller's 20000 is matched through acpMarkUserNo on this actPay1
                // line and the actPayVisa1 line below it.
                Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acpMarkUserNo, acpMoney) VALUES (113, 1001, 0, 113, 2, 1, '李小華', 20000)");
                Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvMoney) VALUES (113, 1001, 113, 2, 1, 0, 0, 0, 0, 0, 1, 0, 20000)");
            }
        }

        /// <summary>
        /// Keeps the order SelectData produced and drops every approval except 1001 and 1002.
        /// </summary>
        static DataRow[] Mine(DataTable dt) =>
            dt.Rows.Cast<DataRow>().Where(r => r["plnTrlAppCode"].ToString() == "1001" || r["plnTrlAppCode"].ToString() == "1002").ToArray();

        [Fact]
        public void ThePlanReportSumsTheSettledClaimsOfEachTravellerBesideTheBudget()
        {
            MakePlanRows();

            DataRow[] rows = Mine(new TrlPlanReport01().SelectData(new Dictionary<string, string>(), 113));

            // The representative (delegate flag '1') comes before the other traveller of 1001 even
            // though that row was inserted second, and approval 1002 follows.
            Assert.Equal(new[] { "1001 王大明", "1001 李小華", "1002 陳一" }, rows.Select(r => r["plnTrlAppCode"] + " " + r["ctmUserName"]).ToArray());
            DataRow wang = rows[0];
            Assert.Equal(42000m, Convert.ToDecimal(wang["acpMoney"]));
            Assert.Equal(300000m, Convert.ToDecimal(wang["bgtMoney"]));
            // The trip name is built as traveller name + country + city + approval name.
            Assert.Equal("王大明赴日本東京考察", wang["plnTrlAppName"]);
            Assert.Equal("一般行政", wang["plnPlanName"]);
            // Outlay code and name are those of the level-2 parent 0292, not of the trip kind
            // 029201 itself.
            Assert.Equal("0292", wang["oulOutlayCode"]);
            Assert.Equal("國外旅費", wang["oulOutlayName"]);
            Assert.Equal("出國計畫仍在執行中", wang["ptdTrlCause"]);
            // The report date is split into separate year, month and day columns.
            Assert.Equal(new[] { 2024, 9, 20 }, new[] { "ptdTrlRPTDate_Year", "ptdTrlRPTDate_Month", "ptdTrlRPTDate_Day" }.Select(c => Convert.ToInt32(wang[c])).ToArray());
            Assert.Equal(20000m, Convert.ToDecimal(rows[1]["acpMoney"]));
            // A traveller with no claim gets 0 rather than DBNull, while a missing budget stays
            // DBNull.
            Assert.Equal(0m, Convert.ToDecimal(rows[2]["acpMoney"]));
            Assert.Equal("會議延期", rows[2]["ptdTrlCause"]);
            Assert.Equal(DBNull.Value, rows[2]["bgtMoney"]);
        }

        [Fact]
        public void TheTripKindFilterKeepsOrLeavesOutKind029201()
        {
            MakePlanRows();
            var report = new TrlPlanReport01();
            Func<string, string[]> apps = kind => Mine(report.SelectData(new Dictionary<string, string> { { "trlKind", kind } }, 113))
                .Select(r => r["plnTrlAppCode"].ToString()).Distinct().ToArray();

            // Kind '0' keeps only 029201 and kind '1' keeps the other kind. An empty kind or a
            // null dictionary applies no filter, giving all three rows.
            Assert.Equal(new[] { "1001" }, apps("0"));
            Assert.Equal(new[] { "1002" }, apps("1"));
            Assert.Equal(new[] { "1001", "1002" }, apps(""));
            Assert.Equal(3, Mine(report.SelectData(null, 113)).Length);
        }

        [Fact]
        public void TheTripKindsAreListed()
        {
            Db.Exec("INSERT INTO codTrlKind (codTrlKindCode, codTrlKindName) VALUES ('1001', '考察'), ('1002', '開會')");

            DataTable dt = new TrlPlanReport01().SelectTrlKindData();

            // Only codes starting with 100 are compared, since other tests may add kinds. The list
            // is sorted because the order returned is not asserted.
            Assert.Equal(new[] { "1001=考察", "1002=開會" }, dt.Rows.Cast<DataRow>().Where(r => r["codTrlKindCode"].ToString().StartsWith("100"))
                .Select(r => r["codTrlKindCode"] + "=" + r["codTrlKindName"]).OrderBy(x => x).ToArray());
        }

        [Fact]
        public void TheBudgetRowsThatFundedATransferToAnApprovalAreFoundWithTheirCaseNumbers()
        {
            // Batch 1001 moves 50000 to approval 1011 from plans 1014 (which has a case number) and
            // 1015 (which has none); batch 1002 is another transfer and batch 1003 is no transfer (kind 3).
            Db.Exec("INSERT INTO codTrlPlanCode (codCodeVer, plnTrlPlanCode, codPrjNo) VALUES ('113', '1014', 1014)");
            // Approval 1011 is named by batch 1001 (kind '4'), whose negative rows on plans 1014
            // (-30000) and 1015 (-20000) are expected back, while its positive 1013 row is not.
            // Batch 1003 also names 1011 but is kind '3', so plan 1017 is left out. Batch 1002
            // names 1012, so plan 1016 is left out as well.
            Db.Exec("INSERT INTO bgtTrlBudget (bgtYear, bgsNo, bgtKind, bgtTrlAppCode, bgtTrlPlanCode, bgtMoney) VALUES " +
                    "(113, 1001, '4', '1011', '1013', 50000), (113, 1001, '4', NULL, '1014', -30000), (113, 1001, '4', NULL, '1015', -20000), " +
                    "(113, 1002, '4', '1012', '1013', 7000), (113, 1002, '4', NULL, '1016', -7000), " +
                    "(113, 1003, '3', '1011', '1013', 9000), (113, 1003, '3', NULL, '1017', -9000)");

            DataTable dt = new TrlPlanReport01().SelectTrlBudgetSetData(1011);

            // Plan 1015 has no codTrlPlanCode row, so its case number is DBNull, which
            // concatenates as an empty string.
            Assert.Equal(new[] { "1014=1014", "1015=" }, dt.Rows.Cast<DataRow>().Select(r => r["bgtTrlPlanCode"] + "=" + r["codPrjNo"]).OrderBy(x => x).ToArray());
            // An approval that no batch names gives an empty table.
            Assert.Empty(new TrlPlanReport01().SelectTrlBudgetSetData(1019).Rows.Cast<DataRow>());
        }
    }
}
