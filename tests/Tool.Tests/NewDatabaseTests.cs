/*
 * Checks the tool's database creation from start to finish. A script is written to a temporary
 * file, AONewDB builds a fresh database from it on the local SQL Server, and a direct connection
 * reads a row count back. A second call with a bad password must fail and hand back the server's
 * login error through the ref string.
 */
using System.IO;
using System.Data.SqlClient;
using ArchiOffice2013NewDB;
using Xunit;
using static Tool.Tests.FormHelper;

namespace Tool.Tests
{
    // The first step of a conversion: the tool's AONewDB makes the 2013 database on the SQL Server stand-in.
    public class NewDatabaseTests
    {
        /// <summary>
        /// The password defaults to the same login that Scalar uses, so the database that is made
        /// can also be read back.
        /// </summary>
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
            string script = Path.GetTempFileName(), name = Unique("newdb"), error = "";
            // The script has two batch separators, the second lowercase and padded with spaces. A
            // count of 2 therefore shows that both were split on and both inserts ran.
            File.WriteAllText(script, "CREATE TABLE widget (widget_id int NOT NULL PRIMARY KEY, name varchar(20))\nGO\n" +
                "INSERT INTO widget VALUES (1, 'one')\n  go  \nINSERT INTO widget VALUES (2, 'two')\n");

            Assert.True(NewDB(name, script).gf_CreateDatabase(ref error), error);
            Assert.Equal(2, Scalar(name, "SELECT COUNT(*) FROM widget"));

            // The name gets a suffix so that the failure can only come from the wrong password,
            // not from the database made above. The same error variable is reused.
            Assert.False(NewDB(name + "_x", script, "wrong").gf_CreateDatabase(ref error));
            Assert.Contains("Login failed for user 'sa'", error);
            File.Delete(script);
        }
    }
}
