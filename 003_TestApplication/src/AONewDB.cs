/*
 * Makes the database through a connection to master, then opens a connection to the new database
 * and sends the script there one GO-delimited batch at a time. The public fields must be set
 * before gf_CreateDatabase is called. Any exception comes back as its message in s_Error, with
 * false as the result.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Text;

namespace ArchiOffice2013NewDB
{
    // Creates the 2013 database on a SQL Server and runs the create-tables script in it.
    public class AONewDB
    {
        public bool gb_WindowsAuthentication = false;
        public bool gb_FromConversion = false;
        public string gs_DatabaseName = "";
        public string gs_ServerName = "";
        public string gs_UserName = "";
        public string gs_Password = "";
        public string gs_ScriptPath = "";
        public string gs_MasterDBPath = "";

        /// <summary>
        /// With Windows authentication, the user name and password fields are left out of the
        /// string.
        /// </summary>
        private string fs_ConnectionString(string database)
        {
            if (gb_WindowsAuthentication)
                return "Data Source=" + gs_ServerName + ";Initial Catalog=" + database + ";Integrated Security=SSPI;";
            return "Data Source=" + gs_ServerName + ";Initial Catalog=" + database + ";User ID=" + gs_UserName + ";Password=" + gs_Password + ";";
        }

        public bool gf_CreateDatabase(ref string s_Error)
        {
            try
            {
                string ls_Script = File.ReadAllText(gs_ScriptPath);
                // A conversion copies the seed rows from its source, so the script stops where they start.
                int li_Seed = ls_Script.IndexOf("\n-- NEW DATABASE ONLY");
                // Without the marker, or outside a conversion, the whole script runs.
                if (gb_FromConversion && li_Seed >= 0)
                    ls_Script = ls_Script.Substring(0, li_Seed);
                using (SqlConnection cnMaster = new SqlConnection(fs_ConnectionString("master")))
                {
                    cnMaster.Open();
                    new SqlCommand("CREATE DATABASE [" + gs_DatabaseName + "]", cnMaster).ExecuteNonQuery();
                }
                using (SqlConnection cnNew = new SqlConnection(fs_ConnectionString(gs_DatabaseName)))
                {
                    cnNew.Open();
                    // The script's batches are separated by lines holding only GO.
                    StringBuilder sbBatch = new StringBuilder();
                    // The appended GO flushes the last batch when the script does not end with
                    // one.
                    foreach (string ls_Line in (ls_Script + "\nGO").Split('\n'))
                    {
                        // Splitting on '\n' leaves a trailing '\r' on Windows line ends, and Trim
                        // drops it so that "GO\r" still ends a batch.
                        if (ls_Line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase))
                        {
                            // Empty batches, such as the text between two GO lines, are skipped.
                            if (sbBatch.ToString().Trim().Length > 0)
                            {
                                SqlCommand cmd = new SqlCommand(sbBatch.ToString(), cnNew);
                                // Zero means no time limit, so a long batch is not cut off.
                                cmd.CommandTimeout = 0;
                                cmd.ExecuteNonQuery();
                            }
                            sbBatch.Length = 0;
                        }
                        else
                            sbBatch.Append(ls_Line).Append('\n');
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                // A failure after CREATE DATABASE leaves the new database in place, because
                // nothing here drops it.
                s_Error = ex.Message;
                return false;
            }
        }
    }
}
