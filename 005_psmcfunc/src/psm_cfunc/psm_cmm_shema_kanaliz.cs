/*
 * Builds a sewer network scheme from polylines picked in AutoCAD and annotates it in the drawing.
 * psm_shema_Create turns each segment of the picked polylines into a pipe with its flow and two
 * end nodes. It gives those nodes project and existing ground heights taken from the loaded
 * triangle sets and keeps the scheme in the static field sh. AddImageEdges and AddImageNodes then
 * read sh to draw a flow arrow per pipe and a multileader per node showing ground heights and
 * depth text. SetLevel and SetMinLevels number pipes along the flow paths, and SetMinH derives
 * pipe start and end heights from upstream pipes. A sentinel from HErrVAl marks a missing ground
 * height throughout.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;


using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using obmevel.psm_knl.psm_Global;


using System.Windows.Forms;

using System.Management;
using Autodesk.AutoCAD.Colors;
using System.Drawing;

using milevo;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;


namespace psm_cfunc
{
    public static class psm_cmm_shema_kanaliz
    {

        /// <summary>
        /// Scheme shared by the whole class: replaced by psm_shema_Create and read by the drawing
        /// and level methods, so it must be built first; only AddImageNodes returns early when it
        /// is null.
        /// </summary>
        public static psm_Shema_Kanaliz sh;

        /// <summary>
        /// Sentinel that marks a missing ground height; PrZem and ExZem are compared with it using
        /// == and &gt;, so a missing height must be stored as exactly this value.
        /// </summary>
        public static double minErrZem()
        {
            return psm_function_system.HErrVAl();
        }

        /// <summary>
        /// Rotates Ent in place about the Z axis through basePnt at z = 0; the angle arrives in
        /// degrees and is converted to radians, so 90 gives PI/2, a quarter turn counter-clockwise.
        /// </summary>
        public static void acadnet_Primitive_Rotate_ByRefEnt(ref Entity Ent, double angGradus, piket basePnt)
        {
            piket p = basePnt;
            double rotateAng = angGradus * Math.PI / 180D;
            Vector3d yAxis = Vector3d.ZAxis;
            Point3d pnt = new Point3d(p.x, p.y, 0);

            Matrix3d mtx = Matrix3d.Rotation(rotateAng, yAxis, pnt);
            Ent.TransformBy(mtx);
        }
        /// <summary>
        /// Shifts ent by the X and Y of move taken as a vector; move.Z is ignored, so the entity
        /// stays in its plane.
        /// </summary>
        public static void Move( Entity ent, Point3d move)
        {
            Vector3d src = new Vector3d(move.X, move.Y, 0);
            Matrix3d mtx = Matrix3d.Displacement(src);
            ent.TransformBy(mtx);
        }



        /// <summary>
        /// Lets the user pick one entity and returns null on a cancelled pick or a pick that is not
        /// a lightweight polyline; otherwise it returns the list filled by
        /// get_Ents_criteria_type_layer from the pick's DXF name and layer.
        /// </summary>
        public static List<Entity> GET_ENTS(string msg)
        {
            bool isOK = false;


            Entity pick_ent = null;

            milevo.acad_Func.get_ent("укажите полилинию", out isOK, out pick_ent);

            if (!isOK) return null;

            List<Entity> retEnts = new List<Entity>();


            if (pick_ent.GetRXClass().DxfName.ToUpper() != "LWPOLYLINE")
            {
                return null;
            }

            acad_Func.get_Ents_criteria_type_layer(pick_ent.GetRXClass().DxfName, pick_ent.Layer, ref retEnts);

            return retEnts;
        }

        /// <summary>
        /// Midpoint of the flow's start and end: for start (2,4) and end (6,0), x = 2 + 4/2 = 4 and
        /// y = 0 + 4/2 = 2.
        /// </summary>
        public static piket Center(Potok pot)
        {
            point2d p1, p2;

            p1 = pot.start;
            p2 = pot.end;

            return new piket(
                Math.Min(p1.x, p2.x) + Math.Abs(p1.x - p2.x) / 2,
                Math.Min(p1.y, p2.y) + Math.Abs(p1.y - p2.y) / 2);
        }
        public static void AddImageEdges()
        {
            // Draws one arrow per flow in sh; there is no null check here, so sh must already
            // exist.
            foreach(Potok p in sh.pts)
            {
                Autodesk.AutoCAD.DatabaseServices.Polyline pl = new Autodesk.AutoCAD.DatabaseServices.Polyline();
                double allLen = 10;

                double arrowLen = 3;

                // Arrow 10 long on the X axis: a 0.04-wide shaft runs to x = 7, then from the
                // coincident vertex at x = 7 the head tapers from 0.6 to 0.001 up to the tip at x
                // = 10.
                pl.AddVertexAt(0, new Point2d(0, 0), 0, 0.04, 0.04);
                pl.AddVertexAt(1, new Point2d(allLen - arrowLen, 0), 0, 0.04, 0.04);
                pl.AddVertexAt(2, new Point2d(allLen - arrowLen, 0), 0, 0.6, 0.001);
                pl.AddVertexAt(3, new Point2d(allLen, 0), 0, 0.001, 0.001);

                // Centre is taken before rotating, and rotation is about this same point, so it
                // stays fixed and the later move by c minus center lands the arrow's centre on the
                // flow midpoint.
                Point3d center = acad_Func.get_ent_center(pl);
                piket c = Center(p);

                // Direction runs from start to end, so the tip points downstream; Atan2 yields
                // radians, which are converted to degrees for the rotate helper.
                double ang = Math.Atan2(p.end.y - p.start.y, p.end.x - p.start.x);

                Entity t = pl;
                psm_cmm_shema_kanaliz.acadnet_Primitive_Rotate_ByRefEnt(ref t, 180*ang/Math.PI, new piket(center.X, center.Y));

                Point3d move = new Point3d( c.x-center.X, c.y-center.Y,0);

                Move(t, move);
                acad_Func.add_Ent(pl);

            }
        }
        /// <summary>
        /// Builds depth text from the start height H1 of the node's outgoing pipe. Whenever that
        /// height cannot be read, maxH keeps double.MinValue; a missing pipe, a missing height or a
        /// thrown exception also shows a message box.
        /// </summary>
        public static piket nodeGetDH(Node n, out string Report)
        {
            double maxH = double.MinValue;

            try{ 
            
            if (n.Get_Output().Mytrb != null)
            {
                if (n.Get_Output().Mytrb.AXE != null)
                {
                    if (n.Get_Output().Mytrb.AXE.H1 != null)
                    {
                            maxH = n.Get_Output().Mytrb.AXE.H1.H;
                    }
                    else
                    {
                        MessageBox.Show("Нет отметки у трбопровода");
                    }
                }
            }
            else
            {
                MessageBox.Show("на участке нет трубопровода.");
            }

            }
            catch(System.Exception er)
            {
                MessageBox.Show("Ошибка 1190 " + er.Message);
            }

            // Depth is rounded ground minus rounded pipe height; the #.00 format drops a leading
            // zero, so 102.35 - 101.90 gives .45.
            string sH1 = string.Format("{0:#.00}", Math.Round(n.PrZem, 2) - Math.Round(maxH, 2));
            string sH2 = string.Format("{0:#.00}", Math.Round(n.ExZem, 2) - Math.Round(maxH, 2));

            // At most one of these four cases holds; if a height lies below the sentinel, none
            // holds and the report stays empty.
            bool both_err = n.PrZem == minErrZem() && n.ExZem == minErrZem();
            bool prj_err = n.PrZem == minErrZem() && n.ExZem > minErrZem();
            bool exs_err = n.PrZem > minErrZem() && n.ExZem == minErrZem();
            bool both_val = n.PrZem > minErrZem() && n.ExZem > minErrZem();

            string RepText = "";
            if (both_err) RepText = "H";
            if (prj_err)  RepText = "Hсущ. "+sH2; // выбираем существующее... и показываем проектное
            if (exs_err)  RepText = "Hпл. "+sH1;
            if (both_val) RepText = "Hпл./сущ. "+sH1+"/"+sH2;

            Report = RepText;


            // The returned point sits at (0,0) and carries the existing-ground depth, then the
            // project-ground depth.
            return new piket(0, 0, new descrH(Math.Round(n.ExZem, 2) - Math.Round(maxH, 2), "не определен"), new descrH(Math.Round(n.PrZem, 2) - Math.Round(maxH, 2), "не определен"));
        }
        /// <summary>
        /// Same depth text for one pipe at node n: an outgoing pipe is measured at its axis start,
        /// and an incoming one at its axis end, where it meets the node.
        /// </summary>
        public static string potokGetDH(Node n, Potok p, bool outPot)
        {

            double maxH = outPot == true ? Math.Round(p.Mytrb.AXE.H1.H, 2) : Math.Round(p.Mytrb.AXE.GetBase().H1.H, 2);

            // Decimal points are replaced by commas, so a depth of 1.5 reads 1,5.
            string sH1 = (Math.Round(Math.Round(n.PrZem, 2) - maxH, 2)).ToString().Replace(".", ",");
            string sH2 = (Math.Round(Math.Round(n.ExZem, 2) - maxH, 2)).ToString().Replace(".", ",");

            bool prj_err = n.PrZem == minErrZem() && n.ExZem > minErrZem();
            bool exs_err = n.PrZem > minErrZem() && n.ExZem == minErrZem();
            bool both_val = n.PrZem > minErrZem() && n.ExZem > minErrZem();

            // Unlike nodeGetDH, the default here is H, which also covers the case where both
            // heights are missing.
            string RepText = "H";
            if (prj_err) RepText = "Hсущ. " + sH2; // выбираем существующее... и показываем проектное
            if (exs_err) RepText = "Hпл. " + sH1;
            if (both_val) RepText = "Hпл./сущ. " + sH1 + "/" + sH2;

            return RepText;

        }
        /// <summary>
        /// Produces one CRLF-separated line per incoming pipe, then one for the outgoing pipe with
        /// no trailing break. Each line holds the height type and formatted height, the project
        /// diameter and the depth text, joined by semicolons.
        /// </summary>
        public static string dataConnt(Node n)
        {
            string mres = "";
            Potok pot;
            Communic trb;

           

            foreach (int index in n.input)
            {
                pot = n.Get_Input(index);
                trb = pot.Mytrb;

                mres += trb.AXE.GetBase().H1.type + trb.AXE.GetBase().H1.FH(true, "#.00") + ";" + trb.Dia_project.ToString() + ";" + potokGetDH(n, pot, false) + "\r\n";
            }

            pot = n.Get_Output();
            trb = pot.Mytrb;

            mres += trb.AXE.H1.type + trb.AXE.H1.FH(true, "#.00") + ";" + trb.Dia_project.ToString() + ";" + potokGetDH(n, n.Get_Output(), true);

            return mres;
        }
        /// <summary>
        /// Adds one multileader per node, pointing from the node position to a text point offset by
        /// 5 in both X and Y.
        /// </summary>
        public static void AddImageNodes(double r)
        {
            if (sh == null) return;

            foreach(Node n in sh.nds)
            {
                string Rep = "";
                piket np = nodeGetDH(n, out Rep);

               
                // The label opens with the project and existing ground heights to two decimals,
                // followed by the pipe lines from dataConnt.
                string MText = "пл."+string.Format("{0:##0.00}", Math.Round(n.PrZem, 2))+"сущ."+string.Format("{0:##0.00}", Math.Round(n.ExZem, 2))+"\r\n"+dataConnt(n);

                Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                Database db = doc.Database;

                MLeader m = null;

                acad_Func.acadnet_add_MLeader(
                    
                      MText, new Point3d(n.pos.x, n.pos.y, 0), new Point3d(n.pos.x+5, n.pos.y + 5, 0),ref m , db);
                acad_Func.add_Ent(m);

            }
        }
        /// <summary>
        /// Treats each piket and its base point as a single-precision rectangle with corner (x,y)
        /// and size equal to base minus corner. RectangleF.IntersectsWith uses strict comparisons,
        /// so rectangles that only touch do not count.
        /// </summary>
        public static bool IntersectRect(piket R1, piket R2)
        {
            RectangleF rect1 = new RectangleF(
                new PointF((float)R1.x, (float)R1.y),
                             new SizeF((float)(R1.GetBase().x - R1.x), (float)(R1.GetBase().y - R1.y))
                             );
            RectangleF rect2 = new RectangleF(
                new PointF((float)R2.x, (float)R2.y),
                             new SizeF((float)(R2.GetBase().x - R2.x), (float)(R2.GetBase().y - R2.y))
                             );

            bool intersects = rect1.IntersectsWith(rect2);
            return intersects;
        }
        /// <summary>
        /// Chooses the project (red) or existing triangle set and keeps the triangles whose client
        /// rectangle overlaps the pipe axis's; returns null when the chosen set is not loaded.
        /// </summary>
        public static List<piket> SelectTrgInComm(Communic trb, bool AsRed)
        {
            object obj = AsRed == true ? psm_Vars.RedTreangles : psm_Vars.Treangles;

            if (obj == null) return null;

            return ((List<piket>)(obj as arrPikets)).FindAll(x => IntersectRect(x.ClientRect(1), trb.AXE.ClientRect(1)) == true);

        }
        /// <summary>
        /// Returns a new two-point piket for the pipe. Each axis end is replaced by the height
        /// point from the first selected triangle containing it, or kept unchanged when no triangle
        /// contains it. The result is null when no triangle set is loaded.
        /// </summary>
        public static piket calcZem(Communic trb, bool AsRed)
        {

            List<piket> lTrg = SelectTrgInComm(trb, AsRed);

            if (lTrg == null) return null;

            piket base1, base2;
            base1 = trb.AXE;
            base2 = trb.AXE.GetBase();

            // ищем точку ее треугольник и высчитаем секущую
            piket trgp1 = lTrg.Find(x => x.InTreang(base1));
            if (trgp1 != null)
                base1 = trgp1.tGeth(base1);

            piket trgp2 = lTrg.Find(x => x.InTreang(base2));
            if (trgp2 != null)
                base2 = trgp2.tGeth(base2);

            piket base3 = new piket(base1.x, base1.y);
            base3.H1 = base1.H1;
            // base3 is a new point at the found start, so the end of the pipe is appended to it
            // without touching the pipe's own axis.
            base3.Add(new piket(base2.x, base2.y));
            base3.GetBase().H1 = base2.H1;
            return base3;

        }
        /// <summary>
        /// Both nodes' project or existing height is first reset to the sentinel, then set from
        /// zem's start (n1) and end (n2) where an H1 exists, so a point without H1 stays marked
        /// missing.
        /// </summary>
        public static void SetZemToNode(piket zem, ref Node n1, ref Node n2, bool asRed)
        {
            // или тот, или другой поставить
            double err = psm_function_system.HErrVAl();

            if (asRed == true)
            {
                n1.PrZem = err;
                n2.PrZem = err;
            }
            else
            {
                n1.ExZem = err;
                n2.ExZem = err;
            }

            if (zem != null)
            {
                if (zem.H1 != null)
                {
                    if (asRed == true) n1.PrZem = zem.H1.H;
                    else n1.ExZem = zem.H1.H;
                }

                if (zem.GetBase() != null)
                    if (zem.GetBase().H1 != null)
                    {
                        if (asRed == true) n2.PrZem = zem.GetBase().H1.H;
                        else n2.ExZem = zem.GetBase().H1.H;
                    }
            }

        }
        /// <summary>
        /// Entry point that replaces sh; each segment between consecutive vertices of each picked
        /// polyline becomes its own pipe, flow and pair of new nodes.
        /// </summary>
        public static void psm_shema_Create()
        {

            List<Entity> ents = GET_ENTS("укажите полилинию");

            if (ents == null) return;

            sh = new psm_Shema_Kanaliz();

            foreach (Entity en in ents)
            {
                Autodesk.AutoCAD.DatabaseServices.Polyline pl = en as Autodesk.AutoCAD.DatabaseServices.Polyline;

                // Runs NumberOfVertices - 1 times, so a 4-vertex polyline yields 3 segments and a
                // single vertex yields none; the closing segment of a closed polyline is not
                // included.
                for(int count1=pl.NumberOfVertices-1,count=0; count<count1;count++)
                {
                    point2d p1 = new point2d(pl.GetPoint2dAt(count).X, pl.GetPoint2dAt(count).Y);
                    point2d p2 = new point2d(pl.GetPoint2dAt(count + 1).X, pl.GetPoint2dAt(count + 1).Y);

                    piket pikets = new piket(p1.x, p1.y);

                    pikets.Add(new piket(p2.x, p2.y));

                    Communic c = new Communic(pikets, "");

                    // Every pipe gets these fixed values rather than values read from the drawing.
                    c.sw = 12.3;
                    c.Dia_project = 225;


                    double dia = c.innerDia;
                    double kd = 1 / dia;

                    Potok p = new Potok(c);


                    // Existing ground comes first, then project ground; each SetZemToNode call
                    // writes only its own field on the two nodes, so their order does not matter.
                    piket p1c = calcZem(c, false);
                    piket p2c = calcZem(c, true);


                    // добавляем 2 точки сразу
                    Node n1 = new Node(p1);

                    Node n2 = new Node(p2);


                    SetZemToNode(p1c, ref n1, ref n2, false);
                    SetZemToNode(p2c, ref n1, ref n2, true);


                    sh.addPot(p, n1, n2);
                }


            }



        }




        /// <summary>
        /// Prefers project ground, then existing ground, then the sentinel; the test uses values
        /// rounded to 2 decimals but returns the unrounded height.
        /// </summary>
        public static double SelectZem(Node n)
        {
            if (Math.Round(n.PrZem, 2) > minErrZem()) return n.PrZem;
            else
                if (Math.Round(n.ExZem, 2) > minErrZem()) return n.ExZem;
            else
                return minErrZem();
        }



        /// <summary>
        /// Slope is taken as 1 / innerDia: for a 50-long axis and innerDia 200, the end sits 0.25
        /// below h1.
        /// </summary>
        public static descrH ExtrapolationDown(Communic trb, double h1)
        {
            double dlen = trb.AXE.Len(null);
            double kd = 1 / trb.innerDia;

            // получим высоту по наклону хотя бы
            return new descrH(h1 - dlen * kd, "лот.");

        }


        /// <summary>
        /// Sets the outgoing pipe's start height to the lowest, over incoming pipes, of upstream
        /// end height plus innerDia / 1000, minus the outgoing innerDia / 1000. Inputs 100.00 with
        /// 200 and 99.90 with 300 both give 100.20, so an outgoing 250 starts at 99.95. Upstream
        /// HEn values are read here, so upstream nodes must be handled first.
        /// </summary>
        public static void SetMinH(Node n)
        {
            if (n == null) return;

            double minEn = double.MaxValue;


            if (n.input != null)
            {
                foreach (int ind in n.input)
                {
                    Potok pot = n.Get_Input(ind);
                    Node n1 = pot.getN1();
                    Potok pot1 = n1.Get_Output();
                    descrH pot1hEn = pot1.HEn;
                    double pot1hEnH = pot1hEn.H;

                    minEn = Math.Min(minEn, pot1hEnH + pot.Mytrb.innerDia / 1000);

                }


                if (n.output != -1)
                {
                    n.Get_Output().HSt = new descrH(minEn - n.Get_Output().Mytrb.innerDia / 1000, "лот.");
                    n.Get_Output().HEn = ExtrapolationDown(n.Get_Output().Mytrb, n.Get_Output().HSt.H);
                }
            }

        }



        /// <summary>
        /// Follows the outgoing flow to its end node.
        /// </summary>
        public static Node GetNextNode(Node n)
        {
            return n.Get_Output().getN2();
        }


        public static Node GetPrevNode(Potok pot)
        {
            return pot.getN1();
        }

        /// <summary>
        /// Walks downstream from each start node, numbering outgoing pipes 0, 1, 2 and so on, and
        /// stops at the first node without an output. For A→B→C→D with D as the outfall, the pipes
        /// get 0, 1 and 2, and Llevel becomes 2.
        /// </summary>
        public static void SetLevel(List<Node> stNds)
        {
            Potok p0 = null;
            int Llevel = 0;
            foreach (Node n in stNds)
            {
                int level = 0;

                // отмечаем начальный уровень
                if (n.output != -1)
                    n.Get_Output().Level = level;
                // высчитываем уровень первого участка  
                Node n1 = GetNextNode(n);

                while (n1 != null)
                {
                    if (n1.output != -1)
                    {
                        level++;
                        n1.Get_Output().Level = level;
                        if (level > Llevel)
                        {
                            Llevel = level;
                            p0 = n1.Get_Input(0);
                        }
                        n1 = GetNextNode(n1);

                    }
                    else break;
                }
            }

            // Получим уровень уходящего первого

            int Llevel1 = p0 != null ? p0.Level : 0;


            // The outfall is the first node in sh with no outgoing flow.
            Node n10 = sh.nds.FirstOrDefault(x => x.output == -1);

            // Numbers the pipes upstream from the outfall, counting down from the deepest level
            // found.
            SetMinLevels(n10, Llevel);

        }

        /// <summary>
        /// Each recursive step lowers minL by one, gives that level to every incoming pipe and
        /// descends to the pipe's start node. Continuing A→B→C→D with minL 2: C→D gets 1, B→C gets
        /// 0 and A→B gets -1, overwriting the walk's numbers.
        /// </summary>
        public static void SetMinLevels(Node n, int minL)
        {
            if (n != null)
                if (n.input != null)
                {
                    minL--;
                    foreach (int i in n.input)
                    {
                        n.Get_Input(i).Level = minL;

                        SetMinLevels(n.Get_Input(i).getN1(), minL);
                    }
                    // есть входящие - можно считать
                }


        }


        public static void SetDataNetWork()
        {
            if (psm_Vars.RedTreangles == null) return;

            if (psm_Vars.Treangles == null) return;


            if ((psm_Vars.RedTreangles as arrPikets).Count == 0) return;


            // проверим на то, что есть в общем

            if ((psm_Vars.Treangles as arrPikets).Count == 0)
            {

                return;
            }



        }

        /// <summary>
        /// Adds single-line text at p; AutoCAD reads Rotation in radians, and col is an AutoCAD
        /// colour index.
        /// </summary>
        public static void Add_text(string s, double ang, piket p, int col, double h = 3)
        {
            DBText text = new DBText();
            text.Height = h;
            text.TextString = s;
            text.Position = new Point3d(p.x, p.y, 0);
            text.Rotation = ang;


            text.ColorIndex = col;

            acad_Func.add_Ent(text);
        }
    }
}
