/*
 * Checks the budget-transfer queries and updates of TrlBudgetTransfer01 on one shared set of
 * year-113 rows with 48xxx keys. A transfer is a bgtTrlBudgetSet header whose kind-4 bgtTrlBudget
 * lines carry a negative outflow and a positive inflow. The tests cover the list, single-header
 * and per-header line reads, the approval-code lists, a number reservation, virement totals, the
 * over-budget message and a plan-level check. Tests that need other rows insert their own under
 * years or tables the shared rows don't use. List assertions pass through Mine so that rows from
 * other tests are ignored.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Linq;
using DB.TrlBudgetTransfer.DAT;
using Xunit;

namespace BackEnd.CsTests
{
    [Collection("Database")]
    public class TrlBudgetTransfer01Tests
    {
        /// <summary>
        /// These are static because xUnit makes a new instance of the class for each test. The lock
        /// and the flag make MakeRows insert the rows once, however many tests call it.
        /// </summary>
        static readonly object Lock = new object();
        static bool _rowsMade;

        /// <summary>
        /// Year 113. Plans 4801 (approvals 48011 and 48012, budgets 100000 and 50000) and 4802 (approval
        /// 48021) and 4803 (approval 48031). Transfer 48001 moves 30000 from 4801/48011 to 4802/48021;
        /// transfer 48002 moves 5000 from 4803/48031 to 4802/48021. 48011 has spent 80000.
        /// </summary>
        static void MakeRows()
        {
            lock (Lock)
            {
                if (_rowsMade) return;
                _rowsMade = true;
                Db.Exec("INSERT INTO codTrlPlanCode (codCodeVer, plnTrlPlanCode, plnTrlPlanName) VALUES ('113', '4801', '甲計畫'), ('113', '4802', '乙計畫'), ('113', '4803', '丙計畫')");
                // 48012 starts with virement '999'. After Update_actPlanApproval it reads NULL,
                // because it has no transfer lines.
                Db.Exec("INSERT INTO actPlanApproval (acmYear, plnTrlAppCode, plnTrlPlanCode, plnTrlAppName, appTrlVirement) VALUES " +
                        "(113, '48011', '4801', '赴日考察', NULL), (113, '48012', '4801', '赴韓開會', '999'), (113, '48021', '4802', '赴法研習', NULL), (113, '48031', '4803', '赴美訪問', NULL)");
                Db.Exec("INSERT INTO bgtTrlBudgetSet (bgsYear, bgsNo, bgsKind, bgsTotal, bgsMemo) VALUES (113, 48001, '4', '30000', '第一次流用'), (113, 48002, '4', '5000', '第二次流用')");
                // The two kind-3 lines are original budgets with no header. The lines of header
                // 48002 carry outlay year 112.
                Db.Exec("INSERT INTO bgtTrlBudget (bgtYear, bgsNo, bgtNo, bgtOutlayYear, bgtKind, bgtTrlPlanCode, bgtTrlAppCode, bgtMoney, bgtMemo) VALUES " +
                        "(113, NULL, 48001, 113, '3', '4801', '48011', 100000, '原編'), (113, NULL, 48002, 113, '3', '4801', '48012', 50000, '原編'), " +
                        "(113, 48001, 48003, 113, '4', '4801', '48011', -30000, '流出甲'), (113, 48001, 48004, 113, '4', '4802', '48021', 30000, '流入乙'), " +
                        "(113, 48002, 48005, 112, '4', '4803', '48031', -5000, '流出丙'), (113, 48002, 48006, 112, '4', '4802', '48021', 5000, '流入乙')");
                // Version-112 names, which the reads show for header 48002 because its lines have
                // outlay year 112.
                Db.Exec("INSERT INTO codTrlPlanCode (codCodeVer, plnTrlPlanCode, plnTrlPlanName) VALUES ('112', '4803', '丙計畫112'), ('112', '4802', '乙計畫112')");
                Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmTrlAppCode, acmMoney) VALUES (113, 48001, '48011', 80000)");
            }
        }

        /// <summary>
        /// Integer division keeps headers 48000–48999, e.g. 48001 / 1000 = 48.
        /// </summary>
        static DataRow[] Mine(DataTable dt) =>
            dt.Rows.Cast<DataRow>().Where(r => Convert.ToInt32(r["AbgsNo"]) / 1000 == 48).ToArray();

        [Fact]
        public void TheTransferListShowsEachHeaderWithItsOutflowAndInflowAndFilters()
        {
            MakeRows();
            var dal = new TrlBudgetTransfer01();

            DataRow[] all = Mine(dal.getData_bgtBudgetSet(113, new Dictionary<string, string>()));

            // Headers come with the highest number first.
            Assert.Equal(new[] { 48002, 48001 }, all.Select(r => Convert.ToInt32(r["AbgsNo"])).ToArray());
            DataRow first = all[1];
            // Memo is HTML: the outflow plan and approval, then the inflow plan and approval, then
            // the header total with a thousands separator.
            Assert.Equal("[流出]甲計畫<span style=\"color:#cc7a00\">赴日考察</span><br/>[流入]乙計畫<span style=\"color:#cc7a00\">赴法研習</span><br/>"
                         + "[金額]<span style=\"color:#B00000\">30,000元</span>", first["Memo"]);
            Assert.Equal(-30000m, Convert.ToDecimal(first["Out_bgtMoney"]));
            // MemoSub joins the header's line memos, each followed by a comma.
            Assert.Equal("流出甲,流入乙,", first["MemoSub"]);
            Assert.Equal("第一次流用", first["AbgsMemo"]);
            Assert.Equal("丙計畫112", all[0]["Out_plnTrlPlanName"]);

            Func<string, string, int[]> find = (plan, app) => Mine(dal.getData_bgtBudgetSet(113,
                    new Dictionary<string, string> { { "bgtTrlPlanCode", plan }, { "bgtTrlAppCode", app } }))
                .Select(r => Convert.ToInt32(r["AbgsNo"])).ToArray();
            // The partial plan code '480' still matches, so the plan filter is not an exact match.
            Assert.Equal(new[] { 48001 }, find("480", "48011"));
            Assert.Equal(new[] { 48002 }, find("4803", ""));
            // 4802/48021 is the inflow side of both headers, so either side of a transfer can
            // match.
            Assert.Equal(new[] { 48002, 48001 }, find("4802", "48021"));
            // 4801 and 48021 sit on different lines of 48001, so both values must match within one
            // line.
            Assert.Empty(find("4801", "48021"));
            // A null dictionary is read like an empty one.
            Assert.Equal(2, Mine(dal.getData_bgtBudgetSet(113, null)).Length);
        }

        [Fact]
        public void OneTransferIsReadWithTheCodesOfBothSides()
        {
            MakeRows();
            var dal = new TrlBudgetTransfer01();

            DataRow r = dal.getData_bgtBudgetSet_M(113, 48002).Rows.Cast<DataRow>().Single();

            // Both sides use the lines' outlay year 112 and that year's plan names.
            Assert.Equal("112 4803 丙計畫112 48031 赴美訪問 -5000", string.Join(" ", r["Out_bgtOutlayYear"], r["Out_plnTrlPlanCode"], r["Out_plnTrlPlanName"],
                r["Out_plnTrlAppCode"], r["Out_plnTrlAppName"], Convert.ToDecimal(r["Out_bgtMoney"]).ToString("0")));
            Assert.Equal("112 4802 乙計畫112 48021 赴法研習 5000", string.Join(" ", r["In_bgtOutlayYear"], r["In_plnTrlPlanCode"], r["In_plnTrlPlanName"],
                r["In_plnTrlAppCode"], r["In_plnTrlAppName"], Convert.ToDecimal(r["In_bgtMoney"]).ToString("0")));
            // Here Memo is the plain joined line memos, like MemoSub in the list.
            Assert.Equal("流出丙,流入乙,", r["Memo"]);
            Assert.Empty(dal.getData_bgtBudgetSet_M(113, 48999).Rows.Cast<DataRow>());
        }

        [Fact]
        public void TheTransferLinesOfAHeaderAreReadFromEitherBudgetTable()
        {
            MakeRows();
            Db.Exec("INSERT INTO bgtBudget (bgtYear, bgsNo, bgtNo, bgtKind, bgtPlanCode, bgtMoney) VALUES (113, 48001, 48001, '4', '4801', -700), (113, 48001, 48002, '3', '4801', 900)");
            var dal = new TrlBudgetTransfer01();

            // Only the two lines of header 48001 come back. The header-less kind-3 original of
            // 4801/48011 does not.
            Assert.Equal(new[] { "4801=-30000", "4802=30000" }, dal.getData_bgtTrlBudgetBySet(113, 48001).Rows.Cast<DataRow>()
                .Select(r => r["bgtTrlPlanCode"] + "=" + Convert.ToDecimal(r["bgtMoney"]).ToString("0")).OrderBy(x => x).ToArray());
            // From bgtBudget only the kind-4 row comes back, even though both rows name header
            // 48001.
            Assert.Equal(new[] { "4801=-700" }, dal.getData_bgtBudgetBySet(113, 48001).Rows.Cast<DataRow>()
                .Select(r => r["bgtPlanCode"] + "=" + Convert.ToDecimal(r["bgtMoney"]).ToString("0")).ToArray());
        }

        [Fact]
        public void TheApprovalCodesOfAPlanOrOfAllPlansAreListed()
        {
            MakeRows();
            var dal = new TrlBudgetTransfer01();
            Func<string, string[]> items = plan => dal.get_TrlAppCode_ByPlanCode(113, plan).Rows.Cast<DataRow>()
                .Where(r => r["Ivalue"].ToString().StartsWith("480")).Select(r => r["Ivalue"] + "=" + r["IText"]).OrderBy(x => x).ToArray();

            // IText is the code in 【】 followed by the approval name.
            Assert.Equal(new[] { "48011=【48011】 赴日考察", "48012=【48012】 赴韓開會" }, items("4801"));
            // An empty plan code lists the approvals of every plan.
            Assert.Equal(new[] { "48011", "48012", "48021", "48031" }, items("").Select(x => x.Substring(0, 5)).ToArray());
        }

        [Fact]
        public void ABlockOfNumbersIsReservedAndTheNextCallStartsAfterIt()
        {
            Db.Exec("INSERT INTO bgtTrlBudgetSet (bgsYear, bgsNo) VALUES (148, 48001)");
            string conn = ConfigurationManager.ConnectionStrings["SqlDbConnStr"].ConnectionString;
            var dal = new TrlBudgetTransfer01();

            // With 48001 as the highest number, reserving 3 returns 48002, the first of
            // 48002–48004. The next call then starts at 48005.
            Assert.Equal(48002, dal.getSystemNo("bgtTrlBudgetSet", "bgsYear", "bgsNo", 3, 148, conn));
            Assert.Equal(48005, dal.getSystemNo("bgtTrlBudgetSet", "bgsYear", "bgsNo", 1, 148, conn));
        }

        [Fact]
        public void TheVirementOfEachApprovalIsTheSumOfItsTransferLines()
        {
            MakeRows();

            new TrlBudgetTransfer01().Update_actPlanApproval(113, new List<int> { 48011, 48021, 48012 });

            Func<string, object> virement = app => Db.Value("SELECT appTrlVirement FROM actPlanApproval WHERE acmYear = 113 AND plnTrlAppCode = @p0", app);
            // 48011 has one line of -30000, and 48021 sums the inflows of both headers, 30000 +
            // 5000. 48012 has no lines, so its '999' becomes NULL.
            Assert.Equal(-30000m, Convert.ToDecimal(virement("48011")));
            Assert.Equal(35000m, Convert.ToDecimal(virement("48021")));
            Assert.Equal(DBNull.Value, virement("48012"));
        }

        [Fact]
        public void TheOverBudgetCheckLooksAtOneApprovalOrTheWholePlan()
        {
            MakeRows();
            var dal = new TrlBudgetTransfer01();

            // For approval 48011, the budget is 100000 - 30000 transferred out = 70000, and the
            // 80000 spent exceeds it.
            Assert.Equal("出國計畫已動支 80000.00 元，超過預算 70000.00 元", dal.Get_fn_GetTrlPlanAppOverCheckBudget(113, "4801", 113, 48011));
            // Approval 0 checks all of plan 4801: 100000 + 50000 - 30000 = 120000 against 80000
            // spent, so there is no message.
            Assert.Equal("", dal.Get_fn_GetTrlPlanAppOverCheckBudget(113, "4801", 113, 0));
        }

        [Fact]
        public void ATransferStaysInOneLevel3PlanOnlyWhenBothCodesShareIt()
        {
            Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('113', '48001', 3, '甲'), ('113', '48002', 3, '乙'), ('113', '4800101', 5, '甲一')");
            var dal = new TrlBudgetTransfer01();

            // Both codes start with the level-3 code 48001, so the check is true. In the next line
            // the codes start with 48001 and 48002. In the last line, 48003 has no level-3 row.
            Assert.True(dal.Check_TransferByPlanCode(113, "4800101", "4800102"));
            Assert.False(dal.Check_TransferByPlanCode(113, "4800101", "4800201"));
            Assert.False(dal.Check_TransferByPlanCode(113, "4800301", "4800302"));
        }
    }
}
