/*
 * Window listing the LandXML files of the folder named in the status label PathRoot. When first
 * shown it starts a 500 ms timer whose single tick loads the list through
 * xml_function.LoadLisFile, so loading waits until the window is on screen. Closing by the user
 * only hides it.
 */
using System;
using System.Windows.Forms;

namespace psm_cfunc
{
    /// <summary>
    /// Ground surfaces from LandXML: the LandXML files of the root folder (PathRoot), the reading
    /// progress (pBar, RepGlobal); timer1 is started when a file has been read and refreshes the
    /// file list once.
    /// </summary>
    public class FrmDiaZem : Form
    {
        public ListBox lstFiles;
        public Label RepGlobal;
        public ProgressBar pBar;
        public StatusStrip statusStrip1;
        public ToolStripStatusLabel PathRoot;
        public Timer timer1;
        private System.ComponentModel.IContainer components = null;

        public FrmDiaZem()
        {
            InitializeComponent();
        }

        public void LoadFiles()
        {
            lstFiles.Items.Clear();
            string folder = PathRoot.Text;
            // Adds a separator only when the folder is non-empty and lacks one, so "C:\data" and
            // "C:\data\" give the same path.
            if (folder != "" && !folder.EndsWith("\\") && !folder.EndsWith("/")) folder += System.IO.Path.DirectorySeparatorChar;
            foreach (string f in xml_function.LoadLisFile(folder)) lstFiles.Items.Add(f);
        }

        private void FrmDiaZem_Shown(object sender, EventArgs e)
        {
            timer1.Enabled = true;
        }

        private void timer1_Tick(object sender, EventArgs e)
        {
            // The timer is stopped before loading so it fires only once.
            timer1.Enabled = false;
            LoadFiles();
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                // Cancelling and hiding keeps the form and its controls alive so the same instance
                // can be shown again.
                e.Cancel = true;
                Hide();
                return;
            }
            base.OnFormClosing(e);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null) components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lstFiles = new ListBox();
            this.RepGlobal = new Label();
            this.pBar = new ProgressBar();
            this.statusStrip1 = new StatusStrip();
            this.PathRoot = new ToolStripStatusLabel();
            this.timer1 = new Timer(this.components);
            this.statusStrip1.SuspendLayout();
            this.SuspendLayout();
            // lstFiles
            this.lstFiles.Dock = DockStyle.Fill;
            this.lstFiles.IntegralHeight = false;
            // RepGlobal
            this.RepGlobal.Dock = DockStyle.Bottom;
            this.RepGlobal.Height = 20;
            this.RepGlobal.Text = "";
            // pBar
            this.pBar.Dock = DockStyle.Bottom;
            this.pBar.Height = 18;
            this.pBar.Visible = false;
            // statusStrip1
            this.PathRoot.Spring = true;
            this.PathRoot.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.statusStrip1.Items.Add(this.PathRoot);
            // timer1
            this.timer1.Interval = 500;
            this.timer1.Tick += new EventHandler(this.timer1_Tick);
            // FrmDiaZem
            this.ClientSize = new System.Drawing.Size(420, 360);
            this.Controls.Add(this.lstFiles);
            this.Controls.Add(this.RepGlobal);
            this.Controls.Add(this.pBar);
            this.Controls.Add(this.statusStrip1);
            this.Text = "Поверхности LandXML";
            this.ShowInTaskbar = false;
            this.Shown += new EventHandler(this.FrmDiaZem_Shown);
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
