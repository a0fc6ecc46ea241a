namespace AOConvert
{
    partial class frmProgress
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.lblTableName = new System.Windows.Forms.Label();
            this.progTables = new System.Windows.Forms.ProgressBar();
            this.progRecords = new System.Windows.Forms.ProgressBar();
            this.txtProg = new System.Windows.Forms.TextBox();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // lblTableName
            // 
            this.lblTableName.Location = new System.Drawing.Point(12, 12);
            this.lblTableName.Name = "lblTableName";
            this.lblTableName.Size = new System.Drawing.Size(400, 20);
            // 
            // progTables
            // 
            this.progTables.Location = new System.Drawing.Point(12, 38);
            this.progTables.Name = "progTables";
            this.progTables.Size = new System.Drawing.Size(400, 20);
            // 
            // progRecords
            // 
            this.progRecords.Location = new System.Drawing.Point(12, 64);
            this.progRecords.Name = "progRecords";
            this.progRecords.Size = new System.Drawing.Size(400, 20);
            // 
            // txtProg
            // 
            this.txtProg.Location = new System.Drawing.Point(12, 92);
            this.txtProg.Name = "txtProg";
            this.txtProg.ReadOnly = true;
            this.txtProg.Size = new System.Drawing.Size(300, 20);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(330, 90);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(82, 24);
            this.btnCancel.Text = "Cancel";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // frmProgress
            // 
            this.ClientSize = new System.Drawing.Size(424, 126);
            this.Controls.Add(this.lblTableName);
            this.Controls.Add(this.progTables);
            this.Controls.Add(this.progRecords);
            this.Controls.Add(this.txtProg);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "frmProgress";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        public System.Windows.Forms.Label lblTableName;
        public System.Windows.Forms.ProgressBar progTables;
        public System.Windows.Forms.ProgressBar progRecords;
        public System.Windows.Forms.TextBox txtProg;
        public System.Windows.Forms.Button btnCancel;
    }
}
