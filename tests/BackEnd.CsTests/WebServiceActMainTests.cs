/*
 * Runs actMain, actPay and BPMHistoryList against a shared database. The tests cover reading a
 * payment or case and writing back only its pass columns, and copying a payment's pass fields onto
 * its case. They also cover the dictionary update and the delete, which reach from a case or one
 * of its items down to its visa lines, and the line sums. Other tests insert a DataTable's rows
 * into a named table through parameters or as literal SQL text, and check the SQL log those
 * statements leave. Each test uses its own case number, and cases are found by acmWordNum, the
 * year followed by the case number.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using DB.WebService.DAT;
using Xunit;

namespace BackEnd.CsTests
{
    /// <summary>
    /// 019 DBWebServiceDAT: the pass (approval) writes of payments and cases, the dictionary update,
    /// delete and line sums of a case or item, the DataTable copy and the SQL log. Cases 19001..19099
    /// (word numbers 113190nn).
    /// </summary>
    [Collection("Database")]
    public class WebServiceActMainTests
    {
        /// <summary>
        /// Assert.Single fails unless the table has exactly one row, and returns that row.
        /// </summary>
        static DataRow One(DataTable dt) => Assert.Single(dt.Rows.Cast<DataRow>());

        static object Value(string sql, params object[] values) => Db.Value(sql, values);

        [Fact]
        public void APaymentIsReadAndOnlyItsPassFieldsAreWritten()
        {
            Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpMoney, acpMemo, acpPassFlag) VALUES (113, 19001, 113, 1, 4500, N'課程費', '0')");
            var pay = new actPay();
            DataRow r = One(pay.getactPayData(113, 19001, 113, 1));
            Assert.Equal("課程費", r["acpMemo"]);

            // The pass columns are changed along with acpMemo. On reading back, every pass column
            // has its new value but acpMemo keeps its old text, so UpdateactPayData writes only
            // the pass columns.
            r["acpPassFlag"] = "1";
            r["acpPassDate"] = new DateTime(2024, 5, 20);
            r["acpPassMoney"] = 4300m;
            r["acpPassMemo"] = "扣回200";
            r["acpPassDTime"] = new DateTime(2024, 5, 20, 14, 53, 50);
            r["acpPassUser"] = "審核員";
            r["acpMemo"] = "not written";
            pay.UpdateactPayData(r);

            DataRow a = One(pay.getactPayData(113, 19001, 113, 1));
            Assert.Equal("1", a["acpPassFlag"]);
            Assert.Equal(new DateTime(2024, 5, 20), a["acpPassDate"]);
            Assert.Equal(4300m, Convert.ToDecimal(a["acpPassMoney"]));
            Assert.Equal("扣回200", a["acpPassMemo"]);
            Assert.Equal(new DateTime(2024, 5, 20, 14, 53, 50), a["acpPassDTime"]);
            Assert.Equal("審核員", a["acpPassUser"]);
            Assert.Equal("課程費", a["acpMemo"]);
        }

        [Fact]
        public void ACaseTakesItsPassFieldsFromItsPaymentRow()
        {
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMemo) VALUES (113, 19002, '11319002', N'研習')");
            Db.Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpPassFlag, acpPassDate, acpPassDTime, acpPassUser) VALUES (113, 19002, 113, 1, '1', '2024-06-03', '2024-06-03 09:10:11', N'會計')");
            // The payment row carries the same year and case number as the case it updates.
            DataRow payRow = One(new actPay().getactPayData(113, 19002, 113, 1));

            var main = new actMain();
            // Copies the acpPass flag, date, time and user into the matching acmPass columns, and
            // leaves acmMemo as it was.
            main.UpdateactMainData(payRow);

            DataRow m = One(main.getactMainData(113, 19002));
            Assert.Equal("1", m["acmPassFlag"]);
            Assert.Equal(new DateTime(2024, 6, 3), m["acmPassDate"]);
            Assert.Equal(new DateTime(2024, 6, 3, 9, 10, 11), m["acmPassDTime"]);
            Assert.Equal("會計", m["acmPassUser"]);
            Assert.Equal("研習", m["acmMemo"]);
        }

        [Fact]
        public void TheDictionaryUpdateWritesTheCaseOrItsItemAndAFlagOfZeroClearsTheLineAmounts()
        {
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum) VALUES (113, 19003, '11319003')");
            Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 19003, 1, 100), (113, 19003, 2, 200)");
            Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1) VALUES (113, 19003, 1), (113, 19003, 2)");
            Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acmNo1, acvNo, acvNo1, acvMoney) VALUES (113, 19003, 1, 1, 1, 300), (113, 19003, 2, 1, 1, 400)");
            var main = new actMain();

            // The header: only the named columns; the lines keep their amounts.
            Assert.Equal(1, main.UpdateData(new Dictionary<string, object> { { "acmPassFlag", "1" }, { "acmPassMemo", "同意" } }, 113, "11319003", ""));
            // The 1 returned above counts only the header: a flag other than '0' leaves the lines
            // untouched. The row is found by word number, not by acmNo.
            Assert.Equal("同意", Value("SELECT acmPassMemo FROM actMain WHERE acmYear = 113 AND acmNo = 19003"));
            // The line amounts are unchanged: 100 + 200 = 300.
            Assert.Equal(300m, Convert.ToDecimal(Value("SELECT SUM(acvMoney) FROM actVisa WHERE acmYear = 113 AND acmNo = 19003")));

            // Flag 0 on the header: the header and its two lines, whose amounts become NULL.
            Assert.Equal(3, main.UpdateData(new Dictionary<string, object> { { "acmPassFlag", "0" } }, 113, "11319003", ""));
            // The 3 returned above is the header plus its two actVisa lines, whose amounts are now
            // NULL.
            Assert.Equal("0", Value("SELECT acmPassFlag FROM actMain WHERE acmYear = 113 AND acmNo = 19003"));
            Assert.Equal(2L, Convert.ToInt64(Value("SELECT COUNT(*) FROM actVisa WHERE acmYear = 113 AND acmNo = 19003 AND acvMoney IS NULL")));

            // Flag 0 on item 1: that item and its line, whose amount becomes 0; item 2 is left alone.
            Assert.Equal(2, main.UpdateData(new Dictionary<string, object> { { "acmPassFlag", "0" }, { "acmPassMemo", "退回" } }, 113, "11319003", "", 1));
            // The 2 returned above is item 1 plus its single actVisa1 line. Passing an item number
            // sends the write to actMain1 and actVisa1 instead of the header tables.
            Assert.Equal("退回", Value("SELECT acmPassMemo FROM actMain1 WHERE acmYear = 113 AND acmNo = 19003 AND acmNo1 = 1"));
            Assert.Equal(0m, Convert.ToDecimal(Value("SELECT acvMoney FROM actVisa1 WHERE acmYear = 113 AND acmNo = 19003 AND acmNo1 = 1")));
            // Item 2 keeps its NULL flag and its 400, so the write is limited to the acmNo1 given.
            Assert.Equal(DBNull.Value, Value("SELECT acmPassFlag FROM actMain1 WHERE acmYear = 113 AND acmNo = 19003 AND acmNo1 = 2"));
            Assert.Equal(400m, Convert.ToDecimal(Value("SELECT acvMoney FROM actVisa1 WHERE acmYear = 113 AND acmNo = 19003 AND acmNo1 = 2")));

            // Nothing to set, or an unknown word number: nothing is written.
            Assert.Equal(0, main.UpdateData(new Dictionary<string, object>(), 113, "11319003", ""));
            // An empty dictionary returns 0 without error. A word number that matches no case also
            // returns 0.
            Assert.Equal(0, main.UpdateData(new Dictionary<string, object> { { "acmPassMemo", "x" } }, 113, "no-such-number", ""));
        }

        [Fact]
        public void AnItemIsDeletedWithItsLinesThenTheCaseWithItsLines()
        {
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum) VALUES (113, 19004, '11319004')");
            Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 19004, 1, 10), (113, 19004, 2, 20)");
            Db.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1) VALUES (113, 19004, 1), (113, 19004, 2)");
            Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acmNo1, acvNo, acvNo1, acvMoney) VALUES (113, 19004, 1, 1, 1, 5), (113, 19004, 1, 2, 1, 6), (113, 19004, 2, 1, 1, 7)");
            var main = new actMain();

            // Deleting item 1 removes that actMain1 item and its two actVisa1 lines, 1 + 2 = 3,
            // and leaves item 2 and the header.
            Assert.Equal(3, main.DeleteData(113, "11319004", "", 1));
            // Query disposes the connection it is given, so a fresh one is created for each call.
            Assert.Equal(new[] { 2 }, Db.Connection().Query("SELECT acmNo1 FROM actMain1 WHERE acmYear = 113 AND acmNo = 19004"));
            Assert.Equal(new[] { 2 }, Db.Connection().Query("SELECT acmNo1 FROM actVisa1 WHERE acmYear = 113 AND acmNo = 19004"));
            Assert.Single(main.getactMainData(113, 19004).Rows.Cast<DataRow>());

            // The 3 returned is the header and its two actVisa lines. The remaining item 2 rows
            // are not part of this count.
            Assert.Equal(3, main.DeleteData(113, "11319004", ""));
            Assert.Empty(main.getactMainData(113, 19004).Rows.Cast<DataRow>());
            Assert.Equal(0L, Convert.ToInt64(Value("SELECT COUNT(*) FROM actVisa WHERE acmYear = 113 AND acmNo = 19004")));
        }

        [Fact]
        public void TheLineAmountsOfACaseOrOfOneItemAreSummed()
        {
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum) VALUES (113, 19005, '11319005')");
            Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney) VALUES (113, 19005, 1, 100.5), (113, 19005, 2, 200), (113, 19005, 3, NULL)");
            Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acmNo1, acvNo, acvNo1, acvMoney) VALUES (113, 19005, 1, 1, 1, 40), (113, 19005, 1, 2, 1, 60), (113, 19005, 2, 1, 1, 999)");
            var main = new actMain();

            // 100.5 + 200 = 300.5, and the NULL line adds nothing. Item lines in actVisa1 are not
            // included.
            Assert.Equal(300.5m, Convert.ToDecimal(One(main.checkData(null, 113, "11319005", ""))["TotalMoney"]));
            // With "F" and item 1 only that item's actVisa1 lines are summed: 40 + 60 = 100, and
            // item 2's 999 is excluded.
            Assert.Equal(100m, Convert.ToDecimal(One(main.checkData(null, 113, "11319005", "F", 1))["TotalMoney"]));
            // An unknown word number still yields one row, with a total of 0.
            Assert.Equal(0m, Convert.ToDecimal(One(main.checkData(null, 113, "no-such-number", ""))["TotalMoney"]));
        }

        [Fact]
        public void ThePrototypeUpdateWritesThePassFieldsOfTheWordNumberInYear105()
        {
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmPassUser) VALUES (105, 19006, '10519006', N'舊')");
            var main = new actMain();
            DataRow r = One(main.getactMainData(105, 19006));
            r["acmPassFlag"] = "1";
            r["acmPassDate"] = new DateTime(2016, 3, 4);
            r["acmPassDTime"] = new DateTime(2016, 3, 4, 8, 0, 0);

            // The row leaves acmPassMoney and acmPassUser as they were read.
            main.UpdateactMainData2(r);

            DataRow m = One(main.getactMainData(105, 19006));
            Assert.Equal("1", m["acmPassFlag"]);
            Assert.Equal(new DateTime(2016, 3, 4), m["acmPassDate"]);
            Assert.Equal(new DateTime(2016, 3, 4, 8, 0, 0), m["acmPassDTime"]);
            // Reading back 251.21 and an empty user shows the method writes these values itself
            // rather than taking them from the row.
            Assert.Equal(251.21m, Convert.ToDecimal(m["acmPassMoney"]));
            Assert.Equal("", m["acmPassUser"]);
        }

        static DataTable VisaLines(params object[][] rows)
        {
            var dt = new DataTable("actVisa1");
            dt.Columns.Add("acmYear", typeof(short));
            dt.Columns.Add("acmNo", typeof(int));
            dt.Columns.Add("acmNo1", typeof(short));
            dt.Columns.Add("acvNo", typeof(short));
            dt.Columns.Add("acvNo1", typeof(short));
            dt.Columns.Add("acvMoney", typeof(decimal));
            dt.Columns.Add("acvMemo", typeof(string));
            dt.Columns.Add("acvFinalDate", typeof(DateTime));
            // DataRowCollection.Add converts each array's values to the column types and fails on
            // a value that cannot be converted.
            foreach (var r in rows) dt.Rows.Add(r);
            return dt;
        }

        [Fact]
        public void TheRowsOfADataTableAreInsertedIntoTheNamedTable()
        {
            DataTable dt = VisaLines(new object[] { (short)113, 19007, (short)1, (short)1, (short)1, 12.5m, "O'Neil 車資", new DateTime(2024, 7, 1, 8, 30, 0) },
                                     new object[] { (short)113, 19007, (short)1, (short)2, (short)1, 30m, "住宿", new DateTime(2024, 7, 2) });
            // InsertData returns the number of rows inserted. The stored amounts sum to 12.5 + 30
            // = 42.5, and the apostrophe in the memo and the full time both survive.
            Assert.Equal(2, new BPMHistoryList().InsertData("actVisa1", dt, ""));
            Assert.Equal(42.5m, Convert.ToDecimal(Value("SELECT SUM(acvMoney) FROM actVisa1 WHERE acmYear = 113 AND acmNo = 19007")));
            Assert.Equal("O'Neil 車資", Value("SELECT acvMemo FROM actVisa1 WHERE acmYear = 113 AND acmNo = 19007 AND acvNo = 1"));
            Assert.Equal(new DateTime(2024, 7, 1, 8, 30, 0), Value("SELECT acvFinalDate FROM actVisa1 WHERE acmYear = 113 AND acmNo = 19007 AND acvNo = 1"));

            // The same rows as literal INSERT text, quotes doubled.
            string sql = BPMHistoryList.GetInsetStringFromDataTable("actVisa1", VisaLines(new object[] { (short)113, 19007, (short)2, (short)1, (short)1, 7.25m, "O'Neil", new DateTime(2024, 7, 3, 9, 0, 0) }));
            // The generated text doubles the single quote so the literal stays valid. Running it
            // directly must keep the 7.25 decimal and the full time.
            Assert.Contains("'O''Neil'", sql);
            Db.Exec(sql);
            Assert.Equal(7.25m, Convert.ToDecimal(Value("SELECT acvMoney FROM actVisa1 WHERE acmYear = 113 AND acmNo = 19007 AND acmNo1 = 2")));
            Assert.Equal(new DateTime(2024, 7, 3, 9, 0, 0), Value("SELECT acvFinalDate FROM actVisa1 WHERE acmYear = 113 AND acmNo = 19007 AND acmNo1 = 2"));
            // An empty table inserts nothing and returns 0.
            Assert.Equal(0, new BPMHistoryList().InsertData("actVisa1", VisaLines(), ""));

            // A row without a date gets a NULL date, as parameters and as literal text.
            Assert.Equal(1, new BPMHistoryList().InsertData("actVisa1", VisaLines(new object[] { (short)113, 19007, (short)3, (short)1, (short)1, 1m, "無日期", DBNull.Value }), ""));
            // In the literal text form a DBNull date is written as NULL, so rows 3 and 4 both end
            // with no date.
            Db.Exec(BPMHistoryList.GetInsetStringFromDataTable("actVisa1", VisaLines(new object[] { (short)113, 19007, (short)4, (short)1, (short)1, 1m, "無日期", DBNull.Value })));
            Assert.Equal(2, Convert.ToInt32(Value("SELECT COUNT(*) FROM actVisa1 WHERE acmYear = 113 AND acmNo = 19007 AND acmNo1 IN (3, 4) AND acvFinalDate IS NULL")));
        }

        [Fact]
        public void EachStatementIsLoggedToTheSqlLogFileWithItsParametersDeclared()
        {
            // The log path comes from the SQLLogFile app setting. The length before the calls
            // marks where this test's output starts, so older log text is ignored.
            string path = ConfigurationManager.AppSettings["SQLLogFile"];
            long before = File.Exists(path) ? new FileInfo(path).Length : 0;
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum) VALUES (113, 19008, '11319008')");

            new actMain().UpdateData(new Dictionary<string, object> { { "acmPassMemo", "log19008" } }, 113, "11319008", "");
            new BPMHistoryList().InsertData("actVisa1", VisaLines(new object[] { (short)113, 19008, (short)0, (short)1, (short)1, 1m, "log", new DateTime(2024, 8, 1) }), "");

            byte[] all = File.ReadAllBytes(path);
            // If the file is now shorter than the recorded length, the whole file is read instead
            // of a negative range.
            string log = Encoding.UTF8.GetString(all, (int)(before <= all.Length ? before : 0), all.Length - (int)(before <= all.Length ? before : 0));
            // Each parameter is logged as a DECLARE with its SQL type and a SET to a literal
            // value, with Unicode text N-prefixed and dates as quoted text. Update values appear
            // as @updField with an index starting at 0, and insert values as @p by column
            // position.
            Assert.Contains("DECLARE @acmWordNum AS NVARCHAR(10)", log);
            Assert.Contains("SET @acmWordNum = N'11319008'", log);
            Assert.Contains("SET @updField0 = N'log19008'", log);
            Assert.Contains("[acmPassMemo]= @updField0", log);
            Assert.Contains("SET @p1 = 19008", log);
            Assert.Contains("SET @p7 = '2024/08/01 00:00:00.000'", log);
            Assert.Contains("INSERT INTO actVisa1", log);
            Assert.Contains("-- 連線字串：", log);
        }
    }

    /// <summary>
    /// Test-only helper added to SqlConnection.
    /// </summary>
    static class WebServiceDbExt
    {
        /// <summary>The first column of every row, as ints.</summary>
        public static int[] Query(this System.Data.SqlClient.SqlConnection cn, string sql)
        {
            // The using disposes the connection passed in, so it cannot be reused after the call.
            using (cn)
            using (var cm = new System.Data.SqlClient.SqlCommand(sql, cn))
            {
                cn.Open();
                var list = new List<int>();
                // Convert.ToInt32 also accepts smallint columns such as acmNo1.
                using (var rd = cm.ExecuteReader()) while (rd.Read()) list.Add(Convert.ToInt32(rd[0]));
                return list.ToArray();
            }
        }
    }
}
