/*
 * Seeds a main row, domestic lines and one foreign line under two absence numbers, then checks
 * what TrlData.getTrlData returns for one of them. It must give one row per line of the requested
 * number only, each with its day total in TotalMoney and the main row's memo. The rows are sorted
 * by month ascending and, within a month, by day descending.
 */
using System;
using System.Data;
using System.Linq;
using DB.BriraVia.DAT;
using Xunit;

namespace BackEnd.CsTests
{
    [Collection("Database")]
    public class TrlDataTests
    {
        /// <summary>
        /// Request 113042001A: two identical taxi rides on 3/5 (300 each), a night's stay with a
        /// high-speed rail ticket on 3/6 (2000 + 1490), and a foreign flight with living cost and
        /// fees on 2/20 (30000 + 5000 + 800 + 200 + 100 + 50 + 1000 + 300 + 20).
        /// </summary>
        [Fact]
        public void TheDayTotalsOfDomesticAndForeignLinesComeOutByMonthThenLatestDayFirst()
        {
            Db.Exec("INSERT INTO z_trldatamain (acptrlabsenceno, acptrlkind, acptrlmemo) VALUES ('113042001A', '2', '赴東京開會'), ('113042002A', '1', '他案')");
            Db.Exec(@"INSERT INTO z_trldomesticdtl (acptrlabsenceno, acptrlseq, acdtrlmonth, acdtrlday, acdtrldesc, acdTrlThsrc, acdtrltcar, acdtrlttrain, acdTrlTBoats, acdTrlFMisce, acdTrlStay, acdtrlswitht)
                      VALUES ('113042001A', 1, 3, 5, '計程車', 0, 300, 0, 0, 0, 0, 0), ('113042001A', 2, 3, 5, '計程車', 0, 300, 0, 0, 0, 0, 0),
                             ('113042001A', 3, 3, 6, '住宿', 1490, 0, 0, 0, 0, 2000, 0), ('113042002A', 1, 3, 6, '住宿', 0, 0, 0, 0, 0, 9999, 0)");
            Db.Exec(@"INSERT INTO z_trlforeigndtl (acptrlabsenceno, acptrlseq, acdtrlmonth, acdtrlday, acdtrldesc, acdTrlTAir, acdTrlTBoats, acdtrltrail, acdtrllivingcost, acdTrlFAgency, acdTrlFInsurance, acdtrlfadmin, acdTrlFEntertain, acdTrlFMisce)
                      VALUES ('113042001A', 1, 2, 20, '機票', 30000, 800, 200, 5000, 100, 50, 1000, 300, 20)");

            DataTable dt = new TrlData().getTrlData("113042001A");

            // The foreign total is 30000 + 800 + 200 + 5000 + 100 + 50 + 1000 + 300 + 20 = 37470,
            // and the 3/6 stay is 2000 + 1490 = 3490. The two identical taxi lines stay as
            // separate rows, and the 9999 stay of 113042002A is absent.
            Assert.Equal(new[] { "2/20 機票 37470", "3/6 住宿 3490", "3/5 計程車 300", "3/5 計程車 300" },
                dt.Rows.Cast<DataRow>().Select(r => $"{r["acdtrlmonth"]}/{r["acdtrlday"]} {r["acdtrldesc"]} {Convert.ToDecimal(r["TotalMoney"]):0}").ToArray());
            Assert.All(dt.Rows.Cast<DataRow>(), r => Assert.Equal("赴東京開會", r["acptrlmemo"]));
        }
    }
}
