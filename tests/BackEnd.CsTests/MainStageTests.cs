/*
 * Tests the request- and pay-stage reads, the voucher and petty-cash reports, and the writes to
 * the claim, code and factory tables of DB.Act.DAT.SQL against the shared database, with Cs passed
 * as the connection string. The stage and report tests all read one case that MakeCase inserts
 * once, guarded by Lock and _caseMade, so they must only read it. Insert tests build their row
 * from a read's NewRow and fill it with Fill. Tables that stamp the user run inside a fake web
 * request that SignIn sets up and the test clears in finally.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.SessionState;
using DB.Act.DAT.SQL;
using Xunit;

namespace BackEnd.CsTests
{
    /// <summary>
    /// Tests in the Database collection run one at a time, so they never write the shared tables at
    /// the same time.
    /// </summary>
    [Collection("Database")]
    public class MainStageTests
    {
        /// <summary>
        /// Only the connection string is used; every act class call takes it as its last argument.
        /// </summary>
        static string Cs => Db.Connection().ConnectionString;
        /// <summary>
        /// Guards both the one-time case inserts and the one-time site setup in SignIn.
        /// </summary>
        static readonly object Lock = new object();
        /// <summary>
        /// Once set, this stays true, so later MakeCase calls return at once and every test reads
        /// the same case.
        /// </summary>
        static bool _caseMade;

        /// <summary>
        /// Case 11001 of year 113 (word number 11311001, marked by department D11 資訊室): request lines
        /// 1 (plan 11001A 行政業務, outlay 110011 辦公費, 1000) and 2 (plan 11001B with no name, outlay
        /// 110012, 500); its re-sign 1 with line 1/1 (300, plan and outlay taken from request line 1);
        /// its award 1/1 with line 1/1/1 (200). Paid under pay 113/1: line 1 an advance of 400, line 2
        /// a payment of 250 (plan A1101, description 電費), and in actPay1 a conversion 1/1 of 150; pay
        /// 113/2, merged under 5, pays 90 on line 1. Plan 1100 (level 1) heads plan 11001 (level 3).
        /// </summary>
        static void MakeCase()
        {
            lock (Lock)
            {
                if (_caseMade) return;
                _caseMade = true;
                // An organisation name is added only when basBaseData is empty; the reports'
                // AgentName is compared with whatever the TOP 1 row holds.
                Db.Exec("INSERT INTO basBaseData (sysOrgName) SELECT '範例署' WHERE NOT EXISTS (SELECT * FROM basBaseData)");
                Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D11', '資訊室')");
                Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('113', '1100', 1, '總計畫'), ('113', '11001', 3, '一般行政'), ('113', '11001A', 4, '行政業務')");
                // Only 110011 has a name; 110012 is shown by its code.
                Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('113', '110011', '辦公費')");
                Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmMarkUnitNo, acmWorkUnitNo, acmBgtUnitNo, acmBgtUnitSubNo) VALUES (113, 11001, '11311001', 'K1', 'D11', 'D11', 'B1', 'B1-2')");
                // The request lines, 1000 + 500, give the 1500 header total, two plan codes and
                // two outlay codes.
                Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES (113, 11001, 1, '11001A', 113, '110011', 1000), (113, 11001, 2, '11001B', 113, '110012', 500)");
                Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmKidNum, acmMarkUnitNo) VALUES (113, 11001, 1, 'K1', 'D11')");
                Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acmNo1, acvNo, acvNo1, acvMoney) VALUES (113, 11001, 1, 1, 1, 300)");
                Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmProdCaseName) VALUES (113, 11001, 1, 1, '決標一')");
                Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acvMoney) VALUES (113, 11001, 1, 1, 1, 1, 1, 200)");
                // Pay 113/1 of 650 is the sum of its two lines, 400 + 250; month 5 and day 20
                // become the 5/20 in the voucher.
                Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpMoney, acpPayMonth, acpPayDay) VALUES (113, 11001, 0, 113, 1, 650, 5, 20)");
                Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPrePayFlag, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney, acvDesc) VALUES " +
                        "(113, 11001, 113, 1, 1, 0, 0, 0, 0, 0, '1', '11001A', 113, '110011', 400, NULL), (113, 11001, 113, 1, 2, 0, 0, 0, 0, 0, '0', 'A1101', 113, '110012', 250, '電費')");
                // Pay 113/2 carries 5 as its merged number and a single line of 90.
                Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNoPrv, acpMoney) VALUES (113, 11001, 0, 113, 2, 5, 90)");
                Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPrePayFlag, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES " +
                        "(113, 11001, 113, 2, 1, 0, 0, 0, 0, 0, '0', '11001A', 113, '110011', 90)");
                // The conversion of 150 sits in its own tables, actPay1 and actPayVisa1, under pay
                // 113/1.
                Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acpMoney, acpPayMonth, acpPayDay) VALUES (113, 11001, 0, 113, 1, 1, 150, 5, 20)");
                Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvSubNo1, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES " +
                        "(113, 11001, 113, 1, 1, 1, 0, 0, 0, 0, 0, 0, '11001A', 113, '110011', 150)");
            }
        }

        [Fact]
        public void TheRequestStageListsRequestReSignAndAwardLinesWithTheirPlanAndOutlayNames()
        {
            MakeCase();

            // The three zeros after the case number return the whole case: request, re-sign and
            // award lines.
            DataTable dt = MainStage.SelectBaseData(null, null, null, 113, 11001, 0, 0, 0, Cs);

            Assert.Equal(new[] { "1 請示 0/0/1 1000 行政業務 辦公費", "1 請示 0/0/2 500 11001B 110012", "2 再簽 1/0/1 300 行政業務 辦公費", "3 決標 1/1/1 200 行政業務 辦公費" },
                dt.Rows.Cast<DataRow>().Select(r => r["Type"] + " " + r["TypeName"] + " " + r["acmNo1"] + "/" + r["acmNo2"] + "/" + r["acvNo"] + " "
                    + Convert.ToDecimal(r["acvMoney"]).ToString("0") + " " + r["plnPlanName"] + " " + r["oulOutlayName"]).ToArray());
            // Every row carries the case's word number, whatever its stage.
            Assert.Equal(new object[] { "11311001", "11311001", "11311001", "11311001" }, dt.Rows.Cast<DataRow>().Select(r => r["acmWordNum"]).ToArray());
            Assert.Equal("決標一", dt.Rows[3]["acmProdCaseName"]);

            // With 1 as the second of the trailing numbers, the request lines drop out and only
            // types 2 and 3 remain.
            DataTable reSign = MainStage.SelectBaseData(null, null, null, 113, 11001, 0, 1, 0, Cs);
            Assert.Equal(new[] { "2", "3" }, reSign.Rows.Cast<DataRow>().Select(r => r["Type"].ToString()).ToArray());
        }

        [Fact]
        public void ThePettyCashHeaderSumsTheRequestOrTheReSignOfTheCase()
        {
            MakeCase();

            // A trailing 0 sums the request lines: 1000 + 500 = 1500, over two plan codes and two
            // outlay codes.
            DataTable dt = RptCash.SelectCash06Data(null, null, null, 113, 11001, 0, Cs);

            DataRow r = Assert.Single(dt.Rows.Cast<DataRow>());
            Assert.Equal(1500m, Convert.ToDecimal(r["acvMoney"]));
            Assert.Equal(Db.Value("SELECT TOP 1 sysOrgName FROM basBaseData"), r["AgentName"]);
            // The bar code is the word number, a dash and the stage number.
            Assert.Equal("11311001-0", r["BarCode"]);
            Assert.Equal(2, Convert.ToInt32(r["計畫個數"]));
            Assert.Equal(2, Convert.ToInt32(r["用途別個數"]));
            Assert.Equal("資訊室", r["dptName"]);
            Assert.Equal("B1", r["acmBgtUnitNo"]);
            Assert.Equal("B1-2", r["acmBgtUnitSubNo"]);

            // Stage 1 sums the re-sign line alone, giving 300, and the bar code ends in -1.
            DataRow reSign = Assert.Single(RptCash.SelectCash06Data(null, null, null, 113, 11001, 1, Cs).Rows.Cast<DataRow>());
            Assert.Equal(300m, Convert.ToDecimal(reSign["acvMoney"]));
            Assert.Equal("11311001-1", reSign["BarCode"]);
        }
    
        [Fact]
        public void ThePayStageListsAdvanceActualAndConvertedLinesWithTheirPlanHierarchy()
        {
            MakeCase();

            // Pay year 113 and pay number 1, with no merged number and no kind filter.
            DataTable dt = PayStage.SelectBaseData(null, null, null, 113, 11001, 113, 1, null, null, Cs);

            // Type 1 is the advance of 400, type 3 the conversion of 150 from actPayVisa1, and
            // type 2 the payment of 250. A1101 and 110012 have no names, so their codes appear.
            Assert.Equal(new[] { "1 預支 1 400 行政業務 110011 辦公費", "3 轉正 1 150 行政業務 110011 辦公費", "2 實支 2 250 A1101 110012 110012" },
                dt.Rows.Cast<DataRow>().Select(r => r["Type"] + " " + r["TypeName"] + " " + r["acvNo"] + " " + Convert.ToDecimal(r["acvMoney"]).ToString("0") + " " + r["plnPlanName"] + " " + r["oulOutlayName"]).ToArray());
            DataRow first = dt.Rows[0];
            // The plan chain joins level-3 11001 and level-4 11001A, each followed by ##; the
            // level-1 head 1100 is not in it.
            Assert.Equal("11001##11001A##", first["業務計畫代碼"]);
            Assert.Equal("一般行政##行政業務##", first["業務計畫名稱"]);
            Assert.Equal("D11", first["acmWorkUnitNo"]);
            // A1101 is not among the plan codes, so its chain is NULL.
            Assert.Equal(DBNull.Value, dt.Rows[2]["業務計畫代碼"]);
        }

        [Fact]
        public void ThePayStageKeepsTheChosenKindsAndAMergedPayByItsMergedNumber()
        {
            MakeCase();
            // lines(payNo, merged number, kinds) returns the pay number, type and money of each
            // line.
            Func<object, object, object, string[]> lines = (payNo, payNoPrv, kinds) => PayStage.SelectBaseData(null, null, null, 113, 11001, 113, payNo, payNoPrv, kinds, Cs)
                .Rows.Cast<DataRow>().Select(r => r["acpPayNo"] + ":" + r["Type"] + ":" + Convert.ToDecimal(r["acvMoney"]).ToString("0")).ToArray();

            // Kinds "1,2" keep the advance and the payment of pay 1 and drop the conversion.
            Assert.Equal(new[] { "1:1:400", "1:2:250" }, lines(1, null, "1,2"));
            // The trailing comma in "3," is accepted, and only the conversion is left.
            Assert.Equal(new[] { "1:3:150" }, lines(1, null, "3,"));
            // A merged number picks the pay merged under it, whatever pay number comes with it.
            Assert.Equal(new[] { "2:2:90" }, lines(1, 5, null));
            // Pay number 0 with no filters returns both pays: pay 1's three lines, then pay 2's
            // 90.
            Assert.Equal(new[] { "1:1:400", "1:3:150", "1:2:250", "2:2:90" }, lines(0, null, null));
        }

        [Fact]
        public void TheVoucherReportsGroupThePayLinesAndPrintTheBarCodeOfThePay()
        {
            MakeCase();
            Func<DataTable, string[]> groups = t => t.Rows.Cast<DataRow>().Select(r => r["GroupField"] + "=" + Convert.ToDecimal(r["acvMoney"]).ToString("0")).ToArray();

            DataRow one = Assert.Single(RptGen.SelectGen01_4Data(null, null, null, 113, 11001, 113, 1, null, null, Cs).Rows.Cast<DataRow>());
            // 800 = 400 + 150 + 250. The bar code adds the pay number to the word number and stage
            // (11311001-0-1). There are two plan codes (11001A, A1101) and two outlay codes
            // (110011, 110012).
            Assert.Equal("3-A 800 11311001-0-1 2 2", one["GroupField"] + " " + Convert.ToDecimal(one["acvMoney"]).ToString("0") + " " + one["BarCode"] + " " + one["計畫個數"] + " " + one["用途別個數"]);
            Assert.Equal(Db.Value("SELECT TOP 1 sysOrgName FROM basBaseData"), one["AgentName"]);

            // The 11001A lines, 400 + 150 = 550, fall under 11001, the level-3 code above 11001A.
            // A1101 is not among the plan codes, so its 250 goes into an empty group.
            Assert.Equal(new[] { "=250", "11001=550" }, groups(RptGen.SelectGen01_1Data(null, null, null, 113, 11001, 113, 1, null, null, Cs)));
            // The same totals appear grouped as "1" and "A", which are the first characters of
            // 11001A and A1101.
            Assert.Equal(new[] { "1=550", "A=250" }, groups(RptGen.SelectGen01_2Data(null, null, null, 113, 11001, 113, 1, null, null, Cs)));
            // Grouped by description, the undescribed 400 and 150 make 550, and the described
            // payment is 250.
            Assert.Equal(new[] { "=550", "電費=250" }, groups(RptGen.SelectGen031Data(null, null, null, 113, 11001, 113, 1, null, null, Cs)));

            // Kind "2" keeps only the 250 payment, and its row carries the department name of D11.
            DataRow actual = Assert.Single(RptGen.SelectGen01_3Data(null, null, null, 113, 11001, 113, 1, null, "2", Cs).Rows.Cast<DataRow>());
            Assert.Equal("11001=250 資訊室", actual["GroupField"] + "=" + Convert.ToDecimal(actual["acvMoney"]).ToString("0") + " " + actual["dptName"]);

            DataTable lines = RptGen.SelectGen03Data(null, null, null, 113, 11001, 113, 1, null, null, Cs);
            // There is one row per line, in type order 1, 3, 2, each with the pay's bar code.
            Assert.Equal(new[] { "11001A 400 11311001-0-1", "11001A 150 11311001-0-1", "A1101 250 11311001-0-1" },
                lines.Rows.Cast<DataRow>().Select(r => r["acvPlanCode"] + " " + Convert.ToDecimal(r["acvMoney"]).ToString("0") + " " + r["BarCode"]).ToArray());

            // There is one row per outlay code, numbered by Sn: 110011 gathers 400 + 150 = 550,
            // and 110012 shows its code as its name with 250. Both are dated 5/20 from pay 1.
            Assert.Equal(new[] { "1 110011 辦公費 550 5/20", "2 110012 110012 250 5/20" }, RptGen.SelectGen11Data(null, null, null, 113, 11001, 113, 1, null, null, Cs).Rows.Cast<DataRow>()
                .OrderBy(r => Convert.ToInt32(r["Sn"])).Select(r => r["Sn"] + " " + r["oulOutlayName"] + " " + Convert.ToDecimal(r["acvMoney"]).ToString("0") + " " + r["acpPayMonth"] + "/" + r["acpPayDay"]).ToArray());

            // A merged pay prints the number of the pay merged under it.
            Assert.Equal("11311001-0-2", Assert.Single(RptGen.SelectGen03Data(null, null, null, 113, 11001, 113, 0, 5, null, Cs).Rows.Cast<DataRow>())["BarCode"]);
        }

        [Fact]
        public void ThePaymentsOfACaseAreFoundByItsWordNumber()
        {
            MakeCase();

            // Reads pay 113/1 of the case whose word number is 11311001.
            DataTable dt = ServerFuncs.fn_GetActSourPayDTData(null, null, "acvNo", "11311001", null, null, 113, 1);

            // The 150 conversion does not appear; only the 400 advance (flag 1) and the 250
            // payment (flag 0) do.
            Assert.Equal(new[] { "1 1 400 1", "1 2 250 0" }, dt.Rows.Cast<DataRow>().Select(r => r["acpPayNo"] + " " + r["acvNo"] + " " + Convert.ToDecimal(r["acvMoney"]).ToString("0") + " " + r["acvPrePayFlag"]).ToArray());
            // Each line carries its pay's total of 650.
            Assert.Equal(650m, Convert.ToDecimal(dt.Rows[0]["acpMoney"]));
            // With 1 as the fifth argument, no row of this case matches.
            Assert.Empty(ServerFuncs.fn_GetActSourPayDTData(null, null, null, "11311001", 1, null, 113, 1).Rows.Cast<DataRow>());
        }
    
        /// <summary>Sets the named columns of the row (name, value, name, value, ...) and returns it.</summary>
        static DataRow Fill(DataRow row, params object[] nameValues)
        {
            // Walks the array in pairs, so ("a", 1, "b", null) sets a to 1 and b to DBNull. An odd
            // count throws when the last name has no value.
            for (int i = 0; i < nameValues.Length; i += 2) row[(string)nameValues[i]] = nameValues[i + 1] ?? DBNull.Value;
            return row;
        }

        /// <summary>
        /// A request of the web program with the signed-in user in its session (null ends it). Inside a
        /// request the settings come from the site's web.config, which holds the test run's App.config.
        /// </summary>
        static void SignIn(string userName)
        {
            // null clears HttpContext.Current so later code runs outside a request; the tests call
            // it in finally.
            if (userName == null) { HttpContext.Current = null; return; }
            lock (Lock)
            {
                // The site folder is made once per process, with its path keyed by the process id,
                // and is then reused.
                if (_site == null)
                {
                    _site = Path.Combine(Path.GetTempPath(), "backend-cs-site-" + System.Diagnostics.Process.GetCurrentProcess().Id) + Path.DirectorySeparatorChar;
                    Directory.CreateDirectory(_site);
                    File.Copy(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, Path.Combine(_site, "web.config"), true);
                    // These domain entries give the hosting runtime the site folder and virtual
                    // root, so an HttpContext can be built with no web server.
                    AppDomain.CurrentDomain.SetData(".appPath", _site);
                    AppDomain.CurrentDomain.SetData(".appVPath", "/");
                    AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes");
                }
            }
            // Each call builds a new context and session, so a second SignIn replaces the user
            // rather than adding one.
            var context = new HttpContext(new SiteRequest());
            var items = new SessionStateItemCollection();
            items["login_UserName"] = userName;
            // The in-process session, with id "test" and timeout 20, holds login_UserName; the
            // stamping tests show that this name is taken as the user.
            SessionStateUtility.AddHttpSessionStateToContext(context, new HttpSessionStateContainer("test", items, new HttpStaticObjectsCollection(), 20, true, HttpCookieMode.UseCookies, SessionStateMode.InProc, false));
            HttpContext.Current = context;
        }
        /// <summary>
        /// The path ends in a directory separator. SiteRequest reads it, so it must be set before
        /// the first request is built.
        /// </summary>
        static string _site;

        sealed class SiteRequest : System.Web.Hosting.SimpleWorkerRequest
        {
            /// <summary>
            /// Uses root '/', physical folder _site, page default.aspx and no query, with output
            /// going to a StringWriter.
            /// </summary>
            public SiteRequest() : base("/", _site, "default.aspx", "", new StringWriter()) { }
            /// <summary>
            /// Maps a virtual path into the site folder: '/web.config' becomes _site +
            /// 'web.config'.
            /// </summary>
            public override string MapPath(string virtualPath) => Path.Combine(_site, virtualPath.TrimStart('/'));
        }

        [Fact]
        public void AFeeClaimIsAddedShownWithItsPaywayAndEmployeeChangedAndDeleted()
        {
            // Payway code 11001 of kind 1 and employee 11001 give the extended read its payway
            // name and ID.
            Db.Exec("INSERT INTO Commoncode (codekind, code, codename) VALUES ('1', '11001', '匯款')");
            Db.Exec("INSERT INTO basEmployee (empNum, empID, empEMail) VALUES ('11001', 'A100011001', 'e11001@example.gov.tw')");

            // The row comes from the table's NewRow, so its columns match what InsertData expects;
            // sPersonalNo links to empNum.
            Assert.Equal(1, actFee.InsertData(Fill(actFee.SelectData(null, null, null, 113, 11001, Cs).NewRow(),
                "acmYear", 113, "acpFeeNo", 11001, "acmNo", 11001, "sPersonalNo", 11001, "empName", "王小明", "Payway", "11001", "sReason", "研習", "totamount", 1200m), Cs));

            DataRow ext = Assert.Single(actFee.SelectExtData(null, null, null, 113, 11001, Cs).Rows.Cast<DataRow>());
            // PaywayName comes from Commoncode kind 1 and empID from basEmployee.
            Assert.Equal("匯款|A100011001|王小明|1200", ext["PaywayName"] + "|" + ext["empID"] + "|" + ext["empName"] + "|" + Convert.ToDecimal(ext["totamount"]).ToString("0"));

            DataRow row = actFee.SelectData(null, null, null, 113, 11001, Cs).Rows[0];
            // UpdateData with no clauses writes the changed row back by its key, and one row
            // changes.
            Assert.Equal(1, actFee.UpdateData(null, null, null, null, Fill(row, "totamount", 1500m, "sReason", "出差"), Cs));
            row = actFee.SelectData(null, null, null, 113, 11001, Cs).Rows[0];
            Assert.Equal("出差 1500", row["sReason"] + " " + Convert.ToDecimal(row["totamount"]).ToString("0"));

            // The delete by key reports one row.
            Assert.Equal(1, actFee.DeleteData(null, null, null, 113, 11001, Cs));
            Assert.Empty(actFee.SelectData(null, null, null, 113, 11001, Cs).Rows.Cast<DataRow>());
        }

        [Fact]
        public void AMeetingMealIsAddedReadChangedAndDeleted()
        {
            // The key is year 113, request 11002 and sub numbers 0 and 0; the meeting times are
            // text and the meal time is a date.
            Assert.Equal(1, actMeetingMeal.InsertData(Fill(actMeetingMeal.SelectData(null, null, null, 113, 11002, 0, Cs).NewRow(),
                "acmYear", 113, "acmNo", 11002, "acmNo1", 0, "acmNo2", 0, "acmMeetSTime", "09:00", "acmMeetETime", "12:00", "acmMealDTime", new DateTime(2024, 5, 20, 12, 0, 0), "acmMealPlace", "第一會議室", "acmAtt1", "王小明"), Cs));

            DataRow row = Assert.Single(actMeetingMeal.SelectData(null, null, null, 113, 11002, 0, Cs).Rows.Cast<DataRow>());
            Assert.Equal("第一會議室 09:00-12:00 2024-05-20 12:00", row["acmMealPlace"] + " " + row["acmMeetSTime"] + "-" + row["acmMeetETime"] + " " + ((DateTime)row["acmMealDTime"]).ToString("yyyy-MM-dd HH:mm"));

            // Only acmMealPlace and acmAtt2 change; acmAtt1 keeps its value, as the next read
            // checks.
            Assert.Equal(1, actMeetingMeal.UpdateData(null, null, null, null, Fill(row, "acmMealPlace", "第二會議室", "acmAtt2", "李小華"), Cs));
            row = actMeetingMeal.SelectData(null, null, null, 113, 11002, 0, Cs).Rows[0];
            Assert.Equal("第二會議室 王小明 李小華", row["acmMealPlace"] + " " + row["acmAtt1"] + " " + row["acmAtt2"]);

            Assert.Equal(1, actMeetingMeal.DeleteData(null, null, null, 113, 11002, 0, Cs));
            Assert.Empty(actMeetingMeal.SelectData(null, null, null, 113, 11002, 0, Cs).Rows.Cast<DataRow>());
        }

        [Fact]
        public void AStudyGrantIsAddedShownWithItsStudyTypeAndPaywayChangedAndDeleted()
        {
            // Kind 1 holds payways and kind 2 holds study types, both under code 11003.
            Db.Exec("INSERT INTO Commoncode (codekind, code, codename) VALUES ('1', '11003', '支票'), ('2', '11003', '學分班')");

            Assert.Equal(1, actStudy.InsertData(Fill(actStudy.SelectData(null, null, null, 113, 11003, Cs).NewRow(),
                "acmYear", 113, "acpStdNo", 11003, "acmNo", 11003, "empName", "陳一", "studytype", "11003", "studyschool", "空中大學", "Payway", "11003", "totamount", 8000m), Cs));

            // This extended read takes no connection string.
            DataRow ext = Assert.Single(actStudy.SelectExtData(null, null, null, 113, 11003).Rows.Cast<DataRow>());
            Assert.Equal("學分班 支票 空中大學 8000", ext["studytypeName"] + " " + ext["PaywayName"] + " " + ext["studyschool"] + " " + Convert.ToDecimal(ext["totamount"]).ToString("0"));

            DataRow row = actStudy.SelectData(null, null, null, 113, 11003, Cs).Rows[0];
            Assert.Equal(1, actStudy.UpdateData(null, null, null, null, Fill(row, "studytype", "99", "totamount", 6000m), Cs));
            ext = actStudy.SelectExtData(null, null, null, 113, 11003).Rows[0];
            // A study type with no code row is shown as its code.
            Assert.Equal("99 6000", ext["studytypeName"] + " " + Convert.ToDecimal(ext["totamount"]).ToString("0"));

            Assert.Equal(1, actStudy.DeleteData(null, null, null, 113, 11003, Cs));
            Assert.Empty(actStudy.SelectData(null, null, null, 113, 11003, Cs).Rows.Cast<DataRow>());
        }

        [Fact]
        public void ATaxiClaimIsAddedShownWithItsPaywayChangedAndDeleted()
        {
            Db.Exec("INSERT INTO Commoncode (codekind, code, codename) VALUES ('1', '11004', '現金')");

            // The key is year 113, claim 11004, detail 1.
            Assert.Equal(1, actTaxi.InsertData(Fill(actTaxi.SelectData(null, null, null, 113, 11004, 1, Cs).NewRow(),
                "acmYear", 113, "acpTaxiNo", 11004, "acpTaxiDNo", 1, "acmNo", 11004, "empName", "林志明", "destinationS", "本部", "destinationE", "車站", "Payway", "11004", "amount", 250m, "totamount", 250m), Cs));

            // A null detail number reads every detail of the claim.
            DataRow ext = Assert.Single(actTaxi.SelectExtData(null, null, null, 113, 11004, null).Rows.Cast<DataRow>());
            Assert.Equal("現金 本部-車站 250", ext["PaywayName"] + " " + ext["destinationS"] + "-" + ext["destinationE"] + " " + Convert.ToDecimal(ext["amount"]).ToString("0"));

            DataRow row = actTaxi.SelectData(null, null, null, 113, 11004, 1, Cs).Rows[0];
            Assert.Equal(1, actTaxi.UpdateData(null, null, null, null, Fill(row, "amount", 300m, "totamount", 300m, "destinationE", "機場"), Cs));
            row = actTaxi.SelectData(null, null, null, 113, 11004, 1, Cs).Rows[0];
            Assert.Equal("機場 300", row["destinationE"] + " " + Convert.ToDecimal(row["totamount"]).ToString("0"));

            Assert.Equal(1, actTaxi.DeleteData(null, null, null, 113, 11004, 1, Cs));
            // The detail is null again, so the empty result means no detail is left.
            Assert.Empty(actTaxi.SelectData(null, null, null, 113, 11004, null, Cs).Rows.Cast<DataRow>());
        }

        [Fact]
        public void APaidFromNoteIsAddedReadChangedAndDeletedAndANoteWithoutMergedPayNumberFitsAnyMergedPay()
        {
            // Here the short read by year and request only supplies the row shape.
            Assert.Equal(1, actPayAttPaidFrom.InsertData(Fill(actPayAttPaidFrom.SelectData("*", "", "", 113, 11005).NewRow(),
                "acmYear", 113, "acmNo", 11005, "acmNo1", 0, "acpPayYear", 113, "acpPayNo", 1, "acpPayNo1", 0, "acpOption", "1", "acpWho", "王小明", "acpFullTxt", "由王小明代墊"), Cs));

            // The full key is acmNo1 0, pay year 113, pay 1, sub pay 0, no merged number and
            // option "1".
            DataRow row = Assert.Single(actPayAttPaidFrom.SelectData("*", "", "", 113, 11005, 0, 113, 1, 0, null, "1", Cs).Rows.Cast<DataRow>());
            Assert.Equal("王小明 由王小明代墊", row["acpWho"] + " " + row["acpFullTxt"]);
            // The note was saved without acpPayNoPrv, so it is found for a merged pay number too.
            Assert.Single(actPayAttPaidFrom.SelectData("*", "", "", 113, 11005, 0, 113, 1, 0, 7, "1", Cs).Rows.Cast<DataRow>());
            // SelectMixData takes the option before the merged number.
            Assert.Single(actPayAttPaidFrom.SelectMixData("*", "", "", 113, 11005, 0, 113, 1, 0, "1", 7).Rows.Cast<DataRow>());
            // Option "2" finds nothing, so the option is part of the key.
            Assert.Empty(actPayAttPaidFrom.SelectData("*", "", "", 113, 11005, 0, 113, 1, 0, null, "2", Cs).Rows.Cast<DataRow>());

            Assert.Equal(1, actPayAttPaidFrom.UpdateData(null, null, null, null, Fill(row, "acpWho2", "李小華", "acpFullTxt", "由王小明、李小華代墊"), Cs));
            row = actPayAttPaidFrom.SelectData("*", "", "", 113, 11005, 0, 113, 1, 0, null, "1", Cs).Rows[0];
            Assert.Equal("李小華 由王小明、李小華代墊", row["acpWho2"] + " " + row["acpFullTxt"]);

            // Deletes by the full key; the short read after it sees no note of request 11005.
            Assert.Equal(1, actPayAttPaidFrom.DeleteData(null, null, null, 113, 11005, 0, 113, 1, 0, null, "1", Cs));
            Assert.Empty(actPayAttPaidFrom.SelectData("*", "", "", 113, 11005).Rows.Cast<DataRow>());
        }

        [Fact]
        public void APayFactoryIsStampedWithTheSignedInUserUnlessTheRowNamesOne()
        {
            try
            {
                // Inserts run as this user, and the row names no creator or modifier.
                SignIn("王小明");
                Assert.Equal(1, codPayFactory.InsertData(Fill(codPayFactory.SelectData(null, null, null, 11006, Cs).NewRow(),
                    "cpfNo", 11006, "cpfCode", "F11006", "cpfName", "大華印刷", "cpfStopFlag", "0"), Cs));
                DataRow row = Assert.Single(codPayFactory.SelectExtData(null, null, null, 11006, Cs).Rows.Cast<DataRow>());
                // cpfStopName is derived from flag 0, and both the create and modify users are the
                // signed-in user.
                Assert.Equal("大華印刷 否 王小明 王小明", row["cpfName"] + " " + row["cpfStopName"] + " " + row["sysCreateUser"] + " " + row["sysModifyUser"]);
                // The create time is set at the insert, within five minutes of now.
                Assert.True(Math.Abs((DateTime.Now - (DateTime)row["sysCreateDTime"]).TotalMinutes) < 5);

                SignIn("李小華");
                row = codPayFactory.SelectData(null, null, null, 11006, Cs).Rows[0];
                // A null sysModifyUser is filled with the user now signed in, while the creator
                // stays.
                Assert.Equal(1, codPayFactory.UpdateData(null, null, null, null, Fill(row, "cpfStopFlag", "1", "sysModifyUser", null), Cs));
                row = codPayFactory.SelectExtData(null, null, null, 11006, Cs).Rows[0];
                Assert.Equal("是 王小明 李小華", row["cpfStopName"] + " " + row["sysCreateUser"] + " " + row["sysModifyUser"]);

                // A row that names its modifier keeps it.
                Assert.Equal(1, codPayFactory.UpdateData(null, null, null, null, Fill(row, "cpfMemo", "停用", "sysModifyUser", "系統轉檔"), Cs));
                Assert.Equal("系統轉檔", codPayFactory.SelectData(null, null, null, 11006, Cs).Rows[0]["sysModifyUser"]);

                // The delete's count is not checked; the read after it is.
                codPayFactory.DeleteData(null, null, null, 11006, Cs);
                Assert.Empty(codPayFactory.SelectData(null, null, null, 11006, Cs).Rows.Cast<DataRow>());
            }
            finally { SignIn(null); }
        }
    
        [Fact]
        public void PlanCodesAreAddedFoundWithTheirParentsChangedAndDeleted()
        {
            // 11109 at level 2 heads 1110901 at level 3 in both plan tables, and the names in the
            // PN table end in (PN).
            foreach (var (code, level, name) in new[] { ("11109", 2, "業務推展"), ("1110901", 3, "宣導活動") })
            {
                Assert.Equal(1, codPlanCode.InsertData(Fill(codPlanCode.SelectData(null, null, null, "113", code, Cs).NewRow(), "codCodeVer", "113", "plnPlanCode", code, "plnLevel", level, "plnPlanName", name), Cs));
                Assert.Equal(1, codPlanCodePN.InsertData(Fill(codPlanCodePN.SelectData(null, null, null, "113", code, Cs).NewRow(), "codCodeVer", "113", "plnPlanCode", code, "plnLevel", level, "plnPlanName", name + "(PN)"), Cs));
            }
            // The sibling 1110902 is only in codPlanCode and must not appear in 1110901's chain.
            Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('113', '1110902', 3, '其他')");

            // The chain of 1110901 is its parent, then itself; the sibling is left out.
            Assert.Equal(new[] { "11109 業務推展", "1110901 宣導活動" }, codPlanCode.SelectAllLevelData(null, null, null, "113", "1110901", Cs).Rows.Cast<DataRow>().Select(r => r["plnPlanCode"] + " " + r["plnPlanName"]).ToArray());
            // The PN class reads the PN table's names.
            Assert.Equal(new[] { "業務推展(PN)", "宣導活動(PN)" }, codPlanCodePN.SelectAllLevelData(null, null, null, "113", "1110901", Cs).Rows.Cast<DataRow>().Select(r => r["plnPlanName"]).ToArray());

            DataRow row = codPlanCode.SelectData(null, null, null, "113", "1110901", Cs).Rows[0];
            Assert.Equal(1, codPlanCode.UpdateData(null, null, null, null, Fill(row, "plnPlanName", "宣導及推廣"), Cs));
            row = codPlanCodePN.SelectData(null, null, null, "113", "1110901", Cs).Rows[0];
            Assert.Equal(1, codPlanCodePN.UpdateData(null, null, null, null, Fill(row, "plnStopFlag", "1"), Cs));
            Assert.Equal("宣導及推廣", codPlanCode.SelectData(null, null, null, "113", "1110901", Cs).Rows[0]["plnPlanName"]);
            Assert.Equal("1", codPlanCodePN.SelectData(null, null, null, "113", "1110901", Cs).Rows[0]["plnStopFlag"]);

            Assert.Equal(1, codPlanCode.DeleteData(null, null, null, "113", "1110901", Cs));
            Assert.Equal(1, codPlanCodePN.DeleteData(null, null, null, "113", "1110901", Cs));
            // With 1110901 gone, its chain still yields the parent 11109.
            Assert.Equal(new[] { "11109" }, codPlanCode.SelectAllLevelData(null, null, null, "113", "1110901", Cs).Rows.Cast<DataRow>().Select(r => r["plnPlanCode"]).ToArray());
            Assert.Equal(new[] { "11109" }, codPlanCodePN.SelectAllLevelData(null, null, null, "113", "1110901", Cs).Rows.Cast<DataRow>().Select(r => r["plnPlanCode"]).ToArray());
        }

        [Fact]
        public void APlanDetailIsStampedWithTheSignedInUserChangedAndDeleted()
        {
            try
            {
                // The row is stamped with this user in ModifyUser and the current time in
                // ModifyDTime.
                SignIn("王小明");
                Assert.Equal(1, codPlanCodeDtl.InsertData(Fill(codPlanCodeDtl.SelectData(null, null, null, "113", "11010", Cs).NewRow(),
                    "codCodeVer", "113", "plnPlanCode", "11010", "plnPlanName", "委辦研究", "plnPrjBudget", 500000m, "plnPrjOrgName", "大華大學"), Cs));
                DataRow row = Assert.Single(codPlanCodeDtl.SelectData(null, null, null, "113", "11010", Cs).Rows.Cast<DataRow>());
                Assert.Equal("委辦研究 500000 王小明", row["plnPlanName"] + " " + Convert.ToDecimal(row["plnPrjBudget"]).ToString("0") + " " + row["ModifyUser"]);
                Assert.True(Math.Abs((DateTime.Now - (DateTime)row["ModifyDTime"]).TotalMinutes) < 5);

                SignIn("李小華");
                // Nulling ModifyUser and ModifyDTime lets the update stamp the second user.
                Assert.Equal(1, codPlanCodeDtl.UpdateData(null, null, null, null, Fill(row, "plnPrjBudget", 450000m, "ModifyUser", null, "ModifyDTime", null), Cs));
                row = codPlanCodeDtl.SelectData(null, null, null, "113", "11010", Cs).Rows[0];
                Assert.Equal("450000 李小華", Convert.ToDecimal(row["plnPrjBudget"]).ToString("0") + " " + row["ModifyUser"]);

                codPlanCodeDtl.DeleteData(null, null, null, "113", "11010", Cs);
                Assert.Empty(codPlanCodeDtl.SelectData(null, null, null, "113", "11010", Cs).Rows.Cast<DataRow>());
            }
            finally { SignIn(null); }
        }

        [Fact]
        public void OutlayCodesAreAddedFoundWithTheirParentsChangedAndDeleted()
        {
            // 11011 at level 2 heads 1101101 at level 3 in both outlay tables.
            foreach (var (code, level, name) in new[] { ("11011", 2, "業務費"), ("1101101", 3, "印刷費") })
            {
                Assert.Equal(1, codOutlayCode.InsertData(Fill(codOutlayCode.SelectData(null, null, null, "113", code, Cs).NewRow(), "codCodeVer", "113", "oulOutlayCode", code, "oulLevel", level, "oulOutlayName", name), Cs));
                Assert.Equal(1, codOutlayCodePN.InsertData(Fill(codOutlayCodePN.SelectData(null, null, null, "113", code, Cs).NewRow(), "codCodeVer", "113", "oulOutlayCode", code, "oulLevel", level, "oulOutlayName", name + "(PN)"), Cs));
            }
            // The key is kid number, SubKid, outlay year and outlay code.
            Assert.Equal(1, codActKidOutlayCode.InsertData(Fill(codActKidOutlayCode.SelectData(null, null, null, "K11011", "1", 113, "1101101", Cs).NewRow(),
                "acmKidNum", "K11011", "SubKid", "1", "acvOutlayYear", 113, "acvOutlayCode", "1101101", "acvOutlayName", "印刷費"), Cs));

            Assert.Equal(new[] { "11011 業務費", "1101101 印刷費" }, codOutlayCode.SelectAllLevelData(null, null, null, "113", "1101101", Cs).Rows.Cast<DataRow>().Select(r => r["oulOutlayCode"] + " " + r["oulOutlayName"]).ToArray());
            Assert.Equal("印刷費(PN)", Assert.Single(codOutlayCodePN.SelectData(null, null, null, "113", "1101101", Cs).Rows.Cast<DataRow>())["oulOutlayName"]);
            // A null SubKid, year and code read every row of K11011.
            Assert.Equal("印刷費", Assert.Single(codActKidOutlayCode.SelectData(null, null, null, "K11011", null, null, null, Cs).Rows.Cast<DataRow>())["acvOutlayName"]);

            Assert.Equal(1, codOutlayCode.UpdateData(null, null, null, null, Fill(codOutlayCode.SelectData(null, null, null, "113", "1101101", Cs).Rows[0], "oulOutlayName", "印刷及裝訂費"), Cs));
            Assert.Equal(1, codOutlayCodePN.UpdateData(null, null, null, null, Fill(codOutlayCodePN.SelectData(null, null, null, "113", "1101101", Cs).Rows[0], "oulStopFlag", "1"), Cs));
            Assert.Equal(1, codActKidOutlayCode.UpdateData(null, null, null, null, Fill(codActKidOutlayCode.SelectData(null, null, null, "K11011", "1", 113, "1101101", Cs).Rows[0], "acvOutlayName", "印刷及裝訂費"), Cs));
            Assert.Equal("印刷及裝訂費", codOutlayCode.SelectData(null, null, null, "113", "1101101", Cs).Rows[0]["oulOutlayName"]);
            Assert.Equal("1", codOutlayCodePN.SelectData(null, null, null, "113", "1101101", Cs).Rows[0]["oulStopFlag"]);
            Assert.Equal("印刷及裝訂費", codActKidOutlayCode.SelectData(null, null, null, "K11011", "1", 113, "1101101", Cs).Rows[0]["acvOutlayName"]);

            Assert.Equal(1, codOutlayCode.DeleteData(null, null, null, "113", "1101101", Cs));
            Assert.Equal(1, codOutlayCodePN.DeleteData(null, null, null, "113", "1101101", Cs));
            Assert.Equal(1, codActKidOutlayCode.DeleteData(null, null, null, "K11011", "1", 113, "1101101", Cs));
            // The parent 11011 is still found after its child is gone, and the PN and kid tables
            // keep no row.
            Assert.Equal(new[] { "11011" }, codOutlayCode.SelectAllLevelData(null, null, null, "113", "1101101", Cs).Rows.Cast<DataRow>().Select(r => r["oulOutlayCode"]).ToArray());
            Assert.Empty(codOutlayCodePN.SelectData(null, null, null, "113", "1101101", Cs).Rows.Cast<DataRow>());
            Assert.Empty(codActKidOutlayCode.SelectData(null, null, null, "K11011", null, null, null, Cs).Rows.Cast<DataRow>());
        }

        [Fact]
        public void ACommonCodeIsAddedFoundChangedAndDeletedThroughTheCallersConditions()
        {
            // Key parameters for the update and delete conditions.
            var key = new Dictionary<string, object> { { "codekind", "11012" }, { "code", "1" } };
            // " AND 1 = 0" matches no row, so the read yields only the table shape for NewRow.
            Assert.Equal(1, Commoncode.InsertData(Fill(Commoncode.SelectData(null, " AND 1 = 0", null, Cs).NewRow(), "codekind", "11012", "codekindname", "付款方式", "code", "1", "codename", "匯款", "xorder", "1"), Cs));
            Db.Exec("INSERT INTO Commoncode (codekind, code, codename) VALUES ('11012', '2', '支票')");

            // The caller's condition and order pick kind 11012 in code order.
            Assert.Equal(new[] { "1 匯款", "2 支票" }, Commoncode.SelectData(null, " AND A.codekind = '11012'", "code", Cs).Rows.Cast<DataRow>().Select(r => r["code"] + " " + r["codename"]).ToArray());

            // A copy of key plus codename supplies the parameters, so key itself keeps only its
            // two entries for the delete.
            Assert.Equal(1, Commoncode.UpdateData(" codename = @codename", " AND A.codekind = @codekind AND A.code = @code",
                new Dictionary<string, object>(key) { { "codename", "電匯" } }, null, null, Cs));
            Assert.Equal(1, Commoncode.DeleteData(" AND A.codekind = @codekind AND A.code = @code", key, null, Cs));

            Assert.Equal(new[] { "2 支票" }, Commoncode.SelectData(null, " AND A.codekind = '11012'", "code", Cs).Rows.Cast<DataRow>().Select(r => r["code"] + " " + r["codename"]).ToArray());
            // A code that is no longer there: nothing is deleted.
            Assert.Equal(0, Commoncode.DeleteData(" AND A.codekind = @codekind AND A.code = @code", key, null, Cs));
        }
    }
}
