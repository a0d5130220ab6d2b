/*
 * Shows the header tree of the table picked in L_tabs. The list is public and is filled by its
 * caller. Its index is used directly as the index into StaticBase.mt.Tabs, so both must be in the
 * same order.
 */
using System;
using System.Windows.Forms;
using midavan;

namespace psm_cfunc
{
    /// <summary>
    /// Table constructor: the tables of StaticBase.mt by title (L_tabs) and the column headers of
    /// the selected one as a tree.
    /// </summary>
    public class FrmTabConstr : Form
    {
        public ListBox L_tabs;
        private TreeView treeHeader;
        private Splitter splitter1;
        private Button btnClose;
        private Panel panel1;

        public FrmTabConstr()
        {
            InitializeComponent();
        }

        private void L_tabs_SelectedIndexChanged(object sender, EventArgs e)
        {
            treeHeader.Nodes.Clear();
            int i = L_tabs.SelectedIndex;
            // No selection, missing tables or an index past the end of Tabs leave the tree empty.
            if (i < 0 || StaticBase.mt == null || StaticBase.mt.Tabs == null || i >= StaticBase.mt.Tabs.Count) return;
            StaticBase.mt.Tabs[i].loadTree(treeHeader, null);
            treeHeader.ExpandAll();
        }

        private void InitializeComponent()
        {
            this.L_tabs = new ListBox();
            this.treeHeader = new TreeView();
            this.splitter1 = new Splitter();
            this.btnClose = new Button();
            this.panel1 = new Panel();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // L_tabs
            this.L_tabs.Dock = DockStyle.Left;
            this.L_tabs.Width = 220;
            this.L_tabs.IntegralHeight = false;
            this.L_tabs.SelectedIndexChanged += new EventHandler(this.L_tabs_SelectedIndexChanged);
            // splitter1
            this.splitter1.Dock = DockStyle.Left;
            // treeHeader
            this.treeHeader.Dock = DockStyle.Fill;
            // btnClose
            this.btnClose.Text = "Закрыть";
            this.btnClose.SetBounds(8, 6, 90, 26);
            this.btnClose.DialogResult = DialogResult.Cancel;
            // panel1
            this.panel1.Dock = DockStyle.Bottom;
            this.panel1.Height = 38;
            this.panel1.Controls.Add(this.btnClose);
            // FrmTabConstr
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(560, 380);
            this.Controls.Add(this.treeHeader);
            this.Controls.Add(this.splitter1);
            this.Controls.Add(this.L_tabs);
            this.Controls.Add(this.panel1);
            this.Text = "Конструктор таблиц";
            this.ShowInTaskbar = false;
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
