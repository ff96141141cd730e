// Stand-in for Microsoft SQL Server for tries and tests: the T-SQL built-in functions that SQLite lacks,
// registered on the SQLite connection. Dates are kept as text 'yyyy-MM-dd HH:mm:ss.fff', GUIDs as
// upper-case text, bits as 0/1.
using System.Globalization;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

static class Functions
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    /// <summary>
    /// The counter lives in this process only: it restarts at 2000 on each start and is shared by
    /// all databases, unlike SQL Server's per-database rowversion, which survives restarts.
    /// </summary>
    static long _rowVersion = 2000;

    static bool Null(object v) => v is null or DBNull;
    static string Str(object v) => v is byte[] b ? System.Text.Encoding.Unicode.GetString(b) : System.Convert.ToString(v, Inv);
    static string DateText(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);

    public static DateTime ToDate(object v)
    {
        switch (v)
        {
            case DateTime d: return d;
            case long or double: return new DateTime(1900, 1, 1).AddDays(System.Convert.ToDouble(v));
        }
        var s = Str(v).Trim();
        string[] formats = { "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "yyyyMMdd", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd HH:mm:ss", "yyyy-MM-dd HH:mm" };
        if (DateTime.TryParseExact(s, formats, Inv, DateTimeStyles.None, out var r)) return r;
        if (DateTime.TryParse(s, Inv, DateTimeStyles.None, out r)) return r;
        throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
    }

    public static void Register(SqliteConnection c)
    {
        c.CreateFunction("GETDATE", () => DateText(DateTime.Now));
        c.CreateFunction("GETUTCDATE", () => DateText(DateTime.UtcNow));
        c.CreateFunction("NEWID", () => Guid.NewGuid().ToString("D").ToUpperInvariant());
        // A small local engine: it answers as the Express edition (engine edition 4) on this machine.
        c.CreateFunction("SERVERPROPERTY", (string name) => (name ?? "").ToUpperInvariant() switch
        {
            "ENGINEEDITION" => (object)4L,
            "EDITION" => "Express Edition",
            "MACHINENAME" or "SERVERNAME" => Environment.MachineName,
            "PRODUCTVERSION" => "11.0.6000.0",
            _ => DBNull.Value
        });
        c.CreateFunction("RVNEXT", () => { var b = BitConverter.GetBytes(Interlocked.Increment(ref _rowVersion)); Array.Reverse(b); return b; });
        c.CreateFunction("TADD", (object a, object b) => Add(a, b));
        c.CreateFunction("TDIV", (object a, object b) => Divide(a, b));
        c.CreateFunction("TCONVERT", (string type, object v, object style) => Convert(type, v, style));
        c.CreateFunction("TRYCONVERT", (string type, object v, object style) =>
        {
            try { return Convert(type, v, style); } catch (SqlError) { return DBNull.Value; }
        });
        c.CreateFunction("DATEADD", (string part, object n, object d) =>
            Null(n) || Null(d) ? DBNull.Value : (object)DateText(DateAdd(part, System.Convert.ToInt64(n), ToDate(d))));
        c.CreateFunction("DATEDIFF", (string part, object a, object b) =>
            Null(a) || Null(b) ? DBNull.Value : (object)DateDiff(part, ToDate(a), ToDate(b)));
        c.CreateFunction("DATEPART", (string part, object d) => Null(d) ? DBNull.Value : (object)(long)DatePart(part, ToDate(d)));
        c.CreateFunction("DATENAME", (string part, object d) => Null(d) ? DBNull.Value :
            part is "month" or "mm" or "m" ? ToDate(d).ToString("MMMM", Inv) : part is "weekday" or "dw" ? ToDate(d).ToString("dddd", Inv) : (object)DatePart(part, ToDate(d)).ToString(Inv));
        c.CreateFunction("LEN", (object s) => Null(s) ? DBNull.Value : (object)(long)Str(s).TrimEnd(' ').Length);
        // Every string counts two bytes a character, as nvarchar does; for a varchar value SQL
        // Server counts one.
        c.CreateFunction("DATALENGTH", (object s) => Null(s) ? DBNull.Value : (object)(long)(s is byte[] b ? b.Length : Str(s).Length * 2));
        c.CreateFunction("CHARINDEX", (object find, object s) => CharIndex(find, s, 1));
        c.CreateFunction("CHARINDEX", (object find, object s, object start) => CharIndex(find, s, Null(start) ? 1 : System.Convert.ToInt64(start)));
        // A negative length gives an empty string here and in TRIGHT, where SQL Server's LEFT and
        // RIGHT raise error 536.
        c.CreateFunction("TLEFT", (object s, object n) => Null(s) || Null(n) ? DBNull.Value : (object)new string(Str(s).Take((int)Math.Max(0, System.Convert.ToInt64(n))).ToArray()));
        c.CreateFunction("TRIGHT", (object s, object n) => Null(s) || Null(n) ? DBNull.Value : (object)Right(Str(s), (int)System.Convert.ToInt64(n)));
        c.CreateFunction("STUFF", (object s, object start, object len, object repl) =>
        {
            if (Null(s) || Null(start) || Null(len)) return DBNull.Value;
            var t = Str(s); int st = (int)System.Convert.ToInt64(start) - 1, l = (int)System.Convert.ToInt64(len);
            if (st < 0 || st > t.Length) return DBNull.Value;
            return (object)(t[..st] + (Null(repl) ? "" : Str(repl)) + t[Math.Min(t.Length, st + l)..]);
        });
        c.CreateFunction("QUOTENAME", (object s) => Null(s) ? DBNull.Value : (object)("[" + Str(s).Replace("]", "]]") + "]"));
        c.CreateFunction("SPACE", (object n) => Null(n) ? DBNull.Value : (object)new string(' ', (int)System.Convert.ToInt64(n)));
        c.CreateFunction("REPLICATE", (object s, object n) => Null(s) || Null(n) ? DBNull.Value : (object)string.Concat(Enumerable.Repeat(Str(s), (int)System.Convert.ToInt64(n))));
        c.CreateFunction("REVERSE", (object s) => Null(s) ? DBNull.Value : (object)new string(Str(s).Reverse().ToArray()));
        c.CreateFunction("ISNUMERIC", (object s) => Null(s) ? 0L : double.TryParse(Str(s), NumberStyles.Any, Inv, out _) ? 1L : 0L);
        c.CreateFunction("FLOOR", (object x) => Null(x) ? DBNull.Value : x is long ? x : (object)Math.Floor(System.Convert.ToDouble(x)));
        c.CreateFunction("CEILING", (object x) => Null(x) ? DBNull.Value : x is long ? x : (object)Math.Ceiling(System.Convert.ToDouble(x)));
        c.CreateFunction("POWER", (object x, object y) => Null(x) || Null(y) ? DBNull.Value : (object)Math.Pow(System.Convert.ToDouble(x), System.Convert.ToDouble(y)));
        // Only the one-argument form exists. A number wider than ten characters comes back whole,
        // where SQL Server returns ten asterisks.
        c.CreateFunction("STR", (object x) => Null(x) ? DBNull.Value : (object)Math.Round(System.Convert.ToDouble(x)).ToString(Inv).PadLeft(10));
    }

    static object Right(string s, int n) => n <= 0 ? "" : n >= s.Length ? s : s[^n..];

    static object CharIndex(object find, object s, long start)
    {
        if (Null(find) || Null(s)) return DBNull.Value;
        var str = Str(s); int from = (int)Math.Max(0, start - 1);
        if (from > str.Length) return 0L;
        // An empty search string matches at once and gives from + 1, where SQL Server's CHARINDEX
        // returns 0.
        return (long)(str.IndexOf(Str(find), from, StringComparison.OrdinalIgnoreCase) + 1);
    }

    static object Add(object a, object b)
    {
        if (Null(a) || Null(b)) return DBNull.Value;
        if (a is long x && b is long y) return x + y;
        if (a is long or double && b is long or double) return System.Convert.ToDouble(a) + System.Convert.ToDouble(b);
        if (a is byte[] ba && b is byte[] bb) return ba.Concat(bb).ToArray();
        if (a is string sa && b is long or double && !double.TryParse(sa, NumberStyles.Float, Inv, out _) && LooksLikeDate(sa))
            return DateText(ToDate(sa).AddDays(System.Convert.ToDouble(b)));
        if (a is string s1 && b is long or double && double.TryParse(s1, NumberStyles.Float, Inv, out var d1)) return d1 + System.Convert.ToDouble(b);
        if (b is string s2 && a is long or double && double.TryParse(s2, NumberStyles.Float, Inv, out var d2)) return d2 + System.Convert.ToDouble(a);
        // Mismatched operands become text, so 'abc' + 1 gives 'abc1', where SQL Server raises
        // conversion error 245.
        return Str(a) + Str(b);
    }

    static object Divide(object a, object b)
    {
        if (Null(a) || Null(b)) return DBNull.Value;
        if (System.Convert.ToDouble(b) == 0) throw new SqlError(8134, "Divide by zero error encountered.");
        if (a is long x && b is long y) return x / y;
        return System.Convert.ToDouble(a, Inv) / System.Convert.ToDouble(b, Inv);
    }

    static bool LooksLikeDate(string s) => s.Length >= 10 && s[4] == '-' && s[7] == '-';

    static string Part(string part) => part switch
    {
        "yy" or "yyyy" or "year" => "year",
        "qq" or "q" or "quarter" => "quarter",
        "mm" or "m" or "month" => "month",
        "dy" or "y" or "dayofyear" => "dayofyear",
        "dd" or "d" or "day" => "day",
        "wk" or "ww" or "week" => "week",
        "dw" or "weekday" => "weekday",
        "hh" or "hour" => "hour",
        "mi" or "n" or "minute" => "minute",
        "ss" or "s" or "second" => "second",
        "ms" or "millisecond" => "millisecond",
        _ => throw new SqlError(155, $"'{part}' is not a recognized datepart option.", 15)
    };

    static DateTime DateAdd(string part, long n, DateTime d) => Part(part) switch
    {
        "year" => d.AddYears((int)n),
        "quarter" => d.AddMonths(3 * (int)n),
        "month" => d.AddMonths((int)n),
        "week" => d.AddDays(7 * n),
        "hour" => d.AddHours(n),
        "minute" => d.AddMinutes(n),
        "second" => d.AddSeconds(n),
        "millisecond" => d.AddMilliseconds(n),
        _ => d.AddDays(n)
    };

    static long DateDiff(string part, DateTime a, DateTime b) => Part(part) switch
    {
        "year" => b.Year - a.Year,
        "quarter" => (b.Year - a.Year) * 4 + (b.Month - 1) / 3 - (a.Month - 1) / 3,
        "month" => (b.Year - a.Year) * 12 + b.Month - a.Month,
        "week" => (long)Math.Floor((b.Date.AddDays(-(int)b.DayOfWeek) - a.Date.AddDays(-(int)a.DayOfWeek)).TotalDays / 7),
        "hour" => (Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)) / TimeSpan.TicksPerHour,
        "minute" => (Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)) / TimeSpan.TicksPerMinute,
        "second" => (Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)) / TimeSpan.TicksPerSecond,
        "millisecond" => (long)(b - a).TotalMilliseconds,
        _ => (long)(b.Date - a.Date).TotalDays
    };

    static long Trunc(DateTime d, long unit) => d.Ticks - d.Ticks % unit;

    static int DatePart(string part, DateTime d) => Part(part) switch
    {
        "year" => d.Year,
        "quarter" => (d.Month - 1) / 3 + 1,
        "month" => d.Month,
        "dayofyear" => d.DayOfYear,
        "week" => Inv.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstDay, DayOfWeek.Sunday),
        "weekday" => (int)d.DayOfWeek + 1,
        "hour" => d.Hour,
        "minute" => d.Minute,
        "second" => d.Second,
        "millisecond" => d.Millisecond,
        _ => d.Day
    };

    /// <summary>CAST and CONVERT: turns a stored value into what SQLite keeps for the target type.</summary>
    public static object Convert(string typeDecl, object v, object style)
    {
        if (Null(v)) return DBNull.Value;
        var t = SqlType.Parse(typeDecl);
        if (t.IsString)
        {
            string s;
            if (v is string sv && !Null(style) && LooksLikeDate(sv)) s = FormatDate(ToDate(sv), (int)System.Convert.ToInt64(style));
            else if (v is double d) s = d.ToString(Inv);
            else s = Str(v);
            return t.Length > 0 && s.Length > t.Length ? s[..t.Length] : s;
        }
        if (t.IsDate)
        {
            var d = ToDate(v);
            return DateText(t.Name == "date" ? d.Date : t.Name == "smalldatetime" ? d.AddSeconds(30).AddTicks(-(d.AddSeconds(30).Ticks % TimeSpan.TicksPerMinute)) : d);
        }
        try
        {
            switch (t.Name)
            {
                case "int": case "bigint": case "smallint": case "tinyint":
                    // There is no range check per type: CONVERT(tinyint, 300) gives 300, where SQL
                    // Server raises an overflow error.
                    return v is string s1 ? long.Parse(s1.Trim(), Inv) : (long)Math.Truncate(System.Convert.ToDouble(v, Inv));
                case "bit":
                    // A string that is neither 'true' nor a nonzero number gives 0, so 'abc'
                    // becomes 0, where SQL Server fails the conversion.
                    return v is string s2 ? (s2.Equals("true", StringComparison.OrdinalIgnoreCase) || (double.TryParse(s2, NumberStyles.Float, Inv, out var x) && x != 0) ? 1L : 0L)
                        : System.Convert.ToDouble(v, Inv) != 0 ? 1L : 0L;
                case "float": case "real": case "money": case "smallmoney":
                    return System.Convert.ToDouble(v, Inv);
                case "decimal": case "numeric":
                    // Math.Round rounds halves to even, so 2.5 to decimal(2,0) gives 2, where SQL
                    // Server gives 3.
                    return Math.Round(System.Convert.ToDouble(v, Inv), t.Scale);
                case "uniqueidentifier":
                    return Guid.Parse(Str(v)).ToString("D").ToUpperInvariant();
            }
        }
        catch (FormatException)
        {
            throw new SqlError(245, $"Conversion failed when converting the value '{Str(v)}' to data type {t.Name}.");
        }
        if (t.IsBinary || t.IsRowVersion) return v is byte[] ? v : v is long l ? BigEndian(l) : System.Text.Encoding.Unicode.GetBytes(Str(v));
        return v;
    }

    static byte[] BigEndian(long l) { var b = BitConverter.GetBytes(l); Array.Reverse(b); return b; }

    /// <summary>
    /// An unknown style falls to this layout, where SQL Server raises an error. SQL Server's style
    /// 100 also pads a one-digit day with a space, which this layout does not.
    /// </summary>
    static string FormatDate(DateTime d, int style) => style switch
    {
        101 => d.ToString("MM/dd/yyyy", Inv),
        1 => d.ToString("MM/dd/yy", Inv),
        103 => d.ToString("dd/MM/yyyy", Inv),
        3 => d.ToString("dd/MM/yy", Inv),
        104 => d.ToString("dd.MM.yyyy", Inv),
        105 => d.ToString("dd-MM-yyyy", Inv),
        108 or 8 or 24 => d.ToString("HH:mm:ss", Inv),
        110 => d.ToString("MM-dd-yyyy", Inv),
        111 => d.ToString("yyyy/MM/dd", Inv),
        112 => d.ToString("yyyyMMdd", Inv),
        120 or 20 => d.ToString("yyyy-MM-dd HH:mm:ss", Inv),
        121 or 21 or 25 => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv),
        23 => d.ToString("yyyy-MM-dd", Inv),
        126 or 127 => d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv),
        114 or 14 => d.ToString("HH:mm:ss:fff", Inv),
        _ => d.ToString("MMM d yyyy h:mmtt", Inv)
    };
}
