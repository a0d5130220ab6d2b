/*
 * Shows a dialog that lists the trasses of psm_Vars.PrTrasses in a checkable tree, with one root
 * for each distinct TypeCommWork() value and the trasses as its children. The property grid edits
 * a SetInitDataCommunic held by each root. Checking nodes copies the check state into
 * Trassa.SelectTree and rebuilds each root's Trss list. Clicking bOK runs EXECUTE for each root in
 * tree order. EXECUTE writes the root's settings into every pipe of the listed trasses, can match
 * each trass start to a point on another trass of the same TypeComm, and saves the trass.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using obmevel.psm_knl.psm_Global;
using obmevel.psm_knl.psm_Kernel;
using milevo;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
namespace psm_cfunc
{
    /// <summary>
    /// Each root node's Tag is a SetInitDataCommunic and each child node's Tag is the Trassa it
    /// shows; the handlers below rely on this two-level layout.
    /// </summary>
    public class FrmStartData:Form
    {
        public FrmStartData()
        {
            InitializeComponent();
        }

        private void button2_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void FrmStartData_Load(object sender, EventArgs e)
        {
            // An empty key turns filtering off, so the tree first shows every trass.
            LOAD_TRS("");
        }

        private void TrassaTree_AfterCheck_1(object sender, TreeViewEventArgs e)
        {
            // SELECT_NODES runs first so a root's new check state reaches its children before
            // SELECT_TRASSES reads the children's states. Setting a child's Checked raises
            // AfterCheck again for that child; it is level 1, so the check does not spread any
            // further.
            this.SELECT_NODES(e.Node);
            this.SELECT_TRASSES(e.Node);
        }


        private void button1_Click(object sender, EventArgs e)
        {
            // Each root's setter carries its own parameters and trass list, so the groups are
            // processed one after another.
            foreach (TreeNode n in TrassaTree.Nodes)            
                EXECUTE(n.Tag as SetInitDataCommunic);
        }

        private void txtKey_TextChanged(object sender, EventArgs e)
        {
            // Trimmed so spaces typed around the key do not change the match.
            string seaed = (sender as TextBox).Text.Trim();
            LOAD_TRS(seaed);
        }
        private void LOAD_TRS(string key)
        {
            List<Trassa> lst = new List<Trassa>();
            lst.AddRange((psm_Vars.PrTrasses as Trasses).ToList());
            // This is a case-insensitive substring match on SolutionName: a key of "main" keeps a
            // trass named "MAIN-2".
            if (key != "")   lst = lst.FindAll(x => x.SolutionName.ToUpper().IndexOf(key.ToUpper()) != -1);
            TrassaTree.Nodes.Clear();
            if (lst == null) return;
            // The set drops repeated type names, so the filtered list gives exactly one root for
            // each type.
            HashSet<string> hst = new HashSet<string>();
            foreach (Trassa trss in lst)
                hst.Add(trss.TypeCommWork());

            List<TreeNode> tmp = new List<TreeNode>();
            foreach(var item in hst)
            {
                TreeNode temp = new TreeNode(item);
                // Every rebuild, including each keystroke in the filter box, creates a new setter
                // for each root, so earlier grid edits are not carried over.
                temp.Tag = new SetInitDataCommunic(new Communic(), item);
                tmp.Add(temp);
            }

            foreach (Trassa item in lst)
            {
                TreeNode nd = tmp.Find(x => x.Text == item.TypeCommWork());
                if(nd!=null)
                {
                    var tn = new TreeNode();
                    tn.Tag = item;
                    tn.Text = item.SolutionName;
                    // This restores the check state saved earlier in SelectTree.
                    tn.Checked = item.SelectTree;
                    nd.Nodes.Add(tn);
                }                    
            }
            foreach (TreeNode item in tmp)            
                TrassaTree.Nodes.Add(item);
            
            TrassaTree.ExpandAll();
        }

        /// <summary>
        /// Collects the trasses of the given TypeComm from PrTrasses, then from SvTrasses.
        /// </summary>
        public List<Trassa> CreateGlobalListTrasses(string type)
        {
            List<Trassa> commlst = new List<Trassa>();
            List<Trassa> prlst = (psm_Vars.PrTrasses as Trasses).ToList();
            List<Trassa> svlst = (psm_Vars.SvTrasses as Trasses).ToList();
            List<Trassa> s1 = prlst.FindAll(x => x.TypeComm == type);
            List<Trassa> s2 = svlst.FindAll(x => x.TypeComm == type);
            if (s1 != null) commlst.AddRange(s1);
            if (s2 != null) commlst.AddRange(s2);
            return commlst;
        }


        /// <summary>
        /// Looks for another trass of the same type, or a remote solution, whose axis passes
        /// through vvod's first point. It compares x and y rounded to one decimal: 10.04 and 9.96
        /// both give 10.0 and match, while 10.04 and 10.06 do not. On a match it increments v and
        /// tries to move vertex 0 of vvod's entity to the exact point. If that succeeds, it copies
        /// the point into vvod.AXE and increments correctPnt. It then returns the matched pipe's
        /// height; -9999 means no match was found.
        /// </summary>
        public double find_vvod_in_MyMagistral_in_LEFT(ref Trassa vvod,ref int v, ref int correctPnt)
        {
            List<Trassa> psm_commlst = CreateGlobalListTrasses(vvod.TypeComm);
            foreach (Trassa tr in psm_commlst)
            {
                if (tr.AXE != null)
                    if (tr.TypeComm == vvod.TypeComm && (tr.RemoteSolution || tr.AXE.ID != vvod.AXE.ID))
                    {
                        piket last = null;
                        vvod.AXE.Reset();
                        piket p1 = vvod.AXE;
                        // ind counts the steps through tr's axis and is used as the index into
                        // tr.Trubs.
                        int ind = 0;
                        tr.AXE.Reset();
                        while (tr.AXE.MoveNext())
                        {
                            if (Math.Round(p1.x, 1) ==Math.Round( tr.AXE.Current.x, 1) && Math.Round( p1.y, 1) ==Math.Round( tr.AXE.Current.y, 1))
                            {
                                v++;
                                try
                                {
                                    if(acad_Func.SetVertex_EntByHandle(vvod.AXE.ID, 0, new Point2d(tr.AXE.Current.x, tr.AXE.Current.y)))
                                    {
                                        vvod.AXE.x = tr.AXE.Current.x;
                                        vvod.AXE.y = tr.AXE.Current.y;
                                        correctPnt++;
                                    }                                    
                                    return tr.Trubs[ind].AXE.H1.H;
                                }
                                catch
                                { 
                                }
                            }
                            ind++;
                            // When the current point's base has no base of its own, that base is
                            // the end of the chain; it is kept in last so the end point can be
                            // checked after the loop.
                            if (tr.AXE.Current.GetBase().GetBase() == null) last = tr.AXE.Current.GetBase();
                        }
                        if (last != null)
                            if (Math.Round(p1.x, 1) == Math.Round(last.x, 1) && Math.Round(p1.y, 1) == Math.Round(last.y, 1))
                            {
                              v++;
                              if (acad_Func.SetVertex_EntByHandle(vvod.AXE.ID, 0, new Point2d(last.x, last.y))) 
                              {
                                  vvod.AXE.x = last.x;
                                  vvod.AXE.y = last.y;
                                  correctPnt++;
                              }
                              // A match at the end point takes its height from the base point of
                              // the last pipe's axis.
                              return tr.Trubs[tr.Trubs.Count-1].AXE.GetBase().H1.H;
                            }
                    }
            }
            // EXECUTE tests for this exact value to tell that no match was found.
            return -9999;
        }

        private void EXECUTE(SetInitDataCommunic setter)
        {

            int v = 0;
            int v2 = 0;
            int correctPnt = 0;
            for (int t = 0; t < setter.Trss.Count; t++)
            {
                Trassa tmp = setter.Trss[t];
                tmp.CALC_BLACK_ZEM();
                string otm = tmp.Type_Otm;
                // Every processed trass gets Type_Otm "верх", and its plug setting is reset before
                // the connection types choose the plug ends.
                tmp.Type_Otm = "верх";
                tmp.Zaglushka = "Нет";

                bool dch1 = setter.TypeConnect1 == "Заглушка";
                bool dch2 = setter.TypeConnect2 == "Заглушка";

                // If both ends are set to "Заглушка", plugs go at both ends; otherwise the plug
                // goes only at the end that asks for one.
                if (dch1 && dch2) tmp.Zaglushka = "В начале и в конце трассы";
                else if (dch1) tmp.Zaglushka = "В начале трассы";
                else if (dch2) tmp.Zaglushka = "В конце трассы";
                bool cd1 = setter.TypeConnect1 == "Цокольный ввод";
                bool cd2 = setter.TypeConnect2 == "Цокольный ввод";

                for (int y = 0; y < tmp.Trubs.Count; y++)
                {
                    Communic comm = tmp.Trubs[y];
                    comm.Podsypka = setter.HPesok;
                    comm.MyTrassa = tmp;
                    comm.Mater = setter.Mater;

                    EditorCommunic ed = new EditorCommunic(ref comm);
                    ed.SETTER_DIA(setter.Dia);

                    // Zal1 touches only the first pipe and Zal2 only the last, and 0 leaves a
                    // depth unchanged; a one-pipe trass gets both.
                    if (setter.Zal1 != 0 && y == 0) ed.SET_ZAL_LEFT(setter.Zal1.ToString());
                    if (setter.Zal2 != 0 && y == tmp.Trubs.Count - 1)
                    {
                        ed.SET_ZAL_RIGHT(setter.Zal2.ToString());
                        if (cd2)
                        {
                            v2++;
                            // For example, a base height of 120.0 with Zal2 = 1.5 gives 120.0 +
                            // 1.5 + 0.5 = 122.0.
                            double tmpH = comm.AXE.GetBase().H1.H + setter.Zal2 + 0.5;
                            tmp.SET_GAZ_VVOD_RIGHT(tmpH, setter.Dia);
                        }
                    }               

                    // The search runs once per trass. If it finds nothing, a circle of radius 0.2
                    // with ColorIndex 1 is drawn at the trass start.
                    if (y == 0 && setter.FndConnect1 == "Да")
                    {
                        double fh = find_vvod_in_MyMagistral_in_LEFT(ref tmp,ref v,ref correctPnt);
                        if (fh != -9999) tmp.Trubs[0].AXE.H1.H = fh;
                        else
                        {
                            Circle mark = new Circle(new Point3d(tmp.AXE.x, tmp.AXE.y, 0), Vector3d.ZAxis, 0.2);
                            mark.ColorIndex = 1;
                            acad_Func.add_Ent(mark);
                        }
                    }
                }

                // _INDEX_PIK is cleared before the main data and segments are saved.
                tmp._INDEX_PIK = "";
                tmp.SaveLocal_MainData();
                tmp.SaveLocal_Data_Segments(false, false, false);
            }
            // The summary appears only when at least one connection point was found.
            if (v > 0)
                MessageBox.Show("Обработано: " + setter.Trss.Count.ToString() + " трасс.\n" +
                  "Найдено: " + v.ToString() + " точек врезки в магистраль!\n" +
                  "Установлено: " + v2.ToString() + " цокольных вводов (заглушек и др.).\n"+
                  "Подогнано точек вводов в плане: "+correctPnt.ToString()+"(из-за неточности в 0,01 ед.)");
            Close();
        }



        private void SELECT_TRASSES(TreeNode Node)
        {
            int s = 0;
            // Each root's Trss is rebuilt from the checked children, and s adds up the counts over
            // all groups.
            foreach (TreeNode Parent in TrassaTree.Nodes)
            {
                SetInitDataCommunic setter = Parent.Tag as SetInitDataCommunic;
                setter.Trss.Clear();
                foreach (TreeNode Node2 in Parent.Nodes)
                {
                    (Node2.Tag as Trassa).SelectTree = Node2.Checked;
                    if (Node2.Checked) setter.Trss.Add(Node2.Tag as Trassa);
                }
                s += setter.Trss.Count;
            }
            SelTrs.Text = "Выбрано: "+s.ToString()+" трасс для установки параметров";
        }

        /// <summary>
        /// Returns true if any root or child is checked; SELECT_NODES uses it to enable bOK.
        /// </summary>
        private bool isAnyCheck()
        {
            foreach (TreeNode Parent in TrassaTree.Nodes)
            {
                if (Parent.Checked) return true;
                foreach (TreeNode Node2 in Parent.Nodes)
                    if (Node2.Checked) return true;
            }
            return false;
        }

        private void SELECT_NODES(TreeNode Node)
        {
            if (Node.Level == 0)
            {
                foreach (TreeNode Node2 in Node.Nodes) 
                    Node2.Checked = Node.Checked;
            }
            // Stores the type of the group that was touched: the root's own text, or the parent's
            // text for a child.
            psm_Vars.ActiveSelType = Node.Level == 0 ? Node.Text : Node.Parent.Text;
            bOK.Enabled = isAnyCheck();
        }

        private void TrassaTree_AfterSelect(object sender, TreeViewEventArgs e)
        {
            // Only roots carry a setter, so selecting a trass leaves the grid empty.
            if (e.Node.Level == 0) 
                SetParams.SelectedObject = e.Node.Tag as SetInitDataCommunic;
            else SetParams.SelectedObject = null;
        }

        private Panel panel2;
        private Button button2;
        private Button bOK;
        private Panel panel1;
        private Label SelTrs;
        private PropertyGrid SetParams;
        private Splitter splitter1;
        private Panel panel3;
        private Panel panel5;
        private TreeView TrassaTree;
        private Panel panel4;
        private TextBox txtKey;
        private Label labfilter;
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Disposes the designer's components container, if one exists, before the base form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Lays out a bottom panel with the count label and buttons, a left panel with the filter
        /// box above the tree, a splitter, and the property grid filling the rest. bOK starts
        /// disabled.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmStartData));
            this.panel2 = new System.Windows.Forms.Panel();
            this.SelTrs = new System.Windows.Forms.Label();
            this.button2 = new System.Windows.Forms.Button();
            this.bOK = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.SetParams = new System.Windows.Forms.PropertyGrid();
            this.splitter1 = new System.Windows.Forms.Splitter();
            this.panel3 = new System.Windows.Forms.Panel();
            this.panel5 = new System.Windows.Forms.Panel();
            this.TrassaTree = new System.Windows.Forms.TreeView();
            this.panel4 = new System.Windows.Forms.Panel();
            this.txtKey = new System.Windows.Forms.TextBox();
            this.labfilter = new System.Windows.Forms.Label();
            this.panel2.SuspendLayout();
            this.panel1.SuspendLayout();
            this.panel3.SuspendLayout();
            this.panel5.SuspendLayout();
            this.panel4.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.SelTrs);
            this.panel2.Controls.Add(this.button2);
            this.panel2.Controls.Add(this.bOK);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel2.Location = new System.Drawing.Point(0, 421);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(552, 50);
            this.panel2.TabIndex = 1;
            // 
            // SelTrs
            // 
            this.SelTrs.AutoSize = true;
            this.SelTrs.Location = new System.Drawing.Point(12, 20);
            this.SelTrs.Name = "SelTrs";
            this.SelTrs.Size = new System.Drawing.Size(0, 13);
            this.SelTrs.TabIndex = 2;
            // 
            // button2
            // 
            this.button2.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.button2.Location = new System.Drawing.Point(465, 15);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(75, 23);
            this.button2.TabIndex = 1;
            this.button2.Text = "Отменить";
            this.button2.UseVisualStyleBackColor = true;
            this.button2.Click += new System.EventHandler(this.button2_Click);
            // 
            // bOK
            // 
            this.bOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.bOK.Enabled = false;
            this.bOK.Location = new System.Drawing.Point(384, 15);
            this.bOK.Name = "bOK";
            this.bOK.Size = new System.Drawing.Size(75, 23);
            this.bOK.TabIndex = 0;
            this.bOK.Text = "Установить";
            this.bOK.UseVisualStyleBackColor = true;
            this.bOK.Click += new System.EventHandler(this.button1_Click);
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.SetParams);
            this.panel1.Controls.Add(this.splitter1);
            this.panel1.Controls.Add(this.panel3);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(552, 421);
            this.panel1.TabIndex = 2;
            // 
            // SetParams
            // 
            this.SetParams.CategoryForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(128)))), ((int)(((byte)(255)))));
            this.SetParams.Dock = System.Windows.Forms.DockStyle.Fill;
            this.SetParams.Location = new System.Drawing.Point(220, 0);
            this.SetParams.Name = "SetParams";
            this.SetParams.Size = new System.Drawing.Size(332, 421);
            this.SetParams.TabIndex = 2;
            // 
            // splitter1
            // 
            this.splitter1.Location = new System.Drawing.Point(217, 0);
            this.splitter1.Name = "splitter1";
            this.splitter1.Size = new System.Drawing.Size(3, 421);
            this.splitter1.TabIndex = 1;
            this.splitter1.TabStop = false;
            // 
            // panel3
            // 
            this.panel3.Controls.Add(this.panel5);
            this.panel3.Controls.Add(this.panel4);
            this.panel3.Dock = System.Windows.Forms.DockStyle.Left;
            this.panel3.Location = new System.Drawing.Point(0, 0);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(217, 421);
            this.panel3.TabIndex = 0;
            // 
            // panel5
            // 
            this.panel5.Controls.Add(this.TrassaTree);
            this.panel5.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel5.Location = new System.Drawing.Point(0, 31);
            this.panel5.Name = "panel5";
            this.panel5.Size = new System.Drawing.Size(217, 390);
            this.panel5.TabIndex = 1;
            // 
            // TrassaTree
            // 
            this.TrassaTree.CheckBoxes = true;
            this.TrassaTree.Dock = System.Windows.Forms.DockStyle.Fill;
            this.TrassaTree.Location = new System.Drawing.Point(0, 0);
            this.TrassaTree.Name = "TrassaTree";
            this.TrassaTree.Size = new System.Drawing.Size(217, 390);
            this.TrassaTree.TabIndex = 0;
            this.TrassaTree.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.TrassaTree_AfterCheck_1);
            this.TrassaTree.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.TrassaTree_AfterSelect);
            // 
            // panel4
            // 
            this.panel4.Controls.Add(this.txtKey);
            this.panel4.Controls.Add(this.labfilter);
            this.panel4.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel4.Location = new System.Drawing.Point(0, 0);
            this.panel4.Name = "panel4";
            this.panel4.Size = new System.Drawing.Size(217, 31);
            this.panel4.TabIndex = 0;
            // 
            // txtKey
            // 
            this.txtKey.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtKey.Location = new System.Drawing.Point(59, 5);
            this.txtKey.Name = "txtKey";
            this.txtKey.Size = new System.Drawing.Size(152, 20);
            this.txtKey.TabIndex = 1;
            this.txtKey.TextChanged += new System.EventHandler(this.txtKey_TextChanged);
            // 
            // labfilter
            // 
            this.labfilter.AutoSize = true;
            this.labfilter.Location = new System.Drawing.Point(12, 9);
            this.labfilter.Name = "labfilter";
            this.labfilter.Size = new System.Drawing.Size(41, 13);
            this.labfilter.TabIndex = 0;
            this.labfilter.Text = "Найти:";
            // 
            // FrmStartData
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(552, 471);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.panel2);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "FrmStartData";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Установка начальных параметров сетям";
            this.Load += new System.EventHandler(this.FrmStartData_Load);
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel3.ResumeLayout(false);
            this.panel5.ResumeLayout(false);
            this.panel4.ResumeLayout(false);
            this.panel4.PerformLayout();
            this.ResumeLayout(false);

        }
    
    }
}
