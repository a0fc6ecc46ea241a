// Part of a stand-in for Microsoft SQL Server (not the real product): the catalog of one database.
// Each SQLite file keeps the declared SQL Server shape of its tables in __tsql_objects (tables and
// procedures) and __tsql_columns (columns in order, type, nullability, identity, default, key).
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    public sealed class ColumnInfo
    {
        public string Name;
        public TType Type;
        public bool Nullable = true, Identity, IsPk;
        public long Seed = 1, Incr = 1;
        /// <summary>Default as SQL Server shows it in information_schema.columns, e.g. "((0))", "(newid())".</summary>
        public string Default;
        public string DefaultName;
        ScalarExpression _defaultExpr;
        public ScalarExpression DefaultExpr
        {
            get
            {
                if (Default == null) return null;
                if (_defaultExpr == null)
                {
                    var f = new TSql160Parser(true).Parse(new System.IO.StringReader("SELECT " + Default), out var errs);
                    if (errs.Count == 0)
                        _defaultExpr = ((SelectScalarExpression)((QuerySpecification)((SelectStatement)((TSqlScript)f).Batches[0].Statements[0]).QueryExpression).SelectElements[0]).Expression;
                }
                return _defaultExpr;
            }
        }
        public ColumnInfo Clone() => (ColumnInfo)MemberwiseClone();
    }

    public sealed class TableInfo
    {
        public string Name;
        public long ObjectId;
        public List<ColumnInfo> Columns = new List<ColumnInfo>();
        public string PkName;
        public long? IdentCurrent;
        public bool IsTemp;
        public ColumnInfo Find(string name) => Columns.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
        public ColumnInfo IdentityColumn => Columns.FirstOrDefault(c => c.Identity);
        public TableInfo Clone()
        {
            var t = (TableInfo)MemberwiseClone();
            t.Columns = Columns.Select(c => c.Clone()).ToList();
            return t;
        }
    }

    /// <summary>Tables and procedures of one database, shared by its sessions; loaded from the file.</summary>
    public sealed class DbCatalog
    {
        public readonly string Name, Path;
        /// <summary>
        /// Tables and procedures are keyed by bare name, compared case-insensitively, so one name
        /// stands for every schema; SQL Server keeps names per schema and compares them by the
        /// database collation.
        /// </summary>
        readonly Dictionary<string, TableInfo> tables = new Dictionary<string, TableInfo>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, (long id, string text)> procs = new Dictionary<string, (long, string)>(StringComparer.OrdinalIgnoreCase);
        public readonly object Sync = new object();

        public DbCatalog(string name, string path) { Name = name; Path = path; }

        public const string MetaDdl =
            "CREATE TABLE IF NOT EXISTS __tsql_objects (object_id INTEGER PRIMARY KEY, name TEXT COLLATE NOCASE UNIQUE, type TEXT, pk_name TEXT, ident_current INT, definition TEXT, create_date TEXT);" +
            "CREATE TABLE IF NOT EXISTS __tsql_columns (table_name TEXT COLLATE NOCASE, ordinal INT, column_name TEXT COLLATE NOCASE, data_type TEXT, max_length INT, num_precision INT, num_scale INT," +
            " is_nullable INT, is_identity INT, ident_seed INT, ident_incr INT, column_default TEXT, default_name TEXT, is_pk INT);" +
            "CREATE INDEX IF NOT EXISTS __tsql_columns_t ON __tsql_columns(table_name, ordinal);";

        public void Load(SqliteConnection c)
        {
            using (var cmd = c.CreateCommand()) { cmd.CommandText = MetaDdl; cmd.ExecuteNonQuery(); }
            lock (Sync)
            {
                tables.Clear(); procs.Clear();
                using (var cmd = c.CreateCommand())
                {
                    cmd.CommandText = "SELECT object_id, name, type, pk_name, ident_current, definition FROM __tsql_objects";
                    using var r = cmd.ExecuteReader();
                    while (r.Read())
                    {
                        if (r.GetString(2) == "P") procs[r.GetString(1)] = (r.GetInt64(0), r.GetString(5));
                        else tables[r.GetString(1)] = new TableInfo
                        {
                            ObjectId = r.GetInt64(0), Name = r.GetString(1), PkName = r.IsDBNull(3) ? null : r.GetString(3),
                            IdentCurrent = r.IsDBNull(4) ? (long?)null : r.GetInt64(4)
                        };
                    }
                }
                using (var cmd = c.CreateCommand())
                {
                    cmd.CommandText = "SELECT table_name, column_name, data_type, max_length, num_precision, num_scale, is_nullable, is_identity, ident_seed, ident_incr, column_default, default_name, is_pk FROM __tsql_columns ORDER BY table_name, ordinal";
                    using var r = cmd.ExecuteReader();
                    while (r.Read())
                    {
                        if (!tables.TryGetValue(r.GetString(0), out var t)) continue;
                        t.Columns.Add(new ColumnInfo
                        {
                            Name = r.GetString(1), Type = new TType(r.GetString(2), r.GetInt32(3), r.GetInt32(4), r.GetInt32(5)),
                            Nullable = r.GetInt64(6) != 0, Identity = r.GetInt64(7) != 0, Seed = r.GetInt64(8), Incr = r.GetInt64(9),
                            Default = r.IsDBNull(10) ? null : r.GetString(10), DefaultName = r.IsDBNull(11) ? null : r.GetString(11), IsPk = r.GetInt64(12) != 0
                        });
                    }
                }
            }
        }

        public TableInfo Table(string name) { lock (Sync) return tables.TryGetValue(name, out var t) ? t : null; }
        public List<TableInfo> AllTables() { lock (Sync) return tables.Values.ToList(); }
        public string Proc(string name) { lock (Sync) return procs.TryGetValue(name, out var p) ? p.text : null; }
        public bool ObjectExists(string name) { lock (Sync) return tables.ContainsKey(name) || procs.ContainsKey(name); }

        static void Exec(SqliteConnection c, string sql, params (string, object)[] ps)
        {
            using var cmd = c.CreateCommand();
            cmd.CommandText = sql;
            foreach (var (n, v) in ps) cmd.Parameters.AddWithValue(n, v ?? DBNull.Value);
            cmd.ExecuteNonQuery();
        }

        /// <summary>Write a table's metadata (new or changed) and publish it to the sessions.</summary>
        public void SaveTable(SqliteConnection c, TableInfo t, string oldName = null)
        {
            var key = oldName ?? t.Name;
            if (t.ObjectId == 0)
            {
                Exec(c, "INSERT INTO __tsql_objects(name, type, pk_name, ident_current, create_date) VALUES (@n, 'U', @pk, @ic, @d)",
                    ("@n", t.Name), ("@pk", t.PkName), ("@ic", t.IdentCurrent), ("@d", Values.Iso(DateTime.Now)));
                using var cmd = c.CreateCommand(); cmd.CommandText = "SELECT last_insert_rowid()"; t.ObjectId = (long)cmd.ExecuteScalar();
            }
            else Exec(c, "UPDATE __tsql_objects SET name=@n, pk_name=@pk, ident_current=@ic WHERE object_id=@id",
                ("@n", t.Name), ("@pk", t.PkName), ("@ic", t.IdentCurrent), ("@id", t.ObjectId));
            Exec(c, "DELETE FROM __tsql_columns WHERE table_name=@n", ("@n", key));
            int i = 1;
            foreach (var col in t.Columns)
                Exec(c, "INSERT INTO __tsql_columns VALUES (@t,@o,@c,@dt,@ml,@p,@s,@nu,@id,@se,@in,@df,@dn,@pk)",
                    ("@t", t.Name), ("@o", i++), ("@c", col.Name), ("@dt", col.Type.Name), ("@ml", col.Type.Len), ("@p", (int)col.Type.Prec), ("@s", (int)col.Type.Scale),
                    ("@nu", col.Nullable ? 1 : 0), ("@id", col.Identity ? 1 : 0), ("@se", col.Seed), ("@in", col.Incr), ("@df", col.Default), ("@dn", col.DefaultName), ("@pk", col.IsPk ? 1 : 0));
            lock (Sync) { if (oldName != null) tables.Remove(oldName); tables[t.Name] = t; }
        }

        public void SaveIdent(SqliteConnection c, TableInfo t) =>
            Exec(c, "UPDATE __tsql_objects SET ident_current=@ic WHERE object_id=@id", ("@ic", t.IdentCurrent), ("@id", t.ObjectId));

        public void DropTable(SqliteConnection c, string name)
        {
            Exec(c, "DELETE FROM __tsql_objects WHERE name=@n", ("@n", name));
            Exec(c, "DELETE FROM __tsql_columns WHERE table_name=@n", ("@n", name));
            lock (Sync) tables.Remove(name);
        }

        public void SaveProc(SqliteConnection c, string name, string text)
        {
            Exec(c, "DELETE FROM __tsql_objects WHERE name=@n AND type='P'", ("@n", name));
            Exec(c, "INSERT INTO __tsql_objects(name, type, definition, create_date) VALUES (@n, 'P', @t, @d)", ("@n", name), ("@t", text), ("@d", Values.Iso(DateTime.Now)));
            using var cmd = c.CreateCommand(); cmd.CommandText = "SELECT last_insert_rowid()";
            var id = (long)cmd.ExecuteScalar();
            lock (Sync) procs[name] = (id, text);
        }

        public void DropProc(SqliteConnection c, string name)
        {
            Exec(c, "DELETE FROM __tsql_objects WHERE name=@n AND type='P'", ("@n", name));
            lock (Sync) procs.Remove(name);
        }

        /// <summary>SQL Server's stored form of a default: numbers in double parentheses, the rest in one pair.</summary>
        public static string DefaultText(ScalarExpression e)
        {
            while (e is ParenthesisExpression p) e = p.Expression;
            switch (e)
            {
                case IntegerLiteral _: case NumericLiteral _: case RealLiteral _: case MoneyLiteral _:
                    return "((" + ((Literal)e).Value + "))";
                case UnaryExpression u when u.UnaryExpressionType == UnaryExpressionType.Negative && u.Expression is Literal l:
                    return "((-" + l.Value + "))";
                case StringLiteral s: return "(" + (s.IsNational ? "N" : "") + "'" + s.Value.Replace("'", "''") + "')";
                case NullLiteral _: return "(NULL)";
                case FunctionCall f:
                    return "(" + f.FunctionName.Value.ToLowerInvariant() + "(" + string.Join(",", f.Parameters.Select(x => Text(x))) + "))";
                default: return "(" + Text(e) + ")";
            }
        }

        /// <summary>The source text of a fragment.</summary>
        public static string Text(TSqlFragment f)
        {
            if (f == null) return "";
            var sb = new System.Text.StringBuilder();
            for (int i = f.FirstTokenIndex; i <= f.LastTokenIndex; i++) sb.Append(f.ScriptTokenStream[i].Text);
            return sb.ToString();
        }
    }
}
