/*
 * Covers the static helpers of BaseBiz and the DataSetHelper distinct selection through direct
 * calls on fixed inputs. These include date conversion between western and ROC years, amount
 * formatting, Chinese numerals, keyword splitting, lock-date checks, report script text and
 * version-file reading. Only the version fact touches the file system, writing a temp file that it
 * deletes in a finally block.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Web.UI.WebControls;
using DB.Base.BIZ;
using Xunit;

namespace BackEnd.CsTests
{
    public class BaseBizTests
    {
        [Fact]
        public void WesternDatesBecomeRocDates()
        {
            // ROC year is western year minus 1911, zero-padded to three digits: 2023 gives 112 and
            // 2010 gives 099.
            Assert.Equal("112/03/05", BaseBiz.WDateToCDate("2023/03/05"));
            Assert.Equal("099/12/31", BaseBiz.WDateToCDate("2010/12/31"));
            Assert.Equal("", BaseBiz.WDateToCDate("not a date"));
            // Both "-" and "." are accepted as separators, and the year, month and day characters
            // replace the slashes.
            Assert.Equal("112年03月05日", BaseBiz.WDateToCDateStyle1("2023-03-05"));
            Assert.Equal("099年12月31日", BaseBiz.WDateToCDateStyle1("2010.12.31"));
            Assert.Equal("", BaseBiz.WDateToCDateStyle1(null));
        }

        [Fact]
        public void BudgetValuesAreDividedRoundedAndGrouped()
        {
            // 1234567 divided by 1000 is 1234.567. Rounded to 0 places that gives 1235, shown with
            // a thousands separator.
            Assert.Equal("1,235", BaseBiz.FormatBudgetValue("1234567", 0, true, 1000));
            // Two decimals of zero are dropped, while 1200.5 keeps both places as 1,200.50.
            Assert.Equal("1,200", BaseBiz.FormatBudgetValue("1200.00", 2));
            Assert.Equal("1,200.50", BaseBiz.FormatBudgetValue("1200.5", 2));
            // Zero and text that is not a number both give an empty string rather than "0".
            Assert.Equal("", BaseBiz.FormatBudgetValue("0"));
            Assert.Equal("", BaseBiz.FormatBudgetValue("abc"));
        }

        [Fact]
        public void AmountsAreWrittenInChineseCapitalNumerals()
        {
            Assert.Equal("壹佰貳拾元", BaseBiz.WNumToChtNum(120));
            Assert.Equal("壹萬零伍拾元", BaseBiz.WNumToChtNum(10050));
            Assert.Equal("參萬伍仟元", BaseBiz.WNumToChtNum(35000));
            Assert.Equal("壹億元", BaseBiz.WNumToChtNum(100000000));
            Assert.Equal("壹億零伍佰元", BaseBiz.WNumToChtNum(100000500));
            Assert.Equal("一百一十三", BaseBiz.WNumToCNum(113));
            // WNumToCNum writes ○ for the empty tens place and drops trailing zeros, as 300 shows.
            Assert.Equal("一百○五", BaseBiz.WNumToCNum(105));
            Assert.Equal("三百", BaseBiz.WNumToCNum(300));
            Assert.Equal("五", BaseBiz.WNumToCNum(5));
        }

        [Fact]
        public void SelectDistinctKeepsOneRowPerValueInOrder()
        {
            var src = new DataTable();
            src.Columns.Add("code", typeof(string));
            foreach (var v in new object[] { "B", "A", "B", System.DBNull.Value, "A", System.DBNull.Value })
                src.Rows.Add(v);
            var ds = new DataSet();
            DataTable dt = new DataSetHelper(ds).SelectDistinct("codes", src, "code");

            // Distinct values come back sorted with DBNull first, not in first-seen order.
            Assert.Equal(new object[] { System.DBNull.Value, "A", "B" }, dt.Rows.Cast<DataRow>().Select(r => r[0]).ToArray());
            // The result is added to the helper's DataSet under the given table name.
            Assert.Same(dt, ds.Tables["codes"]);
        }

        [Fact]
        public void SelectDistinctOnSeveralFieldsKeepsEachPairOnce()
        {
            var src = new DataTable();
            src.Columns.Add("year", typeof(int));
            src.Columns.Add("code", typeof(string));
            src.Columns.Add("amt", typeof(decimal));
            src.Rows.Add(113, "B", 1m);
            src.Rows.Add(112, "A", 2m);
            src.Rows.Add(113, "B", 3m);
            src.Rows.Add(113, "A", 4m);
            // Rows are ordered by year then code, and each pair appears once however many source
            // rows share it.
            DataTable dt = new DataSetHelper().SelectDistinct(src, new[] { "year", "code" });

            Assert.Equal(new[] { "112A", "113A", "113B" }, dt.Rows.Cast<DataRow>().Select(r => r["year"] + (string)r["code"]).ToArray());
            // Only the named fields become columns; amt is not carried.
            Assert.Equal(2, dt.Columns.Count);
            // An empty field list throws ArgumentNullException.
            Assert.Throws<ArgumentNullException>(() => new DataSetHelper().SelectDistinct(src, new string[0]));
        }

        [Fact]
        public void KeywordStringSplitsIntoNameOperatorValueRows()
        {
            // Operator code 0 becomes " = " and 1 becomes " Like ", while code 2 comes back as
            // "3".
            var arr = (string[,])BaseBiz.SplitStrInArray("acmNo,0,49001;acmMemo,1,rent;acmKind,2,x", ";", ",");
            Assert.Equal(new[] { "acmNo", " = ", "49001" }, new[] { arr[0, 0], arr[0, 1], arr[0, 2] });
            Assert.Equal(new[] { "acmMemo", " Like ", "rent" }, new[] { arr[1, 0], arr[1, 1], arr[1, 2] });
            Assert.Equal(new[] { "acmKind", "3", "x" }, new[] { arr[2, 0], arr[2, 1], arr[2, 2] });

            // With no field separator given, the array still has one row per item, but its cells
            // stay null.
            var bare = (string[,])BaseBiz.SplitStrInArray("a,0,1;b,1,2", ";");
            Assert.Equal(2, bare.GetLength(0));
            Assert.Null(bare[0, 0]);
        }

        [Fact]
        public void LockDateMessagesAndButtons()
        {
            // With first argument "3", a request date before the lock date gives a message. The
            // same date gives none, as does a "2" or an empty lock date.
            Assert.Equal("請示日期不得小於所帳日期。", BaseBiz.CheckLockDate("3", "113/03/05", "113/04/01"));
            Assert.Equal("", BaseBiz.CheckLockDate("3", "113/04/01", "113/04/01"));
            Assert.Equal("", BaseBiz.CheckLockDate("2", "113/03/05", "113/04/01"));
            Assert.Equal("", BaseBiz.CheckLockDate("3", "113/03/05", ""));
            // Month 13 fails the format check whatever the first argument is.
            Assert.Equal("請示日期日期格式錯誤。", BaseBiz.CheckLockDate("2", "113/13/05", "113/04/01"));

            object edit = new Button(), del = new Button();
            // Here the lock date is western, and 2024/04/01 matches 113/04/01, so 113/03/05 falls
            // before it and both buttons are disabled.
            BaseBiz.CheckLockDate("3", "113/03/05", "2024/04/01", ref edit, ref del);
            Assert.False(((Button)edit).Enabled);
            Assert.False(((Button)del).Enabled);

            object edit2 = new Button(), del2 = new Button();
            BaseBiz.CheckLockDate("3", "113/04/02", "2024/04/01", ref edit2, ref del2);
            // Neither a later date nor first argument "1" turns off buttons that start enabled.
            BaseBiz.CheckLockDate("1", "113/03/05", "2024/04/01", ref edit2, ref del2);
            Assert.True(((Button)edit2).Enabled && ((Button)del2).Enabled);
        }

        [Fact]
        public void ReportPopupScriptOpensThePathInANamedWindow()
        {
            Assert.Equal("<script>window.open('Rpt/Report7.aspx?acmNo=49001', 'rpt049','resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=no');</script>",
                BaseBiz.OpenRptInWindows("Rpt/Report7.aspx?acmNo=49001", "rpt049"));
        }

        [Fact]
        public void TextAndVersionFilesAreRead()
        {
            string path = Path.Combine(Path.GetTempPath(), "basebiz049_ver.txt");
            File.WriteAllText(path, "DBBaseBIZ\n[1.0.3] first\nnotes [x]\n[1.0.4] second release\n");
            try
            {
                Assert.Equal("DBBaseBIZ\n[1.0.3] first\nnotes [x]\n[1.0.4] second release\n", BaseBiz.ReadFromTextFile(path));
                string err = null;
                // "notes [x]" is skipped, and the later of the two version lines wins with its
                // brackets kept.
                Assert.Equal("[1.0.4]", BaseBiz.GetSysVer(path, ref err));
                Assert.Null(err);

                string missing = path + ".none";
                // A missing file gives null and puts a message naming the file into err.
                Assert.Null(BaseBiz.GetSysVer(missing, ref err));
                Assert.Contains("basebiz049_ver.txt.none", err);
                // Assert.Throws needs exactly Exception, so the read failure surfaces as the base
                // type.
                Assert.Throws<Exception>(() => BaseBiz.ReadFromTextFile(missing));
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void AccountDateFollowsTheDefaultYear()
        {
            int month = 0, day = 0;
            string wdate = null;
            // When the date's year matches the default year 113, month and day come from the date
            // and wdate becomes 2024/03/05.
            BaseBiz.GetAccountDate("113/03/05", 113, 7, ref month, ref day, ref wdate);
            Assert.Equal((3, 5, "2024/03/05"), (month, day, wdate));
            // A date year before the default year clamps to 1/1, and one after it clamps to 12/31.
            BaseBiz.GetAccountDate("113/03/05", 114, 7, ref month, ref day, ref wdate);
            Assert.Equal((1, 1), (month, day));
            BaseBiz.GetAccountDate("113/03/05", 112, 7, ref month, ref day, ref wdate);
            Assert.Equal((12, 31), (month, day));
            // An empty date gives the passed month 7, day 1 and an empty wdate.
            BaseBiz.GetAccountDate("", 113, 7, ref month, ref day, ref wdate);
            Assert.Equal((7, 1, ""), (month, day, wdate));

            int thisYear = DateTime.Today.Year;
            // For the current ROC year the stop date is the month's last day, with the month
            // unpadded, such as thisYear/2/28 or /2/29.
            Assert.Equal(thisYear + "/2/" + DateTime.DaysInMonth(thisYear, 2), BaseBiz.GetBasicDataStopDate(thisYear - 1911, 2));
            // A year before the current one stops at 12/31 of that year.
            Assert.Equal((thisYear - 1) + "/12/31", BaseBiz.GetBasicDataStopDate(thisYear - 1912, 2));
        }
    }
}
