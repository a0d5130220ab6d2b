/*
 * Lists the .txt file names of one folder and returns the chosen one. INIT fills the list and must
 * run before the dialog is shown. Both the OK button and a double-click on the list run
 * btnOk_Click, which joins the stored folder with the picked name and closes with DialogResult.OK.
 */
using System;
using System.IO;
using System.Windows.Forms;

namespace psm_cfunc
{
    /// <summary>
    /// Picks one text file of a folder (INIT); SelectFileName is its full path, or "" when the
    /// dialog is cancelled.
    /// </summary>
    public class FileSelect : Form
    {
        public string SelectFileName = "";
        private string folder = "";
        private ListBox lstFiles;
        private Button btnOk;
        private Button btnCancel;
        private Panel panel1;

        public FileSelect()
        {
            InitializeComponent();
        }

        public void INIT(string path)
        {
            folder = path;
            SelectFileName = "";
            lstFiles.Items.Clear();
            // A missing folder leaves the list empty, so OK does nothing and only Cancel closes
            // the dialog.
            if (!Directory.Exists(path)) return;
            foreach (string f in Directory.GetFiles(path, "*.txt"))
                lstFiles.Items.Add(Path.GetFileName(f));
            if (lstFiles.Items.Count > 0) lstFiles.SelectedIndex = 0;
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            if (lstFiles.SelectedItem == null) return;
            SelectFileName = Path.Combine(folder, lstFiles.SelectedItem.ToString());
            DialogResult = DialogResult.OK;
            Close();
        }

        private void InitializeComponent()
        {
            this.lstFiles = new ListBox();
            this.btnOk = new Button();
            this.btnCancel = new Button();
            this.panel1 = new Panel();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // lstFiles
            this.lstFiles.Dock = DockStyle.Fill;
            this.lstFiles.IntegralHeight = false;
            this.lstFiles.DoubleClick += new EventHandler(this.btnOk_Click);
            // buttons
            this.btnOk.Text = "OK";
            this.btnOk.SetBounds(8, 6, 90, 26);
            this.btnOk.Click += new EventHandler(this.btnOk_Click);
            this.btnCancel.Text = "Отмена";
            this.btnCancel.SetBounds(104, 6, 90, 26);
            this.btnCancel.DialogResult = DialogResult.Cancel;
            // panel1
            this.panel1.Dock = DockStyle.Bottom;
            this.panel1.Height = 38;
            this.panel1.Controls.Add(this.btnOk);
            this.panel1.Controls.Add(this.btnCancel);
            // FileSelect
            this.AcceptButton = this.btnOk;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(320, 300);
            this.Controls.Add(this.lstFiles);
            this.Controls.Add(this.panel1);
            this.Text = "Файл имен блоков";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
