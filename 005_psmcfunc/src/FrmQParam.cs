/*
 * Keeps the scheme list passed to loadTree and mirrors it in a two-level tree. Each Shema_VDS is a
 * root node and each of its Potok items a child, with the object held in the node's Tag so a
 * selection can show its report. The three buttons run commands of psm_connamds_F, and only Расчет
 * reloads the tree afterwards, from ManagerData_VDS.shems.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace psm_cfunc
{
    /// <summary>
    /// Storm-water runoff schemes: a tree of the schemes with their sections and results, and the
    /// actions on them (recalculate, table to the clipboard, leaders on the plan). Closing only
    /// hides the window, so the same window is shown again by the next command.
    /// </summary>
    public class FrmQParam : Form
    {
        private TreeView treeShems;
        private TextBox txtInfo;
        private Panel panelButtons;
        private Button btnCalc;
        private Button btnTable;
        private Button btnML;
        private Splitter splitter1;
        private List<Shema_VDS> shems;

        public FrmQParam()
        {
            InitializeComponent();
        }

        public void loadTree(List<Shema_VDS> _shems)
        {
            shems = _shems;
            treeShems.BeginUpdate();
            treeShems.Nodes.Clear();
            if (shems != null)
                foreach (Shema_VDS sh in shems)
                {
                    if (sh == null) continue;
                    TreeNode nsh = new TreeNode(sh.Name) { Tag = sh };
                    foreach (Potok pot in sh.pots)
                    {
                        // For example, a Potok of level 2 with project diameter 500 and basin area
                        // 0.123456 is labelled "L2: d500 S=0.1235". The decimal mark follows the
                        // current culture.
                        string nm = "L" + pot.Level.ToString() + ": d" + pot.Mytrb.Dia_project.ToString() + " S=" + Math.Round(pot.Mytrb.Bassein_Area, 4).ToString();
                        nsh.Nodes.Add(new TreeNode(nm) { Tag = pot });
                    }
                    treeShems.Nodes.Add(nsh);
                }
            treeShems.EndUpdate();
            // The text is cleared because no node is selected in the rebuilt tree.
            txtInfo.Text = "";
        }

        private void treeShems_AfterSelect(object sender, TreeViewEventArgs e)
        {
            Potok pot = e.Node.Tag as Potok;
            // Reports may hold bare \n or \r\n breaks, and all become \r\n for the multiline box.
            // The first Replace turns \r\n into \r\r\n, and the second Replace collapses that back
            // to \r\n.
            if (pot != null)
                txtInfo.Text = (pot.Report_ML + "\r\n\r\n" + pot.Report_TB).Replace("\n", "\r\n").Replace("\r\r", "\r");
            else
            {
                // A scheme node shows its test_Report, and a node with neither kind of tag clears
                // the text.
                Shema_VDS sh = e.Node.Tag as Shema_VDS;
                txtInfo.Text = sh == null ? "" : sh.test_Report().Replace("\n", "\r\n");
            }
        }

        private void btnCalc_Click(object sender, EventArgs e)
        {
            // Basin areas are read again from the drawing first, since the calculation adds the
            // upstream areas onto them.
            if (ManagerData_VDS.trss != null)
                foreach (obmevel.psm_knl.psm_Kernel.Trassa t in ManagerData_VDS.trss)
                    milevo.acad_Func.GET_BASSEIN_AREA(t);
            new psm_connamds_F().COMM_VDS_Q_CALC();
            loadTree(ManagerData_VDS.shems);
        }

        private void btnTable_Click(object sender, EventArgs e)
        {
            new psm_connamds_F().COMM_VDS_Q_OUT_TAB();
        }

        private void btnML_Click(object sender, EventArgs e)
        {
            new psm_connamds_F().COMM_VDS_Q_ML_TO_PLAN();
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // Only a close by the user is turned into hiding. Other reasons, such as an
            // application exit, reach the base handler and really close the form.
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                Hide();
                return;
            }
            base.OnFormClosing(e);
        }

        private void InitializeComponent()
        {
            this.treeShems = new TreeView();
            this.txtInfo = new TextBox();
            this.panelButtons = new Panel();
            this.btnCalc = new Button();
            this.btnTable = new Button();
            this.btnML = new Button();
            this.splitter1 = new Splitter();
            this.panelButtons.SuspendLayout();
            this.SuspendLayout();
            // treeShems
            this.treeShems.Dock = DockStyle.Left;
            this.treeShems.Width = 260;
            this.treeShems.HideSelection = false;
            this.treeShems.AfterSelect += new TreeViewEventHandler(this.treeShems_AfterSelect);
            // splitter1
            this.splitter1.Dock = DockStyle.Left;
            // txtInfo
            this.txtInfo.Dock = DockStyle.Fill;
            this.txtInfo.Multiline = true;
            this.txtInfo.ReadOnly = true;
            this.txtInfo.ScrollBars = ScrollBars.Both;
            // buttons
            this.btnCalc.Text = "Расчет";
            this.btnCalc.SetBounds(8, 8, 110, 26);
            this.btnCalc.Click += new EventHandler(this.btnCalc_Click);
            this.btnTable.Text = "Таблица в буфер";
            this.btnTable.SetBounds(124, 8, 130, 26);
            this.btnTable.Click += new EventHandler(this.btnTable_Click);
            this.btnML.Text = "Выноски на план";
            this.btnML.SetBounds(260, 8, 130, 26);
            this.btnML.Click += new EventHandler(this.btnML_Click);
            // panelButtons
            this.panelButtons.Dock = DockStyle.Bottom;
            this.panelButtons.Height = 42;
            this.panelButtons.Controls.Add(this.btnCalc);
            this.panelButtons.Controls.Add(this.btnTable);
            this.panelButtons.Controls.Add(this.btnML);
            // FrmQParam
            this.ClientSize = new System.Drawing.Size(640, 420);
            this.Controls.Add(this.txtInfo);
            this.Controls.Add(this.splitter1);
            this.Controls.Add(this.treeShems);
            this.Controls.Add(this.panelButtons);
            this.Text = "Водосток: расчетные схемы";
            this.ShowInTaskbar = false;
            this.panelButtons.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
