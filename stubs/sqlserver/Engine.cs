// Stand-in for SQL Server (see README): the T-SQL engine. It parses each batch with ScriptDom, runs the
// procedural statements itself (DECLARE, SET, IF, EXEC of stored procedures, scalar functions, ...) and hands
// every query to one in-memory SQLite connection after translating it (EngineQuery.cs). The login's database
// is SQLite's main schema; tempdb and vrptempdb are attached schemas. It carries what the parts send, no more.
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

public sealed class Session
{
    public string Database { get; set; } = "master";
    internal int Id;
    internal bool NoCount;
    internal TableInfo? IdentityInsert;
    internal readonly Dictionary<string, TableInfo> Locals = new(StringComparer.OrdinalIgnoreCase);
}

sealed class ColInfo
{
    public string Name = "";
    public SqlType Type = Vals.Str;
    public bool Identity, NotNull;
    public ScalarExpression? Default;
}

sealed class TableInfo
{
    public string Name = "", Schema = "main", SqlName = "";
    public int Id;
    public List<ColInfo> Cols = new();
    public List<(string Name, bool Pk, List<string> Cols)> Uniques = new();
    public QueryExpression? View;
    public string Ref => Engine.Q(Schema) + "." + Engine.Q(SqlName);

    public ColInfo Col(string name) => Cols.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        ?? throw new SqlErr(207, $"Invalid column name '{name}'.");
}

sealed class Var
{
    public SqlType T = Vals.Str;
    public object? V;
}

sealed class Frame(Session s, BatchResult r)
{
    public readonly Session S = s;
    public readonly BatchResult R = r;
    public readonly Dictionary<string, Var> Vars = new(StringComparer.OrdinalIgnoreCase);
    public int RowCount;
    public bool Returned;
    public Var? Ret;

    public Var Var(string name) => Vars.TryGetValue(name, out var v) ? v : throw new SqlErr(137, $"Must declare the scalar variable \"{name}\".");
}

public sealed partial class Engine
{
    readonly SqliteConnection _db = new("Data Source=:memory:");
    readonly object _lock = new();
    readonly Dictionary<string, TableInfo> _tables = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, ProcedureStatementBody> _procs = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, FunctionStatementBody> _funcs = new(StringComparer.OrdinalIgnoreCase);
    int _nextId = 1000, _nextSession;
    object? _lastIdentity;

    public Engine()
    {
        _db.Open();
        Vals.Register(_db);
        Sql("ATTACH DATABASE ':memory:' AS tempdb; ATTACH DATABASE ':memory:' AS vrptempdb", new());
    }

    public Session OpenSession(string database)
    {
        lock (_lock) return new Session { Database = database, Id = ++_nextSession };
    }

    public void ResetSession(Session s)
    {
        lock (_lock)
        {
            foreach (var t in s.Locals.Values) Sql("DROP TABLE " + t.Ref, new());
            s.Locals.Clear();
            s.NoCount = false;
            s.IdentityInsert = null;
        }
    }

    public void CloseSession(Session s) => ResetSession(s);

    /// <summary>Runs a script whose batches are split on GO lines; throws on the first error.</summary>
    public void RunScript(string text)
    {
        var s = OpenSession("master");
        foreach (var batch in Regex.Split(text, @"^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
        {
            if (batch.Trim() == "") continue;
            var r = Execute(s, batch, Array.Empty<BatchParameter>());
            if (r.Error != null) throw new InvalidOperationException(r.Error.Message);
        }
        CloseSession(s);
    }

    public BatchResult Execute(Session s, string sql, IReadOnlyList<BatchParameter> parameters)
    {
        var result = new BatchResult();
        // One lock covers every batch of every session, so batches run one at a time, while SQL
        // Server runs sessions concurrently.
        lock (_lock)
        {
            var f = new Frame(s, result);
            try
            {
                foreach (var p in parameters) f.Vars[p.Name] = new Var { T = p.Type, V = Vals.ToStore(p.Value) };
                var script = (TSqlScript)new TSql160Parser(false).Parse(new StringReader(sql), out var errors);
                if (errors.Count > 0)
                {
                    var near = Regex.Match(sql[Math.Min(errors[0].Offset, sql.Length)..], @"^\s*(\w+|\S)").Groups[1].Value;
                    throw new SqlErr(102, near == "" ? "Incorrect syntax near the end of the batch." : $"Incorrect syntax near '{near}'.");
                }
                if (script.Batches.Count > 1) throw new SqlErr(102, "Incorrect syntax near 'GO'.");
                foreach (var b in script.Batches)
                    foreach (var st in b.Statements)
                        if (!f.Returned) Run(st, f);
                foreach (var p in parameters.Where(p => p.IsOutput))
                    result.OutputValues[p.Name] = Vals.ToClient(f.Vars[p.Name].V, p.Type);
            }
            catch (Exception e)
            {
                result.Error = Failure(e);
            }
        }
        return result;
    }

    SqlFailure Failure(Exception e)
    {
        if (e is SqlErr x) return new SqlFailure(x.Number, 16, 1, x.Message, 1);
        var m = e.Message;
        if (e is SqliteException)
        {
            var mm = Regex.Match(m, @"'(.*)'\.?$", RegexOptions.Singleline);
            if (mm.Success) m = mm.Groups[1].Value;
            var n = Regex.Match(m, @"^(\d+)\|(.*)$", RegexOptions.Singleline);
            if (n.Success) return new SqlFailure(int.Parse(n.Groups[1].Value), 16, 1, n.Groups[2].Value, 1);
            n = Regex.Match(m, @"NOT NULL constraint failed: (.*)\.(.*)$");
            if (n.Success)
                return new SqlFailure(515, 16, 2, $"Cannot insert the value NULL into column '{n.Groups[2].Value}', table '{n.Groups[1].Value}'; column does not allow nulls. INSERT fails.", 1);
        }
        return new SqlFailure(50000, 16, 1, m, 1);
    }

    // ---------- SQLite ----------

    SqliteCommand Cmd(string sql, Dictionary<string, object?> ps)
    {
        var c = _db.CreateCommand();
        c.CommandText = sql;
        foreach (var (k, v) in ps) c.Parameters.AddWithValue(k, v ?? DBNull.Value);
        return c;
    }

    int Sql(string sql, Dictionary<string, object?> ps)
    {
        using var c = Cmd(sql, ps);
        return c.ExecuteNonQuery();
    }

    object? Scalar(string sql, Dictionary<string, object?> ps)
    {
        using var c = Cmd(sql, ps);
        var v = c.ExecuteScalar();
        return v is DBNull ? null : v;
    }

    internal Var Eval(ScalarExpression x, Frame f, SqlType? to = null)
    {
        var tx = new Tx(this, f);
        var (s, t) = tx.Expr(x, new Scope());
        if (to != null) { s = Vals.Conv(s, t, to, true); t = to; }
        return new Var { T = t == Vals.Null ? Vals.Str : t, V = Scalar("SELECT " + s, tx.Params) };
    }

    object? ConvVal(Var v, SqlType to) =>
        v.V == null ? null : Scalar("SELECT " + Vals.Conv("$v", v.T, to, true), new() { ["$v"] = v.V });

    bool Cond(BooleanExpression b, Frame f)
    {
        var tx = new Tx(this, f);
        return Scalar($"SELECT CASE WHEN {tx.Bool(b, new Scope())} THEN 1 ELSE 0 END", tx.Params) is 1L;
    }

    /// <summary>SELECT that converts the positional columns c0.. of a query to the given types.</summary>
    static string Wrap(string inner, List<ResultColumn> cols, IList<SqlType> to, IEnumerable<string>? extra = null) =>
        "SELECT " + string.Join(", ", cols.Select((c, i) => Vals.Conv(Q("c" + i), c.Type, to[i], true)).Concat(extra ?? [])) + $" FROM ({inner})";

    // ---------- names ----------

    static string SchemaOf(string db) => db.ToLowerInvariant() is "tempdb" or "vrptempdb" ? db.ToLowerInvariant() : "main";

    (string Schema, string SqlName, string Key, bool Local) Place(string? db, string name, Frame f)
    {
        // A ## table stays until it is dropped, unlike in SQL Server, which drops a global
        // temporary table once the session that created it ends and no other session uses it.
        if (name.StartsWith("##")) return ("tempdb", name, "tempdb." + name, false);
        if (name.StartsWith('#')) return ("tempdb", $"{name}_s{f.S.Id}", name, true);
        var schema = SchemaOf(db ?? f.S.Database);
        return (schema, name, schema + "." + name, false);
    }

    TableInfo? Lookup(string? db, string name, Frame f)
    {
        var p = Place(db, name, f);
        return p.Local ? f.S.Locals.GetValueOrDefault(p.Key) : _tables.GetValueOrDefault(p.Key);
    }

    internal TableInfo Resolve(SchemaObjectName n, Frame f) =>
        Lookup(n.DatabaseIdentifier?.Value, n.BaseIdentifier.Value, f)
        ?? throw new SqlErr(208, $"Invalid object name '{string.Join(".", n.Identifiers.Select(i => i.Value))}'.");

    internal int? ObjectId(string name, Frame f)
    {
        var parts = Regex.Matches(name, @"\[[^\]]*\]|[^.]+").Select(m => m.Value.Trim('[', ']')).ToList();
        if (parts.Count is 0 or > 3) return null;
        var t = Lookup(parts.Count == 3 ? parts[0] : null, parts[^1], f);
        // A procedure or function gets an id from its name's string hash, which .NET randomizes
        // per process, so the id can change between runs; SQL Server keeps a stored object id.
        return t?.Id ?? (_procs.ContainsKey(parts[^1]) || _funcs.ContainsKey(parts[^1]) ? parts[^1].GetHashCode() & 0xFFFFFF : null);
    }

    /// <summary>sysobjects, sys.objects, sys.all_objects and sys.databases as the parts read them.</summary>
    internal (string Sql, List<ResultColumn> Cols)? SystemView(SchemaObjectName n, Frame f, Tx tx)
    {
        var b = n.BaseIdentifier.Value.ToLowerInvariant();
        var sys = n.SchemaIdentifier?.Value.ToLowerInvariant() == "sys";
        if (b == "sysobjects" || sys && b is "objects" or "all_objects" or "tables")
        {
            var schema = SchemaOf(n.DatabaseIdentifier?.Value ?? f.S.Database);
            var rows = _tables.Values.Where(t => t.Schema == schema).Concat(schema == "tempdb" ? f.S.Locals.Values : [])
                .Select(t => new object?[] { t.SqlName, (long)t.Id, (long)t.Id, t.View == null ? "U" : "V", t.View == null ? "U" : "V" }).ToList();
            if (schema == "main")
                rows.AddRange(_procs.Keys.Select(k => new object?[] { k, 0L, 0L, "P", "P" })
                    .Concat(_funcs.Keys.Select(k => new object?[] { k, 0L, 0L, "FN", "FN" })));
            var cols = new List<ResultColumn> { new("name", Vals.Str), new("id", Vals.Int), new("object_id", Vals.Int), new("type", Vals.Str), new("xtype", Vals.Str) };
            return (tx.Rows(cols, rows), cols);
        }
        if (sys && b == "databases")
        {
            var cols = new List<ResultColumn> { new("name", Vals.Str), new("database_id", Vals.Int), new("collation_name", Vals.Str) };
            var names = new[] { "master", "tempdb", "vrptempdb", f.S.Database }.Distinct(StringComparer.OrdinalIgnoreCase);
            return (tx.Rows(cols, names.Select((x, i) => new object?[] { x, (long)i + 1, "SQL_Latin1_General_CP1_CI_AS" })), cols);
        }
        return null;
    }

    internal SqlType TypeOf(DataTypeReference d, bool cast = false)
    {
        var ps = (d as ParameterizedDataTypeReference)?.Parameters;
        int P(int i, int def) => ps != null && ps.Count > i ? (ps[i] is MaxLiteral ? 0 : int.Parse(ps[i].Value)) : def;
        var n = d.Name.BaseIdentifier.Value.ToLowerInvariant();
        return n switch
        {
            "int" or "integer" or "smallint" or "tinyint" => Vals.Int,
            "bigint" => Vals.BigInt,
            "decimal" or "numeric" => new SqlType(SqlKind.Decimal, (byte)P(0, 18), (byte)P(1, 0)),
            "money" => new SqlType(SqlKind.Decimal, 19, 4),
            "smallmoney" => new SqlType(SqlKind.Decimal, 10, 4),
            "float" or "real" => Vals.Float,
            "bit" => Vals.Bit,
            "datetime" or "smalldatetime" or "datetime2" => Vals.Dt,
            "date" => Vals.Date,
            "timestamp" or "rowversion" => Vals.Str,
            "uniqueidentifier" => new SqlType(SqlKind.NVarChar, Length: 36),
            "sysname" => new SqlType(SqlKind.NVarChar, Length: 128),
            "text" or "ntext" => Vals.Str,
            "char" or "varchar" or "nchar" or "nvarchar" => new SqlType(SqlKind.NVarChar, Length: P(0, cast ? 30 : 1)),
            _ => throw new SqlErr(2715, $"Column, parameter, or variable #1: Cannot find data type {n}.")
        };
    }

    // ---------- statements ----------

    void RunList(StatementList? l, Frame f)
    {
        if (l == null) return;
        foreach (var st in l.Statements)
        {
            if (f.Returned) return;
            Run(st, f);
        }
    }

    void Run(TSqlStatement st, Frame f)
    {
        switch (st)
        {
            case DeclareVariableStatement d:
                foreach (var el in d.Declarations)
                {
                    var t = TypeOf(el.DataType);
                    f.Vars[el.VariableName.Value] = new Var { T = t, V = el.Value == null ? null : Eval(el.Value, f, t).V };
                }
                break;
            case SetVariableStatement sv:
            {
                var v = f.Var(sv.Variable.Name);
                v.V = Eval(sv.Expression, f, v.T).V;
                break;
            }
            case SelectStatement sel:
                Select(sel, f);
                break;
            case InsertStatement ins:
                Done(f, Insert(ins.InsertSpecification, f));
                break;
            case UpdateStatement up:
                Done(f, Update(up.UpdateSpecification, f));
                break;
            case DeleteStatement del:
                Done(f, Delete(del.DeleteSpecification, f));
                break;
            case IfStatement i:
                if (Cond(i.Predicate, f)) Run(i.ThenStatement, f);
                else if (i.ElseStatement != null) Run(i.ElseStatement, f);
                break;
            // BREAK and CONTINUE are not handled and fall to the default error, while SQL Server
            // supports them in WHILE.
            case WhileStatement w:
                while (!f.Returned && Cond(w.Predicate, f)) Run(w.Statement, f);
                break;
            case BeginEndBlockStatement be:
                RunList(be.StatementList, f);
                break;
            case ExecuteStatement ex:
                Exec(ex.ExecuteSpecification, f);
                break;
            case ReturnStatement r:
                f.Ret = r.Expression == null ? null : Eval(r.Expression, f);
                f.Returned = true;
                break;
            case PredicateSetStatement ps:
                if (ps.Options.HasFlag(SetOptions.NoCount)) f.S.NoCount = ps.IsOn;
                break;
            case SetIdentityInsertStatement ii:
                f.S.IdentityInsert = ii.IsOn ? Resolve(ii.Table, f) : null;
                break;
            // Transaction statements do nothing here: ROLLBACK undoes no changes as it would in
            // SQL Server, and PRINT sends no message.
            case SetTransactionIsolationLevelStatement or BeginTransactionStatement or CommitTransactionStatement
                or RollbackTransactionStatement or PrintStatement or SetCommandStatement:
                break;
            case UseStatement u:
                // Any database name is accepted without a check, while SQL Server fails USE for a
                // database that does not exist.
                f.S.Database = u.DatabaseName.Value;
                f.R.NewDatabase = u.DatabaseName.Value;
                break;
            case CreateTableStatement ct:
                CreateTable(ct, f);
                break;
            case AlterTableAddTableElementStatement at:
                AlterAdd(at, f);
                break;
            case AlterTableAlterColumnStatement ac:
            {
                var t = Resolve(ac.SchemaObjectName, f);
                var c = t.Col(ac.ColumnIdentifier.Value);
                var old = c.Type;
                c.Type = TypeOf(ac.DataType);
                Sql($"UPDATE {t.Ref} SET {Q(c.Name)} = {Vals.Conv(Q(c.Name), old, c.Type)}", new());
                break;
            }
            case CreateIndexStatement ci:
                // A non-unique index is not created at all; SQL Server creates it, though query
                // results are the same either way.
                if (ci.Unique)
                    AddUnique(Resolve(ci.OnName, f), ci.Name.Value, false, ci.Columns.Select(c => c.Column.MultiPartIdentifier.Identifiers[^1].Value).ToList());
                break;
            case DropTableStatement dt:
                foreach (var n in dt.Objects)
                {
                    var t = Lookup(n.DatabaseIdentifier?.Value, n.BaseIdentifier.Value, f);
                    if (t == null)
                    {
                        if (dt.IsIfExists) continue;
                        throw new SqlErr(3701, $"Cannot drop the table '{string.Join(".", n.Identifiers.Select(i => i.Value))}', because it does not exist or you do not have permission.");
                    }
                    Sql("DROP TABLE " + t.Ref, new());
                    if (!f.S.Locals.Remove(t.Name)) _tables.Remove(t.Schema + "." + t.Name);
                }
                break;
            case CreateViewStatement cv:
            {
                var p = Place(cv.SchemaObjectName.DatabaseIdentifier?.Value, cv.SchemaObjectName.BaseIdentifier.Value, f);
                if (_tables.ContainsKey(p.Key)) throw Exists(p.SqlName);
                _tables[p.Key] = new TableInfo { Name = p.SqlName, Schema = p.Schema, SqlName = p.SqlName, Id = ++_nextId, View = cv.SelectStatement.QueryExpression };
                break;
            }
            case ProcedureStatementBody pb:
            {
                var name = pb.ProcedureReference.Name.BaseIdentifier.Value;
                // ALTER PROCEDURE on a procedure that does not exist simply stores it here, while
                // SQL Server fails because there is nothing to alter.
                if (pb is CreateProcedureStatement && (_procs.ContainsKey(name) || _funcs.ContainsKey(name))) throw Exists(name);
                _procs[name] = pb;
                break;
            }
            case FunctionStatementBody fb:
            {
                var name = fb.Name.BaseIdentifier.Value;
                if (fb is CreateFunctionStatement && (_procs.ContainsKey(name) || _funcs.ContainsKey(name))) throw Exists(name);
                if (fb.ReturnType is not ScalarFunctionReturnType) throw new SqlErr(102, "The stand-in carries scalar functions only.");
                _funcs[name] = fb;
                break;
            }
            case DropProcedureStatement dp:
                // Dropping a procedure that does not exist does nothing here, while SQL Server
                // raises error 3701 unless IF EXISTS is given; the same holds for functions below.
                foreach (var n in dp.Objects) _procs.Remove(n.BaseIdentifier.Value);
                break;
            case DropFunctionStatement df:
                foreach (var n in df.Objects) _funcs.Remove(n.BaseIdentifier.Value);
                break;
            default:
                throw new SqlErr(102, $"Incorrect syntax near '{st.GetType().Name}' (not carried by the stand-in).");
        }
    }

    static SqlErr Exists(string name) => new(2714, $"There is already an object named '{name}' in the database.");

    void Done(Frame f, int n)
    {
        f.RowCount = n;
        if (!f.S.NoCount) f.R.Items.Add(new RowsAffected(n));
    }

    void Select(SelectStatement sel, Frame f)
    {
        var tx = new Tx(this, f);
        if (sel.Into != null)
        {
            var (q, qc) = tx.Query(sel.QueryExpression, null, true);
            var t = MakeTable(sel.Into, qc.Select(c => new ColInfo { Name = c.Name, Type = c.Type == Vals.Null ? Vals.Int : c.Type }).ToList(), f);
            Done(f, Sql($"INSERT INTO {t.Ref} ({string.Join(", ", t.Cols.Select(c => Q(c.Name)))}) {Wrap(q, qc, t.Cols.Select(c => c.Type).ToList())}", tx.Params));
            return;
        }
        if (sel.QueryExpression is QuerySpecification qs && qs.SelectElements.Any(e => e is SelectSetVariable))
        {
            var sets = qs.SelectElements.Cast<SelectSetVariable>().ToList();
            var copy = new QuerySpecification
            {
                FromClause = qs.FromClause, WhereClause = qs.WhereClause, GroupByClause = qs.GroupByClause, HavingClause = qs.HavingClause,
                OrderByClause = qs.OrderByClause, TopRowFilter = qs.TopRowFilter, UniqueRowFilter = qs.UniqueRowFilter
            };
            foreach (var s in sets) copy.SelectElements.Add(new SelectScalarExpression { Expression = s.Expression });
            var vars = sets.Select(s => f.Var(s.Variable.Name)).ToList();
            var (q, qc) = tx.Query(copy, null, true);
            using var c = Cmd(Wrap(q, qc, vars.Select(v => v.T).ToList()), tx.Params);
            using var rd = c.ExecuteReader();
            int n = 0;
            for (; rd.Read(); n++)
                for (int i = 0; i < vars.Count; i++) vars[i].V = rd.IsDBNull(i) ? null : rd.GetValue(i);
            f.RowCount = n;
            return;
        }
        var (sql, cols) = tx.Query(sel.QueryExpression, null);
        var rs = new ResultSet();
        rs.Columns.AddRange(cols.Select(c => c.Type == Vals.Null ? c with { Type = Vals.Int } : c));
        using (var c = Cmd(sql, tx.Params))
        using (var rd = c.ExecuteReader())
            while (rd.Read())
            {
                var row = new object?[cols.Count];
                for (int i = 0; i < row.Length; i++) row[i] = Vals.ToClient(rd.GetValue(i), rs.Columns[i].Type);
                rs.Rows.Add(row);
            }
        f.RowCount = rs.Rows.Count;
        f.R.Items.Add(rs);
    }

    TableInfo Target(TableReference t, Frame f) =>
        t is NamedTableReference n ? Resolve(n.SchemaObject, f) : throw new SqlErr(102, "Incorrect syntax near the target table.");

    int Insert(InsertSpecification spec, Frame f)
    {
        var t = Target(spec.Target, f);
        // Inserting into a view is refused here, while SQL Server accepts it for a view over a
        // single base table.
        if (t.View != null) throw new SqlErr(4405, $"View or function '{t.Name}' is not updatable.");
        var cols = spec.Columns.Count > 0
            ? spec.Columns.Select(c => t.Col(c.MultiPartIdentifier.Identifiers[^1].Value)).ToList()
            : spec.InsertSource is ValuesInsertSource { IsDefaultValues: true } ? [] : t.Cols.Where(c => !c.Identity).ToList();
        if (cols.Any(c => c.Identity) && f.S.IdentityInsert != t)
            throw new SqlErr(544, $"Cannot insert explicit value for identity column in table '{t.Name}' when IDENTITY_INSERT is set to OFF.");
        var tx = new Tx(this, f);
        var sc = new Scope();
        var defs = t.Cols.Where(c => !cols.Contains(c) && c.Default != null).ToList();
        var defSql = defs.Select(c => { var (s, ty) = tx.Expr(c.Default!, sc); return Vals.Conv(s, ty, c.Type); }).ToList();
        var names = string.Join(", ", cols.Concat(defs).Select(c => Q(c.Name)));
        string sql;
        List<List<string>>? rows = null;
        switch (spec.InsertSource)
        {
            case ValuesInsertSource v when v.IsDefaultValues:
                sql = defs.Count == 0 ? $"INSERT INTO {t.Ref} DEFAULT VALUES" : $"INSERT INTO {t.Ref} ({names}) VALUES ({string.Join(", ", defSql)})";
                break;
            case ValuesInsertSource v:
                rows = v.RowValues.Select(r =>
                {
                    if (r.ColumnValues.Count != cols.Count) throw CountErr(spec, r.ColumnValues.Count > cols.Count);
                    return r.ColumnValues.Select((x, i) => { var (s, ty) = tx.Expr(x, sc); return Vals.Conv(s, ty, cols[i].Type); }).ToList();
                }).ToList();
                sql = $"INSERT INTO {t.Ref} ({names}) VALUES " + string.Join(", ", rows.Select(r => "(" + string.Join(", ", r.Concat(defSql)) + ")"));
                break;
            case SelectInsertSource s:
            {
                var (q, qc) = tx.Query(s.Select, null, true);
                if (qc.Count != cols.Count) throw CountErr(spec, qc.Count > cols.Count);
                sql = $"INSERT INTO {t.Ref} ({names}) " + Wrap(q, qc, cols.Select(c => c.Type).ToList(), defSql);
                break;
            }
            default:
                throw new SqlErr(102, "Incorrect syntax near INSERT.");
        }
        try
        {
            var n = Sql(sql, tx.Params);
            if (t.Cols.Any(c => c.Identity)) _lastIdentity = Scalar("SELECT last_insert_rowid()", new());
            return n;
        }
        catch (SqliteException e) when (e.Message.Contains("UNIQUE constraint failed"))
        {
            throw Duplicate(t, e.Message, rows, cols, tx);
        }
    }

    static SqlErr CountErr(InsertSpecification spec, bool more) => spec.Columns.Count == 0
        ? new SqlErr(213, "Column name or number of supplied values does not match table definition.")
        : more ? new SqlErr(110, "There are fewer columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.")
        : new SqlErr(109, "There are more columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.");

    /// <summary>SQL Server's text for a duplicate key; the key values are found when the rows came from VALUES.</summary>
    SqlErr Duplicate(TableInfo t, string msg, List<List<string>>? rows, List<ColInfo> cols, Tx tx)
    {
        var failed = Regex.Match(msg, @"failed: ([^']*)").Groups[1].Value.Split(", ").Select(x => x[(x.LastIndexOf('.') + 1)..]).ToList();
        var u = t.Uniques.FirstOrDefault(x => x.Cols.Count == failed.Count && x.Cols.All(c => failed.Contains(c, StringComparer.OrdinalIgnoreCase)));
        var key = "";
        foreach (var r in rows ?? [])
        {
            if (u.Cols == null || u.Cols.Any(c => !cols.Any(x => Eq(x.Name, c)))) break;
            var vals = u.Cols.Select(c => r[cols.FindIndex(x => Eq(x.Name, c))]).ToList();
            var cond = string.Join(" AND ", u.Cols.Select((c, i) => $"{Q(c)} = {vals[i]}" + (Vals.IsStr(t.Col(c).Type) ? " COLLATE CI" : "")));
            if (Scalar($"SELECT count(*) FROM {t.Ref} WHERE {cond}", tx.Params) is long n && n > 0)
            {
                key = string.Join(", ", vals.Select(v => Convert.ToString(Scalar("SELECT " + v, tx.Params), System.Globalization.CultureInfo.InvariantCulture)));
                break;
            }
        }
        var obj = "dbo." + t.Name;
        return u.Pk
            ? new SqlErr(2627, $"Violation of PRIMARY KEY constraint '{u.Name}'. Cannot insert duplicate key in object '{obj}'. The duplicate key value is ({key}).")
            : new SqlErr(2601, $"Cannot insert duplicate key row in object '{obj}' with unique index '{u.Name}'. The duplicate key value is ({key}).");
    }

    /// <summary>The target of UPDATE/DELETE, the other FROM items and the scope they make.</summary>
    (TableInfo T, string Alias, string? From, Scope Sc) Dml(TableReference target, FromClause? from, Tx tx, Frame f)
    {
        var n = target as NamedTableReference ?? throw new SqlErr(102, "Incorrect syntax near the target table.");
        var name = n.SchemaObject.BaseIdentifier.Value;
        var refs = from?.TableReferences.ToList() ?? [];
        var hit = n.SchemaObject.Identifiers.Count == 1
            ? refs.OfType<NamedTableReference>().FirstOrDefault(r => Eq(r.Alias?.Value ?? r.SchemaObject.BaseIdentifier.Value, name)) : null;
        if (hit != null) { refs.Remove(hit); n = hit; }
        var t = Resolve(n.SchemaObject, f);
        var alias = n.Alias?.Value ?? name;
        var sc = new Scope();
        sc.Srcs.Add(new Src { Alias = alias, SqlAlias = alias, Cols = t.Cols.Select(c => new ResultColumn(c.Name, c.Type)).ToList() });
        var others = refs.Select(r => tx.Table(r, sc)).ToList();
        return (t, alias, others.Count > 0 ? string.Join(", ", others) : null, sc);
    }

    int Update(UpdateSpecification spec, Frame f)
    {
        var tx = new Tx(this, f);
        var (t, alias, from, sc) = Dml(spec.Target, spec.FromClause, tx, f);
        var sets = spec.SetClauses.Select(s =>
        {
            var a = s as AssignmentSetClause ?? throw new SqlErr(102, "Incorrect syntax near SET.");
            var c = t.Col(a.Column.MultiPartIdentifier.Identifiers[^1].Value);
            var (x, ty) = tx.Expr(a.NewValue, sc);
            return $"{Q(c.Name)} = {Vals.Conv(x, ty, c.Type)}";
        }).ToList();
        var sql = $"UPDATE {t.Ref} AS {Q(alias)} SET {string.Join(", ", sets)}";
        if (from != null) sql += " FROM " + from;
        if (spec.WhereClause != null) sql += " WHERE " + tx.Bool(spec.WhereClause.SearchCondition, sc);
        // An UPDATE that breaks a unique key reports an empty key value, (), as does INSERT ...
        // SELECT, while SQL Server names the duplicate value.
        try { return Sql(sql, tx.Params); }
        catch (SqliteException e) when (e.Message.Contains("UNIQUE constraint failed")) { throw Duplicate(t, e.Message, null, [], tx); }
    }

    int Delete(DeleteSpecification spec, Frame f)
    {
        var tx = new Tx(this, f);
        var (t, alias, from, sc) = Dml(spec.Target, spec.FromClause, tx, f);
        var where = spec.WhereClause == null ? "" : tx.Bool(spec.WhereClause.SearchCondition, sc);
        if (from != null)
            where = $"rowid IN (SELECT {Q(alias)}.rowid FROM {t.Ref} AS {Q(alias)}, {from}{(where == "" ? "" : " WHERE " + where)})";
        return Sql($"DELETE FROM {t.Ref} AS {Q(alias)}" + (where == "" ? "" : " WHERE " + where), tx.Params);
    }

    // ---------- tables ----------

    TableInfo MakeTable(SchemaObjectName n, List<ColInfo> cols, Frame f, long seed = 1)
    {
        var p = Place(n.DatabaseIdentifier?.Value, n.BaseIdentifier.Value, f);
        if (p.Local ? f.S.Locals.ContainsKey(p.Key) : _tables.ContainsKey(p.Key)) throw Exists(n.BaseIdentifier.Value);
        var t = new TableInfo { Name = n.BaseIdentifier.Value, Schema = p.Schema, SqlName = p.SqlName, Id = ++_nextId, Cols = cols };
        Sql($"CREATE TABLE {t.Ref} (" + string.Join(", ", cols.Select(c => Q(c.Name)
            + (c.Identity ? " INTEGER PRIMARY KEY AUTOINCREMENT" : "")
            + (Vals.IsStr(c.Type) ? " COLLATE CI" : "") + (c.NotNull && !c.Identity ? " NOT NULL" : ""))) + ")", new());
        if (seed != 1 && cols.Any(c => c.Identity))
            Sql($"INSERT INTO {Q(p.Schema)}.sqlite_sequence (name, seq) VALUES ($n, $s)", new() { ["$n"] = p.SqlName, ["$s"] = seed - 1 });
        if (p.Local) f.S.Locals[p.Key] = t; else _tables[p.Key] = t;
        return t;
    }

    void CreateTable(CreateTableStatement ct, Frame f)
    {
        var cols = new List<ColInfo>();
        var uniques = new List<(string, bool, List<string>)>();
        long seed = 1;
        var tname = ct.SchemaObjectName.BaseIdentifier.Value;
        foreach (var cd in ct.Definition.ColumnDefinitions)
        {
            var c = new ColInfo
            {
                Name = cd.ColumnIdentifier.Value, Type = cd.DataType == null ? Vals.Str : TypeOf(cd.DataType),
                Identity = cd.IdentityOptions != null, Default = cd.DefaultConstraint?.Expression
            };
            // Only the seed is read; an increment other than 1 is ignored, whereas SQL Server
            // steps identity values by it.
            if (cd.IdentityOptions?.IdentitySeed != null) seed = Convert.ToInt64(Eval(cd.IdentityOptions.IdentitySeed, f).V);
            // Only NULL, NOT NULL, PRIMARY KEY and UNIQUE constraints take effect here; CHECK and
            // FOREIGN KEY constraints are dropped, unlike in SQL Server, which enforces them.
            foreach (var con in cd.Constraints)
                if (con is NullableConstraintDefinition nc) c.NotNull = !nc.Nullable;
                else if (con is UniqueConstraintDefinition u)
                {
                    uniques.Add((u.ConstraintIdentifier?.Value ?? $"{(u.IsPrimaryKey ? "PK" : "UQ")}__{tname}", u.IsPrimaryKey, [c.Name]));
                    if (u.IsPrimaryKey) c.NotNull = true;
                }
            cols.Add(c);
        }
        foreach (var tc in ct.Definition.TableConstraints)
            if (tc is UniqueConstraintDefinition u)
                uniques.Add((u.ConstraintIdentifier?.Value ?? $"{(u.IsPrimaryKey ? "PK" : "UQ")}__{tname}", u.IsPrimaryKey,
                    u.Columns.Select(x => x.Column.MultiPartIdentifier.Identifiers[^1].Value).ToList()));
            else if (tc is DefaultConstraintDefinition d)
                cols.First(c => Eq(c.Name, d.Column.Value)).Default = d.Expression;
        var t = MakeTable(ct.SchemaObjectName, cols, f, seed);
        foreach (var (name, pk, ucols) in uniques) AddUnique(t, name, pk, ucols);
    }

    void AddUnique(TableInfo t, string name, bool pk, List<string> cols)
    {
        var cs = cols.Select(c => t.Col(c)).ToList();
        Sql($"CREATE UNIQUE INDEX {Q(t.Schema)}.{Q(t.SqlName + "$" + name)} ON {Q(t.SqlName)} ("
            + string.Join(", ", cs.Select(c => Q(c.Name) + (Vals.IsStr(c.Type) ? " COLLATE CI" : ""))) + ")", new());
        t.Uniques.Add((name, pk, cs.Select(c => c.Name).ToList()));
    }

    void AlterAdd(AlterTableAddTableElementStatement at, Frame f)
    {
        var t = Resolve(at.SchemaObjectName, f);
        foreach (var cd in at.Definition.ColumnDefinitions)
        {
            // The added column's NOT NULL is not kept, so later rows may hold null there, while
            // SQL Server rejects them.
            var c = new ColInfo { Name = cd.ColumnIdentifier.Value, Type = TypeOf(cd.DataType), Default = cd.DefaultConstraint?.Expression };
            Sql($"ALTER TABLE {t.Ref} ADD COLUMN {Q(c.Name)}" + (Vals.IsStr(c.Type) ? " COLLATE CI" : ""), new());
            t.Cols.Add(c);
            if (c.Default != null && (cd.DefaultConstraint!.WithValues || cd.Constraints.OfType<NullableConstraintDefinition>().Any(n => !n.Nullable)))
            {
                var v = Eval(c.Default, f, c.Type);
                Sql($"UPDATE {t.Ref} SET {Q(c.Name)} = $v", new() { ["$v"] = v.V });
            }
        }
        foreach (var tc in at.Definition.TableConstraints)
            if (tc is DefaultConstraintDefinition d) t.Col(d.Column.Value).Default = d.Expression;
            else if (tc is UniqueConstraintDefinition u)
                AddUnique(t, u.ConstraintIdentifier?.Value ?? "UQ__" + t.Name, u.IsPrimaryKey, u.Columns.Select(x => x.Column.MultiPartIdentifier.Identifiers[^1].Value).ToList());
    }

    // ---------- procedures and functions ----------

    void Exec(ExecuteSpecification spec, Frame f)
    {
        // Only a named procedure can be executed; EXEC of a string of dynamic SQL is refused,
        // while SQL Server runs it.
        if (spec.ExecutableEntity is not ExecutableProcedureReference pr || pr.ProcedureReference.ProcedureReference == null)
            throw new SqlErr(102, "Incorrect syntax near 'EXEC'.");
        var name = pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value;
        var proc = _procs.GetValueOrDefault(name) ?? throw new SqlErr(2812, $"Could not find stored procedure '{name}'.");
        var g = new Frame(f.S, f.R);
        var given = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var p in proc.Parameters)
        {
            var t = TypeOf(p.DataType);
            g.Vars[p.VariableName.Value] = new Var { T = t, V = p.Value == null ? null : Eval(p.Value, g, t).V };
            if (p.Value != null) given.Add(p.VariableName.Value);
        }
        var outs = new List<(string Param, string Target)>();
        for (int i = 0; i < pr.Parameters.Count; i++)
        {
            var a = pr.Parameters[i];
            var p = a.Variable == null
                ? i < proc.Parameters.Count ? proc.Parameters[i] : throw new SqlErr(8144, $"Procedure or function {name} has too many arguments specified.")
                : proc.Parameters.FirstOrDefault(x => Eq(x.VariableName.Value, a.Variable.Name))
                  ?? throw new SqlErr(8145, $"{a.Variable.Name} is not a parameter for procedure {name}.");
            var pv = g.Vars[p.VariableName.Value];
            pv.V = Eval(a.ParameterValue, f, pv.T).V;
            given.Add(p.VariableName.Value);
            if (a.IsOutput && a.ParameterValue is VariableReference vr) outs.Add((p.VariableName.Value, vr.Name));
        }
        var missing = proc.Parameters.FirstOrDefault(p => !given.Contains(p.VariableName.Value));
        if (missing != null) throw new SqlErr(201, $"Procedure or function '{name}' expects parameter '{missing.VariableName.Value}', which was not supplied.");
        var nocount = f.S.NoCount;
        try { RunList(proc.StatementList, g); }
        finally { f.S.NoCount = nocount; }
        foreach (var (p, target) in outs)
        {
            var tv = f.Var(target);
            tv.V = ConvVal(g.Vars[p], tv.T);
        }
        if (spec.Variable != null)
        {
            var rv = f.Var(spec.Variable.Name);
            rv.V = g.Ret == null ? 0L : ConvVal(g.Ret, rv.T);
        }
    }

    internal Var CallFunction(FunctionStatementBody fn, List<Var> args, Session s)
    {
        var name = fn.Name.BaseIdentifier.Value;
        if (args.Count != fn.Parameters.Count)
            throw new SqlErr(313, $"An insufficient number of arguments were supplied for the procedure or function dbo.{name}.");
        var g = new Frame(s, new BatchResult());
        for (int i = 0; i < args.Count; i++)
        {
            var t = TypeOf(fn.Parameters[i].DataType);
            g.Vars[fn.Parameters[i].VariableName.Value] = new Var { T = t, V = ConvVal(args[i], t) };
        }
        RunList(fn.StatementList, g);
        var rt = TypeOf(((ScalarFunctionReturnType)fn.ReturnType).DataType);
        return new Var { T = rt, V = g.Ret == null ? null : ConvVal(g.Ret, rt) };
    }
}
