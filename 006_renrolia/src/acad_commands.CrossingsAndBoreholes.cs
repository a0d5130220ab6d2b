/*
 * Places crossing marks and borehole blocks on Civil 3D profile views, and collects alignment line
 * segments for drawing elsewhere. Each command has the user pick a sample entity, then gathers
 * every entity of that type on the same layer with psm_select. Each picked plan point is projected
 * onto every alignment with GetDistAtPoint. On every profile view of an alignment the point falls
 * on, FindXYAtStationAndElevation turns the station and an elevation into drawing coordinates. New
 * entities go into lists and are added to the drawing in one call after all loops, on a layer
 * taken from the picked sample.
 */
using System;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Runtime.Remoting.Channels;
using System.Xml.Serialization;
using System.IO;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using Surface = Autodesk.Civil.DatabaseServices.Surface;

namespace renrolia
{
    partial class acad_commands
    {

        /// <summary>
        /// Finds the DBText in txts nearest to Col_pos, measured in 2D, and writes its TextString
        /// into MinNameSkava. Entities that are not DBText are ignored. If no DBText is found,
        /// MinNameSkava keeps the value the caller passed in.
        /// </summary>
        public void findSkvaName(List<Entity> txts, Point2d Col_pos, ref string MinNameSkava)
        {
            // MinDist starts at MaxValue so the first DBText always wins. The comparison below is
            // strict, so on a tie the earlier text is kept.
            double MinDist = double.MaxValue;
            Point3d minPos = new Point3d(0, 0, 0);
            foreach (Entity ent in txts)
            {
                if (ent is DBText)
                {
                    DBText txt = ent as DBText;
                    Point2d txtpos = new Point2d(txt.Position.X, txt.Position.Y);
                    if (txtpos.GetDistanceTo(Col_pos) < MinDist)
                    {
                        MinDist = txtpos.GetDistanceTo(Col_pos);
                        MinNameSkava = txt.TextString;
                        minPos = txt.Position;
                    }
                }
            }

            //TEST
            Line ln = new Line(Pnt2dToPnt3d(Col_pos), minPos);
            // Colour index 1 marks the check line that joins the point to the text it matched.
            ln.ColorIndex = 1;
            acad_Func.add_Ent(ln);
                   
                

        }

        /// <summary>
        /// findDia calls this one character at a time, so for a single character it succeeds for
        /// digits and stops the digit scan at anything else.
        /// </summary>
        public static bool IsNumeric(string s)
        {
            double d;
            return double.TryParse(s, out d);
        }
        /// <summary>
        /// Returns the number written after the first "D=" in the text, which the caller treats as
        /// millimetres. Any text without "D=" or without digits after it gives the default of 200.
        /// </summary>
        public int findDia(string txt)
        {
            txt = txt.ToUpper().Replace(" ", "");
            string pattern = "D=";


            // With no "D=" in the text there is nothing to parse, so the default is returned at
            // once.
            if (txt.IndexOf(pattern) == -1) return 200;

            // Every piece after the first "D=" is tried in turn, and the first one that starts with
            // digits is returned. For "Ø D = 160 ст" the text becomes "ØD=160СТ", the pieces are
            // "D" and "160СТ", and the result is 160.
            string[] masd = txt.Substring(txt.IndexOf(pattern)).Split('=');
            string str = "";

            // Index 0 is always the "D" before the first '=', so the loop starts at 1.
            for (int i = 1; i < masd.Length; i++)
            {

                try
                {
                    foreach (char ch in masd[i])
                    {
                        // Taking digits only up to the first non-digit lets units or words follow
                        // the number without causing an error.
                        if (!IsNumeric(ch.ToString())) break;
                        str += ch;
                    }

                    // If a piece starts with a non-digit, str is still empty and Convert.ToInt32
                    // throws, so the catch moves on to the next piece. For "D=Ø=110" the pieces
                    // after "D" are "Ø" and "110": the first throws and the second gives 110.
                    return Convert.ToInt32(str);
                }
                catch
                {
                    continue;
                }
            }

            // Reached only when no piece after "D=" began with a digit.
            return 200;
        }

        /// <summary>
        /// True when the upper-cased text contains any one of three marker substrings.
        /// COMM_CIVIL_PERES uses the result to decide whether to draw a red cross under the
        /// crossing point.
        /// </summary>
        public bool isBD(string txt)
        {
            if (txt.ToUpper().IndexOf("БД") != -1 ||
                txt.ToUpper().IndexOf("ДЕМ") != -1 ||
                txt.ToUpper().IndexOf("Б.Д") != -1
                ) return true;
            return false;
        }

        /// <summary>
        /// The user picks a ground surface, a template text and a sample multileader. All
        /// multileaders on that leader's layer are then processed. For each leader, the ground
        /// elevation at its first vertex is read from the surface. The code then marks every
        /// profile view of every alignment the point lies on. Each mark gets a tick at the view's
        /// base level, a rotated label, a line from the crossing up to the label, and a symbol at
        /// the crossing.
        /// </summary>
        [CommandMethod("PSM_CIVIL_PERES")]
        public void COMM_CIVIL_PERES()
        {
            bool ok = false;
            Entity obj = null;
            acad_Func.get_ent("Укажите сущ. поверхность земли", out ok, out obj);
            if (!ok) return;
            // Cancelling a pick, or picking the wrong kind of object, ends the command silently
            // with nothing drawn.
            if (!(obj is Surface)) return;
            List<Entity> rasstave = new List<Entity>();
            Surface sur = obj as Surface;

            
            ok = false; obj = null;
            acad_Func.get_ent("Укажите элемент шаблона текста", out ok, out obj);
            if (!ok) return;
            if (!(obj is DBText)) return;
            // Only Height and TextStyleId of this clone are used later, to style every label.
            DBText txt_shablon = obj.Clone() as DBText;

            
            ok = false; obj = null;
            acad_Func.get_ent("Укажите выноску", out ok, out obj);
            if (!ok) return;
            if (!(obj is MLeader)) return;
            // The leader's layer receives all generated geometry. Copies of the leaders go to this
            // name plus "_1".
            string sloy = obj.Layer;

            // Selects entities with the same DXF class name as the picked leader, on the picked
            // leader's layer.
            List<Entity> vinoski = psm_select((obj.GetRXClass().DxfName).ToUpper(), obj.Layer);

            
            if(vinoski == null) return;
            List<Entity> res = new List<Entity>();
            // Counts placed labels, not leaders. One leader over two profile views adds 2, so the
            // final message can show more placements than crossing places.
            int cnt = 0;

            foreach(MLeader v in vinoski)
            {
                double v_x = 0;
                double v_y = 0;
                // GetVertex(0,0) is the first vertex of the first leader line. A leader without
                // one has its text shown in a message box and is skipped.
                try
                {
                    v_x = v.GetVertex(0,0).X;
                    v_y = v.GetVertex(0, 0).Y;
                }
                catch
                {
                    MessageBox.Show(v.MText.Text);
                    continue;
                }

                Point3d mlp = new Point3d(v_x, v_y, 0);
                double curH = 135;
                // getH_formSurface writes the surface elevation at the leader's plan point into
                // curH.
                getH_formSurface(out curH, sur, v_x, v_y);

                string v_txt = v.MText.Text;

                // Leaders with empty text produce nothing and are not counted.
                if(v_txt!="")
                {
                    Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                    Database db = doc.Database;
                    Autodesk.Civil.ApplicationServices.CivilDocument civDoc =
                    Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(db);
                    ObjectIdCollection alid = civDoc.GetAlignmentIds();

                    // The transaction opens alignments and profile views for reading.
                    using (Transaction Tx = db.TransactionManager.StartTransaction())
                    {
                        foreach(ObjectId alID in alid)
                        {
                            Alignment al = (Alignment)Tx.GetObject(alID, OpenMode.ForRead);

                            double curAlxDIst = -1;
                            try
                            {
                                // Any exception from GetDistAtPoint leaves the value at -1, and
                                // the check below then skips this alignment. A leader can
                                // therefore be marked on several alignments.
                                curAlxDIst = al.GetDistAtPoint(mlp);
                            }
                            catch { }

                            if(curAlxDIst >= 0)
                            {
                                ObjectIdCollection pviewid = al.GetProfileViewIds();
                                foreach (ObjectId pvID in pviewid)
                                {
                                    ProfileView pv = Tx.GetObject(pvID, OpenMode.ForRead) as ProfileView;

                                    if (pv != null)
                                    {

                                        try
                                        {
                                            double tmpH = curH;

                                            // When the leader text contains any of three
                                            // substrings, the object is drawn 0.7 below the
                                            // surface. For example, 135.40 becomes 134.70. It also
                                            // gets a short dash instead of a pipe ellipse.
                                            bool kabel_tel = v.MText.Text.ToUpper().IndexOf("КАБЕЛ") != -1 || v.MText.Text.ToUpper().IndexOf("ТЕЛЕФ") != -1 || v.MText.Text.ToUpper().IndexOf("СВЯЗ") != -1;
                                            if (kabel_tel) tmpH = curH - 0.7;

                                            double resX = 0; double resY = 0;
                                            // Converts the station along the alignment and the
                                            // elevation into drawing X and Y inside this profile
                                            // view's grid.
                                            pv.FindXYAtStationAndElevation(curAlxDIst,
                                               tmpH, ref resX, ref resY);

                                            // The tick runs 2.3 units upward from the view's
                                            // Location.Y at the crossing's X. The label starts a
                                            // further 0.1 above it.
                                            double v_ushr = 2.3;
                                            double dxt = 0.1;
                                            Line krest = new Line();
                                            krest.StartPoint = new Point3d(resX, pv.Location.Y+v_ushr, 0);
                                            krest.EndPoint = new Point3d(resX, pv.Location.Y, 0);
                                            krest.ColorIndex = v.ColorIndex;
                                            res.Add(krest);

                                            //Врезки с текстом
                                            DBText vreska_gor = new DBText();
                                            Extents3d clt = new Extents3d();
                                            bool txtok = false;
                                            try
                                            {
                                                vreska_gor.Height = txt_shablon.Height;
                                                vreska_gor.Position = new Point3d(resX, pv.Location.Y + v_ushr + dxt, 0);
                                                // Rotating by 90 degrees makes the label read upward
                                                // along the vertical tick.
                                                vreska_gor.Rotation = Math.PI / 2;
                                                
                                                vreska_gor.TextString = v.MText.Text;
                                                // The elevation is appended with three integer
                                                // digits and two decimals. For example, 134.7 gives
                                                // "134.70" and 5.5 gives "005.50".
                                                if (kabel_tel) vreska_gor.TextString = v.MText.Text + " " +string.Format("{0:000.00}",tmpH); 
                                                vreska_gor.VerticalMode = TextVerticalMode.TextVerticalMid;
                                                // With a non-default vertical mode AutoCAD places
                                                // text by AlignmentPoint, so it is set to the same
                                                // point as Position.
                                                vreska_gor.AlignmentPoint = vreska_gor.Position;
                                                vreska_gor.ColorIndex = v.ColorIndex;
                                                vreska_gor.TextStyleId = txt_shablon.TextStyleId;
                                                // The label is added to the drawing now so that
                                                // its extents can be read from the stored object.
                                                ObjectId v_id = new ObjectId();
                                                vreska_gor.Layer = v.Layer;
                                                acad_Func.add_EntID(vreska_gor,ref v_id);
                                                // The entity is re-read by its id, so that the
                                                // extents below are read from the stored text.
                                                vreska_gor = (acad_Func.get_entByID(v_id)) as DBText;

                                                //measure bound
                                                clt = vreska_gor.GeometricExtents;
                                                // Set only if every step above succeeded. On any
                                                // failure this profile view gets no further marks
                                                // and cnt is not increased.
                                                txtok = true;

                                            }
                                            catch { }
                                            if(txtok)
                                            {
                                                Line vreska = new Line();
                                                vreska.StartPoint = new Point3d(resX, resY, 0);
                                                // This line runs up from the crossing point to 0.1
                                                // above the top of the label's measured extents, so
                                                // its length follows the label's real size.
                                                vreska.EndPoint = new Point3d(resX, clt.MaxPoint.Y + dxt, 0);
                                                vreska.ColorIndex = v.ColorIndex;
                                                res.Add(vreska);

                                                cnt++;

                                                MLeader copy_v = v.Clone() as MLeader;
                                                // A copy is made for each placed crossing, so a
                                                // leader marked on two profile views gives two
                                                // copies on the "_1" layer.
                                                rasstave.Add(copy_v);

                                                

                                                Line vreska_k = null;
                                                if (kabel_tel)
                                                {
                                                    //Метки траншей
                                                    vreska_k = new Line();
                                                    // A red horizontal dash 2.5 units long, centred on
                                                    // the crossing point.
                                                    vreska_k.StartPoint = new Point3d(resX - 1.25, resY, 0);
                                                    vreska_k.EndPoint = new Point3d(resX + 1.25, resY, 0);
                                                    vreska_k.ColorIndex = 1;
                                                    res.Add(vreska_k);
                                                }
                                                else
                                                {
                                                    //point
                                                    double dia = (double)findDia(v.MText.Text) / 1000;
                                                    double rad = dia / 2 * 5;
                                                    Vector3d v1 = new Vector3d(0, rad, 0);
                                                    // The centre sits rad above the crossing point, so
                                                    // the bottom of the ellipse's major axis touches the
                                                    // crossing.
                                                    Point3d c1 = new Point3d(resX, resY + rad, 0);
                                                    // Rotating the Z axis by 0 leaves it unchanged, so
                                                    // the ellipse lies in the XY plane.
                                                    Vector3d n1 = Vector3d.ZAxis.RotateBy(0, Vector3d.XAxis);

                                                    Ellipse ell = new Ellipse();
                                                    ell.LineWeight = LineWeight.LineWeight015;
                                                    // The major axis is vertical with half-length rad,
                                                    // and the ratio 0.2 makes the half-width 0.2·rad.
                                                    // For 160 that is 0.4 high by 0.08 wide on each
                                                    // side.
                                                    ell.Set(c1, n1, v1, 0.2, 0, 0);
                                                    ell.ColorIndex = v.ColorIndex;
                                                    res.Add(ell);
                                                }

                                                if (isBD(v.MText.Text))
                                                {
                                                    //point
                                                    double ushB = 5.0 / 2;
                                                    // The cross is centred 2.5 below the crossing point.
                                                    // With resY = 100 the centre is at 97.5. The first
                                                    // diagonal runs from (resX-1.25, 96.25) to
                                                    // (resX+1.25, 98.75), and the second mirrors it.
                                                    Point3d c2 = new Point3d(resX, resY - ushB, 0);
                                                    double dl = 1.25;
                                                    Point3d a2 = new Point3d(resX - dl, c2.Y-dl, 0);
                                                    Point3d b2 = new Point3d(resX + dl, c2.Y + dl, 0);
                                                    Line BD1 = new Line(a2, b2);
                                                    BD1.ColorIndex = 1;
                                                    res.Add(BD1);

                                                    a2 = new Point3d(resX - dl, c2.Y + dl, 0);
                                                    b2 = new Point3d(resX + dl, c2.Y - dl, 0);
                                                    Line BD2 = new Line(a2, b2);
                                                    BD2.ColorIndex = 1;
                                                    res.Add(BD2);

                                                }

                                                //Outer line
                                                Line kross_ln = new Line(new Point3d(v_x, v_y, 0), new Point3d(resX, resY, 0));
                                                res.Add(kross_ln);


                                            }
                                            

                                        }
                                        catch { }

                                    }
                                }
                            }

                        }
                    }
                    
                }
            }

            // Nothing is added to the drawing until every leader is done. Empty lists are not
            // passed on.
            if (res.Count > 0) acad_Func.add_Ents(res, sloy);
            if (rasstave.Count > 0) acad_Func.add_Ents(rasstave, sloy+"_1");
            // Shows the number of placed crossings next to the number of leaders selected.
            MessageBox.Show("Расставлено пересечек на профилях: "+cnt+" шт."+'\n'+"Всего мест пересечения: "+vinoski.Count);
        }

        /// <summary>
        /// Reads data from every block on the picked block's layer into MY_SKV records. It then
        /// takes every circle on a picked circle's layer and looks for a name among texts on layer
        /// "_PSM_SKVA" with find_Skva. On each profile view where the circle's station falls, it
        /// places a copy of the record's block at that station, at the record's Ustie elevation.
        /// </summary>
        [CommandMethod("PSM_CIVIL_SKVA")]
        public void GET_SKVA_PROFIL()
        {

            Entity obj;
            bool ok;

            //First add InfoBlocks
            acad_Func.get_ent("Укажите любой блок скважины", out ok, out obj);
            if (!ok || obj == null) return;
            // Collects every block reference on the same layer as the picked block.
            List<Entity> info_blks = psm_select("INSERT", obj.Layer);
            if (info_blks == null) return;

            //info block parsing
            List<MY_SKV> res = new List<MY_SKV>();
            foreach (Entity ent in info_blks)
            {
                BlockReference blk = ent as BlockReference;
                // Blocks for which acadnet_get_info returns null are left out of the lookup list.
                MY_SKV vv = acadnet_get_info(blk, "отм.", "N");
                if(vv!=null)
                {
                    res.Add(vv);
                }
            }

            //circles add
            acad_Func.get_ent("Укажите окружность", out ok, out obj);
            if (!ok) return;
            if (!(obj is Circle)) return;
            // Circles are gathered from the picked circle's layer only.
            List<Entity> circles = psm_select(acad_commands.PSM_CIR, obj.Layer);

            //Get skvaTexts
            List<Entity> skva_txts = psm_select("TEXT", "_PSM_SKVA");


            // This null check runs after the texts are selected, so a failed circle selection
            // still ends the command without drawing anything.
            if (circles == null) return;

            List<Entity> res_ent = new List<Entity>();

            foreach (Circle c in circles)
            {
                Point3d circ_cen = new Point3d(c.Center.X,c.Center.Y,0);
                double t_x = 0;
                double t_y = 0;
                // find_Skva gets 150, the texts and the circle centre. It returns a name and
                // writes the matched text's position into t_x and t_y. An empty name skips the
                // circle.
                string nm = find_Skva(150, skva_txts, circ_cen,ref t_x,ref t_y);

                if(nm!="")
                {
                    Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                    Database db = doc.Database;
                    Autodesk.Civil.ApplicationServices.CivilDocument civDoc =
                    Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(db);
                    ObjectIdCollection alid = civDoc.GetAlignmentIds();

                    using (Transaction Tx = db.TransactionManager.StartTransaction())
                    {
                        foreach (ObjectId alID in alid)
                        {
                            Alignment al = (Alignment)Tx.GetObject(alID, OpenMode.ForRead);

                            double curAlxDIst = -1;
                            try
                            {
                                curAlxDIst = al.GetDistAtPoint(circ_cen);
                            }
                            catch { }

                            if (curAlxDIst >= 0)
                            {
                                ObjectIdCollection pviewid = al.GetProfileViewIds();
                                foreach (ObjectId pvID in pviewid)
                                {
                                    ProfileView pv = Tx.GetObject(pvID, OpenMode.ForRead) as ProfileView;

                                    if (pv != null)
                                    {

                                        try
                                        {
                                            MY_SKV sv = null;
                                            // The first record whose Num equals the name is used.
                                            // If no record matches, nothing is drawn for this
                                            // profile view.
                                            foreach (MY_SKV sv1 in res)
                                            {
                                                if(sv1.Num == nm)
                                                {
                                                    sv = sv1;
                                                    break;
                                                }
                                            }

                                            if (sv != null)
                                            {
                                                double resX = 0; double resY = 0;
                                                // The block is placed at the record's Ustie
                                                // elevation at the circle's station.
                                                pv.FindXYAtStationAndElevation(curAlxDIst,sv.Ustie, ref resX, ref resY);

                                                // The red line links the found text to its circle.
                                                // It is added once for each profile view placement,
                                                // so a circle on two views adds two identical lines.
                                                Line ln_out = new Line(new Point3d(t_x, t_y, 0), circ_cen);
                                                ln_out.ColorIndex = 1;
                                                res_ent.Add(ln_out);


                                                // The block is cloned and moved, so the original
                                                // block stays where it is.
                                                Entity ent2 = sv.blkref.Clone() as Entity;
                                                (ent2 as BlockReference).Position = new Point3d(resX, resY, 0);
                                                res_ent.Add(ent2);
                                            }
                                        }
                                        catch { }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            if (res_ent.Count > 0) acad_Func.add_Ents(res_ent, "");
            


        }

        /// <summary>
        /// Collects every straight sub-entity of every alignment, scaled by 0.1 and tagged with its
        /// alignment's name. It returns them with the centre of their combined bounds. Arc and
        /// spiral sub-entities are not collected.
        /// </summary>
        public DataDraw GET_PIPES()
        {
            List<MYLINE> lines = new List<MYLINE>();

            double minX = Double.MaxValue;
            double maxX = Double.MinValue;
            double minY = Double.MaxValue;
            double maxY = Double.MinValue;

            // Every coordinate is scaled by this factor. For example, (1000, 2500) becomes (100,
            // 250).
            double rationShep = 0.1;

            int cnt = 0;
            if (true)
            {
                Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                Database db = doc.Database;
                CivilDocument civDoc =
                CivilDocument.GetCivilDocument(db);
                ObjectIdCollection alid = civDoc.GetAlignmentIds();

                using (Transaction Tx = db.TransactionManager.StartTransaction())
                {
                    foreach (ObjectId alID in alid)
                    {
                        Alignment al = (Alignment)Tx.GetObject(alID, OpenMode.ForRead);
                        // The alignment name is stored with each of its lines, so a caller can
                        // group lines by alignment.
                        string sloy = al.Name;

                        foreach (AlignmentEntity alignEnt in al.Entities)
                        {
                            int subEntityCount = alignEnt.SubEntityCount;
                            for (int i = 0; i < subEntityCount; i++)
                            {
                                AlignmentSubEntity ase = alignEnt[i];
                                if (ase.SubEntityType == AlignmentSubEntityType.Line)
                                {
                                    AlignmentSubEntityLine arc = ase as AlignmentSubEntityLine;
                                    Point2d start = arc.StartPoint;
                                    Point2d end = arc.EndPoint;
                                    double x1 = start.X * rationShep;
                                    double x2 = end.X * rationShep;
                                    double y1 = start.Y * rationShep;
                                    double y2 = end.Y * rationShep;

                                    // The bounds are tracked on the scaled coordinates, so the
                                    // returned centre is in the same scaled units as the lines.
                                    maxX = Math.Max(maxX, Math.Max(x1, x2));
                                    maxY = Math.Max(maxY, Math.Max(y1, y2));
                                    minX = Math.Min(minX, Math.Min(x1, x2));
                                    minY = Math.Min(minY, Math.Min(y1, y2));

                                    Line ln = new Line(new Point3d(x1, y1, 0), new Point3d(x2, y2, 0));
                                    BlockTable bt = (BlockTable)Tx.GetObject(db.BlockTableId, OpenMode.ForWrite);
                                    BlockTableRecord btr_pr = (BlockTableRecord)Tx.GetObject(
                                       bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);

                                    if(ln!=null)
                                    {
                                        MYLINE entLine = new MYLINE();
                                        entLine.ln = ln;
                                        entLine.sloy = sloy;
                                        lines.Add(entLine);
                                    }
                                    cnt ++;
                                }
                            }
                        }
                    }
                    Tx.Commit();
                }
            }


            // The centre is the midpoint of the bounds on each axis. For example, X from 100 to
            // 300 gives 200.
            return new DataDraw()
            {
                list = lines,
                cnt = new Point2d(minX+(maxX-minX)/2, minY+(maxY-minY)/2)
            };
        }

        
        /// <summary>
        /// Asks for a file and reads it line by line. Each line that GetPointFromString can parse
        /// becomes a COGO point in the active Civil document.
        /// </summary>
        [CommandMethod("PSM_CIVIL_SET_PNT")]
        public void COMM_SET_POINT()
        {
            CivilDocument civDoc = CivilApplication.ActiveDocument;

            string file = OpenFile();
            // An empty path from OpenFile ends the command before any file is read.
            if (file == "") return;
            string[] lines = System.IO.File.ReadAllLines(file);

            foreach (string x in lines)
            {
                Point3d res;
                // Lines that fail to parse are skipped with no message, so the file may contain
                // headers or blank lines.
                if (GetPointFromString(x, out res)) civDoc.CogoPoints.Add(res,false);
            }



        }


    }
}
