// Part of a stand-in for Microsoft SQL Server (not the real product): one client session. It runs
// T-SQL batches and RPC calls: procedural statements (DECLARE, SET, IF, WHILE, EXEC) are
// interpreted here; queries and DML are translated to SQLite by Translator and run on the session's
// SQLite connection; DDL changes both the SQLite file and its catalog.
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    public sealed class Variable
    {
        public string Name;
        public TType Type;
        public object Value;   // storage form
    }

    public sealed partial class Session : IEngineSession
    {
        public readonly SqliteEngine Engine;
        DbCatalog cat;
        SqliteConnection conn;
        public string Database => cat.Name;

        public SqlError PendingError;
        bool noCount, fmtOnly, inWrite;
        readonly HashSet<string> identityInsert = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, TableInfo> temps = new Dictionary<string, TableInfo>(StringComparer.OrdinalIgnoreCase);
        Dictionary<string, Variable> vars = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
        List<BatchItem> output = new List<BatchItem>();
        int depth;

        sealed class BreakSignal : Exception { }
        sealed class ContinueSignal : Exception { }
        sealed class ReturnSignal : Exception { public int Status; }

        internal Session(SqliteEngine engine, string database)
        {
            Engine = engine;
            Open(database);
        }

        void Open(string database)
        {
            var c = Engine.Catalog(database) ?? throw new EngineException(4060, $"Cannot open database \"{database}\" requested by the login. The login failed.");
            var old = conn;
            conn = Engine.Connect(c.Path, this);
            if (old != null) { Engine.Release(cat); old.Dispose(); }
            cat = c;
            Engine.Acquire(cat);
            // Temporary tables are forgotten on every database change, while in SQL Server a
            // session's #tables live in tempdb and stay usable after USE.
            temps.Clear(); identityInsert.Clear();
        }

        public void UseDatabase(string name) => Open(name);

        public void Dispose()
        {
            if (conn != null) { Engine.Release(cat); conn.Dispose(); conn = null; }
        }

        public static string ParamName(string var)
        {
            var sb = new System.Text.StringBuilder("@v_");
            foreach (var ch in var.TrimStart('@').ToLowerInvariant()) sb.Append(char.IsLetterOrDigit(ch) ? ch : '_');
            return sb.ToString();
        }

        public Variable GetVar(string name) => vars.TryGetValue(name, out var v) ? v : null;

        public TableInfo FindTable(string name)
        {
            if (name.StartsWith("#")) return temps.TryGetValue(name, out var t) ? t : null;
            return cat.Table(name);
        }

        // ================================================================ entry points

        public IList<BatchItem> ExecuteBatch(string sql)
        {
            output = new List<BatchItem>();
            foreach (var text in SplitGo(sql ?? ""))
            {
                if (text.Trim().Length == 0) continue;
                vars = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
                RunText(text);   // as sqlcmd: an error ends its GO part, the next part still runs
            }
            return output;
        }

        public IList<BatchItem> ExecuteRpc(string procName, IList<SqlParam> parameters)
        {
            output = new List<BatchItem>();
            vars = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
            try
            {
                var args = (parameters ?? new List<SqlParam>()).Select(p => new Arg
                {
                    Name = string.IsNullOrEmpty(p.Name) ? null : (p.Name.StartsWith("@") ? p.Name : "@" + p.Name),
                    Value = p.Value is DBNull ? null : p.Value,
                    Type = SafeType(p.SqlType), Output = p.IsOutput, Client = p
                }).ToList();
                int status = CallProc(procName, args);
                if (!IsSystemProc(procName)) output.Add(new BatchItem { ReturnStatus = status });
            }
            catch (SqlError e) { AddError(e); }
            return output;
        }

        static TType SafeType(string t)
        {
            if (string.IsNullOrEmpty(t)) return null;
            try { return TType.Parse(t); } catch { return null; }
        }

        static IEnumerable<string> SplitGo(string sql)
        {
            var lines = sql.Replace("\r\n", "\n").Split('\n');
            var sb = new System.Text.StringBuilder();
            foreach (var line in lines)
            {
                // a line holding only GO (optionally a count, a ';' or a comment) ends a batch, as in sqlcmd
                if (System.Text.RegularExpressions.Regex.IsMatch(line, @"^\s*GO(\s+\d+)?\s*;?\s*(--.*)?$", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                {
                    yield return sb.ToString();
                    sb.Clear();
                }
                else sb.Append(line).Append('\n');
            }
            yield return sb.ToString();
        }

        /// <summary>Parse and run one batch; false when it ended with an error.</summary>
        bool RunText(string text)
        {
            try
            {
                var script = Engine.Parse(text);
                foreach (var b in script.Batches) RunList(b.Statements);
                return true;
            }
            catch (ReturnSignal) { return true; }
            catch (BreakSignal) { return true; }
            catch (ContinueSignal) { return true; }
            catch (SqlError e) { AddError(e); return false; }
        }

        void AddError(SqlError e)
        {
            output.Add(new BatchItem { ErrorNumber = e.Number, ErrorMessage = e.Message });
        }

        void RunList(IEnumerable<TSqlStatement> list)
        {
            foreach (var st in list) Exec(st);
        }

        void Count(long n)
        {
            if (!noCount) output.Add(new BatchItem { RowsAffected = (int)n });
        }

        // ================================================================ statements

        void Exec(TSqlStatement st)
        {
            switch (st)
            {
                case SelectStatement s: ExecSelect(s); break;
                case InsertStatement s: ExecInsert(s); break;
                case UpdateStatement s: ExecUpdate(s); break;
                case DeleteStatement s: ExecDelete(s); break;
                case DeclareVariableStatement d:
                    foreach (var el in d.Declarations)
                    {
                        var v = new Variable { Name = el.VariableName.Value, Type = TType.FromRef(el.DataType) };
                        vars[v.Name] = v;
                        if (el.Value != null) Assign(v, el.Value, AssignmentKind.Equals);
                    }
                    break;
                case SetVariableStatement sv:
                    {
                        var v = GetVar(sv.Variable.Name) ?? throw new SqlError(137, $"Must declare the scalar variable \"{sv.Variable.Name}\".");
                        if (sv.Expression == null) throw new SqlError(102, "Incorrect syntax near 'SET'.");
                        Assign(v, sv.Expression, sv.AssignmentKind);
                        break;
                    }
                case IfStatement i:
                    if (EvalBool(i.Predicate)) Exec(i.ThenStatement);
                    else if (i.ElseStatement != null) Exec(i.ElseStatement);
                    break;
                case WhileStatement w:
                    while (EvalBool(w.Predicate))
                    {
                        try { Exec(w.Statement); }
                        catch (BreakSignal) { break; }
                        catch (ContinueSignal) { }
                    }
                    break;
                case BeginEndBlockStatement be: RunList(be.StatementList.Statements); break;
                case BreakStatement _: throw new BreakSignal();
                case ContinueStatement _: throw new ContinueSignal();
                case ReturnStatement r:
                    throw new ReturnSignal { Status = r.Expression == null ? 0 : Convert.ToInt32(Values.ToStorage(Eval(r.Expression).value, TType.Int) ?? 0L) };
                // PRINT is dropped without evaluating its text, while SQL Server evaluates it and
                // sends the text to the client as an informational message.
                case PrintStatement _: break;
                case ExecuteStatement e: ExecExecute(e); break;
                case PredicateSetStatement ps:
                    if ((ps.Options & SetOptions.NoCount) != 0) noCount = ps.IsOn;
                    if ((ps.Options & SetOptions.FmtOnly) != 0) fmtOnly = ps.IsOn;
                    break;
                case SetIdentityInsertStatement si:
                    {
                        var t = FindTable(si.Table.BaseIdentifier.Value) ?? throw new SqlError(208, $"Invalid object name '{si.Table.BaseIdentifier.Value}'.");
                        if (t.IdentityColumn == null) throw new SqlError(8106, $"Table '{t.Name}' does not have the identity property. Cannot perform SET operation.");
                        // Turning IDENTITY_INSERT ON for one table quietly turns it OFF for any
                        // other, while SQL Server raises error 8107 when another table already has
                        // it ON in the session.
                        if (si.IsOn) { identityInsert.Clear(); identityInsert.Add(t.Name); } else identityInsert.Remove(t.Name);
                        break;
                    }
                // These SET statements are accepted and change nothing here: SET ROWCOUNT does not
                // cap affected rows, and SET commands such as DATEFIRST or LANGUAGE have no
                // effect, unlike in SQL Server.
                case SetTextSizeStatement _: case SetTransactionIsolationLevelStatement _:
                case SetRowCountStatement _: case SetStatisticsStatement _: case SetOffsetsStatement _: case SetErrorLevelStatement _:
                case SetCommandStatement _:
                    break;
                case UseStatement u: Use(u.DatabaseName.Value); break;
                case DeclareTableVariableStatement _: throw new SqlError(102, "Incorrect syntax: table variables are not supported by this SQL Server stand-in.");
                case TruncateTableStatement tt:
                    {
                        var t = FindTable(tt.TableName.BaseIdentifier.Value) ?? throw new SqlError(4701, $"Cannot find the object \"{tt.TableName.BaseIdentifier.Value}\" because it does not exist or you do not have permissions.");
                        Write(() => { Raw("DELETE FROM " + Translator.Q(t.Name)); t.IdentCurrent = null; if (!t.IsTemp) cat.SaveIdent(conn, t); });
                        break;
                    }
                default: ExecDdl(st); break;
            }
        }

        void Use(string name)
        {
            if (Engine.Catalog(name) == null) throw new SqlError(911, $"Database '{name}' does not exist. Make sure that the name is entered correctly.");
            Open(name);
        }

        // ================================================================ evaluation helpers

        SqliteCommand Cmd(string sql, Translator tr)
        {
            var cmd = conn.CreateCommand();
            cmd.CommandText = sql;
            cmd.CommandTimeout = 600;
            if (tr != null)
                foreach (var n in tr.UsedVars)
                {
                    var v = GetVar(n);
                    cmd.Parameters.AddWithValue(ParamName(n), v?.Value ?? DBNull.Value);
                }
            return cmd;
        }

        void Raw(string sql)
        {
            using var cmd = conn.CreateCommand();
            cmd.CommandText = sql;
            Sqlite(() => cmd.ExecuteNonQuery());
        }

        /// <summary>Run SQLite work; its errors come back as SQL Server errors.</summary>
        T Sqlite<T>(Func<T> f, string table = null, bool update = false)
        {
            PendingError = null;
            try { return f(); }
            catch (SqliteException e)
            {
                if (PendingError != null) { var p = PendingError; PendingError = null; throw p; }
                throw MapError(e, table, update);
            }
        }

        SqlError MapError(SqliteException e, string table, bool update)
        {
            var m = e.Message;
            int c = m.IndexOf(": '", StringComparison.Ordinal);
            string detail = c >= 0 ? m.Substring(c + 3).TrimEnd('.', '\'') : m;
            if (detail.StartsWith("no such table: ")) return new SqlError(208, $"Invalid object name '{detail.Substring(15)}'.");
            if (detail.StartsWith("no such column: ")) return new SqlError(207, $"Invalid column name '{detail.Substring(16).Split('.').Last()}'.");
            if (detail.StartsWith("ambiguous column name: ")) return new SqlError(209, $"Ambiguous column name '{detail.Substring(23).Split('.').Last()}'.");
            if (detail.StartsWith("NOT NULL constraint failed: "))
            {
                var col = detail.Substring(28).Split('.').Last();
                return new SqlError(515, $"Cannot insert the value NULL into column '{col}', table '{Database}.dbo.{table ?? detail.Substring(28).Split('.')[0]}'; column does not allow nulls. {(update ? "UPDATE" : "INSERT")} fails.");
            }
            // SQLite reports every constraint failure with code 19, so CHECK and FOREIGN KEY
            // failures also come back here as primary key violation 2627, where SQL Server reports
            // 547.
            if (detail.StartsWith("UNIQUE constraint failed: ") || e.SqliteErrorCode == 19)
            {
                var t = table ?? "?";
                var ti = table != null ? FindTable(table) : null;
                return new SqlError(2627, $"Violation of PRIMARY KEY constraint '{ti?.PkName ?? "PK_" + t}'. Cannot insert duplicate key in object 'dbo.{t}'.");
            }
            // SQLite busy or locked errors become 1222 at once, while SQL Server by default waits
            // for the lock and raises 1222 only after SET LOCK_TIMEOUT has set a limit.
            if (e.SqliteErrorCode == 5 || e.SqliteErrorCode == 6) return new SqlError(1222, "Lock request time out period exceeded.");
            return new SqlError(e.SqliteErrorCode == 1 ? 102 : 50000, detail);
        }

        /// <summary>Value and type of an expression with no table source.</summary>
        (object value, TType type) Eval(ScalarExpression e)
        {
            var tr = new Translator(this);
            var x = tr.X(e, new Scope(null));
            if (x.IsConst) return (x.Const, x.Type);
            if (x.Var != null) return (GetVar(x.Var).Value, x.Type);
            using var cmd = Cmd("SELECT " + x.Sql, tr);
            var v = Sqlite(() => cmd.ExecuteScalar());
            return (v is DBNull ? null : v, x.Type);
        }

        bool EvalBool(BooleanExpression b)
        {
            var tr = new Translator(this);
            var sql = "SELECT CASE WHEN " + tr.B(b, new Scope(null)) + " THEN 1 ELSE 0 END";
            using var cmd = Cmd(sql, tr);
            return Convert.ToInt64(Sqlite(() => cmd.ExecuteScalar())) == 1;
        }

        void Assign(Variable v, ScalarExpression e, AssignmentKind kind)
        {
            var (val, t) = Eval(e);
            SetVar(v, Combine(v, val, kind));
        }

        object Combine(Variable v, object val, AssignmentKind kind)
        {
            if (kind == AssignmentKind.Equals) return val;
            if (v.Value == null || val == null) return null;
            if (v.Type.IsString && kind == AssignmentKind.AddEquals) return Values.AsString(v.Value) + Values.AsString(val);
            double a = Convert.ToDouble(v.Value, Values.Inv), b = Convert.ToDouble(Values.ToStorage(val, TType.Float), Values.Inv);
            double r = kind switch
            {
                AssignmentKind.AddEquals => a + b, AssignmentKind.SubtractEquals => a - b, AssignmentKind.MultiplyEquals => a * b,
                AssignmentKind.DivideEquals => v.Type.IsInteger ? Math.Truncate(a / b) : a / b, AssignmentKind.ModEquals => a % b, _ => b
            };
            return r;
        }

        void SetVar(Variable v, object value)
        {
            var s = Values.ToStorage(value, v.Type);
            if (s is string str && v.Type.IsString && v.Type.Len > 0 && str.Length > v.Type.Len) s = str.Substring(0, v.Type.Len);
            v.Value = s;
        }

        /// <summary>Run a translated query and read its rows as storage values.</summary>
        List<object[]> Read(QueryResult q, Translator tr)
        {
            var rows = new List<object[]>();
            using var cmd = Cmd(q.Sql, tr);
            Sqlite(() =>
            {
                using var r = cmd.ExecuteReader();
                while (r.Read())
                {
                    var row = new object[r.FieldCount];
                    for (int i = 0; i < row.Length; i++) { var v = r.GetValue(i); row[i] = v is DBNull ? null : v; }
                    rows.Add(row);
                }
                return 0;
            });
            return rows;
        }

        static ResultColumn ToResultColumn(Col c)
        {
            var rc = c.Type.ToColumn(c.Name);
            rc.Nullable = c.Nullable; rc.IsIdentity = c.Identity; rc.IsKey = c.Key;
            rc.BaseTable = c.BaseTable; rc.BaseColumn = c.BaseColumn;
            return rc;
        }

        /// <summary>Run statement work in a write transaction (unless one is already open).</summary>
        void Write(Action a)
        {
            if (inWrite) { a(); return; }
            Raw("BEGIN IMMEDIATE");
            inWrite = true;
            try { a(); inWrite = false; Raw("COMMIT"); }
            catch
            {
                inWrite = false;
                try { Raw("ROLLBACK"); } catch (SqlError) { }
                throw;
            }
        }

        // ================================================================ SELECT

        void ExecSelect(SelectStatement s)
        {
            var tr = new Translator(this);
            var q = tr.Query(s.QueryExpression, null);
            if (q.SetVars != null)
            {
                if (fmtOnly) return;
                var rows = Read(q, tr);
                foreach (var row in rows)
                    for (int i = 0; i < q.SetVars.Count; i++)
                    {
                        var v = GetVar(q.SetVars[i]) ?? throw new SqlError(137, $"Must declare the scalar variable \"{q.SetVars[i]}\".");
                        SetVar(v, Combine(v, row[i], q.SetKinds[i]));
                    }
                return;
            }
            if (s.Into != null) { SelectInto(s.Into, q, tr); return; }
            var rs = new ResultSet { Columns = q.Cols.Select(ToResultColumn).ToList() };
            if (!fmtOnly)
            {
                using var cmd = Cmd(q.Sql, tr);
                Sqlite(() =>
                {
                    using var r = cmd.ExecuteReader();
                    var types = q.Cols.Select(c => c.Type).ToArray();
                    while (r.Read())
                    {
                        var row = new object[types.Length];
                        for (int i = 0; i < row.Length; i++) row[i] = Values.FromStorage(r.GetValue(i), types[i]);
                        rs.Rows.Add(row);
                    }
                    return 0;
                });
            }
            output.Add(new BatchItem { Rows = rs });
        }

        void SelectInto(SchemaObjectName into, QueryResult q, Translator tr)
        {
            var name = into.BaseIdentifier.Value;
            if (FindTable(name) != null) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
            var t = new TableInfo { Name = name, IsTemp = name.StartsWith("#") };
            for (int i = 0; i < q.Cols.Count; i++)
            {
                var c = q.Cols[i];
                if (c.Name.Length == 0) throw new SqlError(1038, "An object or column name is missing or empty.");
                var type = c.Type.IsNull ? TType.Int : c.Type;
                t.Columns.Add(new ColumnInfo { Name = c.Name, Type = type, Nullable = c.Nullable || !c.Identity, Identity = c.Identity && c.BaseTable != null });
            }
            if (fmtOnly) return;
            long n = 0;
            Write(() =>
            {
                CreateSqliteTable(t, null);
                using var cmd = Cmd("INSERT INTO " + Translator.Q(t.Name) + " (" + string.Join(", ", t.Columns.Select(c => Translator.Q(c.Name))) + ") " + q.Sql, tr);
                n = Sqlite(() => cmd.ExecuteNonQuery(), t.Name);
                if (t.IdentityColumn != null)
                {
                    using var mx = Cmd("SELECT max(" + Translator.Q(t.IdentityColumn.Name) + ") FROM " + Translator.Q(t.Name), null);
                    var m = mx.ExecuteScalar();
                    t.IdentCurrent = m is long l ? l : (long?)null;
                }
                SaveTable(t);
            });
            Count(n);
        }

        // ================================================================ INSERT

        sealed class RowSource { public List<object[]> Rows = new List<object[]>(); public List<bool[]> Defaults = new List<bool[]>(); }

        void ExecInsert(InsertStatement st)
        {
            var spec = st.InsertSpecification;
            var target = spec.Target as NamedTableReference ?? throw new SqlError(102, "Incorrect syntax: unsupported INSERT target.");
            var t = FindTable(target.SchemaObject.BaseIdentifier.Value)
                ?? throw new SqlError(208, $"Invalid object name '{string.Join(".", target.SchemaObject.Identifiers.Select(i => i.Value))}'.");
            bool identOn = identityInsert.Contains(t.Name);
            var identCol = t.IdentityColumn;
            List<ColumnInfo> cols;
            if (spec.Columns != null && spec.Columns.Count > 0)
                cols = spec.Columns.Select(c =>
                {
                    var n = c.MultiPartIdentifier.Identifiers.Last().Value;
                    return t.Find(n) ?? throw new SqlError(207, $"Invalid column name '{n}'.");
                }).ToList();
            else
            {
                if (identOn) throw new SqlError(8101, $"An explicit value for the identity column in table '{t.Name}' can only be specified when a column list is used and IDENTITY_INSERT is ON.");
                cols = t.Columns.Where(c => !c.Identity).ToList();
            }
            if (identCol != null && cols.Contains(identCol) && !identOn)
                throw new SqlError(544, $"Cannot insert explicit value for identity column in table '{t.Name}' when IDENTITY_INSERT is set to OFF.");
            if (identCol != null && identOn && !cols.Contains(identCol))
                throw new SqlError(545, $"Explicit value must be specified for identity column in table '{t.Name}' either when IDENTITY_INSERT is set to ON or when a replication user is inserting into a NOT FOR REPLICATION identity column.");

            var src = new RowSource();
            switch (spec.InsertSource)
            {
                case ValuesInsertSource v:
                    if (v.IsDefaultValues) { cols = new List<ColumnInfo>(); src.Rows.Add(new object[0]); src.Defaults.Add(new bool[0]); break; }
                    foreach (var rv in v.RowValues)
                    {
                        if (rv.ColumnValues.Count > cols.Count) throw new SqlError(110, "There are fewer columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.");
                        if (rv.ColumnValues.Count < cols.Count) throw new SqlError(109, "There are more columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.");
                        var tr = new Translator(this);
                        var xs = rv.ColumnValues.Select(e => tr.X(e, new Scope(null))).ToList();
                        var row = new object[xs.Count]; var defs = new bool[xs.Count];
                        var pending = new List<int>();
                        for (int i = 0; i < xs.Count; i++)
                        {
                            if (xs[i].IsDefault) defs[i] = true;
                            else if (xs[i].IsConst) row[i] = xs[i].Const;
                            else if (xs[i].Var != null) row[i] = GetVar(xs[i].Var).Value;
                            else pending.Add(i);
                        }
                        if (pending.Count > 0)
                        {
                            using var cmd = Cmd("SELECT " + string.Join(", ", pending.Select(i => xs[i].Sql)), tr);
                            Sqlite(() =>
                            {
                                using var r = cmd.ExecuteReader();
                                r.Read();
                                for (int k = 0; k < pending.Count; k++) { var x = r.GetValue(k); row[pending[k]] = x is DBNull ? null : x; }
                                return 0;
                            });
                        }
                        src.Rows.Add(row); src.Defaults.Add(defs);
                    }
                    break;
                case SelectInsertSource s:
                    {
                        var tr = new Translator(this);
                        var q = tr.Query(s.Select, null);
                        if (q.Cols.Count != cols.Count) throw new SqlError(120, "The select list for the INSERT statement contains " + (q.Cols.Count < cols.Count ? "fewer" : "more") + " items than the insert list. The number of SELECT values must match the number of INSERT columns.");
                        if (fmtOnly) return;
                        src.Rows = Read(q, tr);
                        src.Defaults = src.Rows.Select(_ => new bool[cols.Count]).ToList();
                        break;
                    }
                case ExecuteInsertSource ex:
                    {
                        if (fmtOnly) return;
                        var saved = output; output = new List<BatchItem>();
                        try { ExecExecute(new ExecuteStatement { ExecuteSpecification = ex.Execute }); }
                        finally { var got = output; output = saved; var rs = got.FirstOrDefault(x => x.Rows != null)?.Rows; if (rs != null) foreach (var r in rs.Rows) { src.Rows.Add(r.Select(Values.Plain).ToArray()); src.Defaults.Add(new bool[cols.Count]); } }
                        break;
                    }
                default: throw new SqlError(102, "Incorrect syntax: unsupported INSERT source.");
            }
            if (fmtOnly) return;
            InsertRows(t, cols, src);
        }

        void InsertRows(TableInfo t, List<ColumnInfo> cols, RowSource src)
        {
            var identCol = t.IdentityColumn;
            int n = 0;
            Write(() =>
            {
                using var cmd = conn.CreateCommand();
                cmd.CommandText = "INSERT INTO " + Translator.Q(t.Name) + " (" + string.Join(", ", t.Columns.Select(c => Translator.Q(c.Name))) + ") VALUES ("
                    + string.Join(", ", t.Columns.Select((c, i) => "@c" + i)) + ")";
                var ps = t.Columns.Select((c, i) => cmd.Parameters.Add(new SqliteParameter("@c" + i, DBNull.Value))).ToArray();
                var pos = t.Columns.Select(c => cols.IndexOf(c)).ToArray();
                for (int r = 0; r < src.Rows.Count; r++)
                {
                    var row = src.Rows[r]; var defs = src.Defaults[r];
                    var vals = new object[t.Columns.Count];
                    for (int j = 0; j < t.Columns.Count; j++)
                    {
                        var c = t.Columns[j];
                        int k = pos[j];
                        object v;
                        if (k >= 0 && !defs[k]) v = Values.ToStorage(row[k], c.Type);
                        else if (c.Identity) { long next = t.IdentCurrent.HasValue ? t.IdentCurrent.Value + c.Incr : c.Seed; t.IdentCurrent = next; v = next; }
                        else if (c.Default != null) v = DefaultValue(c);
                        else v = null;
                        if (c.Identity && k >= 0 && v is long iv && (t.IdentCurrent == null || (c.Incr > 0 ? iv > t.IdentCurrent : iv < t.IdentCurrent))) t.IdentCurrent = iv;
                        if (v == null && !c.Nullable)
                            throw new SqlError(515, $"Cannot insert the value NULL into column '{c.Name}', table '{(t.IsTemp ? "tempdb" : Database)}.dbo.{t.Name}'; column does not allow nulls. INSERT fails.");
                        vals[j] = v;
                        ps[j].Value = v ?? DBNull.Value;
                    }
                    try { Sqlite(() => cmd.ExecuteNonQuery(), t.Name); }
                    catch (SqlError e) when (e.Number == 2627) { throw DuplicateKey(t, vals); }
                    n++;
                }
                if (identCol != null && !t.IsTemp) cat.SaveIdent(conn, t);
            });
            Count(n);
        }

        SqlError DuplicateKey(TableInfo t, object[] vals)
        {
            var key = t.Columns.Select((c, i) => (c, i)).Where(x => x.c.IsPk).Select(x => Values.AsString(vals[x.i]) ?? "<NULL>").ToList();
            if (key.Count > 0 && t.PkName != null)
                return new SqlError(2627, $"Violation of PRIMARY KEY constraint '{t.PkName}'. Cannot insert duplicate key in object 'dbo.{t.Name}'. The duplicate key value is ({string.Join(", ", key)}).");
            return new SqlError(2601, $"Cannot insert duplicate key row in object 'dbo.{t.Name}' with unique index. The statement has been terminated.");
        }

        object DefaultValue(ColumnInfo c)
        {
            var e = c.DefaultExpr;
            while (e is ParenthesisExpression p) e = p.Expression;
            switch (e)
            {
                case null: return null;
                case FunctionCall f when f.FunctionName.Value.Equals("newid", StringComparison.OrdinalIgnoreCase): return Values.ToStorage(Guid.NewGuid(), c.Type);
                case FunctionCall f when f.FunctionName.Value.Equals("getdate", StringComparison.OrdinalIgnoreCase): return Values.ToStorage(DateTime.Now, c.Type);
                default: return Values.ToStorage(Eval(e).value, c.Type);
            }
        }

        // ================================================================ UPDATE / DELETE

        /// <summary>The scope of an UPDATE/DELETE and the source that is its target.</summary>
        (Scope sc, string from, Source target, TableInfo table) DmlScope(Translator tr, TableReference targetRef, FromClause fromClause)
        {
            var target = targetRef as NamedTableReference ?? throw new SqlError(102, "Incorrect syntax: unsupported UPDATE/DELETE target.");
            var tname = target.SchemaObject.BaseIdentifier.Value;
            var sc = new Scope(null);
            string from = null;
            Source src;
            if (fromClause != null)
            {
                from = tr.From(fromClause, sc);
                src = sc.Sources.FirstOrDefault(s => string.Equals(s.Alias, tname, StringComparison.OrdinalIgnoreCase) && s.Table != null);
                if (src == null)
                {
                    var byTable = sc.Sources.Where(s => s.Table != null && string.Equals(s.Table, tname, StringComparison.OrdinalIgnoreCase)).ToList();
                    if (byTable.Count > 1) throw new SqlError(8154, $"The table '{tname}' is ambiguous.");
                    src = byTable.FirstOrDefault();
                }
                if (src == null)
                {
                    src = tr.NamedSource(target.SchemaObject, null, out var tsql);
                    sc.Sources.Insert(0, src);
                    from = tsql + ", " + from;
                }
            }
            else
            {
                src = tr.NamedSource(target.SchemaObject, target.Alias?.Value, out var tsql);
                sc.Sources.Add(src);
            }
            var t = src.Table != null ? FindTable(src.Table) : null;
            if (t == null) throw new SqlError(4406, $"Update or insert of view or function '{tname}' failed because it contains a derived or constant field.");
            return (sc, from, src, t);
        }

        void ExecUpdate(UpdateStatement st)
        {
            var spec = st.UpdateSpecification;
            var tr = new Translator(this);
            var (sc, from, src, t) = DmlScope(tr, spec.Target, spec.FromClause);
            var sets = new List<(ColumnInfo col, string sql)>();
            var varSets = new List<(Variable v, int idx)>();
            foreach (var sc0 in spec.SetClauses)
            {
                if (!(sc0 is AssignmentSetClause a)) throw new SqlError(102, "Incorrect syntax near SET.");
                if (a.Column == null)
                {
                    var v = GetVar(a.Variable.Name) ?? throw new SqlError(137, $"Must declare the scalar variable \"{a.Variable.Name}\".");
                    varSets.Add((v, -1));
                    continue;
                }
                var name = a.Column.MultiPartIdentifier.Identifiers.Last().Value;
                var col = t.Find(name) ?? throw new SqlError(207, $"Invalid column name '{name}'.");
                if (col.Identity) throw new SqlError(8102, $"Cannot update identity column '{col.Name}'.");
                var x = tr.X(a.NewValue, sc);
                if (x.IsDefault) x = Expr.Constant(DefaultValue(col), col.Type);
                if (a.AssignmentKind != AssignmentKind.Equals)
                {
                    var cur = new Expr(Translator.Q(src.Alias) + "." + Translator.Q(col.Name), col.Type);
                    string op = a.AssignmentKind switch { AssignmentKind.AddEquals => col.Type.IsString ? "||" : "+", AssignmentKind.SubtractEquals => "-", AssignmentKind.MultiplyEquals => "*", AssignmentKind.DivideEquals => "/", _ => "%" };
                    x = new Expr("(" + cur.Sql + " " + op + " " + x.Sql + ")", col.Type);
                }
                var conv = tr.Conv(x, col.Type, 0, false);
                if (conv.IsConst && conv.Const == null && !col.Nullable)
                    throw new SqlError(515, $"Cannot insert the value NULL into column '{col.Name}', table '{Database}.dbo.{t.Name}'; column does not allow nulls. UPDATE fails.");
                sets.Add((col, conv.Sql));
            }
            if (varSets.Count > 0) throw new SqlError(102, "Incorrect syntax: variable assignment in UPDATE is not supported.");
            string where = spec.WhereClause?.SearchCondition != null ? tr.B(spec.WhereClause.SearchCondition, sc) : null;
            string top = spec.TopRowFilter != null ? tr.X(spec.TopRowFilter.Expression, sc).Sql : null;
            if (fmtOnly) return;
            long n = 0;
            var q = Translator.Q(t.Name);
            if (from == null)
            {
                string alias = src.Alias;
                var sql = "UPDATE " + q + " AS " + Translator.Q(alias) + " SET " + string.Join(", ", sets.Select(s => Translator.Q(s.col.Name) + " = " + s.sql));
                if (top != null) sql += " WHERE rowid IN (SELECT rowid FROM " + q + " AS " + Translator.Q(alias) + (where != null ? " WHERE " + where : "") + " LIMIT " + top + ")";
                else if (where != null) sql += " WHERE " + where;
                Write(() => { using var cmd = Cmd(sql, tr); n = Sqlite(() => cmd.ExecuteNonQuery(), t.Name, true); });
            }
            else
            {
                var sel = "SELECT " + Translator.Q(src.Alias) + ".rowid" + string.Concat(sets.Select(s => ", " + s.sql)) + " FROM " + from
                    + (where != null ? " WHERE " + where : "") + (top != null ? " LIMIT " + top : "");
                Write(() =>
                {
                    List<object[]> rows;
                    using (var cmd = Cmd(sel, tr)) rows = ReadCmd(cmd);
                    using var up = conn.CreateCommand();
                    up.CommandText = "UPDATE " + q + " SET " + string.Join(", ", sets.Select((s, i) => Translator.Q(s.col.Name) + " = @s" + i)) + " WHERE rowid = @rid";
                    var ps = sets.Select((s, i) => up.Parameters.Add(new SqliteParameter("@s" + i, DBNull.Value))).ToArray();
                    var rid = up.Parameters.Add(new SqliteParameter("@rid", 0L));
                    var seen = new HashSet<long>();
                    foreach (var row in rows)
                    {
                        if (!seen.Add((long)row[0])) continue;
                        rid.Value = row[0];
                        for (int i = 0; i < ps.Length; i++) ps[i].Value = row[i + 1] ?? DBNull.Value;
                        Sqlite(() => up.ExecuteNonQuery(), t.Name, true);
                    }
                    n = seen.Count;
                });
            }
            Count(n);
        }

        List<object[]> ReadCmd(SqliteCommand cmd)
        {
            var rows = new List<object[]>();
            Sqlite(() =>
            {
                using var r = cmd.ExecuteReader();
                while (r.Read())
                {
                    var row = new object[r.FieldCount];
                    for (int i = 0; i < row.Length; i++) { var v = r.GetValue(i); row[i] = v is DBNull ? null : v; }
                    rows.Add(row);
                }
                return 0;
            });
            return rows;
        }

        void ExecDelete(DeleteStatement st)
        {
            var spec = st.DeleteSpecification;
            var tr = new Translator(this);
            var (sc, from, src, t) = DmlScope(tr, spec.Target, spec.FromClause);
            string where = spec.WhereClause?.SearchCondition != null ? tr.B(spec.WhereClause.SearchCondition, sc) : null;
            string top = spec.TopRowFilter != null ? tr.X(spec.TopRowFilter.Expression, sc).Sql : null;
            if (fmtOnly) return;
            var q = Translator.Q(t.Name);
            string sql;
            if (from == null && top == null)
                sql = "DELETE FROM " + q + " AS " + Translator.Q(src.Alias) + (where != null ? " WHERE " + where : "");
            else
                sql = "DELETE FROM " + q + " WHERE rowid IN (SELECT " + Translator.Q(src.Alias) + ".rowid FROM " + (from ?? q + " AS " + Translator.Q(src.Alias))
                    + (where != null ? " WHERE " + where : "") + (top != null ? " LIMIT " + top : "") + ")";
            long n = 0;
            Write(() => { using var cmd = Cmd(sql, tr); n = Sqlite(() => cmd.ExecuteNonQuery(), t.Name); });
            Count(n);
        }

        // ================================================================ EXEC and procedures

        sealed class Arg { public string Name; public object Value; public TType Type; public bool Output; public string OutVar; public SqlParam Client; }

        /// <summary>An OUTPUT argument gets the final value of its parameter (a caller's variable, or the RPC parameter).</summary>
        void GiveBack(Arg a, Variable inner)
        {
            if (!a.Output || inner == null) return;
            if (a.OutVar != null) { var ov = GetVar(a.OutVar); if (ov != null) SetVar(ov, inner.Value); }
            if (a.Client != null) a.Client.Value = Values.FromStorage(inner.Value, inner.Type);
        }

        static bool IsSystemProc(string name)
        {
            var n = name.Split('.').Last().Trim('[', ']').ToLowerInvariant();
            return n is "sp_executesql" or "sp_pkeys" or "sp_rename";
        }

        void ExecExecute(ExecuteStatement e)
        {
            var spec = e.ExecuteSpecification;
            switch (spec.ExecutableEntity)
            {
                case ExecutableStringList sl:
                    {
                        var text = string.Concat(sl.Strings.Select(s => Values.AsString(Eval(s).value) ?? ""));
                        var saved = vars;
                        vars = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
                        try { RunNested(text); } finally { vars = saved; }
                        break;
                    }
                case ExecutableProcedureReference pr:
                    {
                        string name = pr.ProcedureReference.ProcedureReference?.Name != null
                            ? string.Join(".", pr.ProcedureReference.ProcedureReference.Name.Identifiers.Select(i => i.Value))
                            : Values.AsString(GetVar(pr.ProcedureReference.ProcedureVariable.Name)?.Value);
                        var args = pr.Parameters.Select(p =>
                        {
                            var (v, t) = Eval(p.ParameterValue);
                            return new Arg { Name = p.Variable?.Name, Value = v, Type = t, Output = p.IsOutput, OutVar = p.IsOutput && p.ParameterValue is VariableReference vr ? vr.Name : null };
                        }).ToList();
                        int status = CallProc(name, args);
                        if (spec.Variable != null) SetVar(GetVar(spec.Variable.Name) ?? throw new SqlError(137, $"Must declare the scalar variable \"{spec.Variable.Name}\"."), (long)status);
                        break;
                    }
                default: throw new SqlError(102, "Incorrect syntax near 'EXEC'.");
            }
        }

        void RunNested(string text)
        {
            var script = Engine.Parse(text);
            foreach (var b in script.Batches) RunList(b.Statements);
        }

        int CallProc(string fullName, List<Arg> args)
        {
            var name = fullName.Split('.').Last().Trim('[', ']');
            if (++depth > 32) { depth = 0; throw new SqlError(217, "Maximum stored procedure, function, trigger, or view nesting level exceeded (limit 32)."); }
            try
            {
                switch (name.ToLowerInvariant())
                {
                    case "sp_executesql": SpExecuteSql(args); return 0;
                    case "sp_pkeys": SpPkeys(args); return 0;
                    case "sp_rename": SpRename(args); return 0;
                }
                var text = cat.Proc(name) ?? throw new SqlError(2812, $"Could not find stored procedure '{fullName}'.");
                var script = Engine.Parse(text);
                var st = script.Batches.SelectMany(b => b.Statements).FirstOrDefault();
                var def = st switch { CreateProcedureStatement c => (ProcedureStatementBody)c, AlterProcedureStatement a => a, CreateOrAlterProcedureStatement ca => ca, _ => null }
                    ?? throw new SqlError(2812, $"Could not find stored procedure '{fullName}'.");
                var saved = vars;
                var frame = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
                var outs = new List<(Variable inner, Arg arg)>();
                for (int i = 0; i < def.Parameters.Count; i++)
                {
                    var p = def.Parameters[i];
                    var v = new Variable { Name = p.VariableName.Value, Type = TType.FromRef(p.DataType) };
                    frame[v.Name] = v;
                    var a = args.FirstOrDefault(x => x.Name != null && x.Name.Equals(v.Name, StringComparison.OrdinalIgnoreCase))
                        ?? (i < args.Count && args[i].Name == null ? args[i] : null);
                    if (a != null) { SetVar(v, a.Value); outs.Add((v, a)); }
                    else if (p.Value != null) { var saved2 = vars; vars = frame; try { SetVar(v, Eval(p.Value).value); } finally { vars = saved2; } }
                    else throw new SqlError(201, $"Procedure or function '{name}' expects parameter '{v.Name}', which was not supplied.");
                }
                foreach (var a in args.Where(x => x.Name != null))
                    if (!def.Parameters.Any(p => p.VariableName.Value.Equals(a.Name, StringComparison.OrdinalIgnoreCase)))
                        throw new SqlError(8145, $"{a.Name} is not a parameter for procedure {name}.");
                if (args.Count > def.Parameters.Count) throw new SqlError(8144, $"Procedure or function {name} has too many arguments specified.");
                vars = frame;
                bool savedNoCount = noCount;
                int status = 0;
                try { RunList(def.StatementList?.Statements ?? new List<TSqlStatement>()); }
                catch (ReturnSignal r) { status = r.Status; }
                finally { vars = saved; noCount = savedNoCount; }
                foreach (var (inner, a) in outs) GiveBack(a, inner);
                return status;
            }
            finally { depth--; }
        }

        void SpExecuteSql(List<Arg> args)
        {
            if (args.Count == 0) throw new SqlError(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.");
            var stmt = Values.AsString(args[0].Value) ?? "";
            var frame = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
            int next = 1;
            if (args.Count > 1 && (args[1].Name == null || args[1].Name.Equals("@params", StringComparison.OrdinalIgnoreCase)))
            {
                next = 2;
                var decl = Values.AsString(args[1].Value);
                if (!string.IsNullOrWhiteSpace(decl))
                {
                    // With OUTPUT stripped from the declarations, a value comes back whenever the
                    // caller marks its argument OUTPUT. SQL Server also needs the parameter
                    // declared OUTPUT in @params and raises an error otherwise.
                    decl = System.Text.RegularExpressions.Regex.Replace(decl, @"\b(OUTPUT|OUT|READONLY)\b", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                    var d = Engine.Parse("DECLARE " + decl).Batches[0].Statements[0] as DeclareVariableStatement;
                    foreach (var el in d.Declarations)
                        frame[el.VariableName.Value] = new Variable { Name = el.VariableName.Value, Type = TType.FromRef(el.DataType) };
                }
            }
            var declared = frame.Values.ToList();
            var outs = new List<(Variable inner, Arg arg)>();
            for (int i = next; i < args.Count; i++)
            {
                var a = args[i];
                Variable v = a.Name != null ? (frame.TryGetValue(a.Name, out var fv) ? fv : null) : (i - next < declared.Count ? declared[i - next] : null);
                if (v == null)
                {
                    if (a.Name == null) throw new SqlError(8144, "Procedure or function sp_executesql has too many arguments specified.");
                    v = new Variable { Name = a.Name, Type = a.Type ?? TypeOfValue(a.Value) };
                    frame[v.Name] = v;
                }
                v.Value = Values.ToStorage(a.Value, v.Type);
                outs.Add((v, a));
            }
            var saved = vars;
            vars = frame;
            try { RunNested(stmt); }
            catch (ReturnSignal) { }
            finally { vars = saved; }
            foreach (var (inner, a) in outs) GiveBack(a, inner);
        }

        static TType TypeOfValue(object v) => v switch
        {
            null => TType.NVarChar, int _ => TType.Int, long _ => TType.BigInt, short _ => TType.SmallInt, byte _ => new TType("tinyint", 1, 3), bool _ => TType.Bit,
            double _ => TType.Float, float _ => new TType("real", 4, 24), decimal _ => TType.Dec(38, 10), Guid _ => TType.Guid, DateTime _ => TType.DateTime,
            byte[] _ => new TType("varbinary", -1), _ => TType.NVarChar
        };

        void SpPkeys(List<Arg> args)
        {
            string Get(string n, int pos) => Values.AsString((args.FirstOrDefault(a => a.Name != null && a.Name.Equals(n, StringComparison.OrdinalIgnoreCase))
                ?? (pos < args.Count && args[pos].Name == null ? args[pos] : null))?.Value);
            var tname = Get("@table_name", 0) ?? throw new SqlError(201, "Procedure or function 'sp_pkeys' expects parameter '@table_name', which was not supplied.");
            var rs = new ResultSet();
            foreach (var (n, ty) in new[] { ("TABLE_QUALIFIER", TType.SysName), ("TABLE_OWNER", TType.SysName), ("TABLE_NAME", TType.SysName), ("COLUMN_NAME", TType.SysName), ("KEY_SEQ", TType.SmallInt), ("PK_NAME", TType.SysName) })
                rs.Columns.Add(ty.ToColumn(n));
            var t = FindTable(tname);
            if (t != null)
            {
                short seq = 1;
                foreach (var c in t.Columns.Where(c => c.IsPk))
                    rs.Rows.Add(new object[] { Database, "dbo", t.Name, c.Name, seq++, t.PkName });
            }
            output.Add(new BatchItem { Rows = rs });
        }

        /// <summary>sp_rename of a table (@objtype OBJECT or none), as the converter renames event_temp to event.</summary>
        void SpRename(List<Arg> args)
        {
            string Get(string n, int pos) => Values.AsString((args.FirstOrDefault(a => a.Name != null && a.Name.Equals(n, StringComparison.OrdinalIgnoreCase))
                ?? (pos < args.Count && args[pos].Name == null ? args[pos] : null))?.Value);
            var obj = Get("@objname", 0); var nn = Get("@newname", 1); var type = (Get("@objtype", 2) ?? "").Trim().ToUpperInvariant();
            if (obj == null || nn == null) throw new SqlError(201, "Procedure or function 'sp_rename' expects parameter '@newname', which was not supplied.");
            nn = nn.Trim().Trim('[', ']');
            // Only tables can be renamed. SQL Server's sp_rename also renames columns, indexes and
            // other objects through @objtype values such as COLUMN or INDEX, which give error
            // 15248 here.
            var table = type is "" or "OBJECT" ? cat.Table(obj.Split('.').Last().Trim().Trim('[', ']')) : null;
            if (table == null) throw new SqlError(15248, $"Either the parameter @objname is ambiguous or the claimed @objtype ({(type.Length == 0 ? "OBJECT" : type)}) is wrong.");
            if (FindTable(nn) != null || cat.Proc(nn) != null) throw new SqlError(15335, $"Error: The new name '{nn}' is already in use as a object name and would cause a duplicate that is not permitted.");
            var renamed = table.Clone();
            renamed.Name = nn;
            Write(() =>
            {
                Raw($"ALTER TABLE {Translator.Q(table.Name)} RENAME TO {Translator.Q(nn)}");
                cat.SaveTable(conn, renamed, table.Name);
            });
        }

        object Scalar(string sql)
        {
            using var cmd = Cmd(sql, null);
            var v = Sqlite(() => cmd.ExecuteScalar());
            return v is DBNull ? null : v;
        }
    }
}
