/*
 * Copies an old database into a SQL Server destination over OLE DB, then updates the copied data,
 * the document storage paths and the template folders on disk. StartConversion is the entry point.
 * It opens both connections from the public server and login fields, builds the ordered table list
 * and copies each table with fnTransferTable when g_ConvertFrom is 1, or with fnTransferTableNET
 * for any other value, updating a frmProgress form as it goes. Source 1 then runs updateDatFile,
 * which sets computed invoice columns, storage paths and template folders, and shares a local
 * folder through WMI when the storage path is not a UNC path. Every run ends with
 * ff_ApplyUpdates2013, which applies updates gated on ol_client.minor_version and rebuilds
 * reports, grants and home rows. Many steps swallow their exceptions, so a failed statement leaves
 * its rows unchanged and the run goes on.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlTypes;
using System.Data.OleDb;
using System.Collections;
using System.Security.Principal;
using System.Net;
using System.Net.Sockets;
using System.IO;
using System.Management;
using Microsoft.Win32;
using System.Security.Permissions;
using System.Security.AccessControl;
using System.Windows.Forms;
namespace AOConvert
{
    /// <summary>
    /// All run state lives in public fields. Callers set the connection fields, g_ConvertFrom,
    /// gb_UseMacPath, g_AdminUser and Errfile, then call StartConversion. The two OleDbConnections
    /// and the progress form are held in fields so every helper can reach them without parameters,
    /// which means most helpers only work after StartConversion has connected and created the form.
    /// </summary>
    public class AOConvertMain
    {
        /// <summary>
        /// For source 1 this is the TCP host in the connection string. For Mac paths it is also put
        /// after two backslashes in front of the stored Mac path to build a Windows share path.
        /// </summary>
        public string gs_ArchiOfficeServer;
        /// <summary>
        /// Used as the ENG value of the source 1 connection string. Port below goes into the same
        /// TCP link section.
        /// </summary>
        public string gs_ArchiOfficeENG;
        public string gs_ArchiOfficePort;
        /// <summary>
        /// Catalog of the destination database. gs_NetSQLDB below is the catalog of the SQL Server
        /// source used when g_ConvertFrom is not 1.
        /// </summary>
        public string gs_SQLDB;
        public string gs_NetSQLDB;
        /// <summary>
        /// Server, login and password of the destination. They are read only when gs_isWinAuth is
        /// false. Otherwise the destination connects with integrated security.
        /// </summary>
        public string gs_ServerName = "";
        public string gs_LoginName = "";
        public string gs_Password = "";
        /// <summary>
        /// true selects SSPI integrated security for the destination and ignores gs_LoginName and
        /// gs_Password.
        /// </summary>
        public bool gs_isWinAuth = false;
        /// <summary>
        /// Server, login and password of the SQL Server source, read only when g_ConvertFrom is not
        /// 1. gs_NetisWinAuth switches between login and integrated security in the same way as
        /// gs_isWinAuth does for the destination.
        /// </summary>
        public string gs_NetServerName = "";
        public string gs_NetLoginName = "";    
        public string gs_NetPassword = "";
        public bool gs_NetisWinAuth = false;    
        /// <summary>
        /// 1 selects the first source provider, the column-converting copy and updateDatFile. Any
        /// other value selects the SQL Server source and the plain copy. The extra tables
        /// ChartFilters, home and report, and the _table names, are chosen only when the value is
        /// exactly 2.
        /// </summary>
        public short g_ConvertFrom;
        /// <summary>
        /// Used as the user id for report grants whenever a user_table row has a blank user_id, so
        /// it must hold a real user id in that case.
        /// </summary>
        public string g_AdminUser;
        /// <summary>
        /// Both connections are opened by fp_ConnectToDBs and stay open for the whole run. Every
        /// destination statement in this class goes through cnDestination.
        /// </summary>
        public OleDbConnection cnSource = null;
        public OleDbConnection cnDestination = null;
        /// <summary>
        /// Created and shown by StartConversion. The transfer loops, updateDatFile and
        /// ff_ApplyUpdates2013 write to its controls directly, so none of them can run before it
        /// exists.
        /// </summary>
        public frmProgress objProgress = null;
        public string strConnDest = "";
        /// <summary>
        /// Static, so it is shared by all instances. The transfer loops read it after every row,
        /// and when it is true the current table copy returns false, which ends the run.
        /// </summary>
        public static bool gb_cancelpressed = false;
        /// <summary>
        /// true makes path handling read the _mac columns, put two backslashes and
        /// gs_ArchiOfficeServer in front of Mac paths, and skip the Windows trailing-dot and
        /// drive-mapping steps.
        /// </summary>
        public bool gb_UseMacPath = false;
        /// <summary>
        /// The log writer. It must be assigned before StartConversion, because connection failures
        /// and every table copy write to it without a null check.
        /// </summary>
        public StreamWriter Errfile = null;
        /// <summary>
        /// Changes only the caption of the progress window.
        /// </summary>
        public bool EngOffice = false;

        /// <summary>
        /// Builds both connection strings from the fields, then opens the source and then the
        /// destination. It returns true only when both Open calls succeed. On any exception it
        /// writes a line naming the source kind to Errfile, prints the message to the console and
        /// returns false.
        /// </summary>
        private bool fp_ConnectToDBs()
        {
            string strSourceConn = "";
            try
            {
                // Source 1 uses a fixed provider string with the ENG name, host and port taken
                // from the fields. Any other g_ConvertFrom value uses SQLOLEDB against
                // gs_NetServerName and gs_NetSQLDB.
                if (g_ConvertFrom == 1)
                {
                    strSourceConn = "Provider=SAOLEDB.11;UID=dba;PWD=sql;ENG=" + gs_ArchiOfficeENG + ";DBN=archioffice;LINKS=tcpip(host=" + gs_ArchiOfficeServer + ";Port=" + gs_ArchiOfficePort + ";DoBroadcast=Direct;Verify=Yes)";
                }
                else
                {
                    // With a SQL login the user and password go into the string. With integrated
                    // security they are left out and the Windows identity of the process is used.
                    if (gs_NetisWinAuth == false)
                    {

                        strSourceConn = "Provider=SQLOLEDB;Persist Security Info=True;Data Source=" + gs_NetServerName +
                                        ";Initial Catalog=" + gs_NetSQLDB + ";User ID=" + gs_NetLoginName + ";Password=" + gs_NetPassword + ";";
                    }
                    else
                    {
                        strSourceConn = "Provider=SQLOLEDB;;Integrated Security=SSPI;Persist Security Info=False;Data Source=" + gs_NetServerName +
                                  ";Initial Catalog=" + gs_NetSQLDB + ";";
                    }
                }

                /* bat#554 12-12-2013 - set conn dest from pass across values*/
                if (gs_isWinAuth == false)
                {
                    // The destination string has the same two forms as the SQL Server source but
                    // is built from the gs_ fields without Net. It is kept in strConnDest as well
                    // as used to open cnDestination.
                    this.strConnDest = "Provider=SQLOLEDB;Persist Security Info=True;Data Source=" + gs_ServerName +
                                         ";Initial Catalog=" + gs_SQLDB + ";User ID=" + gs_LoginName + ";Password=" + gs_Password + ";";
                }
                else
                {
                    this.strConnDest = "Provider=SQLOLEDB;;Integrated Security=SSPI;Persist Security Info=False;Data Source=" + gs_ServerName +
                              ";Initial Catalog=" + gs_SQLDB + ";";
                }

                this.cnSource = new OleDbConnection(strSourceConn);
                this.cnDestination = new OleDbConnection(strConnDest);
                
                // The source is opened first. If that Open throws, the destination is never opened
                // and cnDestination stays a closed connection object.
                this.cnSource.Open();
                this.cnDestination.Open();
                return true;

            }
            catch (System.Exception Excep)
            {

                // Errfile must already be assigned. A null writer throws out of this catch, and
                // StartConversion's catch then returns false without showing any message.
                if (g_ConvertFrom == 1)
                    Errfile.WriteLine("Unable to establish connection with ArchiOffice 2010/2011 datfile.");
                else
                    Errfile.WriteLine("Unable to establish connection with ArchiOffice 2012 datfile.");

                Console.Write(Excep.Message);
                return false;
            }


        }
        /// <summary>
        /// Runs the whole conversion. It returns true only when connecting, every table copy and
        /// ff_ApplyUpdates2013 all succeed. A failed connection shows a message box and returns
        /// false. A failed table stops the loop at that table, logs one line and returns false
        /// while the progress form is still shown. Any other exception returns false with no log
        /// line. On the success path the progress form is closed before the result of
        /// ff_ApplyUpdates2013 is returned.
        /// </summary>
        public bool StartConversion()
        {
            
            try
            {
                ArrayList alTables;
                int i;
                bool bRetVal = true;

                bRetVal = fp_ConnectToDBs();

                // Only a connection failure gets a message box. The lines already written to
                // Errfile name the source kind as well.
                if (!bRetVal)
                {
                    if (g_ConvertFrom == 1)
                        MessageBox.Show("ArchiOffice 2013 was not able to connect to ArchiOffice 2010/2011 datafile.");
                    else
                        MessageBox.Show("ArchiOffice 2013 was not able to connect to ArchiOffice 2012 datafile.");
                    return false;
                }

                // Populate ArrayList with table names to be converted.
                alTables = new ArrayList();
                // The list sets both the copy order and the progress maximum. Because a failing
                // table ends the run, every table after it in the list stays uncopied.
                alTables.Add("account_code");
                alTables.Add("accounting");
                alTables.Add("address");
                alTables.Add("AOSTable");
                alTables.Add("calendar_category");
                // ChartFilters, home and report are added only when g_ConvertFrom is exactly 2.
                // For source 1 the home table is instead filled later by fp_InsertHomeRecords
                // inside updateDatFile.
                if (g_ConvertFrom == 2)
                    alTables.Add("ChartFilters");
                alTables.Add("communications");
                alTables.Add("contact");
                alTables.Add("contact_checkbox");
                alTables.Add("contact_misc");
                alTables.Add("dev");
                alTables.Add("document");
                alTables.Add("document_access");
                alTables.Add("document_contact");
                alTables.Add("document_project");
                alTables.Add("document_security");
                alTables.Add("document_security_group");
                alTables.Add("drawing");
                alTables.Add("drawing_contact");
                alTables.Add("drawing_document");
                alTables.Add("drawing_project");
                alTables.Add("email");
                alTables.Add("email_attachment");
                alTables.Add("event");
                alTables.Add("event_attendee");
                alTables.Add("event_document");
                alTables.Add("event_recurrence");
                alTables.Add("event_type");
                alTables.Add("file_assets");
                if (g_ConvertFrom == 2)
                    alTables.Add("home");
                alTables.Add("home_elements");
                alTables.Add("home_master_items");
                alTables.Add("home_master_tabs");
                alTables.Add("import_destination");
                alTables.Add("import_source");
                alTables.Add("import_template");
                alTables.Add("invoice");
                alTables.Add("invoice_defaults");
                alTables.Add("invoice_lineitems");
                alTables.Add("note");
                alTables.Add("note_contact");
                alTables.Add("note_document");
                alTables.Add("note_project");
                alTables.Add("ol_client");
                alTables.Add("pref_address_tab");
                alTables.Add("pref_bill_label");
                alTables.Add("pref_communication_types");
                alTables.Add("pref_contact_custom_checkbox");
                alTables.Add("pref_document_template");
                alTables.Add("pref_document_template_filter");
                alTables.Add("pref_document_type");
                alTables.Add("pref_job_codes");
                alTables.Add("pref_milestones");
                alTables.Add("pref_note_type");
                alTables.Add("pref_phases");
                alTables.Add("pref_phases_job_codes");
                alTables.Add("pref_project_custom_field");
                alTables.Add("pref_project_team");
                alTables.Add("pref_project_team_member");
                alTables.Add("pref_project_types");
                alTables.Add("pref_task");
                alTables.Add("pref_task_type");
                alTables.Add("pref_task_user");
                alTables.Add("preferences");
                alTables.Add("preferences_locale");
                alTables.Add("preferences_printer");
                alTables.Add("preferences_tree");
                alTables.Add("preferences_user");
                alTables.Add("preferences_user_defaults");
                alTables.Add("preferences_web");
                alTables.Add("project");
                alTables.Add("project_address");
                alTables.Add("project_award");
                alTables.Add("project_bill");
                alTables.Add("project_contact");
                alTables.Add("project_custom_field");
                alTables.Add("project_function_codes");
                alTables.Add("project_job_code");
                alTables.Add("project_member");
                alTables.Add("project_misc");
                alTables.Add("project_phase");
                alTables.Add("project_phase_job_code");
                alTables.Add("project_profile_code");
                alTables.Add("project_publication");
                alTables.Add("project_task");
                alTables.Add("project_task_contact");
                alTables.Add("project_task_type");
                alTables.Add("project_task_user");
                alTables.Add("QBProjectAccounts");
                if (g_ConvertFrom == 2)
                    alTables.Add("report");
                alTables.Add("report_category");
                alTables.Add("report_file");
                alTables.Add("report_file_join");
                alTables.Add("report_param_values");
                alTables.Add("report_params");
                alTables.Add("report_pref");
                alTables.Add("report_tab_param");
                alTables.Add("report_tabs");
                alTables.Add("rfi");
                alTables.Add("rfi_contact");
                alTables.Add("rfi_project");
                alTables.Add("search_criteria");
                alTables.Add("search_parameters");
                alTables.Add("security_group");
                alTables.Add("security_group_privilege");
                alTables.Add("security_group_report");
                alTables.Add("security_privilege");
                alTables.Add("security_privilege_category");
                alTables.Add("slider_user");
                alTables.Add("submittal");
                alTables.Add("submittal_contact");
                alTables.Add("submittal_project");
                alTables.Add("submittal_status_history");
                alTables.Add("sync_deleted_items");
                alTables.Add("tax");
                alTables.Add("temp_user_document_project_folder");
                alTables.Add("temp_user_document_project_folder_filtered");
                alTables.Add("temp_user_document_project_folder_tree");
                alTables.Add("time_expense");
                alTables.Add("tmp_time_expense_summary");
                alTables.Add("tmp_user_document_project_folder");
                alTables.Add("tmp_user_document_project_folder_filtered");
                alTables.Add("tmp_user_document_project_folder_tree");
                // Source 1 names these tables transaction and user, and fnTransferTable maps them
                // to transaction_table and user_table on the destination. Source 2 already uses
                // the _table names, and fnTransferTableNET copies into a table of the same name.
                if (g_ConvertFrom == 2)
                    alTables.Add("transaction_table");
                else
                    alTables.Add("transaction");
                alTables.Add("transaction_items");
                if (g_ConvertFrom == 2)
                    alTables.Add("user_table");
                else
                    alTables.Add("user");
                alTables.Add("user_chart_categories");
                alTables.Add("user_contact");
                alTables.Add("user_document_filter");
                alTables.Add("user_document_filter_params");
                alTables.Add("user_home_master_items");
                alTables.Add("user_hr");
                alTables.Add("user_list_filter");
                alTables.Add("user_pref_document_template_filter");
                alTables.Add("user_security_privilege");
                alTables.Add("user_security_report");
                alTables.Add("user_stats");
                alTables.Add("user_sync_contact");
                alTables.Add("user_sync_email");
                alTables.Add("user_sync_event");
                alTables.Add("user_sync_options");
                alTables.Add("value_lists");
                alTables.Add("value_lists_values");


                // The table bar runs from 0 to the number of tables. Each copy sets its value to
                // the one-based index, so the bar is full on the last table.
                objProgress = new frmProgress();
                objProgress.progTables.Maximum = alTables.Count;
                if ( EngOffice == true )
                    objProgress.Text = "EngineerOffice 2013 Conversion Tool";
                else
                    objProgress.Text = "ArchiOffice 2013 Conversion Tool";
                objProgress.Show();

                // Both branches pass a one-based index and the total table count, which are used
                // only for the progress label and bar. The first false result stops the loop, so
                // the tables after it are not copied.
                if (g_ConvertFrom == 1)
                {
                    for (i = 0; i <= alTables.Count - 1; i++)
                    {                   
                        bRetVal = fnTransferTable(alTables[i].ToString(), i + 1, alTables.Count);
                        if (!bRetVal)
                        {
                            Errfile.WriteLine("Error occured while converting existing ArchiOffice datafile to ArchiOffice 2013.");
                            return false;
                        }
                    }

                    // Returns nothing and swallows its own errors, so a partial failure in these
                    // post-copy updates never fails the run.
                    updateDatFile();
                }
                else
                {
                    for (i = 0; i <= alTables.Count - 1; i++)
                    {
                        bRetVal = fnTransferTableNET(alTables[i].ToString(), i + 1, alTables.Count);
                        if (!bRetVal)
                        {
                            Errfile.WriteLine("Error occured while converting existing ArchiOffice datafile to ArchiOffice 2013.");
                            return false;
                        }
                    }
                }
                // The final result is that of ff_ApplyUpdates2013. The form is closed even when
                // that result is false.
                bRetVal = ff_ApplyUpdates2013();
                objProgress.Close();
                return bRetVal;
            }
            catch (Exception Excep)
            {
                // Any uncaught exception ends the run here with false, with no log line or
                // message, and with the progress form still open if it had been created.
                return false;
            }
        }
        /// <summary>
        /// This function simply execute non query.Suppress exception if any occur 
        /// </summary>
        /// <param name="objConnection">Connection</param>
        /// <param name="sSQL">sql to be executed</param>
        private void fp_ByPassError(OleDbConnection objConnection, string sSQL)
        {
            // Runs the statement on cnDestination with the default command timeout and discards
            // both the affected-row count and any exception. A failing statement in the sequences
            // below therefore leaves its rows unchanged and the next statement still runs.
            try
            {
                OleDbCommand objCommand = new OleDbCommand(sSQL);
                objCommand.Connection = cnDestination;
                objCommand.ExecuteNonQuery();
            }
            catch (Exception Excep)
            {
            }
        }

        /// <summary>
        /// Execute query and return result
        /// </summary>
        /// <param name="objConnection"></param>
        /// <param name="sSQL"></param>
        /// <returns></returns>
        private string fp_GetQueryScalar(OleDbConnection objConnection, string sSQL)
        {
            // Returns the first column of the first row as text. No row (ExecuteScalar gives null,
            // so ToString throws), a database NULL (DBNull gives an empty string) and any command
            // failure all come back as "", which callers treat as no value.
            try
            {
                OleDbCommand objCommand = new OleDbCommand(sSQL);
                objCommand.Connection = cnDestination;
                return objCommand.ExecuteScalar().ToString();
            }
            catch (Exception Excep)
            {
                return "";
            }
        }
        /// <summary>
        /// Scrap for updating DAT file
        /// </summary>
        private void updateDatFile()
        {
            // Runs a fixed sequence of post-copy updates on the destination for source 1, almost
            // all through fp_ByPassError, so each statement succeeds or fails on its own. Order
            // matters wherever a statement reads a column an earlier one wrote: budgets before
            // invoice percentages, the storage path before the folder copy and the document paths,
            // and the slash replacement before doc_link_path_win. Any exception outside
            // fp_ByPassError ends the method silently, and every later step is skipped.
            try
            {
                string sSQL = "UPDATE invoice_lineitems ";
                DataTable dt = null;
                // Copies each phase's fixed budget onto its line items first. The per-row update
                // below reads clc_budget_fees_fixed for both percentages and for the remaining
                // amount.
                sSQL += "SET invoice_lineitems.clc_budget_fees_fixed = project_phase.clc_budget_fees_fixed";
                sSQL += " FROM invoice_lineitems INNER JOIN project_phase  ";
                sSQL += " ON invoice_lineitems.project_phase_id=project_phase.project_phase_id ";

                fp_ByPassError(cnDestination, sSQL);
                sSQL = "SELECT IL.invoice_lineitem_id, IL.project_phase_id, IL.invoice_id, I.invoice_date FROM invoice_lineitems IL INNER JOIN invoice I ON IL.invoice_id=I.invoice_id;";
                // GetAllRows is true with maxRecords 3000, so only the first 3000 line items
                // returned by the join are read and updated in the loop.
                dt = gf_GetDataTable(cnDestination, sSQL, 0, 30000, 3000, true);
                string strCalValue;
                int iRecCnt = 0;
                objProgress.progRecords.Maximum = dt.Rows.Count + 1;
                foreach (DataRow row in dt.Rows)
                {
                    iRecCnt++;
                    sSQL = "SELECT SUM(amount) FROM invoice_lineitems WHERE invoice_id IN ";
                    // Sums the amounts of line items in the same phase whose invoice is dated
                    // before this row's invoice, because DATEDIFF in minutes is below zero when
                    // invoice_date is earlier. Example: a phase with budget 600 and two earlier
                    // invoices billing 100 and 50 gives 150. The update then sets
                    // clc_invoiced_fees_fixed to 150, clc_invoiced_percent to 0.25 and
                    // clc_invoiced_fees_remaining to 450, while the bill fields come from this
                    // row's own amount.
                    sSQL = sSQL + "(SELECT invoice_id FROM invoice WHERE DATEDifF(MINUTE, '" + row["invoice_date"].ToString() + "', invoice_date) < 0) ";
                    sSQL = sSQL + "AND project_phase_id= '" + row["project_phase_id"].ToString() + "';";
                    strCalValue = fp_GetQueryScalar(cnDestination, sSQL);
                    // An empty result, from no earlier invoices, a NULL sum or a failed query,
                    // becomes 0, so the arithmetic in the update below stays valid SQL. Example: a
                    // phase's first invoice gets 0 invoiced and the whole budget remaining.
                    if (strCalValue == "")
                        strCalValue = "0";

                    sSQL = "UPDATE invoice_lineitems SET clc_invoiced_fees_fixed = " + strCalValue + ", ";
                    // Both percentages are computed only when the budget is above zero. Otherwise
                    // they are set to NULL, which avoids a divide-by-zero error that would make
                    // fp_ByPassError drop the whole statement.
                    sSQL = sSQL + "clc_invoiced_percent = CASE WHEN ISNULL(clc_budget_fees_fixed, 0) > 0 THEN " + strCalValue + " / clc_budget_fees_fixed ELSE NULL END, ";
                    sSQL += "invoice_bill_fees = amount, ";
                    sSQL += "invoice_bill_percent = CASE WHEN ISNULL(clc_budget_fees_fixed, 0) > 0 THEN amount / clc_budget_fees_fixed ELSE NULL END, ";
                    sSQL = sSQL + "clc_invoiced_fees_remaining = ISNULL(clc_budget_fees_fixed, 0) - " + strCalValue;
                    sSQL = sSQL + " WHERE invoice_lineitem_id = '" + row["invoice_lineitem_id"].ToString() + "';";

                    fp_ByPassError(cnDestination, sSQL);

                    // The label, counter and bars are refreshed after every row, and DoEvents lets
                    // the form repaint while this loop holds the UI thread.
                    objProgress.lblTableName.Text = "Upgrading Table invoice_lineitems";
                    objProgress.txtProg.Text = iRecCnt.ToString() + "/" + dt.Rows.Count.ToString();
                    objProgress.progTables.Value = 140;
                    objProgress.progRecords.Value = iRecCnt;
                    Application.DoEvents();
                }

                //Set Flag for search to all records..
                sSQL = "UPDATE user_sync_contact SET flag_for_search=1;";
                fp_ByPassError(cnDestination, sSQL);
                sSQL = "UPDATE user_sync_event SET flag_for_search=1;";
                fp_ByPassError(cnDestination, sSQL);


                // Invoice amount update updation
                sSQL = "UPDATE invoice SET payment_received=payment_received*-1 WHERE payment_received<0;";
                // This and the three statements below turn payment, retainer, credit and refund
                // amounts stored as negatives into positives. The WHERE clauses leave positive
                // values alone, so running them again changes nothing.
                fp_ByPassError(cnDestination, sSQL);
                sSQL = "UPDATE invoice SET retainer_payment_from=retainer_payment_from*-1 WHERE retainer_payment_from<0;";
                fp_ByPassError(cnDestination, sSQL);
                sSQL = "UPDATE invoice SET credit_payment=credit_payment*-1 WHERE credit_payment<0;";
                fp_ByPassError(cnDestination, sSQL);
                sSQL = "UPDATE invoice SET refund_amount=refund_amount*-1 WHERE refund_amount<0;";
                fp_ByPassError(cnDestination, sSQL);

                //delete sync changes
                sSQL = "DELETE FROM sync_deleted_items;";
                fp_ByPassError(cnDestination, sSQL);


                // event type flag updation
                sSQL = "UPDATE E Set E.event_type = ET.name FROM event E INNER JOIN event_type ET ON E.event_type_id=ET.event_type_id WHERE E.event_type IS NULL OR E.event_type = '';";
                // Fills event_type text from the linked event_type name only where it is NULL or
                // empty, so existing text is kept. Events without a matching event_type row are
                // not touched.
                fp_ByPassError(cnDestination, sSQL);

                // event duration column update
                sSQL = "UPDATE Event set duration=clc_duration WHERE clc_duration is not Null;";
                fp_ByPassError(cnDestination, sSQL);

                /* bat#554 */
                this.fp_InsertHomeRecords();

                // Reads the storage path for the platform. MAX returns a single value even when
                // preferences has several rows, and no row or a NULL gives "".
                string path = "";
                if (gb_UseMacPath == true)
                    path = "SELECT MAX(doc_storage_path_mac) FROM preferences;";
                else
                    path = "SELECT MAX(doc_storage_path_win) FROM preferences;";

                path = fp_GetQueryScalar(cnDestination, path);
                // For Windows, a path that is not already UNC is first resolved as a mapped drive
                // by GetUniversalName. If it is still not UNC, the folder is shared as AO2012_Docs
                // and the path becomes two backslashes, the machine's first IPv4 address, a
                // backslash and the share name. Example: N:\Docs mapped to \\srv\share becomes
                // \\srv\share\Docs.
                if (gb_UseMacPath == false)
                {
                    if (!path.StartsWith(@"\\"))
                    {
                        path = GetUniversalName(path);
                        if (!path.StartsWith(@"\\"))
                        {
                            path = ConvertLocalFilePathsToUNCPath(path);
                        }
                    }

                }

                // update doc_storage_path_win path for Mac from server name 
                if (gb_UseMacPath == true)
                {
                    // With Mac paths the Windows path is built from two backslashes, the server
                    // name and the Mac path. Example: server srv and Mac path /Volumes/Docs give
                    // \\srv/Volumes/Docs, which the slash replacement further down turns into
                    // \\srv\Volumes\Docs.
                    sSQL = "UPDATE preferences SET doc_storage_path_win='\\\\" + gs_ArchiOfficeServer + "'+doc_storage_path_mac;";
                    fp_ByPassError(cnDestination, sSQL);
                }
                else
                {
                    // Quotes in the resolved path are doubled so the SQL literal stays intact. An
                    // empty result from the lookup writes an empty path.
                    sSQL = "UPDATE preferences SET doc_storage_path_win='" + path.Replace("'", "''") + "';";
                    fp_ByPassError(cnDestination, sSQL);
                }

                // update doc_link_path_win from Mac path
                if (gb_UseMacPath == true)
                {
                    // Mac link paths get the same server prefix as the storage path. On Windows,
                    // doc_link_path_win is copied from the storage path further down instead.
                    sSQL = "UPDATE preferences SET doc_link_path_win='\\\\" + gs_ArchiOfficeServer + "'+doc_link_path_mac;";
                    fp_ByPassError(cnDestination, sSQL);
                }

                // create folder structure for invoice templates
                fp_CreateFolderStructure();

                // replace '/' to '\\' (Windows)
                sSQL = "UPDATE preferences SET doc_storage_path_win=replace(doc_storage_path_win,'/','\\')";
                // Turns every forward slash in the Windows storage path into a backslash.
                // fp_CreateFolderStructure has already run on the path as it was before this step,
                // and every later statement that builds a path from doc_storage_path_win sees the
                // converted value.
                fp_ByPassError(cnDestination, sSQL);

                if (gb_UseMacPath == false)
                {
                    // Copies the already slash-converted storage path, so it must follow the
                    // replacement above.
                    sSQL = "UPDATE preferences SET doc_link_path_win=doc_storage_path_win";
                    fp_ByPassError(cnDestination, sSQL);
                }

                //update qb standard invoice template path based on mac or nw
                sSQL = "UPDATE pref_document_template set file_name ='4F LienWavier.rtf' where file_title='4F. Lien Waiver';";
                fp_ByPassError(cnDestination, sSQL);
                sSQL = "UPDATE pref_document_template set file_name ='4F SwornStatement.rtf' where file_title='4F. Sworn Statement';";
                fp_ByPassError(cnDestination, sSQL);
                // Template paths become the storage path, then /Templates2012/, then file_path_pc
                // with file_title removed, then file_name, or file_title when file_name is empty.
                // Only rows still NULL are set, so paths already written by
                // fp_CreateFolderStructure are kept.
                if (gb_UseMacPath == true)
                    sSQL = "UPDATE pref_document_template SET file_unc_path= (select preferences.doc_storage_path_win from preferences)+ '/Templates2012/'+replace(file_path_pc,file_title,'') + '' + CASE WHEN ISNULL(FILE_NAME,'')='' THEN file_title ELSE   FILE_NAME END WHERE file_unc_path is NULL;";
                else
                    sSQL = "UPDATE pref_document_template SET file_unc_path=(select preferences.doc_storage_path_win from preferences)+ '/Templates2012/'+replace(file_path_pc,file_title,'') + '' + CASE WHEN ISNULL(FILE_NAME,'')='' THEN file_title ELSE   FILE_NAME END WHERE file_unc_path is NULL;";
                fp_ByPassError(cnDestination, sSQL);
                 // First collapses each backslash-slash pair into one backslash. These pairs
                 // appear where a storage path ending in a backslash meets /Templates2012/. The
                 // next statement then converts all remaining forward slashes.
                 sSQL = "UPDATE pref_document_template SET file_unc_path=replace(file_unc_path,'\\/','\\')";
                 fp_ByPassError(cnDestination, sSQL);
                 sSQL = "UPDATE pref_document_template SET file_unc_path=replace(file_unc_path,'/','\\')";
                 fp_ByPassError(cnDestination, sSQL);


                 // These four statements each remove a single leading slash or backslash from
                 // file_path_pc or file_unc_path. A value that starts with two separators loses
                 // only one per statement.
                 sSQL = "UPDATE pref_document_template set file_path_pc=case when Left(file_path_pc,1)='/' then substring(file_path_pc,2,len(file_path_pc)) else file_path_pc end;";
                 fp_ByPassError(cnDestination, sSQL);
                 sSQL = "UPDATE pref_document_template set file_path_pc=case when Left(file_path_pc,1)='" + "\\" + "' then substring(file_path_pc,2,len(file_path_pc)) else file_path_pc end;";
                fp_ByPassError(cnDestination, sSQL);
                sSQL = "UPDATE pref_document_template set file_unc_path=case when Left(file_unc_path,1)='/' then substring(file_unc_path,2,len(file_unc_path)) else file_unc_path end;";
                fp_ByPassError(cnDestination, sSQL);
                sSQL = "UPDATE pref_document_template set file_unc_path=case when Left(file_unc_path,1)='" + "\\" + "' then substring(file_unc_path,2,len(file_unc_path)) else file_unc_path end;";
                fp_ByPassError(cnDestination, sSQL);

                if (gb_UseMacPath == false)
                {
                    // Windows does not keep a trailing dot on file or folder names, so a final dot
                    // is cut from file_name, and a folder structure ending in ./ is cut to end in
                    // /. Example: Report. becomes Report.
                    sSQL = "update document set file_name= substring(file_name, 1, (len(file_name) - 1)) from document where right(file_name,1)='.';";
                    fp_ByPassError(cnDestination, sSQL);
                    sSQL = "update document set file_storage_structure= substring(file_storage_structure, 1, (len(file_storage_structure) - 2))+'/' from document where right(file_storage_structure,2)='./';";
                    fp_ByPassError(cnDestination, sSQL);
                }



                // Removes the file name from file_storage_structure so that it holds folders only.
                // It tries the name followed by a backslash, then by a slash, then the bare name,
                // so the separator is removed with it. Example: Proj1/Letters/Cover.rtf/ with
                // file_name Cover.rtf becomes Proj1/Letters/.
                sSQL = "update document set file_storage_structure=replace(file_storage_structure,file_name+'" + "\\" + "','') WHERE file_name is not NULL;";
                fp_ByPassError(cnDestination, sSQL);
                sSQL = "update document set file_storage_structure=replace(file_storage_structure,file_name+'/','') WHERE file_name is not NULL;";
                fp_ByPassError(cnDestination, sSQL);
                sSQL = "update document set file_storage_structure=replace(file_storage_structure,file_name,'') WHERE file_name is not NULL;";
                fp_ByPassError(cnDestination, sSQL);

                // Non-link documents get the storage path, a backslash, the folder structure and
                // the file name. Continuing the example with storage \\srv\Docs gives
                // \\srv\Docs\Proj1/Letters/Cover.rtf, which the final slash replacement turns into
                // \\srv\Docs\Proj1\Letters\Cover.rtf.
                sSQL = "UPDATE document SET file_unc_path=(select preferences.doc_storage_path_win from preferences)+'" + "\\" + "' + file_storage_structure + file_name WHERE file_name is not NULL AND is_link is null;";
                fp_ByPassError(cnDestination, sSQL);
                // Linked documents point at their own location. On Windows the structure already
                // holds an absolute path. For Mac paths the two backslashes and the server name
                // are put in front.
                if (gb_UseMacPath == false)
                {
                    sSQL = "UPDATE document SET file_unc_path= file_storage_structure + file_name WHERE file_name is not NULL AND is_link =1;";
                    fp_ByPassError(cnDestination, sSQL);
                }
                else
                {
                    sSQL = "UPDATE document SET file_unc_path= '\\\\" + gs_ArchiOfficeServer + "' + file_storage_structure + file_name WHERE file_name is not NULL AND is_link =1;";
                    fp_ByPassError(cnDestination, sSQL);
                }


                // Folder links are handled separately. On Windows only those whose structure ends
                // in a slash get the structure without that slash. For Mac paths every folder link
                // gets the server prefix in front of its structure.
                if (gb_UseMacPath == false)
                {
                    //remove / from last only for windows
                    sSQL = "UPDATE document SET file_unc_path= substring(file_storage_structure,1,(len(file_storage_structure) - 1)) WHERE (right(file_storage_structure,1)='/') AND (is_link =1 AND is_Folder=1);";
                    fp_ByPassError(cnDestination, sSQL);
                }
                else
                {
                    sSQL = "UPDATE document SET file_unc_path=  '\\\\" + gs_ArchiOfficeServer + "' + file_storage_structure WHERE is_link =1 AND is_Folder=1;";
                    fp_ByPassError(cnDestination, sSQL);
                }

                // update file_unc_path for rest of document table which is null coz of file_name
                sSQL = "UPDATE e SET e.file_unc_path =d.file_unc_path  + '" + "\\" + "'+ e.file_name  from document d, document e WHERE d.document_id=e.parent_id and e.file_unc_path is null;";
                // Documents still without a path inherit their parent document's path plus a
                // backslash and their file name. This runs once, so only rows whose parent already
                // had a path are filled, and deeper levels are left to the two fallbacks below.
                fp_ByPassError(cnDestination, sSQL);
                // Folders with a title but no file name get the storage path, the structure and
                // the title. Any row still NULL after that gets the storage path and the structure
                // alone.
                sSQL = "update document set file_unc_path=(select preferences.doc_storage_path_win from preferences)+'" + "\\" + "' + file_storage_structure + title WHERE (file_unc_path is NULL and file_name is NULL) and (is_folder=1 and title is not null);";
                fp_ByPassError(cnDestination, sSQL);
                sSQL = "update document set file_unc_path=(select preferences.doc_storage_path_win from preferences)+'"+"\\"+"' + file_storage_structure  WHERE file_unc_path is NULL and file_name is NULL;";
                fp_ByPassError(cnDestination, sSQL);

                // Final slash conversion for all document paths, so every earlier step may mix
                // separators freely.
                sSQL = "UPDATE document set file_unc_path=replace(file_unc_path,'/','\\');";
                fp_ByPassError(cnDestination, sSQL);



                // Update Successful and Not propsed phase  % of estimate complete..
                sSQL = "UPDATE project_phase SET clc_tasks_percent = ( clc_t_bdgt_hrs_compl_tsks / clc_tasks_budget_hours);";
                // Percentage of task budget hours that belong to completed tasks. A phase where
                // either value is NULL gets NULL.
                fp_ByPassError(cnDestination, sSQL);


                // Each of the two type columns fills the other where it is NULL. After both
                // statements they agree wherever at least one of them was set.
                sSQL = "UPDATE pref_document_template SET PREF_DOCUMENT_TYPE_ID=clc_file_type_id where PREF_DOCUMENT_TYPE_ID IS null;";
                fp_ByPassError(cnDestination, sSQL);
                sSQL = "UPDATE pref_document_template SET clc_file_type_id=PREF_DOCUMENT_TYPE_ID where clc_file_type_id IS null;";
                fp_ByPassError(cnDestination, sSQL);


                // Communications without a system type take it from their communication type row.
                // Rows that already have one keep it.
                sSQL = "UPDATE C Set C.system_type_id=PC.system_type_id FROM communications C INNER JOIN Pref_Communication_Types PC on PC.Communication_type_id=C.communication_type_id  WHERE C.system_type_id is null;";
                fp_ByPassError(cnDestination, sSQL);

                /* fp#2399 */
                sSQL = "UPDATE preferences_locale set contact_name_display_format=replace(replace(contact_name_display_format,'<','{'),'>','}'),user_name_display_format=replace(replace(user_name_display_format,'<','{'),'>','}') ;";
                // Name display formats switch their placeholder brackets from angle to curly.
                // Example: <first> <last> becomes {first} {last}.
                fp_ByPassError(cnDestination, sSQL);

                /* Fp #2200 */

                sSQL = "UPDATE invoice set is_legacy_invoice=1;";
                // Every invoice in the converted database is flagged as legacy, with no condition.
                fp_ByPassError(cnDestination, sSQL);

                 /* Fp #2396 */
                 sSQL = "UPDATE pp SET pp.clc_tasks_percent_estimated = PT.clc_percent_estimate FROM project_phase pp INNER JOIN  ";
                 sSQL += " (SELECT phase_id, ROUND((SUM(CASE WHEN status = 'Completed' THEN ISNULL(budget_hours, 0) ELSE 0 END) + SUM(CASE WHEN status <> 'Completed' THEN ISNULL(budget_hours,0) * ";
                 sSQL += " ISNULL(percent_complete_estimated,0) ELSE 0 END)) / SUM(ISNULL(budget_hours,0)),2) AS clc_percent_estimate FROM project_task GROUP BY phase_id HAVING SUM(budget_hours) > 0) PT ON pp.project_phase_id = PT.phase_id";
                 fp_ByPassError(cnDestination, sSQL);

                // Deletes invoice templates that are not system files, keeping the one titled
                // Invoices.
                sSQL = "DELETE FROM  pref_document_template WHERE is_invoice = 1 AND (is_system_file = 0 OR is_system_file IS NULL) AND file_title <> 'Invoices';";
                fp_ByPassError(cnDestination, sSQL);

                
            }
            catch (System.Exception Excep)
            {
            }
        }

        private void fp_CreateFolderStructure()
        {
           
            // Builds a Templates2012 tree under the storage path, copies template files into it
            // from the Templates folder and records each new location in
            // pref_document_template.file_unc_path. Folder rows create directories. File rows
            // create their folder and copy the file. Every filesystem and SQL failure is swallowed
            // per row, so one bad row does not stop the others.
            try
            {

                string sCurrentPath = "";
                string sSQL = "";
                if (gb_UseMacPath == true)
                    sSQL = "SELECT doc_storage_path_mac FROM preferences;";
                else
                    sSQL = "SELECT doc_storage_path_win FROM preferences;";

                sCurrentPath = fp_GetQueryScalar(cnDestination, sSQL);

                
                // No preferences row, a NULL path or a failed query all give "", and then nothing
                // is created.
                if (sCurrentPath == "")
                    return;

                string sStoragePath = "";
                string pTempPath = "";
                // For Mac paths the base becomes two backslashes, the server name and the Mac
                // path, for example \\srv/Volumes/Docs. Forward slashes in the built file paths
                // are converted further down, only in this Mac case.
                if (gb_UseMacPath == true)
                {
                    sStoragePath = "\\\\" + gs_ArchiOfficeServer + sCurrentPath + "\\Storage";
                    pTempPath = "\\\\" + gs_ArchiOfficeServer + sCurrentPath + "\\Templates 2012\\Storage";
                    sStoragePath = sStoragePath.Replace(@"/", @"\");
                    pTempPath = pTempPath.Replace(@"/", @"\");
                    sCurrentPath = "\\\\" + gs_ArchiOfficeServer + sCurrentPath;
                }
                DataTable dt = null;
                int i;
                sSQL = "SELECT pref_document_template_id,pref_document_type_id,file_path_pc,file_path_mac,file_name,file_title,parent_id FROM pref_document_template;";
                // GetAllRows is true with maxRecords 3000, so at most 3000 template rows are
                // processed.
                dt = gf_GetDataTable(cnDestination, sSQL, 0, 30000, 3000, true);
                string strSRC = "";
                string strFile = "";
                string strTemp = "";
                string strDest = "";
                string strTarget = "";
                i = 0;

                for (i = 0; i < dt.Rows.Count; i++)
                {

                        // For Mac, the Mac path is read without its leading slash, and the PC path
                        // is used when the Mac path is empty. Windows reads the PC path directly.
                        if (gb_UseMacPath == true)
                        {
                            strSRC = dt.Rows[i]["file_path_mac"].ToString();
                            if (strSRC.Length > 0)
                            {
                                if (strSRC.Substring(0, 1) == "/")
                                {
                                    strSRC = strSRC.Substring(1);
                                }
                            }
                            if (strSRC == "")
                                strSRC = dt.Rows[i]["file_path_pc"].ToString();
                        }
                        else
                            strSRC = dt.Rows[i]["file_path_pc"].ToString();

                    strFile = dt.Rows[i]["file_name"].ToString();
                    // Rows whose file name is Invoice Type A or Invoice Type B are skipped
                    // completely and get no directory and no path.
                    if (strFile == "Invoice Type A" || strFile == "Invoice Type B")
                    {
                        
                    }
                    else
                    {
                        // An empty file_name marks a folder row. Its path becomes a directory
                        // under Templates2012, except Invoices, which is neither created nor
                        // updated here.
                        if (strFile == "")
                        {
                            try
                            {

                                if (gb_UseMacPath == false)
                                {
                                    // Windows does not keep a trailing dot on folder names, so the
                                    // path is cut by one character before the directory is
                                    // created.
                                    if (strSRC.EndsWith("."))
                                    {
                                        strSRC = strSRC.Substring(0, strSRC.Length - 1);

                                    }
                                }
                                if (strSRC != "Invoices")
                                {
                                    // CreateDirectory also creates missing parent folders and does
                                    // nothing when the folder already exists. The permissions are
                                    // then applied and the path is recorded with quotes doubled.
                                    strDest = sCurrentPath + @"\Templates2012\" + strSRC;
                                    System.IO.Directory.CreateDirectory(strDest);
                                    DirectoryInfo dInfo = new DirectoryInfo(strDest);
                                    gp_ApplyFolderPermission(dInfo);
                                    sSQL = "UPDATE pref_document_template set file_unc_path='" + strDest.Replace("'", "''") + "' WHERE pref_document_template_id='" + dt.Rows[i]["pref_document_template_id"].ToString() + "'";
                                    fp_ByPassError(cnDestination, sSQL);
                                }
                                   

                               
                            }
                            catch (System.Exception Excep)
                            {
                            }
                        }
                        else
                        {
                            try
                            {
                                // For file rows the stored path includes the title, so removing
                                // the title leaves the folder part. Example: Letters/Cover with
                                // title Cover becomes Letters/. The text Gerneral is then replaced
                                // with General. If the row has a parent, the parent's PC path
                                // replaces this value, so the file lands in its parent folder's
                                // directory.
                                strSRC = strSRC.Replace(dt.Rows[i]["file_title"].ToString(), "");
                                strSRC = strSRC.Replace("Gerneral", "General");
                                string sParent = dt.Rows[i]["parent_id"].ToString();
                                if (sParent != "")
                                {
                                        if (gb_UseMacPath == true)
                                            sSQL = "SELECT file_path_pc FROM pref_document_template WHERE pref_document_template_id='" + sParent + "';";
                                        else
                                            sSQL = "SELECT file_path_pc FROM pref_document_template WHERE pref_document_template_id='" + sParent + "';";
                                    // A parent that cannot be found gives "", and the file then
                                    // goes directly under Templates2012.
                                    sParent = fp_GetQueryScalar(cnDestination, sSQL);
                                    strSRC = sParent;
                                }
                                if (strSRC.Length > 0)
                                {
                                    if (strSRC.Substring(0, 1) == "/")
                                    {
                                        strSRC = strSRC.Substring(1);
                                    }
                                }
                                if (gb_UseMacPath == false)
                                {
                                    if (strSRC.EndsWith("."))
                                    {
                                        strSRC = strSRC.Substring(0, strSRC.Length - 1);
                                    }
                                }

                                // Two file names are mapped to the spellings without the inner
                                // space, matching the file_name values that updateDatFile writes
                                // after this method returns.
                                if (strFile == "4F Sworn Statement.rtf")
                                {
                                    strFile = "4F SwornStatement.rtf";
                                }
                                if (strFile == "4F Lien Wavier.rtf")
                                {
                                    strFile = "4F LienWavier.rtf";
                                }
                                // Example with base \\srv\Docs, folder Letters and file Cover.rtf:
                                // the source is \\srv\Docs\Templates\Cover.rtf, the destination is
                                // \\srv\Docs\Templates2012\Letters\Cover.rtf and the folder is
                                // \\srv\Docs\Templates2012\Letters.
                                strTemp = "" + sCurrentPath + @"\Templates\" + strFile + "";
                                strDest = "" + sCurrentPath + @"\Templates2012\" +  strSRC + @"\" + strFile + "";
                                 strTarget = "" + sCurrentPath + @"\Templates2012\" + strSRC;
                                if (gb_UseMacPath == true)
                                 {
                                    strTemp = strTemp.Replace(@"/", @"\");
                                    strDest = strDest.Replace(@"/", @"\");
                                     strTarget = strTarget.Replace(@"/", @"\");

                                }
                                // An existing folder is not an error. Any failure here, for
                                // example permissions, is swallowed and the copy below is still
                                // attempted.
                                try
                                {
                                    System.IO.Directory.CreateDirectory(strTarget);
                                    DirectoryInfo dInfo = new DirectoryInfo(strTarget);
                                    gp_ApplyFolderPermission(dInfo);
                                }
                                catch (System.Exception Excep)
                                {
                                }

                                // Only names containing a dot are copied. File.Copy does not
                                // overwrite, so an existing destination throws and is ignored.
                                // file_unc_path is set to the destination either way, whether or
                                // not this run copied the file.
                                if (strFile.Contains("."))
                                {
                                    try
                                    {
                                        System.IO.File.Copy(strTemp, strDest);
                                        gp_ApplyFolderFilePermission(strDest);
                                    }
                                    catch (System.Exception Excep)
                                    {

                                    }
                                  
                                    sSQL = "UPDATE pref_document_template set file_unc_path='" + strDest.Replace("'", "''") + "' WHERE pref_document_template_id='" + dt.Rows[i]["pref_document_template_id"].ToString() + "'";
                                    fp_ByPassError(cnDestination, sSQL);


                                }
                            }
                            catch (System.Exception Excep)
                            {
                            }
                        }
                    }
                }
               
                
            }
            catch (System.Exception Excep)
            {
            }
        }
        
        /// <summary>
        /// Copies a directory tree depth first: every subdirectory is created under target and
        /// copied before the files at this level. FileInfo.CopyTo does not overwrite, so an
        /// existing file throws, and the catch at that level skips the rest of that folder while
        /// folders already handled stay copied.
        /// </summary>
        public static void CopyFolder(DirectoryInfo source, DirectoryInfo target)
        {
            try
            {
                
                foreach (DirectoryInfo dir in source.GetDirectories())
                    CopyFolder(dir, target.CreateSubdirectory(dir.Name));
                foreach (FileInfo file in source.GetFiles())
                    file.CopyTo(Path.Combine(target.FullName, file.Name));
            }
            catch (System.Exception Excep)
            {
            }
        }
        /// <summary>
        /// Add records in Home table for each users and each modules
        /// </summary>
        private void fp_InsertHomeRecords()
        {
            // Inserts one home row for every pair of user and home_master row, so 3 users and 8
            // master rows give 24 rows. There is no existence check. fp_AddHomeSettings, which
            // runs later for both sources, inserts only the missing pairs. Both queries read at
            // most 3000 rows. The first failing insert ends the method and earlier inserts stay.
            try
            {
                string strSQL = "";
                DataTable dtHUser = null;
                DataTable dtMaster = null;
                
                OleDbCommand comHomeInsert = null;

                //get users
                strSQL = "SELECT user_id FROM user_table;";
                dtHUser = gf_GetDataTable(cnDestination, strSQL, 0, 30000, 3000, true);
                //get master home data
                strSQL = "SELECT * FROM home_master;";
                dtMaster = gf_GetDataTable(cnDestination, strSQL, 0, 30000, 3000, true);

                int i = 0, j = 0;

                for (i = 0; i < dtHUser.Rows.Count; i++)
                {
                    
                    for (j = 0; j < dtMaster.Rows.Count; j++)
                    {
                        // Each row gets a new GUID as home_id and ol_client_id 1. Quotes in the
                        // form name are doubled.
                        strSQL = "INSERT INTO home(home_id,home_name,ol_client_id,user_id,home_master_id,flag_system) VALUES('";
                        strSQL += Guid.NewGuid().ToString();
                        strSQL += "','";
                        strSQL += dtMaster.Rows[j]["form_name"].ToString().Replace("'", "''");
                        strSQL += "',1,'";
                        strSQL += dtHUser.Rows[i]["user_id"].ToString();
                        strSQL += "','";
                        strSQL += dtMaster.Rows[j]["home_master_id"].ToString();
                        // These four form names get flag_system 0 and every other form gets 1.
                        if (dtMaster.Rows[j]["form_name"].ToString()=="Contacts" || dtMaster.Rows[j]["form_name"].ToString()=="Projects" || dtMaster.Rows[j]["form_name"].ToString()=="Realization" || dtMaster.Rows[j]["form_name"].ToString()=="AccountsRecievable")
                            strSQL += "',0";
                        else
                            strSQL += "',1";
                        strSQL += ");";

                        comHomeInsert = new OleDbCommand(strSQL);
                        comHomeInsert.Connection = cnDestination;
                        comHomeInsert.ExecuteNonQuery();
                    }
                }
                // When no row was inserted, comHomeInsert is still null. This call then throws,
                // and the catch below absorbs it.
                comHomeInsert.Dispose();
                
            }
            catch (System.Exception Excep)
            {
            }
        }
        /// <summary>
        /// Transfer table both dat src and net src
        /// </summary>
        /// <param name="ls_TableName">table name</param>
        /// <param name="nIndex">index</param>
        /// <param name="totalTables">no. of total tables</param>
        /// <returns></returns>
        private bool fnTransferTable(string ls_TableName, int nIndex, int totalTables)
        {
            // Copies one source 1 table into the destination, converting values column by column.
            // It reads the source in pages of up to 50000 rows, builds each destination row
            // against the empty destination schema, and inserts rows one at a time through an
            // OleDbCommandBuilder, so a failing row loses only that row. It returns false when
            // cancel was pressed or on an error outside the per-row handling, which is logged and
            // shown. Otherwise it returns true, even when some rows failed.
            string ls_SQL;
            DataTable dt, dt_New;
            OleDbDataAdapter objAdapter1;
            OleDbCommandBuilder objCommandBuilder1;
            string sDestTable;
            bool isPrimaryKey = false;
            long numOut;
            
            
            try
            {
                ls_SQL = "SELECT * FROM [" + ls_TableName + "];";
                #region Columns constraint
                // project_member and document are read with explicit column lists instead of *, so
                // only the listed columns reach the new row, and any other destination columns
                // keep their defaults.
                if (ls_TableName == "project_member")
                {
                    //because we do not require member_role in member table
                    ls_SQL = "SELECT [project_member_id],[project_team_id],[role_id],[ol_client_id],[shuffle],[sort_order],[bill_rate],[flag_active],[flag_approve_slips]";
                    ls_SQL += ",[flag_use_for_proposal],[user_bio],[user_id],[project_id],[clc_total_amount_time],[clc_total_hours_time] ,[clc_total_amount_expense]";
                    ls_SQL += " ,[clc_total_hours_expense] ,[create_date],[modify_date],[created_by_id],[modified_by_id],[member_role],[qblinkid] FROM [project_member];";
                }
                if (ls_TableName == "document")
                {
                    ls_SQL = "SELECT [document_id],[create_date],[modify_date],[document_date],[pref_document_type_id],[pref_document_template_id],[description],[title],";
                    ls_SQL += "[record_type],[parent_id],[sort_order],[ol_client_id],[sequence_nr],[last_viewed_by_id],[source],[proposal_use_flag],[last_viewed_date],";
                    ls_SQL += "[default_contact_id],[clc_file_type_id],[clc_file_type],[created_by_id],[zip_password],[modified_by_id],[clc_project_number],[clc_project_name],";
                    ls_SQL += "[clc_contact_name],[clc_project_id],[clc_file_ext],[clc_file_size],[clc_project_name_full],[shuffle],[document_status],[doc_path],[is_folder],";
                    ls_SQL += "[is_link],[create_key],[file_name],[is_email],[use_v9filepath],[is_attachment],[clc_project_folder],[lock_status],[file_storage_structure],";
                    ls_SQL += "[flag_use],[temp_internal] FROM document";
                }
                #endregion
                dt = null;
                dt_New = new DataTable();
                objAdapter1 = null;
                objCommandBuilder1 = null;
                
                // Only these two source names differ from their destination tables. Every other
                // table is written under its own name.
                if ((ls_TableName == "transaction") || (ls_TableName == "user"))
                {
                    sDestTable = ls_TableName + "_table";
                }
                else
                {
                    sDestTable = ls_TableName;
                }

                Errfile.WriteLine("Start Converting Table : " + ls_TableName);
                

                // WHERE 1=2 returns no rows, so dt_New gets only the destination schema. The
                // command builder derives the INSERT from this SELECT, which is why new rows must
                // be added to dt_New.
                objAdapter1 = new OleDbDataAdapter("SELECT * FROM [" + sDestTable + "] WHERE 1=2;", cnDestination);
                objAdapter1.Fill(dt_New);
                objCommandBuilder1 = new OleDbCommandBuilder(objAdapter1);
                // For Primary key update constraint
                isPrimaryKey = false;
                objCommandBuilder1.ConflictOption = ConflictOption.OverwriteChanges;
                // To find total records from source
                string sSQLCount = "SELECT COUNT(*) FROM [" + ls_TableName + "] ;";
                OleDbCommand objCount = new OleDbCommand(sSQLCount, this.cnSource);
                if (objCount.Connection.State == ConnectionState.Closed)
                {
                    objCount.Connection.Open();
                }
                // The row count sets both the number of pages and the progress maximum.
                double totalSource = Convert.ToDouble(objCount.ExecuteScalar());

                
                // Block of total records to be converted.
                int limit;
                // Pages hold 50000 rows, or the whole table when it is smaller. An empty table
                // gives limit 0, and the page loop then does not run at all.
                if (totalSource > 50000)
                    limit = 50000;
                else
                    limit = (int)totalSource;
                int iCumulativeRecCnt = 0;
                short pCurrentPage = 0;
                int cnt = 0;
                 // Transfer the Tables with blocks of max 50000 records
                for (cnt = 0; cnt < totalSource; cnt += limit)
                {
                    
                    // Reads with GetAllRows false, so the adapter skips pCurrentPage × limit rows
                    // and returns up to limit. Example: 120000 rows give pages 0, 1 and 2 starting
                    // at rows 0, 50000 and 100000, and the last page returns 20000 rows.
                    dt = gf_GetDataTable(this.cnSource, ls_SQL, pCurrentPage, limit, 500000, false);
                    objProgress.progRecords.Maximum = (int)totalSource;


                    foreach (DataRow row in dt.Rows)
                    {
                        iCumulativeRecCnt++;
                        // A fresh destination row for each source row. Any column not assigned
                        // below keeps the destination default or DBNull.
                        DataRow drNew = dt_New.NewRow();

                        foreach (DataColumn col in dt.Columns)
                        {
                            try
                            {
                                #region Check for Date Error
                                // SQL Server's datetime type cannot hold dates before the year
                                // 1753, so such values become NULL and the column's other
                                // conversions are skipped.
                                if (col.DataType.FullName == "System.DateTime")
                                {
                                    if (row[col].ToString().Trim() != "")
                                    {
                                        if (Convert.ToDateTime(row[col]) < new DateTime(1753, 01, 01))
                                        {
                                            drNew[col.ColumnName] = DBNull.Value;
                                           

                                            continue;
                                        }
                                    }
                                }
                                #endregion
                                #region Convert Guids to number to handle in A2013
                                // A submitted_by column that is a GUID on the destination is
                                // converted from its numeric text by gf_NumbertoGUID, and text
                                // that is not a long becomes Guid.Empty. Example: 42 becomes
                                // {0000002A-0000-0000-0000-000000000000}.
                                if ((dt_New.Columns[col.ColumnName].DataType.FullName == "System.Guid") && (col.ColumnName == "submitted_by"))
                                {
                                    //handle only submit by
                                    try
                                    {
                                        if (long.TryParse(row[col].ToString(), out numOut))
                                        {
                                            drNew[col.ColumnName] = gf_NumbertoGUID(long.Parse(row[col].ToString()));
                                        }
                                        else
                                        {
                                            drNew[col.ColumnName] = Guid.Empty;
                                        }
                                    }
                                    catch (Exception Excep)
                                    {
                                        drNew[col.ColumnName] = Guid.Empty;
                                    }
                              
                                    continue;
                                }
                                #endregion
                                #region Save actual transaction no in tansaction no
                                // The numeric transaction id is kept in trans_no as well,
                                // because trans_id itself becomes a GUID below.
                                if ((sDestTable == "transaction_table") && (col.ColumnName == "trans_id"))
                                {
                                    // int.Parse throws on text that is not an integer or is out of
                                    // int range. The per-column catch then shows a message and
                                    // skips the GUID conversion of trans_id below.
                                    if (!String.IsNullOrEmpty(row[col].ToString()))
                                    {
                                        drNew["trans_no"] = int.Parse(row[col].ToString());
                                    }
                                } 
                                #endregion
                                #region For Invoice Number
                                // A GUID destination column fed from a non-string source column
                                // goes through the number-to-GUID rules below. payment_terms is
                                // included even when it is a string.
                                if ((dt_New.Columns[col.ColumnName].DataType.FullName == "System.Guid") && ((col.DataType.FullName != "System.String") || (col.ColumnName == "payment_terms")))
                                {
                                    
                                    if ((col.ColumnName == "payment_terms") && (sDestTable == "invoice"))
                                    {
                                        // For invoice.payment_terms the text before the first dot
                                        // is parsed, so 30.00 gives 30 and
                                        // {0000001E-0000-0000-0000-000000000000}. Empty text
                                        // leaves the column unset. payment_terms in other tables
                                        // falls through to the general rules below.
                                        string sNumber = row[col].ToString().Split(".".ToCharArray())[0];
                                        if (sNumber != "")
                                        {
                                            sNumber = int.Parse(sNumber).ToString();
                                            drNew[col.ColumnName] = gf_NumbertoGUID(long.Parse(sNumber));
                                        }

                                         continue;
                                    }
                                #endregion

                                #region Handling primary key
                                    // A zero or negative value in the destination's primary key
                                    // column sets isPrimaryKey. If the insert of this row then
                                    // fails, the error is logged but no message box is shown.
                                    if ((row[col].ToString().Trim() != "") && (long.Parse(row[col].ToString()) <= 0))
                                    {
                                        long nOldKey;
                                        nOldKey = (int)row[col];
                                        string sPrimarykey = GetprimaryKey(sDestTable, cnDestination);
                                        if (col.Caption == sPrimarykey)
                                        {
                                            isPrimaryKey = true;
                                        }
                                    }
                                    // Positive values map to GUIDs. Zero maps to
                                    // {00000000-0000-0000-0000-000000000000} only for the listed
                                    // tables. Negative values, and zero in other tables, leave the
                                    // column unset. Non-numeric text makes long.Parse throw, and
                                    // the per-column catch reports it.
                                    if ((row[col].ToString().Trim() != "") && (long.Parse(row[col].ToString()) > 0))
                                    {
                                        drNew[col.ColumnName] = gf_NumbertoGUID(long.Parse(row[col].ToString()));
                                    }
                                    else
                                    {
                                        if ((row[col].ToString().Trim() != "") && (long.Parse(row[col].ToString()) >= 0) && (ls_TableName == "tmp_user_document_project_folder_filtered"
                                            || ls_TableName == "tmp_user_document_project_folder_tree" ||
                                            ls_TableName == "invoice_lineitems" || ls_TableName == "temp_user_document_project_folder_filtered"
                                            || ls_TableName == "temp_user_document_project_folder_tree" || ls_TableName == "project_custom_field"))
                                            drNew[col.ColumnName] = gf_NumbertoGUID(long.Parse(row[col].ToString()));
                                    }
                                #endregion
                                }
                                else
                                {

                                    #region copy picture from MS Access .Mdb to MS SQL
                                    // Binary columns are copied only for the table
                                    // ol_client. For every other table the column is skipped and
                                    // keeps its default.
                                    if (col.DataType.FullName == "System.Byte[]")
                                    {
                                        // Binary columns are copied only for ol_client. For every
                                        // other table the continue leaves the column unset.
                                        if (ls_TableName == "ol_client")
                                        {
                                            drNew[col.ColumnName] = row[col];
                                        }
                                        else
                                        {
                                            continue;
                                        }
                                    }
                                    #endregion
                                    #region handled infinit and not a number infinity error
                                    // Infinity and NaN text (NaN in any case) are skipped because
                                    // SQL Server float columns cannot store them. An empty decimal
                                    // is skipped too, so it stays NULL instead of being written as
                                    // empty text.
                                    if (row[col].ToString() == "Infinity" || row[col].ToString().ToUpper() == "NAN")
                                        continue;

                                    if (col.DataType.FullName == "System.Decimal" && row[col].ToString().Trim() == "")
                                        continue;
                                    #endregion
                                    else
                                    {
                                        #region check box for emoji
                                        // In contact.clc_flag_billing, references to four images
                                        // are replaced with colour words, for example the green
                                        // flag image becomes green. A value that matches none of
                                        // them is never assigned and stays unset.
                                        if ((ls_TableName == "contact") && (col.Caption == "clc_flag_billing" ))
                                        {
                                            if (row[col].ToString().Contains("media://" + "/checkbox_checked.gif"))
                                                drNew[col.ColumnName] = row[col].ToString().Replace("media://" + "/checkbox_checked.gif", "yellow");
                                            if (row[col].ToString().Contains("media://" + "/checkbox_unchecked.gif"))
                                                drNew[col.ColumnName] = row[col].ToString().Replace("media://" + "/checkbox_unchecked.gif", "white");
                                            if (row[col].ToString().Contains("media://" + "/bill_flag_red.gif"))
                                                drNew[col.ColumnName] = row[col].ToString().Replace("media://" + "/bill_flag_red.gif", "red");
                                            if (row[col].ToString().Contains("media://" + "/bill_flag_green.gif"))
                                                drNew[col.ColumnName] = row[col].ToString().Replace("media://" + "/bill_flag_green.gif", "green");
                                        }
                                        else
                                        {
                                            if ((ls_TableName == "time_expense") && ((col.Caption == "completion_image") || (col.Caption == "clc_completion_image")))
                                                drNew[col.ColumnName] = row[col].ToString().Replace("media://" + "/", "../AO_Images/");
                                            else
                                                drNew[col.ColumnName] = row[col];
                                        }
                                        #endregion
                                    }

                                }
                            }
                            catch (Exception Excep)
                            {
                                 // A conversion failure shows a message box and moves on to the
                                 // next column. The row is still inserted with that column unset.
                                 MessageBox.Show(Excep.Message);
                            }
                        }
                        // Update record in destination
                        try
                        {
                            // Adds, inserts and accepts one row at a time, so dt_New never holds
                            // more than one pending row and each row commits on its own.
                            dt_New.Rows.Add(drNew);
                            objAdapter1.Update(dt_New);
                            dt_New.AcceptChanges();
                        }
                        catch (Exception Excep)
                        {
                            // Failed inserts into invoice_lineitems and pref_document_type are
                            // dropped without a log line. For other tables the error is logged,
                            // and it is also shown unless isPrimaryKey was set. RejectChanges
                            // removes the failed row so the next insert starts clean.
                            if ((ls_TableName != "invoice_lineitems") && (ls_TableName != "pref_document_type"))
                            {
                                if (!isPrimaryKey)
                                    MessageBox.Show(Excep.Message);
                                Errfile.WriteLine("Error occured : " + Excep.Message);
                            }
                            dt_New.RejectChanges();
                            isPrimaryKey = false;
                        }


                        // Cancel is checked after every row. When it is set, the copy stops here
                        // with false and StartConversion ends the run, leaving the rows already
                        // inserted in place.
                        try
                        {
                            // Cancel button to be changed
                            if (gb_cancelpressed)
                            {
                               
                                return false;
                            }
                            objProgress.lblTableName.Text = "Upgrading Table " + ls_TableName + " (" + nIndex.ToString() + " of " + totalTables.ToString() + ")";
                            objProgress.txtProg.Text = iCumulativeRecCnt.ToString() + "/" + totalSource;
                            objProgress.progTables.Value = nIndex;
                            objProgress.progRecords.Value = iCumulativeRecCnt;
                            Application.DoEvents();
                        }
                        catch (Exception Excep)
                        {
                            MessageBox.Show(Excep.StackTrace + "\n\r" + Excep.Message);
                            Errfile.WriteLine("Error occured : " + Excep.Message);
                        }

                    }
                    pCurrentPage++;
                }
                
                // Resets the record bar for the next table. The success line is written even when
                // some rows failed to insert.
                objProgress.progRecords.Value = 0;
                Errfile.WriteLine("Sucessfully Converted Table : " + ls_TableName);
                return true;

            } // end of try 
            catch (System.Exception Excep)
            {
                Errfile.WriteLine("Error occured : " + Excep.Message);
                MessageBox.Show(Excep.Message + "\n\r" + Excep.StackTrace);
                return false;
            }

        }
        /// <summary>
        /// Transfer tables for SQL server source
        /// </summary>
        /// <param name="ls_TableName"></param>
        /// <param name="nIndex"></param>
        /// <param name="totalTables"></param>
        /// <returns></returns>
        private bool fnTransferTableNET(string ls_TableName, int nIndex, int totalTables)
        {
            // Same paging and one-row-at-a-time insert as fnTransferTable, but for the SQL Server
            // source, whose tables already match the destination. Values are copied unchanged,
            // except that dates before the year 1753 become NULL and a non-GUID submitted_by
            // becomes a GUID. Return values and error handling are the same as in fnTransferTable.
            string ls_SQL;
            DataTable dt, dt_New;
            OleDbDataAdapter objAdapter1;
            OleDbCommandBuilder objCommandBuilder1;
            string sDestTable;
            bool isPrimaryKey = false;
            long numOut;


            try
            {
                ls_SQL = "SELECT * FROM [" + ls_TableName + "]";
                // Only reports with isCustom 1 or 3 are copied. The row count still covers the
                // whole report table, so the number of pages can be higher than the filtered rows
                // need, and the later pages come back short or empty.
                if (ls_TableName == "report")
                {
                    ls_SQL += " WHERE isCustom = 1 OR isCustom = 3;";
                }
                dt = null;
                dt_New = new DataTable();
                objAdapter1 = null;
                objCommandBuilder1 = null;

                sDestTable = ls_TableName;

                Errfile.WriteLine("Start Converting Table : " + ls_TableName);
               

                objAdapter1 = new OleDbDataAdapter("SELECT * FROM [" + sDestTable + "] WHERE 1=2;", cnDestination);
                objAdapter1.Fill(dt_New);
                objCommandBuilder1 = new OleDbCommandBuilder(objAdapter1);
                // For Primary key update constraint
                isPrimaryKey = false;
                objCommandBuilder1.ConflictOption = ConflictOption.OverwriteChanges;
                // To find total records from source
                string sSQLCount = "SELECT COUNT(*) FROM [" + ls_TableName + "] ;";
                OleDbCommand objCount = new OleDbCommand(sSQLCount, this.cnSource);
                if (objCount.Connection.State == ConnectionState.Closed)
                {
                    objCount.Connection.Open();
                }
                double totalSource = Convert.ToDouble(objCount.ExecuteScalar());

                
                // Block of total records to be converted.
                int limit;
                if (totalSource > 50000)
                    limit = 50000;
                else
                    limit = (int)totalSource;
                int iCumulativeRecCnt = 0;
                short pCurrentPage = 0;
                int cnt = 0;

                // Transfer the Tables with blocks of max 50000 records
                for (cnt = 0; cnt < totalSource; cnt += limit)
                {

                    dt = gf_GetDataTable(this.cnSource, ls_SQL, pCurrentPage, limit, 500000, false);
                    objProgress.progRecords.Maximum = (int)totalSource;


                    foreach (DataRow row in dt.Rows)
                    {
                        iCumulativeRecCnt++;
                        DataRow drNew = dt_New.NewRow();

                        foreach (DataColumn col in dt.Columns)
                        {
                            try
                            {
                                #region Check for Date Error
                                if (col.DataType.FullName == "System.DateTime")
                                {
                                    if (row[col].ToString().Trim() != "")
                                    {
                                        if (Convert.ToDateTime(row[col]) < new DateTime(1753, 01, 01))
                                        {
                                            drNew[col.ColumnName] = DBNull.Value;


                                            continue;
                                        }
                                    }
                                }
                                #endregion
                                #region Convert Guids to number to handle in A2013
                                // The conversion runs only when the destination column is a GUID
                                // and the source column is not. Example: numeric 42 becomes
                                // {0000002A-0000-0000-0000-000000000000}, and non-numeric text
                                // becomes Guid.Empty.
                                if ((dt_New.Columns[col.ColumnName].DataType.FullName == "System.Guid" && dt.Columns[col.ColumnName].DataType.FullName != "System.Guid") && ( (col.ColumnName == "submitted_by" )))
                                {
                                    //handle only submit by
                                    try
                                    {
                                        if (long.TryParse(row[col].ToString(), out numOut))
                                        {
                                            drNew[col.ColumnName] = gf_NumbertoGUID(long.Parse(row[col].ToString()));
                                        }
                                        else
                                        {
                                            drNew[col.ColumnName] = Guid.Empty;
                                        }
                                    }
                                    catch (Exception Excep)
                                    {
                                        drNew[col.ColumnName] = Guid.Empty;
                                    }

                                    continue;
                                }
                                #endregion
                                else
                                {
                                    // Every other column is copied as is, so source and
                                    // destination types must already agree. A type mismatch throws
                                    // into the per-column catch and leaves that column unset.
                                    drNew[col.ColumnName] = row[col];
                                }
                               
                            }
                            catch (Exception Excep)
                            {
                                MessageBox.Show(Excep.Message);
                            }
                        }
                        // Update record in destination
                        try
                        {
                            dt_New.Rows.Add(drNew);
                            objAdapter1.Update(dt_New);
                            dt_New.AcceptChanges();
                        }
                        catch (Exception Excep)
                        {
                            if ((ls_TableName != "invoice_lineitems") && (ls_TableName != "pref_document_type"))
                            {
                                if (!isPrimaryKey)
                                    MessageBox.Show(Excep.Message);
                                Errfile.WriteLine("Error occured : " + Excep.Message);
                            }
                            dt_New.RejectChanges();
                            isPrimaryKey = false;
                        }


                        try
                        {
                            // Cancel button to be changed
                            if (gb_cancelpressed)
                            {

                                return false;
                            }
                            objProgress.lblTableName.Text = "Upgrading Table " + ls_TableName + " (" + nIndex.ToString() + " of " + totalTables.ToString() + ")";
                            objProgress.txtProg.Text = iCumulativeRecCnt.ToString() + "/" + totalSource;
                            objProgress.progTables.Value = nIndex;
                            objProgress.progRecords.Value = iCumulativeRecCnt;
                            Application.DoEvents();
                        }
                        catch (Exception Excep)
                        {
                            MessageBox.Show(Excep.StackTrace + "\n\r" + Excep.Message);
                            Errfile.WriteLine("Error occured : " + Excep.Message);
                        }

                    }
                    pCurrentPage++;
                }

                objProgress.progRecords.Value = 0;
                Errfile.WriteLine("Sucessfully Converted Table : " + ls_TableName);
                return true;

            } // end of try 
            catch (System.Exception Excep)
            {
                Errfile.WriteLine("Error occured : " + Excep.Message);
                MessageBox.Show(Excep.Message + "\n\r" + Excep.StackTrace);
                return false;
            }

        }
        /// <summary>
        /// Get PK of given table
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="cnDestination"></param>
        /// <returns></returns>
        public string GetprimaryKey(string tableName, OleDbConnection cnDestination)
        {
            // Runs the sp_pkeys system procedure for the table and returns the fourth result
            // column, COLUMN_NAME. With a composite key the last row read wins. A table without a
            // key returns "".
            string pk = "";
            using (OleDbCommand cmd = new OleDbCommand("sp_pkeys", cnDestination))
            {
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.Parameters.AddWithValue("@table_name", SqlDbType.NVarChar).Value = tableName;
                OleDbDataReader dr = cmd.ExecuteReader();
                
                while (dr.Read())
                {
                    pk = dr[3].ToString();
                }
                dr.Close();
            }
            return pk;
        }
        /// <summary>
        /// Return GUID structure as string
        /// </summary>
        /// <param name="lNumber"></param>
        /// <returns></returns>
        public string gf_NumbertoGUID(long lNumber)
        {
            // Formats the number as uppercase hex, pads it to eight digits and puts it in the
            // first group of an otherwise zero GUID in braces. Example: 255 gives FF and then
            // {000000FF-0000-0000-0000-000000000000}. Values above 0xFFFFFFFF, or negative values,
            // give more than eight digits, and Remove then throws.
            string aguid = "-0000-0000-0000-000000000000}";
            string phexa = lNumber.ToString("X");
            phexa = "00000000".Remove(0, phexa.Length) + phexa;
            return "{" + phexa + aguid;
        }


        /// <summary>
        /// Return a datatable using SQL string,offset,limit
        /// </summary>
        /// <param name="SQL"></param>
        /// <param name="pCurrentPage"></param>
        /// <param name="pPageSize"></param>
        /// <param name="maxRecords"></param>
        /// <param name="GetAllRows"></param>
        /// <returns></returns>
        public DataTable gf_GetDataTable(OleDbConnection pcnGlobal, string SQL, short pCurrentPage, int pPageSize, int maxRecords, bool GetAllRows)
        {
            // Fills a table named TC either from row 0 up to maxRecords (GetAllRows true) or by
            // skipping pCurrentPage × pPageSize rows and taking up to pPageSize (false). The skip
            // happens in the adapter, so every page runs the full query from the start and
            // discards the skipped rows. Any exception returns null.
            OleDbDataAdapter objDA1 = new OleDbDataAdapter(SQL, pcnGlobal);
            DataSet ds = new DataSet();
            DataTable dt = new DataTable();
            int begin = 0;
            begin = pCurrentPage * pPageSize;


            try
            {
                // Callers that pass true use maxRecords 3000 in this class, which caps those reads
                // at 3000 rows.
                if (GetAllRows)
                {
                    objDA1.Fill(ds, 0, maxRecords, "TC");
                    dt = ds.Tables["TC"];
                    return dt;
                }
                else
                {

                    objDA1.Fill(ds, begin, pPageSize, "TC");
                    dt = ds.Tables["TC"];
                    return dt;
                }

            }
            catch (Exception Excep)
            {
                return null;
            }
            finally
            {
                dt.Dispose();
                ds.Dispose();
                objDA1.Dispose();
            }
        }

        /// <summary>
        /// Return UNC Path of given path
        /// </summary>
        /// <param name="sFilePath"></param>
        /// <returns></returns>
        public static string GetUniversalName(string sFilePath)
        {
            try
            {
                // Empty paths, and paths whose colon sits after index 1, come back unchanged.
                // C:\Docs has its colon at index 1, so it goes on to the lookup.
                if (sFilePath == string.Empty || sFilePath.IndexOf(":") > 1)
                    return sFilePath;
                // Paths starting with a backslash are returned as Uri.ToString gives them. If Uri
                // cannot parse the text, the catch returns it unchanged.
                if (sFilePath.StartsWith(@"\"))
                {
                    return new Uri(sFilePath).ToString();
                }
                // Get the Network Name of the File.  In this example, sFilePath = "N:SDHTMLJavaScript.pdf"
                ManagementObjectSearcher oMOS = new ManagementObjectSearcher("SELECT RemoteName FROM win32_NetworkConnection WHERE LocalName = '" + sFilePath.Substring(0, 2) + "'");
                // Looks up the mapped network drive whose LocalName is the first two characters,
                // and replaces them with its RemoteName. Example: N:\Docs mapped to \\srv\share
                // gives \\srv\share\Docs. A local drive has no match, and the path comes back
                // unchanged.
                foreach (ManagementObject oManObj in oMOS.Get())
                {
                    string sRemoteName;
                    sRemoteName = oManObj["RemoteName"] as string;
                    sRemoteName += sFilePath.Substring(2);
                    return sRemoteName;
                }
            }
            catch (Exception Excep)
            {
                return sFilePath;
            }
            return sFilePath;
        }
        /// <summary>
        /// Delete Shared Folder
        /// </summary>
        /// <param name="shareName"></param>
        /// <returns></returns>
        private static int DeleteShare(string shareName)
        {
            // Deletes the WMI share of that name and returns the method's ReturnValue. Any
            // exception returns 0.
            try
            {
                using (ManagementObject mo = new ManagementObject("root\\cimv2",
                                                  "Win32_Share.Name='" + shareName + "'",
                                                  null))
                {
                    ManagementBaseObject outParam = mo.InvokeMethod("delete", null, null);
                    return (int)(UInt32)outParam.Properties["ReturnValue"].Value;
                }
            }
            catch (Exception Excep)
            {
                return 0;
            }
        }
        /// <summary>
        /// Share the folder in Network
        /// </summary>
        /// <param name="pFolderPath"></param>
        /// <param name="pShareName"></param>
        /// <param name="pDescription"></param>
        /// <returns></returns>
        private static int ff_ShareFolder(string pFolderPath, string pShareName, string pDescription)
        {
            // Creates a share named pShareName on the folder through Win32_Share.Create. A nonzero
            // return code gives 0. On success it sets share access for Authenticated Users and the
            // folder permissions, then returns 1. Any exception gives 0.
            try
            {
                // share the folder
                ManagementClass oMC = new ManagementClass("Win32_Share");

                // lets set the properties
                ManagementBaseObject inParam = oMC.GetMethodParameters("Create");
                inParam["Description"] = pDescription;
                inParam["Name"] = pShareName;
                inParam["Path"] = pFolderPath;
                inParam["Type"] = 0;

                // leave these at the default
                inParam["MaximumAllowed"] = null;
                inParam["Password"] = null;
                inParam["Access"] = null;

                // execute the method
                ManagementBaseObject outParams = oMC.InvokeMethod("Create", inParam, null);

                // Both the access and the folder permission steps are skipped when Create reports
                // failure, for example when the share name is already in use.
                if ((UInt32)outParams.Properties["ReturnValue"].Value != 0)
                {
                    return 0;
                }
                fp_SetSharedFolderPermissions(pShareName, pDescription, "Authenticated Users");
                // apply folder permissions
                DirectoryInfo dInfo = new DirectoryInfo(pFolderPath);
                gp_ApplyFolderPermission(dInfo);
                return 1;
            }
            catch (Exception Excep)
            {
                return 0;
            }

        }
        /// <summary>
        /// set permission for network to access
        /// </summary>
        /// <param name="pShareName"></param>
        /// <param name="pDescription"></param>
        /// <param name="pSharePermissionName"></param>
        /// <returns></returns>
        public static string fp_SetSharedFolderPermissions(string pShareName, string pDescription, string pSharePermissionName)
        {
            // Translates the account name to a SID, wraps it in a Win32_Trustee and a Win32_Ace
            // that allows access with object and container inheritance, puts that single ACE in a
            // descriptor's DACL and applies it with SetShareInfo. The share's access list then
            // holds only this entry. It returns "1" on success and "0" on any exception, such as
            // an account name that cannot be translated.
            try
            {
                ManagementClass sharemc = new ManagementClass("Win32_Share");
                // get an identifier to the trustee using the WMI Win32_sid class
                NTAccount nt = new NTAccount(pSharePermissionName);
                SecurityIdentifier sid = (SecurityIdentifier)
                  nt.Translate(typeof(SecurityIdentifier));
                Byte[] binsid;
                binsid = new Byte[sid.BinaryLength];
                sid.GetBinaryForm(binsid, 0);

                // create a trustee
                ManagementObject trustee =
                  new ManagementClass(new ManagementPath("Win32_Trustee"), null);
                trustee["Name"] = pSharePermissionName;
                trustee["SID"] = binsid;

                // create an ACE applying the user permissions to the trustee
                ManagementObject ace =
                  new ManagementClass(new ManagementPath("Win32_Ace"), null);
                ace["AccessMask"] = 1245631;  // Applies to CHANGE (read, write, delete)
                ace["AceFlags"] = AceFlags.ObjectInherit | AceFlags.ContainerInherit;
                ace["AceType"] = AceType.AccessAllowed;
                ace["Trustee"] = trustee;

                // create a security descriptor adding the ACE
                ManagementObject secDescriptor =
                  new ManagementClass(new ManagementPath("Win32_SecurityDescriptor"),
                  null);

                secDescriptor["ControlFlags"] = 4;
                secDescriptor["DACL"] = new object[] { ace };

                // set the permissions on the share using a Set operation
                ManagementObject share =
                  new ManagementObject
                    (sharemc.Path + ".Name='" + pShareName + "'");

                share.InvokeMethod("SetShareInfo",
                  new object[] { Int32.MaxValue, pDescription, secDescriptor });
                return "1";
            }
            catch (Exception Excep)
            {

                return "0";
            }


        }
        /// <summary>
        /// Convert Local file Paths to UNC Path
        /// </summary>
        /// <param name="sharedFolderpath"></param>
        public static string ConvertLocalFilePathsToUNCPath(string sharedFolderpath)
        {
            // Recreates the AO2012_Docs share on the folder and returns the IP-based UNC path. The
            // old share of that name is deleted first so that Create can reuse the name for this
            // folder. If sharing fails, the lookup finds no share on the path and the local path
            // comes back.
            try
            {
                DeleteShare("AO2012_Docs");
                ff_ShareFolder(sharedFolderpath, "AO2012_Docs", "");
                // When no share for the folder is found, or on an exception, the lookup returns
                // the local path unchanged.
                return ConvertLocalFolderPathToIPBasedUNCPath(sharedFolderpath);
            }
            catch (Exception Excep)
            {
                return sharedFolderpath;
            }
        }
        /// <summary>
        /// Return UNC path
        /// </summary>
        /// <param name="localFolderName"></param>
        /// <returns></returns>
        public static string ConvertLocalFolderPathToIPBasedUNCPath(string localFolderName)
        {
            // Asks WMI for shares whose path equals the folder. The first match gives two
            // backslashes, the first IPv4 address, a backslash and the share name. Example:
            // D:\Docs shared as AO2012_Docs gives \\<ip>\AO2012_Docs. No match, or any error
            // (including no IPv4 address), returns the folder unchanged.
            try
            {
                string sRemoteName = string.Empty;
                // Backslashes are doubled and single quotes escaped because WQL string literals
                // treat the backslash as an escape character.
                ManagementObjectSearcher oMOS = new ManagementObjectSearcher("SELECT Name FROM Win32_share WHERE path ='" + @localFolderName.Replace(@"\", @"\\").Replace("'", @"\'") + "'");
                ManagementObjectCollection oMOC = oMOS.Get();
                if (oMOC.Count != 0)
                {
                    foreach (ManagementObject oManObj in oMOC)
                    {
                        string ip = ReturnMachineIP().ToString();
                        sRemoteName = oManObj["Name"] as string;
                        sRemoteName = @"\\" + ip + @"\" + sRemoteName;
                        return sRemoteName;
                    }
                }
                return localFolderName;
            }
            catch (Exception Excep)
            {
                return localFolderName;
            }
        }
        /// <summary>
        /// Returns Ip Address
        /// </summary>
        /// <returns></returns>
        private static IPAddress ReturnMachineIP()
        {


            // Returns the first IPv4 address the host name resolves to, in the order DNS lists
            // them, and skips IPv6 entries. With no IPv4 address it throws ApplicationException,
            // which ConvertLocalFolderPathToIPBasedUNCPath catches.
            string strHostName = System.Net.Dns.GetHostName();
            IPHostEntry ipEntry = System.Net.Dns.GetHostEntry(strHostName);
            IPAddress[] addr = ipEntry.AddressList;
            IPAddress retIP = null;
            foreach (IPAddress ip in addr)
            {
                if (ip.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                {

                    retIP = ip;
                    break;
                }
            }

            if (retIP == null)
            {
                throw new ApplicationException("You have no IP of Version 4.Server can not run witout it");
            }


            return retIP;
        }
        /// <summary>
        /// Grant full control on a folder to the web and service accounts
        /// </summary>
        /// <param name="pdInfo">File folder name</param>
        public static void gp_ApplyFolderPermission(DirectoryInfo pdInfo)
        {
            //get the current DirectorySecurity object
            DirectorySecurity dSecurity = pdInfo.GetAccessControl();

            //add the FileSystemAccessRule to the security settings
            try
            {
                // Grants full control on the folder to four accounts: the local ASPNET account,
                // NETWORK SERVICE, IUSR and IIS_IUSRS. Each account gets a rule for the folder
                // itself and a second rule for inheritance. Each account is tried in its own try
                // block with errors ignored, and the shared DirectorySecurity collects the rules
                // and is written again after each block. GetAccessControl sits outside these
                // blocks, so its exceptions reach the caller.
                dSecurity.AddAccessRule(new FileSystemAccessRule(Environment.MachineName
                    + "\\ASPNET", FileSystemRights.FullControl, AccessControlType.Allow));
                dSecurity.AddAccessRule(new FileSystemAccessRule(Environment.MachineName
                    + "\\ASPNET", FileSystemRights.FullControl, InheritanceFlags.ContainerInherit
                    | InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow));
                pdInfo.SetAccessControl(dSecurity);
            }
            catch (Exception Excep)
            { }
            try
            {
                dSecurity.AddAccessRule(new FileSystemAccessRule("NETWORK SERVICE"
                    , FileSystemRights.FullControl, AccessControlType.Allow));
                dSecurity.AddAccessRule(new FileSystemAccessRule("NETWORK SERVICE"
                    , FileSystemRights.FullControl, InheritanceFlags.ContainerInherit
                    | InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow));
                //set the new access settings
                pdInfo.SetAccessControl(dSecurity);
            }
            catch (Exception Excep)
            { }
            try
            {
                dSecurity.AddAccessRule(new FileSystemAccessRule("IUSR"
                    , FileSystemRights.FullControl, AccessControlType.Allow));
                dSecurity.AddAccessRule(new FileSystemAccessRule("IUSR"
                    , FileSystemRights.FullControl, InheritanceFlags.ContainerInherit
                    | InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow));
                //set the new access settings
                pdInfo.SetAccessControl(dSecurity);
            }
            catch (Exception Excep)
            { }
            try
            {
                dSecurity.AddAccessRule(new FileSystemAccessRule("IIS_IUSRS"
                    , FileSystemRights.FullControl, AccessControlType.Allow));
                dSecurity.AddAccessRule(new FileSystemAccessRule("IIS_IUSRS"
                    , FileSystemRights.FullControl, InheritanceFlags.None, PropagationFlags.InheritOnly, AccessControlType.Allow));
                //set the new access settings
                pdInfo.SetAccessControl(dSecurity);
            }
            catch (Exception Excep)
            { }
        }
        /// <summary>
        /// Apply to file for its own purpose
        /// </summary>
        /// <param name="pstrFilePathAndName"></param>
        public static void gp_ApplyFolderFilePermission(string pstrFilePathAndName)
        {

            // Adds full control for the same four accounts on one file, without inheritance flags.
            // Each block reads the current ACL again, adds one rule and writes it back, so rules
            // applied by earlier blocks stay when a later block fails.
            System.Security.AccessControl.FileSecurity accessFileSecurity;

            System.Security.AccessControl.FileSystemAccessRule fileSystemAccessRule;
            try
            {
                accessFileSecurity = null;
                //Get Current Security Information
                accessFileSecurity = System.IO.File.GetAccessControl(pstrFilePathAndName);
                //Specify file access.
                fileSystemAccessRule = new System.Security.AccessControl.FileSystemAccessRule("NETWORK SERVICE", System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow);
                accessFileSecurity.AddAccessRule(fileSystemAccessRule);
                //Apply to File
                System.IO.File.SetAccessControl(pstrFilePathAndName, accessFileSecurity);
            }
            catch (Exception Excep) { }

            try
            {
                accessFileSecurity = null;
                //Get Current Security Information
                accessFileSecurity = System.IO.File.GetAccessControl(pstrFilePathAndName);
                //Specify file access.
                fileSystemAccessRule = new System.Security.AccessControl.FileSystemAccessRule(Environment.MachineName + "\\ASPNET", System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow);
                accessFileSecurity.AddAccessRule(fileSystemAccessRule);
                //Apply to File
                System.IO.File.SetAccessControl(pstrFilePathAndName, accessFileSecurity);
            }
            catch (Exception Excep) { }
            try
            {
                accessFileSecurity = null;
                //Get Current Security Information
                accessFileSecurity = System.IO.File.GetAccessControl(pstrFilePathAndName);
                //Specify file access.
                fileSystemAccessRule = new System.Security.AccessControl.FileSystemAccessRule(Environment.MachineName + "\\IUSR", System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow);
                accessFileSecurity.AddAccessRule(fileSystemAccessRule);
                //Apply to File
                System.IO.File.SetAccessControl(pstrFilePathAndName, accessFileSecurity);
            }
            catch (Exception Excep) { }
            try
            {
                accessFileSecurity = null;
                //Get Current Security Information
                accessFileSecurity = System.IO.File.GetAccessControl(pstrFilePathAndName);
                //Specify file access.
                fileSystemAccessRule = new System.Security.AccessControl.FileSystemAccessRule(Environment.MachineName + "\\IIS_IUSRS", System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow);
                accessFileSecurity.AddAccessRule(fileSystemAccessRule);
                //Apply to File
                System.IO.File.SetAccessControl(pstrFilePathAndName, accessFileSecurity);
            }
            catch (Exception Excep) { }
        }


        #region Apply Updates for A2013
        /// <summary>
        /// main A2013 function to apply dat updates
        /// </summary>
        /// <returns></returns>
        private bool ff_ApplyUpdates2013()
        {
            // Brings the copied destination up to the 2013 layout. The first steps always run: the
            // event table is replaced, major_version is set and a single licensed user is kept.
            // Each numbered block runs only when the minor_version read at the start is below its
            // number, and records that number when it finishes. The sections after the blocks
            // always run, and minor_version ends at 1. Any exception logs the innermost cause and
            // returns false.
            int iMinor;
            OleDbCommand cmdApply = new OleDbCommand();
            objProgress.progRecords.Maximum = 1;
            objProgress.progTables.Value = 140;
            objProgress.lblTableName.Text = "Applying 2013 Updates..";
            objProgress.txtProg.Text = "Applying 2013 Updates..";
            objProgress.progRecords.Value = 1;
            Application.DoEvents();
            
            try
            {
                #region V2013 Apply date updates

                // Copies every event row into event_temp while keeping the identity values. The
                // destination must already have event_temp with an identity column, because
                // IDENTITY_INSERT fails otherwise. TABLOCKX with HOLDLOCK holds an exclusive lock
                // on event during the copy. event_temp columns missing from the list get their
                // defaults.
                cmdApply.Connection = cnDestination;
                //bat#554 correcting event_temp column datatype
                cmdApply.CommandText = "SET IDENTITY_INSERT event_temp ON";
                cmdApply.ExecuteNonQuery();
                cmdApply.CommandText = "INSERT INTO event_temp(";
                cmdApply.CommandText += "[ol_client_id],[create_date],[all_day_event],[event_id],[csi_id],[duration],[end_time],[event_date],[description],[name],[user_ids]";
                cmdApply.CommandText += ",[start_time],[start_datetime],[submittal_id],[task_id],[modify_date],[project_id],[event_type_id],[end_datetime],[created_by_id],[modified_by_id],[rfi_id],[clc_duration]";
                cmdApply.CommandText += ",[clc_project_name_full],[clc_user],[clc_project_name],[clc_project_number],[clc_assigned_user],[clc_assigned_contact],[flag_repeating_event],[flag_all_day_event],[flag_progress_done]";
                cmdApply.CommandText += ",[clc_flag_outlook],[clc_eventstatus],[event_type],[pref_milestone_id],[event_recurrence_id],[progress_done_date],[clc_event_conflict],[csi_description],[sort_order],[comments],[GUIDevent_id]";
                cmdApply.CommandText += ") SELECT ";
                cmdApply.CommandText += "[ol_client_id],[create_date],[all_day_event],[event_id],[csi_id],[duration],[end_time],[event_date],[description],[name],[user_ids]";
                cmdApply.CommandText += ",[start_time],[start_datetime],[submittal_id],[task_id],[modify_date],[project_id],[event_type_id],[end_datetime],[created_by_id],[modified_by_id],[rfi_id],[clc_duration]";
                cmdApply.CommandText += ",[clc_project_name_full],[clc_user],[clc_project_name],[clc_project_number],[clc_assigned_user],[clc_assigned_contact],[flag_repeating_event],[flag_all_day_event],[flag_progress_done]";
                cmdApply.CommandText += ",[clc_flag_outlook],[clc_eventstatus],[event_type],[pref_milestone_id],[event_recurrence_id],[progress_done_date],[clc_event_conflict],[csi_description],[sort_order],[comments],[GUIDevent_id]";
                cmdApply.CommandText += " FROM event WITH (HOLDLOCK TABLOCKX)";
                cmdApply.ExecuteNonQuery();
                cmdApply.CommandText = "SET IDENTITY_INSERT event_temp OFF";
                cmdApply.ExecuteNonQuery();

                // Dropping event and renaming event_temp swaps in the new table under the old
                // name. If the rename fails after the drop, the method returns false with no event
                // table left.
                cmdApply.CommandText = "DROP TABLE event";
                cmdApply.ExecuteNonQuery();

                cmdApply.CommandText = "EXECUTE sp_rename N'dbo.event_temp', N'event', 'OBJECT';";
                cmdApply.ExecuteNonQuery();
                cmdApply.CommandText = "UPDATE ol_client SET  major_version = 2013;";
                cmdApply.ExecuteNonQuery();
                // minor_version is read once, after the event swap, and every block compares
                // against this value, not against the numbers written as blocks finish. Example:
                // 220 skips blocks 217 and 218 and runs 223 through 288. A NULL value makes
                // int.Parse throw and the method return false.
                cmdApply.CommandText = "SELECT minor_version FROM ol_client";
                iMinor = int.Parse(cmdApply.ExecuteScalar().ToString());

                string sUserId = "";
                // Picks one user whose privilege rows are all allowed, who is not deleted, whose
                // status reads Active and who is licensed. If no user qualifies, ExecuteScalar
                // gives null, ToString throws and the method returns false before any block runs.
                cmdApply.CommandText = "SELECT TOP 1 U.USER_ID FROM user_table U INNER JOIN user_security_privilege USP ON U.user_id = USP.user_id group by ";
                cmdApply.CommandText += "U.user_id HAVING MIN(ISNULL(is_allowed, 0))=1  AND MAX(ISNULL(is_deleted, 0)) = 0  AND MAX(Status)='Active' And MAX(is_licensed)=1 ";
                sUserId = cmdApply.ExecuteScalar().ToString();

                // Every user is unlicensed, then only the chosen user is made active, undeleted
                // and licensed.
                cmdApply.CommandText = "UPDATE user_table set is_licensed=0;";
                cmdApply.ExecuteNonQuery();

                cmdApply.CommandText = "UPDATE user_table set is_active=1,is_deleted=null,is_licensed=1 where user_id='" + sUserId + "';";
                cmdApply.ExecuteNonQuery();

                // Each block ends with fp_UpdateAppVersion, so a failure inside a later block
                // leaves minor_version at the last block that finished.
                if (iMinor < 217)
                {
                    // For Invoice Showing Wrong Templates
                    cmdApply.CommandText = "UPDATE pref_document_template SET pref_document_type_id = '00000000-0000-0000-0000-000000000000' WHERE pref_document_type_id IS NULL;";
                    cmdApply.ExecuteNonQuery();
                    fp_UpdateAppVersion(217);
                }

                if (iMinor < 218)
                {
                    //for display of phases
                    DataTable dt = new DataTable();
                    // Top-level phases with an empty display name are captured before the update
                    // and then given their own name. The children of each captured phase are named
                    // recursively by fp_UpdateChildren. The capture must come first, because after
                    // the update the same query would find nothing.
                    OleDbDataAdapter myDA1 = new OleDbDataAdapter();
                    cmdApply.CommandText = "SELECT phase_name, project_phase_id FROM project_phase WHERE ISNULL(clc_display_phasename, '') = '' AND parent_id IS NULL";
                    myDA1.SelectCommand = cmdApply;
                    myDA1.Fill(dt);

                    cmdApply.CommandText = "UPDATE project_phase SET clc_display_phasename = phase_name WHERE ISNULL(clc_display_phasename, '') = '' AND parent_id IS NULL";
                    cmdApply.ExecuteNonQuery();

                    if ((dt != null) && (dt.Rows.Count > 0))
                    {   // updated clc_display_phasename for all childs phases
                        foreach (DataRow row in dt.Rows)
                        {
                            fp_UpdateChildren(row["project_phase_id"].ToString());
                        }
                    }
                    fp_UpdateAppVersion(218);
                }

                if (iMinor < 223)
                {

                    cmdApply.CommandText = "UPDATE time_expense SET flag_employee_reimbursable  = 0 WHERE flag_employee_reimbursable IS NULL;";
                    cmdApply.ExecuteNonQuery();
                    fp_UpdateAppVersion(223);
                }

                if (iMinor < 224)
                {

                    cmdApply.CommandText = "UPDATE invoice_lineitems SET flag_show_on_invoice  = 1;";
                    cmdApply.ExecuteNonQuery();
                    fp_UpdateAppVersion(224);
                }

                if (iMinor < 226)
                {
                    // Removes the time of day from slip_date. DATEDIFF counts whole days from day
                    // 0 and DATEADD adds them back, so a slip at 14:30 becomes midnight of the
                    // same day.
                    cmdApply.CommandText = "UPDATE time_expense SET slip_date=DATEADD(D, 0, DATEDifF(D, 0, slip_date));";
                    cmdApply.ExecuteNonQuery();
                    fp_UpdateAppVersion(226);
                }

                if (iMinor < 246)
                {
                    // These statements only fill NULLs with default billing settings, so values
                    // already set are kept.
                    cmdApply.CommandText = "UPDATE project_bill SET invoice_summarize_by = 0 WHERE invoice_summarize_by IS NULL";
                    cmdApply.ExecuteNonQuery();

                    cmdApply.CommandText = "UPDATE project_bill SET flag_invoice_time = 1 WHERE flag_invoice_time IS NULL";
                    cmdApply.ExecuteNonQuery();

                    cmdApply.CommandText = "UPDATE project_bill SET invoice_time_method = 0 WHERE invoice_time_method IS NULL";
                    cmdApply.ExecuteNonQuery();

                    cmdApply.CommandText = "UPDATE project_bill SET flag_invoice_time_showhrs = 1 WHERE flag_invoice_time_showhrs IS NULL";
                    cmdApply.ExecuteNonQuery();

                    cmdApply.CommandText = "UPDATE project_bill SET flag_invoice_time_showrate = 1 WHERE flag_invoice_time_showrate IS NULL";
                    cmdApply.ExecuteNonQuery();

                    cmdApply.CommandText = "UPDATE project_bill SET flag_invoice_exp = 1 WHERE flag_invoice_exp IS NULL";
                    cmdApply.ExecuteNonQuery();

                    cmdApply.CommandText = "UPDATE project_bill SET invoice_exp_method = 0 WHERE invoice_exp_method IS NULL";
                    cmdApply.ExecuteNonQuery();


                    cmdApply.CommandText = "UPDATE project_bill SET flag_invoice_exp_qtyrate = 0 WHERE flag_invoice_exp_qtyrate IS NULL";
                    cmdApply.ExecuteNonQuery();

                    // Bill Terms
                    cmdApply.CommandText = "UPDATE project_bill SET invoice_balance_due = 1 WHERE invoice_balance_due IS NULL";
                    cmdApply.ExecuteNonQuery();

                    // method.
                    cmdApply.CommandText = "UPDATE project_bill SET invoice_method = 'Hourly Rate' WHERE invoice_method IS NULL";
                    cmdApply.ExecuteNonQuery();
                    fp_UpdateAppVersion(246);
                }

                if (iMinor < 248)
                {
                    // The script file next to the executable runs as one batch and must create the
                    // procedure called next, which gets a 600-second timeout. Errors while running
                    // are logged and the block still records 248. A missing file returns false at
                    // once, so the later blocks and the rest of the method do not run.
                    if (System.IO.File.Exists(Application.StartupPath + @"\Script\SP_INVOICE_SORT_ORDER.sql") == true)
                    {
                        cmdApply.Connection = cnDestination;
                        cmdApply.CommandText = gf_ReadTextStreams(Application.StartupPath + @"\Script\SP_INVOICE_SORT_ORDER.sql");
                        try
                        {
                            cmdApply.ExecuteNonQuery();
                            cmdApply.CommandType = CommandType.StoredProcedure;
                            cmdApply.CommandTimeout = 600;
                            cmdApply.CommandText = "SETINVSORT";
                            cmdApply.ExecuteNonQuery();

                        }
                        catch (Exception Excep)
                        {
                            Errfile.WriteLine("Error in ff_ApplyUpdates2013 - Update 248: Cause: " + (Excep.InnerException != null ? Excep.InnerException.ToString() : Excep.Message));
                        }
                    }
                    else
                    {
                        Errfile.WriteLine("Error in ff_ApplyUpdates2013: Update 248, File not found: " + Application.StartupPath + @"\Script\SP_INVOICE_SORT_ORDER.sql");
                        return false;
                    }
                    fp_UpdateAppVersion(248);
                }


                if (iMinor < 256)
                {
                    cmdApply.Connection = cnDestination;
                    cmdApply.CommandType = CommandType.Text;
                    // Removes every single quote from project names. The doubled quotes inside the
                    // literal stand for one quote character.
                    cmdApply.CommandText = "UPDATE project SET project_name = REPLACE(project_name, '''', '');";
                    cmdApply.ExecuteNonQuery();
                    fp_UpdateAppVersion(256);
                }


                if (iMinor < 274)
                {

                    if (System.IO.File.Exists(Application.StartupPath + @"\Script\SP_SETTASKSORT.sql") == true)
                    {
                        cmdApply.Connection = cnDestination;
                        cmdApply.CommandText = gf_ReadTextStreams(Application.StartupPath + @"\Script\SP_SETTASKSORT.sql");
                        try
                        {
                            cmdApply.ExecuteNonQuery();
                            cmdApply.CommandType = CommandType.StoredProcedure;
                            cmdApply.CommandTimeout = 600;
                            cmdApply.CommandText = "SETTASKSORT";
                            cmdApply.ExecuteNonQuery();
                        }
                        catch (Exception Excep)
                        {
                            Errfile.WriteLine("Error in ff_ApplyUpdates2013: Update 274, Cause: " + (Excep.InnerException != null ? Excep.InnerException.ToString() : Excep.Message));
                        }
                    }
                    else
                    {
                        Errfile.WriteLine("Error in ff_ApplyUpdates2013: Update 248, File not found: " + Application.StartupPath + @"\Script\SP_SETTASKSORT.sql");
                        return false;
                    }
                    fp_UpdateAppVersion(274);
                }


                if (iMinor < 276)
                {

                    if (System.IO.File.Exists(Application.StartupPath + @"\Script\SP_CORRECTTASKSORT.sql") == true)
                    {
                        cmdApply.Connection = cnDestination;
                        cmdApply.CommandType = CommandType.Text;
                        cmdApply.CommandText = gf_ReadTextStreams(Application.StartupPath + @"\Script\SP_CORRECTTASKSORT.sql");
                        try
                        {
                            cmdApply.ExecuteNonQuery();
                            cmdApply.CommandType = CommandType.StoredProcedure;
                            cmdApply.CommandTimeout = 600;
                            cmdApply.CommandText = "SP_CORRECTTASKSORT";
                            cmdApply.ExecuteNonQuery();
                        }
                        catch (Exception Excep)
                        {
                            Errfile.WriteLine("Error in ff_ApplyUpdates2013: Update 276, Cause: " + (Excep.InnerException != null ? Excep.InnerException.ToString() : Excep.Message));
                        }
                    }
                    else
                    {
                        Errfile.WriteLine("Error in ff_ApplyUpdates2013: Update 248, File not found: " + Application.StartupPath + @"\Script\SP_CORRECTTASKSORT.sql");
                        return false;
                    }
                    fp_UpdateAppVersion(276);
                }


                if (iMinor < 277)
                {
                    /***************************** For Blank Reports ***********************************/
                    cmdApply.Connection = cnDestination;
                    // Blank-report cleanup first removes grants pointing at no report, or at IDs
                    // at or above the 99 report, and user grants without an ol_client_id.
                    cmdApply.CommandType = CommandType.Text;
                    //----delete from usersecurity report that do not refer to any report
                    cmdApply.CommandText = "DELETE FROM user_security_report WHERE report_id NOT IN (SELECT report_id from report) OR report_id >= '00000099-0000-0000-0000-000000000000'; ";
                    cmdApply.ExecuteNonQuery();
                    //delete records from user_security_report where it reference is not available
                    cmdApply.CommandText = "DELETE FROM user_security_report WHERE ol_client_id IS NULL; ";
                    cmdApply.ExecuteNonQuery();

                    cmdApply.CommandText = "DELETE FROM Security_Group_Report WHERE report_id NOT IN (SELECT report_id FROM report)  OR report_id >= '00000099-0000-0000-0000-000000000000'; ";
                    cmdApply.ExecuteNonQuery();
                    //---for 99,100,101 report
                    cmdApply.CommandText = "SELECT COUNT(*) FROM security_group_report WHERE report_id IN('00000099-0000-0000-0000-000000000000',   '00000100-0000-0000-0000-000000000000', '00000101-0000-0000-0000-000000000000');";
                    // Counts existing group grants for reports 99 to 101, and then loads whichever
                    // of those reports the database holds. reportsOld is null when none of them
                    // exist.
                    int iRecOld;
                    iRecOld = int.Parse(cmdApply.ExecuteScalar().ToString());
                    DataRowCollection reportsOld = gf_GetDataRows("SELECT report_id FROM report where report_id IN ('00000099-0000-0000-0000-000000000000',   '00000100-0000-0000-0000-000000000000', '00000101-0000-0000-0000-000000000000') ORDER BY report_id ;");
                    string rep_idOld = "";
                    // Grants reports 99 to 101, when the database has them, to every security group
                    // only when no group has any of them yet. User grants follow the same rule below,
                    // with g_AdminUser used for a blank user id.
                    if (iRecOld == 0 && reportsOld != null)
                    {
                        // Each group gets one row for each report found, so 4 groups and 3 reports
                        // give 12 rows, each with a new GUID, is_allowed 1 and ol_client_id 1.
                        DataRowCollection seGroup = gf_GetDataRows("SELECT * FROM security_group;");
                        for (int m = 0; m < seGroup.Count; m++)
                        {
                            for (int x = 0; x < reportsOld.Count; x++)
                            {
                                if ((reportsOld != null) && (reportsOld.Count > 0))
                                {

                                    if (reportsOld[x]["report_id"] != null && reportsOld[x]["report_id"].ToString() != "")
                                    {
                                        rep_idOld = reportsOld[x]["report_id"].ToString();
                                    }
                                    else
                                    {
                                        rep_idOld = Guid.Empty.ToString();
                                    }
                                }
                                cmdApply.CommandText = "INSERT INTO security_group_report (security_group_report_id, report_id, security_group_id, is_allowed, ol_client_id) ";
                                cmdApply.CommandText = cmdApply.CommandText + " VALUES ('" + Guid.NewGuid().ToString() + "',";
                                cmdApply.CommandText = cmdApply.CommandText + "'" + rep_idOld + "',";
                                cmdApply.CommandText = cmdApply.CommandText + "'" + seGroup[m]["security_group_id"].ToString() + "',";
                                cmdApply.CommandText = cmdApply.CommandText + "1,";
                                cmdApply.CommandText = cmdApply.CommandText + "1);";
                                cmdApply.ExecuteNonQuery();
                            }

                        }
                    }

                    cmdApply.CommandText = "SELECT COUNT(*) FROM user_security_report WHERE report_id IN('00000099-0000-0000-0000-000000000000',   '00000100-0000-0000-0000-000000000000', '00000101-0000-0000-0000-000000000000');";
                    iRecOld = int.Parse(cmdApply.ExecuteScalar().ToString());
                    if (iRecOld == 0 && reportsOld != null)
                    {
                        string sUsrId = string.Empty;
                        // User grants follow the same pattern with is_custom NULL, one row for
                        // each pair of user and report. The zero-count check keeps a rerun from
                        // adding a second set.
                        DataRowCollection users = gf_GetDataRows("SELECT user_id FROM user_table ORDER BY user_id;");
                        for (int n = 0; n < users.Count; n++)
                        {

                            if (users[n]["user_id"] != null && users[n]["user_id"].ToString() != "")
                            {
                                sUsrId = users[n]["user_id"].ToString();
                            }
                            else
                            {
                                sUsrId = g_AdminUser;
                            }

                            for (int x = 0; x < reportsOld.Count; x++)
                            {
                                if ((reportsOld != null) && (reportsOld.Count > 0))
                                {

                                    if (reportsOld[x]["report_id"] != null && reportsOld[x]["report_id"].ToString() != "")
                                        rep_idOld = reportsOld[x]["report_id"].ToString();
                                    else
                                    {
                                        rep_idOld = Guid.Empty.ToString();
                                    }
                                }
                                cmdApply.CommandText = "INSERT INTO user_security_report (users_security_report_id, report_id, user_id, is_allowed, ol_client_id, is_custom) ";
                                cmdApply.CommandText = cmdApply.CommandText + " VALUES ('" + Guid.NewGuid().ToString() + "',";
                                cmdApply.CommandText = cmdApply.CommandText + "'" + rep_idOld + "',";
                                cmdApply.CommandText = cmdApply.CommandText + "'" + sUsrId + "',";
                                cmdApply.CommandText = cmdApply.CommandText + "1,";
                                cmdApply.CommandText = cmdApply.CommandText + "1,";
                                cmdApply.CommandText = cmdApply.CommandText + "NULL);";
                                cmdApply.ExecuteNonQuery();
                            }
                        }

                    }
                    // Copies each project's invoice_title onto all of its invoices. The same
                    // statement runs again in the 288 block.
                    cmdApply.CommandText = "UPDATE invoice SET INVOICE_TITLE = PB.INVOICE_TITLE FROM project_bill PB INNER JOIN invoice I ON PB.project_id = I.project_id";
                    cmdApply.ExecuteNonQuery();

                    fp_UpdateAppVersion(277);
                }

                if (iMinor < 288)
                {
                    cmdApply.Connection = cnDestination;
                    cmdApply.CommandText = "UPDATE invoice SET INVOICE_TITLE = PB.INVOICE_TITLE FROM project_bill PB INNER JOIN invoice I ON PB.project_id = I.project_id";
                    cmdApply.ExecuteNonQuery();


                    //Update STAFFING Tables
                    cmdApply.Connection = cnDestination;
                    // Turns NULL required hours for the seven slots into 0.
                    cmdApply.CommandText = "UPDATE user_hr SET req_hours1 = ISNULL( req_hours1,0), req_hours2 = ISNULL(req_hours2,0), ";
                    cmdApply.CommandText += "req_hours3 = ISNULL(req_hours3,0), req_hours4 = ISNULL(req_hours4,0), req_hours5 = ISNULL(req_hours5,0), req_hours6 = ISNULL(req_hours6,0), req_hours7 = ISNULL(req_hours7,0);";
                    cmdApply.ExecuteNonQuery();

                    fp_UpdateAppVersion(288);
                }

                // create datatables
                DataTable tblPB = new DataTable();
                // This section always runs, whatever the version. For each invoice joined to its
                // project's billing row it inserts one invoice_options row copying the billing
                // settings. There is no existence check, so a rerun adds another row for each
                // invoice, and a project with several billing rows gives several rows for each of
                // its invoices.
                DataTable tblIO = new DataTable();

                // adapter
                OleDbDataAdapter adt = new OleDbDataAdapter();

                int iRecCnt = 0;
                cmdApply.Connection = cnDestination;

                // The select lists invoice_id first and then every project_bill column, so the
                // copy below can read both from the same row.
                cmdApply.CommandText = "SELECT I.invoice_id, PB.* FROM project_bill PB INNER JOIN invoice I on PB.project_id = I.project_id";
                adt.SelectCommand = cmdApply;
                adt.Fill(tblPB);

                // WHERE 1=2 gives the invoice_options schema with no rows. The command builder
                // derives the INSERT from this select.
                cmdApply.CommandText = "SELECT * FROM invoice_options WHERE 1=2";
                adt.SelectCommand = cmdApply;

                OleDbCommandBuilder builder = new OleDbCommandBuilder(adt);
                adt.Fill(tblIO);
                objProgress.lblTableName.Text = "Upgrading Table invoice_options..";
                objProgress.Show();
                objProgress.progRecords.Maximum = tblPB.Rows.Count + 1;

                foreach (DataRow drPB in tblPB.Rows)
                {
                    DataRow drIO = tblIO.NewRow();
                    drIO["invoice_options_id"] = Guid.NewGuid();
                    drIO["invoice_id"] = drPB["invoice_id"];
                    drIO["project_id"] = drPB["project_id"];
                    drIO["ol_client_id"] = drPB["ol_client_id"];
                    drIO["charge_status"] = drPB["charge_status"];
                    drIO["flag_compound_interest"] = drPB["flag_compound_interest"];
                    drIO["interest_rate"] = drPB["interest_rate"];
                    drIO["interest_terms"] = drPB["interest_terms"];
                    drIO["last_invoice_amount"] = drPB["last_invoice_amount"];
                    drIO["last_invoice_date"] = drPB["last_invoice_date"];
                    drIO["last_invoice_no"] = drPB["last_invoice_no"];
                    drIO["payment_terms"] = drPB["payment_terms"];
                    drIO["previous_balance"] = drPB["previous_balance"];
                    drIO["project_balance_adjustment"] = drPB["project_balance_adjustment"];
                    drIO["invoice_method"] = drPB["invoice_method"];
                    drIO["flag_cap"] = drPB["flag_cap"];
                    drIO["hourly_cap_amount"] = drPB["hourly_cap_amount"];
                    drIO["adjustment_type"] = drPB["adjustment_type"];
                    drIO["adjustment_by"] = drPB["adjustment_by"];
                    drIO["adjustment_amount"] = drPB["adjustment_amount"];
                    drIO["adjustment_apply_to"] = drPB["adjustment_apply_to"];
                    drIO["adjustment_description"] = drPB["adjustment_description"];
                    drIO["expense_markup_by"] = drPB["expense_markup_by"];
                    drIO["expense_markup_amount"] = drPB["expense_markup_amount"];
                    drIO["show_optional_report"] = drPB["show_optional_report"];
                    drIO["flag_include_statement"] = drPB["flag_include_statement"];
                    drIO["flag_show_retainer"] = drPB["flag_show_retainer"];
                    drIO["invoice_report"] = drPB["invoice_report"];
                    drIO["invoice_message"] = drPB["invoice_message"];
                    drIO["invoice_title"] = drPB["invoice_title"];
                    drIO["flag_invoice_msg_top"] = drPB["flag_invoice_msg_top"];
                    drIO["tax_rate1"] = drPB["tax_rate1"];
                    drIO["tax_rate2"] = drPB["tax_rate2"];
                    drIO["unit_cost_size"] = drPB["unit_cost_size"];
                    drIO["unit_cost_rate"] = drPB["unit_cost_rate"];
                    drIO["unit_cost_units"] = drPB["unit_cost_units"];
                    drIO["tax_method"] = drPB["tax_method"];
                    drIO["tax_rate_time"] = drPB["tax_rate_time"];
                    drIO["tax_rate_exp"] = drPB["tax_rate_exp"];
                    drIO["flag_invoice_time"] = drPB["flag_invoice_time"];
                    drIO["flag_invoice_time_showrate"] = drPB["flag_invoice_time_showrate"];
                    drIO["flag_invoice_exp"] = drPB["flag_invoice_exp"];
                    drIO["flag_invoice_time_showhrs"] = drPB["flag_invoice_time_showhrs"];
                    drIO["invoice_time_method"] = drPB["invoice_time_method"];
                    drIO["invoice_exp_method"] = drPB["invoice_exp_method"];
                    drIO["invoice_summarize_by"] = drPB["invoice_summarize_by"];
                    drIO["flag_invoice_exp_qtyrate"] = drPB["flag_invoice_exp_qtyrate"];
                    drIO["flag_show_fee_calc"] = drPB["flag_show_fee_calc"];
                    drIO["invoice_balance_due"] = drPB["invoice_balance_due"];
                    drIO["dsedpe_rate"] = drPB["dsedpe_rate"];
                    drIO["dsedpe_type"] = drPB["dsedpe_type"];
                    drIO["poc_value"] = drPB["poc_value"];
                    drIO["poc_percent"] = drPB["poc_percent"];
                    drIO["poc_fees_clc"] = drPB["poc_fees_clc"];
                    drIO["invoice_output"] = drPB["invoice_output"];

                    // Rows are inserted one at a time and accepted, so tblIO holds at most one
                    // pending row. A failing insert throws out to the method's catch.
                    tblIO.Rows.Add(drIO);
                    adt.Update(tblIO);
                    tblIO.AcceptChanges();

                    iRecCnt++;
                    objProgress.txtProg.Text = iRecCnt.ToString() + "/" + tblPB.Rows.Count;
                    objProgress.progTables.Value = 100;
                    objProgress.progRecords.Value = iRecCnt;
                    Application.DoEvents();
                }

                //reset report back to default
                cmdApply.Connection = cnDestination;
                cmdApply.CommandType = CommandType.Text;
                // System reports, except those with IsCustom 3, are deleted and then reloaded from
                // the master file's report table by LoadMasterDBSettings. That load fails
                // silently, in which case the system reports stay deleted.
                cmdApply.CommandText = "DELETE FROM [report] WHERE [flag_system]=1 AND ISNULL([IsCustom], 0) <> 3;";
                cmdApply.ExecuteNonQuery();

                LoadMasterDBSettings("report");

                cmdApply.CommandText = "DELETE FROM user_security_report WHERE ol_client_id IS NULL; ";
                cmdApply.ExecuteNonQuery();

                // Reports 102 to 105 and 112 to 116, when the database has them, are granted to every
                // group and every user only when none of them are granted yet.
                cmdApply.CommandText = "SELECT COUNT(*) FROM security_group_report WHERE report_id IN('00000102-0000-0000-0000-000000000000', ";
                cmdApply.CommandText += "'00000103-0000-0000-0000-000000000000', '00000104-0000-0000-0000-000000000000', '00000105-0000-0000-0000-000000000000', ";
                cmdApply.CommandText += "'00000112-0000-0000-0000-000000000000', '00000113-0000-0000-0000-000000000000', '00000114-0000-0000-0000-000000000000', ";
                cmdApply.CommandText += "'00000115-0000-0000-0000-000000000000', '00000116-0000-0000-0000-000000000000'";
                cmdApply.CommandText += ");";
                int iRec = 0;
                iRec = int.Parse(cmdApply.ExecuteScalar().ToString());
                DataRowCollection reports = gf_GetDataRows("SELECT report_id FROM report where report_id IN ('00000102-0000-0000-0000-000000000000', '00000103-0000-0000-0000-000000000000', '00000104-0000-0000-0000-000000000000', '00000105-0000-0000-0000-000000000000', '00000112-0000-0000-0000-000000000000', '00000113-0000-0000-0000-000000000000', '00000114-0000-0000-0000-000000000000', '00000115-0000-0000-0000-000000000000', '00000116-0000-0000-0000-000000000000') ORDER BY report_id ;");
                string rep_id = "";
                // Same grant pattern as the 99 to 101 block, but it runs every time. The zero
                // count keeps a rerun from adding a second set, and a null reports list (none of
                // these reports present) skips the grants.
                if (iRec == 0 && reports != null)
                {
                    DataRowCollection seGroup = gf_GetDataRows("SELECT * FROM security_group;");
                    for (int m = 0; m < seGroup.Count; m++)
                    {
                        for (int x = 0; x < reports.Count; x++)
                        {
                            if ((reports != null) && (reports.Count > 0))
                            {

                                if (reports[x]["report_id"] != null && reports[x]["report_id"].ToString() != "")
                                {
                                    rep_id = reports[x]["report_id"].ToString();
                                }
                                else
                                {
                                    rep_id = Guid.Empty.ToString();
                                }
                            }
                            cmdApply.CommandText = "INSERT INTO security_group_report (security_group_report_id, report_id, security_group_id, is_allowed, ol_client_id) ";
                            cmdApply.CommandText = cmdApply.CommandText + " VALUES ('" + Guid.NewGuid().ToString() + "',";
                            cmdApply.CommandText = cmdApply.CommandText + "'" + rep_id + "',";
                            cmdApply.CommandText = cmdApply.CommandText + "'" + seGroup[m]["security_group_id"].ToString() + "',";
                            cmdApply.CommandText = cmdApply.CommandText + "1,";
                            cmdApply.CommandText = cmdApply.CommandText + "1);";
                            cmdApply.ExecuteNonQuery();
                        }

                    }
                }

                cmdApply.CommandText = "SELECT COUNT(*) FROM user_security_report WHERE report_id IN('00000102-0000-0000-0000-000000000000', '00000103-0000-0000-0000-000000000000', '00000104-0000-0000-0000-000000000000', '00000105-0000-0000-0000-000000000000', '00000112-0000-0000-0000-000000000000', '00000113-0000-0000-0000-000000000000', '00000114-0000-0000-0000-000000000000', '00000115-0000-0000-0000-000000000000', '00000116-0000-0000-0000-000000000000');";
                iRec = int.Parse(cmdApply.ExecuteScalar().ToString());
                // One grant for each pair of user and report, with g_AdminUser standing in for a
                // blank user_id, as in the 277 block.
                if (iRec == 0 && reports != null)
                {
                    string sUsrId = string.Empty;
                    DataRowCollection users = gf_GetDataRows("SELECT user_id FROM user_table ORDER BY user_id;");
                    for (int n = 0; n < users.Count; n++)
                    {

                        if (users[n]["user_id"] != null && users[n]["user_id"].ToString() != "")
                        {
                            sUsrId = users[n]["user_id"].ToString();
                        }
                        else
                        {
                            sUsrId = g_AdminUser;
                        }

                        for (int x = 0; x < reports.Count; x++)
                        {
                            if ((reports != null) && (reports.Count > 0))
                            {

                                if (reports[x]["report_id"] != null && reports[x]["report_id"].ToString() != "")
                                    rep_id = reports[x]["report_id"].ToString();
                                else
                                {
                                    rep_id = Guid.Empty.ToString();
                                }
                            }
                            cmdApply.CommandText = "INSERT INTO user_security_report (users_security_report_id, report_id, user_id, is_allowed, ol_client_id, is_custom) ";
                            cmdApply.CommandText = cmdApply.CommandText + " VALUES ('" + Guid.NewGuid().ToString() + "',";
                            cmdApply.CommandText = cmdApply.CommandText + "'" + rep_id + "',";
                            cmdApply.CommandText = cmdApply.CommandText + "'" + sUsrId + "',";
                            cmdApply.CommandText = cmdApply.CommandText + "1,";
                            cmdApply.CommandText = cmdApply.CommandText + "1,";
                            cmdApply.CommandText = cmdApply.CommandText + "NULL);";
                            cmdApply.ExecuteNonQuery();
                        }
                    }

                }
                /*ATLRD-41 rename security privilege*/
                cmdApply.CommandText = "UPDATE security_privilege SET name ='Edit Time Slip(s) Bill Rate', code='edit_time_rate' where code='edit_rate'";
                // Renames the two time-slip rate privileges by their code. fp_AddNewSecurities
                // looks these rows up by the new names, so the renames must run first.
                cmdApply.ExecuteNonQuery();
                cmdApply.CommandText = "UPDATE security_privilege SET name ='Edit Time Slip(s) Cost Rate', code='edit_time_cost' where code='edit_cost'";
                cmdApply.ExecuteNonQuery();

                /* BAT#485 update doc_storage_path_win */
                cmdApply.CommandText = "UPDATE preferences SET doc_storage_path_win=doc_storage_path_win + '\\Templates2012' WHERE doc_storage_path_win NOT LIKE '%Templates2012'";
                // Adds the \Templates2012 suffix to the storage path unless it already ends with
                // that text, so repeated runs do not add it twice.
                cmdApply.ExecuteNonQuery();
                fp_AddNewSecurities();
                fp_AddHomeSettings();
                // minor_version ends at 1 after all blocks. Because 1 is below every block number,
                // a later run of this method repeats every numbered block.
                fp_UpdateAppVersion(1);
                #endregion

                return true;
            }
            catch (Exception Excep)
            {
                // The inner exception is logged when one exists, because it usually carries the
                // database error text.
                Errfile.WriteLine("Error in ff_ApplyUpdates2013: Cause: " + (Excep.InnerException != null ? Excep.InnerException.ToString() : Excep.Message));
                return false;
            }

        }
        /// <summary>
        /// Update Minor version of ArchiOffice
        /// </summary>
        /// <param name="pUpdateBuild">Minor version</param>
        private void fp_UpdateAppVersion(int pUpdateBuild)
        {
            // Reads the id of the first ol_client row and sets minor_version on that row only. An
            // empty table makes ExecuteScalar return null, and ToString then throws to the caller.
            string strSQL, ls_strClient;

            OleDbCommand cmdAppVersion = new OleDbCommand();
            cmdAppVersion.Connection = cnDestination;
            cmdAppVersion.CommandText = "SELECT id FROM ol_client;";
            ls_strClient = cmdAppVersion.ExecuteScalar().ToString();

            strSQL = "UPDATE ol_client ";
            strSQL = strSQL + "SET minor_version = " + pUpdateBuild.ToString();
            strSQL = strSQL + " WHERE id = '" + ls_strClient + "';";
            cmdAppVersion.CommandText = strSQL;
            cmdAppVersion.ExecuteNonQuery();

        }
        /// <summary>
        /// Read text form .Sql filesS
        /// </summary>
        /// <param name="pFilePath">.Sql text file path</param>
        /// <returns>Text</returns>
        private string gf_ReadTextStreams(string pFilePath)
        {
            // Returns the whole file as one string. The file is opened before the try, so a
            // missing or locked file throws to the caller, while a read error after opening
            // returns "". Both streams are closed in finally.
            string strSQL = "";

            // Read saved SQL script from a text file.
            FileStream objFS = new System.IO.FileStream(pFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read);
            StreamReader objStream = new StreamReader(objFS);
            {
                try
                {
                    objStream.BaseStream.Seek(0, SeekOrigin.Begin);
                    strSQL = objStream.ReadToEnd();

                }
                catch (Exception Excep)
                {
                }
                finally
                {
                    objStream.Close();
                    objFS.Close();
                }

            }
            return strSQL;
        }
        /// <summary>
        /// Return rows wrt SQL
        /// </summary>
        /// <param name="SQL">SQL</param>
        /// <returns></returns>
        public DataRowCollection gf_GetDataRows(string SQL)
        {

            // Runs the query on cnDestination and returns its rows, or null when there are none,
            // so callers must test for null rather than for a count of 0.
            OleDbDataAdapter objDA1 = new OleDbDataAdapter();
            OleDbCommand cmdData = new OleDbCommand();

            cmdData.Connection = cnDestination;
            cmdData.CommandText = SQL;
            objDA1.SelectCommand = cmdData;
            DataTable dt = new DataTable();
            objDA1.Fill(dt);
            if (!(dt == null || dt.Rows.Count <= 0)) return dt.Rows;
            return null;
        }
        /// <summary>
        /// Recursively update clc_display_phasename of child project phases
        /// </summary>
        /// <param name="pParentId">Parnt Id</param>
        private void fp_UpdateChildren(string pParentId)
        {
            // Names the children of one phase and then recurses into them, so every level gets its
            // parent's display name, a colon and its own name. Example: Design with child
            // Schematic and grandchild Plans gives Design:Schematic and Design:Schematic:Plans.
            // The parent must already have its display name when this is called.
            OleDbDataAdapter objMyDA1 = new OleDbDataAdapter();
            OleDbCommand myCommPhase = new OleDbCommand();
            DataTable dt = new DataTable();

            try
            {
                // Children that still lack a display name are captured before the update so that
                // the recursion visits them. The update then names every child of the parent,
                // including children that already had a name.
                string strSQLDup = "SELECT phase_name, project_phase_id FROM project_phase WHERE ISNULL(clc_display_phasename, '') = '' AND parent_id ='" + pParentId + "'";
                myCommPhase.Connection = cnDestination;
                myCommPhase.CommandText = strSQLDup;
                objMyDA1.SelectCommand = myCommPhase;
                objMyDA1.Fill(dt);


                // The join reads the parent's display name as it is now, which is why the
                // top-level phases are named before the first call.
                strSQLDup = "UPDATE pp1 SET pp1.clc_display_phasename = pp2.clc_display_phasename + ':' + pp1.phase_name FROM project_phase PP1 INNER JOIN project_phase PP2 ";
                strSQLDup = strSQLDup + "ON pp1.parent_id=pp2.project_phase_id WHERE pp1.parent_id ='" + pParentId + "'";
                myCommPhase.CommandText = strSQLDup;
                myCommPhase.ExecuteNonQuery();


                if ((dt != null) && (dt.Rows.Count > 0))
                {   // updated clc_display_phasename for all childs phases
                    foreach (DataRow row in dt.Rows)
                    {
                        fp_UpdateChildren(row["project_phase_id"].ToString());
                    }
                }
            }
            catch (Exception Excep)
            {
                // Any error ends this branch silently. Siblings and levels already handled keep
                // their new names.
                return;
            }
        }
        private void LoadMasterDBSettings(string sTableName, string whereClause = "")
        {
            // Copies every row of one table from MasterDB.cdb in the Script folder, opened with
            // the Jet OLE DB provider, into the destination table of the same name. Rows are added
            // by ItemArray, so values are matched by column position and the file's column order
            // must match the destination's. All rows go in one adapter Update. The adapter sends
            // them one by one, so rows before a failing one stay inserted, and every error is
            // swallowed.
            OleDbDataAdapter objMyDA1;
            OleDbCommand myCommandMaster;

            string strConnSrce, connString;
            OleDbConnection objMyConnection;
            string strSQL;
            DataTable objDataTable;
            DataSet objDataSet;
            OleDbDataAdapter objOleDataAdapter;
            OleDbCommandBuilder objOleCommandBuilder;
            DataRow objRow;
            int nIndex;

            try
            {

                objMyDA1 = new OleDbDataAdapter();
                myCommandMaster = new OleDbCommand();
                myCommandMaster.Connection = cnDestination;

                strConnSrce = Application.StartupPath + "\\Script\\MasterDB.cdb";
                connString = "";
                connString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + strConnSrce + "";

                objMyConnection = new OleDbConnection(connString);
                objMyConnection.Open();

                strSQL = "";
                // whereClause is put after the table name and a space. The default empty string
                // reads all rows.
                strSQL = "SELECT * FROM " + sTableName + " " + whereClause + ";";

                objDataTable = new DataTable();
                myCommandMaster.Connection = objMyConnection;
                myCommandMaster.CommandText = strSQL;
                objMyDA1.SelectCommand = myCommandMaster;
                objMyDA1.Fill(objDataTable);


                strSQL = "SELECT * FROM " + sTableName + " WHERE 1=2;";
                objDataSet = new DataSet();
                objOleDataAdapter = new OleDbDataAdapter(strSQL, cnDestination);
                objOleCommandBuilder = new OleDbCommandBuilder(objOleDataAdapter);

                myCommandMaster.Connection = cnDestination;
                objOleDataAdapter.Fill(objDataSet, sTableName);

                // Each master row's values are added as a new row of the destination schema, so
                // the destination receives them as inserts.
                for (nIndex = 0; nIndex < objDataTable.Rows.Count; nIndex++)
                {
                    objRow = objDataSet.Tables[sTableName].NewRow();
                    objRow.BeginEdit();
                    objRow = objDataTable.Rows[nIndex];
                    objRow.EndEdit();

                    objDataSet.Tables[sTableName].Rows.Add(objRow.ItemArray);
                }

                try
                {
                    // update the destination table.
                    objOleDataAdapter.Update(objDataSet, sTableName);
                    objDataSet.Tables[sTableName].AcceptChanges();
                }
                catch (Exception Excep)
                {
                }

                objDataSet.Dispose();
                myCommandMaster.Dispose();
                objMyConnection.Close();
                objOleDataAdapter.Dispose();


            }
            catch (Exception Excep)
            {
            }
        }

        /// <summary>
        /// Function for new securities added in 2013
        /// </summary>
        private bool fp_AddNewSecurities()
        {

            // Adds five privileges with fp_AddSecurityIntegrity, each granted to every group and
            // user. It then sets each user's expense bill-rate and cost-rate grants to that user's
            // matching time-slip grant and marks them custom. Example: a user denied Edit Time
            // Slip(s) Bill Rate ends up denied Edit Expense Slip(s) Bill Rate. The first exception
            // returns false and earlier inserts stay.
            try
            {

                fp_AddSecurityIntegrity("Edit Slip(s) Charge Status", "edit_charge_status");

                fp_AddSecurityIntegrity("Edit Expense Slip(s) Bill Rate", "edit_expense_rate");
                fp_AddSecurityIntegrity("Edit Expense Slip(s) Cost Rate", "edit_expense_cost");
                OleDbCommand myCommSecr = new OleDbCommand();
                myCommSecr.Connection = cnDestination;


                //update security settings group
                myCommSecr.CommandText = "UPDATE user_security_privilege SET is_allowed = TBL.is_allowed, is_custom = 1 FROM (SELECT is_allowed, user_id FROM user_security_privilege USP INNER JOIN security_privilege SP ON USP.security_privilege_id = SP.security_privilege_id WHERE name ='Edit Time Slip(s) Bill Rate') TBL INNER JOIN user_security_privilege ON user_security_privilege.user_id = TBL.user_id WHERE user_security_privilege.security_privilege_id = (SELECT security_privilege_id FROM security_privilege WHERE name ='Edit Expense Slip(s) Bill Rate')";
                // The subquery matches users by user_id, so a user with no time-slip bill-rate
                // grant keeps the allowed value inserted just above.
                myCommSecr.ExecuteNonQuery();

                myCommSecr.CommandText = "UPDATE user_security_privilege SET is_allowed = TBL.is_allowed, is_custom = 1 FROM (SELECT is_allowed, user_id FROM user_security_privilege USP INNER JOIN security_privilege SP ON USP.security_privilege_id = SP.security_privilege_id WHERE name ='Edit Time Slip(s) Cost Rate') TBL INNER JOIN user_security_privilege ON user_security_privilege.user_id = TBL.user_id WHERE user_security_privilege.security_privilege_id = (SELECT security_privilege_id FROM security_privilege WHERE name ='Edit Expense Slip(s) Cost Rate')";
                myCommSecr.ExecuteNonQuery();

                fp_AddSecurityIntegrity("Mark Slip(s) as Emp Reimb After Approval/Billed", "mark_reimbursable_after_AB");
                fp_AddSecurityIntegrity("Mark Slip(s) as Emp Paid Out After Approval/Billed", "mark_paid_out_after_AB");
                
                return true;
            }
            catch (Exception Excep)
            {
                return false;
            }
        }
        /// <summary>
        /// For security settings..
        /// </summary>
        /// <param name="pName">Security Name</param>
        /// <param name="pCode">Security Code</param>
        private bool fp_AddSecurityIntegrity(string pName, string pCode)
        {

            // Inserts a new privilege with a new GUID under a fixed category GUID, then one
            // allowed grant for each security group and one for each user. There is no check for
            // an existing code, so a second call with the same code makes a second privilege.
            // Exceptions are not caught here and reach fp_AddNewSecurities.
            string strSQL, strSecurityId;
            OleDbCommand myCommSecr = new OleDbCommand();

            OleDbDataAdapter objMyDA1 = new OleDbDataAdapter("SELECT security_group_id FROM [security_group]", cnDestination);
            DataTable dtSecurGroup = new DataTable();
            objMyDA1.Fill(dtSecurGroup);

            myCommSecr.Connection = cnDestination;
            strSecurityId = Guid.NewGuid().ToString();
            // VALUES are positional, so this insert and the two grant inserts below depend on the
            // column order of their tables.
            strSQL = "INSERT INTO security_privilege VALUES ('" + strSecurityId + "', '0000000A-0000-0000-0000-000000000000', '" + pName + "', '" + pCode + "');";
            myCommSecr.CommandText = strSQL;
            myCommSecr.ExecuteNonQuery();

            foreach (DataRow dr in dtSecurGroup.Rows)
            {
                strSQL = "INSERT INTO security_group_privilege VALUES ('" + Guid.NewGuid().ToString() + "', '" + dr["security_group_id"].ToString() + "', '" + strSecurityId + "', '1', 1);";
                myCommSecr.CommandText = strSQL;
                myCommSecr.ExecuteNonQuery();
            }

            dtSecurGroup = new DataTable();
            objMyDA1.SelectCommand.CommandText = "SELECT user_id FROM user_table";
            objMyDA1.Fill(dtSecurGroup);


            foreach (DataRow dr in dtSecurGroup.Rows)
            {
                strSQL = "INSERT INTO user_security_privilege VALUES ('" + Guid.NewGuid().ToString() + "', '" + strSecurityId + "', 1, '" + dr["user_id"].ToString() + "', 1, null);";
                myCommSecr.CommandText = strSQL;
                myCommSecr.ExecuteNonQuery();
            }
            return true;
        }
        /// <summary>
        /// for home settings based on condition
        /// </summary>
        private bool fp_AddHomeSettings()
        {
            // For every pair of user and home_master row, inserts a home row only when that user
            // has none for that master. It fills the gaps left after fp_InsertHomeRecords, and a
            // repeat run adds nothing new. Any exception returns false and earlier inserts stay.
            string strSQL;
            DataTable dtUsers = new DataTable();
            DataTable dtHomeMaster=new DataTable();

            OleDbDataAdapter objMyDA1 = new OleDbDataAdapter("", cnDestination);
            
            OleDbCommand comHomeInsert = null;
            try
            {
                strSQL = "SELECT User_id FROM User_table";
                objMyDA1.SelectCommand.CommandText = strSQL;
                objMyDA1.Fill(dtUsers);

                strSQL = "SELECT * FROM home_master";
                objMyDA1.SelectCommand.CommandText = strSQL;
                objMyDA1.Fill(dtHomeMaster);

                comHomeInsert = cnDestination.CreateCommand();
                int iRec = 0;

                List<string> systemFilterList = new List<string>();
                systemFilterList.Add("NEWS");
                systemFilterList.Add("TIMEEXPENSE");
                systemFilterList.Add("APPOINTMENTS");
                systemFilterList.Add("TODO");
                systemFilterList.Add("INVOICING");
                systemFilterList.Add("PROFITABILITY");

                foreach (DataRow dr in dtUsers.Rows)
                {
                    foreach (DataRow drHome in dtHomeMaster.Rows)
                    {
                        // COUNT(*) never returns NULL, so the ISNULL only wraps a value that is
                        // already a number. 0 means the pair is missing.
                        comHomeInsert.CommandText = "SELECT isnull(count(*),0) from home where user_id='" + dr["User_id"].ToString() + "' AND home_master_id='" + drHome["home_master_id"].ToString() + "'";
                        iRec = int.Parse(comHomeInsert.ExecuteScalar().ToString());

                        if (iRec == 0)
                        {
                            comHomeInsert.CommandText = "INSERT INTO home(home_id, home_name, home_master_id, user_id, flag_system, ol_client_id)" +
                                                        "VALUES(newid(), '" + drHome["form_name"].ToString().Replace("'", "''") + "', '" + drHome["home_master_id"].ToString() + "', '" + dr["User_id"].ToString() + "', ";

                            // The form name is upper-cased before the lookup, so Invoicing and
                            // INVOICING both match and get flag_system 1. Every other form gets 0,
                            // and home_id comes from SQL Server's NEWID().
                            if (systemFilterList.Contains(drHome["form_name"].ToString().ToUpper()))
                                comHomeInsert.CommandText += "1";
                            else
                                comHomeInsert.CommandText += "0";

                            comHomeInsert.CommandText += ", 1);";
                            iRec = comHomeInsert.ExecuteNonQuery();
                        }
                    }
                }

                return true;

            }
            catch (Exception Excep)
            {
                return false;
            }
        }


        #endregion
    }
}
