/*
 * Checks the request reports actReport01 and actReport02 and the grant reports and parameter
 * sheets of DB.cysalinReports.DAT against fixed rows. MakeRequestRows and MakeGrantRows each hold
 * a shared lock and set a static flag, so the first test that needs a fixture builds it and later
 * tests reuse it. No rows are removed here, so each assertion picks its rows by word-number
 * prefix, application number or recipient name. Grant, PrePay and Pay write the header and detail
 * rows of one grant, each with decision and sequence number 1. Amt turns money cells into
 * invariant text.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using DB.cysalinReports.DAT;
using Xunit;

namespace BackEnd.CsTests
{
    /// <summary>
    /// The request and grant reports of part 052 (DB.cysalinReports.DAT).
    /// Requests of year 114: 52001 (approved 100000, 40000 advanced, of it 30000 converted and 5000
    /// returned, 20000 paid in cash), 52002 (10000 approved and paid in cash), 52003 (awarded at
    /// 80000, nothing paid); purchase request 52011 and repair request 52012.
    /// Grants of year 114 under plan 35201 (work plan 352, business plan 35): the commission C52021
    /// (outlay 02515, 200000, contract 180000) to 研究學會 and the subsidy C52031 (outlay 04372, 50000)
    /// to 社區協會; their money movements are listed in MakeGrantRows.
    /// </summary>
    [Collection("Database")]
    public class cysalinReport01Tests
    {
        /// <summary>
        /// Serializes both builders, so each flag check, flag set and its inserts run as one step
        /// and no fixture is inserted twice.
        /// </summary>
        static readonly object Lock = new object();
        /// <summary>
        /// Each flag is set before its inserts run, so a builder does its inserts at most once per
        /// process, even when one of them throws.
        /// </summary>
        static bool _requestRowsMade, _grantRowsMade;

        static void MakeRequestRows()
        {
            lock (Lock)
            {
                if (_requestRowsMade) return;
                _requestRowsMade = true;
                Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('114', 'P52', 3, N'資訊管理')");
                Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('114', 'O52', N'設備費')");
                // Each of the three requests gets one visa line for its approved sum. 52003 is
                // approved at 90000 but awarded at 80000 below, and the type-3 report must show
                // the awarded figure.
                foreach (var r in new[] { new object[] { 52001, 100000m }, new object[] { 52002, 10000m }, new object[] { 52003, 90000m } })
                {
                    // The word number is "W" plus the case number, so the "W5200" filter later
                    // matches 52001 to 52003 but not 52011 or 52012.
                    Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo, acmPayName, acmSubMemo, acmPassFlag, acmPassDate) VALUES (114, @p0, @p1, 'D52', N'資訊公司', N'主機採購', '1', @p2)", r[0], "W" + r[0], new DateTime(2025, 3, 1));
                    Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney) VALUES (114, @p0, 1, 114, 'P52', 'O52', @p1)", r[0], r[1]);
                }
                // 52001: pay 1 advances 40000 (voucher made 04/01); conversion 1 turns 30000 of it into
                // expense and returns 5000; pay 2 pays 20000 in cash.
                Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayName, acpSubMemo, acpPassFlag, acpPassDate) VALUES (114, 52001, 0, 114, 1, N'資訊公司', N'預付訂金', '1', @p0), (114, 52001, 0, 114, 2, N'資訊公司', N'尾款', '1', @p1)", new DateTime(2025, 4, 1), new DateTime(2025, 6, 1));
                // acvPrePayFlag '1' makes pay 1 an advance. Pay 2, with '0', is a plain cash
                // payment.
                Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPrePayFlag, acvMoney, acvExchMakeDate) VALUES (114, 52001, 114, 1, 1, 0, 0, 0, 0, 0, '1', 40000, @p0), (114, 52001, 114, 2, 1, 0, 0, 0, 0, 0, '0', 20000, NULL)", new DateTime(2025, 4, 1));
                Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acpPassFlag) VALUES (114, 52001, 0, 114, 1, 1, '1')");
                // 30000 is converted and 5000 returned, which leaves an advance balance of 40000 -
                // 30000 - 5000 = 5000. That is the 預撥餘額 asserted later.
                Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvMoney, acvAdjustMoney) VALUES (114, 52001, 114, 1, 1, 0, 0, 0, 0, 0, 1, 0, 30000, 5000)");
                // 52002: paid in full in cash.
                Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPassFlag, acpPassDate) VALUES (114, 52002, 0, 114, 1, '1', @p0)", new DateTime(2025, 5, 1));
                Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPrePayFlag, acvMoney) VALUES (114, 52002, 114, 1, 1, 0, 0, 0, 0, 0, '0', 10000)");
                // 52003: awarded (stage 2) at 80000.
                Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney) VALUES (114, 52003, 1, 0, 0, 1, 1, 114, 'P52', 'O52', 80000)");
                // The passed stage-2 row with its own payee is what makes 52003 an awarded
                // request.
                Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmPayName, acmPassFlag, acmPassDate) VALUES (114, 52003, 0, 1, N'得標公司', '1', @p0)", new DateTime(2025, 3, 20));

                // Purchase request 52011 (employee E52011 of the Taichung office) with two product
                // lines and one payment; repair request 52012 (unknown employee), not yet decided.
                Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmFormName, acmWorkUserNo, acmMarkDate, acmMemo, acmSubMemo, acmMoney, acmEmpNo, acmPassFlag) VALUES (114, 52011, 'W52011', N'請購單', 'U52', @p0, N'購置筆電', '', 60000, 'E52011', '1')", new DateTime(2025, 4, 10));
                // The memo holds a CRLF. The report keeps it in 品名 and shows it as ';' in 請示事由. A
                // pass flag of '0' is expected as 審核中.
                Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmFormName, acmWorkUserNo, acmMarkDate, acmMemo, acmMoney, acmEmpNo, acmPassFlag) VALUES (114, 52012, 'W52012', N'請修單', 'U52', @p0, @p1, 3000, 'E52012', '0')", new DateTime(2025, 5, 2), "修理冷氣\r\n二樓");
                Db.Exec("INSERT INTO actDtlProd (acmYear, acmNo, acmNo1, acdNo, acdProdName, acdMemo, acdProdQry, acdMoney) VALUES (114, 52011, 0, 1, N'筆記型電腦', N'業務用', '2', 50000), (114, 52011, 0, 2, N'滑鼠', N'業務用', '2', 1000)");
                // actBuyKind '2' is expected as 綠色採購. 52012 has no payment and shows 無, and the
                // filter actBuyKind "0" selects it.
                Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmDate, acpMemo, acpMoney, acpPayName, actBuyKind) VALUES (114, 52011, 114, 1, @p0, N'筆電核銷', 51000, N'電腦行', '2')", new DateTime(2025, 5, 20));
                // Only E52011 has a user row, so its region is 台中. E52012 has none and is expected
                // under 台北.
                Db.Exec("INSERT INTO BPMDB.dbo.BPMSysUsers (Account, Office) VALUES ('E52011', N'台中')");
            }
        }

        /// <summary>
        /// The payee name is copied from briraVia by a subquery, so MakeGrantRows inserts the
        /// payees before calling this. The application, detail, decision and decision detail all
        /// use sequence 1, and the detail rows point at that decision. inspect '1' marks an on-site
        /// check.
        /// </summary>
        static void Grant(int applyNo, string name, int payee, string outlay, decimal money, decimal? contract, DateTime decided, DateTime contracted)
        {
            Db.Exec("INSERT INTO cysalinApply (cysalinYear, cysalinApplyNo, cysalinApplyWordNum, cysalinTrustSubsidyName, cysalinPlanCode, cysalinBgtYear) VALUES (114, @p0, @p1, @p2, '35201', 114)", applyNo, "C" + applyNo, name);
            Db.Exec("INSERT INTO cysalinApplyDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinBgtYear, cysalinOutlayYear, cysalinPlanCode) VALUES (114, @p0, 1, 114, 114, '35201')", applyNo);
            Db.Exec("INSERT INTO cysalinDecide (cysalinYear, cysalinApplyNo, cysalinDecideNo, cysalinPassFlag, cysalinDecideDate, cysalinWorkUnitNo, cysalinWorkUserNo) VALUES (114, @p0, 1, '1', @p1, 'D52', 'U52')", applyNo, decided);
            Db.Exec("INSERT INTO cysalinDecideDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, briraViaNo, briraViaName, cysalinBgtDepCode, cysalinBgtYear, cysalinOutlayYear, cysalinOutlayCode, cysalinPlanCode, cysalinCaseKind, cysalinMoney, cysalinContractMoney, cysalinContractDTime, cysalinHostName, inspect) " +
                    "VALUES (114, @p0, 1, 1, 1, @p1, (SELECT briraViaName FROM briraVia WHERE briraViaNo = @p1), 'D52B', 114, 114, @p2, '35201', '1', @p3, @p4, @p5, N'王教授', '1')", applyNo, payee, outlay, money, contract, contracted);
        }

        /// <summary>
        /// The application number doubles as the prepayment number, so each grant has one
        /// prepayment. The voucher number and its pass date decide which cut-off dates include it.
        /// </summary>
        static void PrePay(int applyNo, DateTime mark, decimal money, int exchNo, DateTime exchPass)
        {
            Db.Exec("INSERT INTO cysalinPrePay (cysalinYear, cysalinApplyNo, cysalinDecideNo, cysalinPrePayYear, cysalinPrePayNo, cysalinPassFlag, cysalinMarkDate) VALUES (114, @p0, 1, 114, @p0, '1', @p1)", applyNo, mark);
            Db.Exec("INSERT INTO cysalinPrePayDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinPrePayYear, cysalinPrePayNo, cysalinMoney, cysalinExchNo, cysalinExchPassDate) VALUES (114, @p0, 1, 1, 1, 114, @p0, @p1, @p2, @p3)", applyNo, money, exchNo, exchPass);
        }

        /// <summary>
        /// Cash is derived as money - pre. For C52021 that is 120000 - 100000 = 20000, and for
        /// C52031 it is 30000 - 0 = 30000.
        /// </summary>
        static void Pay(int applyNo, DateTime mark, decimal money, decimal pre, int exchNo, DateTime exchPass)
        {
            Db.Exec("INSERT INTO cysalinPay (cysalinYear, cysalinApplyNo, cysalinDecideNo, cysalinPayYear, cysalinPayNo, cysalinPassFlag, cysalinMarkDate) VALUES (114, @p0, 1, 114, @p0, '1', @p1)", applyNo, mark);
            Db.Exec("INSERT INTO cysalinPayDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinPayYear, cysalinPayNo, cysalinMoney, cysalinEstimateMoney, cysalinPreMoney, cysalinCash, cysalinExchNo, cysalinExchPassDate) " +
                    "VALUES (114, @p0, 1, 1, 1, 114, @p0, @p1, 0, @p2, @p3, @p4, @p5)", applyNo, money, pre, money - pre, exchNo, exchPass);
        }

        /// <summary>
        /// C52021 (commission): prepaid 100000 (marked 03/01, voucher 52001 passed 03/05); paid 120000
        /// (06/05, voucher 52002 passed 06/10) of which 100000 offsets the prepayment and 20000 is
        /// cash; 5000 refunded on the payment (07/01, passed 07/02); 30000 of it kept for 115 (C52022).
        /// C52031 (subsidy): prepaid 10000 (03/25, voucher 52012 passed 04/01); paid 30000 in cash
        /// (05/01, voucher 52011 passed 05/05); 2000 of the prepayment refunded (07/28, passed 08/01).
        /// Both are inspected on site (inspect 1).
        /// </summary>
        static void MakeGrantRows()
        {
            lock (Lock)
            {
                if (_grantRowsMade) return;
                _grantRowsMade = true;
                // Three levels of the plan: the level-3 name appears as 科目, and the level-4 code's
                // last two digits plus its name give 分支計畫名稱, for example 01政策研究.
                Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('114', '35', 2, N'青年事務'), ('114', '352', 3, N'青年培力'), ('114', '35201', 4, N'政策研究')");
                Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('114', '02515', N'委辦費'), ('114', '04372', N'對團體之補助')");
                Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D52', N'研考組'), ('D52B', N'綜計組')");
                Db.Exec("INSERT INTO cysalinCity (cysalinCityID, cysalinCityName) VALUES ('C52', N'花蓮縣')");
                Db.Exec("INSERT INTO cysalinCityArea (cysalinCityID, cysalinCityAreaNo, cysalinCityAreaName) VALUES ('C52', 1, N'吉安鄉')");
                Db.Exec("INSERT INTO briraViaRole (briraViaRoleNo, briraViaRoleName) VALUES ('R52', N'民間團體')");
                // Both payees share role R52 and the same city and area, so the role and city
                // filters of reports 07 and 08 match both grants.
                Db.Exec("INSERT INTO briraVia (briraViaNo, briraViaName, briraViaKind, briraViaRoleNo, cysalinCityID, cysalinCityAreaNo) VALUES (52021, N'研究學會', '1', 'R52', 'C52', 1), (52031, N'社區協會', '1', 'R52', 'C52', 1)");
                Db.Exec("INSERT INTO codSubsidyCatName (codCodeVer, SubCatCode, SubCatLevel, SubCatName, SubStopFlag) VALUES ('114', 'S52', 1, N'對民間團體之補助', '0')");
                // Maps outlay 04372 to category S52, which report 02 shows as SubCatName. The
                // commission's outlay 02515 has no mapping.
                Db.Exec("INSERT INTO codSubsidyOutlay (codCodeVer, OutlayCode, SubCatCode) VALUES ('114', '04372', 'S52')");

                Grant(52021, "青年政策委託研究", 52021, "02515", 200000, 180000, new DateTime(2025, 2, 1), new DateTime(2025, 2, 10));
                PrePay(52021, new DateTime(2025, 3, 1), 100000, 52001, new DateTime(2025, 3, 5));
                Pay(52021, new DateTime(2025, 6, 5), 120000, 100000, 52002, new DateTime(2025, 6, 10));
                // The refund is tied to the payment number, so 實現數 = 100000 + 20000 - 5000 =
                // 115000.
                Db.Exec("INSERT INTO cysalinReceipt (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinPayYear, cysalinPayNo, cysalinReceiveDate, cysalinReceiveMoney, cysalinExchPassDate) VALUES (114, 52021, 1, 1, 1, 114, 52021, @p0, 5000, @p1)", new DateTime(2025, 7, 1), new DateTime(2025, 7, 2));
                // A year-115 decision detail of case kind '4', linked by the transfer row below,
                // supplies the 30000 shown as 保留數. 115000 + 30000 gives the 合計 of 145000.
                Db.Exec("INSERT INTO cysalinDecideDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinMoney, cysalinCaseKind) VALUES (115, 52022, 1, 1, 1, 30000, '4')");
                Db.Exec("INSERT INTO cysalinTransfer (cysalinOldYear, cysalinOldApplyNo, cysalinOldApplySeq, cysalinOldDecideNo, cysalinOldDecideSeq, cysalinOldApplyWordNum, cysalinNewYear, cysalinNewApplyNo, cysalinNewApplySeq, cysalinNewDecideNo, cysalinNewDecideSeq, cysalinNewApplyWordNum) VALUES (114, 52021, 1, 1, 1, 'C52021', 115, 52022, 1, 1, 1, 'C52022')");
                // These answer codes feed both the check columns of report 01 and the
                // cysalinReportPara01 sheet. isCheckattachFilesCode links to the fileDetail row
                // inserted last.
                Db.Exec("INSERT INTO tsbficEntrustPara (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, ContractMoney, isUnContractMoney, EntrustSelectMode, ContractDate, ContractBDate, ContractEDate, PlanBDate, PlanEDate, " +
                        "isGov, isAuth, isReport, isJudge, isJudgeCause, isProc, isCheck, isCheckMemo, isCheckattachFilesCode, isThreeYSamePlan, ContinuteCause, isPayAbroadExpenses, isAbroadExcutePlan, isAbroadReport, AbroadMoney, cysalinPassFlag) " +
                        "VALUES (114, 52021, 1, 1, 1, 180000, '0', '2', @p0, @p1, @p2, @p3, @p4, '1', '2', '1', '0', N'內部審查', '2', '1', N'抽查一次', 'F52021', '0', N'不需填', '1', '1', '0', 15000, '1')",
                        new DateTime(2025, 2, 10), new DateTime(2025, 11, 30), new DateTime(2025, 12, 20), new DateTime(2025, 3, 1), new DateTime(2025, 11, 30));

                // With no contract amount this grant is the subsidy case.
                Grant(52031, "社區營造補助", 52031, "04372", 50000, null, new DateTime(2025, 3, 1), new DateTime(2025, 3, 15));
                PrePay(52031, new DateTime(2025, 3, 25), 10000, 52012, new DateTime(2025, 4, 1));
                // With pre at 0 the whole 30000 is cash, and no voucher offsets the prepayment.
                Pay(52031, new DateTime(2025, 5, 1), 30000, 0, 52011, new DateTime(2025, 5, 5));
                // This refund is tied to the prepayment number and counts against the prepayment,
                // not the payment.
                Db.Exec("INSERT INTO cysalinReceipt (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinPrePayYear, cysalinPrePayNo, cysalinReceiveDate, cysalinReceiveMoney, cysalinExchPassDate) VALUES (114, 52031, 1, 1, 1, 114, 52031, @p0, 2000, @p1)", new DateTime(2025, 7, 28), new DateTime(2025, 8, 1));
                Db.Exec("INSERT INTO tsbficSubisdyPara (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, ContractMoney, SubisdySelectMode, isFinish, isBgt, isBgtMemo, isCheck, isThreeYSamePlan, ContinuteCause, ExpenseDocCancelMode, isPayAbroadExpenses, cysalinPassFlag) " +
                        "VALUES (114, 52031, 1, 1, 1, 50000, '3', '1', '0', N'協會自籌', '1', '1', N'長期合作', '2', '0', '1')");

                // Alias M52A is used by a type-1 and a type-2 memo, so each report's memo query
                // must keep to its own type.
                Db.Exec("INSERT INTO cysalinMemo (cysalinYear, cysalinMemoNo, cysalinMemoName, cysalinAliasNo, cysalinType) VALUES (114, 52001, N'依合約辦理', 'M52A', '1'), (114, 52002, N'另案辦理', 'M52B', '1'), (114, 52003, N'補助依規定', 'M52A', '2')");
                Db.Exec("INSERT INTO fileDetail (fimPK, fidDNo, fidName, fidExtension, fidCreateDTime, fidLength) VALUES ('F52021', 'ABCDEFGHIJKL0001', N'抽查紀錄', '.pdf', @p0, 512000)", new DateTime(2025, 9, 1));
            }
        }

        /// <summary>
        /// "0.##" drops trailing zeros, so 30000.00 gives "30000" and 0 gives "0".
        /// Convert.ToDecimal throws on DBNull, so only filled columns go through it.
        /// </summary>
        static string Amt(object v) => Convert.ToDecimal(v).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture);

        [Fact]
        public void TheAdvancePaymentDetailGivesEachRequestItsAdvancesAndWhatIsOutstanding()
        {
            MakeRequestRows();
            var report = new actReport01();
            // Each call runs the report for one Type over the W5200 requests of year 114.
            Func<string, DataRow[]> rows = type => report.SelectData(new Dictionary<string, string> { { "acmWordNum", "W5200" }, { "Type", type } }, 114).Rows.Cast<DataRow>().ToArray();

            DataRow r = rows("2").Single(x => x["acmNo"] + "" == "52001");
            Assert.Equal("W52001|資訊管理|設備費|資訊公司|預付訂金", string.Join("|", new[] { "動支編號", "計畫科目名稱", "用途別科目名稱", "廠商名稱", "摘要" }.Select(c => r[c] + "")));
            // These three columns come back already formatted with thousands separators and two
            // decimals.
            Assert.Equal("100,000.00|40,000.00|5,000.00", r["核定金額"] + "|" + r["預撥金額"] + "|" + r["預撥餘額"]);
            // 支付數 = 30000 converted + 20000 cash = 50000, and 未核銷金額 = 100000 approved - 50000 =
            // 50000.
            Assert.Equal(new[] { "30000", "5000", "20000", "50000", "50000" }, new[] { "轉正金額", "繳回金額", "付現", "支付數", "未核銷金額" }.Select(c => Amt(r[c])).ToArray());

            // Type 2: every request with something outstanding (52002 is paid in full); type 1 also
            // wants an advance left; type 3 only the awarded ones, with the awarded amount.
            Assert.Equal(new[] { "52001", "52003" }, rows("2").Select(x => x["acmNo"] + "").ToArray());
            // Only 52001 still holds an advance balance, the 5000 above.
            Assert.Equal(new[] { "52001" }, rows("1").Select(x => x["acmNo"] + "").ToArray());
            DataRow awarded = rows("3").Single();
            // Nothing was paid on the award, so all 80000 is outstanding.
            Assert.Equal("52003|1|80,000.00|80000", awarded["acmNo"] + "|" + awarded["acmNo2"] + "|" + awarded["核定金額"] + "|" + Amt(awarded["未核銷金額"]));
        }

        [Fact]
        public void ThePurchaseAndRepairRequestsComeWithTheirProductsPaymentsAndRegion()
        {
            MakeRequestRows();
            // Empty values leave those filters off. Both date bounds cover the mark dates of 52011
            // and 52012.
            var search = new Dictionary<string, string> { { "acmWordNum", "W5201" }, { "acmWorkUserNo", "" }, { "StartDate", "2025/04/01" }, { "EndDate", "2025/05/02" }, { "actBuyKind", "" }, { "cysalinCityName", "" } };
            // Sorted by word number and line, so the product lines of 52011 come first in order.
            DataRow[] rows = new actReport02().SelectData(search, 114).Rows.Cast<DataRow>().OrderBy(r => r["動支編號"] + "").ThenBy(r => Convert.ToInt32(r["明細序號"])).ToArray();

            // 動支編號 is the word number, '-' and acmNo1. 52012 has no products, so one line is made
            // from its memo, a quantity of 1 and acmMoney. With no payment its payment fields are
            // 0 or blank.
            Assert.Equal(new[]
            {
                "W52011-0|請購單|1|筆記型電腦|2|50000|購置筆電|已核銷|1|筆電核銷|51000|電腦行|綠色採購|一般|台中",
                "W52011-0|請購單|2|滑鼠|2|1000|購置筆電|已核銷|1|筆電核銷|51000|電腦行|綠色採購|一般|台中",
                "W52012-0|請修單|1|修理冷氣\r\n二樓|1|3000|修理冷氣;二樓|審核中|0||0||無|一般|台北",
            }, rows.Select(r => string.Join("|", new[] { "動支編號", "單據種類", "明細序號", "品名", "數量" }.Select(c => r[c] + "")) + "|" + Amt(r["總價"]) + "|"
                                + string.Join("|", new[] { "請示事由", "表單狀態", "報支次號", "核銷事由" }.Select(c => r[c] + "")) + "|" + Amt(r["核銷總金額"]) + "|"
                                + string.Join("|", new[] { "廠商名稱", "採購種類", "支付方式", "地區" }.Select(c => r[c] + ""))).ToArray());

            // The region, the kind of purchase and the end date narrow the list.
            search["cysalinCityName"] = "台中";
            // The 台中 region keeps both product lines of 52011.
            Assert.Equal(new[] { "W52011-0", "W52011-0" }, new actReport02().SelectData(search, 114).Rows.Cast<DataRow>().Select(r => r["動支編號"] + "").ToArray());
            search["cysalinCityName"] = "";
            search["actBuyKind"] = "0";
            Assert.Equal(new[] { "W52012-0" }, new actReport02().SelectData(search, 114).Rows.Cast<DataRow>().Select(r => r["動支編號"] + "").ToArray());
            search["actBuyKind"] = "";
            // Moving the end date before 52012's mark date leaves only the two lines of 52011.
            search["EndDate"] = "2025/05/01";
            Assert.Equal(2, new actReport02().SelectData(search, 114).Rows.Count);
        }
        [Fact]
        public void TheEntrustedExpenseReportGivesEachCommissionItsSpendingKeptMoneyAndVouchers()
        {
            MakeGrantRows();
            var report = new cysalinReport01();
            // The C5202 prefix matches C52021 but not C52031.
            var search = new Dictionary<string, string> { { "cysalinIsAudit", "0" }, { "cysalinApplyWordNum", "C5202" } };

            DataRow r = report.SelectData(search, 114, "2025/01/01", "2025/12/31", "1").Rows.Cast<DataRow>().Single();
            Assert.Equal("花蓮縣|研究學會|C52021|研考組|綜計組|U52|02515委辦費|青年政策委託研究|王教授|青年培力|01政策研究|2025/02/10",
                string.Join("|", new[] { "縣市", "接受委託單位或個人名稱", "動支編號", "組室", "經費單位", "承辦人", "用途別名稱", "委託辦理事項", "主持人", "科目", "分支計畫名稱", "訂約日期" }.Select(c => r[c] + "")));
            // Paid 100000 + 20000 less 5000 refunded; 30000 kept for the next year.
            Assert.Equal(new[] { "180000", "115000", "30000", "145000" }, new[] { "合約金額", "實現數", "保留數", "合計" }.Select(c => Amt(r[c])).ToArray());
            // Each stored answer code becomes a V in its matching column. The plan period is
            // written as ROC year (AD year - 1911) plus month and day, so 2025 turns into 114.
            Assert.Equal("V||V|V||V|V|1140301-1141130|2025/11/30|2025/12/20", string.Join("|", new[] { "按政府採購法辦理Y", "按政府採購法辦理N", "科學及技術類", "報告Y", "評審Y", "評審N", "納入計畫實施", "計畫執行期間", "預定完成時間", "實際完成時間" }.Select(c => r[c] + "")));
            // Voucher pass dates and numbers are listed prepayment first. 沖轉號碼 is the payment
            // voucher that offset the prepayment.
            Assert.Equal("114/03/05,114/06/10|52001,52002|52002", r["日期"] + "|" + r["傳票號碼"] + "|" + r["沖轉號碼"]);

            // Before the payment's voucher passed only the prepayment counts.
            DataRow march = report.SelectData(search, 114, "2025/01/01", "2025/03/31", "1").Rows.Cast<DataRow>().Single();
            // With the payment voucher outside the range, 實現數 is just the 100000 prepayment and
            // nothing is offset.
            Assert.Equal("100000|114/03/05|52001|", Amt(march["實現數"]) + "|" + march["日期"] + "|" + march["傳票號碼"] + "|" + march["沖轉號碼"]);

            // The plan filter takes the form year_code, and the payee filter matches part of a
            // name.
            search["cysalinPlanCode"] = "114_35201";
            search["briraViaName"] = "學會";
            Assert.Single(report.SelectData(search, 114, "2025/01/01", "2025/12/31", "1").Rows.Cast<DataRow>());
            search["briraViaName"] = "協會";
            Assert.Empty(report.SelectData(search, 114, "2025/01/01", "2025/12/31", "1").Rows.Cast<DataRow>());
        }

        [Fact]
        public void TheReportsFindTheirMemosAndTheFilesOfTheOnSiteChecks()
        {
            MakeGrantRows();
            var entrusted = new cysalinReport01();
            var keys = new Dictionary<string, string> { { "M52A", "" } };
            // Each report returns only the memo of its own type for the shared alias.
            Assert.Equal(new[] { "依合約辦理" }, entrusted.SelectMemoData(entrusted.Get_Memo_Sql(keys), 114).Rows.Cast<DataRow>().Select(r => r["cysalinMemoName"] + "").ToArray());
            var subsidy = new cysalinReport02();
            Assert.Equal(new[] { "補助依規定" }, subsidy.SelectMemoData(subsidy.Get_Memo_Sql(keys), 114).Rows.Cast<DataRow>().Select(r => r["cysalinMemoName"] + "").ToArray());

            var files = new Dictionary<string, string> { { "F52021", "" } };
            DataRow file = entrusted.SelectFileData(entrusted.Get_File_Sql(files)).Rows.Cast<DataRow>().Single();
            Assert.Equal("ABCDEFGHIJKL0001|抽查紀錄|.pdf", file["fidDNo"] + "|" + file["fidName"] + "|" + file["fidExtension"]);
            // The expected Url puts the first 12 characters of fidDNo after the first argument and
            // the last 4 after the second. FName adds the extension and a size in MB.
            DataRow shown = entrusted.SelectShowFileData(entrusted.Show_File_Sql(files), "https://files/v?d=", "&k=").Rows.Cast<DataRow>().Single();
            Assert.Equal("C52021|研究學會|https://files/v?d=ABCDEFGHIJKL&k=0001|抽查紀錄.pdf (0.50MB)", shown["cysalinApplyWordNum"] + "|" + shown["briraViaName"] + "|" + shown["Url"] + "|" + shown["FName"]);
        }
        [Fact]
        public void TheSubsidyReportGivesEachGrantWhatWasPaidRefundedAndLeftUnderItsCategory()
        {
            MakeGrantRows();
            var report = new cysalinReport02();
            var search = new Dictionary<string, string> { { "cysalinIsAudit", "0" }, { "cysalinApplyWordNum", "C52031" }, { "briraViaName", "社區" } };
            // The last argument picks grants with a prepayment ('1'), with cash ('2'), or, as in
            // the full-year call, '3'.
            Func<string, string, DataRow[]> rows = (eDate, prePayCash) => report.SelectData(search, 114, "2025/01/01", eDate, "1", prePayCash).Rows.Cast<DataRow>().Where(x => x["動支編號"] + "" == "C52031").ToArray();

            DataRow r = rows("2025/12/31", "3").Single();
            Assert.Equal("114|對民間團體之補助|綜計組|花蓮縣|社區協會|U52|青年培力|社區營造補助|01政策研究|04372對團體之補助|民間團體",
                string.Join("|", new[] { "年度", "SubCatName", "組室", "縣市", "受補捐獎助單位名稱", "承辦人", "列支科目名稱", "補捐獎助計畫名稱", "分支計畫名稱", "用途別名稱", "briraViaRoleName" }.Select(c => r[c] + "")));
            // Prepaid 10000 and paid 30000 in cash, 2000 of the prepayment refunded on 08/01.
            Assert.Equal(new[] { "50000", "10000", "30000", "38000", "0", "38000", "12000", "2000" },
                new[] { "預算數", "預撥金額", "cysalinCashTot", "已撥數", "未撥數", "合計", "預決算比較增減數", "計畫完成結餘款_金額" }.Select(c => Amt(r[c])).ToArray());
            // The date taken is the refund's pass date, not its receive date.
            Assert.Equal(new DateTime(2025, 8, 1), Convert.ToDateTime(r["收回繳庫日期"]));
            // 沖轉號碼 is empty because no payment offset the prepayment.
            Assert.Equal("V||V|V|協會自籌|114/04/01,114/05/05|52012,52011|", string.Join("|", new[] { "計畫執行情形Y", "計畫執行情形N", "是否納入受補助單位預算N", "是否派員就地抽查Y", "是否納入受補助單位預算選否之備註", "日期", "傳票號碼", "沖轉號碼" }.Select(c => r[c] + "")));

            // By the end of April only the prepayment was made: a prepayment (1) but no cash (2).
            Assert.Single(rows("2025/04/30", "1"));
            Assert.Empty(rows("2025/04/30", "2"));
        }

        [Fact]
        public void ASubsidyCarriedOverFromAnEarlierOutlayYearIsListedUnderThatYear()
        {
            MakeGrantRows();
            // C52041 of year 116 spends the outlay year 115: 15000 paid in cash on 2027/05/05.
            Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('115', '35201', 4, N'政策研究')");
            Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('115', '04372', N'對團體之補助')");
            Db.Exec("INSERT INTO codSubsidyCatName (codCodeVer, SubCatCode, SubCatLevel, SubCatName, SubStopFlag) VALUES ('115', 'S52', 1, N'對民間團體之補助', '0')");
            // The outlay's category mapping is inserted under both code versions 115 and 116.
            Db.Exec("INSERT INTO codSubsidyOutlay (codCodeVer, OutlayCode, SubCatCode) VALUES ('115', '04372', 'S52'), ('116', '04372', 'S52')");
            Db.Exec("INSERT INTO cysalinApply (cysalinYear, cysalinApplyNo, cysalinApplyWordNum, cysalinTrustSubsidyName, cysalinPlanCode, cysalinBgtYear) VALUES (116, 52041, 'C52041', N'延續補助', '35201', 115)");
            Db.Exec("INSERT INTO cysalinApplyDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinBgtYear, cysalinOutlayYear, cysalinPlanCode) VALUES (116, 52041, 1, 115, 115, '35201')");
            Db.Exec("INSERT INTO cysalinDecide (cysalinYear, cysalinApplyNo, cysalinDecideNo, cysalinPassFlag, cysalinDecideDate, cysalinWorkUnitNo, cysalinWorkUserNo) VALUES (116, 52041, 1, '1', '2027/02/01', 'D52', 'U52')");
            Db.Exec("INSERT INTO cysalinDecideDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, briraViaNo, briraViaName, cysalinBgtDepCode, cysalinBgtYear, cysalinOutlayYear, cysalinOutlayCode, cysalinPlanCode, cysalinCaseKind, cysalinMoney) " +
                    "VALUES (116, 52041, 1, 1, 1, 52031, N'社區協會', 'D52B', 115, 115, '04372', '35201', '1', 20000)");
            Db.Exec("INSERT INTO cysalinPay (cysalinYear, cysalinApplyNo, cysalinDecideNo, cysalinPayYear, cysalinPayNo, cysalinPassFlag, cysalinMarkDate) VALUES (116, 52041, 1, 116, 52041, '1', '2027/05/01')");
            Db.Exec("INSERT INTO cysalinPayDtl (cysalinYear, cysalinApplyNo, cysalinApplySeq, cysalinDecideNo, cysalinDecideSeq, cysalinPayYear, cysalinPayNo, cysalinMoney, cysalinEstimateMoney, cysalinPreMoney, cysalinCash, cysalinExchNo, cysalinExchPassDate) " +
                    "VALUES (116, 52041, 1, 1, 1, 116, 52041, 15000, 0, 0, 15000, 52041, '2027/05/05')");

            DataRow r = new cysalinReport02().SelectData(new Dictionary<string, string> { { "cysalinIsAudit", "0" } }, 116, "2027/01/01", "2027/12/31", "1", "3").Rows.Cast<DataRow>().Single(x => x["動支編號"] + "" == "C52041");
            // 年度 shows the outlay year 115, not the application year 116, and 預算數 is the decided
            // 20000.
            Assert.Equal("115|對民間團體之補助|社區協會|20000|15000", r["年度"] + "|" + r["SubCatName"] + "|" + r["受補捐獎助單位名稱"] + "|" + Amt(r["預算數"]) + "|" + Amt(r["cysalinCashTot"]));
        }

        [Fact]
        public void TheQuarterlyGrantReportGivesTheQuarterAndTheYearToDate()
        {
            MakeGrantRows();
            // The report takes the year, the start and end months and a flag. It picks the subsidy
            // by its recipient name.
            Func<int, int, DataRow> grant = (sMonth, eMonth) => new cysalinReport05().SelectData(114, sMonth, eMonth, "0").Rows.Cast<DataRow>().Single(r => r["受補助單位"] + "" == "社區協會");

            DataRow q2 = grant(4, 6);
            // 列支科目名稱 joins branch, plan and outlay with CRLF. 核准日期 is the contract date passed to
            // Grant, not the decision date.
            Assert.Equal("社區營造補助|青年培力\r\n01政策研究\r\n04372對團體之補助|花蓮縣|研考組|1|團體|2025/03/15",
                string.Join("|", new[] { "補助事項或支出用途", "列支科目名稱", "縣市別", "承辦單位", "受補助單位類別代碼", "受補助單位類別" }.Select(c => q2[c] + "")) + "|" + Convert.ToDateTime(q2["核准日期"]).ToString("yyyy/MM/dd"));
            // Both vouchers passed inside the quarter: 10000 + 30000 = 40000 this quarter and to
            // date.
            Assert.Equal("40000|40000|2025/05/05|52012,52011", Amt(q2["本季金額"]) + "|" + Amt(q2["累計金額"]) + "|" + q2["補助日期"] + "|" + q2["傳票號碼"]);

            // In the third quarter 2000 of the prepayment came back, and no voucher was paid.
            DataRow q3 = grant(7, 9);
            // The quarter's amount is -2000 and the year to date is 40000 - 2000 = 38000. The date
            // shown is the refund's pass date.
            Assert.Equal("-2000|38000|2025/08/01|", Amt(q3["本季金額"]) + "|" + Amt(q3["累計金額"]) + "|" + q3["補助日期"] + "|" + q3["傳票號碼"]);
        }

        [Fact]
        public void TheExecutionReportsSumWhatSubsidiesAndCommissionsApprovedAndSpentByBranchAndRecipient()
        {
            MakeGrantRows();
            var search = new Dictionary<string, string> { { "briraViaRoleType", "R52" }, { "cysalinCityName", "花蓮" }, { "cysalinPlanCode", "35201" } };

            DataRow s = new cysalinReport07().SelectData(search, 114, 1, 6).Rows.Cast<DataRow>().Single(r => r["摘要"] + "" == "社區營造補助");
            // 30000 paid less the 2000 of the prepayment refunded.
            Assert.Equal("青年培力01|35201|社區協會|R52|花蓮縣|50000|28000", string.Join("|", new[] { "科目分支", "分支計畫代碼", "受補助單位", "briraViaRoleNo", "cysalinCityName" }.Select(x => s[x] + "")) + "|" + Amt(s["核定數"]) + "|" + Amt(s["執行數"]));

            DataRow e = new cysalinReport08().SelectData(search, 114, 1, 6).Rows.Cast<DataRow>().Single(r => r["摘要"] + "" == "青年政策委託研究");
            // 120000 paid less 5000 refunded.
            Assert.Equal("青年培力01|35201|研究學會|200000|115000", e["科目分支"] + "|" + e["分支計畫代碼"] + "|" + e["受委辦單位"] + "|" + Amt(e["核定數"]) + "|" + Amt(e["執行數"]));

            // Only the grants contracted in the months asked for, of the plans asked for.
            Assert.DoesNotContain(new cysalinReport07().SelectData(search, 114, 4, 12).Rows.Cast<DataRow>(), r => r["摘要"] + "" == "社區營造補助");
            search["cysalinPlanCode"] = "35202";
            Assert.DoesNotContain(new cysalinReport08().SelectData(search, 114, 1, 6).Rows.Cast<DataRow>(), r => r["摘要"] + "" == "青年政策委託研究");
        }

        [Fact]
        public void TheOnSiteAuditDetailGivesWhatWasPaidOutByTheCutOffDate()
        {
            MakeGrantRows();
            // A null cut-off sends no cysalinEDate key at all. Rows are keyed and sorted so both
            // grants compare as a fixed array.
            Func<string, string[]> audit = eDate => new cysalinReport09().SelectData(eDate == null ? new Dictionary<string, string>() : new Dictionary<string, string> { { "cysalinEDate", eDate } }, 114).Rows.Cast<DataRow>()
                .Where(r => r["cysalinApplyNo"] + "" == "52021" || r["cysalinApplyNo"] + "" == "52031")
                .Select(r => r["cysalinApplyNo"] + "|" + r["類別"] + "|" + r["briraViaName"] + "|" + r["cysalinTrustSubsidyName"] + "|" + Amt(r["累計核撥金額"])).OrderBy(x => x).ToArray();

            // Refunds are not taken off. 52021 counts the payment's 120000 without adding the
            // prepayment again, and 52031 counts 10000 + 30000.
            Assert.Equal(new[] { "52021|委辦|研究學會|青年政策委託研究|120000", "52031|補助|社區協會|社區營造補助|40000" }, audit(null));
            Assert.Equal(new[] { "52021|委辦|研究學會|青年政策委託研究|100000", "52031|補助|社區協會|社區營造補助|10000" }, audit("2025/04/30"));
            // 52031's prepayment was marked before this cut-off but its voucher passed after it,
            // and it drops out, so pass dates govern.
            Assert.Equal(new[] { "52021|委辦|研究學會|青年政策委託研究|100000" }, audit("2025/03/31"));
            // A blank cut-off is today, as with none.
            Assert.Equal(audit(null), audit(""));
        }

        [Fact]
        public void TheSettlementParameterSheetsSpellOutTheCodesOfOneGrantItem()
        {
            MakeGrantRows();
            DataRow e = new cysalinReportPara01().SelectData(114, 52021, 1, 1, 1).Rows.Cast<DataRow>().Single();
            // isThreeYSamePlan '0' prints 否 (以下免填) and hides the stored cause as (免填). The file
            // code set on the row makes 檔案上傳 read 有.
            Assert.Equal("C52021|1|研究學會|青年政策委託研究|[35201] 政策研究|180000|0|公開徵選|科學及技術類|有|無|內部審查|是|納入計畫實施|是|有|否 (以下免填)|(免填)|有|是|否|15000|是",
                string.Join("|", new[] { "動支編號", "子案號", "受委辦單位", "用途說明", "預算科目" }.Select(c => e[c] + "")) + "|" + Amt(e["合約金額"]) + "|"
                + string.Join("|", new[] { "無合約金額", "徵選方式", "委託辦理事項類別", "有無報告", "有無評審", "有無評審原因", "是否按政府採購法辦理", "委託事項處理", "是否派員就地抽查", "檔案上傳",
                    "是否為連續三年委辦同一單位之計畫", "連續委辦之原因", "計畫經費有無支出應出國旅費", "是否依計畫確實執行", "是否提交出國報告" }.Select(c => e[c] + "")) + "|" + Amt(e["出國旅費金額"]) + "|" + e["審核狀態"]);

            DataRow s = new cysalinReportPara02().SelectData(114, 52031, 1, 1, 1).Rows.Cast<DataRow>().Single();
            // The continuation answer '1' shows its stored cause. isPayAbroadExpenses '0' prints 無
            // (以下免填) and hides the next two answers.
            Assert.Equal("C52031|社區協會|來函申請|否|已完成|協會自籌|是|無|檢附原始憑證辦理核銷|是|長期合作|無 (以下免填)|(免填)|(免填)",
                string.Join("|", new[] { "動支編號", "受補助單位", "徵選方式", "是否納入受補助單位預算", "計畫執行情形", "是否納入受補助單位預算選否之備註", "是否派員就地抽查", "檔案上傳", "支出憑證核銷方式",
                    "是否為連續三年補助同一單位之計畫", "連續補助之原因", "計畫經費有無支出應出國旅費", "是否依計畫確實執行", "是否提交出國報告" }.Select(c => s[c] + "")));

            // The subsidy item has no entrusted-project sheet: no row.
            Assert.Empty(new cysalinReportPara01().SelectData(114, 52031, 1, 1, 1).Rows.Cast<DataRow>());
        }
    }
}
