using System.Data;
using System.Linq;
using Xunit;

namespace BackEnd.CsTests
{
    [Collection("Database")]
    public class SignTests
    {
        [Fact]
        public void TheCaseOfAWordNumberIsFoundWithItsVisaLineCount()
        {
            // Case 8001 was signed under word number 11380001; case 8002 is its follow-up, which
            // names 8001's word number as its top word number and has two actVisa1 lines.
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmWordNum) VALUES (113, 8001, 'A1', '11380001')");
            Db.Exec("INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmWordNum, acmTopWordNum) VALUES (113, 8002, 'A2', '11380002', '11380001')");
            Db.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1) VALUES (113, 8002, 1, 0, 1), (113, 8002, 2, 0, 1)");

            DataTable dt = new DB.Sign.DAT.Sign().SelectActMainData(113, "11380002", 0);

            Assert.Single(dt.Rows.Cast<DataRow>());
            DataRow r = dt.Rows[0];
            Assert.Equal("A1", r["acmKidNum"]);
            Assert.Equal(8001, System.Convert.ToInt32(r["acmNoPrv"]));
            Assert.Equal(8002, System.Convert.ToInt32(r["acmNo"]));
            Assert.Equal("11380001", r["acmWordNumPrv"]);
            Assert.Equal(2, System.Convert.ToInt32(r["actVisa1Count"]));
        }

        [Fact]
        public void AnUnknownWordNumberGivesAnEmptyTable()
        {
            Assert.Empty(new DB.Sign.DAT.Sign().SelectActMainData(113, "no-such-number", 0).Rows.Cast<DataRow>());
        }
    }
}
