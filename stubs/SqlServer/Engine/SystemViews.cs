// Part of a stand-in for Microsoft SQL Server (not the real product): the catalog views that are
// read (sysindexes and information_schema.columns by the web application, sys.procedures by a
// conversion test), built as SQLite subqueries.
using System.Collections.Generic;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    static class SystemViews
    {
        static Col C(string name, TType t) => new Col { Name = name, Type = t };
        static readonly TType Name = TType.SysName, Int = TType.Int, Small = TType.SmallInt, Date = TType.DateTime;

        // index names are stored in SQLite as "<table>$<name>"; the part after '$' is the SQL Server name
        const string IndexName = "CASE WHEN instr(m.name, '$') > 0 THEN substr(m.name, instr(m.name, '$') + 1) ELSE m.name END";

        public static bool TryGet(Session s, SchemaObjectName n, out string sql, out List<Col> cols)
        {
            string schema = n.SchemaIdentifier?.Value?.ToLowerInvariant(), name = n.BaseIdentifier.Value.ToLowerInvariant();
            sql = null; cols = null;
            if (schema == "information_schema")
            {
                if (name == "columns")
                {
                    // TABLE_SCHEMA is always 'dbo' in this stub, whereas SQL Server gives each
                    // column's real schema.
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
                return false;
            }
            if (schema == null && name == "sysindexes")
            {
                // Only name, id and indid are returned here, with indid 2 for every index and 1
                // for every primary key; SQL Server's sysindexes has many more columns and sets
                // indid by clustered or nonclustered storage, with 0 for a heap.
                sql = $"SELECT {IndexName} AS name, (SELECT object_id FROM __tsql_objects o WHERE o.name = m.tbl_name) AS id, 2 AS indid FROM sqlite_master m" +
                      " WHERE m.type = 'index' AND m.name NOT LIKE 'sqlite%' AND m.name NOT LIKE '\\_\\_tsql%' ESCAPE '\\'" +
                      " UNION ALL SELECT pk_name, object_id, 1 FROM __tsql_objects WHERE pk_name IS NOT NULL";
                cols = new List<Col> { C("name", Name), C("id", Int), C("indid", Small) };
                return true;
            }
            if (schema == "sys" && name == "procedures")
            {
                sql = "SELECT name, object_id, type, 'SQL_STORED_PROCEDURE' AS type_desc, 1 AS schema_id, create_date, create_date AS modify_date FROM __tsql_objects WHERE type = 'P'";
                cols = new List<Col> { C("name", Name), C("object_id", Int), C("type", TType.Str(2)), C("type_desc", TType.Str(60, true)), C("schema_id", Int), C("create_date", Date), C("modify_date", Date) };
                return true;
            }
            return false;
        }
    }
}
