/*
 * Checks budget-line reads and the budget-check rules against the shared test database. Reads take
 * an optional column list, an " AND" condition over alias A, an order and, for budget lines, a
 * table name, and a null key part widens the read. NewRule takes the rule table's shape from an
 * empty read, and AddRule fills and inserts one rule. The last test matches rules to a row of a
 * temp table, which must share the call's connection.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using DB.BudgetCS.DAT.SQL;
using Xunit;

namespace BackEnd.CsTests
{
    /// <summary>
    /// 025 DBBudgetCSDATSQL: budget lines read by key, the budget-check rules (chkActBgtCode) and their
    /// writes, the outlay codes that have no rule yet and the best-matching rule of a caller's temp
    /// table row. Budget numbers 25001..25099; code versions '25001'..'25099' (one per test).
    /// </summary>
    [Collection("Database")]
    public class ChkActBgtCodeTests
    {
        /// <summary>
        /// Fails the test unless the table has exactly one row, and returns that row.
        /// </summary>
        static DataRow One(DataTable dt) => Assert.Single(dt.Rows.Cast<DataRow>());

        /// <summary>A new row of the rule table's own shape, as a page gets it from an empty read.</summary>
        static DataRow NewRule(string codeVer, int chsNo, int chkNo)
        {
            // No rule in these tests has check numbers -1, so the read is empty but still carries
            // every rule column; NewRow then gives a row that InsertData accepts.
            DataRow dr = chkActBgtCode.SelectData(null, null, null, codeVer, -1, -1).NewRow();
            dr["codCodeVer"] = codeVer;
            dr["chsNo"] = chsNo;
            dr["chkNo"] = chkNo;
            return dr;
        }

        /// <summary>
        /// Inserts rule chkNo of check set 1; a null code or year is written as DBNull, and the
        /// insert must report one row.
        /// </summary>
        static void AddRule(string codeVer, int chkNo, string planCode, string oulCode, string sourKind, object oulYear = null, string bizCode = null)
        {
            DataRow dr = NewRule(codeVer, 1, chkNo);
            dr["chkPlanCode"] = (object)planCode ?? DBNull.Value;
            dr["chkOulCode"] = (object)oulCode ?? DBNull.Value;
            dr["chkSourKind"] = sourKind;
            dr["chkOulYear"] = oulYear ?? DBNull.Value;
            dr["chkBizCode"] = (object)bizCode ?? DBNull.Value;
            Assert.Equal(1, chkActBgtCode.InsertData(dr));
        }

        [Fact]
        public void BudgetLinesAreReadByTheirKeys()
        {
            // Number 25001 exists in both years 113 and 114, so the read below passes only if the
            // year is part of the key.
            Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtPlanCode, bgtMoney) VALUES (113, 25001, '25P01', 1000), (113, 25002, '25P02', 2500), (114, 25001, '25P01', 700)");

            // The 114 row with the same number and the 25002 row must not come back.
            DataRow r = One(bgtBudget.SelectData(null, null, null, 113, 25001, null));
            Assert.Equal("25P01", r["bgtPlanCode"]);
            Assert.Equal(1000m, Convert.ToDecimal(r["bgtMoney"]));
        }

        [Fact]
        public void AMissingKeyReadsAllAndTheCallerPicksColumnsConditionsOrderAndTable()
        {
            Db.Exec("INSERT INTO bgtBudget (bgtYear, bgtNo, bgtMoney) VALUES (113, 25011, 300), (113, 25012, 100), (114, 25013, 900)");
            Db.Exec("INSERT INTO bgtTrlBudget (bgtYear, bgtNo, bgtMoney) VALUES (113, 25011, 55)");

            // With no budget number, all of year 113 is read and the condition narrows it: 25011
            // (300) and 25012 (100) qualify, and 25013 belongs to year 114. Money descending puts
            // 300 first.
            DataTable dt = bgtBudget.SelectData("bgtNo, bgtMoney", " AND A.bgtNo BETWEEN 25011 AND 25019", "bgtMoney DESC", 113, null, null);
            Assert.Equal(new[] { "25011=300", "25012=100" }, dt.Rows.Cast<DataRow>().Select(r => r["bgtNo"] + "=" + Convert.ToDecimal(r["bgtMoney"]).ToString("0")).ToArray());
            Assert.Equal(2, dt.Columns.Count);
            Assert.Equal("bgtBudget", dt.TableName);

            // Naming bgtTrlBudget reads the same key from that table, giving 55 rather than
            // bgtBudget's 300.
            Assert.Equal(55m, Convert.ToDecimal(One(bgtBudget.SelectData(null, null, null, 113, 25011, "bgtTrlBudget"))["bgtMoney"]));
        }

        [Fact]
        public void ARuleIsInsertedReadUpdatedAndDeleted()
        {
            DataRow dr = NewRule("25001", 1, 1);
            // The rule table has 32 columns; only a few are set here.
            Assert.Equal(32, dr.Table.Columns.Count);
            dr["chkSourKind"] = "A";
            dr["chkPlanCode"] = "25P01";
            dr["chkOulYear"] = 113;
            dr["chkPercent"] = 80m;
            dr["chkMoney"] = 1200m;
            dr["chkWorkUserName"] = "王小明";
            Assert.Equal(1, chkActBgtCode.InsertData(dr));

            DataRow r = One(chkActBgtCode.SelectData(null, null, null, "25001", 1, 1));
            Assert.Equal("A", r["chkSourKind"]);
            Assert.Equal("25P01", r["chkPlanCode"]);
            Assert.Equal(113, Convert.ToInt32(r["chkOulYear"]));
            Assert.Equal(80m, Convert.ToDecimal(r["chkPercent"]));
            Assert.Equal(1200m, Convert.ToDecimal(r["chkMoney"]));
            Assert.Equal("王小明", r["chkWorkUserName"]);
            Assert.Equal(DBNull.Value, r["chkOulCode"]);

            r["chkSourKind"] = "B";
            r["chkMoney"] = 3400m;
            r["chkOulCode"] = "25O1";
            // With no clauses, UpdateData writes the row back under its own key, and the plan code
            // it did not touch stays 25P01.
            Assert.Equal(1, chkActBgtCode.UpdateData(null, null, null, null, r));
            DataRow u = One(chkActBgtCode.SelectData(null, null, null, "25001", 1, 1));
            Assert.Equal("B", u["chkSourKind"]);
            Assert.Equal(3400m, Convert.ToDecimal(u["chkMoney"]));
            Assert.Equal("25O1", u["chkOulCode"]);
            Assert.Equal("25P01", u["chkPlanCode"]);

            // A key that matches nothing deletes nothing and returns 0.
            Assert.Equal(0, chkActBgtCode.DeleteData(null, null, null, "25001", 1, 99));
            Assert.Equal(1, chkActBgtCode.DeleteData(null, null, null, "25001", 1, 1));
            // Null check-set and check numbers read every rule of version 25001.
            Assert.Empty(chkActBgtCode.SelectData(null, null, null, "25001", null, null).Rows.Cast<DataRow>());
        }

        [Fact]
        public void RulesAreWrittenFromAnotherRowShapeAndUpdatedOrDeletedByTheCallersConditions()
        {
            // InsertDataV2 takes what the SQL names from a row of another shape; the rest is NULL.
            var src = new DataTable();
            src.Columns.Add("codCodeVer"); src.Columns.Add("chsNo", typeof(int)); src.Columns.Add("chkNo", typeof(int));
            src.Columns.Add("chkBizCode"); src.Columns.Add("chkMoney"); src.Columns.Add("otherColumn");
            // The money text "1,500" is stored as 1500, as the read below checks.
            src.Rows.Add("25004", 1, 1, "B1", "1,500", "x");
            src.Rows.Add("25004", 1, 2, "B1", "", "x");
            src.Rows.Add("25004", 1, 3, "B2", "20", "x");
            foreach (DataRow s in src.Rows) Assert.Equal(1, chkActBgtCode.InsertDataV2(s));
            DataRow r1 = One(chkActBgtCode.SelectData(null, null, null, "25004", 1, 1));
            Assert.Equal(1500m, Convert.ToDecimal(r1["chkMoney"]));
            Assert.Equal(DBNull.Value, r1["chkSourKind"]);

            var cond = new Dictionary<string, object> { { "codCodeVer", "25004" }, { "chsNo", null }, { "chkNo", null }, { "chkBizCode", "B1" }, { "chkMoney", "2,000" } };
            // The caller's clauses pick the two B1 rules (chkNo 1 and 2) and store "2,000" as
            // 2000; chkNo 3, with business code B2, keeps 20.
            Assert.Equal(2, chkActBgtCode.UpdateData("chkMoney = @chkMoney", " AND A.chkBizCode = @chkBizCode", cond, new[] { "chkMoney" }, null));
            DataTable all = chkActBgtCode.SelectData(null, null, "chkNo", "25004", null, null);
            Assert.Equal(new[] { "2000", "2000", "20" }, all.Rows.Cast<DataRow>().Select(r => Convert.ToDecimal(r["chkMoney"]).ToString("0")).ToArray());

            // The delete needs only the condition's parameters.
            cond.Remove("chkMoney");
            Assert.Equal(2, chkActBgtCode.DeleteData(" AND A.chkBizCode = @chkBizCode", cond, null, null, null, null));
            // Only chkNo 3, of business code B2, is left.
            Assert.Equal(3, Convert.ToInt32(One(chkActBgtCode.SelectData(null, null, null, "25004", null, null))["chkNo"]));
        }

        [Fact]
        public void OutlayCodesOfTheSecondLevelWithoutAPlanFreeRuleAreListed()
        {
            // Both tables get 25A at level 1, 25A1 to 25A3 at level 2 and 25A11 at level 3.
            foreach (string t in new[] { "codOutlayCode", "codOutlayCodePN" })
                Db.Exec("INSERT INTO " + t + " (codCodeVer, oulOutlayCode, oulLevel) VALUES ('25002', '25A', 1), ('25002', '25A1', 2), ('25002', '25A2', 2), ('25002', '25A3', 2), ('25002', '25A11', 3)");
            // Rule 1 is on 25A1 with no plan code, rule 2 is on 25A2 with a plan code, and rule 3
            // names 25A3 only in chkOulCodePN.
            DataRow dr = NewRule("25002", 1, 1);
            dr["chkOulYear"] = 25002; dr["chkOulCode"] = "25A1";
            chkActBgtCode.InsertData(dr);
            dr = NewRule("25002", 1, 2);
            dr["chkOulYear"] = 25002; dr["chkOulCode"] = "25A2"; dr["chkPlanCode"] = "25P01";
            chkActBgtCode.InsertData(dr);
            dr = NewRule("25002", 1, 3);
            dr["chkOulYear"] = 25002; dr["chkOulCodePN"] = "25A3";
            chkActBgtCode.InsertData(dr);

            // Levels 1 and 3 are not listed. Of level 2, 25A1 drops out because it has a plan-free
            // rule, 25A2 stays because its rule has a plan code, and 25A3 stays because it is
            // named only in the PN column.
            DataTable dt = chkActBgtCode.SelectInitialByOutlayCodeData(null, null, "oulOutlayCode", "25002");
            Assert.Equal(new[] { "25A2", "25A3" }, dt.Rows.Cast<DataRow>().Select(r => (string)r["oulOutlayCode"]).ToArray());
            Assert.Equal("25002", dt.Rows[0]["codCodeVer"]);

            // The PN list checks chkOulCodePN instead, so 25A3 drops out and 25A1 comes back.
            DataTable pn = chkActBgtCode.SelectInitialByOutlayCodePNData(null, null, "oulOutlayCode", "25002");
            Assert.Equal(new[] { "25A1", "25A2" }, pn.Rows.Cast<DataRow>().Select(r => (string)r["oulOutlayCode"]).ToArray());
        }

        [Fact]
        public void TheRuleWithTheDeepestMatchingCodesIsFoundForTheTempTableRow()
        {
            // These make two chains, 25P > 25P01 > 25P0101 and 25O > 25O1 > 25O101; the temp row
            // carries the deepest code of each.
            Db.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnLevel) VALUES ('25003', '25P', 1), ('25003', '25P01', 2), ('25003', '25P0101', 3)");
            Db.Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulLevel) VALUES ('25003', '25O', 1), ('25003', '25O1', 2), ('25003', '25O101', 3)");
            AddRule("25003", 1, "25P", null, "S1");                      // levels 1 + 3 (the row's outlay code)
            AddRule("25003", 2, "25P01", null, "S2", oulYear: 113);     // levels 2 + 3: the best match
            AddRule("25003", 3, "25P0101", "25O1", "S3", bizCode: "B2"); // other business code
            AddRule("25003", 4, "25P0101", null, "S4", oulYear: 112);   // other outlay year
            AddRule("25003", 5, "25Q", null, "S5");                      // other plan code

            // #chkTemp is local to the connection that creates it, so the query gets this same
            // open connection and a transaction on it.
            using (var cn = Db.Connection())
            {
                cn.Open();
                using (var cm = cn.CreateCommand())
                {
                    // Only the code version, outlay year and the plan, outlay and business codes
                    // are filled; the rest stay NULL.
                    cm.CommandText = "CREATE TABLE #chkTemp (CodeVer varchar(20), OulYear smallint, PlanCode varchar(20), OulCode varchar(20), PlanCodePN varchar(20), OulCodePN varchar(20), BizCode varchar(20), BgtSourCode varchar(20), AccKind varchar(20), BgtDepCode varchar(20));"
                                   + " INSERT INTO #chkTemp (CodeVer, OulYear, PlanCode, OulCode, BizCode) VALUES ('25003', 113, '25P0101', '25O101', 'B1')";
                    cm.ExecuteNonQuery();
                }
                using (var trans = cn.BeginTransaction())
                {
                    // The winning rule's plan 25P01 replaces the row's plan code, while the outlay
                    // code stays 25O101 because rule 2 names none.
                    DataRow r = One(chkActBgtCode.SelectCheckOverBgtData(null, null, null, "#chkTemp", cn, trans));
                    Assert.Equal("S2", r["chkSourKind"]);
                    Assert.Equal("25P01", r["PlanCode"]);
                    Assert.Equal("25O101", r["OulCode"]);
                    Assert.Equal(113, Convert.ToInt32(r["OulYear"]));
                    Assert.Equal("B1", r["BizCode"]);

                    // A row no rule fits comes back as it is, with no rule's kind.
                    new System.Data.SqlClient.SqlCommand("UPDATE #chkTemp SET PlanCode = '25X01'", cn, trans).ExecuteNonQuery();
                    r = One(chkActBgtCode.SelectCheckOverBgtData(null, null, null, "#chkTemp", cn, trans));
                    Assert.Equal("25X01", r["PlanCode"]);
                    Assert.Equal(DBNull.Value, r["chkSourKind"]);
                    trans.Commit();
                }
            }
        }
    }
}
