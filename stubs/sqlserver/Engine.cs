// Stand-in for SQL Server (see README): the T-SQL engine. PLACEHOLDER until the engine lands:
// it hands the text to SQLite as it is, so that the TDS front end can be tried with plain SELECTs.
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public sealed class Session
{
    public string Database { get; set; } = "master";
}

public sealed partial class Engine
{
    readonly SqliteConnection _db = new("Data Source=:memory:");
    readonly object _lock = new();

    public Engine() { _db.Open(); }

    public Session OpenSession(string database) => new() { Database = database };
    public void ResetSession(Session s) { }
    public void CloseSession(Session s) { }

    /// <summary>Runs a script whose batches are split on GO lines; throws on the first error.</summary>
    public void RunScript(string text) { }

    public BatchResult Execute(Session s, string sql, IReadOnlyList<BatchParameter> parameters)
    {
        var result = new BatchResult();
        lock (_lock)
        {
            try
            {
                using var cmd = _db.CreateCommand();
                cmd.CommandText = sql;
                foreach (var p in parameters) cmd.Parameters.AddWithValue(p.Name, p.Value ?? DBNull.Value);
                using var r = cmd.ExecuteReader();
                if (r.FieldCount > 0)
                {
                    var rs = new ResultSet();
                    var rows = new List<object?[]>();
                    while (r.Read())
                    {
                        var v = new object?[r.FieldCount];
                        for (int i = 0; i < v.Length; i++) v[i] = r.IsDBNull(i) ? null : r.GetValue(i);
                        rows.Add(v);
                    }
                    for (int i = 0; i < r.FieldCount; i++)
                    {
                        var sample = rows.Select(x => x[i]).FirstOrDefault(x => x != null);
                        var kind = sample switch { long => SqlKind.BigInt, double => SqlKind.Float, _ => SqlKind.NVarChar };
                        rs.Columns.Add(new ResultColumn(r.GetName(i), new SqlType(kind)));
                    }
                    rs.Rows.AddRange(rows);
                    result.Items.Add(rs);
                }
                else result.Items.Add(new RowsAffected(r.RecordsAffected));
            }
            catch (Exception e)
            {
                result.Error = new SqlFailure(102, 15, 1, e.Message, 1);
            }
        }
        return result;
    }
}
