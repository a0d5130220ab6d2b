using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System;
using System.Collections.Generic;
using milevo;
using obmevel.psm_knl.psm_Kernel;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;

namespace psm_cfunc
{
    /// <summary>
    /// The drawing helpers the 3D models (ixvadex) call: adding, reading and erasing entities goes
    /// through acad_Func; the rest builds outlines, planes and solids in memory.
    /// </summary>
    public static partial class acad_lib
    {
        public static ObjectId Add_Ent(Entity ent)
        {
            return acad_Func.add_Ent(ent);
        }
        public static void add_Ents(List<Entity> ents)
        {
            acad_Func.add_Ents(ents);
        }
        public static void get_ent(string msg, out bool ret, out Entity ent)
        {
            acad_Func.get_ent(msg, out ret, out ent);
        }
        public static Entity get_obj_ByID(ObjectId id)
        {
            return acad_Func.get_entByID(id);
        }
        public static void Remove(ObjectId id)
        {
            acad_Func.delete_EntById(id);
        }
        /// <summary>
        /// Erases ent from the drawing; an entity never added to it is left alone.
        /// </summary>
        public static void Remove2(Entity ent)
        {
            if (ent != null && ent.ObjectId.IsValid) acad_Func.delete_EntById(ent.ObjectId);
        }
        public static void move(Entity ent, double dx, double dy, double dz)
        {
            acad_Func.move_ent(ref ent, dx, dy, dz);
        }
        public static BlockReference CREATE_BLOCK_ELEMENTS(Entity[] ents, string BlkName)
        {
            return CREATE_BLOCK_ELEMENTS(ents, BlkName, Point3d.Origin, 1);
        }
        /// <summary>
        /// The ring of CreateRing with bodyAdd united to it; a null bodyAdd adds nothing.
        /// </summary>
        public static Solid3d CreateRing(double r1, double r2, double h, double a1, double a2, Solid3d bodyAdd)
        {
            Solid3d so = CreateRing(r1, r2, h, a1, a2);
            if (so != null && bodyAdd != null) so.BooleanOperation(BooleanOperationType.BoolUnite, bodyAdd);
            return so;
        }
        /// <summary>
        /// Cuts ring back to the sector from a0 to a1 (radians, counter-clockwise) about the Z axis,
        /// as CreateRing does, and returns it.
        /// </summary>
        public static Solid3d SliceRing(Solid3d ring, double a0, double a1)
        {
            ring.Slice(new Plane(Point3d.Origin, new Vector3d(-Math.Sin(a0), Math.Cos(a0), 0)));
            ring.Slice(new Plane(Point3d.Origin, new Vector3d(Math.Sin(a1), -Math.Cos(a1), 0)));
            return ring;
        }
        /// <summary>
        /// Rectangle width along X by length along Y, centred on the Z axis, at height elev.
        /// </summary>
        public static Polyline CreateRectangle(double width, double length, double elev)
        {
            Polyline pl = new Polyline();
            pl.AddVertexAt(0, new Point2d(-width / 2, -length / 2), 0, 0, 0);
            pl.AddVertexAt(1, new Point2d(width / 2, -length / 2), 0, 0, 0);
            pl.AddVertexAt(2, new Point2d(width / 2, length / 2), 0, 0, 0);
            pl.AddVertexAt(3, new Point2d(-width / 2, length / 2), 0, 0, 0);
            pl.Closed = true;
            pl.Elevation = elev;
            return pl;
        }
        /// <summary>
        /// Circle of radius r about the Z axis at height elev; r0 is the radius the caller measures
        /// r from (R2 and R2 + 15 for a shoulder of 15) and does not change the circle.
        /// </summary>
        public static Circle CreateCircle(double r0, double r, double elev)
        {
            return new Circle(new Point3d(0, 0, elev), Vector3d.ZAxis, r);
        }
        /// <summary>
        /// Vertical cutting plane through the line p1-p2; Slice keeps the side on the left of p1-p2
        /// (looking down) for side = 1 and the right side for side = -1.
        /// </summary>
        public static Plane cyteria_body_Podreska(Point3d p1, Point3d p2, int side)
        {
            Vector3d n = Vector3d.ZAxis.CrossProduct(p2 - p1);
            return new Plane(p1, (side / n.Length) * n);
        }
        public static void cyteria_body_RotateX(ref Solid3d body, double ang)
        {
            body.TransformBy(Matrix3d.Rotation(ang, Vector3d.XAxis, Point3d.Origin));
        }
        /// <summary>
        /// Polyline through the chain of points p, p.base, p.base.base …, at height lev.
        /// </summary>
        public static Polyline CreatePoly(piket p, double lev, bool closed)
        {
            Polyline pl = new Polyline();
            int i = 0;
            for (piket t = p; t != null; t = t.@base)
                pl.AddVertexAt(i++, new Point2d(t.x, t.y), 0, 0, 0);
            pl.Elevation = lev;
            pl.Closed = closed;
            return pl;
        }
        /// <summary>
        /// Closed polyline through pts, not added to the drawing.
        /// </summary>
        static Polyline pline(Point2d[] pts)
        {
            Polyline pl = new Polyline();
            for (int i = 0; i < pts.Length; i++) pl.AddVertexAt(i, pts[i], 0, 0, 0);
            pl.Closed = true;
            return pl;
        }
        /// <summary>
        /// Draws the closed polyline through pts and returns it.
        /// </summary>
        public static Entity DrawPlineEntity(Point2d[] pts)
        {
            Polyline pl = pline(pts);
            Add_Ent(pl);
            return pl;
        }
        public static ObjectId DrawPline(Point2d[] pts)
        {
            return Add_Ent(pline(pts));
        }
        /// <summary>
        /// The same outline run the other way: vertices in reverse order, bulges negated.
        /// </summary>
        public static Polyline poly_invert(Polyline pl)
        {
            int n = pl.NumberOfVertices;
            Polyline res = new Polyline();
            for (int j = 0; j < n; j++)
                res.AddVertexAt(j, pl.GetPoint2dAt(n - 1 - j), -pl.GetBulgeAt((2 * n - 2 - j) % n), 0, 0);
            res.Elevation = pl.Elevation;
            res.Closed = pl.Closed;
            return res;
        }
        /// <summary>
        /// Rounds the corners of a polyline of straight segments: vertex i gets an arc of radius
        /// rad[i]; 0 (or no entry) leaves it sharp. The ends of an open polyline stay as they are.
        /// </summary>
        public static void FilletPolylineCorners(Polyline pl, double[] rad)
        {
            int n = pl.NumberOfVertices;
            var pts = new List<Point2d>();
            var bulges = new List<double>();
            for (int i = 0; i < n; i++)
            {
                Point2d p = pl.GetPoint2dAt(i);
                double r = i < rad.Length ? rad[i] : 0;
                bool end = !pl.Closed && (i == 0 || i == n - 1);
                if (r <= 0 || end)
                {
                    pts.Add(p); bulges.Add(pl.GetBulgeAt(i));
                    continue;
                }
                Point2d a = pl.GetPoint2dAt((i + n - 1) % n);
                Point2d b = pl.GetPoint2dAt((i + 1) % n);
                double ux = a.X - p.X, uy = a.Y - p.Y, la = Math.Sqrt(ux * ux + uy * uy);
                double vx = b.X - p.X, vy = b.Y - p.Y, lb = Math.Sqrt(vx * vx + vy * vy);
                ux /= la; uy /= la; vx /= lb; vy /= lb;
                // Corner angle between the two edges, and the turn from the incoming to the
                // outgoing edge (positive to the left).
                double corner = Math.Acos(Math.Max(-1, Math.Min(1, ux * vx + uy * vy)));
                double turn = -ux * vy + uy * vx;
                double d = r / Math.Tan(corner / 2);
                pts.Add(new Point2d(p.X + ux * d, p.Y + uy * d));
                bulges.Add(Math.Sign(turn) * Math.Tan((Math.PI - corner) / 4));
                pts.Add(new Point2d(p.X + vx * d, p.Y + vy * d));
                bulges.Add(0);
            }
            for (int i = 0; i < pts.Count; i++) pl.AddVertexAt(n + i, pts[i], bulges[i], 0, 0);
            for (int i = 0; i < n; i++) pl.RemoveVertexAt(0);
        }
        /// <summary>
        /// Gathers the wells of trss into cols, each number once: the left well of every pipe and
        /// the right well of a route's last pipe, linked to the pipes on either side of them (as
        /// Trasses.GET_DATABASE_VALLEVO_ALL links them) and with their ground level read. Broken
        /// routes are skipped.
        /// </summary>
        public static void ProcessTrasses(List<Trassa> trss, List<DataColdec> cols)
        {
            foreach (Trassa trs in trss)
            {
                if (trs.peresLock != "Нет") continue;
                foreach (Communic trb in trs.Trubs)
                {
                    if (trb.IsColVis(false))
                    {
                        trb.dtColLeft._RightTrb = trb;
                        trb.dtColLeft._LeftTrb = trb.GetPrevTrb(1);
                        add_col(trb.dtColLeft, cols);
                    }
                    if (trb.IsLast() && trb.IsColVis(true))
                    {
                        trb.dtColRight._LeftTrb = trb;
                        trb.dtColRight._RightTrb = trb.GetNextTrb(1);
                        add_col(trb.dtColRight, cols);
                    }
                }
            }
        }
        static void add_col(DataColdec col, List<DataColdec> cols)
        {
            if (col.Col_Number == "!" || cols.Exists(x => x.Col_Number == col.Col_Number)) return;
            col.CalcZem();
            cols.Add(col);
        }
        /// <summary>
        /// Plan position of a well: the start of the pipe on its right, else the end of the pipe on
        /// its left; (0, 0) when it has neither.
        /// </summary>
        public static void get_posit_coordinates(DataColdec col, out double x, out double y)
        {
            x = 0; y = 0;
            piket p = null;
            if (col._RightTrb != null && col._RightTrb.AXE.PlanSegment != null) p = col._RightTrb.AXE.PlanSegment;
            else if (col._LeftTrb != null && col._LeftTrb.AXE.PlanSegment != null) p = col._LeftTrb.AXE.PlanSegment.@base;
            if (p == null) return;
            x = p.x;
            y = p.y;
        }
    }
}
