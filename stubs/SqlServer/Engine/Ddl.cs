// Part of a stand-in for Microsoft SQL Server (not the real product): DDL of a session - CREATE /
// ALTER / DROP TABLE, CREATE / DROP INDEX, CREATE / ALTER / DROP PROCEDURE, CREATE / DROP DATABASE.
// Each changes the SQLite file and the catalog in one write transaction.
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    public sealed partial class Session
    {
        void ExecDdl(TSqlStatement st)
        {
            if (fmtOnly && !(st is CreateDatabaseStatement || st is DropDatabaseStatement)) return;
            switch (st)
            {
                case CreateTableStatement ct: CreateTable(ct); break;
                case AlterTableAddTableElementStatement at: AlterAdd(at); break;
                case AlterTableAlterColumnStatement ac: AlterColumn(ac); break;
                case AlterTableDropTableElementStatement ad: AlterDrop(ad); break;
                // These statements are accepted and do nothing here, whereas SQL Server carries
                // them out: enabling or disabling constraints, table options, statistics, DBCC and
                // checkpoints.
                case AlterTableConstraintModificationStatement _: case AlterTableSetStatement _: case CreateStatisticsStatement _:
                case UpdateStatisticsStatement _: case DbccStatement _: case CheckpointStatement _:
                    break;
                case CreateIndexStatement ci: CreateIndex(ci); break;
                case DropIndexStatement di: DropIndex(di); break;
                case DropTableStatement dt:
                    foreach (var o in dt.Objects)
                    {
                        // Only the last part of the name is used, so schema and database parts are
                        // ignored here, whereas SQL Server resolves them.
                        var t = FindTable(o.BaseIdentifier.Value);
                        if (t == null)
                        {
                            if (dt.IsIfExists) continue;
                            throw new SqlError(3701, $"Cannot drop the table '{string.Join(".", o.Identifiers.Select(i => i.Value))}', because it does not exist or you do not have permission.");
                        }
                        Write(() =>
                        {
                            Raw("DROP TABLE " + Translator.Q(t.Name));
                            if (t.IsTemp) temps.Remove(t.Name); else cat.DropTable(conn, t.Name);
                        });
                        identityInsert.Remove(t.Name);
                    }
                    break;
                case CreateProcedureStatement cp: SaveProcedure(cp.ProcedureReference.Name, st, create: true, alter: false); break;
                case AlterProcedureStatement ap: SaveProcedure(ap.ProcedureReference.Name, st, create: false, alter: true); break;
                case CreateOrAlterProcedureStatement cap: SaveProcedure(cap.ProcedureReference.Name, st, create: true, alter: true); break;
                case DropProcedureStatement dp:
                    foreach (var o in dp.Objects)
                    {
                        var n = o.BaseIdentifier.Value;
                        if (cat.Proc(n) == null)
                        {
                            if (dp.IsIfExists) continue;
                            throw new SqlError(3701, $"Cannot drop the procedure '{n}', because it does not exist or you do not have permission.");
                        }
                        Write(() => cat.DropProc(conn, n));
                    }
                    break;
                case CreateDatabaseStatement cd: Engine.CreateDatabase(cd.DatabaseName.Value); break;
                case DropDatabaseStatement dd:
                    foreach (var d in dd.Databases)
                    {
                        if (dd.IsIfExists && Engine.Catalog(d.Value) == null) continue;
                        if (string.Equals(d.Value, Database, StringComparison.OrdinalIgnoreCase))
                            throw new SqlError(3702, $"Cannot drop database \"{d.Value}\" because it is currently in use.");
                        Engine.DropDatabase(d.Value);
                    }
                    break;
                default:
                    // Any other statement fails here with error 102, where SQL Server would run
                    // it.
                    throw new SqlError(102, $"Incorrect syntax: the statement {st.GetType().Name.Replace("Statement", "")} is not supported by this SQL Server stand-in.");
            }
        }

        void SaveProcedure(SchemaObjectName n, TSqlStatement st, bool create, bool alter)
        {
            var name = n.BaseIdentifier.Value;
            bool exists = cat.Proc(name) != null;
            if (exists && create && !alter) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
            if (!exists && !create) throw new SqlError(208, $"Invalid object name '{name}'.");
            if (!exists && FindTable(name) != null) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
            var text = DbCatalog.Text(st);
            Write(() => cat.SaveProc(conn, name, text));
        }

        ColumnInfo ColumnFrom(ColumnDefinition cd, out bool unique, ref string pkName)
        {
            // Computed columns are refused here with error 102; SQL Server supports them.
            if (cd.ComputedColumnExpression != null) throw new SqlError(102, "Incorrect syntax: computed columns are not supported by this SQL Server stand-in.");
            var c = new ColumnInfo { Name = cd.ColumnIdentifier.Value, Type = cd.DataType == null ? TType.Int : TType.FromRef(cd.DataType) };
            unique = false;
            if (cd.IdentityOptions != null)
            {
                c.Identity = true; c.Nullable = false;
                if (cd.IdentityOptions.IdentitySeed != null) c.Seed = Convert.ToInt64(Values.ToStorage(Eval(cd.IdentityOptions.IdentitySeed).value, TType.BigInt));
                if (cd.IdentityOptions.IdentityIncrement != null) c.Incr = Convert.ToInt64(Values.ToStorage(Eval(cd.IdentityOptions.IdentityIncrement).value, TType.BigInt));
            }
            // Only NULL / NOT NULL and PRIMARY KEY / UNIQUE column constraints take effect; CHECK
            // and FOREIGN KEY constraints are passed over without being stored or enforced,
            // whereas SQL Server enforces them.
            foreach (var k in cd.Constraints)
            {
                switch (k)
                {
                    case NullableConstraintDefinition nc: if (!c.Identity) c.Nullable = nc.Nullable; break;
                    case UniqueConstraintDefinition u:
                        if (u.IsPrimaryKey) { c.IsPk = true; c.Nullable = false; pkName = u.ConstraintIdentifier?.Value ?? pkName ?? ""; }
                        else unique = true;
                        break;
                }
            }
            if (cd.DefaultConstraint != null)
            {
                c.Default = DbCatalog.DefaultText(cd.DefaultConstraint.Expression);
                c.DefaultName = cd.DefaultConstraint.ConstraintIdentifier?.Value;
            }
            return c;
        }

        static List<string> KeyColumns(UniqueConstraintDefinition u, TableInfo t) => u.Columns.Select(x =>
        {
            var n = x.Column.MultiPartIdentifier.Identifiers.Last().Value;
            return t.Find(n)?.Name ?? throw new SqlError(1911, $"Column name '{n}' does not exist in the target table or view.");
        }).ToList();

        void CreateTable(CreateTableStatement ct)
        {
            var name = ct.SchemaObjectName.BaseIdentifier.Value;
            if (FindTable(name) != null || (!name.StartsWith("#") && cat.Proc(name) != null))
                throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
            var t = new TableInfo { Name = name, IsTemp = name.StartsWith("#") };
            string pkName = null;
            var uniques = new List<List<string>>();
            foreach (var cd in ct.Definition.ColumnDefinitions)
            {
                var c = ColumnFrom(cd, out bool unique, ref pkName);
                if (t.Find(c.Name) != null) throw new SqlError(2705, $"Column names in each table must be unique. Column name '{c.Name}' in table '{name}' is specified more than once.");
                t.Columns.Add(c);
                if (unique) uniques.Add(new List<string> { c.Name });
            }
            // Table-level CHECK and FOREIGN KEY constraints are likewise ignored here.
            foreach (var k in ct.Definition.TableConstraints)
            {
                switch (k)
                {
                    case UniqueConstraintDefinition u:
                        var cols = KeyColumns(u, t);
                        if (u.IsPrimaryKey)
                        {
                            foreach (var cn in cols) { var c = t.Find(cn); c.IsPk = true; c.Nullable = false; }
                            pkName = u.ConstraintIdentifier?.Value ?? pkName ?? "";
                        }
                        else uniques.Add(cols);
                        break;
                    case DefaultConstraintDefinition d:
                        var dc = t.Find(d.Column.Value) ?? throw new SqlError(1752, $"Column '{d.Column.Value}' in table '{name}' is invalid for creating a default constraint.");
                        dc.Default = DbCatalog.DefaultText(d.Expression); dc.DefaultName = d.ConstraintIdentifier?.Value;
                        break;
                }
            }
            // An unnamed key gets "PK__" plus the table name; SQL Server also appends a generated
            // suffix to such names.
            if (pkName != null) t.PkName = pkName.Length > 0 ? pkName : "PK__" + name.TrimStart('#');
            Write(() => { CreateSqliteTable(t, uniques); SaveTable(t); });
        }

        void CreateSqliteTable(TableInfo t, List<List<string>> uniques)
        {
            var parts = t.Columns.Select(c => Translator.Q(c.Name) + " " + c.Type.SqliteDecl + (c.Nullable ? "" : " NOT NULL")).ToList();
            var pk = t.Columns.Where(c => c.IsPk).Select(c => Translator.Q(c.Name)).ToList();
            if (pk.Count > 0) parts.Add("PRIMARY KEY (" + string.Join(", ", pk) + ")");
            if (uniques != null) foreach (var u in uniques) parts.Add("UNIQUE (" + string.Join(", ", u.Select(Translator.Q)) + ")");
            Raw("CREATE " + (t.IsTemp ? "TEMP " : "") + "TABLE " + Translator.Q(t.Name) + " (" + string.Join(", ", parts) + ")");
        }

        void SaveTable(TableInfo t)
        {
            if (t.IsTemp) temps[t.Name] = t;
            else cat.SaveTable(conn, t);
        }

        TableInfo AlterTarget(SchemaObjectName n) => FindTable(n.BaseIdentifier.Value)
            ?? throw new SqlError(4902, $"Cannot find the object \"{string.Join(".", n.Identifiers.Select(i => i.Value))}\" because it does not exist or you do not have permissions.");

        void AlterAdd(AlterTableAddTableElementStatement at)
        {
            var t = AlterTarget(at.SchemaObjectName);
            var nt = t.Clone();
            var sql = new List<string>();
            string pkName = null;
            foreach (var cd in at.Definition.ColumnDefinitions)
            {
                var c = ColumnFrom(cd, out bool unique, ref pkName);
                if (nt.Find(c.Name) != null) throw new SqlError(2705, $"Column names in each table must be unique. Column name '{c.Name}' in table '{t.Name}' is specified more than once.");
                nt.Columns.Add(c);
                // The SQLite column is added without NOT NULL, so a NOT NULL column with no
                // default added to a table with rows leaves those rows NULL, where SQL Server
                // refuses the ALTER with error 4901.
                sql.Add("ALTER TABLE " + Translator.Q(t.Name) + " ADD COLUMN " + Translator.Q(c.Name) + " " + c.Type.SqliteDecl);
                if (c.Default != null && !c.Nullable)
                {
                    var tr = new Translator(this);
                    var x = tr.Conv(tr.X(c.DefaultExpr, new Scope(null)), c.Type, 0, false);
                    sql.Add("UPDATE " + Translator.Q(t.Name) + " SET " + Translator.Q(c.Name) + " = " + x.Sql);
                }
                if (unique) sql.Add($"CREATE UNIQUE INDEX {Translator.Q(t.Name + "$UQ_" + c.Name)} ON {Translator.Q(t.Name)} ({Translator.Q(c.Name)})");
            }
            foreach (var k in at.Definition.TableConstraints)
            {
                switch (k)
                {
                    case DefaultConstraintDefinition d:
                        var dc = nt.Find(d.Column.Value) ?? throw new SqlError(1752, $"Column '{d.Column.Value}' in table '{t.Name}' is invalid for creating a default constraint.");
                        dc.Default = DbCatalog.DefaultText(d.Expression); dc.DefaultName = d.ConstraintIdentifier?.Value;
                        break;
                    case UniqueConstraintDefinition u:
                        var cols = KeyColumns(u, nt);
                        var iname = u.ConstraintIdentifier?.Value ?? (u.IsPrimaryKey ? "PK__" + t.Name : "UQ__" + t.Name + "__" + string.Join("_", cols));
                        if (u.IsPrimaryKey)
                        {
                            if (nt.Columns.Any(c => c.IsPk)) throw new SqlError(1779, $"Table '{t.Name}' already has a primary key defined on it.");
                            foreach (var cn in cols) { var c = nt.Find(cn); c.IsPk = true; c.Nullable = false; }
                            nt.PkName = iname;
                        }
                        sql.Add($"CREATE UNIQUE INDEX {Translator.Q(t.Name + "$" + iname)} ON {Translator.Q(t.Name)} ({string.Join(", ", cols.Select(Translator.Q))})");
                        break;
                }
            }
            Write(() => { foreach (var s in sql) Raw(s); SaveTable(nt); });
        }

        void AlterColumn(AlterTableAlterColumnStatement ac)
        {
            var t = AlterTarget(ac.SchemaObjectName);
            var nt = t.Clone();
            var c = nt.Find(ac.ColumnIdentifier.Value)
                ?? throw new SqlError(4924, $"ALTER TABLE ALTER COLUMN failed because column '{ac.ColumnIdentifier.Value}' does not exist in table '{t.Name}'.");
            string convert = null;
            if (ac.DataType != null)
            {
                var old = c.Type;
                c.Type = TType.FromRef(ac.DataType);
                if (old.SqliteDecl != c.Type.SqliteDecl || old.IsDate != c.Type.IsDate || old.IsGuid != c.Type.IsGuid || (c.Type.Name is "decimal" or "numeric" && c.Type.Scale < old.Scale))
                    convert = $"UPDATE {Translator.Q(t.Name)} SET {Translator.Q(c.Name)} = t_conv({Translator.Q(c.Name)}, '{c.Type.Name}', {c.Type.Len}, {c.Type.Prec}, {c.Type.Scale})";
                // Making a column NOT NULL changes only the catalog entry; the SQLite column and
                // rows already holding NULL stay as they are, whereas SQL Server fails the
                // statement when such rows exist.
                if (!c.Identity && !c.IsPk) c.Nullable = ac.AlterTableAlterColumnOption != AlterTableAlterColumnOption.NotNull;
            }
            else if (ac.AlterTableAlterColumnOption == AlterTableAlterColumnOption.NotNull) c.Nullable = false;
            else if (ac.AlterTableAlterColumnOption == AlterTableAlterColumnOption.Null && !c.IsPk) c.Nullable = true;
            Write(() => { if (convert != null) Raw(convert); SaveTable(nt); });
        }

        void AlterDrop(AlterTableDropTableElementStatement ad)
        {
            var t = AlterTarget(ad.SchemaObjectName);
            var nt = t.Clone();
            var sql = new List<string>();
            foreach (var el in ad.AlterTableDropTableElements)
            {
                var n = el.Name.Value;
                if (el.TableElementType == TableElementType.Column)
                {
                    var c = nt.Find(n) ?? throw new SqlError(4924, $"ALTER TABLE DROP COLUMN failed because column '{n}' does not exist in table '{t.Name}'.");
                    if (c.IsPk) throw new SqlError(5074, $"The object '{t.PkName}' is dependent on column '{c.Name}'.");
                    // Indexes that mention the column are dropped along with it; SQL Server
                    // instead refuses to drop a column that an index depends on.
                    foreach (var idx in IndexesOn(t.Name, c.Name)) sql.Add("DROP INDEX " + Translator.Q(idx));
                    sql.Add("ALTER TABLE " + Translator.Q(t.Name) + " DROP COLUMN " + Translator.Q(c.Name));
                    nt.Columns.Remove(c);
                    continue;
                }
                var dc = nt.Columns.FirstOrDefault(c => string.Equals(c.DefaultName, n, StringComparison.OrdinalIgnoreCase));
                if (dc != null) { dc.Default = null; dc.DefaultName = null; continue; }
                if (string.Equals(nt.PkName, n, StringComparison.OrdinalIgnoreCase))
                {
                    foreach (var c in nt.Columns) c.IsPk = false;
                    nt.PkName = null;
                    var idx = FindIndex(t.Name, n);
                    if (idx != null) sql.Add("DROP INDEX " + Translator.Q(idx));
                    continue;
                }
                var ix = FindIndex(t.Name, n);
                if (ix != null) { sql.Add("DROP INDEX " + Translator.Q(ix)); continue; }
                throw new SqlError(3728, $"'{n}' is not a constraint.");
            }
            Write(() => { foreach (var s in sql) Raw(s); SaveTable(nt); });
        }

        string Master(TableInfo t) => t.IsTemp ? "sqlite_temp_master" : "sqlite_master";

        /// <summary>SQLite name of index <paramref name="name"/> on a table (stored as "table$name").</summary>
        string FindIndex(string table, string name)
        {
            var t = FindTable(table);
            if (t == null) return null;
            return Scalar($"SELECT name FROM {Master(t)} WHERE type = 'index' AND tbl_name = {Values.Literal(t.Name)} COLLATE NOCASE AND substr(name, instr(name, '$') + 1) = {Values.Literal(name)} COLLATE NOCASE") as string;
        }

        List<string> IndexesOn(string table, string column)
        {
            var t = FindTable(table);
            var list = new List<string>();
            using var cmd = Cmd($"SELECT name, sql FROM {Master(t)} WHERE type = 'index' AND tbl_name = {Values.Literal(t.Name)} COLLATE NOCASE AND sql IS NOT NULL", null);
            foreach (var r in ReadCmd(cmd))
                if (((string)r[1]).IndexOf(Translator.Q(column), StringComparison.OrdinalIgnoreCase) >= 0) list.Add((string)r[0]);
            return list;
        }

        void CreateIndex(CreateIndexStatement ci)
        {
            var t = FindTable(ci.OnName.BaseIdentifier.Value)
                ?? throw new SqlError(1088, $"Cannot find the object \"{ci.OnName.BaseIdentifier.Value}\" because it does not exist or you do not have permissions.");
            var name = ci.Name.Value;
            if (FindIndex(t.Name, name) != null)
                throw new SqlError(1913, $"The operation failed because an index or statistics with name '{name}' already exists on table 'dbo.{t.Name}'.");
            var cols = ci.Columns.Select(c =>
            {
                var n = c.Column.MultiPartIdentifier.Identifiers.Last().Value;
                var col = t.Find(n) ?? throw new SqlError(1911, $"Column name '{n}' does not exist in the target table or view.");
                return Translator.Q(col.Name) + (c.SortOrder == SortOrder.Descending ? " DESC" : "");
            });
            // Filter predicates, INCLUDE columns and index options are ignored here; SQL Server
            // honours a filtered index's WHERE, which also narrows the rows a unique index checks.
            var sql = $"CREATE {(ci.Unique ? "UNIQUE " : "")}INDEX {Translator.Q(t.Name + "$" + name)} ON {Translator.Q(t.Name)} ({string.Join(", ", cols)})";
            Write(() => Raw(sql));
        }

        void DropIndex(DropIndexStatement di)
        {
            foreach (var clause in di.DropIndexClauses)
            {
                string table, name;
                if (clause is DropIndexClause d) { name = d.Index.Value; table = d.Object.BaseIdentifier.Value; }
                else if (clause is BackwardsCompatibleDropIndexClause b)
                {
                    var ids = b.Index.Identifiers;
                    name = ids[ids.Count - 1].Value; table = ids.Count > 1 ? ids[ids.Count - 2].Value : "";
                }
                else throw new SqlError(102, "Incorrect syntax near 'DROP INDEX'.");
                var idx = FindIndex(table, name);
                if (idx == null)
                {
                    if (di.IsIfExists) continue;
                    throw new SqlError(3701, $"Cannot drop the index '{table}.{name}', because it does not exist or you do not have permission.");
                }
                Write(() => Raw("DROP INDEX " + Translator.Q(idx)));
            }
        }
    }
}
