// Stands in for the outside library ShareFunc (DBConvert): date conversions written from the parts' call sites.
// A year below 1000 is a ROC year (western year - 1911).
using System;
using System.Globalization;

namespace ShareFunc
{
    public static class DBConvert
    {
        /// <summary>The date written as year/month/day (ROC or western year); null when the text is not a date.</summary>
        public static DateTime? ToDate(string value)
        {
            string[] parts = (value ?? "").Trim().Split(new[] { '/', '-', '.' }, StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length != 3 || !int.TryParse(parts[0], out int y) || !int.TryParse(parts[1], out int m) || !int.TryParse(parts[2], out int d))
                return null;
            if (y < 1000) y += 1911;
            if (m < 1 || m > 12 || d < 1 || y > 9999 || d > DateTime.DaysInMonth(y, m)) return null;
            return new DateTime(y, m, d);
        }

        /// <summary>The first ("1") or last ("2") day of the month in the year (ROC or western).</summary>
        public static DateTime MonthToDate(int month, int year, string kind)
        {
            if (year < 1000) year += 1911;
            return kind == "2" ? new DateTime(year, month, DateTime.DaysInMonth(year, month)) : new DateTime(year, month, 1);
        }
    }
}
