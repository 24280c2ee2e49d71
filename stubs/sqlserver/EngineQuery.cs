// Stand-in for SQL Server (see README): turns T-SQL expressions and queries (ScriptDom trees) into SQLite SQL,
// working out the SQL Server type of every expression and result column on the way. Variables and
// values worked out beforehand (scalar functions, string_split, system views) go in as SQLite parameters.
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

sealed class Src
{
    public string Alias = "";      // the name T-SQL refers to it by
    public string SqlAlias = "";   // the name the SQLite text uses
    public List<ResultColumn> Cols = new();
}

sealed class Scope
{
    public Scope? Parent;
    public List<Src> Srcs = new();
    public List<ResultColumn>? Out;   // the select list, which ORDER BY may name
}

sealed partial class Engine
{
    internal static string Q(string s) => "\"" + s.Replace("\"", "\"\"") + "\"";

    static bool Eq(string? a, string? b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

    /// <summary>One translation: the SQLite parameters that the text refers to.</summary>
    internal sealed class Tx(Engine e, Frame f)
    {
        public readonly Dictionary<string, object?> Params = new();

        public string Param(object? v)
        {
            var n = "$p" + Params.Count;
            Params[n] = v;
            return n;
        }

        // ---------- queries ----------

        /// <summary>SQLite text of a query and its result columns; names c0.. instead of the column names when pos.</summary>
        public (string Sql, List<ResultColumn> Cols) Query(QueryExpression q, Scope? parent, bool pos = false)
        {
            switch (q)
            {
                case QueryParenthesisExpression p:
                    return Query(p.QueryExpression, parent, pos);
                case BinaryQueryExpression b:
                {
                    var (l, lc) = Query(b.FirstQueryExpression, parent, pos);
                    var (r, rc) = Query(b.SecondQueryExpression, parent, pos);
                    if (lc.Count != rc.Count)
                        throw new SqlErr(205, "All queries combined using a UNION, INTERSECT or EXCEPT operator must have an equal number of expressions in their target lists.");
                    var cols = lc.Select((c, i) => c with { Type = Vals.Higher(c.Type, rc[i].Type) }).ToList();
                    var op = b.BinaryQueryExpressionType switch
                    {
                        BinaryQueryExpressionType.Union => b.All ? "UNION ALL" : "UNION",
                        BinaryQueryExpressionType.Except => "EXCEPT", _ => "INTERSECT"
                    };
                    var sql = $"{l} {op} {r}";
                    if (b.OrderByClause != null)
                        sql += OrderBy(b.OrderByClause, new Scope { Parent = parent, Out = pos ? cols.Select((c, i) => c with { Name = "c" + i }).ToList() : cols });
                    return (sql, cols);
                }
                case QuerySpecification s:
                    return Spec(s, parent, pos);
            }
            throw new SqlErr(102, "Incorrect syntax near '" + q.GetType().Name + "'.");
        }

        (string, List<ResultColumn>) Spec(QuerySpecification s, Scope? parent, bool pos)
        {
            var sc = new Scope { Parent = parent };
            var sb = new StringBuilder("SELECT ");
            string? from = s.FromClause == null ? null : string.Join(", ", s.FromClause.TableReferences.Select(t => Table(t, sc)));
            if (s.UniqueRowFilter == UniqueRowFilter.Distinct) sb.Append("DISTINCT ");
            var cols = new List<ResultColumn>();
            var items = new List<string>();
            foreach (var el in s.SelectElements)
            {
                if (el is SelectStarExpression star)
                {
                    var qual = star.Qualifier?.Identifiers.Last().Value;
                    var srcs = sc.Srcs.Where(x => qual == null || Eq(x.Alias, qual)).ToList();
                    if (srcs.Count == 0) throw new SqlErr(4104, $"The multi-part identifier \"{qual}\" could not be bound.");
                    foreach (var src in srcs)
                        foreach (var c in src.Cols)
                        {
                            items.Add($"{Q(src.SqlAlias)}.{Q(c.Name)}");
                            cols.Add(c);
                        }
                }
                else if (el is SelectScalarExpression se)
                {
                    var (x, t) = Expr(se.Expression, sc);
                    var name = se.ColumnName?.Value ?? (se.Expression is ColumnReferenceExpression cr ? cr.MultiPartIdentifier.Identifiers.Last().Value : "");
                    items.Add(Vals.IsStr(t) ? x + " COLLATE CI" : x);
                    cols.Add(new ResultColumn(name, t));
                }
                else throw new SqlErr(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.");
            }
            sb.Append(string.Join(", ", items.Select((x, i) => x + " AS " + Q(pos || cols[i].Name == "" ? "c" + i : cols[i].Name))));
            if (from != null) sb.Append(" FROM ").Append(from);
            if (s.WhereClause != null) sb.Append(" WHERE ").Append(Bool(s.WhereClause.SearchCondition, sc));
            if (s.GroupByClause != null)
                sb.Append(" GROUP BY ").Append(string.Join(", ", s.GroupByClause.GroupingSpecifications.Select(g =>
                {
                    var (x, t) = Expr(((ExpressionGroupingSpecification)g).Expression, sc);
                    return Vals.IsStr(t) ? x + " COLLATE CI" : x;
                })));
            if (s.HavingClause != null) sb.Append(" HAVING ").Append(Bool(s.HavingClause.SearchCondition, sc));
            if (s.OrderByClause != null)
            {
                sc.Out = cols;
                sb.Append(OrderBy(s.OrderByClause, sc));
            }
            // TOP becomes a plain LIMIT here, so TOP ... PERCENT and WITH TIES are not honoured,
            // unlike SQL Server, which returns that share of the rows or adds rows tied on the
            // last ORDER BY value.
            if (s.TopRowFilter != null) sb.Append(" LIMIT ").Append(Expr(s.TopRowFilter.Expression, sc).Sql);
            return (sb.ToString(), cols);
        }

        string OrderBy(OrderByClause o, Scope sc) => " ORDER BY " + string.Join(", ", o.OrderByElements.Select(e =>
        {
            var (x, t) = Expr(e.Expression, sc);
            return (Vals.IsStr(t) ? x + " COLLATE CI" : x) + (e.SortOrder == SortOrder.Descending ? " DESC" : "");
        }));

        /// <summary>SQLite text of a FROM item; adds its sources to the scope.</summary>
        public string Table(TableReference t, Scope sc)
        {
            switch (t)
            {
                case NamedTableReference n:
                {
                    var alias = n.Alias?.Value ?? n.SchemaObject.BaseIdentifier.Value;
                    var src = new Src { Alias = alias, SqlAlias = alias };
                    sc.Srcs.Add(src);
                    var v = e.SystemView(n.SchemaObject, f, this);
                    if (v != null)
                    {
                        src.Cols = v.Value.Cols;
                        return $"({v.Value.Sql}) AS {Q(alias)}";
                    }
                    var tb = e.Resolve(n.SchemaObject, f);
                    if (tb.View != null)
                    {
                        var (vs, vc) = Query(tb.View, null);
                        src.Cols = vc;
                        return $"({vs}) AS {Q(alias)}";
                    }
                    src.Cols = tb.Cols.Select(c => new ResultColumn(c.Name, c.Type)).ToList();
                    return $"{tb.Ref} AS {Q(alias)}";
                }
                case QueryDerivedTable d:
                {
                    var (qs, qc) = Query(d.QueryExpression, sc.Parent, d.Columns.Count > 0);
                    var alias = d.Alias.Value;
                    if (d.Columns.Count > 0)
                    {
                        qc = qc.Select((c, i) => c with { Name = d.Columns[i].Value }).ToList();
                        qs = $"SELECT {string.Join(", ", qc.Select((c, i) => $"{Q("c" + i)} AS {Q(c.Name)}"))} FROM ({qs})";
                    }
                    sc.Srcs.Add(new Src { Alias = alias, SqlAlias = alias, Cols = qc });
                    return $"({qs}) AS {Q(alias)}";
                }
                case QualifiedJoin j:
                {
                    var l = Table(j.FirstTableReference, sc);
                    var r = Table(j.SecondTableReference, sc);
                    var kind = j.QualifiedJoinType switch
                    {
                        QualifiedJoinType.LeftOuter => "LEFT JOIN", QualifiedJoinType.RightOuter => "RIGHT JOIN",
                        QualifiedJoinType.FullOuter => "FULL JOIN", _ => "JOIN"
                    };
                    return $"{l} {kind} {r} ON {Bool(j.SearchCondition, sc)}";
                }
                case UnqualifiedJoin u:
                    return $"{Table(u.FirstTableReference, sc)} CROSS JOIN {Table(u.SecondTableReference, sc)}";
                case JoinParenthesisTableReference p:
                    return "(" + Table(p.Join, sc) + ")";
                case GlobalFunctionTableReference g when Eq(g.Name.Value, "string_split"):
                {
                    var text = e.Eval(g.Parameters[0], f).V as string;
                    var sep = e.Eval(g.Parameters[1], f).V as string ?? "";
                    var alias = g.Alias?.Value ?? "string_split";
                    sc.Srcs.Add(new Src { Alias = alias, SqlAlias = alias, Cols = { new ResultColumn("value", Vals.Str) } });
                    // A separator longer or shorter than one character yields an empty table here,
                    // unlike SQL Server, which raises an error for such a separator.
                    if (text == null || sep.Length != 1) return $"(SELECT NULL AS value WHERE 0) AS {Q(alias)}";
                    return $"(SELECT column1 AS value FROM (VALUES {string.Join(",", text.Split(sep[0]).Select(x => "(" + Param(x) + ")"))})) AS {Q(alias)}";
                }
            }
            throw new SqlErr(102, $"Incorrect syntax near '{t.GetType().Name}'.");
        }

        /// <summary>A SELECT of rows given as stored values, for system views and splits.</summary>
        public string Rows(List<ResultColumn> cols, IEnumerable<object?[]> rows)
        {
            var vals = rows.Select(r => "(" + string.Join(",", r.Select(Param)) + ")").ToList();
            var names = string.Join(", ", cols.Select((c, i) => $"column{i + 1} AS {Q(c.Name)}"));
            return vals.Count == 0
                ? $"SELECT {string.Join(", ", cols.Select(c => "NULL AS " + Q(c.Name)))} WHERE 0"
                : $"SELECT {names} FROM (VALUES {string.Join(",", vals)})";
        }

        // ---------- conditions ----------

        static string Op(BooleanComparisonType c) => c switch
        {
            BooleanComparisonType.Equals => "=", BooleanComparisonType.GreaterThan => ">", BooleanComparisonType.LessThan => "<",
            BooleanComparisonType.GreaterThanOrEqualTo or BooleanComparisonType.NotLessThan => ">=",
            BooleanComparisonType.LessThanOrEqualTo or BooleanComparisonType.NotGreaterThan => "<=",
            _ => "<>"
        };

        /// <summary>Both sides brought to one type as SQL Server does; strings compare case-insensitively.</summary>
        (string, string, bool) Unify(ScalarExpression a, ScalarExpression b, Scope sc)
        {
            var (x, tx) = Expr(a, sc);
            var (y, ty) = Expr(b, sc);
            var t = Vals.Higher(tx, ty);
            if (Vals.IsStr(t)) return (x, y, true);
            return (Vals.Conv(x, tx, t), Vals.Conv(y, ty, t), false);
        }

        public string Bool(BooleanExpression b, Scope sc)
        {
            switch (b)
            {
                case BooleanComparisonExpression c:
                {
                    var (x, y, ci) = Unify(c.FirstExpression, c.SecondExpression, sc);
                    return $"{x} {Op(c.ComparisonType)} {y}" + (ci ? " COLLATE CI" : "");
                }
                case BooleanBinaryExpression bb:
                    return $"({Bool(bb.FirstExpression, sc)} {(bb.BinaryExpressionType == BooleanBinaryExpressionType.And ? "AND" : "OR")} {Bool(bb.SecondExpression, sc)})";
                case BooleanNotExpression n:
                    return $"NOT ({Bool(n.Expression, sc)})";
                case BooleanParenthesisExpression p:
                    return $"({Bool(p.Expression, sc)})";
                case BooleanIsNullExpression n:
                    return $"{Expr(n.Expression, sc).Sql} IS {(n.IsNot ? "NOT " : "")}NULL";
                case LikePredicate l:
                {
                    var esc = l.EscapeExpression == null ? "" : " ESCAPE " + Expr(l.EscapeExpression, sc).Sql;
                    // SQL Server's bracket classes such as [a-c] reach SQLite's LIKE unchanged,
                    // and SQLite treats them as literal characters, so such patterns match
                    // differently from SQL Server.
                    return $"{Expr(l.FirstExpression, sc).Sql} {(l.NotDefined ? "NOT " : "")}LIKE {Expr(l.SecondExpression, sc).Sql}{esc}";
                }
                case BooleanTernaryExpression t:
                {
                    var (x, tx) = Expr(t.FirstExpression, sc);
                    var (y, ty) = Expr(t.SecondExpression, sc);
                    var (z, tz) = Expr(t.ThirdExpression, sc);
                    var k = Vals.Higher(Vals.Higher(tx, ty), tz);
                    var not = t.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween ? "NOT " : "";
                    return Vals.IsStr(k)
                        ? $"({x} COLLATE CI {not}BETWEEN {y} AND {z})"
                        : $"({Vals.Conv(x, tx, k)} {not}BETWEEN {Vals.Conv(y, ty, k)} AND {Vals.Conv(z, tz, k)})";
                }
                case InPredicate i:
                {
                    var (x, tx) = Expr(i.Expression, sc);
                    var not = i.NotDefined ? "NOT " : "";
                    if (i.Subquery != null)
                    {
                        var (qs, qc) = Query(i.Subquery.QueryExpression, sc);
                        var k = Vals.Higher(tx, qc[0].Type);
                        return Vals.IsStr(k) ? $"{x} COLLATE CI {not}IN ({qs})" : $"{Vals.Conv(x, tx, k)} {not}IN ({qs})";
                    }
                    var vs = i.Values.Select(v => Expr(v, sc)).ToList();
                    var kt = vs.Aggregate(tx, (a, v) => Vals.Higher(a, v.Type));
                    if (Vals.IsStr(kt)) return $"{x} COLLATE CI {not}IN ({string.Join(", ", vs.Select(v => v.Sql))})";
                    return $"{Vals.Conv(x, tx, kt)} {not}IN ({string.Join(", ", vs.Select(v => Vals.Conv(v.Sql, v.Type, kt)))})";
                }
                case ExistsPredicate ex:
                    return $"EXISTS ({Query(ex.Subquery.QueryExpression, sc).Sql})";
            }
            throw new SqlErr(102, $"Incorrect syntax near '{b.GetType().Name}'.");
        }

        // ---------- expressions ----------

        public (string Sql, SqlType Type) Column(MultiPartIdentifier id, Scope sc)
        {
            var ids = id.Identifiers;
            var name = ids[^1].Value;
            var qual = ids.Count > 1 ? ids[^2].Value : null;
            for (var s = sc; s != null; s = s.Parent)
            {
                (string, SqlType)? hit = null;
                foreach (var src in s.Srcs)
                {
                    if (qual != null && !Eq(src.Alias, qual)) continue;
                    var c = src.Cols.FirstOrDefault(x => Eq(x.Name, name));
                    if (c == null) continue;
                    if (hit != null) throw new SqlErr(209, $"Ambiguous column name '{name}'.");
                    hit = ($"{Q(src.SqlAlias)}.{Q(c.Name)}", c.Type);
                }
                if (hit != null) return hit.Value;
                if (qual == null && s.Out?.FirstOrDefault(x => Eq(x.Name, name)) is { } o) return (Q(o.Name), o.Type);
            }
            if (qual != null && !AnySrc(sc, qual)) throw new SqlErr(4104, $"The multi-part identifier \"{qual}.{name}\" could not be bound.");
            throw new SqlErr(207, $"Invalid column name '{name}'.");
        }

        static bool AnySrc(Scope? s, string alias) => s != null && (s.Srcs.Any(x => Eq(x.Alias, alias)) || AnySrc(s.Parent, alias));

        public (string Sql, SqlType Type) Expr(ScalarExpression x, Scope sc)
        {
            switch (x)
            {
                case ColumnReferenceExpression c:
                    if (c.ColumnType == ColumnType.Wildcard) return ("*", Vals.Int);
                    if (c.MultiPartIdentifier == null) throw new SqlErr(102, "Incorrect syntax near '" + c.ColumnType + "'.");
                    return Column(c.MultiPartIdentifier, sc);
                case IntegerLiteral i:
                    return (i.Value, long.TryParse(i.Value, out var l) && l is >= int.MinValue and <= int.MaxValue ? Vals.Int : Vals.BigInt);
                case NumericLiteral n:
                {
                    var dot = n.Value.IndexOf('.');
                    int s = dot < 0 ? 0 : n.Value.Length - dot - 1, p = n.Value.Replace(".", "").TrimStart('-').Length;
                    return (n.Value.StartsWith('.') ? "0" + n.Value : n.Value.EndsWith('.') ? n.Value + "0" : n.Value, Vals.Dec(Math.Max(p, s), s));
                }
                case RealLiteral r:
                    return (r.Value, Vals.Float);
                case MoneyLiteral m:
                    // A money literal is typed decimal(19,4) here, unlike SQL Server, which types
                    // it as money.
                    return (m.Value.TrimStart('$'), new SqlType(SqlKind.Decimal, 19, 4));
                case StringLiteral s:
                    // Every string literal is typed nvarchar here, unlike SQL Server, which types
                    // a literal without the N prefix as varchar.
                    return ("'" + s.Value.Replace("'", "''") + "'", new SqlType(SqlKind.NVarChar, Length: Math.Max(1, s.Value.Length)));
                case NullLiteral:
                    return ("NULL", Vals.Null);
                case VariableReference v:
                {
                    var var = f.Var(v.Name);
                    return (Param(var.V), var.T);
                }
                case GlobalVariableExpression g:
                    // Any global variable other than @@ROWCOUNT and @@IDENTITY gives the int 0
                    // here, unlike SQL Server, where for example @@VERSION gives a string.
                    return g.Name.ToLowerInvariant() switch
                    {
                        "@@rowcount" => (f.RowCount.ToString(), Vals.Int),
                        "@@identity" => (Param(e._lastIdentity), new SqlType(SqlKind.Decimal, 38, 0)),
                        _ => ("0", Vals.Int)
                    };
                case ParenthesisExpression p:
                {
                    var (s, t) = Expr(p.Expression, sc);
                    return ("(" + s + ")", t);
                }
                case UnaryExpression u:
                {
                    var (s, t) = Expr(u.Expression, sc);
                    return (u.UnaryExpressionType == UnaryExpressionType.Negative ? "(-" + s + ")" : s, t);
                }
                case BinaryExpression b:
                    return Binary(b, sc);
                case CastCall cc:
                {
                    var (s, t) = Expr(cc.Parameter, sc);
                    var to = e.TypeOf(cc.DataType, true);
                    return (Vals.Conv(s, t, to, true), to);
                }
                case ConvertCall cv:
                {
                    var (s, t) = Expr(cv.Parameter, sc);
                    var to = e.TypeOf(cv.DataType, true);
                    return (Vals.Conv(s, t, to, true), to);
                }
                case CoalesceExpression co:
                    return Coalesce(co.Expressions, sc);
                case NullIfExpression ni:
                {
                    var (a, ta) = Expr(ni.FirstExpression, sc);
                    var (b, tb) = Expr(ni.SecondExpression, sc);
                    return ($"nullif({a}, {Vals.Conv(b, tb, ta)})", ta);
                }
                case SearchedCaseExpression sce:
                    return Case(sce.WhenClauses.Select(w => (Bool(w.WhenExpression, sc), w.ThenExpression)).ToList(), sce.ElseExpression, sc);
                case SimpleCaseExpression sme:
                    return Case(sme.WhenClauses.Select(w =>
                    {
                        var (a, b, ci) = Unify(sme.InputExpression, w.WhenExpression, sc);
                        return ($"{a} = {b}" + (ci ? " COLLATE CI" : ""), w.ThenExpression);
                    }).ToList(), sme.ElseExpression, sc);
                case IIfCall iif:
                    return Case(new() { (Bool(iif.Predicate, sc), iif.ThenExpression) }, iif.ElseExpression, sc);
                case ScalarSubquery sq:
                {
                    var (s, c) = Query(sq.QueryExpression, sc);
                    return ("(" + s + ")", c[0].Type);
                }
                case LeftFunctionCall lf:
                    return ($"tleft({Str(lf.Parameters[0], sc)}, {Expr(lf.Parameters[1], sc).Sql})", Vals.Str);
                case RightFunctionCall rf:
                    return ($"tright({Str(rf.Parameters[0], sc)}, {Expr(rf.Parameters[1], sc).Sql})", Vals.Str);
                case ParameterlessCall pc when pc.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp:
                    return ("getdate()", Vals.Dt);
                case FunctionCall fc:
                    return Function(fc, sc);
            }
            throw new SqlErr(102, $"Incorrect syntax near '{x.GetType().Name}'.");
        }

        string Str(ScalarExpression x, Scope sc)
        {
            var (s, t) = Expr(x, sc);
            return Vals.Conv(s, t, Vals.Str);
        }

        (string, SqlType) Coalesce(IList<ScalarExpression> args, Scope sc)
        {
            var xs = args.Select(a => Expr(a, sc)).ToList();
            var t = xs.Aggregate(Vals.Null, (a, v) => Vals.Higher(a, v.Type));
            return ($"coalesce({string.Join(", ", xs.Select(v => Vals.Conv(v.Sql, v.Type, t)))})", t);
        }

        (string, SqlType) Case(List<(string When, ScalarExpression Then)> whens, ScalarExpression? els, Scope sc)
        {
            var thens = whens.Select(w => Expr(w.Then, sc)).ToList();
            var el = els == null ? ("NULL", Vals.Null) : Expr(els, sc);
            var t = thens.Aggregate(el.Item2, (a, v) => Vals.Higher(a, v.Type));
            var sb = new StringBuilder("CASE");
            for (int i = 0; i < whens.Count; i++) sb.Append($" WHEN {whens[i].When} THEN {Vals.Conv(thens[i].Sql, thens[i].Type, t)}");
            sb.Append($" ELSE {Vals.Conv(el.Item1, el.Item2, t)} END");
            return (sb.ToString(), t);
        }

        (string, SqlType) Binary(BinaryExpression b, Scope sc)
        {
            var (x, tx) = Expr(b.FirstExpression, sc);
            var (y, ty) = Expr(b.SecondExpression, sc);
            var t = Vals.Higher(tx, ty);
            if (b.BinaryExpressionType == BinaryExpressionType.Add && (Vals.IsStr(t) || t == Vals.Null))
                return ($"({x} || {y})", new SqlType(SqlKind.NVarChar, Length: tx.Length == 0 || ty.Length == 0 ? 0 : Math.Min(8000, tx.Length + ty.Length)));
            if (t.Kind == SqlKind.DateTime && tx.Kind == SqlKind.DateTime && Vals.IsNum(ty) && b.BinaryExpressionType == BinaryExpressionType.Add)
                return ($"dateadd('day', {y}, {x})", Vals.Dt);
            if (Vals.IsStr(tx)) { x = Vals.Conv(x, tx, t); tx = t; }
            if (Vals.IsStr(ty)) { y = Vals.Conv(y, ty, t); ty = t; }
            var op = b.BinaryExpressionType switch
            {
                BinaryExpressionType.Add => "+", BinaryExpressionType.Subtract => "-", BinaryExpressionType.Multiply => "*",
                BinaryExpressionType.Divide => "/", BinaryExpressionType.Modulo => "%", _ => throw new SqlErr(102, "Incorrect syntax near operator.")
            };
            if (t.Kind == SqlKind.Decimal)
            {
                SqlType a = Vals.AsDec(tx), c = Vals.AsDec(ty);
                t = op switch
                {
                    "*" => Vals.Dec(a.Precision + c.Precision + 1, a.Scale + c.Scale),
                    "/" => Vals.Dec(a.Precision - a.Scale + c.Scale + Math.Max(6, a.Scale + c.Precision + 1), Math.Max(6, a.Scale + c.Precision + 1)),
                    _ => Vals.Dec(Math.Max(a.Precision - a.Scale, c.Precision - c.Scale) + Math.Max(a.Scale, c.Scale) + 1, Math.Max(a.Scale, c.Scale))
                };
                if (op == "/") return ($"fdiv({x}, {y})", t);
            }
            if (op == "/" && t.Kind is SqlKind.Int or SqlKind.BigInt) return ($"idiv({x}, {y})", t);
            if (op == "/" && t.Kind == SqlKind.Float) return ($"fdiv({x}, {y})", t);
            return ($"({x} {op} {y})", t);
        }

        (string, SqlType) Function(FunctionCall fc, Scope sc)
        {
            var name = fc.FunctionName.Value.ToLowerInvariant();
            var ps = fc.Parameters;
            if (fc.CallTarget != null)
            {
                // Only the function name is looked up, so the schema written before it has no
                // effect here, unlike SQL Server, which resolves the function within that schema.
                var fn = e._funcs.GetValueOrDefault(name) ?? throw new SqlErr(4121,
                    $"Cannot find either column \"dbo\" or the user-defined function or aggregate \"dbo.{fc.FunctionName.Value}\", or the name is ambiguous.");
                var args = ps.Select(p => e.Eval(p, f)).ToList();
                var r = e.CallFunction(fn, args, f.S);
                return (Param(r.V), r.T);
            }
            string A(int i) => Expr(ps[i], sc).Sql;
            string Part() => ps[0] is ColumnReferenceExpression c ? c.MultiPartIdentifier.Identifiers[0].Value
                : ps[0] is IdentifierLiteral il ? il.Value : ((StringLiteral)ps[0]).Value;
            string Dt(int i) { var (s, t) = Expr(ps[i], sc); return Vals.Conv(s, t, Vals.Dt); }
            string distinct = fc.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "";
            switch (name)
            {
                // SYSDATETIME is treated exactly like GETDATE here, unlike SQL Server, which
                // returns it as datetime2 with finer precision.
                case "getdate" or "sysdatetime" or "current_timestamp": return ("getdate()", Vals.Dt);
                case "isnull":
                {
                    var (a, ta) = Expr(ps[0], sc);
                    var (b, tb) = Expr(ps[1], sc);
                    var t = ta == Vals.Null ? tb : ta;
                    return ($"coalesce({a}, {Vals.Conv(b, tb, t, true)})", t);
                }
                case "coalesce": return Coalesce(ps, sc);
                case "concat":
                    return ("(" + string.Join(" || ", ps.Select(p => $"coalesce({Str(p, sc)}, '')")) + ")", Vals.Str);
                case "substring": return ($"substr({Str(ps[0], sc)}, {A(1)}, {A(2)})", Vals.Str);
                case "replace": return ($"replace({Str(ps[0], sc)}, {Str(ps[1], sc)}, {Str(ps[2], sc)})", Vals.Str);
                case "len": return ($"length(rtrim({Str(ps[0], sc)}, ' '))", Vals.Int);
                // CHAR is typed nvarchar(1) here, unlike SQL Server, which returns char(1).
                case "char": return ($"char({A(0)})", new SqlType(SqlKind.NVarChar, Length: 1));
                case "upper" or "lower" or "ltrim" or "rtrim" or "trim": return ($"{name}({Str(ps[0], sc)})", Vals.Str);
                // Only the first two arguments are used, so a third start-position argument is
                // ignored here, unlike SQL Server, which begins the search at that position.
                case "charindex": return ($"instr(lower({Str(ps[1], sc)}), lower({Str(ps[0], sc)}))", Vals.Int);
                case "datepart": return ($"datepart('{Part()}', {Dt(1)})", Vals.Int);
                case "year" or "month" or "day": return ($"datepart('{name}', {Dt(0)})", Vals.Int);
                case "datename": return ($"datename('{Part()}', {Dt(1)})", Vals.Str);
                case "datediff": return ($"datediff('{Part()}', {Dt(1)}, {Dt(2)})", Vals.Int);
                case "dateadd": return ($"dateadd('{Part()}', {A(1)}, {Dt(2)})", Vals.Dt);
                case "abs" or "floor" or "ceiling":
                {
                    var (a, t) = Expr(ps[0], sc);
                    return ($"{(name == "ceiling" ? "ceil" : name)}({a})", t);
                }
                case "round":
                {
                    var (a, t) = Expr(ps[0], sc);
                    // Only the value and length are passed, so a third argument asking ROUND to
                    // truncate is ignored here, unlike SQL Server, which truncates when that
                    // argument is nonzero.
                    return ($"dround({a}, {A(1)})", t);
                }
                case "count": return ($"count({distinct}{A(0)})", Vals.Int);
                case "sum" or "avg":
                {
                    var (a, t) = Expr(ps[0], sc);
                    // SUM or AVG over a bit column is accepted and typed int here, unlike SQL
                    // Server, which rejects bit as an operand of these aggregates.
                    t = t.Kind switch { SqlKind.Decimal => Vals.Dec(38, Math.Max((int)t.Scale, name == "avg" ? 6 : 0)), SqlKind.Bit => Vals.Int, _ => t };
                    var s = $"{(name == "sum" ? "sum" : "avg")}({distinct}{a})";
                    return (t.Kind is SqlKind.Int or SqlKind.BigInt && name == "avg" ? $"tint({s})" : s, t);
                }
                case "max" or "min":
                {
                    var (a, t) = Expr(ps[0], sc);
                    return ($"{name}({a}{(Vals.IsStr(t) ? " COLLATE CI" : "")})", t);
                }
                case "row_number":
                {
                    var o = fc.OverClause;
                    var part = o.Partitions.Count == 0 ? "" : "PARTITION BY " + string.Join(", ", o.Partitions.Select(p => Expr(p, sc).Sql)) + " ";
                    // ROW_NUMBER without an ORDER BY in its OVER clause is accepted here, unlike
                    // SQL Server, which raises an error because ROW_NUMBER requires that ORDER BY.
                    return ($"row_number() OVER ({part}{(o.OrderByClause == null ? "" : OrderBy(o.OrderByClause, sc).TrimStart())})", Vals.BigInt);
                }
                case "object_id":
                {
                    var n = e.Eval(ps[0], f).V as string;
                    return (Param(n == null ? null : e.ObjectId(n, f)), Vals.Int);
                }
            }
            throw new SqlErr(195, $"'{fc.FunctionName.Value}' is not a recognized built-in function name.");
        }
    }
}
