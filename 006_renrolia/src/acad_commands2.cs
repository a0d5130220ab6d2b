/*
 * Helper code for AutoCAD and Civil 3D drawing commands. It parses tab-separated point text and
 * converts polylines into piket outlines for point-in-polygon tests against pipes and structures.
 * It edits pipe end points inside their own transactions and offsets curves toward a picked side.
 * It picks a chamber type and ring sets from invert depths, gathers drawing text and tallies
 * per-section counts in us. The PSM_CIVIL_COLS_CONNECT_COTROL command compares each structure's
 * reported pipe connections with the pipe ends lying at its position and circles any mismatch.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using AcAp = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil;
using Autodesk.Civil.DatabaseServices;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;

using obmevel.psm_knl;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;

namespace renrolia
{
    partial class acad_commands
    {

        /// <summary>
        /// These type labels are what SelectTypeCol and SelectTypeCol_2 return. Within this code,
        /// only the KL-20 and VG-20 labels are ever returned.
        /// </summary>
        private const string TYPE_KL_15 = "КЛ-15";
        private const string TYPE_VG_15 = "ВГ-15";

        private const string TYPE_KL_20 = "КЛ-20";
        private const string TYPE_VG_20 = "ВГ-20";
        private const string TYPE_VD_08 = "ВД-8";
        private const string TYPE_INDIV = "индивид.";

        public const string PSM_CIR = "CIRCLE";
        public const string PSM_LIN = "LINE";
        public const string PSM_BRF = "BLK_REF";
        public const string PSM_PLY = "POLY";
        private const string IKP_CNT = "!ИКП_центр колодца";
        public const string YES_RUS = "Да";
        public const string NO_RUS = "Нет";

        /// <summary>
        /// Needs exactly three tab-separated fields. Any other count, a null s or a parse error
        /// returns false and leaves pnt at the origin.
        /// </summary>
        public bool GetPointFromString(string s, out Autodesk.AutoCAD.Geometry.Point3d pnt)
        {
            pnt = new Autodesk.AutoCAD.Geometry.Point3d(0, 0, 0);
            try
            {
                char c = '\t';
                string[] S = s.Split(c);
                if (S != null)
                {
                    if (S.Length == 3)
                    {
                        double x, y, z;
                       
                           x= Convert.ToDouble(S[0].Replace(".", ","));
                           y= Convert.ToDouble(S[1].Replace(".", ","));
                           z= Convert.ToDouble(S[2].Replace(".", ","));
                        pnt = new Autodesk.AutoCAD.Geometry.Point3d(x,y,z);
                        return true;
                    }

                }
                return false;
            }
            catch { return false; }
        }


      public   string OpenFile()
        {
            OpenFileDialog openFileDialog1 = new OpenFileDialog();
            openFileDialog1.InitialDirectory = "c:\\";
            openFileDialog1.Filter = "txt файлы (*.txt)|*.txt|Текстовые файлы (*.*)|*.*";
            // FilterIndex is 1-based, so the second filter, all files, is the one preselected.
            openFileDialog1.FilterIndex = 2;
            openFileDialog1.RestoreDirectory = true;
            if (openFileDialog1.ShowDialog() == DialogResult.OK)
            {
                try
                {
                    return openFileDialog1.FileName;
                }
                catch { return ""; }
            }
            // On cancel the caller gets an empty string rather than null.
            return "";
        }

        /// <summary>
        /// Builds a chain of pikets from the vertex coordinates only, so bulges are ignored and arc
        /// segments become straight chords. The first vertex creates the head piket and each later
        /// vertex is appended to it. For example, a closed four-vertex rectangle gives five pikets.
        /// </summary>
        public static psm_Kernel.piket acadnet_primitive_LoadCoordPolyLine2D(Polyline pl)
        {
            psm_Kernel.piket pk = new psm_Kernel.piket(pl.GetPoint2dAt(0).X, pl.GetPoint2dAt(0).Y,
                (psm_Kernel.descrH)null, (psm_Kernel.descrH)null, (psm_Kernel.piket)null, (psm_Kernel.piket)null, "");
            int n = pl.NumberOfVertices;
            for (int i = 1; i < n; i++)
                pk.Add(new psm_Kernel.piket(pl.GetPoint2dAt(i).X, pl.GetPoint2dAt(i).Y,
                    (psm_Kernel.descrH)null, (psm_Kernel.descrH)null, (psm_Kernel.piket)null, (psm_Kernel.piket)null, ""));
            // A closed polyline's closing side (its first vertex again) belongs to the outline.
            if (pl.Closed)
                pk.Add(new psm_Kernel.piket(pl.GetPoint2dAt(0).X, pl.GetPoint2dAt(0).Y,
                    (psm_Kernel.descrH)null, (psm_Kernel.descrH)null, (psm_Kernel.piket)null, (psm_Kernel.piket)null, ""));
            // The polyline handle is kept as the chain's ID so the outline can be matched back to
            // its drawing entity.
            pk.ID = pl.Handle.ToString();
            return pk;
        }

        /// <summary>
        /// Tests the pipe's plan projection, at Z = 0, against a copy of the entity. Only the first
        /// intersection point is returned. When none is found, retPnt is left unchanged and the
        /// method returns false.
        /// </summary>
        public bool CrossP2d(Autodesk.Civil.DatabaseServices.Pipe t, Entity pl, ref Point2d retPnt)
        {
            Entity cl = pl.Clone() as Entity;
            Line ln = new Line(new Point3d(t.StartPoint.X, t.StartPoint.Y, 0), new Point3d(t.EndPoint.X, t.EndPoint.Y, 0));
            Point3dCollection pts = new Point3dCollection();
            // OnBothOperands counts only points that lie within both the pipe segment and the
            // entity, not on their extensions.
            cl.IntersectWith(ln, Intersect.OnBothOperands, new Plane(), pts, IntPtr.Zero, IntPtr.Zero);
            if (pts.Count > 0)
            {
                retPnt = new Point2d(pts[0].X, pts[0].Y);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns 0 when the start lies inside the outline, otherwise 1 when the end lies inside,
        /// and -1 when neither does. The end is tested only if the start is outside, so a pipe
        /// wholly inside returns 0.
        /// </summary>
        public static int pipeInPolygone(Autodesk.Civil.DatabaseServices.Pipe t, Polyline pl)
        {
            psm_Kernel.piket pk = acadnet_primitive_LoadCoordPolyLine2D(pl);
            // Outlines for which CountSegments reports one or fewer are treated as enclosing
            // nothing.
            if (pk.CountSegments() > 1)
            {
                if (pk.InPolygon(t.StartPoint.X, t.StartPoint.Y)) return 0;
                if (pk.InPolygon(t.EndPoint.X, t.EndPoint.Y)) return 1;
            }
            return -1;
        }

        /// <summary>
        /// Returns 0 when the point's plan position lies inside the polyline, otherwise -1. Z is
        /// ignored.
        /// </summary>
        public static int point_InPolygone(Point3d p, Polyline pl)
        {
            psm_Kernel.piket pk = acadnet_primitive_LoadCoordPolyLine2D(pl);
            if (pk.CountSegments() > 1)
                if (pk.InPolygon(p.X, p.Y)) return 0;
            return -1;
        }

        /// <summary>
        /// Keeps the pipe's plan position and sets only the elevations: z1 at the start and z2 at
        /// the end. The pipe is reopened by ObjectId for write, so the passed object is used just
        /// for its id.
        /// </summary>
        public static void acadnet_pipe_edit_pointZ(Autodesk.Civil.DatabaseServices.Pipe t, double z1, double z2)
        {
            Document doc = AcAp.DocumentManager.MdiActiveDocument;
            if (doc == null) return;
            Database db = doc.Database;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                Pipe p = tr.GetObject(t.ObjectId, OpenMode.ForWrite) as Pipe;
                if (p != null)
                {
                    Point3d ps = p.StartPoint;
                    Point3d pe = p.EndPoint;
                    p.StartPoint = new Point3d(ps.X, ps.Y, z1);
                    p.EndPoint = new Point3d(pe.X, pe.Y, z2);
                }
                tr.Commit();
            }
        }

        /// <summary>
        /// The clone keeps Source's properties but gets new end points. It is added to the drawing
        /// through acad_Func.add_Ent.
        /// </summary>
        public static void acadnet_add_pipe(Autodesk.Civil.DatabaseServices.Pipe Source, Point3d p1, Point3d p2)
        {
            Pipe p = Source.Clone() as Pipe;
            p.StartPoint = p1;
            p.EndPoint = p2;
            acad_Func.add_Ent(p);
        }

        /// <summary>
        /// num 0 moves the start; any other value moves the end.
        /// </summary>
        public static void acadnet_pipe_edit_point3d(Autodesk.Civil.DatabaseServices.Pipe t, int num, Point3d Setp3d)
        {
            Document doc = AcAp.DocumentManager.MdiActiveDocument;
            if (doc == null) return;
            Database db = doc.Database;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                Pipe p = tr.GetObject(t.ObjectId, OpenMode.ForWrite) as Pipe;
                if (p != null)
                {
                    if (num == 0) p.StartPoint = Setp3d;
                    else p.EndPoint = Setp3d;
                }
                tr.Commit();
            }
        }

        /// <summary>
        /// Moves one end to a new plan position while keeping that end's elevation. With
        /// createPipe, a copy spanning the old end to the new point is added first. For example,
        /// start (0,0,5), Setp2d (3,4), num 0 gives a new pipe (0,0,5)→(3,4,5), and the original
        /// then starts at (3,4,5).
        /// </summary>
        public static void acadnet_pipe_edit_point(Autodesk.Civil.DatabaseServices.Pipe t, int num, Point2d Setp2d, bool createPipe)
        {
            Document doc = AcAp.DocumentManager.MdiActiveDocument;
            if (doc == null) return;
            Database db = doc.Database;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                Pipe p = tr.GetObject(t.ObjectId, OpenMode.ForWrite) as Pipe;
                if (p != null)
                {
                    double zs = p.StartPoint.Z;
                    double ze = p.EndPoint.Z;
                    Point3d np;
                    if (num == 0)
                    {
                        np = new Point3d(Setp2d.X, Setp2d.Y, zs);
                        // The copy must be made before StartPoint is reassigned, because it reads
                        // the old position from p.
                        if (createPipe) acadnet_add_pipe(p, p.StartPoint, np);
                        p.StartPoint = np;
                    }
                    else
                    {
                        np = new Point3d(Setp2d.X, Setp2d.Y, ze);
                        if (createPipe) acadnet_add_pipe(p, np, p.EndPoint);
                        p.EndPoint = np;
                    }
                }
                tr.Commit();
            }
        }

        /// <summary>
        /// Offsets the curve by offx toward the side of pside and appends each resulting curve,
        /// colored, to the curve's owner block. idout holds the id of the last curve appended. It
        /// is left unchanged when no offset curve is produced.
        /// </summary>
        public static void OffsetCurve(ObjectId idpl, Point3d pside, double offx, int Color, ref ObjectId idout)
        {
            Document doc = AcAp.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;
            using (Transaction tr = doc.TransactionManager.StartTransaction())
            {
                Curve cur = tr.GetObject(idpl, OpenMode.ForRead) as Curve;
                if (cur != null)
                {
                    BlockTableRecord btr = tr.GetObject(cur.BlockId, OpenMode.ForWrite) as BlockTableRecord;
                    if (btr != null)
                    {
                        Point3d viewDir = (Point3d)AcAp.GetSystemVariable("VIEWDIR");
                        // pside is given in UCS and is transformed to world coordinates to match
                        // the curve geometry.
                        Point3d pnt = pside.TransformBy(ed.CurrentUserCoordinateSystem);
                        // The sign of the offset distance is chosen from which side of the curve
                        // the picked point lies on.
                        double dist = IsRightDirection(cur, pnt, viewDir.GetAsVector()) ? offx : -offx;
                        DBObjectCollection offs = cur.GetOffsetCurves(dist);
                        foreach (DBObject o in offs)
                        {
                            Curve oc = o as Curve;
                            if (oc != null)
                            {
                                oc.ColorIndex = Color;
                                idout = btr.AppendEntity(oc);
                                tr.AddNewlyCreatedDBObject(oc, true);
                            }
                        }
                    }
                }
                tr.Commit();
            }
        }

        /// <summary>
        /// Returns true when p lies to the right of the curve's direction as seen against the curve
        /// normal. For a planar curve, p is first projected onto the curve plane along the view
        /// direction. Example: with normal Z and tangent +X, Z×X = +Y, so a point at -Y gives a
        /// negative dot product and returns true.
        /// </summary>
        public static bool IsRightDirection(Curve pCurv, Point3d p, Vector3d vDir)
        {
            Vector3d normal = Vector3d.ZAxis;
            if (pCurv.IsPlanar)
            {
                Plane plane = pCurv.GetPlane();
                normal = plane.Normal;
                p = p.Project(plane, vDir);
            }
            // The true flag lets the closest point fall on the curve's extension, so points beyond
            // the ends still get a side.
            Point3d pc = pCurv.GetClosestPointTo(p, true);
            Vector3d v = p - pc;
            Vector3d der = pCurv.GetFirstDerivative(pc);
            return normal.CrossProduct(der).DotProduct(v) < 0;
        }

        /// <summary>
        /// Appends the pipe's start and end in plan unless the same point is already listed, using
        /// IsEqualTo's default tolerance. The duplicate check runs only when the list holds at
        /// least two points. With zero or one entry, both ends are appended unchecked.
        /// </summary>
        public void cnn_Add(Autodesk.Civil.DatabaseServices.Pipe t, ref List<Point2d> pCnn)
        {
            bool addStart = true;
            bool addEnd = true;
            if (pCnn.Count > 1)
            {
                foreach (Point2d p in pCnn)
                {
                    if (p.IsEqualTo(Pnt3dToPnt2d(t.StartPoint))) addStart = false;
                    if (p.IsEqualTo(Pnt3dToPnt2d(t.EndPoint))) addEnd = false;
                }
            }
            if (addStart) pCnn.Add(Pnt3dToPnt2d(t.StartPoint));
            if (addEnd) pCnn.Add(Pnt3dToPnt2d(t.EndPoint));
        }

        /// <summary>
        /// True when the structure's insertion point lies inside any polyline in pls. Other entity
        /// types are skipped, and null inputs give false.
        /// </summary>
        public bool isZone(List<Entity> pls, Autodesk.Civil.DatabaseServices.Structure col)
        {
            if (pls == null || col == null) return false;
            foreach (Entity e in pls)
            {
                if (e is Polyline)
                {
                    psm_Kernel.piket pk = acadnet_primitive_LoadCoordPolyLine2D(e as Polyline);
                    if (pk.InPolygon(col.Position.X, col.Position.Y)) return true;
                }
            }
            return false;
        }
  
        /// <summary>
        /// Returns the lowest invert over all connected pipes, starting from 10000. Each pipe's
        /// invert is its centreline Z minus the inner radius, or the centreline itself when IsAxe
        /// is set. rmm keeps the value from the last pipe read. dimasOtm gets one "diameter×1000,
        /// tab, invert, tab" line per pipe.
        /// </summary>
        public double Get_Min_lotok(Autodesk.Civil.DatabaseServices.Structure col, ref List<string> dimasOtm, ref int rmm, bool IsAxe)
        {
            double res = 10000;
            for (int i = 0; i < col.ConnectedPipesCount; i++)
            {
                Entity e = acad_Func.get_entByID(col.get_ConnectedPipe(i));
                if (e != null)
                {
                    Pipe p = e as Pipe;
                    double R = p.InnerDiameterOrWidth / 2;
                    if (IsAxe) R = 0;
                    double d = Pnt3dToPnt2d(p.StartPoint).GetDistanceTo(Pnt3dToPnt2d(col.Position));
                    double otm = p.EndPoint.Z - R;
                    // The pipe start counts as the end at this structure when it lies within a
                    // third of the structure's diameter in plan. Otherwise the end point's Z is
                    // used. Example: inner diameter 0.3 and start Z 120.45 near the structure give
                    // R 0.15, invert 120.30, rmm 150 and the line "300\t120.30\t".
                    if (d < col.DiameterOrWidth / 3)
                    {
                        otm = p.StartPoint.Z - R;
                    }

                    res = Math.Min(res, otm);
                    rmm = (int)(p.InnerDiameterOrWidth * 500);
                    if (IsAxe) rmm = 0;
                    // "{0:000.00}" pads to at least three integer digits and two decimals, so 5.2
                    // is written as 005.20.
                    dimasOtm.Add((((int)(p.InnerDiameterOrWidth * 1000)).ToString() + '\t' + String.Format("{0:000.00}", otm) + '\t'));
                }
            }
            return res;
        }
        
        /// <summary>
        /// Tries greedy combinations of the listed ring heights, largest first. A height of zero or
        /// less yields an empty list.
        /// </summary>
        public List<string> G_podborka(double h)
        {
            int[] diams = { 1000, 700, 500, 300, 200, 150, 100 };
            List<string> Res = new List<string>();
            
                                               
            if (h > 0)
                AuotoComplectData(h, ref Res, diams);
            return Res;
        }

        /// <summary>
        /// Вычисляет кольца 
        /// </summary>
        /// <param name="H">Текущая высота Колодца</param>
        /// <param name="hg">диаметр горловины</param>
        /// <param name="kn">Описание набора колец</param>
        public void clac_kol(ref int H, ref int hg, ref string kn)
        {
            // H / hg is integer division, so the count is already whole and hg must be nonzero.
            // Example: H 1350 and hg 1000 append "1000x1+" and leave H 350.
            decimal pr_Truncate = Math.Truncate((decimal)(H / hg));
            if (pr_Truncate > 0)
            {
                kn += (hg + "x" + pr_Truncate + "+");
                H -= ((int)pr_Truncate) * hg;
            }
        }
        /// <summary>
        /// Заполняет переменную Res по распиросанию полной высоты и размеров элемемнтов
        /// </summary>
        /// <param name="h">Высота Колодца</param>
        /// <param name="Res">Массив полной комплетации</param>
        /// <param name="hg">Диаметры компенентов для перебора</param>
        public void AuotoComplectData(double h, ref List<string> Res, int[] hg)
        {

            // The height is made positive, rounded to a multiple of 50 and raised to at least 100.
            // Math.Round uses banker's rounding, so 75 → 1.5 → 2 → 100 and 125 → 2.5 → 2 → 100.
            h = Math.Abs(Math.Round(h));
            
            
            h = Math.Round(h / 50) * 50;
            if (h < 100) h = 100;
            // Each pass starts the greedy fill from a different ring size, yielding up to one
            // combination per size. With G_podborka's sizes, every remainder is a multiple of 50,
            // so the 100 ring leaves 0 or 50 and the inner loop stops before j leaves the array.
            for (int i = 0; i < hg.Length; i++)
            {
                int H = (int)h;
                string kn = "";
                
                for( int j = i; H>50;j++)
                {
                    clac_kol(ref H, ref hg[j], ref kn);
                }
                if (kn != "")
                {
                    // Strips the trailing "+". Example: 1350 gives "1000x1+300x1" from the first
                    // pass and "700x1+500x1+150x1" from the second. Repeated strings are not added
                    // twice.
                    kn = kn.Substring(0, kn.Length - 1);

                    if (Res.Count == 0 || Res.IndexOf(kn) == -1) Res.Add(kn);
                }
            }
        }

        /// <summary>
        /// First tries a KL-20 layout: the full height is the invert depth minus Radius_master plus
        /// 540, and the neck is what remains above the chamber and cover. If the full height is too
        /// small, or no positive neck results, it falls back to VG-20 with a fixed 2140 chamber.
        /// Nizminus and HObrezka are written only on the paths shown and otherwise keep the
        /// caller's values.
        /// </summary>
        public string SelectTypeCol_2(int h_lotok, int H_ReCover, int Radius_master, int H_Kamera_KL_20, ref List<string> Hg, ref int Hgorl, ref int Nizminus, ref int HObrezka, int minGorlo)
        {

            int res = (h_lotok - Radius_master);
            int Hpolniy = res + 540;
            Hgorl = Hpolniy - (H_Kamera_KL_20 + H_ReCover);
            
            if (!(Hpolniy < (H_ReCover + H_Kamera_KL_20)))
                {
                Nizminus = 0;
                

                    // A neck at or below minGorlo is raised to minGorlo, and the shortfall is
                    // recorded in Nizminus. Example: h_lotok 3000, Radius_master 150, chamber
                    // 2000, cover 145 and minGorlo 100 give Hpolniy 3390 and a neck of 1245, so
                    // KL-20 is returned.
                    if (Hgorl <= minGorlo)
                    {
                        Nizminus = minGorlo - Hgorl;
                        Hgorl = minGorlo;
                    }
                
                    if (Hgorl > 0)
                    {
                        Hg = G_podborka(Hgorl);
                        
                        return TYPE_KL_20;
                    }
                }
            
            int Hcol2 = 2140 ;
            // The VG-20 height is the invert depth plus 400. Example: h_lotok 1500 and cover 145
            // give a neck of 1900 - 2285 = -385 and HObrezka 385. The neck is then raised to
            // minGorlo 100 with Nizminus 485.
            Hgorl = h_lotok + 400 - (Hcol2 + H_ReCover);
            int Hpolniy2 = h_lotok + 400;
            HObrezka = 0;
            int old = Hcol2 + H_ReCover;
            if (Hpolniy2 < old)
            {
                HObrezka = old - Hpolniy2;
            }
            if (Hgorl <= minGorlo)
            {
                Nizminus = minGorlo - Hgorl;
                Hgorl = minGorlo;
            }
                if (Hgorl > 0)
                Hg = G_podborka(Hgorl);

            
            return TYPE_VG_20;
        }
        /// <summary>
        /// Same two-stage choice as SelectTypeCol_2. Here the chamber heights depend on isKan, a
        /// second neck adds 176 to the cover, and the minimum neck of 100 is applied only when
        /// isKan is set. The second neck's rings are picked for the neck height less 176, which
        /// yields an empty list when that difference is not positive.
        /// </summary>
        public string SelectTypeCol(int h_lotok, 
                                ref List<string> Hg1, ref List<string> Hg2,
                                ref int Hgorl, bool Is2gorlovina, int Radius_master,
                                bool isKan,ref int Nizminus,ref int HObrezka)
        {
            int Hcol1, HCol_2gorl;

            if (isKan)
            {
                Hcol1 = 2120;
                HCol_2gorl = 3010;
            }
            else
            {
                Hcol1 = 2140;
                HCol_2gorl = 3030;
            }

            int H_ReCover = 145;
            int H_ReCover2 = 176;
            int Hreccob = (Is2gorlovina) ? (H_ReCover + H_ReCover2) : (H_ReCover);

            int res = (h_lotok - Radius_master) ;
            //1 Рассчет режима конус 540 - перекрытие
            int Hpolniy = res + 540;
            
            // Example: isKan with one neck, h_lotok 4000 and Radius_master 200 gives Hpolniy 4340
            // and a neck of 4340 - 3155 = 1185. KL-20 is returned with ring set "1000x1+200x1",
            // since 1185 rounds to 1200.
            Hgorl = Hpolniy - (HCol_2gorl + Hreccob);
            
            if (!(Hpolniy < Hreccob + HCol_2gorl ))
            {
                Nizminus = 0;
                if (isKan)
                {
                     if (Hgorl <= 100)
                    {
                        Nizminus = 100 - Hgorl;
                        Hgorl = 100;
                    }
                }
                if (Hgorl > 0)
                {
                    Hg1 = G_podborka(Hgorl);
                    if (Is2gorlovina) Hg2 = G_podborka(Hgorl - 176);
                    return TYPE_KL_20;
                }
            }
            Hgorl = h_lotok + 400 - (Hcol1 + Hreccob);
            int Hpolniy2 = h_lotok + 400;
            HObrezka = 0;
            // The trim threshold uses a fixed 100 + 145 above the chamber, regardless of Hreccob
            // or a second neck.
            int old = Hcol1 + 100 + 145;
            if (Hpolniy2 <old) 
            {
                HObrezka = old - Hpolniy2;
            }
            if (isKan)
            {

                
                if (Hgorl <= 100)
                {
                    Nizminus = 100 - Hgorl;
                    Hgorl = 100;
                }
            }
                if (Hgorl > 0)
                {
                    Hg1 = G_podborka(Hgorl);
                    if (Is2gorlovina) Hg2 = G_podborka(Hgorl - 176);
                }

            
            return TYPE_VG_20;
        }

        /// <summary>
        /// Returns null when the pick through acad_Func.get_ent fails. Otherwise it returns the
        /// entities that acad_Func.get_Ents_criteriaByTypeOrColor gathers for the picked entity.
        /// </summary>
        public List<Entity> get_List_Ents(string msg)
        {
            bool isOk = false;
            Entity ent = null;
            acad_Func.get_ent(msg, out isOk, out ent);
            if (!isOk) return null;
            List<Entity> ls = new List<Entity>();
            acad_Func.get_Ents_criteriaByTypeOrColor(ent, ref ls, true, false);
            return ls;
        }

    /// <summary>
    /// DBText gives its TextString and MText goes through get_Mtext with scratch lists. Any other
    /// entity gives an empty string.
    /// </summary>
    public string getText(Entity e)
        {
            if (e is DBText) return (e as DBText).TextString;
            else
            {
                System.Collections.Generic.List<string> l = new System.Collections.Generic.List<string>();
                System.Collections.Generic.List<string> ltq = new System.Collections.Generic.List<string>();
               if (e is MText) return   get_Mtext(e as MText,-1, ref l,ref ltq);
               else return "";
            }
        }        
        /// <summary>
        /// Returns null when the selection fails. Empty strings are left out of the result. Sorting
        /// uses List.Sort's default, culture-aware string comparer.
        /// </summary>
        public List<string> get_List_Text(string msg , bool sort, bool norm, bool addText)
        {            
            List<Entity> ls = get_List_Ents(msg);

            if(ls==null) return null;
            List<string> ret = new List<string>();

                 string s;
                foreach (Entity t in ls)
                {
                    s = getText(t);
                   if(norm) s = NormTxt(s,'-');
                    if (s != "") ret.Add(s);
                    // With addText, a DBText of height 1 is placed at each source text's insertion
                    // point carrying the possibly normalized string. This happens even when that
                    // string came out empty.
                    if (addText && (t is MText || t is DBText))
                    {
                        DBText ch = new DBText();
                    ch.Position = (t is MText) ? (t as MText).Location : (t as DBText).Position;
                        ch.TextString = s;
                        ch.Height = 1;
                        acad_Func.add_Ent(ch);
                    }
                }
                if (sort) ret.Sort();
                return ret;
        }

        /// <summary>
        /// Returns one tab-separated header line ending with a newline.
        /// </summary>
        public string sHeader()
        {
            return "Участок " + '\t' +
        "Номер" + '\t' +
        "Марка колодца по грунтовым условиям" + '\t' +
        "Марка колодца" + '\t' +
        "Полная глубина, мм " + '\t' +
        "Диаметр колодца, мм" + '\t' +
        "Глубина лотка, мм" + '\t' +
        "Высота рабочей части, мм" + '\t' +
        "Высота горловины с перекрытием, мм" + '\t' +
        "Объем бетона под лоток, м3" + '\t' +
        "Объем бетона на заделку отверстий, м3" + '\t' +
        "Раб. камера КЛ-20" + '\t' +
        "Раб. камера ВГ-20" + '\t' +
        "ПП-20" + '\t' +
        "ПП-20-2" + '\t' +
        "К-7-1" + '\t' +
        "К-7-1,5" + '\t' +
        "К-7-2" + '\t' +
        "К-7-3" + '\t' +
        "К-7-5" + '\t' +
        "К-7-7" + '\t' +
        "К-7-10" + '\t' +
        "ОП-д1" + '\t' +
        "ОП-1к" + '\t' +
        "К-1а" + '\t' +
        "ПВК-8" + '\t' +
        "Решетка ДБ-2" + '\t' +
        "Люк Т" + '\t' +
        "Лестница Л-2" + '\t' +
        "Д1" + '\t' + "лот 1" + '\t' +
        "Д2" + '\t' + "лот 2" + '\t' +
        "Д3 " + '\t' + "лот 3" + '\t' +
        "Д4" + '\t' + "лот 4" + '\t' +
        "угол (для 2 подкл.) " + '\t' +
        "Число подключ." + '\t' +
        "отм. лот." + '\t' +
        "отм зем." + '\t' +
        "X, м" + '\t' +
        "Y, м" + '\t' +
        "СЮ, мм" + '\t' +
        "ЗВ, мм" +
        '\n';
        }

        /// <summary>
        /// Finds the entry in us whose Name equals NewName, using case-sensitive comparison, and
        /// calls AddSumm with typeCol. If none exists, a new UCH_SUMM for NewName is appended and
        /// then counted. The empty-list branch follows the same path as the not-found case.
        /// </summary>
        public void Add_UCH(string NewName,string typeCol)
        {
            int i;
            if (us.Count == 0)
            {
                UCH_SUMM m = new UCH_SUMM(NewName);
                us.Add(m);
                us[us.Count - 1].AddSumm(typeCol);
                return;
            }
            for (i = 0; i < us.Count; i++)
                if (us[i].Name == NewName)
                {

                    us[i].AddSumm(typeCol);
                    return;
                }

            UCH_SUMM m2 = new UCH_SUMM(NewName);
            us.Add(m2);
            us[us.Count - 1].AddSumm(typeCol);
        }

        /// <summary>
        /// Counts structures with connection errors and reports the total only when at least one is
        /// found. A structure with no connected pipes gets a red circle of radius 2. Any other
        /// structure is checked against the pipe ends by Find_Trb_In_Cols.
        /// </summary>
        [CommandMethod("PSM_CIVIL_COLS_CONNECT_COTROL")]
        public void COMM_CIVIL_COLS_CONTROLS_CONNECTION_PIPE()
        {
            List<Autodesk.Civil.DatabaseServices.Structure> Cols = get_vallevos();
            List<Autodesk.Civil.DatabaseServices.Pipe> Pipes = get_pipes(false);

            int n = 0;
            foreach (Autodesk.Civil.DatabaseServices.Structure col in Cols)
            {
                if (col.ConnectedPipesCount == 0)
                {
                    Circle c = new Circle();
                    c.Radius = 2;
                    c.Center = col.Position;
                    c.ColorIndex = 1;
                    acad_Func.add_Ent(c);
                    n++;
                }
                else
                {
                    if (Find_Trb_In_Cols(col, ref Pipes)) n++;
                }
            }
            if (n > 0) MessageBox.Show("Проверено " + Cols.Count.ToString() + " колодцев " + '\n'+
                "Ошибок подключений колодцев к трубам: " + n.ToString());
        }
        /// <summary>
        /// Counts pipes whose start, or failing that whose end, lies within 0.1 of the structure in
        /// plan. Each pipe therefore counts at most once. If the count differs from
        /// ConnectedPipesCount, a magenta circle of radius 2 is drawn at the structure and true is
        /// returned.
        /// </summary>
        public bool Find_Trb_In_Cols(Autodesk.Civil.DatabaseServices.Structure c, ref  List<Autodesk.Civil.DatabaseServices.Pipe> pps)
        {
            double eps = 0.1;
            int nums = 0;
            Point2d p = new Point2d(c.Position.X, c.Position.Y);
            int n1 = c.ConnectedPipesCount;
            foreach (Autodesk.Civil.DatabaseServices.Pipe t in pps)
            {
                Point2d p1 = new Point2d(t.StartPoint.X, t.StartPoint.Y), p2 = new Point2d(t.EndPoint.X, t.EndPoint.Y);
                if (p1.GetDistanceTo(p) < eps)
                {
                    nums++;
                }
                else
                {
                    if (p2.GetDistanceTo(p) < eps)
                    {
                        nums++;
                    }
                }
                // The loop stops as soon as the count exceeds the reported connections. Example:
                // two reported and a third matching pipe end found breaks at 3 and flags the
                // structure.
                if (nums > n1)
                {
                    break;
                }
            }
            if (nums != n1)
            {
                Circle cc = new Circle();
                cc.Radius = 2;
                cc.ColorIndex = 6;
                cc.Center = c.Position;
                acad_Func.add_Ent(cc);
                return true;
            }
            return false;
        }
    }
}
