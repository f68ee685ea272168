using System.Data;
using System.Linq;
using Xunit;

namespace BackEnd.CsTests
{
    [Collection("Database")]
    public class LorveRelTests
    {
        [Fact]
        public void FieldEntriesAreAddedReadForTheirKeyAndTypeAndDeleted()
        {
            var rel = new DB.lorveRel.DAT.lorveRel();
            rel.InsertPayAttPaidFrom("113:501", 1, "受款人", "王小明");
            rel.InsertPayAttPaidFrom("113:501", 1, "金額", "1,200");
            rel.InsertPayAttPaidFrom("113:501", 2, "受款人", "另一報表");

            DataTable dt = rel.GetlorveRelDT("113:501", 1);
            Assert.Equal(new[] { "受款人=王小明", "金額=1,200" }, dt.Rows.Cast<DataRow>().Select(r => r["cysalinFieldName"] + "=" + r["cysalinContent"]).OrderBy(x => x).ToArray());

            rel.DeletePayAttPaidFrom("113:501", 1);
            Assert.Empty(rel.GetlorveRelDT("113:501", 1).Rows.Cast<DataRow>());
            Assert.Single(rel.GetlorveRelDT("113:501", 2).Rows.Cast<DataRow>());
        }
    }
}
