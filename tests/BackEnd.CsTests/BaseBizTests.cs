using System.Data;
using System.Linq;
using DB.Base.BIZ;
using Xunit;

namespace BackEnd.CsTests
{
    public class BaseBizTests
    {
        [Fact]
        public void WesternDatesBecomeRocDates()
        {
            Assert.Equal("112/03/05", BaseBiz.WDateToCDate("2023/03/05"));
            Assert.Equal("099/12/31", BaseBiz.WDateToCDate("2010/12/31"));
            Assert.Equal("", BaseBiz.WDateToCDate("not a date"));
        }

        [Fact]
        public void BudgetValuesAreDividedRoundedAndGrouped()
        {
            Assert.Equal("1,235", BaseBiz.FormatBudgetValue("1234567", 0, true, 1000));
            Assert.Equal("1,200", BaseBiz.FormatBudgetValue("1200.00", 2));
            Assert.Equal("1,200.50", BaseBiz.FormatBudgetValue("1200.5", 2));
            Assert.Equal("", BaseBiz.FormatBudgetValue("0"));
            Assert.Equal("", BaseBiz.FormatBudgetValue("abc"));
        }

        [Fact]
        public void AmountsAreWrittenInChineseCapitalNumerals()
        {
            Assert.Equal("壹佰貳拾元", BaseBiz.WNumToChtNum(120));
            Assert.Equal("壹萬零伍拾元", BaseBiz.WNumToChtNum(10050));
            Assert.Equal("參萬伍仟元", BaseBiz.WNumToChtNum(35000));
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

            Assert.Equal(new object[] { System.DBNull.Value, "A", "B" }, dt.Rows.Cast<DataRow>().Select(r => r[0]).ToArray());
            Assert.Same(dt, ds.Tables["codes"]);
        }
    }
}
