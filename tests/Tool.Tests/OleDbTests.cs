/*
 * Tests the converter's OLE DB reads and the form's server lists against local SQL Server
 * databases. Database recreates a named database and runs setup statements in it. Converter points
 * source and destination at that one database and opens both connections through the private
 * fp_ConnectToDBs. Most tests use uniquely named databases. The admin-user test reuses a fixed
 * name, so its setup first drops the old tables. The "Tool" collection keeps xUnit from running
 * these tests in parallel with ToolStartTests, which also opens the form.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using AOConvert;
using Xunit;
using static Tool.Tests.FormHelper;

namespace Tool.Tests
{
    // The converter's reads through OLE DB (SQLOLEDB and SAOLEDB.11 onto the SQL Server stand-in)
    // and the tool's server lists (SQL Server browsing), through the project's own code.
    [Collection("Tool")]
    public class OleDbTests
    {
        // The SQL Server stand-in's login (stubs/SqlServer/settings.json).
        const string Login = "sa", Password = "admin";

        // Makes a database afresh and runs each statement in it.
        internal static string Database(string name, params string[] sql)
        {
            // Pooled connections left by earlier tests would keep the database in use and make the
            // DROP below fail.
            SqlConnection.ClearAllPools();
            using (var cn = new SqlConnection($"Data Source=localhost;Initial Catalog=master;User ID={Login};Password={Password}"))
            {
                cn.Open();
                // A failed drop is ignored, whether the database does not exist yet or is still in
                // use.
                try { new SqlCommand($"DROP DATABASE [{name}]", cn).ExecuteNonQuery(); } catch (SqlException) { }
                // A database still in use (the tool leaves its source connection open when its
                // check fails) stays: the statements then drop and make its tables anew.
                try { new SqlCommand($"CREATE DATABASE [{name}]", cn).ExecuteNonQuery(); } catch (SqlException) { }
                // The setup statements run in the target database, not in master.
                cn.ChangeDatabase(name);
                // Only failures of statements that start with DROP are swallowed, so dropping a
                // table that is not there is harmless. Any other failing statement throws and
                // fails the test.
                foreach (string s in sql)
                    try { new SqlCommand(s, cn).ExecuteNonQuery(); } catch (SqlException) when (s.StartsWith("DROP")) { }
            }
            return name;
        }

        // The converter with both of its OLE DB connections open on a SQL Server database (source 2012).
        static AOConvertMain Converter(string db)
        {
            // Errfile writes to Stream.Null, so the converter's error log is thrown away.
            var main = new AOConvertMain
            {
                g_ConvertFrom = 2,
                gs_NetServerName = "localhost", gs_NetSQLDB = db, gs_NetLoginName = Login, gs_NetPassword = Password,
                gs_ServerName = "localhost", gs_SQLDB = db, gs_LoginName = Login, gs_Password = Password,
                Errfile = new StreamWriter(Stream.Null),
            };
            // The method is private and returns a bool. Asserting it here stops the test at a
            // failed connection instead of at a later, less clear error.
            Assert.True((bool)typeof(AOConvertMain).GetMethod("fp_ConnectToDBs", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(main, null));
            return main;
        }

        /// <summary>
        /// Two rows with server-generated uniqueidentifier keys, so the key column's name is the
        /// only fixed thing to check.
        /// </summary>
        static string Widgets() => Database(Unique("oledb_widget"),
            "CREATE TABLE widget (widget_id uniqueidentifier NOT NULL PRIMARY KEY, name nvarchar(50))",
            "INSERT INTO widget (widget_id, name) VALUES (NEWID(), 'bolt')",
            "INSERT INTO widget (widget_id, name) VALUES (NEWID(), 'anchor')");

        [Fact]
        public void GetprimaryKey_NamesTheKeyColumn()
        {
            var main = Converter(Widgets());
            // cnDestination is open on the same database as the source, so the widget table is
            // found there.
            Assert.Equal("widget_id", main.GetprimaryKey("widget", main.cnDestination));
        }

        [Fact]
        public void GetDataTable_ReadsOnePageOrTheFirstRows_GetDataRows_NullWhenNoRows()
        {
            string db = Database(Unique("oledb_page"), "CREATE TABLE nums (n int NOT NULL PRIMARY KEY)");
            using (var cn = new SqlConnection($"Data Source=localhost;Initial Catalog={db};User ID={Login};Password={Password}"))
            {
                cn.Open();
                for (int i = 1; i <= 5; i++) new SqlCommand($"INSERT INTO nums (n) VALUES ({i})", cn).ExecuteNonQuery();
            }
            var main = Converter(db);

            // Of the rows 1 to 5, this call must return 3 and 4, the second page of two rows.
            DataTable page = main.gf_GetDataTable(main.cnSource, "SELECT n FROM nums ORDER BY n", 1, 2, 100, false);
            Assert.Equal(new[] { 3, 4 }, page.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["n"])));
            // With the last argument true, the result is the first three rows, matching the fifth
            // argument of 3 rather than the page of two.
            DataTable first = main.gf_GetDataTable(main.cnSource, "SELECT n FROM nums ORDER BY n", 1, 2, 3, true);
            Assert.Equal(new[] { 1, 2, 3 }, first.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r["n"])));
            // No row has n above 5. The method must return null, not an empty result.
            Assert.Null(main.gf_GetDataRows("SELECT n FROM nums WHERE n > 5"));
        }

        [Fact]
        public void RefreshLinks_ListTheStandInInstances()
        {
            string settings = Path.GetTempFileName();
            // Two instances on one server: the unnamed one must be listed as just "localhost", the
            // named one as "localhost\SECOND".
            File.WriteAllText(settings, "{ \"Instances\": [ { \"ServerName\": \"localhost\", \"InstanceName\": \"\" }, { \"ServerName\": \"localhost\", \"InstanceName\": \"SECOND\" } ] }");
            Environment.SetEnvironmentVariable("SQLSTANDIN_SETTINGS", settings);
            try
            {
                using (var form = Open())
                {
                    // Each refresh handler fills one of the two server lists, and both lists must
                    // end up with the same two entries.
                    Invoke(form, "lblRefreshServerList_Click");
                    Invoke(form, "lblRefServer_Click");
                    var expected = new[] { "localhost", @"localhost\SECOND" };
                    Assert.Equal(expected, Get<ComboBox>(form, "txtServer").Items.Cast<object>().Select(o => o.ToString()));
                    Assert.Equal(expected, Get<ComboBox>(form, "cmbSQLServer").Items.Cast<object>().Select(o => o.ToString()));
                }
            }
            finally
            {
                // The variable is cleared and the file deleted even on failure, so later tests do
                // not read this instance list.
                Environment.SetEnvironmentVariable("SQLSTANDIN_SETTINGS", null);
                File.Delete(settings);
            }
        }

        // Clicks Convert in 2010/2011 mode on a source (database "archioffice" on the engine's port, 5555) whose
        // only user lacks one privilege: the tool's admin-user check refuses it before the database creation.
        [Fact]
        public void SourceCheck_RefusesASourceWithoutAdminUser()
        {
            // The DROP statements clear tables left from an earlier run if the database could not
            // be dropped. User 7 is active, licensed and not deleted, but one of its two
            // privileges is denied, so no user holds all of them.
            Database("archioffice",
                "DROP TABLE [user]", "DROP TABLE user_security_privilege",
                "CREATE TABLE [user] (user_id int NOT NULL PRIMARY KEY, status varchar(20), is_licensed int, is_deleted int)",
                "CREATE TABLE user_security_privilege (user_security_privilege_id int NOT NULL PRIMARY KEY, user_id int, is_allowed int)",
                "INSERT INTO [user] (user_id, status, is_licensed, is_deleted) VALUES (7, 'Active', 1, 0)",
                "INSERT INTO user_security_privilege (user_security_privilege_id, user_id, is_allowed) VALUES (1, 7, 1)",
                "INSERT INTO user_security_privilege (user_security_privilege_id, user_id, is_allowed) VALUES (2, 7, 0)");
            using (var form = Open())
            using (var user = new User())
            {
                // Selects the engine-source mode, which reads the fixed-name database set up
                // above.
                Get<RadioButton>(form, "rb2011").Checked = true;
                Get<TextBox>(form, "txtDatabase").Text = Unique("oledb_target");
                Get<ComboBox>(form, "txtServer").Text = "127.0.0.1,1";   // nothing listens: a source let through stops at the creation
                Invoke(form, "btnSendToAO_Click");
                // User closed each message box and kept its text. The refusal must be among them.
                Assert.Contains(user.Messages, m => m.Contains("no user with all privileges"));
                // The progress label must never have reached the creation step.
                Assert.DoesNotContain("Creating Database", Get<Label>(form, "lblProgress").Text);
            }
        }
    }
}
