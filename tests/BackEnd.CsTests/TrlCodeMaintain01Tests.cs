/*
 * Checks the plan-maintenance queries of TrlCodeMaintain01 on shared 56xxx rows that MakeRows
 * makes once. The tests cover the yearly plan list with budget, transfer, spending and balance
 * figures per original line, and one plan read with one budget line. They also cover departments
 * with their business codes, the next budget number, two existence counts and the over-budget
 * message. The list and the single read expect only lines whose bgtInputKind is Screen as original
 * lines. The rows therefore mix such lines with transfers, a carried line of another budget year
 * and a line entered elsewhere, to show what each figure takes in.
 */
using System;
using System.Data;
using System.Linq;
using DB.TrlCodeMaintain.DAT;
using Xunit;

namespace BackEnd.CsTests
{
    [Collection("Database")]
    public class TrlCodeMaintain01Tests
    {
        static readonly object Lock = new object();
        static bool _rowsMade;
        const string Screen = "出國計畫案登打介面";

        /// <summary>
        /// Code version 113. Plan 5601 (approvals 56011, 56012): original lines 56001 (100000) and 56002
        /// (20000) entered on the plan screen, transfers -30000 and +5000 (the second without an outlay
        /// year); cases of 60000 and 15000. Plan 5602 (approval 56021): line 56001 of budget year 114
        /// carried from outlay year 113 (40000), a line of 9000 entered elsewhere; a case of 50000.
        /// </summary>
        static void MakeRows()
        {
            lock (Lock)
            {
                if (_rowsMade) return;
                _rowsMade = true;
                Db.Exec("INSERT INTO codTrlPlanCode (codCodeVer, plnTrlPlanCode, plnTrlPlanName, plnPlanCode, plnLevel, plnTrlKind, codPrjNo, plnModifyDate, plnModifyPrjNo) VALUES " +
                        "('113', '5601', '五六甲計畫', '5600101', 5, '029201', 56001, NULL, NULL), ('113', '5602', '五六乙計畫', '5600102', 5, '029202', 56002, '2024-03-05', 56003)");
                // 56012 has no code version, yet it still counts toward plan 5601 in
                // chk_have_actPlanApprovalData.
                Db.Exec("INSERT INTO actPlanApproval (acmYear, codCodeVer, plnTrlAppCode, plnTrlPlanCode) VALUES (113, '113', '56011', '5601'), (113, NULL, '56012', '5601'), (113, '113', '56021', '5602')");
                Db.Exec("INSERT INTO bgtTrlBudget (bgtYear, bgtNo, bgtOutlayYear, bgtKind, bgtSourceCode, bgtInputKind, bgtTrlPlanCode, bgtTrlAppCode, bgtMoney, bgtDepCode, bgtMemo) VALUES " +
                        "(113, 56001, 113, '3', '10', @p0, '5601', '56011', 100000, '5610', '甲原編'), (113, 56002, 113, '3', '10', @p0, '5601', '56012', 20000, '5610', '甲原編二'), " +
                        "(113, 56003, 113, '4', NULL, NULL, '5601', '56011', -30000, NULL, '流出'), (113, 56004, NULL, '4', NULL, NULL, '5601', '56012', 5000, NULL, '流入'), " +
                        "(114, 56001, 113, '3', '10', @p0, '5602', '56021', 40000, '5620', '乙結轉'), (113, 56005, 113, '3', '10', '轉入', '5602', '56021', 9000, '5620', '乙他處')", Screen);
                Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmTrlAppCode, acmMoney) VALUES (113, 56001, '56011', 60000), (113, 56002, '56012', 15000), (113, 56003, '56021', 50000)");
            }
        }

        [Fact]
        public void ThePlansOfAYearAreListedPerOriginalLineWithTheirBudgetTransfersAndSpending()
        {
            MakeRows();

            var rows = new TrlCodeMaintain01().getData_codTrlPlanCode(113).Rows.Cast<DataRow>()
                .Where(r => r["AplnTrlPlanCode"].ToString().StartsWith("56")).OrderBy(r => r["AplnTrlPlanCode"] + "/" + r["BbgtNo"]).ToArray();
            Func<DataRow, string, string> money = (r, c) => Convert.ToDecimal(r[c]).ToString("0");

            // There is one row per plan-screen original line. 56005, entered as 轉入, and the kind-4
            // transfers are not rows of their own.
            Assert.Equal(new[] { "5601/113/56001", "5601/113/56002", "5602/114/56001" }, rows.Select(r => r["AplnTrlPlanCode"] + "/" + r["BbgtYear"] + "/" + r["BbgtNo"]).ToArray());
            // For 5601, transfers total -30000 + 5000 = -25000, including the one without an
            // outlay year. The plan sum is 100000 + 20000 - 25000 = 95000. bgtTransferMoney is
            // that sum minus the line's 100000, which is -5000. Spending of 60000 + 15000 = 75000
            // leaves 20000.
            Assert.Equal("五六甲計畫 100000 -25000 -5000 95000 75000 20000", string.Join(" ", rows[0]["AplnTrlPlanName"], money(rows[0], "BbgtMoney"),
                money(rows[0], "bgtTransferMoneyOld"), money(rows[0], "bgtTransferMoney"), money(rows[0], "TrlPlanAppBudgetSum"), money(rows[0], "ApplyPayMoney"), money(rows[0], "BalanceMoney")));
            Assert.Equal("75000", money(rows[1], "bgtTransferMoney"));
            // For 5602 there are no transfers. The sum is 40000 + 9000 = 49000, 49000 - 40000 =
            // 9000, and 50000 spent leaves -1000.
            Assert.Equal("乙結轉 0 9000 49000 50000 -1000", string.Join(" ", rows[2]["BbgtMemo"], money(rows[2], "bgtTransferMoneyOld"),
                money(rows[2], "bgtTransferMoney"), money(rows[2], "TrlPlanAppBudgetSum"), money(rows[2], "ApplyPayMoney"), money(rows[2], "BalanceMoney")));
        }

        [Fact]
        public void OnePlanIsReadWithOneBudgetLineOfItsBudgetYear()
        {
            MakeRows();
            var dal = new TrlCodeMaintain01();

            // The read is keyed by code version, plan, budget year and budget number.
            DataRow r = dal.getData_codTrlPlanCodeByKey(113, "5602", 114, 56001).Rows.Cast<DataRow>().Single();

            // A-columns come from the plan code row, B-columns from the budget line.
            Assert.Equal("5602 五六乙計畫 5600102 56002 56003 2024-03-05 5620 113 56021 40000", string.Join(" ", r["AplnTrlPlanCode"], r["AplnTrlPlanName"], r["AplnPlanCode"],
                r["AcodPrjNo"], r["AplnModifyPrjNo"], Convert.ToDateTime(r["AplnModifyDate"]).ToString("yyyy-MM-dd"), r["BbgtDepCode"], r["BbgtOutlayYear"], r["BbgtTrlAppCode"],
                Convert.ToDecimal(r["BbgtMoney"]).ToString("0")));
            Assert.Empty(dal.getData_codTrlPlanCodeByKey(113, "5602", 113, 56001).Rows.Cast<DataRow>());
            // 56005 belongs to 5602, but it was entered as 轉入 rather than on the plan screen.
            Assert.Empty(dal.getData_codTrlPlanCodeByKey(113, "5602", 113, 56005).Rows.Cast<DataRow>());
        }

        [Fact]
        public void EveryDepartmentIsListedWithItsActiveBusinessCodesOtherThan01()
        {
            Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('5610', '五六處'), ('5620', '五六室'), ('5630', '五六科')");
            Db.Exec("INSERT INTO codDepBiz (codCodeVer, dpzDepCode, dpzBizCode, dpzStopFlag) VALUES ('113', '5610', '02', '0'), ('113', '5610', '03', '0'), " +
                    "('113', '5620', '01', '0'), ('113', '5620', '04', '1'), ('112', '5630', '05', '0')");

            var rows = new TrlCodeMaintain01().getData_bgtBizCode(113).Rows.Cast<DataRow>()
                .Where(r => r["dptCode"].ToString().StartsWith("56")).Select(r => r["dptCode"] + " " + r["dptName"] + " " + (r["dpzBizCode"] == DBNull.Value ? "-" : r["dpzBizCode"]))
                .OrderBy(x => x).ToArray();

            // 5620's only active code is 01, and its code 04 is stopped. 5630's code is of version
            // 112. So each of these two is listed once with no business code.
            Assert.Equal(new[] { "5610 五六處 02", "5610 五六處 03", "5620 五六室 -", "5630 五六科 -" }, rows);
        }

        [Fact]
        public void TheNextBudgetNumberFollowsTheHighestOfTheYearAndStartsAt1()
        {
            Db.Exec("INSERT INTO bgtTrlBudget (bgtYear, bgtNo, bgtTrlPlanCode) VALUES (156, 56001, '5601'), (156, 56007, '5601')");
            var dal = new TrlCodeMaintain01();

            // The next number is one above the year's highest, 56007. A year without lines starts
            // at 1.
            Assert.Equal(56008, dal.get_MaxbgtNo(156));
            Assert.Equal(1, dal.get_MaxbgtNo(157));
        }

        [Fact]
        public void APlanCodeIsCountedInTheApprovalsAndInThePlanCodesOfAYear()
        {
            MakeRows();
            var dal = new TrlCodeMaintain01();

            Assert.Equal(2, dal.chk_have_actPlanApprovalData(113, "5601"));
            Assert.Equal(0, dal.chk_have_actPlanApprovalData(114, "5601"));
            // Counts the codTrlPlanCode rows of version 113 with that plan code.
            Assert.Equal(1, dal.chk_have_codTrlPlanCodeData(113, "5602"));
            Assert.Equal(0, dal.chk_have_codTrlPlanCodeData(113, "5699"));
        }

        [Fact]
        public void TheOverBudgetCheckTakesTheWholePlanOrOneApproval()
        {
            MakeRows();
            var dal = new TrlCodeMaintain01();

            // The whole of plan 5602 in year 113 has only the 9000 line, since the 40000 line is
            // of budget year 114. The 50000 spent exceeds it.
            Assert.Equal("出國計畫已動支 50000.00 元，超過預算 9000.00 元", dal.Get_fn_GetTrlPlanAppOverCheckBudget(113, "5602"));
            // For approval 56011, 100000 - 30000 = 70000 against 60000 spent, so there is no
            // message.
            Assert.Equal("", dal.Get_fn_GetTrlPlanAppOverCheckBudget(113, "5601", 113, 56011));
        }
    }
}
