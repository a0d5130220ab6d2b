/*
 * Shows a live preview of the renaming, then renames the files on disk. Any change to the folder,
 * find or replace text rebuilds the list through ShowFiles. btnRename_Click applies the same
 * NewName rule to the files on disk, then rebuilds the list and reports how many files it moved.
 */
using System;
using System.IO;
using System.Windows.Forms;

namespace psm_cfunc
{
    /// <summary>
    /// Renames the files of a folder: every occurrence of the text to find in a file name is
    /// replaced; the list shows each file with its new name before renaming. A name already taken
    /// is left as it is.
    /// </summary>
    public class FrmFile : Form
    {
        private TextBox txtFolder;
        private Button btnFolder;
        private TextBox txtFind;
        private TextBox txtReplace;
        private Label label1;
        private Label label2;
        private ListBox lstFiles;
        private Button btnRename;
        private Panel panelTop;
        private Panel panelBottom;

        public FrmFile()
        {
            InitializeComponent();
        }

        /// <summary>
        /// An empty find text returns the name unchanged, since String.Replace throws on an empty
        /// old value. For example, find "_old" with replace "" turns "a_old.dwg" into "a.dwg".
        /// </summary>
        string NewName(string name)
        {
            if (txtFind.Text == "") return name;
            return name.Replace(txtFind.Text, txtReplace.Text);
        }

        void ShowFiles()
        {
            lstFiles.Items.Clear();
            if (!Directory.Exists(txtFolder.Text)) return;
            foreach (string f in Directory.GetFiles(txtFolder.Text))
            {
                string n = Path.GetFileName(f);
                string nn = NewName(n);
                lstFiles.Items.Add(nn == n ? n : n + "  ->  " + nn);
            }
        }

        private void btnFolder_Click(object sender, EventArgs e)
        {
            FolderBrowserDialog fbd = new FolderBrowserDialog();
            if (Directory.Exists(txtFolder.Text)) fbd.SelectedPath = txtFolder.Text;
            if (fbd.ShowDialog() != DialogResult.OK) return;
            // Setting the text fires TextChanged, which refreshes the preview for the new folder.
            txtFolder.Text = fbd.SelectedPath;
        }

        private void Params_Changed(object sender, EventArgs e)
        {
            ShowFiles();
        }

        private void btnRename_Click(object sender, EventArgs e)
        {
            if (!Directory.Exists(txtFolder.Text) || txtFind.Text == "") return;
            int k = 0;
            foreach (string f in Directory.GetFiles(txtFolder.Text))
            {
                string n = Path.GetFileName(f);
                string nn = NewName(n);
                // Unchanged names are skipped, and so are names that would become empty or only
                // spaces. A move that throws is skipped silently, and only successful moves are
                // counted in k.
                if (nn == n || nn.Trim() == "") continue;
                string dst = Path.Combine(txtFolder.Text, nn);
                if (File.Exists(dst)) continue;
                try { File.Move(f, dst); k++; } catch { }
            }
            ShowFiles();
            MessageBox.Show("Переименовано файлов: " + k.ToString());
        }

        private void InitializeComponent()
        {
            this.txtFolder = new TextBox();
            this.btnFolder = new Button();
            this.txtFind = new TextBox();
            this.txtReplace = new TextBox();
            this.label1 = new Label();
            this.label2 = new Label();
            this.lstFiles = new ListBox();
            this.btnRename = new Button();
            this.panelTop = new Panel();
            this.panelBottom = new Panel();
            this.panelTop.SuspendLayout();
            this.panelBottom.SuspendLayout();
            this.SuspendLayout();
            // panelTop
            this.txtFolder.SetBounds(8, 8, 380, 22);
            this.txtFolder.TextChanged += new EventHandler(this.Params_Changed);
            this.btnFolder.Text = "...";
            this.btnFolder.SetBounds(394, 7, 30, 24);
            this.btnFolder.Click += new EventHandler(this.btnFolder_Click);
            this.label1.Text = "Найти";
            this.label1.SetBounds(8, 40, 70, 20);
            this.txtFind.SetBounds(80, 38, 120, 22);
            this.txtFind.TextChanged += new EventHandler(this.Params_Changed);
            this.label2.Text = "Заменить на";
            this.label2.SetBounds(208, 40, 86, 20);
            this.txtReplace.SetBounds(296, 38, 128, 22);
            this.txtReplace.TextChanged += new EventHandler(this.Params_Changed);
            this.panelTop.Dock = DockStyle.Top;
            this.panelTop.Height = 68;
            this.panelTop.Controls.Add(this.txtFolder);
            this.panelTop.Controls.Add(this.btnFolder);
            this.panelTop.Controls.Add(this.label1);
            this.panelTop.Controls.Add(this.txtFind);
            this.panelTop.Controls.Add(this.label2);
            this.panelTop.Controls.Add(this.txtReplace);
            // lstFiles
            this.lstFiles.Dock = DockStyle.Fill;
            this.lstFiles.IntegralHeight = false;
            // panelBottom
            this.btnRename.Text = "Переименовать";
            this.btnRename.SetBounds(8, 6, 130, 26);
            this.btnRename.Click += new EventHandler(this.btnRename_Click);
            this.panelBottom.Dock = DockStyle.Bottom;
            this.panelBottom.Height = 38;
            this.panelBottom.Controls.Add(this.btnRename);
            // FrmFile
            this.ClientSize = new System.Drawing.Size(434, 400);
            this.Controls.Add(this.lstFiles);
            this.Controls.Add(this.panelTop);
            this.Controls.Add(this.panelBottom);
            this.Text = "Переименование файлов";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.panelTop.ResumeLayout(false);
            this.panelTop.PerformLayout();
            this.panelBottom.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
