/*
 * Exercises the travel-plan approval queries and updates of codTrlMember and actPlanApproval
 * against the database. Each test inserts year-113 rows under its own approval or case code, calls
 * one static method and checks the returned table, string or flag. Table runs parameterized SQL,
 * Col flattens one value per row into text, and Ass reads back the inspection rows a case holds.
 * The class is in the xUnit collection named Database, so its tests do not run in parallel with
 * other classes in that collection.
 */
using System;
using System.Data;
using System.Linq;
using DB.TrlPlan.DAT;
using Xunit;

namespace BackEnd.CsTests
{
    [Collection("Database")]
    public class actPlanApprovalTests
    {
        /// <summary>
        /// Applies f to each row and calls ToString on the result, so numbers become text and
        /// DBNull becomes an empty string. Rows keep the table's order, and the array assertions
        /// compare that order.
        /// </summary>
        static string[] Col(DataTable dt, Func<DataRow, object> f) => dt.Rows.Cast<DataRow>().Select(r => f(r).ToString()).ToArray();

        /// <summary>
        /// Sorts by line (acmNo1) and then by sequence (assNo), so a rebuilt set of rows compares
        /// as one fixed array whatever order the rows were inserted in.
        /// </summary>
        static DataTable Ass(int acmNo) => Table("SELECT acmNo1, assNo, assWorkUnitNo, assWorkUserNo FROM actMain1Ass WHERE acmYear = 113 AND acmNo = @p0 ORDER BY acmNo1, assNo", acmNo);

        static DataTable Table(string sql, params object[] values)
        {
            using (var cn = Db.Connection())
            using (var cm = new System.Data.SqlClient.SqlCommand(sql, cn))
            {
                // Parameters are named by position (@p0, @p1, ...) to match the placeholders in
                // the SQL text. AddWithValue infers each SQL type from the CLR value passed.
                for (int i = 0; i < values.Length; i++) cm.Parameters.AddWithValue("@p" + i, values[i]);
                var dt = new DataTable();
                // The adapter opens a closed connection for the fill and closes it again, so the
                // result does not depend on whether Db.Connection returns the connection open.
                new System.Data.SqlClient.SqlDataAdapter(cm).Fill(dt);
                return dt;
            }
        }

        [Fact]
        public void TheMembersOfAnApprovalAreListedAndNarrowedByUser()
        {
            // Approval 20001 has two members, and user u20001 also belongs to 20002, so the
            // filtered call has to narrow by both approval and user.
            Db.Exec("INSERT INTO codTrlMember (acmYear, plnTrlAppCode, codTrlUser, ctmUserName) VALUES (113, '20001', 'u20001', N'林一'), (113, '20001', 'u20002', N'林二'), (113, '20002', 'u20001', N'林一')");

            Assert.Equal(new[] { "林一", "林二" }, Col(codTrlMember.GetTrlMemberDT(113, 20001), r => r["ctmUserName"]));
            // Passing a user leaves only that user's row of the given approval, and the row still
            // carries its plnTrlAppCode.
            Assert.Equal(new[] { "20001=林二" }, Col(codTrlMember.GetTrlMemberDT(113, 20001, "u20002"), r => r["plnTrlAppCode"] + "=" + r["ctmUserName"]));
        }

        [Fact]
        public void TheApprovalsOfAYearAreListedByCodeOrByTripPlan()
        {
            Db.Exec("INSERT INTO actPlanApproval (acmYear, plnTrlAppCode, plnTrlPlanCode, plnTrlAppName, plnModifyFlag) VALUES (113, '20001', 'P20001', N'考察', '0'), (113, '20002', 'P20002', N'開會', '1')");

            // The name column comes back as the code, a space and the stored name, so
            // GetPlanApprovalDT builds it rather than returning plnTrlAppName as stored.
            Assert.Equal(new[] { "20001 考察|P20001" }, Col(actPlanApproval.GetPlanApprovalDT(113, 20001), r => r["plnTrlAppName"] + "|" + r["plnTrlPlanCode"]));
            // A code of -1 with a plan code selects by plan code. The flag '1' shows that the
            // second approval was found.
            Assert.Equal(new[] { "20002 開會|1" }, Col(actPlanApproval.GetPlanApprovalDT(113, -1, "P20002"), r => r["plnTrlAppName"] + "|" + r["plnModifyFlag"]));
        }

        [Fact]
        public void TheMemoOfAnApprovalNamesItsRepresentativeAndWhereHeGoes()
        {
            Db.Exec("INSERT INTO actPlanApproval (acmYear, plnTrlAppCode, plnTrlAppName, appTrlCountry, appTrlCity) VALUES (113, '20003', N'考察', N'日本', N'東京')");
            Db.Exec("INSERT INTO codTrlMember (acmYear, plnTrlAppCode, ctmUserName, ctmDelegateFlag) VALUES (113, '20003', N'李小華', '0'), (113, '20003', N'王大明', '1')");

            // The memo joins the delegate's name, 赴, the country, the city and the approval name.
            // The member whose ctmDelegateFlag is '1' is picked over the one with '0'.
            Assert.Equal("王大明赴日本東京考察", actPlanApproval.GetTrlPlanAppNameDT(113, 20003));
        }

        [Fact]
        public void TheOverBudgetCheckComparesTheCasesOfAnApprovalWithItsBudget()
        {
            // Both budget rows share plan P20004, but only the 50000 row of approval 20004 may
            // count. A sum over the plan would give 140000.
            Db.Exec("INSERT INTO bgtTrlBudget (bgtYear, bgtKind, bgtTrlAppCode, bgtTrlPlanCode, bgtMoney) VALUES (113, '4', '20004', 'P20004', 50000), (113, '4', '20005', 'P20004', 90000)");
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmTrlAppCode, acmMoney) VALUES (113, 20004, '20004', 30000)");

            // 30000 spent against a budget of 50000: an empty string means no overrun.
            Assert.Equal("", actPlanApproval.GetTrlPlanAppOverCheckBudget(113, 20004));

            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmTrlAppCode, acmMoney) VALUES (113, 20005, '20004', 25000)");

            // Case 20005 under the same approval brings the total to 30000 + 25000 = 55000, so
            // spending is summed over every case of the approval. Both amounts are printed with
            // two decimals.
            Assert.Equal("出國計畫已動支 55000.00 元，超過預算 50000.00 元", actPlanApproval.GetTrlPlanAppOverCheckBudget(113, 20004));
        }

        [Fact]
        public void TheInspectionRowsOfACaseLineAreRebuiltFromTheMembersAndDeleted()
        {
            Db.Exec("INSERT INTO codTrlMember (acmYear, plnTrlAppCode, ctmPayUnitNo, ctmPayUserName) VALUES (113, '20006', 'D20001', N'甲'), (113, '20006', 'D20002', N'乙')");
            Db.Exec("INSERT INTO actMain1Ass (acmYear, acmNo, acmNo1, assNo, assWorkUnitNo, assWorkUserNo) VALUES (113, 20006, 0, 1, 'D0', N'丙'), (113, 20006, 1, 1, 'OLD', N'舊')");

            Assert.Equal("Y", actPlanApproval.InsertactMain1AssData(113, 20006, 1, 20006, "tester"));
            Assert.Equal(new[] { "0/1/D0/丙", "1/1/D20001/甲", "1/2/D20002/乙" },
                Col(Ass(20006), r => r["acmNo1"] + "/" + r["assNo"] + "/" + r["assWorkUnitNo"] + "/" + r["assWorkUserNo"]));

            // An approval without members deletes nothing; with members only the rows of line 1 go.
            Assert.Equal("Y", actPlanApproval.DeleteactMain1AssData(113, 20006, 1, 20099, "tester"));
            Assert.Equal(3, Ass(20006).Rows.Count);
            Assert.Equal("Y", actPlanApproval.DeleteactMain1AssData(113, 20006, 1, 20006, "tester"));
            // Only the line-0 row survives the second delete.
            Assert.Equal(new[] { "0/1" }, Col(Ass(20006), r => r["acmNo1"] + "/" + r["assNo"]));
        }

        [Fact]
        public void AModifiedPlanNeedsAProjectNumber()
        {
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmTrlAppCode) VALUES (113, 20007, '20007')");
            Db.Exec("INSERT INTO actPlanApproval (acmYear, plnTrlAppCode, plnModifyFlag) VALUES (113, '20007', '1')");

            // The approval is marked modified ('1') but has no plnModifyPrjNo, so the check fails.
            Assert.False(actPlanApproval.CheckPlanApprovalData(113, 20007));

            Db.Exec("UPDATE actPlanApproval SET plnModifyPrjNo = 1234 WHERE acmYear = 113 AND plnTrlAppCode = '20007'");
            Assert.True(actPlanApproval.CheckPlanApprovalData(113, 20007));
            // A case number that is not there passes the check.
            Assert.True(actPlanApproval.CheckPlanApprovalData(113, 20098));
        }
    }
}
