// STAND-IN, not the real OLE DB provider: Mono throws NotImplementedException for System.Data.OleDb.
// This file is compiled as source into the converter (002) and the tool (003); a type in a
// project's own sources wins over Mono's (warning CS0436). It maps the providers the code names:
//   Provider=SQLOLEDB            -> System.Data.SqlClient (Data Source, Initial Catalog, User ID,
//                                   Password; Integrated Security=SSPI is passed on and fails as
//                                   SqlClient fails here: there is no stand-in for it)
//   Provider=SAOLEDB.11          -> System.Data.SqlClient against the SQL Server stand-in, which also
//                                   answers the 2010/2011 engine's port: host and port from
//                                   LINKS=tcpip(host=..;Port=..), database from DBN, login UID/PWD
//                                   (ENG, the engine name, selects nothing here)
//   Provider=Microsoft.Jet.OLEDB.4.0;Data Source=<file>
//                                -> the MasterDB.cdb data file, a DataSet XML file with its schema
//                                   (DataSet.WriteXml(path, XmlWriteMode.WriteSchema)); only
//                                   SELECT * FROM <table> [WHERE <filter>] is answered from it.
// Only the members the project's code calls are here.
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Text;

namespace System.Data.OleDb
{
    public sealed class OleDbConnection
    {
        internal readonly SqlConnection Sql;     // SQLOLEDB / SAOLEDB.11
        internal readonly string JetFile;        // Microsoft.Jet.OLEDB.4.0
        internal DataSet JetData;                // the data file, read on Open
        private bool _jetOpen;

        public OleDbConnection(string connectionString)
        {
            Dictionary<string, string> kv = Parse(connectionString ?? "");
            string provider = Get(kv, "Provider");
            if (provider.StartsWith("Microsoft.Jet.OLEDB", StringComparison.OrdinalIgnoreCase))
                JetFile = LocalPath(Get(kv, "Data Source"));
            else if (provider.StartsWith("SAOLEDB", StringComparison.OrdinalIgnoreCase))
                Sql = new SqlConnection(FromEngine(kv));
            else if (provider.StartsWith("SQLOLEDB", StringComparison.OrdinalIgnoreCase))
                Sql = new SqlConnection(FromSqlOleDb(kv));
            else
                throw new ArgumentException("The '" + provider + "' provider is not registered on the local machine.");
        }

        public ConnectionState State
        {
            get
            {
                if (Sql != null) return Sql.State;
                return _jetOpen ? ConnectionState.Open : ConnectionState.Closed;
            }
        }

        public void Open()
        {
            if (Sql != null) { Sql.Open(); return; }
            if (!File.Exists(JetFile))
                throw new FileNotFoundException("Could not find file '" + JetFile + "'.", JetFile);
            DataSet ds = new DataSet();
            ds.ReadXml(JetFile, XmlReadMode.ReadSchema);
            JetData = ds;
            _jetOpen = true;
        }

        public void Close()
        {
            if (Sql != null) Sql.Close();
            _jetOpen = false;
        }

        public OleDbCommand CreateCommand()
        {
            OleDbCommand cmd = new OleDbCommand();
            cmd.Connection = this;
            return cmd;
        }

        // --- connection strings -------------------------------------------------------------

        private static string FromSqlOleDb(Dictionary<string, string> kv)
        {
            SqlConnectionStringBuilder b = new SqlConnectionStringBuilder();
            b.DataSource = Get(kv, "Data Source");
            string db = Get(kv, "Initial Catalog");
            if (db != "") b.InitialCatalog = db;
            if (Get(kv, "Integrated Security").Equals("SSPI", StringComparison.OrdinalIgnoreCase))
            {
                b.IntegratedSecurity = true;
            }
            else
            {
                b.UserID = Get(kv, "User ID");
                b.Password = Get(kv, "Password");
            }
            return b.ConnectionString;
        }

        private static string FromEngine(Dictionary<string, string> kv)
        {
            Dictionary<string, string> links = Parse(LinkArguments(Get(kv, "LINKS")));
            SqlConnectionStringBuilder b = new SqlConnectionStringBuilder();
            b.DataSource = Get(links, "host") + "," + Get(links, "Port");
            b.InitialCatalog = Get(kv, "DBN");
            b.UserID = Get(kv, "UID");
            b.Password = Get(kv, "PWD");
            return b.ConnectionString;
        }

        // "tcpip(host=h;Port=p;...)" -> "host=h;Port=p;..."
        private static string LinkArguments(string links)
        {
            int open = links.IndexOf('('), close = links.LastIndexOf(')');
            return (open >= 0 && close > open) ? links.Substring(open + 1, close - open - 1) : "";
        }

        // key=value pairs split on ';' outside parentheses (LINKS=tcpip(a=1;b=2)); empty parts skipped.
        private static Dictionary<string, string> Parse(string s)
        {
            Dictionary<string, string> kv = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            StringBuilder part = new StringBuilder();
            int depth = 0;
            foreach (char c in s + ";")
            {
                if (c == '(') depth++;
                if (c == ')' && depth > 0) depth--;
                if (c == ';' && depth == 0)
                {
                    string p = part.ToString();
                    part.Length = 0;
                    int eq = p.IndexOf('=');
                    if (eq > 0) kv[p.Substring(0, eq).Trim()] = p.Substring(eq + 1).Trim();
                    continue;
                }
                part.Append(c);
            }
            return kv;
        }

        private static string Get(Dictionary<string, string> kv, string key)
        {
            string v;
            return kv.TryGetValue(key, out v) ? v : "";
        }

        // The code builds Windows paths ("<dir>\Script\MasterDB.cdb"); here '\' is '/'.
        private static string LocalPath(string path)
        {
            if (Path.DirectorySeparatorChar == '/' && !File.Exists(path)) path = path.Replace('\\', '/');
            return path;
        }
    }
}
