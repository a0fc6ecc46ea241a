// Part of a stand-in for Microsoft SQL Server (not the real product): the catalog views the code
// reads (sysindexes, sysobjects, sys.objects/tables/procedures/indexes/columns, sys.databases,
// master..sysdatabases, information_schema.tables/columns), built as SQLite subqueries.
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    static class SystemViews
    {
        static Col C(string name, TType t) => new Col { Name = name, Type = t };
        static readonly TType Name = TType.SysName, Int = TType.Int, Small = TType.SmallInt, Date = TType.DateTime, Bit = TType.Bit;

        // index names are stored in SQLite as "<table>$<name>"; the part after '$' is the SQL Server name
        const string IndexName = "CASE WHEN instr(m.name, '$') > 0 THEN substr(m.name, instr(m.name, '$') + 1) ELSE m.name END";
        const string Objects = "SELECT name, object_id, type, create_date FROM __tsql_objects";

        public static bool TryGet(Session s, SchemaObjectName n, out string sql, out List<Col> cols)
        {
            string schema = n.SchemaIdentifier?.Value?.ToLowerInvariant(), db = n.DatabaseIdentifier?.Value, name = n.BaseIdentifier.Value.ToLowerInvariant();
            sql = null; cols = null;
            if (schema == "information_schema")
            {
                if (name == "columns")
                {
                    sql = "SELECT " + Values.Literal(s.Database) + " AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, table_name AS TABLE_NAME, column_name AS COLUMN_NAME, ordinal AS ORDINAL_POSITION," +
                        " column_default AS COLUMN_DEFAULT, CASE is_nullable WHEN 1 THEN 'YES' ELSE 'NO' END AS IS_NULLABLE, data_type AS DATA_TYPE," +
                        " CASE WHEN data_type IN ('text','ntext','image') THEN 2147483647 WHEN data_type IN ('varchar','nvarchar','char','nchar','varbinary','binary') THEN max_length END AS CHARACTER_MAXIMUM_LENGTH," +
                        " CASE WHEN data_type IN ('int','bigint','smallint','tinyint','decimal','numeric','float','real','money','smallmoney') THEN num_precision END AS NUMERIC_PRECISION," +
                        " CASE WHEN data_type IN ('int','bigint','smallint','tinyint','decimal','numeric','money','smallmoney') THEN num_scale END AS NUMERIC_SCALE" +
                        " FROM __tsql_columns ORDER BY table_name, ordinal";
                    cols = new List<Col> { C("TABLE_CATALOG", Name), C("TABLE_SCHEMA", Name), C("TABLE_NAME", Name), C("COLUMN_NAME", Name), C("ORDINAL_POSITION", Int),
                        C("COLUMN_DEFAULT", TType.Str(4000, true)), C("IS_NULLABLE", TType.Str(3)), C("DATA_TYPE", Name), C("CHARACTER_MAXIMUM_LENGTH", Int),
                        C("NUMERIC_PRECISION", new TType("tinyint", 1, 3)), C("NUMERIC_SCALE", Int) };
                    return true;
                }
                if (name == "tables")
                {
                    sql = "SELECT " + Values.Literal(s.Database) + " AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, 'BASE TABLE' AS TABLE_TYPE FROM __tsql_objects WHERE type = 'U'";
                    cols = new List<Col> { C("TABLE_CATALOG", Name), C("TABLE_SCHEMA", Name), C("TABLE_NAME", Name), C("TABLE_TYPE", TType.Str(10)) };
                    return true;
                }
                return false;
            }
            if (schema == "sys" || (schema == null && name.StartsWith("sys")) || (db != null && db.Equals("master", StringComparison.OrdinalIgnoreCase) && name == "sysdatabases"))
            {
                string key = (schema == "sys" ? "sys." : "") + name;
                switch (key)
                {
                    case "sys.databases": case "sysdatabases":
                        {
                            var rows = s.Engine.DatabaseNames().Select((d, i) => $"({Values.Literal(d)}, {i + 1})");
                            sql = "SELECT column1 AS name, column2 AS database_id, column2 AS dbid, '2013-01-01 00:00:00.000' AS create_date, '2013-01-01 00:00:00.000' AS crdate FROM (VALUES " + string.Join(", ", rows) + ")";
                            cols = new List<Col> { C("name", Name), C("database_id", Int), C("dbid", Small), C("create_date", Date), C("crdate", Date) };
                            return true;
                        }
                    case "sysindexes": case "sys.indexes":
                        sql = $"SELECT {IndexName} AS name, (SELECT object_id FROM __tsql_objects o WHERE o.name = m.tbl_name) AS id, 2 AS indid, 0 AS is_primary_key FROM sqlite_master m" +
                              " WHERE m.type = 'index' AND m.name NOT LIKE 'sqlite%' AND m.name NOT LIKE '\\_\\_tsql%' ESCAPE '\\'" +
                              " UNION ALL SELECT pk_name, object_id, 1, 1 FROM __tsql_objects WHERE pk_name IS NOT NULL";
                        cols = new List<Col> { C("name", Name), C(key == "sysindexes" ? "id" : "object_id", Int), C(key == "sysindexes" ? "indid" : "index_id", Small), C("is_primary_key", Bit) };
                        return true;
                    case "sysobjects":
                        sql = "SELECT name, object_id AS id, type AS xtype, type, 1 AS uid, create_date AS crdate FROM __tsql_objects";
                        cols = new List<Col> { C("name", Name), C("id", Int), C("xtype", TType.Str(2)), C("type", TType.Str(2)), C("uid", Small), C("crdate", Date) };
                        return true;
                    case "sys.objects": case "sys.tables": case "sys.procedures":
                        sql = "SELECT name, object_id, type, CASE type WHEN 'U' THEN 'USER_TABLE' ELSE 'SQL_STORED_PROCEDURE' END AS type_desc, 1 AS schema_id, create_date, create_date AS modify_date FROM __tsql_objects"
                            + (key == "sys.tables" ? " WHERE type = 'U'" : key == "sys.procedures" ? " WHERE type = 'P'" : "");
                        cols = new List<Col> { C("name", Name), C("object_id", Int), C("type", TType.Str(2)), C("type_desc", TType.Str(60, true)), C("schema_id", Int), C("create_date", Date), C("modify_date", Date) };
                        return true;
                    case "sys.columns": case "syscolumns":
                        sql = "SELECT o.object_id AS object_id, o.object_id AS id, c.column_name AS name, c.ordinal AS column_id, c.ordinal AS colid, c.is_nullable AS is_nullable, c.is_identity AS is_identity" +
                              " FROM __tsql_columns c JOIN __tsql_objects o ON o.name = c.table_name";
                        cols = new List<Col> { C("object_id", Int), C("id", Int), C("name", Name), C("column_id", Int), C("colid", Small), C("is_nullable", Bit), C("is_identity", Bit) };
                        return true;
                }
            }
            return false;
        }
    }
}
