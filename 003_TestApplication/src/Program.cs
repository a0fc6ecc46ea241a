using System;
using System.Windows.Forms;

namespace Test_Application
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the conversion tool.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new frmTest());
        }
    }
}
