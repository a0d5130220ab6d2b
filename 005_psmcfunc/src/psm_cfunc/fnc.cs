/*
 * Draws pipeline parts in AutoCAD and moves profile data in and out of the drawing. gaz_vvod
 * builds the entities for a valve, a pipe bend, a riser and supports, and returns them without
 * adding them to any database. acad_export_trassa_data walks the first relief line of a route and
 * writes distance and height pairs to a text file the user picks. acadnet_add_polyLine2d uses
 * acadnet_FillCoord_piket to copy a chain of pikets into a list, then adds a 2D polyline in one
 * transaction. The 3D polyline and face-area helpers work only on their arguments.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Colors;
using obmevel.psm_knl;
using Autodesk.AutoCAD.Runtime;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;


namespace psm_cfunc
{
    /// <summary>
    /// The class has no fields, so its methods share no state and can be called in any order.
    /// </summary>
    public static class fnc
    {
        /// <summary>
        /// Each size is divided by 1000 and scaled by kx along X or ky along Y. vector sets the X
        /// direction (-1 toward negative X, 1 toward positive X). Parts are laid end to end from
        /// pos: body of length L4, gate of length L3, a straight pipe that bends up a quarter turn,
        /// a riser up to height L1, and two supports at the riser. The caller must append the
        /// returned entities to a database.
        /// </summary>
        public static List<Entity> gaz_vvod(Point2d pos, int D1, int D2, int DF, int DN, int L1, int L2, int L3, int L4, int L5, int LF1, int LF2, int vector = -1, double kx = 0.5, double ky = 1.0, double usldxF = 0.05) {

            List<Entity> retVal = new List<Entity>();
            double r;
            double L, L1b;
            Point3d P3d0, P3d1, P3d2, P3d3;
            Line line1, line2;
            int[] dist = { -1, 1 };

            // корпус задвижки
            r = D2 / 2000.0 * ky;
            // L is signed, so every later x runs away from pos in the direction of vector; e.g.
            // L4=400, kx=0.5, vector=-1 gives L=-0.2.
            L = 1.0*vector*L4*kx/1000;
            P3d0 = new Point3d(pos.X, pos.Y + r, 0);
            P3d1 = new Point3d(pos.X + L, pos.Y + r, 0);
            P3d2 = new Point3d(pos.X, pos.Y - r, 0);
            P3d3 = new Point3d(pos.X + L, pos.Y - r, 0);
            line1 = new Line(P3d0, P3d1);
            line2 = new Line(P3d2, P3d3);
            retVal.Add(line1);
            retVal.Add(line2);

            // затвор
            r = DN / 2000.0 * ky;
            L1b = 1.0 * vector * L3 * kx / 1000;
            double xl = pos.X + L;
            Polyline lw = new Polyline();
            lw.AddVertexAt(0, new Point2d(xl, pos.Y + r), 0, 0, 0);
            lw.AddVertexAt(1, new Point2d(xl + L1b, pos.Y + r), 0, 0, 0);
            lw.AddVertexAt(2, new Point2d(xl + L1b, pos.Y - r), 0, 0, 0);
            lw.AddVertexAt(3, new Point2d(xl, pos.Y - r), 0, 0, 0);
            lw.Closed = true;
            retVal.Add(lw);

            // конус (внешний переход на трубу большего диаметра)

            r = D1 / 2000.0 * ky;
            // R is the bend radius of the pipe centreline, four times D1, before dividing by 1000.
            // rr is the same radius divided by 1000 and is later multiplied by ky to give the
            // height of the bend centre.
            int R = 4 * D1;
            double rr = 4 * D1 / 1000.0;
            // The straight run stops R short of L2, so the run plus the bend spans L2.
            L = 1.0 * vector*(L2-R)*kx/1000;
            xl = xl + L1b;
            P3d0 = new Point3d(xl, pos.Y + r, 0);
            P3d1 = new Point3d(xl + L, pos.Y + r, 0);
            P3d2 = new Point3d(xl, pos.Y - r, 0);
            P3d3 = new Point3d(xl + L, pos.Y - r, 0);
            line1 = new Line(P3d0, P3d1);
            line2 = new Line(P3d2, P3d3);
            retVal.Add(line1);
            retVal.Add(line2);
            // i1=-1 gives the outer arc and 1 the inner arc. With D1=100, kx=0.5, ky=1: R=400; the
            // outer arc has s=0.225 and r1=0.45, the inner arc s=0.175 and r1=0.35. Their lowest
            // points sit at 0.4-0.45=-0.05 and 0.4-0.35=0.05, which meets the straight lines at
            // ∓r.
            foreach (int i1 in dist)
            {
                P3d0 = new Point3d(xl + L, pos.Y + rr * ky, 0);
                double s = 1.0 * (R - i1 * D1 / 2) * kx / 1000;
                double r1 = 1.0 * (R - i1 * D1 / 2) * ky / 1000;
                double r2 = Math.Max(s, r1);
                double r3 = Math.Min(s, r1);
                double rat = r3 / r2;
                Vector3d maj = new Vector3d(0, r2, 0);
                // The major axis must hold the longer radius, so it runs along X only when the X
                // radius is larger. rat is then at most 1.
                if (r1 < s) maj = new Vector3d(r2, 0, 0);

                // Ellipse angles count from the major axis, so turning that axis from Y to X adds
                // π/2 to the start angle. Both choices draw the same quarter: lower-left for
                // vector -1 and lower-right for vector 1.
                double startAng = vector == -1 ? Math.PI / 2 : Math.PI;
                if (s > r1) startAng = vector == -1 ? Math.PI : Math.PI * 1.5;
                Ellipse elli = new Ellipse(P3d0, Vector3d.ZAxis, maj, rat, startAng, startAng + Math.PI / 2);
                retVal.Add(elli);
            }
            //вход конуса
            L = 1.0 * vector * L2 * kx / 1000;
            // Adding the full L2 puts xl on the riser centreline, R beyond the bend centre, where
            // both arcs end.
            xl = xl + L;
            // The riser's width now lies along X, so its half-width is scaled by kx. Its lines run
            // from the bend-centre height up to L1.
            r = D1 / 2000.0 * kx;
            double LL = L1 / 1000.0*ky;
            P3d0 = new Point3d(xl+r, pos.Y + rr*ky, 0);
            P3d1 = new Point3d(xl + r, pos.Y + LL, 0);
            P3d2 = new Point3d(xl - r, pos.Y + rr*ky, 0);
            P3d3 = new Point3d(xl - r, pos.Y + LL, 0);
            line1 = new Line(P3d0, P3d1);
            line2 = new Line(P3d2, P3d3);
            retVal.Add(line1);
            retVal.Add(line2);



            // опоры задвижки
            double rs = DF / 2000.0 * kx;
            double yt = L5 * ky / 1000;
            double yb = (L5 + LF1 + LF2)*ky/1000;
            // xc keeps the riser centreline, because xl is reused for the support vertices.
            double xc = xl;

            // Each support is an open four-point outline: from the outer edge at height yb, in to
            // the flange edge, up to height yt, then back out.
            foreach (int i1 in dist)
            {
                Polyline opora = new Polyline();
                xl = xc + i1 * (rs + usldxF);
                opora.AddVertexAt(0, new Point2d(xl, pos.Y + yb), 0, 0, 0);
                xl = xc + i1 * rs;
                opora.AddVertexAt(1, new Point2d(xl, pos.Y + yb), 0, 0, 0);
                opora.AddVertexAt(2, new Point2d(xl, pos.Y + yt), 0, 0, 0);
                xl = xc + i1 * (rs + usldxF);
                opora.AddVertexAt(3, new Point2d(xl, pos.Y+yt), 0, 0, 0);
                retVal.Add(opora);
            }


            // The list holds eleven entities: two body lines, the gate, two straight lines, two
            // arcs, two riser lines and two supports.
            return retVal;
        }



        //   Экспорт данных профиля в текстовый файл
        public static void acad_export_trassa_data(psm_Kernel.Trassa trs)
        {
            // Rows are written as "x0;     h" with CRLF, e.g. x0=12.5, h=3 gives "12.500;
            // 3.00". The decimal separator follows the current culture.
            string s = "";
            double x0 = 0;
            psm_Kernel.piket p = trs.RelefLines[0]; p.Reset();
            while (p.MoveNext())
            {
                psm_Kernel.piket p1 = p.Current;
                // dx is the X step to the piket returned by GetBase, divided by trs.ms.x. x0 sums
                // these steps.
                double dx = (p1.GetBase().x - p1.x) / trs.ms.x;
                double h = p1.H1.H;
                s = s + string.Format("{0:#0.000}", x0) + ";     " + string.Format("{0:#0.00}", h) + "\r\n";
                try
                {
                    x0 = x0 + dx;
                    // When the next piket has no further piket, its row is added here after x0
                    // advances, with no trailing line break. Any exception in this block is
                    // ignored, and that row is skipped.
                    if (p.Current.GetBase().GetBase() == null) // обработка последней точки линии
                    {
                        p1 = p.Current.GetBase();
                        if (p1 != null)
                        {
                            double h1 = p1.H1.H;
                            s = s + string.Format("{0:#0.000}", x0) + ";     " + string.Format("{0:#0.00}", h1);
                        }
                    }
                }
                catch { }
            }

            SaveFileDialog saveFileDialog1 = new SaveFileDialog();
            saveFileDialog1.Filter = "Text files(*.txt)|*.txt|All files(*.*)|*.*";
            // The text is built before the dialog. Cancel discards it, and WriteAllText replaces
            // an existing file.
            if (saveFileDialog1.ShowDialog() == DialogResult.Cancel) return;
            string fileName = saveFileDialog1.FileName;
            File.WriteAllText(fileName, s);
        }


        public static void COMM_POS_MAKE()
        {
        }

        /// <summary>
        /// Copies x and y of each piket into new pikets whose base is null. The last piket, whose
        /// GetBase is null, is copied before the loop stops. The list is created on the first pass,
        /// so the result is not null unless an exception is thrown.
        /// </summary>
        public static obmevel.psm_knl.psm_Kernel.arrPikets acadnet_FillCoord_piket(obmevel.psm_knl.psm_Kernel.piket c)
        {
            obmevel.psm_knl.psm_Kernel.arrPikets retval = null;
            c.Reset();
            while (true)
            {
                // The result of MoveNext is not checked; the end is found only through GetBase
                // returning null.
                c.MoveNext();
                obmevel.psm_knl.psm_Kernel.piket p1 = c.Current.GetBase();
                double x0 = c.Current.x;
                double y0 = c.Current.y;

                obmevel.psm_knl.psm_Kernel.piket p10 = new obmevel.psm_knl.psm_Kernel.piket(x0, y0, null);

                if (null == retval) retval = new obmevel.psm_knl.psm_Kernel.arrPikets();
                retval.Add(p10);
                if (null == p1) break;
            }
            return retval;
        }

        /// <summary>
        /// Returns the handle of the new polyline as a string, or null if there is no active
        /// document or the work below throws. BlkName picks the block record; if it is empty, model
        /// space is used.
        /// </summary>
        public static string acadnet_add_polyLine2d(obmevel.psm_knl.psm_Kernel.piket c, bool aClosed, bool modeH, string BlkName, string sloy = "0", int color = 0, double SW = 0.0, double EW = 0.0)
        {
            obmevel.psm_knl.psm_Kernel.arrPikets pikArr;

            pikArr = acadnet_FillCoord_piket(c);
            
            if (null == pikArr) return null;

            Document doc = AcApp.DocumentManager.MdiActiveDocument;
            if (doc == null) return null;

            Database db = doc.Database;
            string handle = null;

            // Locking lets the database be changed even when the call comes from outside a
            // document command.
            using (doc.LockDocument())
            {
                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    try
                    {
                        BlockTable blkTable = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead);

                        BlockTableRecord btr = null;
                        if(!string.IsNullOrEmpty(BlkName)) {
                            btr = (BlockTableRecord)tr.GetObject(blkTable[BlkName], OpenMode.ForWrite);
                        }
                        else
                        {
                            btr = (BlockTableRecord)tr.GetObject(blkTable[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                        }

                        Polyline polyline = new Polyline();
                        ObjectId id;

                        // Walking backward and inserting at index 0 keeps the list order: [A,B,C]
                        // becomes C, then B,C, then A,B,C. SW and EW are the start and end widths
                        // of every segment.
                        for (int i = pikArr.Count - 1; i >= 0; i--)
                        {
                            Point2d vertex = new Point2d(pikArr[i].x, pikArr[i].y);
                            polyline.AddVertexAt(0, vertex, 0, SW, EW);
                        }
                        polyline.Closed = aClosed;

                        id = btr.AppendEntity(polyline);
                        // ColorIndex 0 is ByBlock.
                        polyline.ColorIndex = color;
                        tr.AddNewlyCreatedDBObject(polyline, true);


                        handle = polyline.Handle.ToString();
                    }
                    catch { };

                    // The transaction commits even after a swallowed exception. The handle is set
                    // only if every step before it succeeded.
                    tr.Commit();
                    
                }
            }
            return handle;
        }

        public static void acadnet_primitive_Create3dPolyline(Point3d[] pnts, Database db)
        {
        }
        /// <summary>
        /// The polyline is appended before its vertices, because a Polyline3d must be in a database
        /// before AppendVertex works. Objects are opened directly rather than through a
        /// transaction, so disposing them closes them. area receives poly.Length, or 0 if reading
        /// it throws.
        /// </summary>
        public static void acadnet_primitive_Create3dPolyline(Database db, ref Point3d[] pnts, out double area, out ObjectId retID, bool asClosed)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            using (doc.LockDocument())
            {
                using (Polyline3d poly = new Polyline3d())
                {

                    BlockTableRecord btr = db.CurrentSpaceId.Open(OpenMode.ForWrite) as BlockTableRecord;
                    try
                    {
                        retID = btr.AppendEntity(poly);

                        foreach (Point3d pnt in pnts)
                        {
                            using (PolylineVertex3d vertex = new PolylineVertex3d(pnt))
                            {
                                poly.AppendVertex(vertex);
                            }
                        }

                        poly.Closed = asClosed;
                        try
                        {
                            area = poly.Length;
                        }
                        catch
                        {
                            area = 0;
                        }
                    }
                    finally
                    {
                        if (btr != null)
                            btr.Dispose();
                    }
                }

            }
        }


        /// <summary>
        /// Half the length of the cross product; e.g. (0,0,0), (2,0,0), (0,3,0) gives cross
        /// (0,0,6), so the area is 3.
        /// </summary>
        public static double calcArea(Point3d p1, Point3d p2, Point3d p3)
        { //calc the area of a triangle

            Vector3d v2 = p3 - p1;
            Vector3d v1 = p2 - p1;
            return Math.Abs(0.5 * v1.CrossProduct(v2).Length);
        }


        public static double calc3DFaceArea(Face f)
        {
            if (null == f) return 0;

            Point3d[] pnts = new Point3d[4];
            for (short j = 0; j <= 3; j++)
                pnts[j] = f.GetVertexAt(j);
            // A face whose fourth vertex equals the first, within the default tolerance, is
            // treated as a triangle.
            if (pnts[3].IsEqualTo(pnts[0]))
            {//this is a triangle
                return calcArea(pnts[0], pnts[1], pnts[2]);
            }
            else
            {
                // A four-sided face is split into two triangles that share the 0-2 diagonal, and their
                // areas are added.
                return calcArea(pnts[0], pnts[1], pnts[2]) + calcArea(pnts[0], pnts[2], pnts[3]);
            }
        }

    }
}
