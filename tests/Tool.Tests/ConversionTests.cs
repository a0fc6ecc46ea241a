using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using AOConvert;
using ArchiOffice2013NewDB;
using Xunit;
using static Tool.Tests.FormHelper;

namespace Tool.Tests
{
    // Jobs T3 and T4: the tool converts a 2010/2011 source (the engine's port, 5555) and a 2012 source
    // (SQL Server) into a new 2013 database, filled in and started from the form as its user does; and T5's
    // public calls that need no database. Message boxes are answered by a timer (User), as a user would.
    [Collection("Tool")]
    public class ConversionTests : IDisposable
    {
        // The SQL Server stand-in (stubs/SqlServer/settings.json): it answers the 2010/2011 engine's port too.
        const string Server = "localhost", Login = "sa", Password = "admin";

        // The tool reads Script\ and writes its log beside its executable (Application.StartupPath): here that
        // is the test runner's, so the tool's Script folder is put there as the tool's build puts it.
        static readonly string ToolDir = Application.StartupPath;
        /// <summary>
        /// Source2012 hands this path to AONewDB and Source2011 reads and rewrites the file, so
        /// both depend on the constructor having copied the Script folder into ToolDir first.
        /// </summary>
        static readonly string CreateScript = Path.Combine(ToolDir, "Script", "AO2013_CreateTables.sql");
        /// <summary>
        /// Computed once, when the class is first used, from the current month, day and year,
        /// written with no padding or separators. The tests read the tool's log under this name,
        /// and the constructor deletes any earlier file of that name.
        /// </summary>
        static readonly string Log = ToolDir + "\\AOCoverterLog_" + DateTime.Now.Month + DateTime.Now.Day + DateTime.Now.Year + ".txt";

        /// <summary>
        /// xUnit makes a new instance for each test, so this copy, log deletion and flag reset run
        /// before every test.
        /// </summary>
        public ConversionTests()
        {
            string built = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Script");
            // Directory.GetFiles throws when the built Script folder is missing. Each file is
            // copied with overwrite on, so a copy left by an earlier run is replaced.
            foreach (string file in Directory.GetFiles(built))
            {
                Directory.CreateDirectory(Path.Combine(ToolDir, "Script"));
                File.Copy(file, Path.Combine(ToolDir, "Script", Path.GetFileName(file)), true);
            }
            // Removing the log makes the later Contains, DoesNotContain and File.Exists checks see
            // only this test's run. File.Delete does nothing when the file is absent.
            File.Delete(Log);
            // The cancel test leaves this static flag set and asserts it. Clearing it here and in
            // Dispose keeps it from reaching the next conversion.
            AOConvertMain.gb_cancelpressed = false;
        }

        /// <summary>
        /// Runs after each test, even a failed one, and undoes the constructor's log and flag
        /// state.
        /// </summary>
        public void Dispose()
        {
            File.Delete(Log);
            AOConvertMain.gb_cancelpressed = false;
        }

        /// <summary>
        /// Opens a new connection with SQL authentication to the named database, and the caller
        /// must dispose it. Opening throws SqlException when the database does not exist, which the
        /// refusal test relies on.
        /// </summary>
        static SqlConnection Connect(string db)
        {
            var cn = new SqlConnection($"Data Source={Server};Initial Catalog={db};User ID={Login};Password={Password}");
            cn.Open();
            return cn;
        }

        /// <summary>
        /// Runs the statements in order on one connection. The first one that fails throws and the
        /// rest are skipped.
        /// </summary>
        static void Exec(string db, IEnumerable<string> sql)
        {
            using (var cn = Connect(db))
                foreach (string s in sql) new SqlCommand(s, cn).ExecuteNonQuery();
        }

        /// <summary>
        /// Returns the first column of the first row, or null when there is no row. COUNT(*) comes
        /// back as a boxed int, which is why the tests compare it with plain int literals.
        /// </summary>
        static object Scalar(string db, string sql)
        {
            using (var cn = Connect(db)) return new SqlCommand(sql, cn).ExecuteScalar();
        }

        /// <summary>
        /// Reads every row into a new array through GetValues, so SQL NULLs arrive as DBNull.
        /// Joined with string.Join, a NULL therefore shows as an empty part.
        /// </summary>
        static List<object[]> Rows(string db, string sql)
        {
            var rows = new List<object[]>();
            using (var cn = Connect(db))
            using (var r = new SqlCommand(sql, cn).ExecuteReader())
                while (r.Read()) { var v = new object[r.FieldCount]; r.GetValues(v); rows.Add(v); }
            return rows;
        }

        // --- sources ----------------------------------------------------------------------------------

        // A 2012 source: a database made by AONewDB from the create script (with its seed rows), then rows.
        static string Source2012(params string[] rows)
        {
            // AONewDB creates the database and its tables (with the script's seed rows) from the
            // copied create script. gf_CreateDatabase reports failure through its return value,
            // and the error text comes back by reference for the assertion message.
            var db = new AONewDB
            {
                gs_ServerName = Server, gs_UserName = Login, gs_Password = Password,
                gs_DatabaseName = Unique("conv2012_src"), gs_ScriptPath = CreateScript,
            };
            // Must be definitely assigned before it is passed by ref.
            string error = "";
            Assert.True(db.gf_CreateDatabase(ref error), error);
            Exec(db.gs_DatabaseName, rows);
            return db.gs_DatabaseName;
        }

        /// <summary>
        /// Fixed user ids, so the tests can look the same users up again in the target.
        /// </summary>
        const string Admin = "A0000000-0000-0000-0000-0000000000A1", Staff = "A0000000-0000-0000-0000-0000000000A2";

        /// <summary>
        /// Admin gets every security_privilege row through the INSERT ... SELECT, while Staff gets
        /// only one privilege, and that one is denied. The refusal test drops the one statement
        /// containing "FROM security_privilege", which leaves no user holding all privileges.
        /// </summary>
        static readonly string[] Rows2012 =
        {
            $"INSERT INTO user_table (user_id, clc_user_name, status, is_active, is_deleted, is_licensed, ol_client_id) VALUES ('{Admin}', 'Admin', 'Active', 1, 0, 1, 1)",
            $"INSERT INTO user_table (user_id, clc_user_name, status, is_active, is_deleted, is_licensed, ol_client_id) VALUES ('{Staff}', 'Staff', 'Active', 1, 0, 1, 1)",
            $"INSERT INTO user_security_privilege (user_security_privilege_id, security_privilege_id, is_allowed, user_id, ol_client_id) SELECT newid(), security_privilege_id, 1, '{Admin}', 1 FROM security_privilege",
            $"INSERT INTO user_security_privilege (user_security_privilege_id, security_privilege_id, is_allowed, user_id, ol_client_id) VALUES (newid(), '0000000A-0000-0000-0000-000000000001', 0, '{Staff}', 1)",
            "INSERT INTO security_group (security_group_id, name, ol_client_id) VALUES ('B0000000-0000-0000-0000-0000000000B1', 'Everyone', 1)",
            "INSERT INTO contact (contact_id, contact_name, ol_client_id) VALUES ('C0000000-0000-0000-0000-0000000000C1', 'Client', 1)",
            "INSERT INTO project (project_id, project_number, project_name, contact_id, ol_client_id) VALUES ('D0000000-0000-0000-0000-0000000000D1', 'P-1', 'Tower', 'C0000000-0000-0000-0000-0000000000C1', 1)",
            "INSERT INTO project_bill (project_bill_id, project_id, ol_client_id, invoice_title) VALUES (newid(), 'D0000000-0000-0000-0000-0000000000D1', 1, 'Design fees')",
            "INSERT INTO invoice (invoice_id, invoice_number, invoice_date, project_id, contact_id, ol_client_id) VALUES ('E0000000-0000-0000-0000-0000000000E1', '1001', '2012-06-01', 'D0000000-0000-0000-0000-0000000000D1', 'C0000000-0000-0000-0000-0000000000C1', 1)",
            "INSERT INTO report (report_id, ol_client_id, name, flag_system, IsCustom) VALUES ('F0000000-0000-0000-0000-0000000000F1', 1, 'My report', 0, 1)",
            $"INSERT INTO time_expense (time_expense_id, slip_date, project_id, user_id, hours, slip_type_id, ol_client_id) VALUES ('10000000-0000-0000-0000-000000000001', '2012-05-02 14:35', 'D0000000-0000-0000-0000-0000000000D1', '{Admin}', 2.5, 1, 1)",
            "INSERT INTO event (name, event_type_id, event_type, ol_client_id) VALUES ('Kick-off', '00000003-0000-0000-0000-000000000000', 'Appointment', 1)",
        };

        // A 2010/2011 source: database archioffice (the tool's DBN) with the create script's tables, ids as
        // numbers, dates of any year (datetime2), user and transaction under their older names (transaction
        // without the 2013 trans_no, which the converter fills from trans_id); then rows.
        static void Source2011(params string[] rows)
        {
            // The script is split on lines holding only GO. Lines starting with "--" are removed
            // and only CREATE TABLE blocks are kept. Word boundaries keep the type rewrite off
            // smalldatetime and datetime2, and newid() defaults are removed because the id columns
            // become int. The trans_no removal runs after the type rewrite, so it matches that
            // column in its rewritten form.
            var tables = Regex.Split(File.ReadAllText(CreateScript), @"^\s*GO\s*$", RegexOptions.Multiline)
                .Select(b => string.Join("\n", b.Split('\n').Where(l => !l.TrimStart().StartsWith("--"))).Trim())
                .Where(b => b.StartsWith("CREATE TABLE"))
                .Select(b => Regex.Replace(Regex.Replace(b, @"\buniqueidentifier\b", "int"), @"\bdatetime\b", "datetime2").Replace("DEFAULT (newid())", "")
                    .Replace("CREATE TABLE user_table ", "CREATE TABLE [user] ")
                    .Replace("CREATE TABLE transaction_table ", "CREATE TABLE [transaction] ").Replace("trans_no int,", ""));
            // The database may be held open (pooled connections of earlier runs): its tables are made anew.
            var drops = new[] { "DROP TABLE user_security_privilege" }.Concat(tables.Select(t => "DROP TABLE " + Regex.Match(t, @"CREATE TABLE (\S+)").Groups[1].Value));
            // Hands over the database name with the drops first, then the creates, then the
            // caller's rows, in that order.
            OleDbTests.Database("archioffice", drops.Concat(tables).Concat(rows).ToArray());
        }

        // Fills the target fields (the new database on the stand-in, SQL Server authentication) and the
        // source fields, then clicks Convert.
        static User Convert2012(string source, string target, bool cancel = false)
        {
            // The User is disposed when the using block ends, before it is returned, and callers
            // afterwards read only its recorded Messages and Progress. The assertions that follow
            // rely on the conversion having finished by the time the click handler returns.
            var user = new User(cancel);
            using (user)
            using (var form = Open())
            {
                Get<ComboBox>(form, "txtServer").Text = Server;
                Get<TextBox>(form, "txtDatabase").Text = target;
                Get<TextBox>(form, "txtLogin").Text = Login;
                Get<TextBox>(form, "txtPassword").Text = Password;
                Get<ComboBox>(form, "cmbSQLServer").Text = Server;          // 2012 mode: source server,
                Get<TextBox>(form, "txtAOServer").Text = Login;             // its login,
                Get<TextBox>(form, "txtEngName").Text = Password;           // password
                Get<TextBox>(form, "txtPortNo").Text = source;              // and database
                Invoke(form, "btnSendToAO_Click");
            }
            return user;
        }

        /// <summary>
        /// No source fields are filled: in 2010/2011 mode the tool reads the fixed source database
        /// that Source2011 builds. This User is made without the cancel argument.
        /// </summary>
        static User Convert2011(string target)
        {
            var user = new User();
            using (user)
            using (var form = Open())
            {
                Get<RadioButton>(form, "rb2011").Checked = true;            // engine localhost, port 5555
                Get<ComboBox>(form, "txtServer").Text = Server;
                Get<TextBox>(form, "txtDatabase").Text = target;
                Get<TextBox>(form, "txtLogin").Text = Login;
                Get<TextBox>(form, "txtPassword").Text = Password;
                Invoke(form, "btnSendToAO_Click");
            }
            return user;
        }

        /// <summary>
        /// gf_NumbertoGUID returns braced, uppercase text, so the braces are trimmed to compare
        /// with GUIDs read back through ToString().ToUpper(). For example, Id(255) gives
        /// 000000FF-0000-0000-0000-000000000000.
        /// </summary>
        static string Id(long n) => new AOConvertMain().gf_NumbertoGUID(n).Trim('{', '}');

        // --- T4: 2012 --------------------------------------------------------------------------------

        [Fact]
        public void Convert2012_CopiesEveryTable_AndApplies2013Updates()
        {
            string source = Source2012(Rows2012), target = Unique("conv2012_dst");

            User user = Convert2012(source, target);

            // Exactly one message box, the success text, and no warnings before it.
            Assert.Equal(new[] { "Data converted successfully." }, user.Messages);
            Assert.Contains(user.Progress, p => p.StartsWith("Upgrading Table"));
            string log = File.ReadAllText(Log);
            Assert.Contains("Sucessfully Converted Table : user_table", log);
            Assert.Contains("Conversion Ends on", log);
            // The check is case-sensitive, so any line with "Error" in the log fails the test.
            Assert.DoesNotContain("Error", log);

            // the rows with their ids; only the admin user stays licensed
            Assert.Equal(new[] { $"{Admin}|1", $"{Staff}|0" },
                Rows(target, "SELECT user_id, is_licensed FROM user_table ORDER BY clc_user_name").Select(r => r[0].ToString().ToUpper() + "|" + r[1]));
            Assert.Equal("Tower", Scalar(target, "SELECT project_name FROM project WHERE project_id = 'D0000000-0000-0000-0000-0000000000D1'"));
            Assert.Equal("Kick-off", Scalar(target, "SELECT name FROM event"));
            // The target must hold exactly five more security_privilege rows than the source. The
            // five are subtracted on the target side so that both sides are boxed ints.
            Assert.Equal(Scalar(source, "SELECT COUNT(*) FROM security_privilege"), Scalar(target, "SELECT COUNT(*) - 5 FROM security_privilege"));
            // 2013 updates: version, invoice options, master reports, securities, home settings, sort procedures
            Assert.Equal("2013|1", string.Join("|", Rows(target, "SELECT major_version, minor_version FROM ol_client").Single()));
            // The title was set only on the project_bill of project D1. The invoice belongs to
            // that project, so its invoice_options row must carry the same title.
            Assert.Equal("Design fees", Scalar(target, "SELECT invoice_title FROM invoice_options WHERE invoice_id = 'E0000000-0000-0000-0000-0000000000E1'"));
            // The source slip has a time of day, but the target keeps only its date at midnight.
            Assert.Equal(new DateTime(2012, 5, 2), Scalar(target, "SELECT slip_date FROM time_expense"));
            // Both the source's custom report and the master report with this fixed id must be
            // present.
            Assert.Equal(2, Scalar(target, "SELECT COUNT(*) FROM report WHERE report_id IN ('F0000000-0000-0000-0000-0000000000F1', '00000121-0000-0000-0000-000000000000')"));
            // Both Admin and Staff must have a row for this privilege, counted once each.
            Assert.Equal(2, Scalar(target, "SELECT COUNT(DISTINCT USP.user_id) FROM user_security_privilege USP INNER JOIN security_privilege SP ON USP.security_privilege_id = SP.security_privilege_id WHERE SP.code = 'mark_paid_out_after_AB'"));
            Assert.Equal(26, Scalar(target, "SELECT COUNT(*) FROM home"));
            Assert.Equal(3, Scalar(target, "SELECT COUNT(*) FROM sys.procedures WHERE name IN ('SETINVSORT', 'SETTASKSORT', 'SP_CORRECTTASKSORT')"));
        }

        [Fact]
        public void Convert2012_RefusesASourceWithoutAdminUser()
        {
            // Without Admin's full grant, Staff's single denied privilege is the only one left, so
            // no user has them all.
            string source = Source2012(Rows2012.Where(s => !s.Contains("FROM security_privilege")).ToArray()), target = Unique("conv2012_dst");

            User user = Convert2012(source, target);

            // Exactly one message must match. Other messages would not fail this check.
            Assert.Single(user.Messages, m => m.Contains("no user with all privileges"));
            Assert.Empty(user.Progress);
            // The constructor deleted the log, so its absence shows the tool refused before
            // starting its log.
            Assert.False(File.Exists(Log));
            // The target database was never created, so opening a connection to it throws.
            Assert.Throws<SqlException>(() => Connect(target).Dispose());
        }

        [Fact]
        public void Convert2012_CancelStopsTheCopy()
        {
            string source = Source2012(Rows2012), target = Unique("conv2012_dst");

            // The true argument goes to User, and the conversion runs as in the first test.
            User user = Convert2012(source, target, cancel: true);

            Assert.True(AOConvertMain.gb_cancelpressed);
            Assert.Empty(user.Messages);
            // The target database exists, since the query succeeds, but no user_table row was
            // copied before the cancel.
            Assert.Equal(0, Scalar(target, "SELECT COUNT(*) FROM user_table"));
            // ReadAllText would throw if the log were missing, so this also shows the run did
            // start its log.
            Assert.DoesNotContain("Conversion Ends", File.ReadAllText(Log));
            // No progress form may remain open after the cancel.
            Assert.DoesNotContain(Application.OpenForms.Cast<Form>(), f => f is frmProgress);
        }

        // --- T3: 2010/2011 ---------------------------------------------------------------------------

        [Fact]
        public void Convert2011_TurnsIdsIntoGuids_RepairsData_AndApplies2013Updates()
        {
            // A fresh documents folder in the temp path serves as the source's
            // doc_storage_path_win. It is deleted at the end of the test.
            string docs = Path.Combine(Path.GetTempPath(), Unique("conv2011_docs"));
            Directory.CreateDirectory(docs);
            Source2011(
                "INSERT INTO ol_client (id, ol_client_id, major_version, minor_version, company_name, logo) VALUES (1, 1, 2011, 200, 'Older Firm', 0x0102)",
                "INSERT INTO [user] (user_id, clc_user_name, status, is_active, is_deleted, is_licensed, ol_client_id) VALUES (7, 'Admin', 'Active', 1, 0, 1, 1)",
                "INSERT INTO [user] (user_id, clc_user_name, status, is_active, is_deleted, is_licensed, ol_client_id) VALUES (8, 'Staff', 'Active', 1, 0, 1, 1)",
                "INSERT INTO user_security_privilege (user_security_privilege_id, security_privilege_id, is_allowed, user_id, ol_client_id) VALUES (1, 1, 1, 7, 1)",
                "INSERT INTO user_security_privilege (user_security_privilege_id, security_privilege_id, is_allowed, user_id, ol_client_id) VALUES (2, 1, 0, 8, 1)",
                "INSERT INTO security_group (security_group_id, name, ol_client_id) VALUES (1, 'Everyone', 1)",
                "INSERT INTO event_type (event_type_id, name, ol_client_id) VALUES (3, 'Appointment', 1)",
                "INSERT INTO contact (contact_id, contact_name, clc_flag_billing, ol_client_id) VALUES (3, 'Client', 'media:///bill_flag_red.gif', 1)",
                "INSERT INTO project (project_id, project_number, project_name, contact_id, ol_client_id, create_date, modify_date) VALUES (5, 'P-1', 'O''Hare Tower', 3, 1, '1700-01-01', '2011-05-01')",
                "INSERT INTO project_phase (project_phase_id, project_id, phase_name, clc_budget_fees_fixed, ol_client_id) VALUES (41, 5, 'Design', 1000, 1)",
                "INSERT INTO project_bill (project_bill_id, project_id, ol_client_id, invoice_title) VALUES (51, 5, 1, 'Design fees')",
                "INSERT INTO invoice (invoice_id, invoice_number, invoice_date, project_id, contact_id, payment_received, payment_terms, ol_client_id) VALUES (21, '1001', '2011-06-01', 5, 3, -50, 30, 1)",
                "INSERT INTO invoice_lineitems (invoice_lineitem_id, invoice_id, project_id, project_phase_id, amount, ol_client_id) VALUES (31, 21, 5, 41, 250, 1)",
                "INSERT INTO [transaction] (trans_id, contact_id, project_id, transaction_date, ol_client_id) VALUES (11, 3, 5, '2011-06-15', 1)",
                "INSERT INTO event (name, event_type_id, project_id, clc_duration, event_date, ol_client_id) VALUES ('Kick-off', 3, 5, 1.5, '2011-07-01', 1)",
                "INSERT INTO time_expense (time_expense_id, slip_date, project_id, user_id, hours, completion_image, ol_client_id) VALUES (71, '2011-05-02', 5, 7, 2.5, 'media:///done.gif', 1)",
                "INSERT INTO project_member (project_member_id, project_id, user_id, bill_rate, ol_client_id) VALUES (91, 5, 7, 100, 1)",
                "INSERT INTO document (document_id, title, file_name, file_storage_structure, ol_client_id) VALUES (81, 'Plan', 'plan.pdf', 'Projects/P-1/', 1)",
                $"INSERT INTO preferences (preferences_id, doc_storage_path_win, ol_client_id) VALUES (1, '{docs}', 1)",
                "INSERT INTO pref_document_template (pref_document_template_id, file_path_pc, file_title, ol_client_id) VALUES (61, 'General', 'General', 1)");
            string target = Unique("conv2011_dst");

            User user = Convert2011(target);

            Assert.Equal(new[] { "Data converted successfully." }, user.Messages);
            Assert.Contains(user.Progress, p => p.StartsWith("Upgrading Table"));
            string log = File.ReadAllText(Log);
            Assert.Contains("Sucessfully Converted Table : user", log);
            Assert.Contains("Conversion Ends on", log);
            Assert.DoesNotContain("Error", log);

            // numeric ids became gf_NumbertoGUID's GUIDs, under the new table names; dates before 1753 dropped
            Assert.Equal(new[] { $"{Id(7)}|1", $"{Id(8)}|0" },
                Rows(target, "SELECT user_id, is_licensed FROM user_table ORDER BY clc_user_name").Select(r => r[0].ToString().ToUpper() + "|" + r[1]));
            // contact_id 3 becomes Id(3), and trans_no holds 11, the number of trans_id 11. The
            // GUID and the number are joined, then uppercased to match Id's form.
            Assert.Equal($"{Id(3)}|11", string.Join("|", Rows(target, $"SELECT contact_id, trans_no FROM transaction_table WHERE trans_id = '{Id(11)}'").Single()).ToUpper());
            Assert.Equal("OHare Tower||red", string.Join("|", Rows(target,
                $"SELECT P.project_name, P.create_date, C.clc_flag_billing FROM project P INNER JOIN contact C ON P.contact_id = C.contact_id WHERE P.project_id = '{Id(5)}'").Single()));
            // The numeric payment_terms value 30 comes back converted like an id, as Id(30).
            Assert.Equal(Id(30), Scalar(target, $"SELECT payment_terms FROM invoice WHERE invoice_id = '{Id(21)}'").ToString().ToUpper());
            Assert.Equal("../AO_Images/done.gif", Scalar(target, $"SELECT completion_image FROM time_expense WHERE user_id = '{Id(7)}'"));
            // Finds the member row by its converted id and its converted user id, and expects the
            // rate as a double value of 100.
            Assert.Equal(100.0, Scalar(target, $"SELECT bill_rate FROM project_member WHERE project_member_id = '{Id(91)}' AND user_id = '{Id(7)}'"));
            // updateDatFile's repairs
            Assert.Equal(50.0, Scalar(target, "SELECT payment_received FROM invoice"));
            // Expected values: the budget of 1000 comes from phase 41 and the billed fees of 250
            // from the line item's amount. 250 / 1000 gives the percent of 0.25, and the remaining
            // fees stay at 1000.
            Assert.Equal("1000|250|0.25|1000", string.Join("|", Rows(target,
                "SELECT clc_budget_fees_fixed, invoice_bill_fees, invoice_bill_percent, clc_invoiced_fees_remaining FROM invoice_lineitems").Single()));
            // event_type takes the name of event_type 3, and duration takes the source's
            // clc_duration of 1.5.
            Assert.Equal("Appointment|1.5", string.Join("|", Rows(target, "SELECT event_type, duration FROM event").Single()));
            // Expected path: the documents folder, then file_storage_structure 'Projects/P-1/'
            // with its slashes turned to backslashes, then the file name.
            Assert.Equal(docs.Replace('/', '\\') + "\\Projects\\P-1\\plan.pdf", Scalar(target, $"SELECT file_unc_path FROM document WHERE document_id = '{Id(81)}'"));
            // the Windows share and permission steps fail here; the folders are made and the path kept
            Assert.True(Directory.Exists(Path.Combine(docs, "Templates2012", "General")));
            // The stored documents path now points at the Templates2012 folder inside the old one.
            Assert.Equal(docs.Replace('/', '\\') + "\\Templates2012", Scalar(target, "SELECT doc_storage_path_win FROM preferences"));
            // 2013 updates; the tool made the new database without the script's seed rows (AONewDB.gb_FromConversion),
            // so the only firm is the source's
            Assert.Equal("2013|1|Older Firm", string.Join("|", Rows(target, "SELECT major_version, minor_version, company_name FROM ol_client").Single()));
            // "as" yields null for any other type, which then fails the comparison.
            Assert.Equal(new byte[] { 1, 2 }, Scalar(target, "SELECT logo FROM ol_client") as byte[]);
            Assert.Equal("Design fees", Scalar(target, $"SELECT invoice_title FROM invoice_options WHERE invoice_id = '{Id(21)}'"));
            Assert.Equal(26, Scalar(target, "SELECT COUNT(*) FROM home"));
            // The master report is added once, since the source had none.
            Assert.Equal(1, Scalar(target, "SELECT COUNT(*) FROM report WHERE report_id = '00000121-0000-0000-0000-000000000000'"));
            // Reached only when every assertion above has passed.
            Directory.Delete(docs, true);
        }

        // --- T5: the public calls that need no database (the OLE DB ones are in OleDbTests) -----------

        [Fact]
        public void PublicCalls_NumberToGuid_CopyFolder_AndTheWindowsOnlyFailurePath()
        {
            var main = new AOConvertMain();
            // 255 fills the first group as eight hex digits, and the braces stay in the result.
            Assert.Equal("{000000FF-0000-0000-0000-000000000000}", main.gf_NumbertoGUID(255));
            // 0xFFFFFFFF, the largest 32-bit unsigned value, exactly fills the first group.
            Assert.Equal("{FFFFFFFF-0000-0000-0000-000000000000}", main.gf_NumbertoGUID(0xFFFFFFFF));
            // 0x100000000 is one past that. ThrowsAny also accepts exceptions derived from
            // ArgumentException.
            Assert.ThrowsAny<ArgumentException>(() => main.gf_NumbertoGUID(0x100000000));

            string source = Path.Combine(Path.GetTempPath(), Unique("copyfolder")), target = source + "_copy";
            Directory.CreateDirectory(Path.Combine(source, "Templates"));
            File.WriteAllText(Path.Combine(source, "Templates", "invoice.rtf"), "{\\rtf1}");
            // The file inside the Templates subfolder reaching the target shows that subfolders
            // are copied too. CreateDirectory returns the DirectoryInfo that CopyFolder writes
            // into.
            AOConvertMain.CopyFolder(new DirectoryInfo(source), Directory.CreateDirectory(target));
            Assert.Equal("{\\rtf1}", File.ReadAllText(Path.Combine(target, "Templates", "invoice.rtf")));

            // no WMI shares or mapped drives here: the local path comes back as it was given
            Assert.Equal(source, AOConvertMain.GetUniversalName(source));
            Assert.Equal(source, AOConvertMain.ConvertLocalFilePathsToUNCPath(source));
            // With an empty second argument, the call returns the string "0" here.
            Assert.Equal("0", AOConvertMain.fp_SetSharedFolderPermissions("AO2012_Docs", "", "EVERYONE"));
            // Removes both temporary trees, which is reached only if every assertion passed.
            Directory.Delete(source, true);
            Directory.Delete(target, true);
        }
    }
}
