/*
 * Checks several fund grant reports against one fixed set of grants, payments, estimates and
 * general cases. Each test first calls MakeRows, which inserts that data once per process under a
 * shared lock and flag. The test then builds a report object and calls its SelectData with a year,
 * a period or a search dictionary. From the returned table it picks only its own rows through
 * Rows, keyed on a plan or case-number column, so other data in the database is ignored. Amounts
 * are compared as decimals through Dec or as trimmed strings through Amt, and each expected value
 * is a sum traced from the rows MakeRows inserts.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using DB.cysalinReportsF.DAT;
using Xunit;

namespace BackEnd.CsTests
{
    /// <summary>
    /// The fund's grant reports of part 037 (Report07 ... Report16), on four grants of year 113 under
    /// the plans Q71 (business) / Q7101 (work) / Q710102 (branch):
    /// Q37001 a subsidy of 100000 (contract 90000) to 臺北市政府 (outlay 721, a local government, role
    /// B, taken into its budget); Q37002 a donation of 50000 to 青年協會 (outlay 722); Q37003 a
    /// commission of 200000 to 研究社 (outlay 281); Q37004 a donation of 30000 to 青年協會 (722) whose
    /// inspection is audited. Their money movements (passed, with vouchers) are listed in MakeRows.
    /// </summary>
    [Collection("Database")]
    public class Report07Tests
    {
        /// <summary>
        /// Used together with _rowsMade so that only the first caller inserts the rows, even if
        /// tests in this class run on different threads.
        /// </summary>
        static readonly object Lock = new object();
        /// <summary>
        /// Static, so it stays set for the life of the process; every later test reuses the rows
        /// the first one inserted.
        /// </summary>
        static bool _rowsMade;

        /// <summary>
        /// Inserts one passed grant under branch plan Q710102 as five linked rows: apply, apply
        /// detail, decision, decision detail and, through payee, the receiving body. Every row uses
        /// year 113 with sequence and decision numbers of 1, so the Pay, Estimate, receipt and
        /// inspection rows can join to it on those fixed keys.
        /// </summary>
        static void Grant(int applyNo, string name, int payee, string outlay, decimal money, decimal? contract, string inspect)
        {
            // The word number is "Q" plus applyNo, for example Q37002. The tests later find their
            // cases by this value in columns such as 動支編號 or cysalinApplyWordNum.
            Db.Exec("INSERT INTO cysalinApply (cysalinYear, cysalinApplyNo, cysalinApplyWordNum, cysalinPlanCode, cysalinBgtYear, cysalinTrustSubsidyName, cysalinMarkUserNo) VALUES (113, @p0, @p1, 'Q710102', 113, @p2, 'U37')", applyNo, "Q" + applyNo, name);
            Db.Exec("INSERT INTO cysalinApplyDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinPlanCode, cysalinOutlayYear, cysalinBgtYear) VALUES (113, @p0, 1, 'Q710102', 113, 113)", applyNo);
            // The decision is marked passed ('1') and dated 2024-01-15, which is before every
            // period the tests query.
            Db.Exec("INSERT INTO cysalinDecide (cysalinYear, cysalinApplyNo, cysalinDecideNo, cysalinPassFlag, cysalinDecideDate, cysalinWorkUnitNo, cysalinWorkUserNo) VALUES (113, @p0, 1, '1', @p1, 'Q37', 'U37')", applyNo, new DateTime(2024, 1, 15));
            // A null contract is stored as is for the donations. The test of Report08 expects
            // Q37001's budget column to be 90000, its contract money, rather than its money of
            // 100000.
            Db.Exec("INSERT INTO cysalinDecideDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, briraViaNo, cysalinOutlayYear, cysalinBgtYear, cysalinOutlayCode, cysalinPlanCode, cysalinMoney, cysalinContractMoney, cysalinHostName, cysalinCaseKind, inspect) " +
                    "VALUES (113, @p0, 1, 1, 1, @p1, 113, 113, @p2, 'Q710102', @p3, @p4, N'林教授', '1', @p5)", applyNo, payee, outlay, money, contract, inspect);
        }

        /// <summary>
        /// Inserts a passed payment whose voucher number and pass date sit on the detail row. The
        /// mark date is also written as the pass time, and Report08 can count the payment on either
        /// date.
        /// </summary>
        static void Pay(int applyNo, int payNo, DateTime mark, decimal money, decimal estimate, decimal pre, int exchNo, DateTime exchPass)
        {
            Db.Exec("INSERT INTO cysalinPay (cysalinYear, cysalinApplyNo, cysalinDecideNo, cysalinPayYear, cysalinPayNo, cysalinPassFlag, cysalinMarkDate, cysalinPassDTime) VALUES (113, @p0, 1, 113, @p1, '1', @p2, @p2)", applyNo, payNo, mark);
            // The cash column is derived as money - estimate - pre. Pay 2 of Q37001 gives 20000 -
            // 20000 - 0 = 0, because it only settles the estimate. Pay 3 of Q37002 gives 30000 - 0
            // - 5000 = 25000.
            Db.Exec("INSERT INTO cysalinPayDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinPayYear, cysalinPayNo, cysalinMoney, cysalinEstimateMoney, cysalinPreMoney, cysalinCash, cysalinExchNo, cysalinExchPassDate) " +
                    "VALUES (113, @p0, 1, 1, 1, 113, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", applyNo, payNo, money, estimate, pre, money - estimate - pre, exchNo, exchPass);
        }

        /// <summary>
        /// Inserts a passed estimate of a grant; type "0" is used for the mid-year estimates and
        /// "1" for the year-end ones.
        /// </summary>
        static void Estimate(int applyNo, int no, string type, DateTime date, decimal money, int exchNo, DateTime exchPass)
        {
            // The estimate date doubles as the pass time, while the voucher pass date is a
            // separate argument.
            Db.Exec("INSERT INTO cysalinEstimate (cysalinYear, cysalinEstimateNo, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinEstimateType, cysalinEstimateDate, cysalinPassDTime, cysalinEstimateMoney, cysalinPassFlag, cysalinExchNo, cysalinExchPassDate) " +
                    "VALUES (113, @p0, @p1, 1, 1, 1, @p2, @p3, @p3, @p4, '1', @p5, @p6)", no, applyNo, type, date, money, exchNo, exchPass);
        }

        /// <summary>
        /// Q37001: pay 1 (marked 03/28, voucher 301 passed 04/02) 60000 cash; estimate 1 (mid-year,
        /// 06/20, voucher 501 passed 06/28) 20000; pay 2 (07/05, voucher 302 passed 07/08) 20000 that
        /// offsets the estimate; 5000 refunded on pay 1 (04/10, passed 04/12).
        /// Q37002: prepayment 8000 (04/01, passed 04/03); estimate 2 (mid-year, 06/25, passed 06/28)
        /// 10000, of which 2000 written back as overestimated (09/05, passed 09/06); pay 3 (08/10,
        /// voucher 303 passed 08/15) 30000, 5000 of it offsetting the prepayment; 1000 refunded on pay 3
        /// (09/10, passed 09/12) and 1000 of the prepayment (10/01, passed 10/02); estimate 3 (year
        /// end, 12/20, passed 12/25) 4000; co-funded by 教育部 and 文化部 (other 5000, self 3000).
        /// Q37003: pay 4 (05/10, voucher 304 passed 05/15) 100000; estimate 4 (year end, 12/20,
        /// voucher 505 passed 12/26) 50000; contract 180000 signed 02/01, planned 02/05 - 11/30.
        /// Q37004: pay 5 (05/20, voucher 305 passed 05/22) 30000.
        /// General case 113/37001 (Q37G1): estimate 7000 (mid-year, 05/10, voucher 601 passed 05/12),
        /// 5000 paid against it, 1000 overestimated; case 114/37002 (Q37G2): estimate 3000 made at
        /// the end of 113 (12/28, passed 12/30) for 114.
        /// </summary>
        static void MakeRows()
        {
            // Tests in the "Database" collection run one at a time under xUnit, but the lock still
            // keeps a second caller from starting the inserts twice.
            lock (Lock)
            {
                if (_rowsMade) return;
                // The flag is set before any insert. If an insert throws, later tests do not
                // retry; they run against whatever rows were already written.
                _rowsMade = true;
                Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName, plnAliasNo) VALUES ('113', 'Q71', 2, N'青年發展', 'Q1'), ('113', 'Q7101', 3, N'青年培力', 'A1'), ('113', 'Q710102', 4, N'社區參與', 'B2')");
                // Outlay codes are inserted only when version 113 does not already have them, so
                // an existing name for the same code is kept.
                foreach (var o in new[] { new[] { "721", "對地方政府之補助" }, new[] { "722", "對國內團體之捐助" }, new[] { "281", "委辦費" }, new[] { "02Q1", "業務費" } })
                    Db.Exec("IF NOT EXISTS (SELECT 1 FROM codOutlayCode WHERE codCodeVer = '113' AND oulOutlayCode = @p0) INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('113', @p0, @p1)", o[0], o[1]);
                Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('Q37', N'青年組')");
                Db.Exec("INSERT INTO cysalinCity (cysalinCityID, cysalinCityName) VALUES ('Q37', N'臺北市')");
                // Three payees are created: 37001 with role B, 37002 and 37004 with role C. Grant
                // Q37003 pays 37004, and both donations pay 37002.
                Db.Exec("INSERT INTO briraVia (briraViaNo, briraViaName, briraViaKind, briraViaRoleNo, cysalinCityID) VALUES (37001, N'臺北市政府', '1', 'B', 'Q37'), (37002, N'青年協會', '1', 'C', 'Q37'), (37004, N'研究社', '1', 'C', 'Q37')");
                Grant(37001, "地方創生補助", 37001, "721", 100000, 90000, "2");
                Grant(37002, "青年志工捐助", 37002, "722", 50000, null, "1");
                Grant(37003, "青年政策研究", 37004, "281", 200000, 180000, "1");
                Grant(37004, "志工訓練捐助", 37002, "722", 30000, null, "1");
                // Only Q37004 gets an inspection row, with audit flag '1'. This is what moves it
                // from the "1" lists to the "2" lists of Report07 and Report07F.
                Db.Exec("INSERT INTO cysalinInspect (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinAuditFlag) VALUES (113, 37004, 1, 1, 1, '1')");

                Pay(37001, 37001, new DateTime(2024, 3, 28), 60000, 0, 0, 301, new DateTime(2024, 4, 2));
                Estimate(37001, 37001, "0", new DateTime(2024, 6, 20), 20000, 501, new DateTime(2024, 6, 28));
                Pay(37001, 37002, new DateTime(2024, 7, 5), 20000, 20000, 0, 302, new DateTime(2024, 7, 8));
                // A refund of 5000 against pay 1 of Q37001, received 04/10 and passed 04/12. It
                // lowers Report08's executed amount and is Report15's returned amount for this
                // grant.
                Db.Exec("INSERT INTO cysalinReceipt (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinPayYear, cysalinPayNo, cysalinReceiveDate, cysalinReceiveMoney, cysalinExchPassDate) VALUES (113, 37001, 1, 1, 1, 113, 37001, @p0, 5000, @p1)", new DateTime(2024, 4, 10), new DateTime(2024, 4, 12));

                // Prepayment 37001 of Q37002 has header and detail rows. Its 8000 is what Report13
                // shows as prepaid at mid-year.
                Db.Exec("INSERT INTO cysalinPrePay (cysalinYear, cysalinApplyNo, cysalinDecideNo, cysalinPrePayYear, cysalinPrePayNo, cysalinPassFlag, cysalinMarkDate) VALUES (113, 37002, 1, 113, 37001, '1', @p0)", new DateTime(2024, 4, 1));
                Db.Exec("INSERT INTO cysalinPrePayDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinPrePayYear, cysalinPrePayNo, cysalinMoney, cysalinExchNo, cysalinExchPassDate) VALUES (113, 37002, 1, 1, 1, 113, 37001, 8000, 401, @p0)", new DateTime(2024, 4, 3));
                Estimate(37002, 37002, "0", new DateTime(2024, 6, 25), 10000, 502, new DateTime(2024, 6, 28));
                // Writes 2000 of estimate 37002 back as overestimated, passed 09/06. That falls
                // inside the July–September quarter of Report09.
                Db.Exec("INSERT INTO cysalinEstiOverAgainst (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinEstimateNo, cysalinEstiOverAgainstDate, cysalinEstiOverAgainstMoney, cysalinExchPassDate, cysalinPassFlag) VALUES (113, 37002, 1, 1, 1, 37002, @p0, 2000, @p1, '1')", new DateTime(2024, 9, 5), new DateTime(2024, 9, 6));
                Pay(37002, 37003, new DateTime(2024, 8, 10), 30000, 0, 5000, 303, new DateTime(2024, 8, 15));
                Db.Exec("INSERT INTO cysalinReceipt (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinPayYear, cysalinPayNo, cysalinReceiveDate, cysalinReceiveMoney, cysalinExchPassDate) VALUES (113, 37002, 1, 1, 1, 113, 37003, @p0, 1000, @p1)", new DateTime(2024, 9, 10), new DateTime(2024, 9, 12));
                // This receipt is keyed on the prepayment's year and number instead of a
                // payment's. It returns 1000 of the prepayment, leaving 8000 - 5000 - 1000 = 2000
                // prepaid at year end.
                Db.Exec("INSERT INTO cysalinReceipt (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinPrePayYear, cysalinPrePayNo, cysalinReceiveDate, cysalinReceiveMoney, cysalinExchPassDate) VALUES (113, 37002, 1, 1, 1, 113, 37001, @p0, 1000, @p1)", new DateTime(2024, 10, 1), new DateTime(2024, 10, 2));
                Estimate(37002, 37003, "1", new DateTime(2024, 12, 20), 4000, 503, new DateTime(2024, 12, 25));
                // The other and self amounts are stored as the strings '5000' and '3000'. Report09
                // is expected to return them as the numbers 5000 and 3000.
                Db.Exec("INSERT INTO cysalinRptInputDataM (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinOtherNumTot, cysalinSelfNum) VALUES (113, 37002, 1, 1, 1, '5000', '3000')");
                // Two co-funding bodies for the same grant key. Report09 is expected to join them
                // with a comma in one column.
                Db.Exec("INSERT INTO cysalinRptInputDataDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinShareOrgName) VALUES (113, 37002, 1, 1, 1, N'教育部'), (113, 37002, 1, 1, 1, N'文化部')");

                Pay(37003, 37004, new DateTime(2024, 5, 10), 100000, 0, 0, 304, new DateTime(2024, 5, 15));
                Estimate(37003, 37004, "1", new DateTime(2024, 12, 20), 50000, 505, new DateTime(2024, 12, 26));
                // ContractDate and PlanBDate both take 02/01, and ContractEDate and PlanEDate both
                // take 11/30, while ContractBDate takes 02/05. Report12 shows 113/02/05 as the
                // planned completion and 02/01–11/30 as the execution period.
                Db.Exec("INSERT INTO tsbficEntrustPara (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, ContractDate, ContractMoney, ContractBDate, ContractEDate, PlanBDate, PlanEDate) VALUES (113, 37003, 1, 1, 1, @p0, 180000, @p1, @p2, @p0, @p2)",
                        new DateTime(2024, 2, 1), new DateTime(2024, 2, 5), new DateTime(2024, 11, 30));

                Pay(37004, 37005, new DateTime(2024, 5, 20), 30000, 0, 0, 305, new DateTime(2024, 5, 22));

                // Two general cases outside the grant tables. Q37G1 belongs to year 113, and Q37G2
                // to year 114, although its estimate is dated within 2024.
                Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo, acmPayName, acmMemo) VALUES (113, 37001, 'Q37G1', 'Q37', N'文具行', N'年中估列'), (114, 37002, 'Q37G2', 'Q37', N'印刷行', N'年底估列')");
                // Q37G1's estimate of 7000 has 5000 offset and 1000 overestimated, which Report14
                // is expected to turn into a balance of 1000. Q37G2 has nothing offset.
                Db.Exec("INSERT INTO actEstimate (acmYear, acmNo, aceNo, aceEstimateType, aceEstimateDate, aceExchNo, aceExchPassDate, acePlanCode, aceOutlayYear, aceOutlayCode, aceEstimateMoney, aceAbateMoney, aceOverMoney, acePassFlag) " +
                        "VALUES (113, 37001, 1, '0', @p0, 601, @p1, 'Q710102', 113, '02Q1', 7000, 5000, 1000, '1'), (114, 37002, 1, '0', @p2, 602, @p3, 'Q710102', 113, '02Q1', 3000, 0, 0, '1')",
                        new DateTime(2024, 5, 10), new DateTime(2024, 5, 12), new DateTime(2024, 12, 28), new DateTime(2024, 12, 30));
            }
        }

        /// <summary>
        /// Keeps the table's order and matches a cell by its string form. Adding "" turns a DBNull
        /// cell into an empty string, so a value of "" selects rows whose cell is empty or null.
        /// </summary>
        static DataRow[] Rows(DataTable dt, string column, params string[] values) =>
            dt.Rows.Cast<DataRow>().Where(r => values.Contains(r[column] + "")).ToArray();

        static decimal Dec(object v) => Convert.ToDecimal(v);

        /// <summary>
        /// The "0.##" format with the invariant culture drops trailing zero decimals, so 100000.00
        /// becomes "100000" and the expected strings carry no scale.
        /// </summary>
        static string Amt(object v) => Convert.ToDecimal(v).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture);

        [Fact]
        public void TheGrantListByWorkPlanSplitsGrantsByTheirAuditedInspection()
        {
            MakeRows();
            var report = new Report07();
            string plan = "A1\r\n青年培力";

            // Argument "1" is expected to return the three grants without an audited inspection
            // row, headed by a plan subtotal row with empty name and payee: 100000 + 50000 +
            // 200000 = 350000.
            DataRow[] open = Rows(report.SelectData(113, "1"), "工作計畫名稱及編號", plan);
            Assert.Equal(new[] { "||350000", "地方創生補助|臺北市政府|100000", "青年志工捐助|青年協會|50000", "青年政策研究|研究社|200000" },
                open.Select(r => r["補助委辦計畫名稱"] + "|" + r["受補助或代辦機關名稱"] + "|" + Amt(r["補助計畫委辦費金額"])).ToArray());

            // Argument "2" is expected to return only Q37004, the one grant with an audited
            // inspection, under its own subtotal of 30000.
            DataRow[] audited = Rows(report.SelectData(113, "2"), "工作計畫名稱及編號", plan);
            Assert.Equal(new[] { "||30000", "志工訓練捐助|青年協會|30000" },
                audited.Select(r => r["補助委辦計畫名稱"] + "|" + r["受補助或代辦機關名稱"] + "|" + Amt(r["補助計畫委辦費金額"])).ToArray());
        }

        [Fact]
        public void TheKeptVoucherDetailListsSubsidiesAndCommissionsByPlanLevels()
        {
            MakeRows();
            var report = new Report07F();

            // Rows are expected to be grouped first as subsidy (A) or commission (B) and then by
            // five plan levels. Each level carries its sum: for A, 721's 100000 plus 722's 50000
            // gives 150000 at levels 1 to 3.
            DataRow[] rows = Rows(report.SelectData(new Dictionary<string, string>(), 113, "1"), "業務計畫名稱", "一、青年發展");
            Assert.Equal(new[]
            {
                "A補助|A一1|||||150000", "A補助|A一2|(一)青年培力||||150000", "A補助|A一3|(一)青年培力|2.社區參與|||150000",
                "A補助|A一4|(一)青年培力|2.社區參與|721||100000", "A補助|A一5|(一)青年培力|2.社區參與|721|臺北市政府|100000",
                "A補助|A一4|(一)青年培力|2.社區參與|722||50000", "A補助|A一5|(一)青年培力|2.社區參與|722|青年協會|50000",
                "B委辦|A一1|||||200000", "B委辦|A一2|(一)青年培力||||200000", "B委辦|A一3|(一)青年培力|2.社區參與|||200000",
                "B委辦|A一4|(一)青年培力|2.社區參與|281||200000", "B委辦|A一5|(一)青年培力|2.社區參與|281|研究社|200000",
            }, rows.Select(r => r["區分"] + "|" + r["層"] + "|" + r["工作計畫名稱"] + "|" + r["分支計畫名稱"] + "|" + (r["用途別"] + "").Substring(0, Math.Min(3, (r["用途別"] + "").Length))
                                  + "|" + r["受補助機關名稱"] + "|" + Amt(r["補助計畫金額"])).ToArray());

            // Passing null instead of a dictionary is expected to work as well. With "2" only
            // Q37004's 30000 appears at each of the five levels, and its name is on the
            // fifth-level row.
            DataRow[] audited = Rows(report.SelectData(null, 113, "2"), "業務計畫名稱", "一、青年發展");
            Assert.Equal(new[] { "A一1|30000", "A一2|30000", "A一3|30000", "A一4|30000", "A一5|30000" }, audited.Select(r => r["層"] + "|" + Amt(r["補助計畫金額"])).ToArray());
            Assert.Equal("志工訓練捐助", audited[4]["補助計畫名稱"]);
        }

        [Fact]
        public void TheLocalGovernmentReportSumsWhatTheSubsidyExecutedInThePeriod()
        {
            MakeRows();
            var report = new Report08();

            // ReportType "2" with the period from 01/01 to 09/30 takes in pay 1, pay 2, the 5000
            // refund and the estimate, all passed by 07/08, and folds them into a single row for
            // the branch plan.
            DataRow row = Rows(report.SelectData(new Dictionary<string, string> { { "ReportType", "2" } }, 113, new DateTime(2024, 1, 1), new DateTime(2024, 9, 30)), "plnPlanCode", "Q710102").Single();
            Assert.Equal("青年發展|社區參與|721|臺北市", row["業務計畫"] + "|" + row["分支計畫"] + "|" + row["用途別代碼"] + "|" + row["縣市別"]);
            // 60000 + 20000 paid (20000 of it on the estimate) - 5000 refunded + 20000 estimated.
            Assert.Equal(new[] { 90000m, 75000m, 75000m, 0m, 75000m, 0m },
                new[] { "預算數", "實支數", "受補助機關累計執行數", "暫付數", "納入預算", "代收代付" }.Select(c => Dec(row[c])).ToArray());

            // The city list is expected to include the city row inserted by MakeRows.
            Assert.Contains(report.SelectCityData().Rows.Cast<DataRow>(), r => r["cysalinCityID"] + "" == "Q37" && r["cysalinCityName"] + "" == "臺北市");
        }

        [Fact]
        public void TheLocalGovernmentReportCountsPaymentsOnTheirMarkDateOrOnTheirVoucherDate()
        {
            MakeRows();
            var report = new Report08();
            // The report type selects the date: "1" counts a payment on its mark date, "2" on its
            // voucher pass date. The first quarter ends 03/31.
            Func<string, DataRow[]> q1 = type => Rows(report.SelectData(new Dictionary<string, string> { { "ReportType", type } }, 113, new DateTime(2024, 1, 1), new DateTime(2024, 3, 31)), "plnPlanCode", "Q710102");

            // Pay 1 was marked on 03/28 but its voucher passed on 04/02.
            Assert.Equal(60000m, Dec(q1("1").Single()["實支數"]));
            // No row at all is returned for the plan, not even a zero row, when nothing falls in
            // the period.
            Assert.Empty(q1("2"));
        }

        [Fact]
        public void TheQuarterlyDonationReportGivesTheQuarterAndTheYearToDate()
        {
            MakeRows();
            var report = new Report09();

            // Months 7 to 9 form season 3. The total 58000 is 50000 approved + 5000 other + 3000
            // self. The to-date 37000 adds the 10000 mid-year estimate of 06/28 to the quarter's
            // 27000.
            DataRow row = Rows(report.SelectData(113, 7, 9, 3, 2), "cysalinApplyWordNum", "Q37002").Single();
            Assert.Equal("青年發展\r\n社區參與|青年志工捐助|青年協會", row["基金捐助計畫或項目名稱"] + "|" + row["捐助事項或用途"] + "|" + row["捐助對象"]);
            // The names are sorted before comparing, so the order in which the report joins them
            // does not matter.
            Assert.Equal(new[] { "教育部", "文化部" }, (row["計畫案分攤捐助款機關名稱"] + "").Split(',').OrderBy(x => x, StringComparer.Ordinal).ToArray());
            // Quarter: 30000 paid - 1000 refunded - 2000 overestimated; to date also the 10000 estimate.
            Assert.Equal(new[] { 50000m, 50000m, 5000m, 3000m, 58000m, 27000m, 37000m },
                new[] { "預算數", "本基金核定捐助數", "計畫案他機關捐助數", "計畫案團體自付數", "合計", "本季", "截至本季累計撥款數" }.Select(c => Dec(row[c])).ToArray());

            Assert.Equal(new[] { "教育部", "文化部" }, report.SelectShareOrgNameData(113, 37002, 1, 1, 1).Rows.Cast<DataRow>().Select(r => r["cysalinShareOrgName"] + "").OrderBy(x => x, StringComparer.Ordinal).ToArray());
        }

        [Fact]
        public void OnlyTheLastSeasonCountsTheYearEndEstimates()
        {
            MakeRows();
            var report = new Report09();
            // The same months 10 to 12 are queried with different season arguments. Only season 4
            // is expected to take in the year-end estimate.
            Func<int, DataRow> q4 = season => Rows(report.SelectData(113, 10, 12, season, 2), "cysalinApplyWordNum", "Q37002").Single();

            // The year-end estimate of 4000 (passed 12/25) is the quarter's only movement.
            Assert.Equal(4000m, Dec(q4(4)["本季"]));
            // The to-date sum is 37000 from the third quarter plus the 4000 year-end estimate.
            Assert.Equal(41000m, Dec(q4(4)["截至本季累計撥款數"]));
            Assert.Equal(0m, Dec(q4(1)["本季"]));
            // With season 1 the year-end estimate is left out, so the to-date sum stays at 37000.
            Assert.Equal(37000m, Dec(q4(1)["截至本季累計撥款數"]));
        }

        [Fact]
        public void TheCommissionedPlanListGivesEachCaseWithItsPlanSubtotals()
        {
            MakeRows();
            // The rows from the plan line "青年發展" onward are taken: three plan-level subtotals and
            // then the case row of Q37003. The 150000 on each is pay 4's 100000 plus estimate 4's
            // 50000.
            DataRow[] rows = new Report12().SelectData(new Dictionary<string, string> { { "cysalinIsAudit", "0" } }, 113).Rows.Cast<DataRow>()
                .SkipWhile(r => r["計畫名稱"] + "" != "青年發展").Take(4).ToArray();

            Assert.Equal(new[] { "青年發展", "青年培力", "2.社區參與", "" }, rows.Select(r => r["計畫名稱"] + "").ToArray());
            Assert.All(rows, r => Assert.Equal(150000m, Dec(r["金額"])));
            DataRow c = rows[3];
            Assert.Equal("Q37003|青年組|研究社|青年政策研究|281委辦費|林教授|臺北市", string.Join("|", new[] { "動支編號", "組室別", "接受委託單位或個人名稱", "委託辦理事項", "用途別", "主持人", "縣市別" }.Select(x => c[x] + "")));
            Assert.Equal(180000m, Dec(c["合約金額"]));
            // Dates are expected in year-113 form (2024 minus 1911). The voucher dates and numbers
            // of pay 4 and estimate 4 are joined line by line in matching order.
            Assert.Equal("113/05/15\r\n113/12/26|304\r\n505", c["傳票日期"] + "|" + c["傳票號碼"]);
            Assert.Equal("113/02/01|113/02/05|113/11/30|1130201\r\n1131130", c["訂約日期"] + "|" + c["完成時間_預訂"] + "|" + c["完成時間_實際"] + "|" + c["計畫執行期間"]);
        }

        [Fact]
        public void TheAccruedAndPrepaidDetailShowsWhatIsOpenAtMidYearOrYearEnd()
        {
            MakeRows();
            var report = new Report13();
            // Only the four grant cases are kept from each table. Each is reduced to its case
            // number, its accrued amount, its prepaid amount and their total.
            Func<DataTable, string[]> open = dt => Rows(dt, "動支編號", "Q37001", "Q37002", "Q37003", "Q37004")
                .Select(r => r["動支編號"] + "|" + Amt(r["應付未付費用"]) + "|" + Amt(r["預付費用"]) + "|" + Amt(r["合計"])).ToArray();

            DataTable mid = report.SelectData(null, 113, "0", 2);
            // At mid-year only type "0" estimates count. Q37003's year-end estimate and the fully
            // paid Q37004 do not appear.
            Assert.Equal(new[] { "Q37001|20000|0|20000", "Q37002|10000|8000|18000" }, open(mid));
            DataRow first = Rows(mid, "動支編號", "Q37001").Single();
            Assert.Equal("青年發展\r\n青年培力\r\n2.社區參與|臺北市政府|721對地方政府之補助", first["子計畫名稱"] + "|" + first["債權人或支付對象"] + "|" + first["用途別科目"]);
            // The running number of Q37001 is expected to come before that of Q37002, in line with
            // the order of the rows.
            Assert.True(Convert.ToInt64(first["編號"]) < Convert.ToInt64(Rows(mid, "動支編號", "Q37002").Single()["編號"]));

            // At the year end the mid-year estimate of Q37001 is paid; Q37003 (outlay 281, sorted first)
            // has its year-end estimate; Q37002 has 14000 - 2000 estimated and 8000 - 5000 - 1000 prepaid.
            Assert.Equal(new[] { "Q37003|50000|0|50000", "Q37002|12000|2000|14000" }, open(report.SelectData(null, 113, "1", 2)));
        }

        [Fact]
        public void TheEstimateOffsetReportWorksOutTheBalancesOfGrantAndGeneralEstimates()
        {
            MakeRows();
            var report = new Report14();

            // Month 12 with type "0" covers the whole year. Grant cases and general cases are
            // expected in the same table.
            DataTable dt = report.SelectData(null, 113, "0", 12, 2);
            DataRow g = Rows(dt, "動支編號", "Q37002").Single();
            // The remaining balance is 10000 estimated - 25000 cash spent - 2000 overestimated =
            // -17000. The 25000 is pay 3's cash after its 5000 prepayment offset, and the prepaid
            // balance of 2000 is 8000 - 5000 - 1000.
            Assert.Equal(new[] { 10000m, 3000m, 5000m, 1000m, 2000m, 7000m, 25000m, 2000m, -17000m, 25000m },
                new[] { "估列應付費用金額", "預付費用金額", "預付費用沖銷金額", "預付費用賸餘款繳回", "預付費用沖銷情形_餘額", "應付未付金額", "支出金額", "應付費用高估", "應付未付沖銷情形_餘額", "估列應付費用餘額" }
                    .Select(c => Dec(g[c])).ToArray());
            Assert.Equal("113/08/15|303|青年組|青年協會|青年志工捐助", g["傳票日期"] + "|" + g["傳票號碼"] + "|" + g["組室別"] + "|" + g["債權人或支付對象"] + "|" + g["摘要"]);

            DataRow general = Rows(dt, "動支編號", "Q37G1").Single();
            // For the general case, the balance is 7000 - 5000 offset - 1000 overestimated = 1000.
            // The closing estimate is 7000 less the 1000 overestimated, which gives 6000.
            Assert.Equal(new[] { 7000m, 7000m, 5000m, 1000m, 1000m, 6000m }, new[] { "估列應付費用金額", "應付未付金額", "支出金額", "應付費用高估", "應付未付沖銷情形_餘額", "估列應付費用餘額" }.Select(c => Dec(general[c])).ToArray());
            Assert.Equal("113/05/12|601|文具行|年中估列|02Q1業務費|2.社區參與", general["傳票日期"] + "|" + general["傳票號碼"] + "|" + general["債權人或支付對象"] + "|" + general["摘要"] + "|" + general["用途別科目"] + "|" + general["子計畫名稱"]);
            // Q37G2 belongs to year 114 but its estimate was dated 2024-12-28, and the month-12
            // query of 113 is expected to include it.
            Assert.Equal(3000m, Dec(Rows(dt, "動支編號", "Q37G2").Single()["估列應付費用金額"]));
            // Q37003 has only a type "1" year-end estimate, and this type "0" query is expected to
            // leave the case out.
            Assert.Empty(Rows(dt, "動支編號", "Q37003"));
        }

        [Fact]
        public void BeforeDecemberTheEstimateOffsetReportLeavesOutLaterMovementsAndTheYearEndEstimates()
        {
            MakeRows();
            // Month 6 ends the period at June, before pay 3 (08/10), the prepayment offset and the
            // 09/05 write-back.
            DataTable dt = new Report14().SelectData(null, 113, "0", 6, 2);

            DataRow g = Rows(dt, "動支編號", "Q37002").Single();
            Assert.Equal(new[] { 10000m, 8000m, 0m, 0m }, new[] { "估列應付費用金額", "預付費用金額", "支出金額", "應付費用高估" }.Select(c => Dec(g[c])).ToArray());
            // Q37G1's estimate was dated 05/10, inside the period, while Q37G2's 12/28 estimate
            // falls outside it.
            Assert.Single(Rows(dt, "動支編號", "Q37G1"));
            Assert.Empty(Rows(dt, "動支編號", "Q37G2"));
        }

        [Fact]
        public void TheSubsidyExpenseReportGivesEachGrantWithItsSpendingAndRefunds()
        {
            MakeRows();
            var report = new Report15();
            // Case rows are told apart from subtotal rows by a non-empty payee name, and the
            // branch plan code keeps out other data.
            Func<Dictionary<string, string>, DataRow[]> cases = d => report.SelectData(d, 113).Rows.Cast<DataRow>().Where(r => (r["受補捐助單位名稱"] + "") != "" && r["分支計畫代號"] + "" == "Q710102").ToArray();
            var search = new Dictionary<string, string> { { "DateStart", "113/01/01" }, { "DateEnd", "113/12/31" }, { "cysalinIsAudit", "0" }, { "briraViaName", "" } };

            DataRow[] rows = cases(search);
            // Q37001 spent 60000 + 20000 - 5000 = 75000 and Q37002 spent 30000 - 1000 - 2000 +
            // 10000 + 4000 = 41000. Refunds are 5000 and 1000 + 1000, and voucher numbers are
            // expected in ascending order.
            Assert.Equal(new[] { "臺北市政府|地方創生補助|721|100000|75000|5000|113/04/02\r\n113/06/28\r\n113/07/08|301\r\n302\r\n501", "青年協會|青年志工捐助|722|50000|41000|2000|113/06/28\r\n113/08/15\r\n113/12/25|303\r\n502\r\n503" },
                rows.Select(r => r["受補捐助單位名稱"] + "|" + r["補捐助事項或用途"] + "|" + r["oulOutlayCode"] + "|" + Amt(r["補捐助計畫核定金額"]) + "|" + Amt(r["實際支用金額"]) + "|" + Amt(r["賸餘款繳回金額"]) + "|" + r["傳票日期"] + "|" + r["傳票號碼"]).ToArray());
            DataRow total = report.SelectData(search, 113).Rows.Cast<DataRow>().First(r => r["計畫名稱"] + "" == "青年發展");
            // The plan line's total is 75000 + 41000. Q37003 is a commission and Q37004 is
            // audited, so neither adds to it.
            Assert.Equal(116000m, Dec(total["實際支用金額"]));

            search["cysalinIsAudit"] = "1";
            Assert.Contains("志工訓練捐助", cases(search).Select(r => r["補捐助事項或用途"] + ""));
            search["briraViaName"] = "臺北";
            // The payee name filter matches part of a name. The plan filter is given as year and
            // code joined by "_", here at the work-plan level above Q710102.
            search["cysalinPlanCode"] = "113_Q7101";
            Assert.Equal(new[] { "臺北市政府" }, cases(search).Select(r => r["受補捐助單位名稱"] + "").ToArray());
        }

        [Fact]
        public void TheCommissionedExpenseReportGivesTheSpendingOfThePeriodUnderEachPlanLevel()
        {
            MakeRows();
            var report = new Report16();
            // Unlike Report12's test, this passes cysalinIsAudit "1" and limits the period to the
            // first half of the year.
            var search = new Dictionary<string, string> { { "DateStart", "113/01/01" }, { "DateEnd", "113/06/30" }, { "cysalinIsAudit", "1" } };

            DataRow[] rows = report.SelectData(search, 113).Rows.Cast<DataRow>().SkipWhile(r => r["計畫名稱"] + "" != "青年發展").Take(4).ToArray();
            Assert.Equal(new[] { "青年發展", "青年培力", "2.社區參與", "" }, rows.Select(r => r["計畫名稱"] + "").ToArray());
            // Only pay 4's 100000, passed 05/15, falls in the period; estimate 4's voucher passed
            // 12/26.
            Assert.All(rows, r => Assert.Equal(100000m, Dec(r["金額"])));
            DataRow c = rows[3];
            // Unlike Report12, the contract date is expected in yyyy/MM/dd form and the execution
            // period as one hyphen-joined string.
            Assert.Equal("Q37003|研究社|青年政策研究|281委辦費|林教授|180000|2024/02/01|1130201-1131130", string.Join("|", new[] { "動支編號", "接受委託單位或個人名稱", "委託辦理事項", "用途別", "主持人" }.Select(x => c[x] + "")) + "|" + Amt(c["合約金額"]) + "|" + c["訂約日期"] + "|" + c["計畫執行期間"]);

            // A payee name that matches no body is expected to drop the case from the result.
            search["briraViaName"] = "不存在";
            Assert.DoesNotContain(report.SelectData(search, 113).Rows.Cast<DataRow>(), r => r["動支編號"] + "" == "Q37003");
        }
    }
}
