// Part of a stand-in for Microsoft SQL Server (not the real product): the engine. It checks logins,
// keeps one SQLite file per database (<DataFolder>/<name lower>.db, "master" always there) with its
// catalog, opens sessions on them, and parses T-SQL with ScriptDom.
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    public sealed class SqliteEngine : IEngine
    {
        readonly string folder;
        readonly Dictionary<string, string> logins = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, DbCatalog> catalogs = new Dictionary<string, DbCatalog>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<DbCatalog, int> inUse = new Dictionary<DbCatalog, int>();
        readonly object sync = new object();

        public SqliteEngine(ServerSettings settings)
        {
            folder = Path.GetFullPath(settings.DataFolder);
            Directory.CreateDirectory(folder);
            if (settings.Logins != null)
                foreach (var kv in settings.Logins) logins[kv.Key] = kv.Value;
            if (!File.Exists(PathOf("master"))) CreateFile("master");
        }

        public IEngineSession OpenSession(string user, string password, string database, bool integratedSecurity)
        {
            // Integrated (Windows) authentication is always refused with error 18456 in this stub,
            // while SQL Server can accept it.
            if (integratedSecurity) throw new EngineException(18456, "Login failed for user ''.");
            // When no logins are configured, any user name and password are accepted here, unlike
            // SQL Server, which always checks the login.
            if (logins.Count > 0 && (user == null || !logins.TryGetValue(user, out var pw) || pw != (password ?? "")))
                throw new EngineException(18456, $"Login failed for user '{user}'.");
            var db = string.IsNullOrEmpty(database) ? "master" : database;
            if (Catalog(db) == null) throw new EngineException(4060, $"Cannot open database \"{db}\" requested by the login. The login failed.");
            return new Session(this, db);
        }

        string PathOf(string db) => Path.Combine(folder, db.ToLowerInvariant() + ".db");

        static bool ValidName(string db) => db.Length > 0 && db.Length <= 128 && db.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 && db.Trim('.').Length > 0;

        /// <summary>The catalog of a database, loaded on first use; null when there is no such database.</summary>
        public DbCatalog Catalog(string db)
        {
            if (db == null || !ValidName(db)) return null;
            lock (sync)
            {
                if (catalogs.TryGetValue(db, out var c)) return c;
                var path = PathOf(db);
                if (!File.Exists(path)) return null;
                c = new DbCatalog(db.ToLowerInvariant() == "master" ? "master" : db, path);
                using (var conn = Connect(path, null)) c.Load(conn);
                catalogs[db] = c;
                return c;
            }
        }

        internal SqliteConnection Connect(string path, Session s)
        {
            var conn = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, Pooling = false, DefaultTimeout = 60 }.ToString());
            conn.Open();
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandText = "PRAGMA synchronous=NORMAL; PRAGMA foreign_keys=OFF;";
                cmd.ExecuteNonQuery();
            }
            Functions.Register(conn, s);
            return conn;
        }

        void CreateFile(string db)
        {
            using var conn = Connect(PathOf(db), null);
            using var cmd = conn.CreateCommand();
            cmd.CommandText = "PRAGMA journal_mode=WAL; " + DbCatalog.MetaDdl;
            cmd.ExecuteNonQuery();
        }

        internal void Acquire(DbCatalog c) { lock (sync) inUse[c] = inUse.TryGetValue(c, out var n) ? n + 1 : 1; }
        internal void Release(DbCatalog c) { lock (sync) if (c != null && inUse.TryGetValue(c, out var n)) inUse[c] = n - 1; }

        internal void CreateDatabase(string db)
        {
            if (!ValidName(db)) throw new SqlError(102, $"Incorrect syntax near '{db}'.");
            lock (sync)
            {
                if (File.Exists(PathOf(db))) throw new SqlError(1801, $"Database '{db}' already exists. Choose a different database name.");
                CreateFile(db);
            }
        }

        internal void DropDatabase(string db)
        {
            lock (sync)
            {
                var c = Catalog(db) ?? throw new SqlError(3701, $"Cannot drop the database '{db}', because it does not exist or you do not have permission.");
                if (c.Name == "master") throw new SqlError(3708, "Cannot drop the master database because it is a system database.");
                if (inUse.TryGetValue(c, out var n) && n > 0) throw new SqlError(3702, $"Cannot drop database \"{db}\" because it is currently in use.");
                catalogs.Remove(db);
                inUse.Remove(c);
                foreach (var suffix in new[] { "", "-wal", "-shm", "-journal" })
                    if (File.Exists(c.Path + suffix)) File.Delete(c.Path + suffix);
            }
        }

        /// <summary>Parse a batch (no GO lines); syntax errors come back as error 102.</summary>
        internal TSqlScript Parse(string text)
        {
            var parser = new TSql160Parser(true);
            var frag = parser.Parse(new StringReader(text), out var errs);
            if (errs.Count > 0)
            {
                // worded as SQL Server words them
                var msg = errs[0].Message;
                const string unclosed = "Expected but did not find a closing quotation mark after the character string ";
                if (msg.StartsWith(unclosed)) throw new SqlError(105, "Unclosed quotation mark after the character string " + msg.Substring(unclosed.Length).TrimEnd('.').TrimEnd() + "'.");
                if (msg.StartsWith("Incorrect syntax")) throw new SqlError(102, msg);
                var last = System.Text.RegularExpressions.Regex.Match(text.TrimEnd(' ', '\t', '\r', '\n', ';'), @"(\w+|\S)$").Value;
                throw new SqlError(102, $"Incorrect syntax near '{last}'.");
            }
            return (TSqlScript)frag;
        }
    }
}
