/*
 * A setup dialog that copies data from an older source database into a newly created SQL Server
 * database. The Start button sends control to one of two paths, chosen by the radio buttons, and
 * each path does the same steps in order. First it checks that the source can be reached and holds
 * a fully privileged user. Then it opens an appending log and has AONewDB create the target
 * database. Last it hands the source and target settings, plus the open log, to
 * AOConvertMain.StartConversion. The form-wide EngOffice flag, set once at load, picks which
 * branding text the labels and messages show.
 */
using System;
using System.Data.Sql;

using System.Data.OleDb;
using System.Data.SqlClient;

using System.Data;
using System.Windows.Forms;
using System.IO;
using ArchiOffice2013NewDB;
using AOConvert;

namespace Test_Application
{
    public partial class frmTest : Form
    {
        /// <summary>
        /// Set only in frmTest_Load, when a marker file sits beside the executable; every later
        /// branding choice in this form reads it.
        /// </summary>
        bool EngOffice;

        public frmTest()
        {
            // Builds the controls and wires the event handlers, so this must run before any
            // control is touched.
            InitializeComponent();
        }

        private void frmTest_Load(object sender, EventArgs e)
        {
            txtDocTemplate.Text = "";
            txtProjContactDoc.Text="";
            // Both auth lists are Sorted, so "SQL Server Authentication" lands at index 0 and
            // "Windows Authentication" at index 1; every SelectedIndex test in this form relies on
            // that order. Setting index 0 here also fires cmbAuthentication_SelectedIndexChanged,
            // which enables the login and password fields.
            cmbAuthentication.SelectedIndex = 0;
            cmbSQLAuth.SelectedIndex = 0;

            //************** Detect EngineerOffice app *************//
            string s_MarkerPath = (System.Windows.Forms.Application.StartupPath + "\\engineeroffice.txt");

            // Only the presence of the file matters; its contents are never read.
            if (File.Exists(s_MarkerPath))
            {
                EngOffice = true;
                this.Text = "EngineerOffice 2013 Conversion Tool";
                // The designer starts with rb2011 checked and nothing changes it before this
                // point, so at load the first branch sets the labels.
                if (rb2011.Checked == true)
                {
                    grpConvertFrom.Text = "EngineerOffice 2010 or 2011 :";
                    lblAODatabaseName.Text = "EngineerOffice 2013 Database:";
                    lblAOEng.Text = "EngineerOffice Engine:";
                    lblAOPort.Text = "EngineerOffice Port:";
                    lblAOServername.Text = "EngineerOffice Server Name:";
                    // Replace only rewrites the radio captions that still hold the default brand,
                    // so running it again on captions already changed does nothing.
                    rb2011.Text = rb2011.Text.Replace("ArchiOffice", "EngineerOffice");
                    rb2012.Text = rb2012.Text.Replace("ArchiOffice", "EngineerOffice");
                }
                else
                {
                    grpConvertFrom.Text = "EngineerOffice 2012 :";
                    lblAODatabaseName.Text = "EngineerOffice 2013 Database:";
                }
                groupBox1.Text = "EngineerOffice 2013 :";
            }

            // Switching radios raises CheckedChanged on both rb2011 and rb2012, and both are wired
            // to rb2012_CheckedChanged. Every call reads rb2011.Checked, so each one sets up the
            // same layout. The form therefore opens in the 2012 layout, overwriting several of the
            // labels set just above.
            rb2012.Checked = true;
        }

        private void btnSendToAO_Click(object sender, EventArgs e)
        {
            // The radio pair is exclusive, so rb2011 alone decides which conversion path runs.
            if (rb2011.Checked == true)
            {
                fp_ConvertFromSybase();
            }
            else
            {
               fp_ConvertFromNet();
            }
        }

        private void btExit_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void cmbAuthentication_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Index 1 is Windows Authentication, given the sorted items. The handler is also wired
            // to txtServer.SelectedIndexChanged, so picking a server reapplies the state of the
            // current auth choice.
            if (cmbAuthentication.SelectedIndex == 1)
            {
                txtLogin.Enabled = false;
                txtPassword.Enabled = false;
                lblLogin.Enabled = false;
                lblPassword.Enabled = false;
            }
            else
            {
                txtLogin.Enabled = true;
                txtPassword.Enabled = true;
                lblLogin.Enabled = true;
                lblPassword.Enabled = true;
            }
        }

        /// <summary>
        /// Fills the target server list (txtServer) with the SQL Server instances that
        /// SqlDataSourceEnumerator finds on the network. Existing entries are kept and only new
        /// names are added.
        /// </summary>
        private void lblRefreshServerList_Click(object sender, EventArgs e)
        {
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;
            // Retrieve the enumerator instance and then the data.
            SqlDataSourceEnumerator instance = SqlDataSourceEnumerator.Instance;
            // GetDataSources runs a network query and can take several seconds, which is why the
            // wait cursor is set first.
            System.Data.DataTable table = instance.GetDataSources();

            string sInstanceName = null;
            if (table != null)
            {
                for (int i = 0; i <= table.Rows.Count - 1; i++)
                {
                    // Entries take the form server\instance, e.g. SRV and SQLEXPRESS give
                    // "SRV\SQLEXPRESS"; a default instance (no instance name) is the bare "SRV".
                    sInstanceName = table.Rows[i]["ServerName"] + (table.Rows[i]["InstanceName"].ToString() == "" ? "" : @"\" + table.Rows[i]["InstanceName"]);
                    // FindStringExact ignores case, so a name that differs only in case from an
                    // entry already in the list is not added again; repeated clicks never
                    // duplicate entries.
                    if (this.txtServer.FindStringExact(sInstanceName) < 0)
                    {
                        this.txtServer.Items.Add(sInstanceName);
                    }
                } 
            }
            System.Windows.Forms.Cursor.Current = Cursors.Default ;
        }


        /// <summary>
        /// Rebuilds the source group box for the chosen source type. In the 2010/2011 layout,
        /// txtAOServer, txtEngName and txtPortNo hold server, engine and port. In the 2012 layout
        /// the same three boxes are reused as SQL login, password and database name, and the extra
        /// server and auth controls are shown.
        /// </summary>
        private void rb2012_CheckedChanged(object sender, EventArgs e)
        {
            if (rb2011.Checked == true)
            {
  
                // These defaults are written on every switch, so anything typed into the three
                // source fields is lost when the user toggles the radios.
                this.txtAOServer.Text = "localhost";
                this.txtEngName.Text = "archioffice2011";
                this.txtPortNo.Text = "5555";
                // The engine box is only masked while it is reused as the password field; this
                // turns masking off again.
                this.txtEngName.UseSystemPasswordChar = false;
                if (EngOffice)
                {
                   
                    this.lblAOEng.Text = "EngineerOffice Engine:";
                    this.lblAOPort.Text = "EngineerOffice Port: ";
                    this.lblAOServername.Text = "EngineerOffice Server Name:";
                    this.grpConvertFrom.Text = "EngineerOffice 2010 or 2011";
                    
                }
                else
                {
                    this.lblAOEng.Text = "ArchiOffice Engine:";
                    this.lblAOPort.Text = "ArchiOffice Port: ";
                    this.lblAOServername.Text = "ArchiOffice Server Name:";
                    this.grpConvertFrom.Text = "ArchiOffice 2010 or 2011";
                    
                }

                cmbSQLServer.Visible = false;
                 cmbSQLAuth.Visible = false;
                 lblSQLAuth.Visible = false;
                 lblSQLServer.Visible = false;
                 lblRefServer.Visible = false;
                
            }
            else
            {
                // The boxes are cleared, so values left over from the other layout never reach the
                // connection string in fp_ConvertFromNet.
                this.txtAOServer.Text = "";
                this.txtEngName.Text = "";
                this.txtEngName.UseSystemPasswordChar = true;
                this.txtPortNo.Text = "";
                this.lblAOEng.Text = "SQL Server Password:";
                this.lblAOPort.Text = "Database Name: ";
                this.lblAOServername.Text = "SQL Server Login:";

                cmbSQLServer.Visible = true;
                cmbSQLAuth.Visible = true;
                lblSQLAuth.Visible = true;
                lblSQLServer.Visible = true;
                lblRefServer.Visible = true;

                if (EngOffice)
                {
                    this.grpConvertFrom.Text = "EngineerOffice 2012";
                }
                else
                {
                    this.grpConvertFrom.Text = "ArchiOffice 2012";
                }
               

            }

        }

        /// <summary>
        /// Conversion path for the OLE DB source. It validates the inputs, probes the source for an
        /// eligible user, creates the target database through AONewDB, and then runs AOConvertMain
        /// with g_ConvertFrom = 1. Every failure ends in a message box, not in an exception.
        /// </summary>
        private void fp_ConvertFromSybase()
        {
            StreamWriter Errfile = null;
            try
            {


                // txtLogin and txtPassword are not required here, which lets the Windows
                // Authentication case go ahead with them empty.
                if (this.txtDatabase.Text == "" || this.txtEngName.Text == "" || this.txtPortNo.Text == ""
                    || this.txtServer.Text == "" || this.txtAOServer.Text == "")
                {
                    if (EngOffice)
                    {
                        MessageBox.Show("Please enter required data. All fields are required", "EngineerOffice Conversion", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                    else
                    {
                        MessageBox.Show("Please enter required data. All fields are required", "ArchiOffice Conversion", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }

                    return;
                }

                string s_ConnectionString = null;
                // Host, engine and port come from the three source boxes, trimmed. For example,
                // the defaults give ENG=archioffice2011 and
                // LINKS=tcpip(host=localhost;Port=5555;...).
                s_ConnectionString = "Provider=SAOLEDB.11;" + "UID=dba;PWD=sql;" + "ENG=" + this.txtEngName.Text.Trim() + ";" + "DBN=archioffice;" + "LINKS=tcpip(host=" + this.txtAOServer.Text.Trim() + ";" + "Port=" + this.txtPortNo.Text.Trim() + ";" + "DoBroadcast=Direct;Verify=Yes)";

                OleDbConnection oConnection = null;


                string s_sql;
                // Groups privilege rows by user and keeps a user only if every row is allowed,
                // none is deleted, and the user is Active and licensed. TOP 1 returns one such
                // user ID, or no row at all.
                s_sql = "SELECT TOP 1 U.USER_ID FROM [user] U INNER JOIN user_security_privilege USP ON U.user_id = USP.user_id group by ";
                s_sql += "U.user_id HAVING MIN(ISNULL(is_allowed, 0))=1  AND MAX(ISNULL(is_deleted, 0)) = 0  AND MAX(Status)='Active' And MAX(is_licensed)=1;";

                string s_UserID = null;
                try
                {

                    oConnection = new OleDbConnection(s_ConnectionString);

                    try
                    {
                        // A failed Open shows the driver message and returns at once. No log file
                        // exists yet, so there is nothing to close.
                        oConnection.Open();
                    }
                    catch (System.Exception ex)
                    {
                        MessageBox.Show(ex.Message);
                        return;
                    }
                    OleDbCommand command = new OleDbCommand(s_sql);
                    command.Connection = oConnection;
                    // When no user qualifies, ExecuteScalar returns null and ToString throws. The
                    // catch below turns that, and any query error, into an empty ID.
                    s_UserID = command.ExecuteScalar().ToString();
                    oConnection.Close();
                }
                catch (System.Exception)
                {
                    s_UserID = "";
                    if (oConnection != null)
                        oConnection.Close();
                }

                // An empty ID stops the run before anything is written to the target server. In
                // this path the ID only gates the run; it is not passed to the converter.
                if (s_UserID == "")
                {
                    if (EngOffice)
                    {
                        MessageBox.Show("EO2013 Converter utility has detected that there is no user with all privileges. \r\n Please add atleast one user with all privileges and try again.", "EO2013 Converter");
                    }
                    else
                    {
                        MessageBox.Show("AO2013 Converter utility has detected that there is no user with all privileges. \r\n Please add atleast one user with all privileges and try again.", "AO2013 Converter");
                    }

                    return;
                }

                bool IS_WIN_AUTH = false;

                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;

                // Index 1 of the target auth list is Windows Authentication, given the sorted
                // items.
                if (this.cmbAuthentication.SelectedIndex == 1)
                {
                    IS_WIN_AUTH = true;
                }

                string OutFileName;

                // The month and day are not zero-padded, so month 3 and day 7 give "37" followed
                // by the year. Runs on the same day share one file, because the writer appends.
                OutFileName = Application.StartupPath + "\\AOCoverterLog_" + System.DateTime.Now.Month.ToString() + System.DateTime.Now.Day.ToString() + System.DateTime.Now.Year.ToString() + ".txt";
                Errfile = new StreamWriter(OutFileName, true);
                Errfile.WriteLine("Conversion started on " + System.DateTime.Now.ToString());
                //******************* create database in SQL Server ***********//
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;
                lblProgress.Text = "Starting .... ";
                lblProgress.Visible = true;
                // All of this work runs on the UI thread. DoEvents lets the label repaint before
                // the next blocking step.
                System.Windows.Forms.Application.DoEvents();
                AONewDB objDB = new AONewDB();
                objDB.gb_WindowsAuthentication = IS_WIN_AUTH;
                objDB.gs_DatabaseName = txtDatabase.Text.Trim();
                objDB.gs_ServerName = txtServer.Text.Trim();
                objDB.gs_UserName = txtLogin.Text.Trim();
                objDB.gs_Password = txtPassword.Text.Trim();
                // Both script paths are relative to the executable folder, so the Script folder
                // has to be installed beside it.
                objDB.gs_ScriptPath = System.Windows.Forms.Application.StartupPath + "\\Script\\AO2013_CreateTables.sql";
                objDB.gs_MasterDBPath = System.Windows.Forms.Application.StartupPath + "\\Script\\MasterDB.cdb";
                objDB.gb_FromConversion = true;
                lblProgress.Text = "Creating Database. Please wait .... ";
                lblProgress.Visible = true;
               System.Windows.Forms.Application.DoEvents();


                Errfile.WriteLine("Creating datbase on SQL Server");

                string s_Error = "";
                // On failure gf_CreateDatabase returns false and fills s_Error, which the else
                // branch shows.
                if (objDB.gf_CreateDatabase(ref s_Error))
                {
                    Errfile.WriteLine("Database Created sucessfully");
                    System.Windows.Forms.Cursor.Current = Cursors.Default  ;
                    lblProgress.Text = "Database created successfully.";
                    lblProgress.Visible = true;
                    System.Windows.Forms.Application.DoEvents();
                    // Holds the UI thread for three seconds, so the success text stays readable
                    // before the converter takes over.
                    System.Threading.Thread.Sleep(3000);
                    AOConvert.AOConvertMain objConvert = new AOConvert.AOConvertMain();
                    // Set to 1 here and to 2 in fp_ConvertFromNet; this is the only value that
                    // tags which path started the conversion.
                    objConvert.g_ConvertFrom = 1;

                    objConvert.gs_ArchiOfficeServer = txtAOServer.Text.Trim();
                    objConvert.gs_ArchiOfficePort = txtPortNo.Text.Trim();
                    objConvert.gs_ArchiOfficeENG = txtEngName.Text.Trim();
                    objConvert.gs_SQLDB = txtDatabase.Text.Trim();
                    objConvert.gs_ServerName = txtServer.Text.Trim();

                    // Login and password are passed as typed, without the Trim applied to the
                    // AONewDB copies above.
                    objConvert.gs_LoginName = txtLogin.Text;
                    objConvert.gs_Password = txtPassword.Text;
                    objConvert.gs_isWinAuth = IS_WIN_AUTH;

                    // The converter writes to this open writer but does not own it. This method
                    // closes it after StartConversion returns, whether the run succeeds or fails.
                    objConvert.Errfile = Errfile;
                    if (EngOffice)
                    {
                        objConvert.EngOffice = true;
                    }

                    if (chkUseMacPath.Checked)
                    {
                        objConvert.gb_UseMacPath = true;
                    }
                    lblProgress.Visible  = false;
                   System.Windows.Forms.Application.DoEvents();

                    if (objConvert.StartConversion() == true)
                    {
                        Errfile.WriteLine("Conversion Ends on " + System.DateTime.Now.ToString());
                        MessageBox.Show("Data converted successfully.");
                        // Close only starts the form's shutdown and does not leave this method, so
                        // the log is still closed below.
                        this.Close();
                        System.Windows.Forms.Cursor.Current = Cursors.Default;
                    }
                    else
                    {

                        System.Windows.Forms.Cursor.Current = Cursors.Default;

                        // On failure the converter may have left its own progress window open, so
                        // it is closed here when present.
                        if (objConvert.objProgress != null)
                        {
                            objConvert.objProgress.Close();
                        }

                    }

                    Errfile.Close();


                }
                else
                {
                    Errfile.Close();
                    lblProgress.Visible = false;
                    System.Windows.Forms.Application.DoEvents();

                    if (EngOffice)
                    {
                        MessageBox.Show(s_Error, "EngineerOffice Conversion", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                    else
                    {
                        MessageBox.Show(s_Error, "ArchiOffice Conversion", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }

                    System.Windows.Forms.Cursor.Current = Cursors.Default;
                }

            }
            catch (Exception ex)
            {
                // The writer is null if the failure came before the log was opened, hence the
                // check.
                if (Errfile != null)
                    Errfile.Close();
                // Shows the stack trace, not the message, for any unexpected failure; by this
                // point the log is already closed.
                MessageBox.Show(ex.StackTrace .ToString());
                System.Windows.Forms.Cursor.Current = Cursors.Default;
                return;

            }

        }

        /// <summary>
        /// Conversion path for a SQL Server source. It reads the source connection from the
        /// repurposed boxes of the 2012 layout, then runs the same probe, create and convert steps
        /// as fp_ConvertFromSybase. It also passes the source settings and the admin user ID to the
        /// converter and sets g_ConvertFrom = 2.
        /// </summary>
        private void fp_ConvertFromNet()
        {
            StreamWriter Errfile = null;
            try
            {
                string s_ConnectionString = null;

                // cmbSQLAuth is sorted like the target list, so index 0 is SQL Server
                // Authentication and uses the typed login (txtAOServer) and password (txtEngName).
                // Any other index uses integrated security. txtPortNo holds the database name in
                // both cases.
                if (this.cmbSQLAuth.SelectedIndex == 0)
                {
                    s_ConnectionString = "User ID=" + this.txtAOServer.Text + ";" + "Pwd=" + this.txtEngName.Text + ";" +
                                        "Data Source=" + this.cmbSQLServer.Text + ";" + "database=" + this.txtPortNo.Text + ";" +
                                         "Persist Security Info=False;";
                }
                else
                {
                    s_ConnectionString = "Server=" + this.cmbSQLServer.Text + ";" + "DataBase=" + this.txtPortNo.Text + ";" +
                                         "Integrated Security=SSPI;";
                }

                SqlConnection oConnection = null;

                string s_sql;
                // The same eligibility test as the other path, run against user_table instead of
                // user.
                s_sql = "SELECT TOP 1 U.USER_ID FROM [user_table] U INNER JOIN user_security_privilege USP ON U.user_id = USP.user_id group by ";
                s_sql += "U.user_id HAVING MIN(ISNULL(is_allowed, 0))=1  AND MAX(ISNULL(is_deleted, 0)) = 0  AND MAX(Status)='Active' And MAX(is_licensed)=1;";

                string s_UserID = null;
                try
                {

                    oConnection = new System.Data.SqlClient.SqlConnection(s_ConnectionString);

                    try
                    {
                        oConnection.Open();
                    }
                    catch (System.Exception ex)
                    {
                        MessageBox.Show(ex.Message);
                        return;
                    }
                    SqlCommand command = new SqlCommand(s_sql);
                    command.Connection = oConnection;
                    // As in the other path, a missing row makes ExecuteScalar return null, and the
                    // catch turns the thrown exception into an empty ID.
                    s_UserID = command.ExecuteScalar().ToString();
                    oConnection.Close();
                }
                catch (System.Exception)
                {
                    s_UserID = "";
                    if (oConnection != null)
                        oConnection.Close();
                }

                if (s_UserID == "")
                {
                    if (EngOffice)
                    {
                        MessageBox.Show("EO2013 Converter utility has detected that there is no user with all privileges. \r\n Please add atleast one user with all privileges and try again.", "EO2013 Converter");
                    }
                    else
                    {
                        MessageBox.Show("AO2013 Converter utility has detected that there is no user with all privileges. \r\n Please add atleast one user with all privileges and try again.", "AO2013 Converter");
                    }

                    return;
                }

                bool IS_WIN_AUTH = false;

                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;
                // Target authentication comes from cmbAuthentication and source authentication
                // from cmbSQLAuth; the two are chosen separately.
                if (this.cmbAuthentication.SelectedIndex == 1)
                {
                    IS_WIN_AUTH = true;
                }

                string OutFileName;

                OutFileName = Application.StartupPath + "\\AOCoverterLog_" + System.DateTime.Now.Month.ToString() + System.DateTime.Now.Day.ToString() + System.DateTime.Now.Year.ToString() + ".txt";
                Errfile = new StreamWriter(OutFileName, true);
                Errfile.WriteLine("Conversion started on " + System.DateTime.Now.ToString());
                //******************* create database in SQL Server ***********//
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;
                lblProgress.Text = "Starting .... ";
                lblProgress.Visible = true;
                System.Windows.Forms.Application.DoEvents();
                AONewDB objDB = new AONewDB();
                objDB.gb_WindowsAuthentication = IS_WIN_AUTH;
                objDB.gs_DatabaseName = txtDatabase.Text.Trim();
                objDB.gs_ServerName = txtServer.Text.Trim();
                objDB.gs_UserName = txtLogin.Text.Trim();
                objDB.gs_Password = txtPassword.Text.Trim();
                objDB.gs_ScriptPath = System.Windows.Forms.Application.StartupPath + "\\Script\\AO2013_CreateTables.sql";
                objDB.gs_MasterDBPath = System.Windows.Forms.Application.StartupPath + "\\Script\\MasterDB.cdb";
                objDB.gb_FromConversion = true;
                lblProgress.Text = "Creating Database. Please wait .... ";
                lblProgress.Visible = true;
                System.Windows.Forms.Application.DoEvents  ();

                Errfile.WriteLine("Creating datbase on SQL Server");

                string s_Error = "";
                if (objDB.gf_CreateDatabase(ref s_Error))
                {
                    Errfile.WriteLine("Database Created sucessfully");
                    System.Windows.Forms.Cursor.Current = Cursors.Default;
                    lblProgress.Text = "Database created successfully.";
                    lblProgress.Visible = true;
                    System.Windows.Forms.Application.DoEvents();
                    System.Threading.Thread.Sleep(3000);
                    AOConvert.AOConvertMain objConvert = new AOConvert.AOConvertMain();

                    // Writes the same captions that the 2012 layout in rb2012_CheckedChanged
                    // already set.
                    lblAOEng.Text = "SQL Server Password:";
                    lblAOPort.Text = "Database Name: ";
                    lblAOServername.Text = "SQL Server Login:";
                    // Only this path hands the probed user ID to the converter.
                    objConvert.g_AdminUser = s_UserID;
                    objConvert.g_ConvertFrom = 2;

                    // The source settings come from the repurposed boxes, read exactly as they
                    // were for the probe connection above, except that the database name and login
                    // are trimmed here.
                    objConvert.gs_NetSQLDB = txtPortNo.Text.Trim();
                    objConvert.gs_NetServerName = cmbSQLServer.Text;
                    objConvert.gs_NetLoginName = txtAOServer.Text.Trim() ;
                    objConvert.gs_NetPassword = txtEngName.Text;

                    // This mirrors the branch used to build the probe connection string, so the
                    // converter and the probe use the same auth mode.
                    if (cmbSQLAuth.SelectedIndex == 1)
                    {
                        objConvert.gs_NetisWinAuth = true;
                    }
                    else
                    {
                        objConvert.gs_NetisWinAuth = false;
                    }

                    // The target settings are the same as in fp_ConvertFromSybase and come from
                    // the 2013 group box.
                    objConvert.gs_SQLDB = txtDatabase.Text.Trim();
                    objConvert.gs_ServerName = txtServer.Text.Trim();

                    objConvert.gs_LoginName = txtLogin.Text;
                    objConvert.gs_Password = txtPassword.Text;
                    objConvert.gs_isWinAuth = IS_WIN_AUTH;

                    objConvert.Errfile = Errfile;
                    if (EngOffice)
                    {
                        objConvert.EngOffice = true;
                    }

                    if (chkUseMacPath.Checked)
                    {
                        objConvert.gb_UseMacPath = true;
                    }
                    lblProgress.Visible = false;
                    System.Windows.Forms.Application.DoEvents();

                    if (objConvert.StartConversion() == true)
                    {
                        Errfile.WriteLine("Conversion Ends on " + System.DateTime.Now.ToString());
                        MessageBox.Show("Data converted successfully.");
                        this.Close();
                        System.Windows.Forms.Cursor.Current = Cursors.Default;
                    }

                    else
                    {

                        System.Windows.Forms.Cursor.Current = Cursors.Default;

                        if (objConvert.objProgress != null)
                        {
                            objConvert.objProgress.Close();
                        }

                    }

                    Errfile.Close();


                }
                else
                {
                    Errfile.Close();
                    lblProgress.Visible = false;
                    System.Windows.Forms.Application.DoEvents();

                    if (EngOffice)
                    {
                        MessageBox.Show(s_Error, "EngineerOffice Conversion", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                    else
                    {
                        MessageBox.Show(s_Error, "ArchiOffice Conversion", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }

                    System.Windows.Forms.Cursor.Current = Cursors.Default;
                }

            }
            catch (Exception ex)
            {
                if (Errfile != null)
                    Errfile.Close();
                MessageBox.Show(ex.StackTrace.ToString());
                System.Windows.Forms.Cursor.Current = Cursors.Default;
                return;
            }
        }

        /// <summary>
        /// Works like lblRefreshServerList_Click, but fills cmbSQLServer, the source server list
        /// shown only in the 2012 layout. Found instance names are formatted the same way, as
        /// server\instance, or just the server name when the instance name is empty.
        /// </summary>
        private void lblRefServer_Click(object sender, EventArgs e)
        {
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;
            // Retrieve the enumerator instance and then the data.
            SqlDataSourceEnumerator instance = SqlDataSourceEnumerator.Instance;
            System.Data.DataTable table = instance.GetDataSources();

            string sInstanceName = null;
            if (table != null)
            {
                for (int i = 0; i <= table.Rows.Count - 1; i++)
                {
                    sInstanceName = table.Rows[i]["ServerName"] + (table.Rows[i]["InstanceName"].ToString() == "" ? "" : @"\" + table.Rows[i]["InstanceName"]);
                    if (this.cmbSQLServer.FindStringExact(sInstanceName) < 0)
                    {
                        this.cmbSQLServer.Items.Add(sInstanceName);
                    }
                }
            }
            System.Windows.Forms.Cursor.Current = Cursors.Default;
        }


    }
}
