// Stands in for SQL Server: T-SQL data types, and the conversions between them that the engine
// applies to the values SQLite keeps (dates are kept as text 'yyyy-MM-dd HH:mm:ss.fff').
using System.Globalization;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

/// <summary>A T-SQL type such as int, varchar(10), decimal(18,2) or datetime.</summary>
sealed class SqlType
{
    public readonly string Name;      // lower case base name
    public readonly int Length;       // characters or bytes; -1 for max; 0 when not given
    public readonly int Precision, Scale;

    public SqlType(string name, int length = 0, int precision = 0, int scale = 0)
    {
        Name = name.ToLowerInvariant(); Length = length; Precision = precision; Scale = scale;
    }

    static readonly Regex Pattern = new(@"^\s*\[?(\w+)\]?\s*(?:\(\s*(max|\d+)\s*(?:,\s*(\d+)\s*)?\)|\s(max)\b)?", RegexOptions.IgnoreCase);

    /// <summary>Reads a type name as written in T-SQL or as kept in the SQLite schema; null when it is no T-SQL type.</summary>
    public static SqlType Parse(string text)
    {
        if (string.IsNullOrWhiteSpace(text)) return null;
        var m = Pattern.Match(text);
        if (!m.Success) return null;
        string name = m.Groups[1].Value.ToLowerInvariant();
        if (!Known.Contains(name)) return null;
        int a = 0, b = 0;
        if (m.Groups[2].Success) a = m.Groups[2].Value.Equals("max", StringComparison.OrdinalIgnoreCase) ? -1 : int.Parse(m.Groups[2].Value);
        if (m.Groups[4].Success) a = -1;
        if (m.Groups[3].Success) b = int.Parse(m.Groups[3].Value);
        if (name is "decimal" or "numeric") return new SqlType(name, 0, a == 0 ? 18 : a, b);
        return new SqlType(name, a);
    }

    static readonly HashSet<string> Known = new()
    {
        "bit", "tinyint", "smallint", "int", "bigint", "decimal", "numeric", "money", "smallmoney", "float", "real",
        "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname", "datetime", "smalldatetime", "date", "datetime2", "time",
        "binary", "varbinary", "image", "uniqueidentifier", "xml", "sql_variant", "timestamp", "rowversion", "datetimeoffset"
    };

    public bool IsInteger => Name is "bit" or "tinyint" or "smallint" or "int" or "bigint";
    public bool IsExact => Name is "decimal" or "numeric" or "money" or "smallmoney";
    public bool IsFloat => Name is "float" or "real";
    public bool IsNumeric => IsInteger || IsExact || IsFloat;
    public bool IsString => Name is "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "sysname" or "xml" or "uniqueidentifier";
    public bool IsDate => Name is "datetime" or "smalldatetime" or "date" or "datetime2" or "datetimeoffset";
    public bool IsBinary => Name is "binary" or "varbinary" or "image" or "timestamp" or "rowversion";

    /// <summary>Data type precedence: the higher one wins when two types meet (UNION, CASE, comparisons).</summary>
    public int Precedence => Name switch
    {
        "datetimeoffset" => 40, "datetime2" => 39, "datetime" => 38, "smalldatetime" => 37, "date" => 36, "time" => 35,
        "float" => 34, "real" => 33, "decimal" or "numeric" => 32, "money" => 31, "smallmoney" => 30, "bigint" => 29,
        "int" => 28, "smallint" => 27, "tinyint" => 26, "bit" => 25, "ntext" => 24, "text" => 23, "image" => 22,
        "uniqueidentifier" => 20, "nvarchar" or "sysname" => 19, "nchar" => 18, "varchar" => 17, "char" => 16, _ => 10
    };

    public override string ToString() =>
        Name is "decimal" or "numeric" ? $"{Name}({Precision},{Scale})"
        : Length == -1 ? $"{Name}(max)" : Length > 0 ? $"{Name}({Length})" : Name;

    public static readonly SqlType Int = new("int"), BigInt = new("bigint"), Float = new("float"), NVarChar = new("nvarchar", -1),
        VarChar = new("varchar", -1), DateTime = new("datetime"), Money = new("money"), Bit = new("bit"), VarBinary = new("varbinary", -1);

    /// <summary>The type of a value as SQLite returns it, when nothing better is known.</summary>
    public static SqlType OfValue(object v) => v switch
    {
        long or int or short => BigInt,
        double or float or decimal => Float,
        byte[] => VarBinary,
        _ => NVarChar
    };
}

/// <summary>A failure the engine reports to the client as an SQL Server error with its number.</summary>
sealed class SqlError : Exception
{
    public readonly int Number;
    public readonly byte Class;
    [ThreadStatic] static SqlError _pending;
    public SqlError(int number, string message, byte cls = 16) : base(message) { Number = number; Class = cls; _pending = this; }

    /// <summary>The last error raised on this thread (inside a SQLite function it reaches the engine only as text); cleared.</summary>
    public static SqlError TakePending() { var e = _pending; _pending = null; return e; }
}

/// <summary>Conversions with T-SQL rules over the values SQLite keeps.</summary>
static class SqlConvert
{
    public const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly string[] Months = { "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec" };

    static readonly Regex YmdRx = new(@"^(\d{4})[-/.](\d{1,2})[-/.](\d{1,2})(?:[ T]+(.*))?$");
    static readonly Regex MdyRx = new(@"^(\d{1,2})[-/.](\d{1,2})[-/.](\d{4})(?:[ T]+(.*))?$");
    static readonly Regex CompactRx = new(@"^(\d{4})(\d{2})(\d{2})(?:[ T]+(.*))?$");
    static readonly Regex TimeRx = new(@"^(\d{1,2}):(\d{1,2})(?::(\d{1,2})(?:[.:](\d{1,7}))?)?\s*([AaPp][Mm])?$");
    static readonly Regex MonRx = new(@"^([A-Za-z]{3})\w*\s+(\d{1,2}),?\s+(\d{4})(?:\s+(.*))?$");

    /// <summary>Reads date text as SQL Server does (ymd with - / ., yyyymmdd, mdy, Mon dd yyyy; optional time); blank is 1900-01-01.</summary>
    public static bool TryParseDate(string s, out DateTime d)
    {
        d = default;
        s = s.Trim();
        if (s.Length == 0) { d = new DateTime(1900, 1, 1); return true; }
        int y, m, day; string time;
        Match r;
        if ((r = YmdRx.Match(s)).Success) { y = int.Parse(r.Groups[1].Value); m = int.Parse(r.Groups[2].Value); day = int.Parse(r.Groups[3].Value); time = r.Groups[4].Value; }
        else if ((r = CompactRx.Match(s)).Success) { y = int.Parse(r.Groups[1].Value); m = int.Parse(r.Groups[2].Value); day = int.Parse(r.Groups[3].Value); time = r.Groups[4].Value; }
        else if ((r = MdyRx.Match(s)).Success) { m = int.Parse(r.Groups[1].Value); day = int.Parse(r.Groups[2].Value); y = int.Parse(r.Groups[3].Value); time = r.Groups[4].Value; }
        else if ((r = MonRx.Match(s)).Success)
        {
            m = Array.FindIndex(Months, x => x.Equals(r.Groups[1].Value, StringComparison.OrdinalIgnoreCase)) + 1;
            day = int.Parse(r.Groups[2].Value); y = int.Parse(r.Groups[3].Value); time = r.Groups[4].Value;
        }
        else if ((r = TimeRx.Match(s)).Success) { y = 1900; m = 1; day = 1; time = s; }
        else return false;
        if (y < 1 || y > 9999 || m < 1 || m > 12 || day < 1 || day > DateTime.DaysInMonth(y, m)) return false;
        d = new DateTime(y, m, day);
        if (!string.IsNullOrWhiteSpace(time))
        {
            var t = TimeRx.Match(time.Trim());
            if (!t.Success) return false;
            int h = int.Parse(t.Groups[1].Value), mi = int.Parse(t.Groups[2].Value), sec = t.Groups[3].Success ? int.Parse(t.Groups[3].Value) : 0;
            double frac = t.Groups[4].Success ? double.Parse("0." + t.Groups[4].Value, Inv) : 0;
            if (t.Groups[5].Success) { bool pm = t.Groups[5].Value.StartsWith("p", StringComparison.OrdinalIgnoreCase); if (h == 12) h = 0; if (pm) h += 12; }
            if (h > 23 || mi > 59 || sec > 59) return false;
            d = d.AddHours(h).AddMinutes(mi).AddSeconds(sec).AddTicks((long)Math.Round(frac * TimeSpan.TicksPerSecond));
        }
        return true;
    }

    public static string DateText(DateTime d) => d.ToString(DateFormat, Inv);

    /// <summary>A value kept for a date column as a DateTime; null when it is no date.</summary>
    public static DateTime? AsDate(object v)
    {
        switch (v)
        {
            case null: return null;
            case string s: return TryParseDate(s, out var d) ? d : null;
            case long l: return new DateTime(1900, 1, 1).AddDays(l);
            case double f: return new DateTime(1900, 1, 1).AddDays(f);
            default: return null;
        }
    }

    /// <summary>CONVERT/CAST to the T-SQL type; style as in CONVERT's third argument; fromDate tells a date source.</summary>
    public static object Convert(object v, SqlType t, int? style, bool fromDate, string fromType = null)
    {
        if (v == null) return null;
        if (t.IsInteger)
        {
            long n;
            switch (v)
            {
                case long l: n = l; break;
                case double f: n = (long)Math.Truncate(f); break;
                case byte[]: throw Fail(v, t);
                default:
                    string s = ((string)v).Trim();
                    if (s.Length == 0) n = 0;
                    else if (!long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, out n))
                    {
                        if (t.Name == "bit" && bool.TryParse(s, out var b)) n = b ? 1 : 0;
                        else throw Fail(v, t);
                    }
                    break;
            }
            if (t.Name == "bit") n = n != 0 ? 1 : 0;
            // No range check follows, so CONVERT(tinyint, 300) gives 300 here, unlike SQL Server,
            // which raises arithmetic overflow error 220.
            return n;
        }
        if (t.IsExact || t.IsFloat)
        {
            double f;
            switch (v)
            {
                case long l: f = l; break;
                case double d: f = d; break;
                case byte[]: throw Fail(v, t);
                default:
                    string s = ((string)v).Trim();
                    if (t.Name is "money" or "smallmoney") s = s.Replace(",", "");
                    if (s.Length == 0) { if (t.IsFloat || t.Name is "money" or "smallmoney") { f = 0; break; } throw Fail(v, t); }
                    // Text that does not parse fails with error 245 here, unlike SQL Server, which
                    // reports error 8114 when converting varchar to numeric or float.
                    if (!double.TryParse(s, NumberStyles.Float, Inv, out f)) throw Fail(v, t);
                    break;
            }
            // Only the scale is applied, and the value stays a double. A value with more digits
            // than the precision allows is kept, unlike SQL Server, which raises arithmetic
            // overflow error 8115.
            if (t.IsExact) f = Math.Round(f, t.Name is "money" or "smallmoney" ? 4 : t.Scale, MidpointRounding.AwayFromZero);
            if (t.IsExact && f == Math.Floor(f) && Math.Abs(f) < 1e15) return (long)f;
            return f;
        }
        if (t.IsDate)
        {
            DateTime? d = v is string s ? (TryParseDate(s, out var dd) ? dd : throw new SqlError(241, "Conversion failed when converting date and/or time from character string.")) : AsDate(v);
            if (d == null) throw Fail(v, t);
            var x = d.Value;
            if (t.Name == "date") x = x.Date;
            if (t.Name == "smalldatetime") x = new DateTime(x.Year, x.Month, x.Day, x.Hour, x.Minute, 0).AddMinutes(x.Second >= 30 ? 1 : 0);
            // A datetime keeps its milliseconds as parsed, unlike SQL Server, which rounds
            // datetime to steps of .000, .003 and .007 seconds, so 12:00:00.001 would read back
            // there as 12:00:00.000.
            return DateText(x);
        }
        if (t.IsBinary)
            return v switch { byte[] b => b, string s => System.Text.Encoding.Unicode.GetBytes(s), long l => BitConverter.GetBytes(l).Reverse().ToArray(), _ => throw Fail(v, t) };
        // character types
        string text;
        if (v is string str && (fromDate || style is not null and not 0) && IsDateText(str) && TryParseDate(str, out var dt))
            text = FormatDate(dt, style ?? 0);
        else if (v is long or double && SqlType.Parse(fromType) is { IsExact: true } ft)
            // money as 0.00 (style 1: with commas, 2: four digits); decimal with its scale
            text = System.Convert.ToDouble(v, Inv).ToString(ft.Name is "money" or "smallmoney" ? (style == 1 ? "#,0.00" : style == 2 ? "0.0000" : "0.00") : "F" + ft.Scale, Inv);
        else text = ToText(v, style);
        int len = t.Length > 0 ? t.Length : (t.Length == 0 && t.Name is "char" or "varchar" or "nchar" or "nvarchar" ? 30 : -1);
        if (len > 0 && text.Length > len) text = text.Substring(0, len);
        if (t.Name is "char" or "nchar" && len > 0 && text.Length < len) text = text.PadRight(len);
        return text;
    }

    static readonly Regex CanonRx = new(@"^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d{3}$");
    /// <summary>True for the text the stand-in keeps dates as.</summary>
    public static bool IsDateText(string s) => CanonRx.IsMatch(s);

    static SqlError Fail(object v, SqlType t) =>
        new(245, $"Conversion failed when converting the {(v is string ? "varchar" : "numeric")} value '{ToText(v, null)}' to data type {t.Name}.");

    /// <summary>A value as T-SQL writes it in text.</summary>
    public static string ToText(object v, int? style = null) => v switch
    {
        null => null,
        string s => s,
        long l => style is 1 ? l.ToString("#,0", Inv) : l.ToString(Inv),
        double f => style is 1 ? f.ToString("#,0.00", Inv) : (f == Math.Floor(f) && Math.Abs(f) < 1e15 ? ((long)f).ToString(Inv) : f.ToString("0.############", Inv)),
        byte[] b => "0x" + System.Convert.ToHexString(b),
        _ => System.Convert.ToString(v, Inv)
    };

    public static string FormatDate(DateTime d, int style)
    {
        string hm12 = $"{(d.Hour % 12 == 0 ? 12 : d.Hour % 12)}:{d.Minute:00}{(d.Hour < 12 ? "AM" : "PM")}";
        // Styles 9, 109, 13, 113, 130 and 131, which SQL Server accepts for dates, fall to the
        // last case here and raise error 281.
        return style switch
        {
            0 or 100 => $"{Months[d.Month - 1]} {d.Day,2} {d.Year} {hm12,7}",
            1 => d.ToString("MM/dd/yy", Inv), 101 => d.ToString("MM/dd/yyyy", Inv),
            2 => d.ToString("yy.MM.dd", Inv), 102 => d.ToString("yyyy.MM.dd", Inv),
            3 => d.ToString("dd/MM/yy", Inv), 103 => d.ToString("dd/MM/yyyy", Inv),
            4 => d.ToString("dd.MM.yy", Inv), 104 => d.ToString("dd.MM.yyyy", Inv),
            5 => d.ToString("dd-MM-yy", Inv), 105 => d.ToString("dd-MM-yyyy", Inv),
            6 => $"{d:dd} {Months[d.Month - 1]} {d:yy}", 106 => $"{d:dd} {Months[d.Month - 1]} {d.Year}",
            7 => $"{Months[d.Month - 1]} {d:dd}, {d:yy}", 107 => $"{Months[d.Month - 1]} {d:dd}, {d.Year}",
            8 or 108 or 24 => d.ToString("HH:mm:ss", Inv),
            10 => d.ToString("MM-dd-yy", Inv), 110 => d.ToString("MM-dd-yyyy", Inv),
            11 => d.ToString("yy/MM/dd", Inv), 111 => d.ToString("yyyy/MM/dd", Inv),
            12 => d.ToString("yyMMdd", Inv), 112 => d.ToString("yyyyMMdd", Inv),
            14 or 114 => d.ToString("HH:mm:ss:fff", Inv),
            20 or 120 => d.ToString("yyyy-MM-dd HH:mm:ss", Inv),
            21 or 121 or 25 => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv),
            23 => d.ToString("yyyy-MM-dd", Inv),
            126 or 127 => d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv),
            _ => throw new SqlError(281, $"{style} is not a valid style number when converting from datetime to a character string.")
        };
    }
}
