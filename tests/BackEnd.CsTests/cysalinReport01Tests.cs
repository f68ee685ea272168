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
        static readonly object Lock = new object();
        static bool _requestRowsMade, _grantRowsMade;

        static void MakeRequestRows()
        {
            lock (Lock)
            {
                if (_requestRowsMade) return;
                _requestRowsMade = true;
                Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('114', 'P52', 3, N'資訊管理')");
                Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('114', 'O52', N'設備費')");
                foreach (var r in new[] { new object[] { 52001, 100000m }, new object[] { 52002, 10000m }, new object[] { 52003, 90000m } })
                {
                    Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo, acmPayName, acmSubMemo, acmPassFlag, acmPassDate) VALUES (114, @p0, @p1, 'D52', N'資訊公司', N'主機採購', '1', @p2)", r[0], "W" + r[0], new DateTime(2025, 3, 1));
                    Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney) VALUES (114, @p0, 1, 114, 'P52', 'O52', @p1)", r[0], r[1]);
                }
                // 52001: pay 1 advances 40000 (voucher made 04/01); conversion 1 turns 30000 of it into
                // expense and returns 5000; pay 2 pays 20000 in cash.
                Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayName, acpSubMemo, acpPassFlag, acpPassDate) VALUES (114, 52001, 0, 114, 1, N'資訊公司', N'預付訂金', '1', @p0), (114, 52001, 0, 114, 2, N'資訊公司', N'尾款', '1', @p1)", new DateTime(2025, 4, 1), new DateTime(2025, 6, 1));
                Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPrePayFlag, acvMoney, acvExchMakeDate) VALUES (114, 52001, 114, 1, 1, 0, 0, 0, 0, 0, '1', 40000, @p0), (114, 52001, 114, 2, 1, 0, 0, 0, 0, 0, '0', 20000, NULL)", new DateTime(2025, 4, 1));
                Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acpPassFlag) VALUES (114, 52001, 0, 114, 1, 1, '1')");
                Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvMoney, acvAdjustMoney) VALUES (114, 52001, 114, 1, 1, 0, 0, 0, 0, 0, 1, 0, 30000, 5000)");
                // 52002: paid in full in cash.
                Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPassFlag, acpPassDate) VALUES (114, 52002, 0, 114, 1, '1', @p0)", new DateTime(2025, 5, 1));
                Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPrePayFlag, acvMoney) VALUES (114, 52002, 114, 1, 1, 0, 0, 0, 0, 0, '0', 10000)");
                // 52003: awarded (stage 2) at 80000.
                Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney) VALUES (114, 52003, 1, 0, 0, 1, 1, 114, 'P52', 'O52', 80000)");
                Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmPayName, acmPassFlag, acmPassDate) VALUES (114, 52003, 0, 1, N'得標公司', '1', @p0)", new DateTime(2025, 3, 20));

                // Purchase request 52011 (employee E52011 of the Taichung office) with two product
                // lines and one payment; repair request 52012 (unknown employee), not yet decided.
                Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmFormName, acmWorkUserNo, acmMarkDate, acmMemo, acmSubMemo, acmMoney, acmEmpNo, acmPassFlag) VALUES (114, 52011, 'W52011', N'請購單', 'U52', @p0, N'購置筆電', '', 60000, 'E52011', '1')", new DateTime(2025, 4, 10));
                Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmFormName, acmWorkUserNo, acmMarkDate, acmMemo, acmMoney, acmEmpNo, acmPassFlag) VALUES (114, 52012, 'W52012', N'請修單', 'U52', @p0, @p1, 3000, 'E52012', '0')", new DateTime(2025, 5, 2), "修理冷氣\r\n二樓");
                Db.Exec("INSERT INTO actDtlProd (acmYear, acmNo, acmNo1, acdNo, acdProdName, acdMemo, acdProdQry, acdMoney) VALUES (114, 52011, 0, 1, N'筆記型電腦', N'業務用', '2', 50000), (114, 52011, 0, 2, N'滑鼠', N'業務用', '2', 1000)");
                Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmDate, acpMemo, acpMoney, acpPayName, actBuyKind) VALUES (114, 52011, 114, 1, @p0, N'筆電核銷', 51000, N'電腦行', '2')", new DateTime(2025, 5, 20));
                Db.Exec("INSERT INTO BPMDB.dbo.BPMSysUsers (Account, Office) VALUES ('E52011', N'台中')");
            }
        }

        static string Amt(object v) => Convert.ToDecimal(v).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture);

        [Fact]
        public void TheAdvancePaymentDetailGivesEachRequestItsAdvancesAndWhatIsOutstanding()
        {
            MakeRequestRows();
            var report = new actReport01();
            Func<string, DataRow[]> rows = type => report.SelectData(new Dictionary<string, string> { { "acmWordNum", "W5200" }, { "Type", type } }, 114).Rows.Cast<DataRow>().ToArray();

            DataRow r = rows("2").Single(x => x["acmNo"] + "" == "52001");
            Assert.Equal("W52001|資訊管理|設備費|資訊公司|預付訂金", string.Join("|", new[] { "動支編號", "計畫科目名稱", "用途別科目名稱", "廠商名稱", "摘要" }.Select(c => r[c] + "")));
            Assert.Equal("100,000.00|40,000.00|5,000.00", r["核定金額"] + "|" + r["預撥金額"] + "|" + r["預撥餘額"]);
            Assert.Equal(new[] { "30000", "5000", "20000", "50000", "50000" }, new[] { "轉正金額", "繳回金額", "付現", "支付數", "未核銷金額" }.Select(c => Amt(r[c])).ToArray());

            // Type 2: every request with something outstanding (52002 is paid in full); type 1 also
            // wants an advance left; type 3 only the awarded ones, with the awarded amount.
            Assert.Equal(new[] { "52001", "52003" }, rows("2").Select(x => x["acmNo"] + "").ToArray());
            Assert.Equal(new[] { "52001" }, rows("1").Select(x => x["acmNo"] + "").ToArray());
            DataRow awarded = rows("3").Single();
            Assert.Equal("52003|1|80,000.00|80000", awarded["acmNo"] + "|" + awarded["acmNo2"] + "|" + awarded["核定金額"] + "|" + Amt(awarded["未核銷金額"]));
        }

        [Fact]
        public void ThePurchaseAndRepairRequestsComeWithTheirProductsPaymentsAndRegion()
        {
            MakeRequestRows();
            var search = new Dictionary<string, string> { { "acmWordNum", "W5201" }, { "acmWorkUserNo", "" }, { "StartDate", "2025/04/01" }, { "EndDate", "2025/05/02" }, { "actBuyKind", "" }, { "cysalinCityName", "" } };
            DataRow[] rows = new actReport02().SelectData(search, 114).Rows.Cast<DataRow>().OrderBy(r => r["動支編號"] + "").ThenBy(r => Convert.ToInt32(r["明細序號"])).ToArray();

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
            Assert.Equal(new[] { "W52011-0", "W52011-0" }, new actReport02().SelectData(search, 114).Rows.Cast<DataRow>().Select(r => r["動支編號"] + "").ToArray());
            search["cysalinCityName"] = "";
            search["actBuyKind"] = "0";
            Assert.Equal(new[] { "W52012-0" }, new actReport02().SelectData(search, 114).Rows.Cast<DataRow>().Select(r => r["動支編號"] + "").ToArray());
            search["actBuyKind"] = "";
            search["EndDate"] = "2025/05/01";
            Assert.Equal(2, new actReport02().SelectData(search, 114).Rows.Count);
        }
    }
}
