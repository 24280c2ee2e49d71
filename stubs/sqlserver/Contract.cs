// Stand-in for SQL Server (see README): the types that the TDS front end (Tds*.cs) and the
// T-SQL engine (Engine*.cs) share. Not a general SQL Server: it carries what the parts send.
namespace SqlServerStandIn;

public enum SqlKind { Int, BigInt, Decimal, Float, Bit, NVarChar, DateTime }

/// <summary>Precision and Scale for Decimal; Length in characters for NVarChar (0 = max).</summary>
public sealed record SqlType(SqlKind Kind, byte Precision = 18, byte Scale = 0, int Length = 0);

public sealed record ResultColumn(string Name, SqlType Type);

/// <summary>Row values are int, long, decimal, double, bool, string, DateTime or null, as the column's kind says.</summary>
public sealed class ResultSet
{
    public List<ResultColumn> Columns { get; } = new();
    public List<object?[]> Rows { get; } = new();
}

/// <summary>A parameter of an sp_executesql call; Name keeps its leading @.</summary>
public sealed record BatchParameter(string Name, SqlType Type, object? Value, bool IsOutput);

public sealed record SqlFailure(int Number, byte Class, byte State, string Message, int Line);

/// <summary>What one batch gave, in order: ResultSet items and RowsAffected items (one a statement);
/// Error set when a statement failed, which ended the batch.</summary>
public sealed class BatchResult
{
    public List<object> Items { get; } = new();
    public SqlFailure? Error { get; set; }
    /// <summary>Values of the OUTPUT parameters of an sp_executesql call, by name with @.</summary>
    public Dictionary<string, object?> OutputValues { get; } = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>Set when the batch changed the session's database (USE).</summary>
    public string? NewDatabase { get; set; }
}

public sealed record RowsAffected(int Count);
