using System;
using System.IO;
using System.Linq;
using System.Data.SqlClient;
using System.Text.RegularExpressions;
using ArchiOffice2013NewDB;
using Xunit;

namespace Tool.Tests
{
    // The first step of a conversion: the tool's AONewDB makes the 2013 database on the SQL Server stand-in.
    public class NewDatabaseTests
    {
        static AONewDB NewDB(string name, string script, string password = "admin") =>
            new AONewDB { gs_ServerName = "localhost", gs_UserName = "sa", gs_Password = password, gs_DatabaseName = name, gs_ScriptPath = script };

        static object Scalar(string db, string sql)
        {
            using (var cn = new SqlConnection($"Data Source=localhost;Initial Catalog={db};User ID=sa;Password=admin"))
            {
                cn.Open();
                return new SqlCommand(sql, cn).ExecuteScalar();
            }
        }

        [Fact]
        public void CreatesTheDatabaseAndRunsEachBatch_AndGivesTheErrorOfAWrongLogin()
        {
            string script = Path.GetTempFileName(), name = "newdb_" + Guid.NewGuid().ToString("N").Substring(0, 8), error = "";
            File.WriteAllText(script, "CREATE TABLE widget (widget_id int NOT NULL PRIMARY KEY, name varchar(20))\nGO\n" +
                "INSERT INTO widget VALUES (1, 'one')\n  go  \nINSERT INTO widget VALUES (2, 'two')\n");

            Assert.True(NewDB(name, script).gf_CreateDatabase(ref error), error);
            Assert.Equal(2, Scalar(name, "SELECT COUNT(*) FROM widget"));

            Assert.False(NewDB(name + "_x", script, "wrong").gf_CreateDatabase(ref error));
            Assert.Contains("Login failed for user 'sa'", error);
            File.Delete(script);
        }

        [Fact]
        public void TheCreateScriptHoldsEveryTableTheConverterCopies_AndAConversionLeavesOutTheSeedRows()
        {
            string script = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Script", "AO2013_CreateTables.sql");
            string fresh = "newdb_" + Guid.NewGuid().ToString("N").Substring(0, 8), converted = fresh + "_conv", error = "";
            Assert.True(NewDB(fresh, script).gf_CreateDatabase(ref error), error);
            var forConversion = NewDB(converted, script);
            forConversion.gb_FromConversion = true;
            Assert.True(forConversion.gf_CreateDatabase(ref error), error);

            string converter = Path.Combine(Checkout(), "002_AOConvert", "src", "AOConvertMain.cs");
            var tables = Regex.Matches(File.ReadAllText(converter), @"alTables\.Add\(""([^""]+)""\)").Cast<Match>().Select(m => m.Groups[1].Value)
                .Select(t => t == "user" || t == "transaction" ? t + "_table" : t).Distinct();   // the 2010/2011 names of two tables
            foreach (string table in tables)
                Assert.True(1 == (int)Scalar(converted, $"SELECT COUNT(DISTINCT table_name) FROM information_schema.columns WHERE table_name = '{table}'"), table);
            Assert.Equal(1, Scalar(fresh, "SELECT COUNT(*) FROM ol_client"));
            Assert.Equal(0, Scalar(converted, "SELECT COUNT(*) FROM ol_client"));
        }

        static string Checkout()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(dir, "002_AOConvert"))) dir = Path.GetDirectoryName(dir.TrimEnd('/'));
            return dir;
        }
    }
}
