/*
 * Runs the static actPayData methods against a shared database. GetSelectDT lists a case's payable
 * visa lines and its transfer lines as rows told apart by acpPayNo1, with department, plan and
 * outlay names joined in. A paged overload returns part of that list and the total count through a
 * ref argument. Two batch methods copy voucher numbers and dates from Y113_AccMain and
 * Y113_AccExch into payable and transfer lines. UpdateAcvExchNo sets the numbers of one line,
 * either on its own or inside a caller's connection and transaction.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using DB.CymeRa.DAT;
using MyDBTools;
using MyDBTools.DBBaseTool;
using Xunit;

namespace BackEnd.CsTests
{
    /// <summary>
    /// 032 DBCymeRaDAT: the payable voucher list with its names, the batch copy of exchange and pass
    /// numbers from the accounting database's Y113_AccMain / Y113_AccExch, and the exchange numbers
    /// set on one visa line. Cases 32001..32099, accounting vouchers 32001..32099.
    /// </summary>
    [Collection("Database")]
    public class actPayDataTests
    {
        /// <summary>
        /// The where text is raw SQL, and the assert fails unless exactly one row matches.
        /// </summary>
        static DataRow Row(string table, string where) =>
            Assert.Single(Table("SELECT * FROM " + table + " WHERE " + where).Rows.Cast<DataRow>());

        /// <summary>
        /// Uses a new connection for each call; SqlDataAdapter.Fill opens it and closes it again.
        /// </summary>
        static DataTable Table(string sql)
        {
            var dt = new DataTable();
            using (var cn = Db.Connection())
            using (var da = new SqlDataAdapter(sql, cn)) da.Fill(dt);
            return dt;
        }

        /// <summary>
        /// The filter text given to GetSelectDT refers to both parameters; the year is always 113
        /// here.
        /// </summary>
        static ParameterCollection CaseParams(int acmNo) => new ParameterCollection
        {
            DBSQLTool.GetSqlParameter("@parAcmYear", 113, SqlDbType.SmallInt),
            DBSQLTool.GetSqlParameter("@parAcmNo", acmNo, SqlDbType.Int)
        };

        /// <summary>Case acmNo with a payable line (500), a line without money and a transfer line (200 off-set) on the payable one.</summary>
        static void PutVoucherCase(int acmNo)
        {
            // acmWordNum is "113" followed by the number and acmSourWordNum is "S" followed by the
            // number. The list reports the latter under acmWordNum, for example S32001.
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmSourWordNum, acmWorkUnitNo, acmWorkUserNo, acmMarkDate) VALUES (113, @p0, @p1, @p2, 'D32001', N'經辦甲', '2024-05-01')",
                acmNo, "113" + acmNo, "S" + acmNo);
            // This item's work user, not the header's, is the one the list shows.
            Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmWorkUserNo, acmMarkDate) VALUES (113, @p0, 1, N'經辦乙', '2024-05-02')", acmNo);
            Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPayName, acpMemo, acpGroupNo, acpMarkDate) VALUES (113, @p0, 113, 1, N'應付甲', N'付款摘要', 'G1', '2024-05-03')", acmNo);
            Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvAccKind, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney, acvExchNo) " +
                    "VALUES (113, @p0, 113, 1, 1, 1, 1, 0, 0, 1, 'A', 113, 'P32001', 'O32001', 500, 'EX-P'), (113, @p0, 113, 1, 2, 1, 1, 0, 0, 1, 'A', 113, 'P32001', 'O32001', 0, NULL)", acmNo);
            Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpPayYear1, acpPayName, acpMemo, acpMarkDate) VALUES (113, @p0, 113, 1, 1, 113, N'轉帳乙', N'轉帳摘要', '2024-05-04')", acmNo);
            // This transfer line's 200 is reported as acvOffSetMoney, while its acvMoney is
            // reported as 0.
            Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acpPayYear1, acvMoney, acvAdjustMoney, acvMemo, acvExchNo1) " +
                    "VALUES (113, @p0, 113, 1, 1, 1, 1, 0, 0, 1, 1, 1, 113, 200, 0, N'轉帳明細', 'EX-T')", acmNo);
        }

        static void PutNames()
        {
            // Guarded by a count so the name rows go in once across tests sharing the database.
            // Only the department is checked, so the plan and outlay rows rely on having been
            // inserted together with it.
            if (Convert.ToInt32(Db.Value("SELECT COUNT(*) FROM codDepartName WHERE dptCode = 'D32001'")) > 0) return;
            Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D32001', N'會計室32')");
            Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName) VALUES ('113', 'P32001', N'計畫32')");
            Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES ('113', 'O32001', N'業務32')");
        }

        [Fact]
        public void ThePayableAndTransferLinesOfACaseAreListedWithTheirNames()
        {
            PutNames();
            PutVoucherCase(32001);

            // The filter starts with " And " and uses the alias DS, so it is joined onto
            // conditions the query already has. The second text is the sort order.
            DataTable dt = actPayData.GetSelectDT(" And DS.acmYear=@parAcmYear And DS.acmNo=@parAcmNo ", " acpPayNo1 ", CaseParams(32001));

            Assert.Equal(2, dt.Rows.Count);
            DataRow pay = dt.Rows.Cast<DataRow>().Single(r => Convert.ToInt32(r["acpPayNo1"]) == 0);
            DataRow tran = dt.Rows.Cast<DataRow>().Single(r => Convert.ToInt32(r["acpPayNo1"]) == 1);
            Assert.Equal("S32001", pay["acmWordNum"]);
            Assert.Equal("會計室32", pay["WorkDepName"]);
            Assert.Equal("計畫32", pay["PlanName"]);
            Assert.Equal("業務32", pay["OulName"]);
            Assert.Equal("經辦乙", pay["acmWorkUserNo"]);
            Assert.Equal(500m, Convert.ToDecimal(pay["acvMoney"]));
            Assert.Equal("付款摘要", pay["acvMemo"]);
            Assert.Equal("應付甲", pay["acpPayName"]);
            Assert.Equal("EX-P", pay["acvExchNo"]);
            // The transfer line takes its kind and codes from its payable line, its money as off-set.
            Assert.Equal("A", tran["acvAccKind"]);
            Assert.Equal("計畫32", tran["PlanName"]);
            Assert.Equal(0m, Convert.ToDecimal(tran["acvMoney"]));
            Assert.Equal(200m, Convert.ToDecimal(tran["acvOffSetMoney"]));
            Assert.Equal("轉帳明細", tran["acvMemo"]);
            Assert.Equal("轉帳乙", tran["acpPayName"]);
            Assert.Equal("EX-T", tran["acvExchNo1"]);
        }

        [Fact]
        public void APageOfTheListGivesItsRowsAndTheTotalCount()
        {
            PutNames();
            PutVoucherCase(32002);

            int qty = 0;
            // The case has 2 rows in total, and the arguments 2, 2 return only the second of them,
            // numbered 2 in DataNo. Sorting by acpPayNo1 makes that row the transfer line.
            DataTable dt = actPayData.GetSelectDT(2, 2, " And DS.acmYear=@parAcmYear And DS.acmNo=@parAcmNo ", " acpPayNo1 ", ref qty, CaseParams(32002));

            // qty holds the total row count, not the size of the returned page.
            Assert.Equal(2, qty);
            DataRow r = Assert.Single(dt.Rows.Cast<DataRow>());
            Assert.Equal(2, Convert.ToInt32(r["DataNo"]));
            Assert.Equal("轉帳乙", r["acpPayName"]);
            Assert.Equal(200m, Convert.ToDecimal(r["acvOffSetMoney"]));
        }

        [Fact]
        public void TheMakeAndPassNumbersOfTheAccountingVouchersAreCopiedIntoThePayableLines()
        {
            // Line 1 is abated by voucher 32011 (kind 2); line 2 already has its number.
            Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney, FK_VisaNo, FK_DetailNo, acvExchNo) " +
                    "VALUES (113, 32011, 113, 1, 1, 0, 0, 0, 0, 1, 700, 32011, 1, NULL), (113, 32011, 113, 1, 2, 0, 0, 0, 0, 1, 300, 32011, 2, 'OLD')");
            Db.Exec("INSERT INTO Y113_AccMain (PK_MainNo, F_VouKind, F_MakeCode, F_MakeDate, F_PassCode, F_PassDate) VALUES (32011, 2, 'M-32011', '2024/06/03', 'P-32011', '2024/06/05')");
            // Each exchange line names the visa line it abates through F_AbatedMainNo and
            // F_AbatedDetailNo. These equal the payable lines' FK_VisaNo and FK_DetailNo: 32011/1
            // and 32011/2.
            Db.Exec("INSERT INTO Y113_AccExch (PFK_MainNo, PK_DetailNo, F_VouKind, F_AbatedVouKind, F_AbatedMainNo, F_AbatedDetailNo) VALUES (32011, 1, 2, 1, 32011, 1), (32011, 2, 2, 1, 32011, 2)");

            // Reads the Y113_ accounting tables seeded above for year 113.
            actPayData.BatchUpdateAcvExchNo(113);

            DataRow a = Row("actPayVisa", "acmYear = 113 AND acmNo = 32011 AND acvNo = 1");
            Assert.Equal("M-32011", a["acvExchNo"]);
            Assert.Equal(new DateTime(2024, 6, 3), a["acvExchMakeDate"]);
            Assert.Equal("P-32011", a["acvExchPassNo"]);
            Assert.Equal(new DateTime(2024, 6, 5), a["acvExchPassDate"]);
            DataRow b = Row("actPayVisa", "acmYear = 113 AND acmNo = 32011 AND acvNo = 2");
            Assert.Equal("OLD", b["acvExchNo"]);
            Assert.Equal(DBNull.Value, b["acvExchMakeDate"]);
            Assert.Equal("P-32011", b["acvExchPassNo"]);
        }

        [Fact]
        public void TheTransferLinesGetTheNumbersOfTheirTransferAndAbatingVouchers()
        {
            // The payable line 32021/1 is abated by transfer voucher 32021 (kind 8), whose other
            // side (F_DC 0) names voucher line 32022/1 that abates the same visa line with the same
            // money; it is abated again (kind 6) by voucher 32023, made after transfer 1 was marked
            // and before transfer 2 was.
            Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney, FK_VisaNo, FK_DetailNo, acvExchNo) " +
                    "VALUES (113, 32021, 113, 1, 1, 0, 0, 0, 0, 1, 300, 32021, 1, 'PV-OWN')");
            Db.Exec("INSERT INTO actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpMarkDate) VALUES (113, 32021, 113, 1, 1, '2024-07-05'), (113, 32021, 113, 1, 2, '2024-07-20')");
            Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvMoney, acvAdjustMoney) " +
                    "VALUES (113, 32021, 113, 1, 1, 0, 0, 0, 0, 1, 1, 1, 300, 300), (113, 32021, 113, 1, 1, 0, 0, 0, 0, 1, 2, 1, 0, 300)");
            Db.Exec("INSERT INTO Y113_AccMain (PK_MainNo, F_VouKind, F_MakeCode, F_MakeDate, F_PassCode, F_PassDate) VALUES " +
                    "(32021, 8, 'TM-32021', '2024/07/01', 'TP-32021', '2024/07/02'), (32023, 3, 'AM-32023', '2024/07/10', 'AP-32023', '2024/07/11')");
            Db.Exec("INSERT INTO Y113_AccExch (PFK_MainNo, PK_DetailNo, F_VouKind, F_DC, F_Money, F_AbatedVouKind, F_AbatedMainNo, F_AbatedDetailNo) VALUES " +
                    "(32021, 1, 8, '1', 300, 1, 32021, 1), (32021, 2, 8, '0', 300, 2, 32022, 1), (32022, 1, 2, '1', 300, 1, 32021, 1), (32023, 1, 3, '1', 300, 6, 32021, 1)");

            actPayData.BatchUpdateAllAcvExchNoInPV1(113);

            // Transfer 1 gets the kind-8 voucher's numbers in the plain columns, with dates read
            // back as DateTime. It gets the kind-6 abating voucher's numbers in the "1" columns,
            // whose dates read back as the given slash text.
            DataRow r = Row("actPayVisa1", "acmYear = 113 AND acmNo = 32021 AND acpPayNo1 = 1");
            Assert.Equal("TM-32021", r["acvExchNo"]);
            Assert.Equal(new DateTime(2024, 7, 1), r["acvExchMakeDate"]);
            Assert.Equal("TP-32021", r["acvExchPassNo"]);
            Assert.Equal(new DateTime(2024, 7, 2), r["acvExchPassDate"]);
            Assert.Equal("AM-32023", r["acvExchNo1"]);
            Assert.Equal("2024/07/10", r["acvExchMakeDate1"]);
            Assert.Equal("AP-32023", r["acvExchPassNo1"]);
            Assert.Equal("2024/07/11", r["acvExchPassDate1"]);
            // Transfer 2 is the same visa line but has a later mark date and 0 money, and it
            // receives no number from either voucher.
            DataRow later = Row("actPayVisa1", "acmYear = 113 AND acmNo = 32021 AND acpPayNo1 = 2");
            Assert.Equal(DBNull.Value, later["acvExchNo"]);
            Assert.Equal(DBNull.Value, later["acvExchNo1"]);
            Assert.Equal(DBNull.Value, later["acvExchPassNo1"]);
        }

        [Fact]
        public void AVisaLineGetsOneNumberAndDateAsBothItsMakeAndPassNumbers()
        {
            Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney) VALUES (113, 32031, 113, 1, 1, 1, 1, 0, 0, 1, 100)");

            // Null connection and transaction make the method run on its own. The eleventh and
            // twelfth arguments, which match a transfer line's acpPayNo1 and acvSubNo1, are 0
            // here, so the payable line is written. The empty second number and date leave the "1"
            // columns unset.
            actPayData.UpdateAcvExchNo(113, 32031, 1, 1, 1, 0, 0, 113, 1, 1, 0, 0, "E-32031", "113/08/01", "", "", null, null);

            DataRow r = Row("actPayVisa", "acmYear = 113 AND acmNo = 32031");
            Assert.Equal("E-32031", r["acvExchNo"]);
            Assert.Equal(new DateTime(2024, 8, 1), r["acvExchMakeDate"]);
            Assert.Equal("E-32031", r["acvExchPassNo"]);
            Assert.Equal(new DateTime(2024, 8, 1), r["acvExchPassDate"]);
        }

        [Fact]
        public void ALineWithATransferNumberIsSetOnTheTransferVisaInTheCallersTransaction()
        {
            Db.Exec("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acvMoney) VALUES (113, 32032, 113, 1, 1, 0, 0, 0, 0, 1, 100)");
            Db.Exec("INSERT INTO actPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acpPayNo1, acvSubNo1, acvMoney) VALUES (113, 32032, 113, 1, 1, 0, 0, 0, 0, 1, 2, 1, 100)");

            // The caller opens the connection and owns the transaction. The change is visible to
            // the later read only after Commit, and the using then closes the connection.
            using (SqlConnection cn = Db.Connection())
            {
                cn.Open();
                SqlTransaction trans = cn.BeginTransaction();
                // The nonzero (2, 1) in the transfer-line arguments selects the actPayVisa1 row.
                // The second number goes into both acvExchNo1 and acvExchPassNo1, and its date
                // into acvExchPassDate1 as the text given.
                actPayData.UpdateAcvExchNo(113, 32032, 1, 0, 0, 0, 0, 113, 1, 1, 2, 1, "T-32032", "113/08/02", "T1-32032", "113/08/03", cn, trans);
                trans.Commit();
            }

            DataRow r = Row("actPayVisa1", "acmYear = 113 AND acmNo = 32032");
            Assert.Equal("T-32032", r["acvExchNo"]);
            Assert.Equal(new DateTime(2024, 8, 2), r["acvExchMakeDate"]);
            Assert.Equal("T-32032", r["acvExchPassNo"]);
            Assert.Equal("T1-32032", r["acvExchNo1"]);
            Assert.Equal("T1-32032", r["acvExchPassNo1"]);
            Assert.Equal("2024/08/03", r["acvExchPassDate1"]);
            // The case's payable line stays without a number, so only the transfer line was
            // written.
            Assert.Equal(DBNull.Value, Row("actPayVisa", "acmYear = 113 AND acmNo = 32032")["acvExchNo"]);
        }
    }
}
