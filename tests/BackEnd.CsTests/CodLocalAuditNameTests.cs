/*
 * Tests the codLocalAuditName data class and the paged request list against the shared database.
 * Each DAL call takes its command, connection and transaction by ref. With null refs the call
 * works on its own, while a caller's open connection and transaction are used and left for the
 * caller to end. The tests reset the refs to null before each call that should stand alone, and a
 * DataSet save runs all its tables in one transaction.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using DAL;
using MyAutoUpdateDBData;
using MyDBTools.DBBaseTool;
using Xunit;

namespace BackEnd.CsTests
{
    /// <summary>
    /// 047 DAL: the codLocalAuditName table (CRUD, next key, DataTable/DataSet save) and the paged
    /// list of requests that have budget lines (DB.AddVisa.DAT.actMain). Codes 47001..47099,
    /// requests 47001..47099 of year 113.
    /// </summary>
    [Collection("Database")]
    public class CodLocalAuditNameTests
    {
        /// <summary>A read as a page does it: no connection of its own, the parameters built by the call.</summary>
        static DataTable Select(string code, string where = null)
        {
            SqlCommand cm = null; SqlConnection cn = null; SqlTransaction tr = null; ParameterCollection pc = null;
            // When given, where is a condition starting with " And", as in the table-save test.
            return CodLocalAuditName.GetSelectDT(code, null, where, null, ref pc, ref cm, ref cn, ref tr);
        }

        static object Value(string sql, params object[] values) => Db.Value(sql, values);

        [Fact]
        public void ALocalAuditNameIsInsertedReadRenamedAndDeleted()
        {
            SqlCommand cm = null; SqlConnection cn = null; SqlTransaction tr = null;
            // The dates go in as text and are stored as dates; a null stop date is stored as NULL.
            CodLocalAuditName.InsertData("47001", "地方審計室", "2024/01/02", "0", null, "備註", "說明", ref cm, ref cn, ref tr);

            DataRow r = Assert.Single(Select("47001").Rows.Cast<DataRow>());
            Assert.Equal("地方審計室", r["laName"]);
            Assert.Equal(new DateTime(2024, 1, 2), r["laCreateDate"]);
            Assert.Equal(DBNull.Value, r["laSoptDate"]);
            Assert.Equal("說明", r["laDesc"]);

            // The key is renamed through the old code; a null old code finds the row by the new one.
            cm = null; cn = null; tr = null;
            // The last argument is the old code 47001, so row 47001 becomes 47002.
            CodLocalAuditName.UpdateData("47002", "審計分室", "2024/01/02", "1", "2024/06/30", null, "說明", "47001", ref cm, ref cn, ref tr);
            cm = null; cn = null; tr = null;
            // Every column is written, nulls included: desc is passed as null here and is NULL
            // afterwards.
            CodLocalAuditName.UpdateData("47002", "審計二室", "2024/01/02", "1", "2024/06/30", "停用", null, null, ref cm, ref cn, ref tr);
            ParameterCollection pc = null;
            cm = null; cn = null; tr = null;
            // The old key 47001 no longer exists.
            Assert.Empty(CodLocalAuditName.GetPrimaryKeyDataDT("47001", null, null, null, ref pc, ref cm, ref cn, ref tr).Rows);
            r = Assert.Single(Select("47002").Rows.Cast<DataRow>());
            Assert.Equal("審計二室|1|停用", r["laName"] + "|" + r["laStopFlag"] + "|" + r["laMemo"]);
            Assert.Equal(new DateTime(2024, 6, 30), r["laSoptDate"]);
            Assert.Equal(DBNull.Value, r["laDesc"]);

            cm = null; cn = null; tr = null;
            // The drop-down read returns the code as DataCode next to the name.
            DataTable ddl = CodLocalAuditName.GetSelectDTForDDL("47002", null, null, null, ref pc, ref cm, ref cn, ref tr);
            Assert.Equal("47002=審計二室", ddl.Rows[0]["DataCode"] + "=" + ddl.Rows[0]["laName"]);

            cm = null; cn = null; tr = null;
            CodLocalAuditName.DeleteData("47002", ref cm, ref cn, ref tr);
            // '4700%' covers both codes the test used, so 0 means the delete took the renamed row.
            Assert.Equal(0, Convert.ToInt32(Value("SELECT COUNT(*) FROM codLocalAuditName WHERE laCode LIKE '4700%'")));
        }

        [Fact]
        public void AKeyIsLookedUpInTheCallersTransactionAndLeavesItOpen()
        {
            using (SqlConnection open = Db.Connection())
            {
                open.Open();
                // The caller's open connection and transaction go in by ref; only the command
                // starts as null.
                SqlConnection cn = open; SqlTransaction tr = open.BeginTransaction(); SqlCommand cm = null; ParameterCollection pc = null;
                CodLocalAuditName.InsertData("47031", "審計三室", "2024/01/02", "0", null, null, null, ref cm, ref cn, ref tr);
                cm = null;
                // The lookup sees the uncommitted insert, so both calls ran in the same
                // transaction.
                Assert.Single(CodLocalAuditName.GetPrimaryKeyDataDT("47031", null, null, null, ref pc, ref cm, ref cn, ref tr).Rows);
                tr.Rollback();
            }
            // After the rollback the row is gone, so neither call committed.
            Assert.Empty(Select("47031").Rows);
        }

        [Fact]
        public void TheNextCodeIsTheHighestCodePlusOne()
        {
            Db.Exec("INSERT INTO codLocalAuditName (laCode, laName) VALUES ('47009', N'甲'), ('47010', N'乙')");
            try
            {
                SqlCommand cm = null; SqlConnection cn = null; SqlTransaction tr = null;
                // The highest code is 47010, so the next one is 47011.
                Assert.Equal("47011", CodLocalAuditName.GetNewPKCode(null, ref cm, ref cn, ref tr));
                // With a code given, the maximum is taken over that code alone.
                cm = null; cn = null; tr = null;
                // The maximum over 47009 alone is 47009, and adding one gives 47010.
                Assert.Equal("47010", CodLocalAuditName.GetNewPKCode("47009", ref cm, ref cn, ref tr));
                // Codes of digits are compared as numbers, so "9" is not above "47010".
                Db.Exec("INSERT INTO codLocalAuditName (laCode, laName) VALUES ('9', N'丙')");
                cm = null; cn = null; tr = null;
                Assert.Equal("47011", CodLocalAuditName.GetNewPKCode(null, ref cm, ref cn, ref tr));
            }
            finally
            {
                // This runs even when an assertion fails, since a leftover high code would change
                // later next-code results.
                Db.Exec("DELETE FROM codLocalAuditName WHERE laCode IN ('47009', '47010', '9')");
            }
        }

        [Fact]
        public void ATableIsSavedRowByRowAndADataSetInOneTransaction()
        {
            SqlConnection cn = null; SqlTransaction tr = null;
            // The columns are string-typed, in this order: code, old code, name, create date, stop
            // flag, stop date and two text columns.
            DataTable dt = CodLocalAuditName.GetEmptyDTByStringType();
            dt.Rows.Add("47021", null, "第一審計室", "2024/03/01", "0", "", "", "");
            dt.Rows.Add("47022", null, "第二審計室", "2024/03/01", "0", "", "", "");
            // Insert writes each row, with the old-code column left null.
            CodLocalAuditName.AutoUpdateDataToDBSrv(dt, EnumClass.SqlDMLType.Insert, ref cn, ref tr);
            Assert.Equal("第一審計室|第二審計室", string.Join("|", Select(null, " And laCode In ('47021', '47022')").Rows.Cast<DataRow>().Select(x => x["laName"])));

            // Update through the old code column: 47022 becomes 47023.
            dt.Clear();
            // The second column, 47022, is the old code; the row moves to key 47023 and gets a
            // stop date.
            dt.Rows.Add("47023", "47022", "第三審計室", "2024/03/01", "1", "2024/09/30", "", "");
            cn = null; tr = null;
            CodLocalAuditName.AutoUpdateDataToDBSrv(dt, EnumClass.SqlDMLType.Update, ref cn, ref tr);
            DataRow r = Assert.Single(Select("47023").Rows.Cast<DataRow>());
            Assert.Equal("第三審計室", r["laName"]);
            Assert.Equal(new DateTime(2024, 9, 30), r["laSoptDate"]);

            // A set whose second table fails (an existing code) leaves nothing of the first.
            var ds = new DataSet();
            DataTable ins = CodLocalAuditName.GetEmptyDTByStringType();
            ins.Rows.Add("47024", null, "第四審計室", "", "", "", "", "");
            DataTable dup = CodLocalAuditName.GetEmptyDTByStringType();
            // Both tables come from the same factory, and a DataSet refuses two tables with one
            // name in one namespace, so this table gets a namespace of its own.
            dup.Namespace = "again";
            // Code 47021 already exists, so this insert fails.
            dup.Rows.Add("47021", null, "重複", "", "", "", "", "");
            ds.Tables.Add(ins);
            ds.Tables.Add(dup);
            cn = null; tr = null;
            Assert.ThrowsAny<Exception>(() => CodLocalAuditName.AutoUpdateDataToDBSrv(ds, EnumClass.SqlDMLType.Insert, ref cn, ref tr));
            // Row 47024, inserted from the first table, is gone too, so the failure undid the
            // whole set.
            Assert.Empty(Select("47024").Rows);

            // The same set of deletes runs in one go.
            ds = new DataSet();
            DataTable del = CodLocalAuditName.GetEmptyDTByStringType();
            // Deletes need only the code; the other cells are empty text.
            del.Rows.Add("47021", null, "", "", "", "", "", "");
            del.Rows.Add("47023", null, "", "", "", "", "", "");
            ds.Tables.Add(del);
            cn = null; tr = null;
            CodLocalAuditName.AutoUpdateDataToDBSrv(ds, EnumClass.SqlDMLType.Del, ref cn, ref tr);
            // '470__' matches every five-digit code starting with 470, so none of this test's rows
            // is left.
            Assert.Equal(0, Convert.ToInt32(Value("SELECT COUNT(*) FROM codLocalAuditName WHERE laCode LIKE '470__'")));
        }

        [Fact]
        public void RequestsWithBudgetLinesArePagedWithTheirWorkUnitName()
        {
            Db.Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('D47', N'主計室')");
            // Requests 47001 to 47005 belong to year 113 and 47006 to year 114; 47003 has no work
            // unit.
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmWorkUnitNo) VALUES (113, 47001, '11347001', 'D47'), (113, 47002, '11347002', 'D47'), (113, 47003, '11347003', NULL), (113, 47004, '11347004', 'D47'), (113, 47005, '11347005', 'D47'), (114, 47006, '11447006', 'D47')");
            // 47001 has two lines, 47003 only a line carried over from another request (acmNoPrv), 47005 and the 114 request none of year 113.
            Db.Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acmNoPrv) VALUES (113, 47001, 1, NULL), (113, 47001, 2, NULL), (113, 47002, 1, NULL), (113, 47099, 1, 47003), (113, 47004, 1, NULL), (113, 47006, 1, NULL)");
            const string where = " And M.acmNo Between 47001 And 47099 ";

            var pager = new MyDataPager.MyDataPager { PageSize = 2, CurrentPage = 2 };
            // The qualifying requests are 47001, 47002, 47003 and 47004, so DataQty is 4. In acmNo
            // order, page 2 of size 2 holds 47003 and 47004, and 47003 has no work unit name.
            DataTable page = DB.AddVisa.DAT.actMain.GetSelectDT(ref pager, 113, null, null, where, "acmNo", null, null);
            Assert.Equal(4, pager.DataQty);
            // The page is sorted here, so the check does not rest on the order in which rows are
            // returned.
            Assert.Equal("47003=|47004=主計室", string.Join("|", page.Rows.Cast<DataRow>().OrderBy(x => x["acmNo"]).Select(x => x["acmNo"] + "=" + x["acmWorkUnitName"])));

            // By row numbers: the page comes back in word-number order, newest first.
            int qty = 0;
            // These are rows 1 to 3 of the same four requests, with no order given.
            page = DB.AddVisa.DAT.actMain.GetSelectDT(1, 3, ref qty, 113, null, null, where, null, null, null);
            Assert.Equal(4, qty);
            Assert.Equal(3, page.Rows.Count);
            Assert.Equal(page.Rows.Cast<DataRow>().Select(x => (string)x["acmWordNum"]).OrderByDescending(x => x), page.Rows.Cast<DataRow>().Select(x => (string)x["acmWordNum"]));
        }
    }
}
