using System;
using System.Windows.Forms;

namespace AOConvert
{
    // The progress window StartConversion shows while it copies the tables.
    public partial class frmProgress : Form
    {
        public frmProgress()
        {
            InitializeComponent();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // The copy loops test this flag after each DoEvents and stop the conversion.
            AOConvertMain.gb_cancelpressed = true;
        }
    }
}
