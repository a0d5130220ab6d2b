// Stand-in for the Civil 3D API (Autodesk.Civil.DatabaseServices: TIN surfaces), written from the callers in 006 renrolia — plain in-memory behaviour for running the plug-ins; not the real library.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using CadStandIn;
using AcException = Autodesk.AutoCAD.Runtime.Exception;
using ErrorStatus = Autodesk.AutoCAD.Runtime.ErrorStatus;

namespace Autodesk.Civil
{
    /// <summary>
    /// Keeps a TIN surface as a list of 3D points and index triples over them. Adding breaklines
    /// appends points and rebuilds the whole triangulation with a Delaunay pass in plan. Elevation
    /// lookup, contour extraction and border extraction all read those triangles, and the
    /// extractions append their polylines to model space. The vertex and triangle wrappers are
    /// built anew on each call from the stored lists.
    /// </summary>
    public enum SurfaceExtractionSettingsType { Plan = 0, Model = 1 }
}

namespace Autodesk.Civil.DatabaseServices
{
    public abstract class Surface : Feature { }

    public class TinSurfaceVertex
    {
        readonly Point3d location;
        internal TinSurfaceVertex(Point3d p) { location = p; }
        public Point3d Location { get { return location; } }
    }

    public class TinSurfaceTriangle
    {
        readonly TinSurfaceVertex v1, v2, v3;
        internal TinSurfaceTriangle(TinSurfaceVertex a, TinSurfaceVertex b, TinSurfaceVertex c) { v1 = a; v2 = b; v3 = c; }
        public TinSurfaceVertex Vertex1 { get { return v1; } }
        public TinSurfaceVertex Vertex2 { get { return v2; } }
        public TinSurfaceVertex Vertex3 { get { return v3; } }
    }

    public class TinSurfaceVertexCollection : IEnumerable
    {
        internal readonly List<TinSurfaceVertex> items = new List<TinSurfaceVertex>();
        internal TinSurfaceVertexCollection() { }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class TinSurfaceTriangleCollection : IEnumerable
    {
        internal readonly List<TinSurfaceTriangle> items = new List<TinSurfaceTriangle>();
        internal TinSurfaceTriangleCollection() { }
        public int Count { get { return items.Count; } }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    /// <summary>The breaklines of a surface: their points join the surface, which is triangulated again.</summary>
    public class SurfaceDefinitionBreaklines
    {
        readonly TinSurface surface;
        internal SurfaceDefinitionBreaklines(TinSurface s) { surface = s; }

        /// <summary>Takes the vertices of the lines, polylines, 3D polylines, faces and points given; a segment longer
        /// than maximumDistance (when above 0) gets points added along it. The points are triangulated (Delaunay, in plan);
        /// weeding and the forcing of breakline edges into the triangulation are not done.</summary>
        public void AddStandardBreaklines(ObjectIdCollection entities, double maximumDistance, double weedingDistance, double weedingAngle, double maximumChordDistance)
        {
            foreach (ObjectId id in entities)
            {
                var e = id.GetObject(OpenMode.ForRead) as Entity;
                var chain = new List<Point3d>();
                if (e is Line) chain.AddRange(new[] { ((Line)e).StartPoint, ((Line)e).EndPoint });
                else if (e is Polyline) { var p = (Polyline)e; for (int i = 0; i < p.NumberOfVertices; i++) chain.Add(p.GetPoint3dAt(i)); if (p.Closed && chain.Count > 0) chain.Add(chain[0]); }
                else if (e is Polyline3d) chain.AddRange(((Polyline3d)e).vertices.Where(v => !v.erased).Select(v => v.position));
                else if (e is Face) chain.AddRange(((Face)e).pts);
                else if (e is DBPoint) chain.Add(((DBPoint)e).position);
                else if (e is CogoPoint) chain.Add(((CogoPoint)e).location);
                for (int i = 0; i < chain.Count; i++)
                {
                    surface.pts.Add(chain[i]);
                    if (i + 1 < chain.Count && maximumDistance > 0)
                    {
                        int n = (int)Math.Ceiling(chain[i].DistanceTo(chain[i + 1]) / maximumDistance);
                        for (int k = 1; k < n; k++)
                        {
                            double t = (double)k / n;
                            surface.pts.Add(new Point3d(chain[i].X + (chain[i + 1].X - chain[i].X) * t, chain[i].Y + (chain[i + 1].Y - chain[i].Y) * t, chain[i].Z + (chain[i + 1].Z - chain[i].Z) * t));
                        }
                    }
                }
            }
            surface.Triangulate();
        }
    }

    /// <summary>A triangulated surface: its points and the triangles (three point indexes each) over them.</summary>
    public class TinSurface : Surface
    {
        internal List<Point3d> pts = new List<Point3d>();
        internal List<int[]> tris = new List<int[]>();

        public TinSurface() { }

        /// <summary>Adds an empty surface of that name to the model space of the database.</summary>
        public static ObjectId Create(Database database, string surfaceName)
        {
            var s = new TinSurface { name = surfaceName };
            return database.ModelSpaceRecord.AppendEntity(s);
        }

        public SurfaceDefinitionBreaklines BreaklinesDefinition { get { return new SurfaceDefinitionBreaklines(this); } }

        public TinSurfaceVertexCollection Vertices
        {
            get { var c = new TinSurfaceVertexCollection(); c.items.AddRange(pts.Select(p => new TinSurfaceVertex(p))); return c; }
        }

        /// <summary>
        /// includeInvisible is ignored here and every stored triangle is returned, since this stub
        /// keeps no hidden triangles; in Civil 3D, passing false leaves out the invisible ones.
        /// </summary>
        public TinSurfaceTriangleCollection GetTriangles(bool includeInvisible)
        {
            var v = pts.Select(p => new TinSurfaceVertex(p)).ToList();
            var c = new TinSurfaceTriangleCollection();
            c.items.AddRange(tris.Select(t => new TinSurfaceTriangle(v[t[0]], v[t[1]], v[t[2]])));
            return c;
        }

        /// <summary>Elevation by linear interpolation in the triangle holding the point; a point off the surface throws.</summary>
        public double FindElevationAtXY(double x, double y)
        {
            foreach (var t in tris)
            {
                Point3d a = pts[t[0]], b = pts[t[1]], c = pts[t[2]];
                double det = (b.Y - c.Y) * (a.X - c.X) + (c.X - b.X) * (a.Y - c.Y);
                if (Math.Abs(det) < 1e-12) continue;
                double l1 = ((b.Y - c.Y) * (x - c.X) + (c.X - b.X) * (y - c.Y)) / det;
                double l2 = ((c.Y - a.Y) * (x - c.X) + (a.X - c.X) * (y - c.Y)) / det;
                double l3 = 1 - l1 - l2;
                const double eps = -1e-9;
                if (l1 >= eps && l2 >= eps && l3 >= eps) return l1 * a.Z + l2 * b.Z + l3 * c.Z;
            }
            throw new AcException(ErrorStatus.InvalidInput);
        }

        /// <summary>Contour polylines (at their elevation) at every multiple of the interval within the surface's heights,
        /// added to model space.</summary>
        public ObjectIdCollection ExtractContours(double interval)
        {
            var ids = new ObjectIdCollection();
            if (interval <= 0 || tris.Count == 0) return ids;
            double zmin = pts.Min(p => p.Z), zmax = pts.Max(p => p.Z);
            for (double level = Math.Ceiling(zmin / interval - 1e-9) * interval; level <= zmax + 1e-9; level += interval)
            {
                var segs = new List<Point2d[]>();
                foreach (var t in tris)
                {
                    var cut = new List<Point2d>();
                    for (int k = 0; k < 3; k++)
                    {
                        Point3d a = pts[t[k]], b = pts[t[(k + 1) % 3]];
                        if ((a.Z - level) * (b.Z - level) < 0 || (a.Z == level && b.Z != level))
                        {
                            double f = (level - a.Z) / (b.Z - a.Z);
                            cut.Add(new Point2d(a.X + (b.X - a.X) * f, a.Y + (b.Y - a.Y) * f));
                        }
                    }
                    if (cut.Count >= 2 && !cut[0].IsEqualTo(cut[1])) segs.Add(new[] { cut[0], cut[1] });
                }
                foreach (var chain in Chains(segs))
                {
                    var pl = new Polyline { elevation = level };
                    for (int i = 0; i < chain.Count; i++) pl.AddVertexAt(i, chain[i], 0, 0, 0);
                    if (chain.Count > 2 && chain[0].GetDistanceTo(chain[chain.Count - 1]) < 1e-9) { pl.RemoveVertexAt(chain.Count - 1); pl.Closed = true; }
                    ids.Add(AddToModelSpace(pl));
                }
            }
            return ids;
        }

        /// <summary>The outer edges (those of one triangle only) joined into 3D polylines, at the surface's heights for Model
        /// and at elevation 0 for Plan, added to model space.</summary>
        public ObjectIdCollection ExtractBorder(SurfaceExtractionSettingsType settingsType)
        {
            var ids = new ObjectIdCollection();
            var count = new Dictionary<Tuple<int, int>, int>();
            foreach (var t in tris)
                for (int k = 0; k < 3; k++)
                {
                    var key = Tuple.Create(Math.Min(t[k], t[(k + 1) % 3]), Math.Max(t[k], t[(k + 1) % 3]));
                    int n; count.TryGetValue(key, out n); count[key] = n + 1;
                }
            var edges = count.Where(kv => kv.Value == 1).Select(kv => kv.Key).ToList();
            while (edges.Count > 0)
            {
                var loop = new List<int> { edges[0].Item1, edges[0].Item2 };
                edges.RemoveAt(0);
                while (true)
                {
                    int last = loop[loop.Count - 1];
                    int i = edges.FindIndex(e => e.Item1 == last || e.Item2 == last);
                    if (i < 0) break;
                    loop.Add(edges[i].Item1 == last ? edges[i].Item2 : edges[i].Item1);
                    edges.RemoveAt(i);
                }
                bool closed = loop.Count > 2 && loop[0] == loop[loop.Count - 1];
                if (closed) loop.RemoveAt(loop.Count - 1);
                var pl = new Polyline3d { closed = closed };
                foreach (int i in loop)
                    pl.AppendVertex(new PolylineVertex3d(settingsType == SurfaceExtractionSettingsType.Model ? pts[i] : new Point3d(pts[i].X, pts[i].Y, 0)));
                ids.Add(AddToModelSpace(pl));
            }
            return ids;
        }

        /// <summary>Joins plan segments end to end into chains.</summary>
        static List<List<Point2d>> Chains(List<Point2d[]> segs)
        {
            var r = new List<List<Point2d>>();
            var left = new List<Point2d[]>(segs);
            while (left.Count > 0)
            {
                var c = new List<Point2d> { left[0][0], left[0][1] };
                left.RemoveAt(0);
                bool grown = true;
                while (grown)
                {
                    grown = false;
                    for (int i = 0; i < left.Count; i++)
                    {
                        var s = left[i];
                        if (s[0].GetDistanceTo(c[c.Count - 1]) < 1e-9) c.Add(s[1]);
                        else if (s[1].GetDistanceTo(c[c.Count - 1]) < 1e-9) c.Add(s[0]);
                        else if (s[1].GetDistanceTo(c[0]) < 1e-9) c.Insert(0, s[0]);
                        else if (s[0].GetDistanceTo(c[0]) < 1e-9) c.Insert(0, s[1]);
                        else continue;
                        left.RemoveAt(i); grown = true; break;
                    }
                }
                r.Add(c);
            }
            return r;
        }

        /// <summary>Delaunay triangulation of the points in plan (Bowyer-Watson); points repeated in plan are dropped.</summary>
        internal void Triangulate()
        {
            var p = new List<Point3d>();
            foreach (var q in pts) if (!p.Any(o => Math.Abs(o.X - q.X) < 1e-9 && Math.Abs(o.Y - q.Y) < 1e-9)) p.Add(q);
            pts = p;
            tris = new List<int[]>();
            int n = p.Count;
            if (n < 3) return;
            double x0 = p.Min(q => q.X), x1 = p.Max(q => q.X), y0 = p.Min(q => q.Y), y1 = p.Max(q => q.Y);
            double d = Math.Max(x1 - x0, y1 - y0) * 20 + 1, cx = (x0 + x1) / 2, cy = (y0 + y1) / 2;
            var all = new List<Point2d>(p.Select(q => new Point2d(q.X, q.Y)))
                { new Point2d(cx - d, cy - d), new Point2d(cx + d, cy - d), new Point2d(cx, cy + d) };
            var work = new List<int[]> { new[] { n, n + 1, n + 2 } };
            for (int i = 0; i < n; i++)
            {
                var bad = work.Where(t => InCircle(all[t[0]], all[t[1]], all[t[2]], all[i])).ToList();
                var edges = new List<Tuple<int, int>>();
                foreach (var t in bad)
                    for (int k = 0; k < 3; k++)
                    {
                        int a = t[k], b = t[(k + 1) % 3];
                        int at = edges.FindIndex(e => (e.Item1 == b && e.Item2 == a) || (e.Item1 == a && e.Item2 == b));
                        if (at >= 0) edges.RemoveAt(at); else edges.Add(Tuple.Create(a, b));
                    }
                work.RemoveAll(t => bad.Contains(t));
                foreach (var e in edges) work.Add(new[] { e.Item1, e.Item2, i });
            }
            foreach (var t in work)
                if (t[0] < n && t[1] < n && t[2] < n && Math.Abs(Cross(all[t[0]], all[t[1]], all[t[2]])) > 1e-12) tris.Add(t);
        }
        static double Cross(Point2d a, Point2d b, Point2d c) { return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X); }
        static bool InCircle(Point2d a, Point2d b, Point2d c, Point2d p)
        {
            if (Cross(a, b, c) < 0) { var s = b; b = c; c = s; }
            double ax = a.X - p.X, ay = a.Y - p.Y, bx = b.X - p.X, by = b.Y - p.Y, cx = c.X - p.X, cy = c.Y - p.Y;
            return (ax * ax + ay * ay) * (bx * cy - cx * by) - (bx * bx + by * by) * (ax * cy - cx * ay) + (cx * cx + cy * cy) * (ax * by - bx * ay) > 0;
        }

        internal override Box Bounds() { var b = new Box(); foreach (var q in pts) b.Add(q); return b; }
        internal override void Transform(Matrix3d m) { pts = pts.Select(q => m.Apply(q)).ToList(); }
        internal override void CopyDeep() { pts = new List<Point3d>(pts); tris = tris.Select(t => (int[])t.Clone()).ToList(); }
    }
}
