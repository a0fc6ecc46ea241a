// STAND-IN, not the real SQL Server browsing: Mono does not implement SqlDataSourceEnumerator.
// Compiled as source into the tool (003); a type in a project's own sources wins over Mono's.
// GetDataSources answers the instances of the SQL Server stand-in, read from the "Instances" list
// ([{"ServerName":"localhost","InstanceName":""}]) of its settings file. The file is the one the
// environment variable SQLSTANDIN_SETTINGS names; else stubs/SqlServer/settings.json found in the
// folder of the running program or of one of its parent folders (the program runs from
// 003_TestApplication/src/bin/...); with neither, no rows.
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace System.Data.Sql
{
    internal sealed class SqlDataSourceEnumerator
    {
        public static SqlDataSourceEnumerator Instance
        {
            // Each read gives a new object, whereas the real Instance returns one shared
            // enumerator.
            get { return new SqlDataSourceEnumerator(); }
        }

        /// <summary>
        /// The real method asks the network for SQL Server instances. This one lists only the
        /// entries in the settings file, and it returns the empty table when no file is found or
        /// the file has no Instances array.
        /// </summary>
        public DataTable GetDataSources()
        {
            DataTable table = new DataTable("SqlDataSources");
            table.Columns.Add("ServerName", typeof(string));
            table.Columns.Add("InstanceName", typeof(string));
            table.Columns.Add("IsClustered", typeof(string));
            table.Columns.Add("Version", typeof(string));
            string path = SettingsPath();
            if (path == null) return table;
            Dictionary<string, object> settings = new Json(File.ReadAllText(path)).Value() as Dictionary<string, object>;
            object list;
            if (settings == null || !settings.TryGetValue("Instances", out list) || !(list is List<object>)) return table;
            foreach (object item in (List<object>)list)
            {
                Dictionary<string, object> instance = item as Dictionary<string, object>;
                if (instance == null) continue;
                object server, name;
                instance.TryGetValue("ServerName", out server);
                instance.TryGetValue("InstanceName", out name);
                // Here IsClustered is always "No" and Version is always DBNull, whereas the real
                // table reports both for each instance.
                table.Rows.Add(Convert.ToString(server), Convert.ToString(name), "No", DBNull.Value);
            }
            return table;
        }

        private static string SettingsPath()
        {
            string env = Environment.GetEnvironmentVariable("SQLSTANDIN_SETTINGS");
            if (!string.IsNullOrEmpty(env)) return File.Exists(env) ? env : null;
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!string.IsNullOrEmpty(dir))
            {
                string candidate = Path.Combine(Path.Combine(Path.Combine(dir, "stubs"), "SqlServer"), "settings.json");
                if (File.Exists(candidate)) return candidate;
                dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
            }
            return null;
        }

        // A small JSON reader: objects as Dictionary<string, object>, arrays as List<object>.
        private sealed class Json
        {
            private readonly string _s;
            private int _i;

            public Json(string s) { _s = s; }

            public object Value()
            {
                Skip();
                char c = _s[_i];
                if (c == '{')
                {
                    Dictionary<string, object> o = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                    _i++;
                    while (Next() != '}')
                    {
                        string key = (string)Value();
                        Next(); _i++;                       // ':'
                        o[key] = Value();
                        if (Next() == ',') _i++;
                    }
                    _i++;
                    return o;
                }
                if (c == '[')
                {
                    List<object> a = new List<object>();
                    _i++;
                    while (Next() != ']')
                    {
                        a.Add(Value());
                        if (Next() == ',') _i++;
                    }
                    _i++;
                    return a;
                }
                if (c == '"')
                {
                    StringBuilder b = new StringBuilder();
                    for (_i++; _s[_i] != '"'; _i++)
                    {
                        if (_s[_i] != '\\') { b.Append(_s[_i]); continue; }
                        char e = _s[++_i];
                        if (e == 'u') { b.Append((char)int.Parse(_s.Substring(_i + 1, 4), NumberStyles.HexNumber)); _i += 4; }
                        else b.Append(e == 'n' ? '\n' : e == 't' ? '\t' : e == 'r' ? '\r' : e == 'b' ? '\b' : e == 'f' ? '\f' : e);
                    }
                    _i++;
                    return b.ToString();
                }
                int start = _i;
                while (_i < _s.Length && ",}] \t\r\n".IndexOf(_s[_i]) < 0) _i++;
                string word = _s.Substring(start, _i - start);
                if (word == "null") return null;
                if (word == "true" || word == "false") return word == "true";
                return double.Parse(word, CultureInfo.InvariantCulture);
            }

            private char Next()
            {
                Skip();
                return _s[_i];
            }

            private void Skip()
            {
                while (_i < _s.Length && char.IsWhiteSpace(_s[_i])) _i++;
            }
        }
    }
}
