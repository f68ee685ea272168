// Stands in for the outside library MyDataPager: the page a list shows, written from the parts' call sites.
namespace MyDataPager
{
    public class MyDataPager
    {
        /// <summary>Rows on one page.</summary>
        public int PageSize { get; set; }
        /// <summary>The page shown, from 1.</summary>
        public int CurrentPage { get; set; }
        /// <summary>How many rows the whole list has.</summary>
        public int DataQty { get; set; }
    }
}
