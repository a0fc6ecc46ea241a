// Stand-in for Microsoft SQL Server (not the real product): its settings, read from settings.json.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.Json;

namespace SqlServerStandIn
{
    public sealed class InstanceInfo
    {
        public string ServerName { get; set; } = "localhost";
        public string InstanceName { get; set; } = "";
    }

    public sealed class ServerSettings
    {
        public string Host { get; set; } = "127.0.0.1";
        public List<int> Ports { get; set; } = new List<int> { 1433, 5555 };
        /// <summary>Folder of the SQLite database files; relative to the settings file, made absolute by Load.</summary>
        public string DataFolder { get; set; } = "data";
        /// <summary>SQL logins: user name -> password.</summary>
        public Dictionary<string, string> Logins { get; set; } = new Dictionary<string, string> { ["sa"] = "admin", ["dba"] = "sql" };
        public List<InstanceInfo> Instances { get; set; } = new List<InstanceInfo> { new InstanceInfo() };
        /// <summary>Full path of the settings file that was read (null when none was found).</summary>
        public string SettingsPath { get; set; }

        /// <summary>Reads the given file, or else settings.json beside the project, beside the program or in the
        /// current folder; defaults when there is none.</summary>
        public static ServerSettings Load(string path = null)
        {
            if (path == null)
            {
                var projectDir = typeof(ServerSettings).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>()
                    .FirstOrDefault(a => a.Key == "ProjectDir")?.Value;
                path = new[] { projectDir, AppContext.BaseDirectory, Directory.GetCurrentDirectory() }
                    .Where(d => d != null).Select(d => Path.Combine(d, "settings.json")).FirstOrDefault(File.Exists);
            }
            ServerSettings s;
            string baseDir;
            if (path != null)
            {
                path = Path.GetFullPath(path);
                s = JsonSerializer.Deserialize<ServerSettings>(File.ReadAllText(path), new JsonSerializerOptions
                {
                    PropertyNameCaseInsensitive = true,
                    ReadCommentHandling = JsonCommentHandling.Skip,
                    AllowTrailingCommas = true,
                }) ?? new ServerSettings();
                s.SettingsPath = path;
                baseDir = Path.GetDirectoryName(path);
            }
            else
            {
                s = new ServerSettings();
                baseDir = Directory.GetCurrentDirectory();
            }
            s.DataFolder = Path.GetFullPath(Path.Combine(baseDir, s.DataFolder ?? "data"));
            s.Logins = new Dictionary<string, string>(s.Logins ?? new Dictionary<string, string>(), StringComparer.OrdinalIgnoreCase);
            return s;
        }
    }
}
