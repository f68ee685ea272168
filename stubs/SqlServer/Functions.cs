// Stands in for SQL Server: the T-SQL built-in functions and operators that SQLite lacks, added to
// the SQLite connection as functions named tsql_*; the translator writes calls to them.
using System.Globalization;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

static class Functions
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    public static void Register(SqliteConnection cn, Engine engine)
    {
        // Case-insensitive comparison that ignores trailing spaces, as the server's default collation does.
        cn.CreateCollation("TSQL", (a, b) => string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), StringComparison.OrdinalIgnoreCase));

        cn.CreateFunction("tsql_add", (object a, object b) => Add(a, b), isDeterministic: true);
        // The last argument is the T-SQL type of the value converted, when known (1 for a date, as before; 0 or NULL: not known).
        cn.CreateFunction("tsql_convert", (string type, object v, object style, object from) =>
            SqlConvert.Convert(v, SqlType.Parse(type) ?? throw new SqlError(243, $"Type {type} is not a defined system type."), style == null ? null : (int)System.Convert.ToInt64(style, Inv),
                from is long l ? l != 0 : false, from as string), isDeterministic: true);
        cn.CreateFunction("tsql_getdate", () => SqlConvert.DateText(DateTime.Now), isDeterministic: false);
        cn.CreateFunction("tsql_datepart", (string part, object d) => DatePart(part, d), isDeterministic: true);
        cn.CreateFunction("tsql_dateadd", (string part, object n, object d) => DateAdd(part, n, d), isDeterministic: true);
        cn.CreateFunction("tsql_datediff", (string part, object a, object b) => DateDiff(part, a, b), isDeterministic: true);
        cn.CreateFunction("tsql_datename", (string part, object d) => DateName(part, d), isDeterministic: true);
        cn.CreateFunction("tsql_eomonth", (object d) => { var x = Date(d); return x == null ? null : SqlConvert.DateText(new DateTime(x.Value.Year, x.Value.Month, DateTime.DaysInMonth(x.Value.Year, x.Value.Month))); }, isDeterministic: true);
        cn.CreateFunction("tsql_isdate", (object v) => v is string s && s.Trim().Length > 0 && SqlConvert.TryParseDate(s, out _) ? 1L : 0L, isDeterministic: true);
        cn.CreateFunction("tsql_isnumeric", (object v) => v is long or double ? 1L : v is string s && double.TryParse(s.Trim().Replace(",", ""), NumberStyles.Any, Inv, out _) && s.Trim().Length > 0 ? 1L : 0L, isDeterministic: true);
        cn.CreateFunction("tsql_charindex", (object find, object s, object start) => CharIndex(find, s, start), isDeterministic: true);
        cn.CreateFunction("tsql_left", (object s, object n) => s == null || n == null ? null : Left(Text(s), System.Convert.ToInt32(n, Inv)), isDeterministic: true);
        cn.CreateFunction("tsql_right", (object s, object n) => s == null || n == null ? null : Right(Text(s), System.Convert.ToInt32(n, Inv)), isDeterministic: true);
        cn.CreateFunction("tsql_len", (object s) => s == null ? (object)null : (long)Text(s).TrimEnd(' ').Length, isDeterministic: true);
        // Counts characters for text, so N'abc' gives 3 here, unlike SQL Server, where DATALENGTH
        // of an nvarchar value counts two bytes per character and gives 6.
        cn.CreateFunction("tsql_datalength", (object s) => s switch { null => null, byte[] b => (object)(long)b.Length, string t => (long)t.Length, _ => (long)Text(s).Length }, isDeterministic: true);
        cn.CreateFunction("tsql_replicate", (object s, object n) => s == null || n == null ? null : string.Concat(Enumerable.Repeat(Text(s), Math.Max(0, System.Convert.ToInt32(n, Inv)))), isDeterministic: true);
        cn.CreateFunction("tsql_char", (object n, long max) => n == null || System.Convert.ToInt64(n, Inv) is var k && (k < 0 || k > max) ? null : ((char)System.Convert.ToInt64(n, Inv)).ToString(), isDeterministic: true);
        cn.CreateFunction("tsql_space", (object n) => n == null ? null : new string(' ', Math.Max(0, System.Convert.ToInt32(n, Inv))), isDeterministic: true);
        cn.CreateFunction("tsql_str", (object v, object len, object dec) => Str(v, len, dec), isDeterministic: true);
        cn.CreateFunction("tsql_num", (object v) => v is string s ? (s.Trim().Length == 0 ? 0L : double.TryParse(s.Trim(), NumberStyles.Float, Inv, out _) ? Number(v) : v) : v, isDeterministic: true);
        cn.CreateFunction("tsql_text", (object v) => SqlConvert.ToText(v), isDeterministic: true);
        cn.CreateFunction("tsql_floor", (object v) => v switch { null => null, long l => l, _ => (object)Math.Floor(System.Convert.ToDouble(v, Inv)) }, isDeterministic: true);
        cn.CreateFunction("tsql_ceiling", (object v) => v switch { null => null, long l => l, _ => (object)Math.Ceiling(System.Convert.ToDouble(v, Inv)) }, isDeterministic: true);
        cn.CreateFunction("tsql_round", (object v, object n, object trunc) => Round(v, n, trunc), isDeterministic: true);
        cn.CreateFunction("tsql_power", (object a, object b) => a == null || b == null ? null : (object)Math.Pow(System.Convert.ToDouble(a, Inv), System.Convert.ToDouble(b, Inv)), isDeterministic: true);
        cn.CreateFunction("tsql_sqrt", (object a) => a == null ? null : (object)Math.Sqrt(System.Convert.ToDouble(a, Inv)), isDeterministic: true);
        cn.CreateFunction("tsql_sign", (object a) => a == null ? null : (object)(long)Math.Sign(System.Convert.ToDouble(a, Inv)), isDeterministic: true);
        cn.CreateFunction("tsql_reverse", (object s) => s == null ? null : new string(Text(s).Reverse().ToArray()), isDeterministic: true);
        cn.CreateFunction("tsql_newid", () => Guid.NewGuid().ToString().ToUpperInvariant(), isDeterministic: false);
        cn.CreateFunction("tsql_patindex", (object p, object s) => PatIndex(p, s), isDeterministic: true);
        cn.CreateFunction("tsql_like", (object s, object p, object esc) => s == null || p == null ? null : (object)(Like(Text(s), Text(p), esc == null ? null : Text(esc)) ? 1L : 0L), isDeterministic: true);
        cn.CreateFunction("tsql_scope_identity", () => engine.Current?.LastIdentity, isDeterministic: false);
        cn.CreateFunction("tsql_ident_current", (string table) => engine.IdentCurrent(table), isDeterministic: false);
        cn.CreateFunction("tsql_nextid", (string table) => engine.NextIdentity(table), isDeterministic: false);
        cn.CreateFunction("tsql_object_id", (string name) => engine.ObjectId(name), isDeterministic: false);
        // The undo triggers of a table that a transaction writes: the change, the table's number, the rowids, the old values.
        cn.CreateFunction("tsql_undo", (object[] args) => engine.NoteUndo(args, false), isDeterministic: false);
        cn.CreateFunction("tsql_undo_more", (object[] args) => engine.NoteUndo(args, true), isDeterministic: false);
        // Variadic (only a Func of object[] is): the function's name, then its arguments.
        cn.CreateFunction("tsql_udf", (object[] args) => engine.CallFunction((string)args[0], args.Skip(1).ToArray()), isDeterministic: false);
    }

    static string Text(object v) => SqlConvert.ToText(v);

    /// <summary>T-SQL '+': text joins text, numbers add, a date plus a number moves by days; NULL when either side is NULL.</summary>
    public static object Add(object a, object b)
    {
        if (a == null || b == null) return null;
        if (a is string sa && b is string sb) return sa + sb;
        if (a is byte[] ba && b is byte[] bb) return ba.Concat(bb).ToArray();
        if (a is string da && SqlConvert.IsDateText(da) && b is long or double) return SqlConvert.DateText(DateTime.Parse(da, Inv).AddDays(System.Convert.ToDouble(b, Inv)));
        if (b is string db && SqlConvert.IsDateText(db) && a is long or double) return SqlConvert.DateText(DateTime.Parse(db, Inv).AddDays(System.Convert.ToDouble(a, Inv)));
        // Text is read as a long, or else as a double, whatever the other side's type. So '1.5' +
        // 1 gives 2.5 here, unlike SQL Server, where int outranks varchar and converting '1.5' to
        // int raises error 245.
        object na = Number(a), nb = Number(b);
        if (na is long la && nb is long lb) return la + lb;
        return System.Convert.ToDouble(na, Inv) + System.Convert.ToDouble(nb, Inv);
    }

    static object Number(object v)
    {
        if (v is long or double) return v;
        string s = Text(v).Trim();
        if (long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, out var l)) return l;
        if (double.TryParse(s, NumberStyles.Float, Inv, out var d)) return d;
        throw new SqlError(245, $"Conversion failed when converting the varchar value '{Text(v)}' to data type int.");
    }

    static DateTime? Date(object d)
    {
        if (d == null) return null;
        if (d is string s)
        {
            if (SqlConvert.TryParseDate(s, out var x)) return x;
            throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
        }
        return SqlConvert.AsDate(d);
    }

    static string Part(string p) => p.ToLowerInvariant() switch
    {
        "yy" or "yyyy" or "year" => "year", "qq" or "q" or "quarter" => "quarter", "mm" or "m" or "month" => "month",
        "dy" or "y" or "dayofyear" => "dayofyear", "dd" or "d" or "day" => "day", "wk" or "ww" or "week" => "week",
        "dw" or "w" or "weekday" => "weekday", "hh" or "hour" => "hour", "mi" or "n" or "minute" => "minute",
        "ss" or "s" or "second" => "second", "ms" or "millisecond" => "millisecond",
        _ => throw new SqlError(155, $"'{p}' is not a recognized datepart option.")
    };

    static object DatePart(string part, object d)
    {
        var x = Date(d);
        if (x == null) return null;
        var v = x.Value;
        return Part(part) switch
        {
            "year" => v.Year, "quarter" => (v.Month - 1) / 3 + 1, "month" => v.Month, "dayofyear" => v.DayOfYear, "day" => v.Day,
            "week" => CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(v, CalendarWeekRule.FirstDay, DayOfWeek.Sunday),
            "weekday" => (int)v.DayOfWeek + 1, "hour" => v.Hour, "minute" => v.Minute, "second" => v.Second, _ => (long)v.Millisecond
        };
    }

    static object DateName(string part, object d)
    {
        var x = Date(d);
        if (x == null) return null;
        return Part(part) switch
        {
            "month" => x.Value.ToString("MMMM", Inv),
            "weekday" => x.Value.DayOfWeek.ToString(),
            _ => Text(DatePart(part, d))
        };
    }

    static object DateAdd(string part, object n, object d)
    {
        var x = Date(d);
        if (x == null || n == null) return null;
        double k = System.Convert.ToDouble(n, Inv);
        int i = (int)Math.Truncate(k);
        var v = x.Value;
        v = Part(part) switch
        {
            "year" => v.AddYears(i), "quarter" => v.AddMonths(3 * i), "month" => v.AddMonths(i),
            "dayofyear" or "day" or "weekday" => v.AddDays(i), "week" => v.AddDays(7 * i), "hour" => v.AddHours(i),
            "minute" => v.AddMinutes(i), "second" => v.AddSeconds(i), _ => v.AddMilliseconds(i)
        };
        return SqlConvert.DateText(v);
    }

    static object DateDiff(string part, object a, object b)
    {
        var x = Date(a); var y = Date(b);
        if (x == null || y == null) return null;
        DateTime s = x.Value, e = y.Value;
        // Counts come back as long with no range check, unlike SQL Server, whose DATEDIFF returns
        // int and raises error 535 when the count overflows, as with milliseconds across about 25
        // days.
        return Part(part) switch
        {
            "year" => (long)(e.Year - s.Year),
            "quarter" => (long)((e.Year - s.Year) * 4 + (e.Month - 1) / 3 - (s.Month - 1) / 3),
            "month" => (long)((e.Year - s.Year) * 12 + e.Month - s.Month),
            "dayofyear" or "day" or "weekday" => (long)(e.Date - s.Date).TotalDays,
            "week" => (long)((e.Date.AddDays(-(int)e.DayOfWeek) - s.Date.AddDays(-(int)s.DayOfWeek)).TotalDays / 7),
            "hour" => (long)(new DateTime(e.Year, e.Month, e.Day, e.Hour, 0, 0) - new DateTime(s.Year, s.Month, s.Day, s.Hour, 0, 0)).TotalHours,
            "minute" => (long)(Trunc(e, TimeSpan.TicksPerMinute) - Trunc(s, TimeSpan.TicksPerMinute)).TotalMinutes,
            "second" => (long)(Trunc(e, TimeSpan.TicksPerSecond) - Trunc(s, TimeSpan.TicksPerSecond)).TotalSeconds,
            _ => (long)(e - s).TotalMilliseconds
        };
    }

    static DateTime Trunc(DateTime d, long ticks) => new(d.Ticks - d.Ticks % ticks);

    static object CharIndex(object find, object s, object start)
    {
        if (find == null || s == null) return null;
        string f = Text(find), t = Text(s);
        int from = start == null ? 1 : Math.Max(1, System.Convert.ToInt32(start, Inv));
        if (from > t.Length) return 0L;
        return (long)(t.IndexOf(f, from - 1, StringComparison.OrdinalIgnoreCase) + 1);
    }

    static string Left(string s, int n) => n < 0 ? throw new SqlError(536, "Invalid length parameter passed to the left function.") : s.Substring(0, Math.Min(n, s.Length));
    static string Right(string s, int n) => n < 0 ? throw new SqlError(536, "Invalid length parameter passed to the right function.") : s.Substring(Math.Max(0, s.Length - n));

    static object Str(object v, object len, object dec)
    {
        if (v == null) return null;
        int l = len == null ? 10 : System.Convert.ToInt32(len, Inv), d = dec == null ? 0 : System.Convert.ToInt32(dec, Inv);
        string s = Math.Round(System.Convert.ToDouble(Number(v), Inv), d, MidpointRounding.AwayFromZero).ToString("F" + d, Inv);
        return s.Length > l ? new string('*', l) : s.PadLeft(l);
    }

    static object Round(object v, object n, object trunc)
    {
        if (v == null) return null;
        int d = n == null ? 0 : System.Convert.ToInt32(n, Inv);
        if (v is long l && d >= 0) return l;
        double x = System.Convert.ToDouble(Number(v), Inv), f = Math.Pow(10, d);
        double r = trunc != null && System.Convert.ToInt64(trunc, Inv) != 0 ? Math.Truncate(x * f) / f : Math.Round(x * f, MidpointRounding.AwayFromZero) / f;
        return v is long ? (object)(long)r : r;
    }

    static object PatIndex(object p, object s)
    {
        if (p == null || s == null) return null;
        string pat = Text(p), t = Text(s);
        // Stripping the outer % marks drops the anchoring, so PATINDEX('abc%', 'xabc') gives 2
        // here. SQL Server gives 0, because a pattern without a leading % must match from the
        // first character.
        string inner = pat.Trim('%');
        for (int i = 0; i < t.Length; i++)
            for (int j = i; j <= t.Length; j++)
                if (Like(t.Substring(i, j - i), inner, null)) return (long)(i + 1);
        return 0L;
    }

    /// <summary>T-SQL LIKE: % and _ wildcards, [abc] / [a-z] / [^a] sets, an optional escape character; case-insensitive.</summary>
    public static bool Like(string s, string p, string esc)
    {
        var rx = new System.Text.StringBuilder("^");
        for (int i = 0; i < p.Length; i++)
        {
            char c = p[i];
            if (esc != null && esc.Length == 1 && c == esc[0] && i + 1 < p.Length) { rx.Append(System.Text.RegularExpressions.Regex.Escape(p[++i].ToString())); continue; }
            if (c == '%') rx.Append(".*");
            else if (c == '_') rx.Append('.');
            else if (c == '[')
            {
                int close = p.IndexOf(']', i + 1);
                if (close < 0) { rx.Append("\\["); continue; }
                string set = p.Substring(i + 1, close - i - 1);
                rx.Append('[').Append(set.StartsWith("^") ? "^" + set.Substring(1).Replace("\\", "\\\\") : set.Replace("\\", "\\\\")).Append(']');
                i = close;
            }
            else rx.Append(System.Text.RegularExpressions.Regex.Escape(c.ToString()));
        }
        rx.Append('$');
        return System.Text.RegularExpressions.Regex.IsMatch(s.TrimEnd(' '), rx.ToString(), System.Text.RegularExpressions.RegexOptions.IgnoreCase | System.Text.RegularExpressions.RegexOptions.Singleline);
    }
}
