/*
 * Builds an AutoCAD table header from a tree of TabHeader nodes and fills the rows below it with
 * values taken from DataColdec records. CellData holds one cell's value, field and formatting,
 * turns the value into text, and estimates the text's width and height. TabShapka keeps the
 * headers in its cells list. SetSize must run before CraeteTable, because the table is sized from
 * Rows and Cols. CraeteTable merges the header cells by walking the tree from root, gives every
 * field header one value per sorted record, and then writes those values below the header rows.
 * The same header tree can also be shown in a WinForms TreeView.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.Colors;

using psm_cfunc;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
using melrevio;
namespace midavan
{
    [Serializable]
    public class CellData
    {
        public Formating frm;
        public FieldData Field;
        public object value;
        /// <summary>
        /// Ints are printed unsigned, doubles are rounded to Field.Rnd digits and strings are
        /// returned as they are. Any other value, null included, falls back to Field.defval.
        /// </summary>
        public string Data()
        {
            if (value is int)
                return Convert.ToUInt32(value).ToString();
            else
                if (value is double)
                return Math.Round(Convert.ToDouble(value), Field.Rnd).ToString();
            else
                if (value is string)
                return (value as string).ToString();
            return Field.defval;


        }
        public CellData()
        {
            frm = new Formating();
        }
        public CellData(FieldData f, object val, Formating frmt = null)
        {
            Field = f;
            value = val;
            frm = frmt == null ? new Formating() : frmt;

        }
        /// <summary>
        /// Writes the text into the cell and raises wMax and hMax to the estimated text size. For
        /// "ABC" with htxt 2.5, the width is (3+1)*2.5 = 10. When the text is vertical, the height
        /// is 3*1.25 = 3.75. Any exception inside is swallowed, so a failed cell keeps the previous
        /// maxima.
        /// </summary>
        public void SetFormatData(Cell cell, ref double wMax, ref double hMax)
        {
            try
            {
                cell.Contents.Add();
                cell.Contents[0].TextString = this.Data();
                cell.Contents[0].ContentColor = Color.FromColorIndex(ColorMethod.ByColor, frm.color);
                cell.Contents[0].Rotation = frm.isVertical ? Math.PI / 2 : 0;
                Double th = 2.5;
                try { th = frm.htxt; } catch { };
                cell.Contents[0].TextHeight = th;
                cell.Alignment = CellAlignment.MiddleCenter;
                Double w = (this.Data().Length + 1) * frm.htxt;
                if (frm.isVertical)
                {
                    Double h = this.Data().Length * (frm.htxt / 2);
                    hMax = Math.Max(hMax, h);
                }
                wMax = Math.Max(wMax, w);

            }
            catch { }
        }
    }

    [Serializable]
    public class TabShapka
    {
        public TabHeader root;
        public List<TabHeader> cells;
        public int Rows = 0, Cols = 0;
        public TabShapka() { }

        /// <summary>
        /// Only headers that are field cells are searched. The match is a substring test on the
        /// field name.
        /// </summary>
        public bool isExistField(String NameParam)
        {
            List<TabHeader> data = cells.FindAll(x => x.isCellField());
            return data.Find(x => x.Hdata.Field.Name.IndexOf(NameParam) != -1) != null;
            
        }
        /// <summary>
        /// Finds the node's header by comparing display text, so with duplicate texts the first
        /// match is used. Top-level headers are those whose parentID is "-1".
        /// </summary>
        public void loadTree(TreeView tree, TreeNode tvi)
        {

            String idCur = tvi == null ? "-1" : this.cells.First(x => x.Hdata.Data() == tvi.Text).ID;

            foreach (TabHeader hdr in this.cells.Where(x => x.parentID == idCur))
            {
                TreeNode item = new TreeNode() { Text = hdr.Hdata.Data() };
                TreeNodeCollection nodes = (tvi == null ? tree.Nodes : tvi.Nodes);
                nodes.Add(item);
                loadTree(tree, item);
            }
        }

        /// <summary>
        /// Moves the children of the first top node up to the top level as clones, then removes
        /// that first node.
        /// </summary>
        public void ReloadFromRoot(TreeView tv)
        {
            foreach (TreeNode n in tv.Nodes[0].Nodes)
                tv.Nodes.Add(n.Clone() as TreeNode);
            tv.Nodes[0].Remove();
        }
        public TabShapka(string Header)
        {
            cells = new List<TabHeader>();
            root = new TabHeader(Header, 0, this, "-1", null, null);
        }


        /// <summary>
        /// Rows becomes the deepest header level. Cols is counted only from headers that have no
        /// parent.
        /// </summary>
        public void SetSize()
        {
            foreach (TabHeader hdr in cells)
            {
                Rows = Math.Max(Rows, hdr.Level());
                if (hdr.parent == null)
                    hdr.CountColumn(ref Cols);
            }
        }
        /// <summary>
        /// Header row indexes are Level()-1. A header spanning several columns is merged across
        /// them. A single-column header is merged down to the last header row: with Rows 4, a leaf
        /// at level 2 covers rows 1 to 3.
        /// </summary>
        public void CellUnion(Table tab, TabHeader CurrRoot)
        {
            if (CurrRoot.GrpSubLevel == null)
                return;
            int RowsCount = this.Rows - 1;
            // Index is the header row, and -1 marks rows that have no measured width yet.
            Double[] wMax = new Double[20]; Double hMax = -1;
            for (int i = 0; i < wMax.Length; i++)
                wMax[i] = -1;
            
            foreach (TabHeader hdr in CurrRoot.GrpSubLevel)
            {
                int curRow = hdr.Level() - 1;
                int CurColumn = hdr.Left();
                int Horz_len = hdr.MaxColumn();
                if (Horz_len > 1)
                    tab.MergeCells(CellRange.Create(tab, curRow, CurColumn, curRow, CurColumn + Horz_len - 1));
                else 
                    if (RowsCount - curRow > 0) //есть остаток по вертикали
                    tab.MergeCells(CellRange.Create(tab, curRow, CurColumn, RowsCount, CurColumn));

                Cell cell = null;
                cell = tab.Cells[curRow, CurColumn];
                hdr.Hdata.SetFormatData(cell, ref wMax[curRow], ref hMax);
                CellUnion(tab, hdr);

            }
            try { 
            // Each measured row from index 3 onward gets its height set to the widest text found
            // in that row.
            for(int i=3; i< wMax.Length; i++)
            if (wMax[i] != -1)
                tab.Rows[i].Height = wMax[i];
            }catch {
            }
        }
        /// <summary>
        /// Grupa picks which material test applies, and any value other than 1, 2 or 3 adds
        /// nothing. The HashSet keeps each Marka only once, and each one becomes a child header of
        /// Parent.
        /// </summary>
        public void EditDynamicCell(List<DataColdec> cols, FieldData Fld, int Grupa, TabHeader Parent, Formating frmt)
        {
            if (cols == null)
                return;
            var names = new HashSet<string>();
            foreach (DataColdec col in cols)
                foreach (Vallevo_Izdelie detal in col.Materials)
                {
                    if (Grupa == 1 && detal.isBodyKamera())
                        names.Add(detal.Marka);
                    if (Grupa == 2 && detal.isGorlRing())
                        names.Add(detal.Marka);
                    if (Grupa == 3 && detal.isOUE())
                        names.Add(detal.Marka);
                }
            foreach (String s in names)
            {
                TabHeader fld = new TabHeader(s, 0, this, Parent.ID, Fld,frmt);
                Parent.Add(ref fld);
            }
        }
        public Table CraeteTable(List<DataColdec> cols, Point3d pnt)
        {
            if (cols == null)
                return null;
            Table tab = new Table();
            tab.SetSize(this.Rows, this.Cols);

            CellUnion(tab, this.root);
            List<TabHeader> lst = cells.FindAll(x => x.isCellField());
            // Records are sorted by Col_Number after StringFuntion.Noramlize_Zero_Digit with width
            // 5. Each field header then gets one value per record, in this order.
            cols = cols.OrderBy(x => StringFuntion.Noramlize_Zero_Digit(x.Col_Number, 5)).ToList();
            if (cols != null)
                foreach (DataColdec rl in cols)
                {
                    foreach (TabHeader fld in lst)
                        fld.AddData(fld.Hdata.Field.getData_Info(rl), null);
                }

            tab.Position = pnt;
            FillData(tab);
            return tab;
        }

        public void FillData(Table tab)
        {
            // The table grows by the number of values in the first filled header. Data starts at
            // row Rows, just below the header.
            List<TabHeader> listcell = cells.FindAll(x => x.data != null);
            if (listcell == null)
                return;
            if (listcell.Count == 0)
                return;
            tab.SetSize(tab.Rows.Count + listcell[0].data.Count, tab.Columns.Count);
            int curRow = Rows;
            foreach (TabHeader hdr in listcell)
                hdr.FillData(tab, curRow, hdr.Left());
        }

    }

}
