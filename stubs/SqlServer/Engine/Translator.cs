// Part of a stand-in for Microsoft SQL Server (not the real product): translation of parsed T-SQL
// queries and expressions into SQLite SQL, with the SQL Server type of every expression inferred
// (for result typing and for the implicit conversions SQL Server makes: dates, GUIDs, '+' on text).
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    /// <summary>A column of a table source or of a query result.</summary>
    public sealed class Col
    {
        public string Name = "";
        public TType Type = TType.NVarChar;
        public bool Nullable = true, Identity, Key;
        public string BaseTable, BaseColumn;
        public Col Copy(string name = null) { var c = (Col)MemberwiseClone(); if (name != null) c.Name = name; return c; }
    }

    public sealed class Source
    {
        public string Alias, Table;
        public List<Col> Cols;
        public Col Find(string name) => Cols.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    public sealed class Scope
    {
        public readonly List<Source> Sources = new List<Source>();
        public readonly Scope Parent;
        public List<Col> SelectCols;   // visible to ORDER BY by alias
        public Scope(Scope parent) { Parent = parent; }
    }

    /// <summary>A translated expression: SQLite text, SQL Server type, constant value (storage form) if any.</summary>
    public sealed class Expr
    {
        public string Sql;
        public TType Type;
        public bool IsConst;
        public object Const;
        public Col Column;
        public string Var;       // a plain @variable reference
        public bool IsDefault;   // the DEFAULT keyword
        public Expr(string sql, TType type) { Sql = sql; Type = type; }
        public static Expr Constant(object v, TType t) => new Expr(Values.Literal(v), t) { IsConst = true, Const = v };
    }

    public sealed class QueryResult
    {
        public string Sql;
        public List<Col> Cols = new List<Col>();
        public List<string> SetVars;         // SELECT @v = ...
        public List<AssignmentKind> SetKinds;
        public bool Limited;                 // has ORDER BY / LIMIT (needs wrapping inside a compound)
        public List<string> ItemTexts = new List<string>();
    }

    public sealed class Translator
    {
        readonly Session S;
        public readonly HashSet<string> UsedVars = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        public Translator(Session s) { S = s; }

        public static string Q(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";

        static SqlError Err(int n, string m) => new SqlError(n, m);
        static string ObjName(SchemaObjectName n) => string.Join(".", n.Identifiers.Select(i => i.Value));

        // ---------------------------------------------------------------- queries

        public QueryResult Query(QueryExpression q, Scope outer)
        {
            QueryResult r;
            switch (q)
            {
                case QuerySpecification qs: return Spec(qs, outer);
                case QueryParenthesisExpression p:
                    r = Query(p.QueryExpression, outer);
                    break;
                case BinaryQueryExpression b:
                    {
                        var l = Query(b.FirstQueryExpression, outer);
                        var rr = Query(b.SecondQueryExpression, outer);
                        if (l.Cols.Count != rr.Cols.Count)
                            throw Err(205, "All queries combined using a UNION, INTERSECT or EXCEPT operator must have an equal number of expressions in their target lists.");
                        string op = b.BinaryQueryExpressionType switch
                        {
                            BinaryQueryExpressionType.Union => b.All ? " UNION ALL " : " UNION ",
                            BinaryQueryExpressionType.Except => " EXCEPT ",
                            _ => " INTERSECT "
                        };
                        string W(QueryResult x) => x.Limited ? "SELECT * FROM (" + x.Sql + ")" : x.Sql;
                        r = new QueryResult { Sql = W(l) + op + W(rr), ItemTexts = l.ItemTexts };
                        for (int i = 0; i < l.Cols.Count; i++)
                        {
                            var c = l.Cols[i].Copy();
                            c.Type = TType.Common(l.Cols[i].Type, rr.Cols[i].Type);
                            c.BaseTable = null; c.BaseColumn = null; c.Key = false; c.Identity = false; c.Nullable = true;
                            r.Cols.Add(c);
                        }
                        break;
                    }
                default: throw Err(102, "Incorrect syntax: unsupported query form " + q.GetType().Name + ".");
            }
            if (q.OrderByClause != null)
            {
                var terms = new List<string>();
                foreach (var o in q.OrderByClause.OrderByElements)
                {
                    int idx = -1;
                    if (o.Expression is IntegerLiteral il) idx = int.Parse(il.Value) - 1;
                    else if (o.Expression is ColumnReferenceExpression cr)
                        idx = r.Cols.FindIndex(c => string.Equals(c.Name, cr.MultiPartIdentifier.Identifiers.Last().Value, StringComparison.OrdinalIgnoreCase));
                    if (idx < 0) idx = r.ItemTexts.FindIndex(t => string.Equals(t, DbCatalog.Text(o.Expression).Trim(), StringComparison.OrdinalIgnoreCase));
                    if (idx < 0) throw Err(104, "ORDER BY items must appear in the select list if the statement contains a UNION, INTERSECT or EXCEPT operator.");
                    terms.Add((idx + 1) + (o.SortOrder == SortOrder.Descending ? " DESC" : ""));
                }
                r.Sql = (r.Limited ? "SELECT * FROM (" + r.Sql + ")" : r.Sql) + " ORDER BY " + string.Join(", ", terms);
                r.Limited = true;
            }
            return r;
        }

        QueryResult Spec(QuerySpecification qs, Scope outer)
        {
            var sc = new Scope(outer);
            var r = new QueryResult();
            string from = qs.FromClause != null ? From(qs.FromClause, sc) : null;
            var items = new List<string>();
            foreach (var el in qs.SelectElements)
            {
                switch (el)
                {
                    case SelectStarExpression star:
                        {
                            var srcs = sc.Sources;
                            if (star.Qualifier != null)
                            {
                                var qn = star.Qualifier.Identifiers.Last().Value;
                                var s = FindSource(sc, qn) ?? throw Err(4104, $"The multi-part identifier \"{string.Join(".", star.Qualifier.Identifiers.Select(i => i.Value))}\" could not be bound.");
                                srcs = new List<Source> { s };
                            }
                            if (srcs.Count == 0) throw Err(263, "Must specify table to select from.");
                            foreach (var s in srcs)
                                foreach (var c in s.Cols)
                                {
                                    items.Add(Q(s.Alias) + "." + Q(c.Name));
                                    r.Cols.Add(c.Copy());
                                    r.ItemTexts.Add(c.Name);
                                }
                            break;
                        }
                    case SelectScalarExpression se:
                        {
                            var x = X(se.Expression, sc);
                            var inner = se.Expression;
                            while (inner is ParenthesisExpression pe) inner = pe.Expression;
                            bool isCol = inner is ColumnReferenceExpression;
                            if (isCol && x.Column == null) x.Column = X(inner, sc).Column;
                            string name = se.ColumnName != null ? se.ColumnName.Value : isCol && x.Column != null ? x.Column.Name : "";
                            var col = isCol && x.Column != null ? x.Column.Copy(name) : new Col { Name = name, Type = x.Type };
                            items.Add(x.Sql);
                            r.Cols.Add(col);
                            r.ItemTexts.Add(DbCatalog.Text(se.Expression).Trim());
                            break;
                        }
                    case SelectSetVariable sv:
                        {
                            var x = X(sv.Expression, sc);
                            r.SetVars ??= new List<string>();
                            r.SetKinds ??= new List<AssignmentKind>();
                            r.SetVars.Add(sv.Variable.Name);
                            r.SetKinds.Add(sv.AssignmentKind);
                            items.Add(x.Sql);
                            r.Cols.Add(new Col { Name = "", Type = x.Type });
                            break;
                        }
                    default: throw Err(102, "Incorrect syntax near select element.");
                }
            }
            var sb = new System.Text.StringBuilder("SELECT ");
            if (qs.UniqueRowFilter == UniqueRowFilter.Distinct) sb.Append("DISTINCT ");
            for (int i = 0; i < items.Count; i++)
            {
                if (i > 0) sb.Append(", ");
                var n = r.Cols[i].Name;
                sb.Append(items[i]).Append(" AS ").Append(Q(n.Length > 0 ? n : "_c" + (i + 1)));
            }
            if (from != null) sb.Append(" FROM ").Append(from);
            if (qs.WhereClause?.SearchCondition != null) sb.Append(" WHERE ").Append(B(qs.WhereClause.SearchCondition, sc));
            if (qs.GroupByClause != null)
            {
                var gs = new List<string>();
                // Only plain expressions are accepted in GROUP BY; ROLLUP, CUBE, GROUPING SETS and
                // the empty grouping set fail here with error 102, though SQL Server accepts them.
                foreach (var g in qs.GroupByClause.GroupingSpecifications)
                    if (g is ExpressionGroupingSpecification eg) gs.Add(X(eg.Expression, sc).Sql);
                    else throw Err(102, "Incorrect syntax: unsupported GROUP BY form.");
                sb.Append(" GROUP BY ").Append(string.Join(", ", gs));
            }
            if (qs.HavingClause != null) sb.Append(" HAVING ").Append(B(qs.HavingClause.SearchCondition, sc));
            if (qs.OrderByClause != null)
            {
                sc.SelectCols = r.Cols;
                sb.Append(" ORDER BY ").Append(string.Join(", ", qs.OrderByClause.OrderByElements.Select(o =>
                    (o.Expression is IntegerLiteral ? ((IntegerLiteral)o.Expression).Value : X(o.Expression, sc, true).Sql) + (o.SortOrder == SortOrder.Descending ? " DESC" : ""))));
                sc.SelectCols = null;
                r.Limited = true;
            }
            // TOP with PERCENT adds no LIMIT here, so every row comes back; SQL Server returns
            // that share of the rows. WITH TIES is never read either, so TOP n stops at exactly n
            // rows, where SQL Server also returns rows tied with the last one.
            if (qs.TopRowFilter != null && !qs.TopRowFilter.Percent)
            {
                sb.Append(" LIMIT ").Append(X(qs.TopRowFilter.Expression, sc).Sql);
                r.Limited = true;
            }
            if (qs.OffsetClause != null)
            {
                if (qs.TopRowFilter == null) sb.Append(" LIMIT ").Append(X(qs.OffsetClause.FetchExpression, sc).Sql);
                sb.Append(" OFFSET ").Append(X(qs.OffsetClause.OffsetExpression, sc).Sql);
            }
            r.Sql = sb.ToString();
            return r;
        }

        // ---------------------------------------------------------------- FROM

        public string From(FromClause fc, Scope sc) => string.Join(", ", fc.TableReferences.Select(t => Ref(t, sc)));

        public string Ref(TableReference t, Scope sc)
        {
            switch (t)
            {
                case NamedTableReference n:
                    {
                        var src = NamedSource(n.SchemaObject, n.Alias?.Value, out var sql);
                        sc.Sources.Add(src);
                        return sql;
                    }
                case QualifiedJoin j:
                    {
                        var l = Ref(j.FirstTableReference, sc);
                        var r = Ref(j.SecondTableReference, sc);
                        string kind = j.QualifiedJoinType switch
                        {
                            QualifiedJoinType.LeftOuter => " LEFT JOIN ", QualifiedJoinType.RightOuter => " RIGHT JOIN ",
                            QualifiedJoinType.FullOuter => " FULL JOIN ", _ => " JOIN "
                        };
                        return l + kind + r + " ON " + B(j.SearchCondition, sc);
                    }
                case UnqualifiedJoin u:
                    {
                        // CROSS APPLY and OUTER APPLY are rejected with error 102 in this stub,
                        // while SQL Server runs them.
                        if (u.UnqualifiedJoinType != UnqualifiedJoinType.CrossJoin) throw Err(102, "Incorrect syntax: APPLY is not supported.");
                        var l = Ref(u.FirstTableReference, sc);
                        return l + " CROSS JOIN " + Ref(u.SecondTableReference, sc);
                    }
                case JoinParenthesisTableReference p: return "(" + Ref(p.Join, sc) + ")";
                case QueryDerivedTable d:
                    {
                        var q = Query(d.QueryExpression, sc.Parent);
                        var alias = d.Alias?.Value ?? throw Err(102, "Incorrect syntax: a derived table needs an alias.");
                        var cols = q.Cols.Select(c => c.Copy()).ToList();
                        var sql = q.Sql;
                        int unnamed = cols.FindIndex(c => c.Name.Length == 0);
                        if (unnamed >= 0 && (d.Columns == null || d.Columns.Count == 0))
                            throw Err(8155, $"No column name was specified for column {unnamed + 1} of '{alias}'.");
                        if (d.Columns != null && d.Columns.Count > 0)
                        {
                            for (int i = 0; i < cols.Count && i < d.Columns.Count; i++) cols[i].Name = d.Columns[i].Value;
                            sql = "SELECT " + string.Join(", ", cols.Select((c, i) => Q(q.Cols[i].Name.Length > 0 ? q.Cols[i].Name : "_c" + (i + 1)) + " AS " + Q(c.Name))) + " FROM (" + q.Sql + ")";
                        }
                        sc.Sources.Add(new Source { Alias = alias, Cols = cols });
                        return "(" + sql + ") AS " + Q(alias);
                    }
                default: throw Err(102, "Incorrect syntax: unsupported table source " + t.GetType().Name + ".");
            }
        }

        /// <summary>A base table, temp table or system view, as a source with its SQLite text.</summary>
        public Source NamedSource(SchemaObjectName n, string alias, out string sql)
        {
            var name = n.BaseIdentifier.Value;
            if (SystemViews.TryGet(S, n, out var vsql, out var vcols))
            {
                var a = alias ?? name;
                sql = "(" + vsql + ") AS " + Q(a);
                return new Source { Alias = a, Cols = vcols };
            }
            var db = n.DatabaseIdentifier?.Value;
            if (db != null && !db.Equals(S.Database, StringComparison.OrdinalIgnoreCase) && !(db.Equals("tempdb", StringComparison.OrdinalIgnoreCase) && name.StartsWith("#")))
                throw Err(208, $"Invalid object name '{ObjName(n)}'.");   // no cross-database queries here
            var t = S.FindTable(name) ?? throw Err(208, $"Invalid object name '{ObjName(n)}'.");
            sql = Q(t.Name) + (alias != null ? " AS " + Q(alias) : "");
            return new Source { Alias = alias ?? name, Table = t.Name, Cols = TableCols(t) };
        }

        public static List<Col> TableCols(TableInfo t) => t.Columns.Select(c => new Col
        {
            Name = c.Name, Type = c.Type, Nullable = c.Nullable, Identity = c.Identity, Key = c.IsPk, BaseTable = t.Name, BaseColumn = c.Name
        }).ToList();

        static Source FindSource(Scope sc, string q)
        {
            return sc.Sources.FirstOrDefault(s => string.Equals(s.Alias, q, StringComparison.OrdinalIgnoreCase))
                ?? sc.Sources.FirstOrDefault(s => s.Table != null && string.Equals(s.Table, q, StringComparison.OrdinalIgnoreCase));
        }

        Expr Column(ColumnReferenceExpression cr, Scope sc, bool orderBy)
        {
            if (cr.ColumnType == ColumnType.Wildcard) return new Expr("*", TType.Int);
            var ids = cr.MultiPartIdentifier.Identifiers;
            var name = ids[ids.Count - 1].Value;
            string qual = ids.Count >= 2 ? ids[ids.Count - 2].Value : null;
            if (orderBy && qual == null && sc.SelectCols != null)
            {
                var a = sc.SelectCols.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
                if (a != null) return new Expr(Q(a.Name), a.Type) { Column = a };
            }
            if (qual != null)
            {
                // aliases first through all enclosing scopes; a table's own name only when nothing else matches
                for (int pass = 0; pass < 2; pass++)
                    for (var s = sc; s != null; s = s.Parent)
                    {
                        var src = pass == 0 ? s.Sources.FirstOrDefault(x => string.Equals(x.Alias, qual, StringComparison.OrdinalIgnoreCase))
                            : s.Sources.FirstOrDefault(x => x.Table != null && string.Equals(x.Table, qual, StringComparison.OrdinalIgnoreCase));
                        if (src == null) continue;
                        var c = src.Find(name) ?? throw Err(207, $"Invalid column name '{name}'.");
                        return new Expr(Q(src.Alias) + "." + Q(c.Name), c.Type) { Column = c };
                    }
            }
            for (var s = sc; s != null && qual == null; s = s.Parent)
            {
                Source found = null; Col fc = null;
                foreach (var src in s.Sources)
                {
                    var c = src.Find(name);
                    if (c == null) continue;
                    if (found != null) throw Err(209, $"Ambiguous column name '{name}'.");
                    found = src; fc = c;
                }
                if (found != null) return new Expr(Q(found.Alias) + "." + Q(fc.Name), fc.Type) { Column = fc };
            }
            if (qual != null) throw Err(4104, $"The multi-part identifier \"{string.Join(".", ids.Select(i => i.Value))}\" could not be bound.");
            throw Err(207, $"Invalid column name '{name}'.");
        }

        // ---------------------------------------------------------------- scalar expressions

        public Expr X(ScalarExpression e, Scope sc, bool orderBy = false)
        {
            switch (e)
            {
                case ColumnReferenceExpression cr: return Column(cr, sc, orderBy);
                case IntegerLiteral i:
                    {
                        // An integer literal outside the int range is typed bigint here; SQL
                        // Server types such a literal, for example 2147483648, as numeric/decimal
                        // with scale 0.
                        if (long.TryParse(i.Value, out var v))
                            return Expr.Constant(v, v > int.MaxValue || v < int.MinValue ? TType.BigInt : TType.Int);
                        return Expr.Constant(double.Parse(i.Value, Values.Inv), TType.Dec(i.Value.Length, 0));
                    }
                case NumericLiteral nl:
                    {
                        var t = nl.Value; int dot = t.IndexOf('.');
                        int scale = dot < 0 ? 0 : t.Length - dot - 1, prec = t.Replace(".", "").TrimStart('0').Length;
                        return Expr.Constant(double.Parse(t, Values.Inv), TType.Dec(Math.Max(prec, scale), scale));
                    }
                case RealLiteral rl: return Expr.Constant(double.Parse(rl.Value, Values.Inv), TType.Float);
                case MoneyLiteral ml: return Expr.Constant(double.Parse(ml.Value.TrimStart('$', '£', '€', '¥'), Values.Inv), TType.Money);
                case StringLiteral sl: return Expr.Constant(sl.Value, TType.Str(Math.Max(sl.Value.Length, 1), sl.IsNational));
                case NullLiteral _: return new Expr("NULL", TType.Null) { IsConst = true };
                case BinaryLiteral bl:
                    {
                        var hex = bl.Value.Substring(2);
                        if (hex.Length % 2 == 1) hex = "0" + hex;
                        return Expr.Constant(Convert.FromHexString(hex), new TType("varbinary", Math.Max(1, hex.Length / 2)));
                    }
                case DefaultLiteral _: return new Expr("NULL", TType.Null) { IsDefault = true };
                case IdentifierLiteral idl: return Expr.Constant(idl.Value, TType.Str(idl.Value.Length));
                case VariableReference vr:
                    {
                        var v = S.GetVar(vr.Name) ?? throw Err(137, $"Must declare the scalar variable \"{vr.Name}\".");
                        UsedVars.Add(v.Name);
                        return new Expr(Session.ParamName(v.Name), v.Type) { Var = v.Name };
                    }
                case ParenthesisExpression p:
                    {
                        var x = X(p.Expression, sc, orderBy);
                        return new Expr("(" + x.Sql + ")", x.Type) { IsConst = x.IsConst, Const = x.Const, Var = x.Var };
                    }
                case UnaryExpression u:
                    {
                        var x = X(u.Expression, sc);
                        switch (u.UnaryExpressionType)
                        {
                            case UnaryExpressionType.Negative:
                                if (x.IsConst && x.Const is long l) return Expr.Constant(-l, x.Type);
                                if (x.IsConst && x.Const is double d) return Expr.Constant(-d, x.Type);
                                return new Expr("(-" + x.Sql + ")", x.Type);
                            case UnaryExpressionType.BitwiseNot: return new Expr("(~" + x.Sql + ")", x.Type);
                            default: return x;
                        }
                    }
                case BinaryExpression b: return Binary(b, sc);
                case FunctionCall f: return Function(f, sc);
                case LeftFunctionCall lf: { var a = X(lf.Parameters[0], sc); return new Expr($"t_left({a.Sql}, {X(lf.Parameters[1], sc).Sql})", StrOf(a)); }
                case RightFunctionCall rf: { var a = X(rf.Parameters[0], sc); return new Expr($"t_right({a.Sql}, {X(rf.Parameters[1], sc).Sql})", StrOf(a)); }
                case CastCall cc: return Conv(X(cc.Parameter, sc), TType.FromRef(cc.DataType, true), 0, true);
                case ConvertCall cv: return Conv(X(cv.Parameter, sc), TType.FromRef(cv.DataType, true), cv.Style != null ? (long)Convert.ToDouble(X(cv.Style, sc).Const ?? 0L) : 0, true);
                case SearchedCaseExpression sce:
                    {
                        var sb = new System.Text.StringBuilder("CASE");
                        TType t = TType.Null;
                        var thens = new List<Expr>();
                        foreach (var w in sce.WhenClauses) { var th = X(w.ThenExpression, sc); thens.Add(th); t = TType.Common(t, th.Type); }
                        Expr el = sce.ElseExpression != null ? X(sce.ElseExpression, sc) : null;
                        if (el != null) t = TType.Common(t, el.Type);
                        for (int i = 0; i < thens.Count; i++)
                            sb.Append(" WHEN ").Append(B(sce.WhenClauses[i].WhenExpression, sc)).Append(" THEN ").Append(Conv(thens[i], t, 0, false).Sql);
                        if (el != null) sb.Append(" ELSE ").Append(Conv(el, t, 0, false).Sql);
                        return new Expr(sb.Append(" END").ToString(), t);
                    }
                case SimpleCaseExpression sce:
                    {
                        var input = X(sce.InputExpression, sc);
                        TType t = TType.Null;
                        var thens = new List<Expr>();
                        foreach (var w in sce.WhenClauses) { var th = X(w.ThenExpression, sc); thens.Add(th); t = TType.Common(t, th.Type); }
                        Expr el = sce.ElseExpression != null ? X(sce.ElseExpression, sc) : null;
                        if (el != null) t = TType.Common(t, el.Type);
                        var sb = new System.Text.StringBuilder("CASE");
                        for (int i = 0; i < thens.Count; i++)
                        {
                            var wv = X(sce.WhenClauses[i].WhenExpression, sc);
                            sb.Append(" WHEN ").Append(Compare(input, wv, "=")).Append(" THEN ").Append(Conv(thens[i], t, 0, false).Sql);
                        }
                        if (el != null) sb.Append(" ELSE ").Append(Conv(el, t, 0, false).Sql);
                        return new Expr(sb.Append(" END").ToString(), t);
                    }
                case CoalesceExpression ce:
                    {
                        var xs = ce.Expressions.Select(a => X(a, sc)).ToList();
                        var t = xs.Aggregate(TType.Null, (acc, a) => TType.Common(acc, a.Type));
                        return new Expr("coalesce(" + string.Join(", ", xs.Select(a => Conv(a, t, 0, false).Sql)) + (xs.Count == 1 ? ", NULL" : "") + ")", t);
                    }
                case ScalarSubquery sq:
                    {
                        var q = Query(sq.QueryExpression, sc);
                        if (q.Cols.Count != 1) throw Err(116, "Only one expression can be specified in the select list when the subquery is not introduced with EXISTS.");
                        // The subquery is not checked for the number of rows, and SQLite takes the
                        // first row of a scalar subquery; SQL Server fails with error 512 when
                        // such a subquery returns more than one row.
                        return new Expr("(" + q.Sql + ")", q.Cols[0].Type);
                    }
                default: throw Err(102, "Incorrect syntax: unsupported expression " + e.GetType().Name + ".");
            }
        }

        static TType StrOf(Expr a, int len = -2)
        {
            bool nat = a.Type.IsNational;
            int l = len != -2 ? len : a.Type.IsString ? (a.Type.Name is "text" or "ntext" ? -1 : a.Type.Len) : 30;
            return TType.Str(l, nat);
        }

        Expr Binary(BinaryExpression b, Scope sc)
        {
            var l = X(b.FirstExpression, sc);
            var r = X(b.SecondExpression, sc);
            bool ls = l.Type.IsString || l.Type.IsNull, rs = r.Type.IsString || r.Type.IsNull;
            switch (b.BinaryExpressionType)
            {
                case BinaryExpressionType.Add:
                    if (ls && rs && !(l.Type.IsNull && r.Type.IsNull))
                    {
                        int len = l.Type.Len < 0 || r.Type.Len < 0 || l.Type.Name is "text" or "ntext" || r.Type.Name is "text" or "ntext" ? -1 : l.Type.Len + r.Type.Len;
                        var t = TType.Str(len > 8000 ? -1 : len, l.Type.IsNational || r.Type.IsNational);
                        if (l.IsConst && r.IsConst && l.Const is string a && r.Const is string c) return Expr.Constant(a + c, t);
                        return new Expr("(" + l.Sql + " || " + r.Sql + ")", t);
                    }
                    // IsDate also covers date (and likely the other date types), so date + 1 adds
                    // a day here; SQL Server allows adding a number only to datetime and
                    // smalldatetime and gives an operand type clash for date, time, datetime2 and
                    // datetimeoffset.
                    if (l.Type.IsDate && r.Type.IsNumeric) return new Expr($"t_dateadd('day', {r.Sql}, {l.Sql})", l.Type);
                    if (r.Type.IsDate && l.Type.IsNumeric) return new Expr($"t_dateadd('day', {l.Sql}, {r.Sql})", r.Type);
                    return Arith("+", l, r);
                case BinaryExpressionType.Subtract:
                    // The same difference holds for subtraction: SQL Server rejects date - 1 as an
                    // operand type clash, while this stub subtracts a day.
                    if (l.Type.IsDate && r.Type.IsNumeric) return new Expr($"t_dateadd('day', -({r.Sql}), {l.Sql})", l.Type);
                    return Arith("-", l, r);
                case BinaryExpressionType.Multiply: return Arith("*", l, r);
                case BinaryExpressionType.Divide: return Arith("/", l, r);
                case BinaryExpressionType.Modulo: return Arith("%", l, r);
                case BinaryExpressionType.BitwiseAnd: return new Expr($"({l.Sql} & {r.Sql})", TType.Common(l.Type, r.Type));
                case BinaryExpressionType.BitwiseOr: return new Expr($"({l.Sql} | {r.Sql})", TType.Common(l.Type, r.Type));
                case BinaryExpressionType.BitwiseXor: return new Expr($"(({l.Sql} | {r.Sql}) - ({l.Sql} & {r.Sql}))", TType.Common(l.Type, r.Type));
                default: throw Err(102, "Incorrect syntax near operator.");
            }
        }

        Expr Arith(string op, Expr l, Expr r)
        {
            TType lt = l.Type.IsString ? NumFromString(l) : l.Type, rt = r.Type.IsString ? NumFromString(r) : r.Type;
            TType t;
            if ((lt.Name is "decimal" or "numeric" || rt.Name is "decimal" or "numeric") && !lt.IsApprox && !rt.IsApprox)
            {
                var a = AsDec(lt); var c = AsDec(rt);
                int p, s;
                switch (op)
                {
                    case "*": p = a.p + c.p + 1; s = a.s + c.s; break;
                    case "/": s = Math.Max(6, a.s + c.p + 1); p = a.p - a.s + c.s + s; break;
                    default: s = Math.Max(a.s, c.s); p = Math.Max(a.p - a.s, c.p - c.s) + s + 1; break;
                }
                if (p > 38) { int integral = p - s; s = Math.Max(Math.Min(s, 38 - integral), Math.Min(s, 6)); p = 38; }
                t = TType.Dec(p, s);
            }
            else t = TType.Common(lt, rt);
            if (t.IsNull) t = TType.Int;
            string ls = l.Sql, rs = r.Sql;
            // SQLite divides integers as integers, as SQL Server does; other types must divide as reals.
            if (op == "/" && !t.IsInteger) ls = "(" + ls + " * 1.0)";
            return new Expr("(" + ls + " " + op + " " + rs + ")", t);
        }

        static TType NumFromString(Expr x) => x.IsConst && x.Const is string s && long.TryParse(s.Trim(), out _) ? TType.Int : TType.Float;
        static (int p, int s) AsDec(TType t) => t.Name switch
        {
            "decimal" or "numeric" => (t.Prec, t.Scale), "money" => (19, 4), "smallmoney" => (10, 4), "bigint" => (19, 0),
            "int" => (10, 0), "smallint" => (5, 0), "tinyint" => (3, 0), "bit" => (1, 0), _ => (18, 0)
        };

        /// <summary>Convert an expression to type t (CAST/CONVERT, or assignment to a column or variable).</summary>
        public Expr Conv(Expr x, TType t, long style, bool cast)
        {
            if (t == null || t.IsNull || x.Type.IsNull) return new Expr(x.Sql, t ?? x.Type) { IsConst = x.IsConst, Const = x.Const };
            if (x.IsDefault) return x;
            if (t.IsString)
            {
                int len = cast ? t.Len : -1;
                if (x.IsConst && x.Const != null && x.Type.IsString)
                {
                    var s = (string)x.Const;
                    if (len > 0 && s.Length > len) s = s.Substring(0, len);
                    return Expr.Constant(s, t);
                }
                if (x.Type.IsString)
                    return new Expr(len > 0 && (x.Type.Len < 0 || x.Type.Len > len) ? $"substr({x.Sql}, 1, {len})" : x.Sql, t);
                return new Expr($"t_tostr({x.Sql}, '{x.Type.Name}', {x.Type.Scale}, {style}, {len})", t);
            }
            if (x.IsConst && x.Const != null)
            {
                if (cast) return Expr.Constant(Values.ToStorage(x.Const, t), t);
                try { return Expr.Constant(Values.ToStorage(x.Const, t), t); }
                catch (SqlError) { return new Expr($"t_conv({x.Sql}, '{t.Name}', {t.Len}, {t.Prec}, {t.Scale})", t); }
            }
            bool same = (t.IsInteger && x.Type.IsInteger && t.Name != "bit") || (t.IsApprox && (x.Type.IsApprox || x.Type.IsExact))
                || (t.IsExact && x.Type.IsExact && !cast) || (t.IsDate && x.Type.IsDate && t.Name != "date") || (t.IsGuid && x.Type.IsGuid) || (t.IsBinary && x.Type.IsBinary);
            if (same) return new Expr(x.Sql, t) { Column = x.Column };
            return new Expr($"t_conv({x.Sql}, '{t.Name}', {t.Len}, {t.Prec}, {t.Scale})", t);
        }

        /// <summary>A value compared with (or assigned to) something of type other, converted as SQL Server would.</summary>
        public string Coerce(Expr x, TType other)
        {
            if (other == null || x.Type.IsNull) return x.Sql;
            if (other.IsDate && !x.Type.IsDate)
            {
                if (x.IsConst && x.Const != null) return Values.Literal(Values.ToStorage(x.Const, other.Name == "date" ? TType.DateTime : other));
                if (x.Type.IsString) return $"t_todate({x.Sql})";
            }
            else if (other.IsGuid && !x.Type.IsGuid)
            {
                if (x.IsConst && x.Const is string) return Values.Literal(Values.ToStorage(x.Const, other));
                if (x.Type.IsString) return $"t_toguid({x.Sql})";
            }
            else if (other.IsNumeric && x.IsConst && x.Const is string s)
                return Values.Literal(Values.ToStorage(s, other.IsInteger && long.TryParse(s.Trim(), out _) ? TType.BigInt : TType.Float));
            return x.Sql;
        }

        string Compare(Expr a, Expr b, string op)
        {
            var l = Coerce(a, b.Type); var r = Coerce(b, a.Type);
            bool text = a.Type.IsTextStored || b.Type.IsTextStored;
            return l + " " + op + " " + (text ? "(" + r + ") COLLATE NOCASE" : r);
        }

        Expr Function(FunctionCall f, Scope sc)
        {
            var name = f.FunctionName.Value.ToUpperInvariant();
            var ps = f.Parameters;
            if (f.CallTarget != null) throw Err(4121, $"Cannot find either column \"{DbCatalog.Text(f.CallTarget)}\" or the user-defined function or aggregate \"{DbCatalog.Text(f)}\", or the name is ambiguous.");
            Expr A(int i) => X(ps[i], sc);
            string Part(int i) => Functions.Part(ps[i] is ColumnReferenceExpression c ? c.MultiPartIdentifier.Identifiers.Last().Value : ps[i] is Literal l ? l.Value : DbCatalog.Text(ps[i]).Trim());
            void Need(int min, int max) { if (ps.Count < min || ps.Count > max) throw Err(174, $"The {name.ToLowerInvariant()} function requires {min} argument(s)."); }
            string distinct = f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "";
            switch (name)
            {
                case "COUNT":
                    Need(1, 1);
                    return new Expr($"count({distinct}{A(0).Sql})", TType.Int);
                case "SUM":
                    {
                        Need(1, 1);
                        var a = A(0); var t = a.Type;
                        // bit is summed as int here; SQL Server refuses SUM over a bit operand
                        // with an error that bit is invalid for the sum operator.
                        TType rt = t.Name switch
                        {
                            "int" or "smallint" or "tinyint" or "bit" => TType.Int, "bigint" => TType.BigInt, "money" or "smallmoney" => TType.Money,
                            "decimal" or "numeric" => TType.Dec(38, t.Scale), _ => TType.Float
                        };
                        return new Expr($"sum({distinct}{a.Sql})", rt);
                    }
                case "MIN": case "MAX": { Need(1, 1); var a = A(0); return new Expr($"{name.ToLowerInvariant()}({distinct}{a.Sql})", a.Type); }
                case "ISNULL":
                    {
                        Need(2, 2);
                        var a = A(0); var b = A(1);
                        var t = a.Type.IsNull ? b.Type : a.Type;
                        // Conv with cast false sets no length limit, so the replacement value
                        // keeps its full length. SQL Server converts it to the first argument's
                        // type and truncates it: with @v varchar(2) set to NULL, ISNULL(@v,
                        // 'abcdef') yields 'ab' there but 'abcdef' here.
                        return new Expr($"ifnull({a.Sql}, {Conv(b, t, 0, false).Sql})", t);
                    }
                case "LEN": Need(1, 1); return new Expr($"t_len({A(0).Sql})", TType.Int);
                case "LEFT": case "RIGHT": { Need(2, 2); var a = A(0); return new Expr($"t_{name.ToLowerInvariant()}({a.Sql}, {A(1).Sql})", StrOf(a)); }
                case "SUBSTRING": { Need(3, 3); var a = A(0); return new Expr($"t_substring({a.Sql}, {A(1).Sql}, {A(2).Sql})", StrOf(a)); }
                case "UPPER": { Need(1, 1); var a = A(0); return new Expr($"upper({a.Sql})", StrOf(a)); }
                case "REPLACE":
                    {
                        Need(3, 3);
                        var a = A(0); var b = A(1); var c = A(2);
                        bool nat = a.Type.IsNational || b.Type.IsNational || c.Type.IsNational;
                        return new Expr($"t_replace({a.Sql}, {b.Sql}, {c.Sql})", TType.Str(a.Type.Len < 0 ? -1 : nat ? 4000 : 8000, nat));
                    }
                case "ROUND":
                    {
                        Need(2, 3);
                        var a = A(0);
                        var t = a.Type.IsString ? TType.Float : a.Type;
                        return new Expr($"t_round({a.Sql}, {A(1).Sql}, {(ps.Count > 2 ? A(2).Sql : "NULL")})", t);
                    }
                // GETDATE, and NEWID below, never call Need, so any arguments are ignored; SQL
                // Server rejects these functions when they are given arguments.
                case "GETDATE": return new Expr("t_getdate()", TType.DateTime);
                case "DATEADD":
                    {
                        Need(3, 3);
                        var d = A(2);
                        return new Expr($"t_dateadd('{Part(0)}', {A(1).Sql}, {d.Sql})", d.Type.IsDate ? d.Type : TType.DateTime);
                    }
                case "DATEDIFF": Need(3, 3); return new Expr($"t_datediff('{Part(0)}', {A(1).Sql}, {A(2).Sql})", TType.Int);
                case "YEAR": case "MONTH":
                    Need(1, 1); return new Expr($"t_datepart('{name.ToLowerInvariant()}', {A(0).Sql})", TType.Int);
                case "NEWID": return new Expr("t_newid()", TType.Guid);
                // Any built-in outside this list, such as AVG, LOWER, ABS, DAY or CHARINDEX, gets
                // error 195 here, although SQL Server provides it.
                default: throw Err(195, $"'{f.FunctionName.Value}' is not a recognized built-in function name.");
            }
        }

        // ---------------------------------------------------------------- predicates

        public string B(BooleanExpression b, Scope sc)
        {
            switch (b)
            {
                case BooleanComparisonExpression c:
                    {
                        string op = c.ComparisonType switch
                        {
                            BooleanComparisonType.Equals => "=", BooleanComparisonType.NotEqualToBrackets => "<>", BooleanComparisonType.NotEqualToExclamation => "<>",
                            BooleanComparisonType.GreaterThan => ">", BooleanComparisonType.LessThan => "<", BooleanComparisonType.GreaterThanOrEqualTo => ">=",
                            BooleanComparisonType.LessThanOrEqualTo => "<=", BooleanComparisonType.NotLessThan => ">=", BooleanComparisonType.NotGreaterThan => "<=",
                            _ => throw Err(102, "Incorrect syntax near comparison.")
                        };
                        return Compare(X(c.FirstExpression, sc), X(c.SecondExpression, sc), op);
                    }
                case BooleanBinaryExpression bb:
                    return "(" + B(bb.FirstExpression, sc) + (bb.BinaryExpressionType == BooleanBinaryExpressionType.And ? " AND " : " OR ") + B(bb.SecondExpression, sc) + ")";
                case BooleanNotExpression n: return "NOT (" + B(n.Expression, sc) + ")";
                case BooleanParenthesisExpression p: return "(" + B(p.Expression, sc) + ")";
                case BooleanIsNullExpression isn: return X(isn.Expression, sc).Sql + (isn.IsNot ? " IS NOT NULL" : " IS NULL");
                case InPredicate ip:
                    {
                        var x = X(ip.Expression, sc);
                        string lhs = x.Type.IsTextStored ? x.Sql + " COLLATE NOCASE" : x.Sql;
                        string list;
                        if (ip.Subquery != null)
                        {
                            var q = Query(ip.Subquery.QueryExpression, sc);
                            if (q.Cols.Count != 1) throw Err(116, "Only one expression can be specified in the select list when the subquery is not introduced with EXISTS.");
                            if (!x.Type.IsTextStored && q.Cols[0].Type.IsTextStored) lhs = x.Sql + " COLLATE NOCASE";
                            list = q.Sql;
                        }
                        else
                        {
                            var vs = ip.Values.Select(v => X(v, sc)).ToList();
                            if (!x.Type.IsTextStored && vs.Any(v => v.Type.IsTextStored && !v.IsConst)) lhs = x.Sql + " COLLATE NOCASE";
                            list = string.Join(", ", vs.Select(v => Coerce(v, x.Type)));
                        }
                        return lhs + (ip.NotDefined ? " NOT IN (" : " IN (") + list + ")";
                    }
                case LikePredicate lp:
                    {
                        var x = X(lp.FirstExpression, sc); var p = X(lp.SecondExpression, sc);
                        if (p.IsConst && p.Const is string ps && ps.Contains('['))
                            return (lp.NotDefined ? "NOT " : "") + $"t_like({x.Sql}, {p.Sql})";
                        return x.Sql + (lp.NotDefined ? " NOT LIKE " : " LIKE ") + p.Sql + (lp.EscapeExpression != null ? " ESCAPE " + X(lp.EscapeExpression, sc).Sql : "");
                    }
                case BooleanTernaryExpression t:
                    {
                        var x = X(t.FirstExpression, sc); var lo = X(t.SecondExpression, sc); var hi = X(t.ThirdExpression, sc);
                        var tx = x.Type.IsNull ? TType.Common(lo.Type, hi.Type) : x.Type;
                        string coll = tx.IsString ? " COLLATE NOCASE" : "";
                        return "(" + Coerce(x, lo.Type) + coll + (t.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween ? " NOT BETWEEN " : " BETWEEN ")
                            + Coerce(lo, tx) + " AND " + Coerce(hi, tx) + ")";
                    }
                case ExistsPredicate ep: return "EXISTS (" + Query(ep.Subquery.QueryExpression, sc).Sql + ")";
                default: throw Err(102, "Incorrect syntax: unsupported predicate " + b.GetType().Name + ".");
            }
        }
    }
}
