// Makes a database on the SQL Server stand-in for the web start and the tests: the conversion
// tool's own AONewDB creates it and runs the create-tables script; each further SQL file is then
// run batch by batch (batches end at lines holding only GO).
// Usage: mono MakeDatabase.exe SERVER USER PASSWORD DATABASE CREATE_SCRIPT [FILE.sql ...]
using System;
using System.Data.SqlClient;
using System.IO;
using System.Text;

static class MakeDatabase
{
    static int Main(string[] args)
    {
        if (args.Length < 5)
        {
            Console.Error.WriteLine("usage: MakeDatabase SERVER USER PASSWORD DATABASE CREATE_SCRIPT [FILE.sql ...]");
            return 2;
        }
        var newDb = new ArchiOffice2013NewDB.AONewDB
        {
            gs_ServerName = args[0], gs_UserName = args[1], gs_Password = args[2],
            gs_DatabaseName = args[3], gs_ScriptPath = args[4]
        };
        string error = "";
        if (!newDb.gf_CreateDatabase(ref error))
        {
            Console.Error.WriteLine("creating " + args[3] + " failed: " + error);
            return 1;
        }
        string connection = "Data Source=" + args[0] + ";Initial Catalog=" + args[3] + ";User ID=" + args[1] + ";Password=" + args[2] + ";";
        for (int i = 5; i < args.Length; i++)
        {
            using (var cn = new SqlConnection(connection))
            {
                cn.Open();
                var batch = new StringBuilder();
                int line = 0, batchStart = 1;
                foreach (string text in (File.ReadAllText(args[i]) + "\nGO").Split('\n'))
                {
                    line++;
                    if (text.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase))
                    {
                        if (batch.ToString().Trim().Length > 0)
                        {
                            try { new SqlCommand(batch.ToString(), cn) { CommandTimeout = 0 }.ExecuteNonQuery(); }
                            catch (SqlException ex)
                            {
                                Console.Error.WriteLine(args[i] + ", batch from line " + batchStart + ": " + ex.Message);
                                return 1;
                            }
                        }
                        batch.Length = 0;
                        batchStart = line + 1;
                    }
                    else
                        batch.Append(text).Append('\n');
                }
            }
        }
        return 0;
    }
}
