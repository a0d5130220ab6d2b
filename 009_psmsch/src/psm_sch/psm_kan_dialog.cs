/*
 * Dialog that shows the last calculated scheme as a tree and lets one flow at a time be edited in
 * a property grid. Each outlet flow, one whose end node has no outputs, becomes a root "Сток n"
 * node. Below it the tree grows upstream through the start node's inputs. Selecting a section
 * shows its Potok in the grid. Editing QSource or hStok writes it to the flow's entity xdata
 * through psm_console.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using milevo;
using Autodesk.AutoCAD.Geometry;
namespace psm_sch
{
    public partial class psm_kan_dialog : Form
    {
        /// <summary>
        /// Counters for node captions; they are not reset, so numbering runs on across every
        /// LoadData call on one dialog.
        /// </summary>
        private int num = 0;
        private int st = 0;
        public psm_kan_dialog()
        {
            InitializeComponent();
            this.LoadData();
        }
        #region Tree functions
        private const string RootName = "Участок";
        public void LoadData()
        {
            psm_Shema shema = psm_console.sh;
            if (shema == null)
                return;
            // Outlets are flows whose end node has no outgoing flows.
            List<Potok> potoks = shema.pts.FindAll(x => x.n2.Output.Count == 0);

            if (potoks != null)
            {
                foreach (Potok p in potoks)
                {
                    // Добавляем в TreeData родительский элемент Сток
                    TreeNode parent = new TreeNode("Сток " + (++st));
                    // Draws a small marker circle at each outlet's end point every time the tree
                    // is loaded.
                    Autodesk.AutoCAD.DatabaseServices.Ellipse mark = acad_Func.CreateEllipse(new Point3d(p.end.x, p.end.y, 0), 1, 1);
                    acad_Func.add_Ent(mark);
                    CreateItems(p, parent);
                    TreeData.Nodes.Add(parent);
                }
            }
            TreeData.ExpandAll();
        }
        /// <summary>
        /// Вспомогательная функция. Создает из пазанного в parent Potok а
        /// дочерние участки(элементы дерева) на основе входных потоков p
        /// </summary>
        /// <param name="p">Самый первый узел.Должен быть конец расчетного участка</param>
        /// <param name="parent">Весь список собранных узлов</param>
        public void CreateItems(Potok p, TreeNode parent)
        {
            // Создаем новый объект и добавляем его в список данных
            TreeNode item = new TreeNode("Участок " + (++num) + " [d " + p.SelectPipe.DiamOuter.ToString() + "мм]");
            item.Tag = p;
            // Recursion goes upstream and stops at flows whose start node has no inputs.
            foreach (Potok var in p.n1.Input)
                this.CreateItems(var, item);
            // Добавляем созданный объект в список родительских объектов.
            parent.Nodes.Add(item);
        }
        #endregion
        #region Events
        private void TreeData_AfterSelect(object sender, TreeViewEventArgs e)
        {
            if (e.Node != null)
            {
                // Root "Сток" nodes have no Tag, so selecting one clears the grid.
                pgData.SelectedObject = e.Node.Tag;
            }
        }
        private void pgData_PropertyValueChanged(object sender, PropertyValueChangedEventArgs e)
        {
            if (pgData.SelectedObject == null)
                return;
            if (pgData.SelectedObject is Potok)
            {
                Potok pot = pgData.SelectedObject as Potok;
                Autodesk.AutoCAD.DatabaseServices.Entity ent = null;
                Autodesk.AutoCAD.ApplicationServices.Document dd = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                acad_Func.get_obj_ByHandle(pot.PrimitiveID, dd, ref ent);
                // If the entity is not found, the edit stays only on the in-memory Potok.
                if (ent != null)
                {
                    string propName = e.ChangedItem.PropertyDescriptor.Name;
                    if (propName == "QSource")
                        psm_console.acadnet_Potok_Xdata_Write(pot, (double)e.ChangedItem.Value);
                    // hStok is copied to the flow first because the xdata writer reads it from the
                    // flow; it is written together with the current QSource.
                    if (propName == "hStok")
                    {
                        pot.hStok = (double)e.ChangedItem.Value;
                        psm_console.acadnet_Potok_Xdata_Write(pot, pot.QSource);
                    }
                }
            }
        }
        #endregion

        private void pgData_Click(object sender, EventArgs e)
        {
            
        }
    }
}
