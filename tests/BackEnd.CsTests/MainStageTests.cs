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
    [Collection("Database")]
    public class MainStageTests
    {
        static string Cs => Db.Connection().ConnectionString;
        static readonly object Lock = new object();
        static bool _caseMade;

        /// <summary>
        /// Case 11001 of year 113 (word number 11311001, marked by department D11 資訊室): request lines
        /// 1 (plan 11001A 行政業務, outlay 110011 辦公費, 1000) and 2 (plan 11001B with no name, outlay
        /// 110012, 500); its re-sign 1 with line 1/1 (300, plan and outlay taken from request line 1);
        /// its award 1/1 with line 1/1/1 (200). Paid under pay 113/1: line 1 an advance of 400, line 2
        /// a payment of 250 (description 電費), and in actPay1 a conversion 1/1 of 150.
        /// </summary>
        static void MakeCase()
        {
            lock (Lock)
            {
                if (_caseMade) return;
                _caseMade = true;
                Db.Exec("INSERT INTO basBaseData (sysOrgName) SELECT '範例署' WHERE NOT EXISTS (SELECT * FROM basBaseData)");
                Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D11', '資訊室')");
                Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel, plnPlanName) VALUES ('113', '11001', 3, '一般行政'), ('113', '11001A', 4, '行政業務')");
                Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('113', '110011', '辦公費')");
                Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmMarkUnitNo, acmWorkUnitNo, acmBgtUnitNo, acmBgtUnitSubNo) VALUES (113, 11001, '11311001', 'K1', 'D11', 'D11', 'B1', 'B1-2')");
                Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES (113, 11001, 1, '11001A', 113, '110011', 1000), (113, 11001, 2, '11001B', 113, '110012', 500)");
                Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmKidNum, acmMarkUnitNo) VALUES (113, 11001, 1, 'K1', 'D11')");
                Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acmNo1, acvNo, acvNo1, acvMoney) VALUES (113, 11001, 1, 1, 1, 300)");
                Db.Exec("INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmProdCaseName) VALUES (113, 11001, 1, 1, '決標一')");
                Db.Exec("INSERT INTO actVisa2 (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acvMoney) VALUES (113, 11001, 1, 1, 1, 1, 1, 200)");
                Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpMoney, acpPayMonth, acpPayDay) VALUES (113, 11001, 0, 113, 1, 650, 5, 20)");
                Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvPrePayFlag, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney, acvDesc) VALUES " +
                        "(113, 11001, 113, 1, 1, 0, 0, 0, 0, 0, '1', '11001A', 113, '110011', 400, NULL), (113, 11001, 113, 1, 2, 0, 0, 0, 0, 0, '0', '11001B', 113, '110012', 250, '電費')");
                Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acpMoney) VALUES (113, 11001, 0, 113, 1, 1, 150)");
                Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvSubNo1, acvPlanCode, acvOutlayYear, acvOutlayCode, acvMoney) VALUES " +
                        "(113, 11001, 113, 1, 1, 1, 0, 0, 0, 0, 0, 0, '11001A', 113, '110011', 150)");
            }
        }

        [Fact]
        public void TheRequestStageListsRequestReSignAndAwardLinesWithTheirPlanAndOutlayNames()
        {
            MakeCase();

            DataTable dt = MainStage.SelectBaseData(null, null, null, 113, 11001, 0, 0, 0, Cs);

            Assert.Equal(new[] { "1 請示 0/0/1 1000 行政業務 辦公費", "1 請示 0/0/2 500 11001B 110012", "2 再簽 1/0/1 300 行政業務 辦公費", "3 決標 1/1/1 200 行政業務 辦公費" },
                dt.Rows.Cast<DataRow>().Select(r => r["Type"] + " " + r["TypeName"] + " " + r["acmNo1"] + "/" + r["acmNo2"] + "/" + r["acvNo"] + " "
                    + Convert.ToDecimal(r["acvMoney"]).ToString("0") + " " + r["plnPlanName"] + " " + r["oulOutlayName"]).ToArray());
            Assert.Equal(new object[] { "11311001", "11311001", "11311001", "11311001" }, dt.Rows.Cast<DataRow>().Select(r => r["acmWordNum"]).ToArray());
            Assert.Equal("決標一", dt.Rows[3]["acmProdCaseName"]);

            DataTable reSign = MainStage.SelectBaseData(null, null, null, 113, 11001, 0, 1, 0, Cs);
            Assert.Equal(new[] { "2", "3" }, reSign.Rows.Cast<DataRow>().Select(r => r["Type"].ToString()).ToArray());
        }

        [Fact]
        public void ThePettyCashHeaderSumsTheRequestOrTheReSignOfTheCase()
        {
            MakeCase();

            DataTable dt = RptCash.SelectCash06Data(null, null, null, 113, 11001, 0, Cs);

            DataRow r = Assert.Single(dt.Rows.Cast<DataRow>());
            Assert.Equal(1500m, Convert.ToDecimal(r["acvMoney"]));
            Assert.Equal("範例署", r["AgentName"]);
            Assert.Equal("11311001-0", r["BarCode"]);
            Assert.Equal(2, Convert.ToInt32(r["計畫個數"]));
            Assert.Equal(2, Convert.ToInt32(r["用途別個數"]));
            Assert.Equal("資訊室", r["dptName"]);
            Assert.Equal("B1", r["acmBgtUnitNo"]);
            Assert.Equal("B1-2", r["acmBgtUnitSubNo"]);

            DataRow reSign = Assert.Single(RptCash.SelectCash06Data(null, null, null, 113, 11001, 1, Cs).Rows.Cast<DataRow>());
            Assert.Equal(300m, Convert.ToDecimal(reSign["acvMoney"]));
            Assert.Equal("11311001-1", reSign["BarCode"]);
        }
    
        [Fact]
        public void ThePaymentsOfACaseAreFoundByItsWordNumber()
        {
            MakeCase();

            DataTable dt = ServerFuncs.fn_GetActSourPayDTData(null, null, "acvNo", "11311001", null, null, 113, 1);

            Assert.Equal(new[] { "1 1 400 1", "1 2 250 0" }, dt.Rows.Cast<DataRow>().Select(r => r["acpPayNo"] + " " + r["acvNo"] + " " + Convert.ToDecimal(r["acvMoney"]).ToString("0") + " " + r["acvPrePayFlag"]).ToArray());
            Assert.Equal(650m, Convert.ToDecimal(dt.Rows[0]["acpMoney"]));
            Assert.Empty(ServerFuncs.fn_GetActSourPayDTData(null, null, null, "11311001", null, null, 113, 2).Rows.Cast<DataRow>());
        }
    }
}
