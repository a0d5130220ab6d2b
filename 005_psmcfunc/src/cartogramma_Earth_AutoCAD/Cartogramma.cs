/*
 * Draws an earthwork cartogram into the active AutoCAD drawing from a two-dimensional grid of
 * Figura cells. The constructor imports the blocks of a resource drawing and stores the cell size
 * and a polyline. The caller must assign figuras before acadReport runs. acadReport creates its
 * layers and, cell by cell, adds outlines, volume and area texts, divider lines and contour
 * polylines. It then adds elevation multileaders for the collected nodes and finally three summary
 * tables, which are built by VTab and filled through SetCellTabText. INSERT_CARTOGRAMMA_PIKET
 * places a block at a single piket and fills its attributes through
 * acadnet_primitive_SetAttributeText.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using System.Drawing;
using System.Net;
using System.Dynamic;

using obmevel.psm_knl;
using milevo;

using Autodesk;
using Autodesk.AutoCAD;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Colors;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;

namespace cartogramma_Earth_AutoCAD
{
    public class Cartogramma
    {
        //методы...*****************************************
        public void INSERT_CARTOGRAMMA_PIKET(psm_Kernel.piket ph,double rot)
        {
            ObjectId oidblockdef = new ObjectId();
            // The id of the block definition named psm_kartogramma_piket is returned through the
            // ref argument.
            bool br=milevo.acad_Func.acadnet_Blocks_AddByName_("psm_kartogramma_piket", ref oidblockdef, false);
            // The piket is cast to psm_point2d to read its x and y, and the insertion point gets Z
            // = 0.
            BlockReference blkRef = new BlockReference(new Point3d(((psm_Kernel.psm_point2d)ph).x,((psm_Kernel.psm_point2d)ph).y,0.00),oidblockdef);

            // The angle is negated, so a positive rot turns the block clockwise in AutoCAD's
            // counterclockwise convention.
            blkRef.Rotation = -rot;

            // The reference must be in the database and have an ObjectId before its attributes can
            // be opened and appended in a transaction.
            ObjectId idblkRef = milevo.acad_Func.add_Ent(blkRef);
            acadnet_primitive_SetAttributeText(idblkRef,ph);
            return;
        }

        /// <summary>
        /// Opens the inserted reference and walks its block definition. For each attribute
        /// definition whose tag is recognised and whose text comes out non-empty, it creates and
        /// appends one attribute reference, all in a single transaction.
        /// </summary>
        public void acadnet_primitive_SetAttributeText(ObjectId idblkRef, psm_Kernel.piket ph)
        {
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;

            // The lock allows the database to be written even when the call does not come from a
            // command of this document.
            using (doc.LockDocument())
            {
                using (Autodesk.AutoCAD.DatabaseServices.Transaction tr = db.TransactionManager.StartTransaction())
                {
                    BlockReference blk = (BlockReference)tr.GetObject(idblkRef, OpenMode.ForWrite);

                    BlockTableRecord btr;

                    // For a dynamic block the attribute definitions are taken from the dynamic
                    // definition, not from the anonymous record the reference may point to.
                    if (blk.IsDynamicBlock)
                        btr = (BlockTableRecord)tr.GetObject(blk.DynamicBlockTableRecord, OpenMode.ForWrite);
                    else
                        btr = (BlockTableRecord)tr.GetObject(blk.BlockTableRecord, OpenMode.ForWrite);

                    foreach (ObjectId id in btr)
                    {
                        Entity entity = (Entity)tr.GetObject(id, OpenMode.ForWrite);
                        if (entity is AttributeDefinition)
                        {
                            AttributeDefinition attDef = entity as AttributeDefinition;
                            String Text = "";

                            // Each tag reads a different value: ОТМ_ПЛАН reads H2, ОТМ_СУЩ reads
                            // H1 and РАЗН_ОТМ reads sDH(). Every dot in the text is replaced by a
                            // comma.
                            if (attDef.Tag == "ОТМ_ПЛАН")
                            {
                                if (ph.H2 != null)
                                {
                                    Text = ph.H2.FH(false, "#.00").Replace(".", ",");
                                }
                            }
                            if (attDef.Tag == "ОТМ_СУЩ")
                            {
                                if (ph.H1 != null)
                                {
                                    Text = ph.H1.FH(false, "#.00").Replace(".", ",");
                                }
                            }
                            if (attDef.Tag == "РАЗН_ОТМ")
                                Text = ph.sDH().Replace(".", ",");

                            // If H1 or H2 is null, or the tag is not one of the three, no
                            // attribute reference is created for that definition.
                            if (Text != "")
                            {
                                AttributeReference attref = new AttributeReference();
                                attref.Visible = true;
                                // Copies the definition's properties into the reference,
                                // transformed by the block's scale, rotation and position.
                                attref.SetAttributeFromBlock(attDef, blk.BlockTransform);
                                attref.TextString = Text;
                                // Position is then set to the definition's position
                                // transformed by the block.
                                attref.Position = attDef.Position.TransformBy(blk.BlockTransform);

                                blk.AttributeCollection.AppendAttribute(attref);
                                // Without this registration the new attribute would not become
                                // part of the database when the transaction commits.
                                tr.AddNewlyCreatedDBObject(attref, true);
                            }
                        }
                    }

                    tr.Commit();
                }
            }
        }
        
        /// <summary>
        /// Ang and basePnt are passed to every text, and they rotate the divider lines. All
        /// geometry is added to the current drawing, and nothing is returned.
        /// </summary>
        public void acadReport(double Ang,Autodesk.AutoCAD.Geometry.Point3d basePnt)
        {
            List<psm_Kernel.piket> piketsTXTOtm = new List<psm_Kernel.piket>();
            int szRows = figuras.GetLength(0);
            int szCols = figuras.GetLength(1);
            string id_TXT_KO = "TXT_BLNS";
            milevo.acad_Func.acadnet_add_Layer(id_TXT_KO);
            string id_TXT_OTM_RED = "TXT_CART_OTM_RED";
            string id_TXT_OTM_BLK = "TXT_CART_OTM_BLK";
            string id_TXT_OTM_RAZ = "TXT_CART_OTM_RAZ";
            string id_contur_otkos = "PSM_CONTUR_OTKOS";
            string id_contur_area = "PSM_CONTUR_AREA";
            milevo.acad_Func.acadnet_add_Layer(id_TXT_OTM_RED);
            milevo.acad_Func.acadnet_add_Layer(id_TXT_OTM_BLK);
            milevo.acad_Func.acadnet_add_Layer(id_TXT_OTM_RAZ);
            milevo.acad_Func.acadnet_add_Layer(id_contur_otkos);
            milevo.acad_Func.acadnet_add_Layer(id_contur_area);
            milevo.acad_Func.acadnet_add_Layer(id_TXT_KO);
            for (int i = 0; i < szRows; i++)
            {
                for (int j = 0; j < szCols; j++)
                {
                    Figura f = figuras[i, j];
                    // Every comparison and label below uses values rounded to two decimals, not
                    // the raw volumes.
                    double decVol = Math.Round(f.Volume(), 2);
                    double decVol_Otkos = Math.Round(f.Volume_Otkos(), 2);
                    double decArea = Math.Round(f.AREA(), 2);
                    double decArea_Otkos = Math.Round(f.AREA_OTKOS(), 2);
                    string strArea = decArea.ToString();
                    // The area label shows the area without the slope part, with the slope area in
                    // brackets. For example, area 40 with slope area 6 gives "34(6)". Values come
                    // from ToString, so the decimal separator follows the current culture.
                    if (decArea_Otkos > 0) strArea = (decArea - decArea_Otkos).ToString() + "(" + decArea_Otkos.ToString() + ")";
                    string strVol = decVol.ToString();
                    // Unlike the area label, the slope volume is appended and not subtracted. For
                    // example, 12.5 with a slope volume of 3 gives "12.5(3)".
                    if (decVol_Otkos > 0) strVol = strVol + "(" + decVol_Otkos.ToString() + ")";
                    // Cells whose rounded volume is 0.021 or less, which includes every negative
                    // volume, get no outline, volume text, divider line or area text.
                    if (decVol > 0.021)
                    {
                        milevo.acad_Func.add_Ent(f.quPL);

                        milevo.acad_Func.Add_Text(f.Centr(1.75), strVol, 1.25, id_TXT_KO, 7, TextHorizontalMode.TextMid, Ang, basePnt);

                        // линия разделения
                        Line ln = new Line();
                        // The divider is 6 units long and centred horizontally on Centr(0.00). It
                        // is then rotated by Ang about basePnt to match the rotated texts.
                        ln.StartPoint = new Point3d(((psm_Kernel.psm_point2d)f.Centr(0.00)).x - 3.00, ((psm_Kernel.psm_point2d)f.Centr(0.00)).y, 0.00);
                        ln.EndPoint = new Point3d(((psm_Kernel.psm_point2d)f.Centr(0.00)).x + 3.00, ((psm_Kernel.psm_point2d)f.Centr(0.00)).y, 0.00);
                        ln.TransformBy(Matrix3d.Rotation(Ang, Vector3d.ZAxis, basePnt));
                        milevo.acad_Func.add_Ent(ln);
                    }
                    // площадь
                    if (decVol > 0.021)
                        milevo.acad_Func.Add_Text(f.Centr(-2.00), strArea, 1.25, id_TXT_KO, 7, TextHorizontalMode.TextCenter, Ang ,basePnt);

                    // Slope nodes are collected before grid nodes. isAddNode keeps a node when
                    // either neighbour lies more than 1.5 away, and it always keeps the first and
                    // last node.
                    int index = 0;

                    foreach (psm_Kernel.piket p in f.nodesOtkos)
                    {
                        if (isAddNode(index, f.nodesOtkos, 1.5))
                        {
                            piketsTXTOtm.Add(p);
                        }
                        index++;
                    }

                    index = 0;

                    foreach (psm_Kernel.piket p in f.nodes)
                    {
                        if (isAddNode(index, f.nodes, 1.5))
                        {
                            piketsTXTOtm.Add(p);
                        }
                        index++;
                    }
                    
                    // Any node whose 2D position is not yet matched by PntEqual2D is appended, so
                    // every node of the cell ends up represented in the list.
                    foreach (psm_Kernel.piket p in f.nodesOtkos)
                    {
                        psm_Kernel.piket inList = piketsTXTOtm.Find(x => x.PntEqual2D(p));
                        if (inList == null)
                        {
                            piketsTXTOtm.Add(p);
                        }
                    }

                    foreach (psm_Kernel.piket p in f.nodes)
                    {
                        psm_Kernel.piket inList = piketsTXTOtm.Find(x => x.PntEqual2D(p));
                        if (inList == null)
                        {
                            piketsTXTOtm.Add(p);
                        }
                    }
                    
                        // Cartogram contours go on PSM_CONTUR_AREA and slope contours on
                        // PSM_CONTUR_OTKOS. The layer is assigned before each polyline is added.
                        foreach (Polyline pl in f.plsCart)
                    {
                        pl.Layer = id_contur_area;
                        milevo.acad_Func.add_Ent(pl);
                    }
                    foreach (Polyline pl in f.plsOtkos)
                    {
                        pl.Layer = id_contur_otkos;
                        milevo.acad_Func.add_Ent(pl);
                    }
                }
            }
            // The list accumulates across all cells, so leaders are drawn only after the whole
            // grid has been processed.
            for (int i = 0; i < piketsTXTOtm.Count; i++)
            {
                psm_Kernel.piket p = piketsTXTOtm[i];
                try
                {
                    string z = "-";
                    // If H2 cannot be formatted, the middle line shows "-" instead.
                    try { z = p.H2.FH(false, "#.00"); } catch { }

                    // This is MText: sDH() comes first, then H2 in colour index 1, then, after the
                    // \P paragraph break, H1.
                    string strOTMS = p.sDH() + " " + @"{\C1;" + z + @"}" + @"\P" + p.H1.FH(false, "#.00");

                    MLeader ml = null;
                    // The leader runs from the node to a point offset by (+5, +5). It ignores Ang.
                    milevo.acad_Func.acadnet_add_MLeader(strOTMS, new Point3d(((psm_Kernel.psm_point2d)p).x, ((psm_Kernel.psm_point2d)p).y, 0), new Point3d(((psm_Kernel.psm_point2d)p).x + 5, ((psm_Kernel.psm_point2d)p).y + 5, 0), ref ml);
                    milevo.acad_Func.add_Ent(ml);
                }
                catch { }
            }

            // Per grid row, positive rounded volumes (fill) are summed into s1, and zero or
            // negative ones (cut) into s2. For example, a row with 3, -2 and 0 gives s1 = 3 and s2
            // = -2.
            List<double> summ1 = new List<double>();
            List<double> summ2 = new List<double>();
            for (int i = 0; i < szRows; i++)
            {
                double s1 = 0;
                double s2 = 0;
                for (int j = 0; j < szCols; j++)
                {
                    double decVol = Math.Round(figuras[i, j].Volume(), 2);
                    if (decVol > 0) s1 += decVol; else s2 += decVol;
                }
                summ1.Add(s1);
                summ2.Add(s2);
            }
            List<double> summOtkos1 = new List<double>();
            List<double> summOtkos2 = new List<double>();
            List<double> summIto1 = new List<double>();
            List<double> summIto2 = new List<double>();
            for (int i = 0; i < szRows; i++)
            {
                double s1 = 0;
                double s2 = 0;
                for (int j = 0; j < szCols; j++)
                {
                    double decVol = Math.Round(figuras[i, j].Volume_Otkos(), 2);
                    if (decVol > 0) s1 += decVol; else s2 += decVol;
                }
                summOtkos1.Add(s1);
                summOtkos2.Add(s2);
            }
            // The totals add the site and slope sums row by row. This relies on both list pairs
            // having szRows entries.
            for (int i = 0; i < summ1.Count; i++)
            {
                summIto1.Add (summ1[i] + summOtkos1[i]);
                summIto2.Add(summ2[i] + summOtkos2[i]);
            }
            
            // The three tables share one layout and are shifted down by 0, 20 and 40 units.
            Autodesk.AutoCAD.DatabaseServices.Table tab = VTab(szRows, summ1, summ2,0,1.25,"площадка");
            Autodesk.AutoCAD.DatabaseServices.Table tabOtkos = VTab(szRows, summOtkos1, summOtkos2, 20, 1.25, "откосы");
            Autodesk.AutoCAD.DatabaseServices.Table tabIto = VTab(szRows, summIto1, summIto2, 40, 1.25, "Итого");
            milevo.acad_Func.add_Ent(tab);
            tab.Dispose();
            milevo.acad_Func.add_Ent(tabOtkos);
            tabOtkos.Dispose();
            milevo.acad_Func.add_Ent(tabIto);
            tabIto.Dispose();
            
        }

        /// <summary>
        /// Returns true when either neighbour of node i is farther than ControlLen. For example,
        /// with ControlLen 1.5, distances 1.0 and 2.0 give true, while 1.0 and 1.2 give false. At i
        /// = 0 or the last index, the out-of-range access throws and the catch returns true. Any
        /// other exception also returns true.
        /// </summary>
        public bool isAddNode(int i, List<psm_Kernel.piket> p,double ControlLen)
        {
            double l1 = -1;
            double l2 = -1;
            try
            {
                l1 = p[i - 1].Len(p[i]);
                l2 = p[i + 1].Len(p[i]);

                return (l1 > ControlLen || l2 > ControlLen);
            }
            catch { return true; }
        }

        /// <summary>
        /// Builds a 3-row table with sX + 4 columns. Row 0 stays empty. Column 0 holds the rotated
        /// title and column 1 the fill and cut labels. Columns 2 to sX + 1 hold the per-row sums,
        /// lastCol (sX + 2) holds "Всего, м3" and lastCol + 1 holds the grand totals. With sX = 5
        /// there are 9 columns, the values sit in columns 2 to 6, lastCol is 7 and the totals are
        /// in column 8. figuras[0, 0] must exist.
        /// </summary>
        public Autodesk.AutoCAD.DatabaseServices.Table VTab(int sX,List<double> summ1, List<double> summ2,double offsetY,double htxt, string tName)
        {
            Autodesk.AutoCAD.DatabaseServices.Table tab = new Autodesk.AutoCAD.DatabaseServices.Table();

            // The table is placed 20 + Size/5 to the left of the first cell's position and Size/2
            // + offsetY below it.
            tab.Position = new Point3d(figuras[0, 0].pos.X - 20 - Size / 5, figuras[0, 0].pos.Y - Size / 2 - offsetY, 0);
            tab.SetSize(3, sX + 4);
            int lastCol = tab.Columns.Count - 2;

            // The title cell and the "Всего" cell each span rows 1 and 2.
            tab.MergeCells(CellRange.Create(tab, 1, 0, 2, 0));
            tab.MergeCells(CellRange.Create(tab, 1, lastCol, 2, lastCol));
            // Math.PI / 2 turns the text vertical to fit the narrow merged column.
            SetCellTabText(tab, tName + ", м3", Math.PI / 2,1, 0, htxt);
            SetCellTabText(tab, "Насыпь(+)", 0,1, 1, htxt);
            SetCellTabText(tab, "Выемка(-)", 0,2, 1, htxt);
            SetCellTabText(tab, "Всего, м3", Math.PI / 2, 1, lastCol, htxt);

            tab.Columns[0].Width = Size / 5;
            tab.Columns[1].Width = 20;
            tab.Columns[lastCol].Width = Size / 5;
            tab.Rows[1].Height = 3.5;
            tab.Rows[2].Height = 3.5;
            for (int i = 0; i < summ1.Count; i++)
            {
                tab.Columns[i + 2].Width = Size;
                SetCellTabText(tab, "+" + Math.Round(summ1[i], 2).ToString(), 0,1, i + 2, htxt);
                SetCellTabText(tab, Math.Round(summ2[i], 2).ToString(), 0, 2, i + 2, htxt);
            }
            tab.Columns[lastCol + 1].Width = Size;

            double z1 = 0;
            double z2 = 0;
            // The grand totals are summed from the lists without further rounding. Unlike the
            // per-row cells, they are not rounded to two decimals.
            foreach (double d in summ1) z1 += d;
            foreach (double d in summ2) z2 += d;

            SetCellTabText(tab, "+" + z1.ToString(), 0,1, lastCol + 1, htxt);
            SetCellTabText(tab, z2.ToString(), 0,2, lastCol + 1, htxt);


            return tab;
        }

        /// <summary>
        /// Adds a content item to cell (r, c), then sets text, colour index (7 by default),
        /// rotation and height on item 0. For an empty cell, item 0 is the item just added. The
        /// cell is then centred.
        /// </summary>
        public static void SetCellTabText(Autodesk.AutoCAD.DatabaseServices.Table t, string txt, double a, int r, int c, double htxt, short color = 7)
        {
            CellContentsCollection cc = t.Cells[r, c].Contents;
            cc.Add();
            cc[0].TextString = txt;
            cc[0].ContentColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(ColorMethod.ByColor, color);
            cc[0].Rotation = a;
            cc[0].TextHeight = htxt;
            t.Cells[r, c].Alignment = CellAlignment.MiddleCenter;
        }
        //параметры...*****************************************
        public Figura[,] figuras;
        /// <summary>
        /// Cell size, used for the table's column widths and position offsets.
        /// </summary>
        public double Size;
        public Polyline zastr;
        //конструкторы,деструкторы...**************************
        public Cartogramma(Autodesk.AutoCAD.DatabaseServices.Polyline pl, double size = 20)
        {
            // The resource drawing lies in a RESOURCES folder under the application's work path.
            string sBLK = psm_function_system._sys_GetAppPathWork(true) + @"\RESOURCES\" + @"psm_res.dwg";

            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;

            // The blocks are imported into the active drawing when the object is created, so a
            // document must be open.
            milevo.acad_Func.ImportBlocksFromFile_C(db, sBLK);

            Size = size;
            zastr = pl;

        }
        ~Cartogramma()
        {

        }
    }
}
