/*
 * Shows the server routes from psm_Vars.SvTrasses in a list and the picked one in a property grid.
 * The constructor wraps each route in a TrsItem so the list shows its solution name and network
 * type, and the selection handler hands the wrapped route to the grid.
 */
using System;
using System.Windows.Forms;
using obmevel.psm_knl.psm_Kernel;
using obmevel.psm_knl.psm_Global;

namespace psm_cfunc
{
    /// <summary>
    /// Stored (server) routes: the list of psm_Vars.SvTrasses by name and type, and the selected
    /// route's properties, among them its publication cell id.
    /// </summary>
    public class Frm_Remote_IDs : Form
    {
        private ListBox lstTrasses;
        private PropertyGrid propTrassa;
        private Splitter splitter1;

        public Frm_Remote_IDs()
        {
            InitializeComponent();
            // The as-cast leaves the list empty when SvTrasses is null or is not a Trasses.
            Trasses trs = psm_Vars.SvTrasses as Trasses;
            if (trs != null)
                foreach (Trassa t in trs)
                    if (t != null) lstTrasses.Items.Add(new TrsItem(t));
        }

        class TrsItem
        {
            public Trassa t;
            public TrsItem(Trassa _t) { t = _t; }
            public override string ToString()
            {
                return t.SolutionName + " (" + t.TypeComm + ")";
            }
        }

        private void lstTrasses_SelectedIndexChanged(object sender, EventArgs e)
        {
            TrsItem it = lstTrasses.SelectedItem as TrsItem;
            // When nothing is selected, SelectedItem is null, so the grid is cleared.
            propTrassa.SelectedObject = it == null ? null : it.t;
        }

        private void InitializeComponent()
        {
            this.lstTrasses = new ListBox();
            this.propTrassa = new PropertyGrid();
            this.splitter1 = new Splitter();
            this.SuspendLayout();
            // lstTrasses
            this.lstTrasses.Dock = DockStyle.Left;
            this.lstTrasses.Width = 240;
            this.lstTrasses.IntegralHeight = false;
            this.lstTrasses.SelectedIndexChanged += new EventHandler(this.lstTrasses_SelectedIndexChanged);
            // splitter1
            this.splitter1.Dock = DockStyle.Left;
            // propTrassa
            this.propTrassa.Dock = DockStyle.Fill;
            this.propTrassa.HelpVisible = true;
            // Frm_Remote_IDs
            this.ClientSize = new System.Drawing.Size(640, 420);
            this.Controls.Add(this.propTrassa);
            this.Controls.Add(this.splitter1);
            this.Controls.Add(this.lstTrasses);
            this.Text = "Трассы сервера";
            this.ShowInTaskbar = false;
            this.ResumeLayout(false);
        }
    }
}
