/*
 * Dialog that lists the network types of the loaded project routes, all ticked. On OK it passes
 * the ticked types to COMM_DARW_COL_TABL and closes.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using obmevel.psm_knl.psm_Kernel;
using obmevel.psm_knl.psm_Global;

namespace psm_cfunc
{
    /// <summary>
    /// Well data table: the network types of the loaded project routes to tick; the wells of the
    /// ticked types go to the clipboard as a table (COMM_DARW_COL_TABL).
    /// </summary>
    public class FrmListData : Form
    {
        private CheckedListBox lstTypes;
        private Button btnOk;
        private Button btnCancel;
        private Panel panel1;

        public FrmListData()
        {
            InitializeComponent();
            Trasses trs = psm_Vars.PrTrasses as Trasses;
            if (trs != null)
                foreach (Trassa t in trs)
                    if (t != null && t.TypeComm != null && !lstTypes.Items.Contains(t.TypeComm))
                        lstTypes.Items.Add(t.TypeComm, true);
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            List<string> types = new List<string>();
            foreach (object o in lstTypes.CheckedItems) types.Add(o.ToString());
            // With nothing ticked the dialog stays open and nothing is copied.
            if (types.Count == 0) return;
            new psm_connamds_F().COMM_DARW_COL_TABL(types.ToArray());
            Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void InitializeComponent()
        {
            this.lstTypes = new CheckedListBox();
            this.btnOk = new Button();
            this.btnCancel = new Button();
            this.panel1 = new Panel();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // lstTypes
            this.lstTypes.Dock = DockStyle.Fill;
            this.lstTypes.CheckOnClick = true;
            this.lstTypes.IntegralHeight = false;
            // btnOk
            this.btnOk.Text = "В буфер";
            this.btnOk.SetBounds(8, 6, 100, 26);
            this.btnOk.Click += new EventHandler(this.btnOk_Click);
            // btnCancel
            this.btnCancel.Text = "Отмена";
            this.btnCancel.SetBounds(114, 6, 100, 26);
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            // panel1
            this.panel1.Dock = DockStyle.Bottom;
            this.panel1.Height = 38;
            this.panel1.Controls.Add(this.btnOk);
            this.panel1.Controls.Add(this.btnCancel);
            // FrmListData
            this.AcceptButton = this.btnOk;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(320, 300);
            this.Controls.Add(this.lstTypes);
            this.Controls.Add(this.panel1);
            this.Text = "Данные по колодцам";
            this.ShowInTaskbar = false;
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
