/*
 * Checks a database-backed store of field name and content entries filed under a text key and a
 * number: reading returns only that pair's entries, and deleting one pair leaves the others.
 */
using System.Data;
using System.Linq;
using Xunit;

namespace BackEnd.CsTests
{
    /// <summary>
    /// Tests in the same xunit collection never run in parallel.
    /// </summary>
    [Collection("Database")]
    public class LorveRelTests
    {
        [Fact]
        public void FieldEntriesAreAddedReadForTheirKeyAndTypeAndDeleted()
        {
            var rel = new DB.lorveRel.DAT.lorveRel();
            rel.InsertPayAttPaidFrom("113:57001", 1, "受款人", "王小明");
            rel.InsertPayAttPaidFrom("113:57001", 1, "金額", "1,200");
            // These rows differ from the first only by number or only by key, so they prove
            // filtering on both.
            rel.InsertPayAttPaidFrom("113:57001", 2, "受款人", "另一報表");
            rel.InsertPayAttPaidFrom("113:57002", 1, "受款人", "另一案");

            DataTable dt = rel.GetlorveRelDT("113:57001", 1);
            // Sorting makes the check independent of row order.
            Assert.Equal(new[] { "受款人=王小明", "金額=1,200" }, dt.Rows.Cast<DataRow>().Select(r => r["cysalinFieldName"] + "=" + r["cysalinContent"]).OrderBy(x => x).ToArray());

            rel.DeletePayAttPaidFrom("113:57001", 1);
            Assert.Empty(rel.GetlorveRelDT("113:57001", 1).Rows.Cast<DataRow>());
            Assert.Equal("另一報表", rel.GetlorveRelDT("113:57001", 2).Rows.Cast<DataRow>().Single()["cysalinContent"]);
            Assert.Equal("另一案", rel.GetlorveRelDT("113:57002", 1).Rows.Cast<DataRow>().Single()["cysalinContent"]);
            // These deletes clean up the remaining rows.
            rel.DeletePayAttPaidFrom("113:57001", 2);
            rel.DeletePayAttPaidFrom("113:57002", 1);
        }
    }
}
