/*
 * Edits the shared settings object directly: the grid writes into psm_Vars.psmSettings itself and
 * nothing is copied back. The single OK button is also the cancel button, so Escape closes the
 * dialog with OK too.
 */
using System;
using System.Windows.Forms;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Global;

namespace psm_cfunc
{
    /// <summary>
    /// Options of the height points: the program settings (psm_Vars.psmSettings, loaded if not
    /// yet) in a property grid; changes apply to the settings in memory.
    /// </summary>
    public class FrmOptionalPiket : Form
    {
        private PropertyGrid propSett;
        private Button btnOk;
        private Panel panel1;

        public FrmOptionalPiket()
        {
            InitializeComponent();
            if (psm_Vars.psmSettings == null)
                psm_Vars.psmSettings = psm_function_system.sys_Load_Settings("3");
            propSett.SelectedObject = psm_Vars.psmSettings;
        }

        private void InitializeComponent()
        {
            this.propSett = new PropertyGrid();
            this.btnOk = new Button();
            this.panel1 = new Panel();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // propSett
            this.propSett.Dock = DockStyle.Fill;
            // btnOk
            this.btnOk.Text = "OK";
            this.btnOk.SetBounds(8, 6, 90, 26);
            this.btnOk.DialogResult = DialogResult.OK;
            // panel1
            this.panel1.Dock = DockStyle.Bottom;
            this.panel1.Height = 38;
            this.panel1.Controls.Add(this.btnOk);
            // FrmOptionalPiket
            this.AcceptButton = this.btnOk;
            this.CancelButton = this.btnOk;
            this.ClientSize = new System.Drawing.Size(420, 480);
            this.Controls.Add(this.propSett);
            this.Controls.Add(this.panel1);
            this.Text = "Параметры пикетов";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
