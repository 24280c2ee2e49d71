// Stand-in for SQL Server (see README): value conversions between T-SQL types and what SQLite stores
// (int kinds as integers, decimal and float as reals, strings and datetimes as text 'yyyy-MM-dd HH:mm:ss.fff'),
// and the SQLite functions that the translated queries call.
using System.Globalization;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

sealed class SqlErr(int number, string message) : Exception(message)
{
    public int Number { get; } = number;
}

static class Vals
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    /// <summary>The type of NULL, which gives way to any other type.</summary>
    public static readonly SqlType Null = new(SqlKind.NVarChar, 0, 0, -1);
    public static readonly SqlType Int = new(SqlKind.Int), BigInt = new(SqlKind.BigInt), Str = new(SqlKind.NVarChar),
        Dt = new(SqlKind.DateTime), Float = new(SqlKind.Float), Bit = new(SqlKind.Bit);
    /// <summary>A date (no time): DateTime with Length 1.</summary>
    public static readonly SqlType Date = new(SqlKind.DateTime, Length: 1);

    public static bool IsStr(SqlType t) => t.Kind == SqlKind.NVarChar && t != Null;
    public static bool IsNum(SqlType t) => t.Kind is SqlKind.Int or SqlKind.BigInt or SqlKind.Decimal or SqlKind.Float or SqlKind.Bit;

    static int Rank(SqlKind k) => k switch
    {
        SqlKind.DateTime => 7, SqlKind.Float => 6, SqlKind.Decimal => 5, SqlKind.BigInt => 4,
        SqlKind.Int => 3, SqlKind.Bit => 2, _ => 1
    };

    /// <summary>The type of higher precedence, as SQL Server converts the other one to it.</summary>
    public static SqlType Higher(SqlType a, SqlType b)
    {
        if (a == Null) return b;
        if (b == Null) return a;
        if (a.Kind == SqlKind.Decimal && b.Kind == SqlKind.Decimal)
        {
            int s = Math.Max(a.Scale, b.Scale), p = Math.Min(38, Math.Max(a.Precision - a.Scale, b.Precision - b.Scale) + s);
            return new SqlType(SqlKind.Decimal, (byte)p, (byte)s);
        }
        if (a.Kind == SqlKind.NVarChar && b.Kind == SqlKind.NVarChar) return a.Length == 0 || (b.Length != 0 && a.Length >= b.Length) ? a : b;
        return Rank(a.Kind) >= Rank(b.Kind) ? a : b;
    }

    /// <summary>Decimal form of a number type, for the result type of arithmetic.</summary>
    public static SqlType AsDec(SqlType t) => t.Kind switch
    {
        SqlKind.Decimal => t, SqlKind.BigInt => new(SqlKind.Decimal, 19, 0), SqlKind.Bit => new(SqlKind.Decimal, 1, 0),
        _ => new(SqlKind.Decimal, 10, 0)
    };

    public static SqlType Dec(int p, int s)
    {
        if (p > 38) { int i = p - s; s = Math.Max(38 - i, Math.Min(s, 6)); p = 38; }
        return new SqlType(SqlKind.Decimal, (byte)p, (byte)Math.Min(s, p));
    }

    /// <summary>SQLite text of converting the value of sql from one type to another.</summary>
    public static string Conv(string sql, SqlType from, SqlType to, bool trunc = false)
    {
        if (from == Null) return sql;
        switch (to.Kind)
        {
            case SqlKind.Int or SqlKind.BigInt:
                return from.Kind is SqlKind.Int or SqlKind.BigInt or SqlKind.Bit ? sql : $"tint({sql})";
            case SqlKind.Bit:
                return from.Kind == SqlKind.Bit ? sql : $"tbit({sql})";
            case SqlKind.Decimal:
                return from.Kind == SqlKind.Decimal && from.Scale <= to.Scale || from.Kind is SqlKind.Int or SqlKind.BigInt or SqlKind.Bit
                    ? sql : $"dround({sql},{to.Scale})";
            case SqlKind.Float:
                return from.Kind == SqlKind.Float ? sql : $"tnum({sql})";
            case SqlKind.DateTime:
                return to.Length == 1 ? $"ddate({sql})" : from.Kind == SqlKind.DateTime ? sql : $"dt({sql})";
            default:
                string s = from.Kind switch
                {
                    SqlKind.NVarChar or SqlKind.DateTime => sql,
                    SqlKind.Decimal => $"dstr({sql},{from.Scale})",
                    _ => $"CAST({sql} AS TEXT)"
                };
                return trunc && to.Length > 0 ? $"substr({s},1,{to.Length})" : s;
        }
    }

    /// <summary>Value as SQLite holds it, from a client value (BatchParameter).</summary>
    public static object? ToStore(object? v) => v switch
    {
        null or DBNull => null,
        bool b => b ? 1L : 0L,
        int i => (long)i,
        short i => (long)i,
        byte i => (long)i,
        decimal d => (double)d,
        float f => (double)f,
        DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv),
        _ => v
    };

    public static decimal Num(object v) => v switch
    {
        long l => l,
        double d => (decimal)d,
        string s when decimal.TryParse(s.Trim(), NumberStyles.Float, Inv, out var r) => r,
        string s when s.Trim() == "" => 0,
        _ => throw new SqlErr(245, $"Conversion failed when converting the varchar value '{v}' to data type int.")
    };

    /// <summary>Client value of a stored value for a result column of type t.</summary>
    public static object? ToClient(object? v, SqlType t)
    {
        if (v is null or DBNull) return null;
        switch (t.Kind)
        {
            case SqlKind.Int: return (int)Math.Truncate(Num(v));
            case SqlKind.BigInt: return (long)Math.Truncate(Num(v));
            case SqlKind.Bit: return Num(v) != 0;
            case SqlKind.Decimal: return Math.Round(Num(v), t.Scale, MidpointRounding.AwayFromZero);
            case SqlKind.Float: return v is double d ? d : (double)Num(v);
            case SqlKind.DateTime: return ParseDt(v);
            default:
                return v switch { string s => s, long l => l.ToString(Inv), double x => x.ToString(Inv), _ => v.ToString() };
        }
    }

    public static DateTime ParseDt(object v)
    {
        if (v is long or double) return new DateTime(1900, 1, 1).AddDays((double)Num(v));
        var s = ((string)v).Trim();
        if (s == "") return new DateTime(1900, 1, 1);
        if (DateTime.TryParseExact(s, "yyyy-MM-dd HH:mm:ss.fff", Inv, DateTimeStyles.None, out var d)) return d;
        if (s.Length == 8 && DateTime.TryParseExact(s, "yyyyMMdd", Inv, DateTimeStyles.None, out d)) return d;
        if (DateTime.TryParse(s, Inv, DateTimeStyles.NoCurrentDateDefault | DateTimeStyles.AllowWhiteSpaces, out d))
            return d.Year == 1 ? new DateTime(1900, 1, 1).Add(d.TimeOfDay) : d;
        throw new SqlErr(241, "Conversion failed when converting date and/or time from character string.");
    }

    /// <summary>
    /// Datetimes keep whole milliseconds here. SQL Server's datetime rounds them to steps of about
    /// 3.33 ms, giving endings of .000, .003 or .007.
    /// </summary>
    static string Iso(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);

    static DateTime? D(object? v) => v is null or DBNull ? null : ParseDt(v);

    /// <summary>
    /// Quarter and week are missing here, so datepart with them raises error 155 in this stub,
    /// while SQL Server returns a value.
    /// </summary>
    static int Part(string part, DateTime d) => part.ToLowerInvariant() switch
    {
        "year" or "yy" or "yyyy" => d.Year, "month" or "mm" or "m" => d.Month, "day" or "dd" or "d" => d.Day,
        "hour" or "hh" => d.Hour, "minute" or "mi" or "n" => d.Minute, "second" or "ss" or "s" => d.Second,
        "weekday" or "dw" => (int)d.DayOfWeek + 1, "dayofyear" or "dy" or "y" => d.DayOfYear,
        "millisecond" or "ms" => d.Millisecond,
        _ => throw new SqlErr(155, $"'{part}' is not a recognized datepart option.")
    };

    /// <summary>
    /// Quarter, week and millisecond are missing here, so datediff with them raises error 155 in
    /// this stub, while SQL Server counts those boundaries.
    /// </summary>
    static long Diff(string part, DateTime a, DateTime b) => part.ToLowerInvariant() switch
    {
        "year" or "yy" or "yyyy" => b.Year - a.Year,
        "month" or "mm" or "m" => (b.Year - a.Year) * 12 + b.Month - a.Month,
        "day" or "dd" or "d" => (long)(b.Date - a.Date).TotalDays,
        "hour" or "hh" => (long)(Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)).TotalHours,
        "minute" or "mi" or "n" => (long)(Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)).TotalMinutes,
        "second" or "ss" or "s" => (long)(Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)).TotalSeconds,
        _ => throw new SqlErr(155, $"'{part}' is not a recognized datediff option.")
    };

    static DateTime Trunc(DateTime d, long ticks) => new(d.Ticks - d.Ticks % ticks);

    /// <summary>
    /// Quarter, week and millisecond are missing here, so dateadd with them raises error 155 in
    /// this stub, while SQL Server adds them.
    /// </summary>
    static DateTime Add(string part, long n, DateTime d) => part.ToLowerInvariant() switch
    {
        "year" or "yy" or "yyyy" => d.AddYears((int)n), "month" or "mm" or "m" => d.AddMonths((int)n),
        "day" or "dd" or "d" => d.AddDays(n), "hour" or "hh" => d.AddHours(n), "minute" or "mi" or "n" => d.AddMinutes(n),
        "second" or "ss" or "s" => d.AddSeconds(n),
        _ => throw new SqlErr(155, $"'{part}' is not a recognized dateadd option.")
    };

    static object? Fail(Exception e) => throw new Exception(e is SqlErr x ? $"{x.Number}|{x.Message}" : e.Message);

    static object? Guard(Func<object?> f) { try { return f(); } catch (Exception e) { return Fail(e); } }

    /// <summary>The collation and functions the translated queries use.</summary>
    public static void Register(SqliteConnection db)
    {
        var cmp = CultureInfo.InvariantCulture.CompareInfo;
        db.CreateCollation("CI", (a, b) => cmp.Compare(a.TrimEnd(' '), b.TrimEnd(' '), CompareOptions.IgnoreCase));
        db.CreateFunction("getdate", () => Iso(DateTime.Now), false);
        db.CreateFunction("dt", (object? v) => Guard(() => D(v) is { } d ? Iso(d) : null));
        db.CreateFunction("ddate", (object? v) => Guard(() => D(v) is { } d ? Iso(d.Date) : null));
        // dround returns a double, so a decimal value keeps only double precision (about 15 to 17
        // significant digits). SQL Server's decimal keeps up to 38 digits exactly.
        db.CreateFunction("dround", (object? v, long s) => Guard(() => v is null or DBNull ? null
            : (double)Math.Round(Num(v), (int)s, MidpointRounding.AwayFromZero)));
        db.CreateFunction("tint", (object? v) => Guard(() => v is null or DBNull ? null : (long)Math.Truncate(Num(v))));
        db.CreateFunction("tbit", (object? v) => Guard(() => v is null or DBNull ? null : v is string s && bool.TryParse(s, out var b) ? (b ? 1L : 0L) : Num(v) != 0 ? 1L : 0L));
        db.CreateFunction("tnum", (object? v) => Guard(() => v is null or DBNull ? null : (double)Num(v)));
        db.CreateFunction("idiv", (object? a, object? b) => Guard(() => a is null or DBNull || b is null or DBNull ? null
            : Num(b) == 0 ? throw new SqlErr(8134, "Divide by zero error encountered.") : (long)Math.Truncate(Num(a) / Num(b))));
        db.CreateFunction("fdiv", (object? a, object? b) => Guard(() => a is null or DBNull || b is null or DBNull ? null
            : Num(b) == 0 ? throw new SqlErr(8134, "Divide by zero error encountered.") : (double)(Num(a) / Num(b))));
        db.CreateFunction("dstr", (object? v, long s) => v is null or DBNull ? null
            : Math.Round(Num(v), (int)s, MidpointRounding.AwayFromZero).ToString("F" + s, Inv));
        // A negative length gives an empty string in this stub for both tleft and tright. SQL
        // Server's LEFT and RIGHT raise an invalid length error instead.
        db.CreateFunction("tleft", (string? s, long n) => s == null ? null : s.Substring(0, (int)Math.Clamp(n, 0, s.Length)));
        db.CreateFunction("tright", (string? s, long n) => s == null ? null : s.Substring(s.Length - (int)Math.Clamp(n, 0, s.Length)));
        db.CreateFunction("datepart", (string p, object? v) => Guard(() => D(v) is { } d ? (long)Part(p, d) : null));
        db.CreateFunction("datename", (string p, object? v) => Guard(() => D(v) is not { } d ? null
            : p.ToLowerInvariant() is "dw" or "weekday" ? d.DayOfWeek.ToString()
            : p.ToLowerInvariant() is "month" or "mm" or "m" ? d.ToString("MMMM", Inv) : Part(p, d).ToString(Inv)));
        db.CreateFunction("datediff", (string p, object? a, object? b) => Guard(() => D(a) is { } x && D(b) is { } y ? Diff(p, x, y) : null));
        db.CreateFunction("dateadd", (string p, object? n, object? v) => Guard(() => D(v) is { } d && n is not (null or DBNull)
            ? Iso(Add(p, (long)Num(n), d)) : null));
    }
}
