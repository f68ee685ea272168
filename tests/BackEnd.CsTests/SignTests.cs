/*
 * Checks two queries of DB.Sign.DAT.Sign against the shared test database. SelectActMainData is
 * given a year and a follow-up case's word number. The test expects one row that joins the
 * follow-up with the earlier case its acmTopWordNum names, plus a count of the follow-up's
 * actVisa1 lines. SelectSysMenuData takes an optional dictionary of search values and returns the
 * sysMenuBase rows whose alias holds each non-empty value.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Xunit;

namespace BackEnd.CsTests
{
    /// <summary>Part 059 (DBSignDAT): sign-off case lookup and the menu list. Keys 59001..59999.</summary>
    [Collection("Database")]
    public class SignTests
    {
        [Fact]
        public void TheCaseOfAWordNumberIsFoundWithItsVisaLineCount()
        {
            // Case 59001 was signed under word number 11359001; case 59002 is its follow-up, which
            // names 59001's word number as its top word number and has two actVisa1 lines.
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmWordNum) VALUES (113, 59001, 'A1', '11359001')");
            // acmTopWordNum '11359001' is the link the lookup follows back to case 59001.
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmWordNum, acmTopWordNum) VALUES (113, 59002, 'A2', '11359002', '11359001')");
            Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1) VALUES (113, 59002, 1, 0, 1), (113, 59002, 2, 0, 1)");

            // The lookup is by the follow-up's own word number, not by the word number of 59001.
            DataTable dt = new DB.Sign.DAT.Sign().SelectActMainData(113, "11359002", 0);

            Assert.Single(dt.Rows.Cast<DataRow>());
            DataRow r = dt.Rows[0];
            // acmKidNum and acmNoPrv come from the earlier case (A1, 59001), acmNo comes from the
            // follow-up, and the count of 2 comes from the follow-up's two actVisa1 rows.
            Assert.Equal("A1", r["acmKidNum"]);
            Assert.Equal(59001, System.Convert.ToInt32(r["acmNoPrv"]));
            Assert.Equal(59002, System.Convert.ToInt32(r["acmNo"]));
            Assert.Equal("11359001", r["acmWordNumPrv"]);
            Assert.Equal(2, System.Convert.ToInt32(r["actVisa1Count"]));
        }

        [Fact]
        public void AnUnknownWordNumberGivesAnEmptyTable()
        {
            // An empty table, not null, is expected, since Rows is read directly from the result.
            Assert.Empty(new DB.Sign.DAT.Sign().SelectActMainData(113, "no-such-number", 0).Rows.Cast<DataRow>());
        }

        [Fact]
        public void TheMenuIsListedWholeOrNarrowedByEveryGivenSearchValue()
        {
            Db.Exec("INSERT INTO sysMenuBase (PK_MnuNo, mnuUrl, mnuAlias) VALUES ('59001', 'Sign59A.aspx', N'簽核059甲表'), ('59002', 'Sign59B.aspx', N'簽核059乙表'), ('59003', 'Other59.aspx', N'其他059甲表')");
            var sign = new DB.Sign.DAT.Sign();
            // Keeps only the 59… keys and sorts them, so menu rows from other tests and the row
            // order don't affect the comparison.
            System.Func<DataTable, string[]> mine = dt => dt.Rows.Cast<DataRow>().Where(r => r["PK_MnuNo"].ToString().StartsWith("59"))
                .Select(r => r["PK_MnuNo"] + " " + r["mnuUrl"]).OrderBy(x => x).ToArray();

            Assert.Equal(new[] { "59001 Sign59A.aspx", "59002 Sign59B.aspx", "59003 Other59.aspx" }, mine(sign.SelectSysMenuData(null)));
            // Each given value must appear in the alias; an empty value adds no condition.
            Assert.Equal(new[] { "59001 Sign59A.aspx", "59002 Sign59B.aspx" },
                mine(sign.SelectSysMenuData(new Dictionary<string, string> { { "acmDataSoure", "簽核059" }, { "DataType", "" } })));
            // Only the alias of 59001, 簽核059甲表, holds all three values: 59002 lacks 甲 and 59003
            // lacks 簽核059.
            Assert.Equal(new[] { "59001 Sign59A.aspx" },
                mine(sign.SelectSysMenuData(new Dictionary<string, string> { { "acmDataSoure", "簽核059" }, { "FormName", "甲" }, { "modType", "表" } })));
        }
    }
}
