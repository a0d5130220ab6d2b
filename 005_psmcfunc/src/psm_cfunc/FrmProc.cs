using System;
using System.Windows.Forms;

namespace psm_cfunc
{
    /// <summary>
    /// Progress window of the background jobs: a bar, a line of text and a cancel button that sets
    /// Ext, which the job reads and clears. Closing the window only hides it, so the job keeps a
    /// live window to report to.
    /// </summary>
    public class FrmProc : Form
    {
        public ProgressBar ProgBar;
        public Label label1;
        private Button btnStop;
        /// <summary>
        /// Set by the cancel button; the running job stops at its next step and resets it.
        /// </summary>
        public volatile bool Ext;

        public FrmProc()
        {
            InitializeComponent();
        }

        private void btnStop_Click(object sender, EventArgs e)
        {
            Ext = true;
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                Ext = true;
                Hide();
                return;
            }
            base.OnFormClosing(e);
        }

        /// <summary>
        /// The jobs hide the window from their worker thread when done; it is shown or hidden on
        /// the thread that owns it, as the window system does for a window of another thread.
        /// </summary>
        protected override void SetVisibleCore(bool value)
        {
            if (IsHandleCreated && InvokeRequired) Invoke((Action)(() => base.SetVisibleCore(value)));
            else base.SetVisibleCore(value);
        }

        private void InitializeComponent()
        {
            this.ProgBar = new ProgressBar();
            this.label1 = new Label();
            this.btnStop = new Button();
            this.SuspendLayout();
            // label1
            this.label1.SetBounds(12, 10, 360, 20);
            this.label1.Text = "";
            // ProgBar
            this.ProgBar.SetBounds(12, 34, 360, 20);
            this.ProgBar.Minimum = 0;
            // btnStop
            this.btnStop.SetBounds(282, 62, 90, 26);
            this.btnStop.Text = "Прервать";
            this.btnStop.Click += new EventHandler(this.btnStop_Click);
            // FrmProc
            this.ClientSize = new System.Drawing.Size(384, 96);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.ProgBar);
            this.Controls.Add(this.btnStop);
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Обработка";
            this.ResumeLayout(false);
        }
    }
}
