using System;
using System.Drawing;
using System.Windows.Forms;

namespace AOConvert
{
    /// <summary>
    /// Progress window of the conversion. AOConvertMain fills the controls; Cancel only raises
    /// AOConvertMain.gb_cancelpressed, which the copy loops check.
    /// </summary>
    public class frmProgress : Form
    {
        public Label lblTableName;
        public ProgressBar progTables;
        public ProgressBar progRecords;
        public TextBox txtProg;
        public Button btnCancel;

        public frmProgress()
        {
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            this.lblTableName = new Label();
            this.progTables = new ProgressBar();
            this.progRecords = new ProgressBar();
            this.txtProg = new TextBox();
            this.btnCancel = new Button();
            this.SuspendLayout();

            this.lblTableName.Location = new Point(12, 12);
            this.lblTableName.Size = new Size(400, 20);

            this.progTables.Location = new Point(12, 38);
            this.progTables.Size = new Size(400, 20);

            this.progRecords.Location = new Point(12, 64);
            this.progRecords.Size = new Size(400, 20);

            this.txtProg.Location = new Point(12, 92);
            this.txtProg.Size = new Size(300, 20);
            this.txtProg.ReadOnly = true;

            this.btnCancel.Location = new Point(322, 90);
            this.btnCancel.Size = new Size(90, 24);
            this.btnCancel.Text = "Cancel";
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);

            this.ClientSize = new Size(424, 126);
            this.Controls.Add(this.lblTableName);
            this.Controls.Add(this.progTables);
            this.Controls.Add(this.progRecords);
            this.Controls.Add(this.txtProg);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Conversion Tool";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            AOConvertMain.gb_cancelpressed = true;
        }
    }
}
