// Stand-in for the CAD host API (Autodesk.AutoCAD.DatabaseServices entities and curves) — plain in-memory behaviour for running the plug-ins; not the real library.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using CadStandIn;
using AcException = Autodesk.AutoCAD.Runtime.Exception;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum LineWeight
    {
        ByLineWeightDefault = -3, ByLayer = -1,
        LineWeight015 = 15, LineWeight025 = 25, LineWeight035 = 35, LineWeight040 = 40, LineWeight050 = 50, LineWeight070 = 70
    }
    public enum Intersect { OnBothOperands = 0, ExtendThis = 1, ExtendArgument = 2, ExtendBoth = 3 }

    public struct Extents3d
    {
        Point3d min, max;
        internal Extents3d(Point3d min, Point3d max) { this.min = min; this.max = max; }
        public Point3d MinPoint { get { return min; } }
        public Point3d MaxPoint { get { return max; } }
        public void AddExtents(Extents3d e)
        {
            min = new Point3d(Math.Min(min.X, e.min.X), Math.Min(min.Y, e.min.Y), Math.Min(min.Z, e.min.Z));
            max = new Point3d(Math.Max(max.X, e.max.X), Math.Max(max.Y, e.max.Y), Math.Max(max.Z, e.max.Z));
        }
        public override string ToString() { return "(" + min + "," + max + ")"; }
    }

    public struct Extents2d
    {
        readonly Point2d min, max;
        public Extents2d(Point2d min, Point2d max) { this.min = min; this.max = max; }
        public Extents2d(double minX, double minY, double maxX, double maxY) { min = new Point2d(minX, minY); max = new Point2d(maxX, maxY); }
        public Point2d MinPoint { get { return min; } }
        public Point2d MaxPoint { get { return max; } }
    }

    public abstract class Entity : DBObject
    {
        internal string layer = "0";
        internal short colorIndex = 256;
        internal Color rgb;
        internal LineWeight lineWeight = LineWeight.ByLayer;
        internal bool visible = true;

        public string Layer { get { return layer; } set { layer = value; } }
        public int ColorIndex { get { return colorIndex; } set { colorIndex = (short)value; rgb = null; } }
        public Color Color
        {
            get { return rgb ?? Color.FromColorIndex(colorIndex == 256 ? ColorMethod.ByLayer : colorIndex == 0 ? ColorMethod.ByBlock : ColorMethod.ByAci, colorIndex); }
            set
            {
                if (value.Method == ColorMethod.ByColor) { rgb = value; colorIndex = 256; }
                else { rgb = null; colorIndex = value.Index; }
            }
        }
        public LineWeight LineWeight { get { return lineWeight; } set { lineWeight = value; } }
        public bool Visible { get { return visible; } set { visible = value; } }
        public ObjectId BlockId { get { return owner is BlockTableRecord ? owner.ObjectId : new ObjectId(); } }

        public Extents3d GeometricExtents
        {
            get
            {
                Box b = Bounds();
                if (b.Empty) throw new AcException(ErrorStatus.InvalidExtents);
                return new Extents3d(b.Min, b.Max);
            }
        }
        internal virtual Box Bounds() { return Chain.Bounds(PlanSegs()); }
        /// <summary>The entity's outline as plan segments (what IntersectWith and the extents of curves use).</summary>
        internal virtual List<Seg> PlanSegs() { return new List<Seg>(); }

        public void TransformBy(Matrix3d transform) { Transform(transform); }
        internal abstract void Transform(Matrix3d m);

        public void Explode(DBObjectCollection entitySet)
        {
            foreach (var e in ExplodeParts()) entitySet.Add(e);
        }
        internal virtual IEnumerable<Entity> ExplodeParts() { throw new AcException(ErrorStatus.NotApplicable); }
        internal T Props<T>(T e) where T : Entity
        {
            e.layer = layer; e.colorIndex = colorIndex; e.rgb = rgb; e.lineWeight = lineWeight; e.visible = visible;
            return e;
        }

        public void SetDatabaseDefaults()
        {
            object cl = null;
            try { cl = ApplicationServices.Core.Application.GetSystemVariable("CLAYER"); } catch (AcException) { }
            layer = cl as string ?? "0";
            // In this stub a new entity's color and lineweight are always reset to ByLayer, and it
            // is made visible, whatever CECOLOR or CELWEIGHT say; only the layer follows CLAYER.
            // AutoCAD takes these values from the database's current settings.
            colorIndex = 256; rgb = null; lineWeight = LineWeight.ByLayer; visible = true;
        }

        public void IntersectWith(Entity entityPointer, Intersect intersectType, Point3dCollection points, IntPtr thisGraphicSystemMarker, IntPtr otherGraphicSystemMarker)
        {
            bool e1 = intersectType == Intersect.ExtendThis || intersectType == Intersect.ExtendBoth;
            bool e2 = intersectType == Intersect.ExtendArgument || intersectType == Intersect.ExtendBoth;
            var a = Plain(PlanSegs()); var b = Plain(entityPointer.PlanSegs());
            for (int i = 0; i < a.Count; i++)
                for (int j = 0; j < b.Count; j++)
                    foreach (var p in Seg.Intersect(a[i], b[j], e1 && Extendable(this, a, i), e2 && Extendable(entityPointer, b, j)))
                        if (!points.items.Any(q => q.IsEqualTo(p))) points.Add(p);
        }
        /// <summary>The projection plane is taken as the XY plane: intersections are found in plan.</summary>
        public void IntersectWith(Entity entityPointer, Intersect intersectType, Plane projectionPlane, Point3dCollection points, IntPtr thisGraphicSystemMarker, IntPtr otherGraphicSystemMarker)
        {
            // The plane argument is ignored here, unlike AutoCAD, which projects both entities
            // onto the plane that is passed before it intersects them.
            IntersectWith(entityPointer, intersectType, points, thisGraphicSystemMarker, otherGraphicSystemMarker);
        }
        static List<Seg> Plain(List<Seg> s) { return s.Where(x => x != null).ToList(); }
        /// <summary>Lines and arcs extend whole; a chain only at its open ends.</summary>
        static bool Extendable(Entity e, List<Seg> segs, int i)
        {
            if (e is Line || e is Arc) return true;
            Curve c = e as Curve;
            if (c == null || c.Closed || segs[i].Arc) return false;
            return i == 0 || i == segs.Count - 1;
        }
    }

    // ---------------------------------------------------------------- curves

    public abstract class Curve : Entity
    {
        public virtual Point3d StartPoint
        {
            get { var s = PlanSegs(); if (s.Count == 0) throw new AcException(ErrorStatus.InvalidInput); return s[0].A; }
            set { throw new AcException(ErrorStatus.NotApplicable); }
        }
        public virtual Point3d EndPoint
        {
            get { var s = PlanSegs(); if (s.Count == 0) throw new AcException(ErrorStatus.InvalidInput); return s[s.Count - 1].B; }
            set { throw new AcException(ErrorStatus.NotApplicable); }
        }
        public virtual bool Closed
        {
            get { var s = PlanSegs(); return s.Count > 0 && s[0].A.IsEqualTo(s[s.Count - 1].B); }
            set { throw new AcException(ErrorStatus.NotApplicable); }
        }
        internal double CurveLength { get { return Chain.Length(PlanSegs()); } }
        public Point3d GetPointAtDist(double value) { return Chain.AtDist(PlanSegs(), value); }
        public double GetDistAtPoint(Point3d point)
        {
            var segs = PlanSegs();
            double t, d;
            int i = Chain.Nearest(segs, point, false, out t, out d);
            // as the host: a point that is not on the curve (in plan) is invalid input
            if (i < 0 || segs[i].At(t).DistanceTo(new Point3d(point.X, point.Y, segs[i].At(t).Z)) > 1e-6) throw new AcException(ErrorStatus.InvalidInput);
            return d;
        }
        public Point3d GetClosestPointTo(Point3d givenPoint, bool extend)
        {
            var segs = PlanSegs();
            double t, d;
            int i = Chain.Nearest(segs, givenPoint, extend, out t, out d);
            if (i < 0) throw new AcException(ErrorStatus.InvalidInput);
            return segs[i].At(t);
        }
        public Vector3d GetFirstDerivative(Point3d point)
        {
            var segs = PlanSegs();
            double t, d;
            int i = Chain.Nearest(segs, point, false, out t, out d);
            if (i < 0) throw new AcException(ErrorStatus.InvalidInput);
            Vector3d v = segs[i].Deriv(t);
            return this is Line ? v.Unit() : v;
        }
        public virtual double Area { get { return Math.Abs(Chain.Area(PlanSegs())); } }
        /// <summary>
        /// This stub reports every curve as planar. AutoCAD returns false for curves that are not
        /// planar, such as a 3D polyline whose vertices are not coplanar.
        /// </summary>
        public bool IsPlanar { get { return true; } }
        /// <summary>
        /// This stub always gives a plane through the start point with a +Z normal. AutoCAD returns
        /// the curve's own plane, so a circle or arc with a tilted normal gets a tilted plane.
        /// </summary>
        public Plane GetPlane() { return new Plane(StartPoint, Vector3d.ZAxis); }

        /// <summary>Parameter at t of segment i: by default the distance along the curve.</summary>
        internal virtual double ParamOf(int i, double t)
        {
            var segs = PlanSegs();
            return segs.Take(i).Sum(s => s.Length) + segs[i].Length * t;
        }
        internal virtual Point3d PointAtParam(double p) { return GetPointAtDist(p); }
        public double StartParam { get { return PlanSegs().Count == 0 ? 0 : ParamOf(0, 0); } }
        public double EndParam { get { var s = PlanSegs(); return s.Count == 0 ? 0 : ParamOf(s.Count - 1, 1); } }
        public Point3d GetPointAtParameter(double value) { return PointAtParam(value); }
        public double GetDistanceAtParameter(double value) { return GetDistAtPoint(PointAtParam(value)); }

        public virtual DBObjectCollection GetOffsetCurves(double offsetDist) { throw new AcException(ErrorStatus.NotApplicable); }
    }

    public class Line : Curve
    {
        internal Point3d a, b;
        public Line() { }
        public Line(Point3d pointer1, Point3d pointer2) { a = pointer1; b = pointer2; }
        public override Point3d StartPoint { get { return a; } set { a = value; } }
        public override Point3d EndPoint { get { return b; } set { b = value; } }
        public override bool Closed { get { return false; } }
        public double Length { get { return a.DistanceTo(b); } }
        internal override List<Seg> PlanSegs() { return new List<Seg> { Seg.Line(a, b) }; }
        internal override void Transform(Matrix3d m) { a = m.Apply(a); b = m.Apply(b); }
        public override DBObjectCollection GetOffsetCurves(double offsetDist)
        {
            var r = new DBObjectCollection();
            foreach (var s in Chain.Offset(PlanSegs(), offsetDist, false)) r.Add(Props(new Line(s.A, s.B)));
            return r;
        }
    }

    /// <summary>Circle/arc data. The normal stays +Z under plan transforms, so they work exactly in plan.</summary>
    internal sealed class Circ
    {
        internal object MemberwiseCloneCirc() { return MemberwiseClone(); }
        internal Point3d center;
        internal double radius;
        internal Vector3d normal = Vector3d.ZAxis;
        internal double a0, a1;      // arcs: start and end angle from the normal's X reference axis
        internal bool full;
        internal bool Flat { get { return Math.Abs(normal.x) < 1e-12 && Math.Abs(normal.y) < 1e-12 && normal.z > 0; } }
        internal static void Axes(Vector3d n, out Vector3d ax, out Vector3d ay)
        {
            ax = (Math.Abs(n.x) < 1.0 / 64 && Math.Abs(n.y) < 1.0 / 64 ? Vector3d.YAxis.CrossProduct(n) : Vector3d.ZAxis.CrossProduct(n)).Unit();
            ay = n.CrossProduct(ax).Unit();
        }
        internal double Sweep { get { if (full) return 2 * Math.PI; double s = Seg.Norm(a1 - a0); return s < 1e-15 ? 2 * Math.PI : s; } }
        internal double Start { get { return full ? 0 : a0; } }
        internal Point3d PointAtAngle(double a)
        {
            Vector3d ax, ay; Axes(normal, out ax, out ay);
            return center.Add(radius * Math.Cos(a) * ax).Add(radius * Math.Sin(a) * ay);
        }
        internal List<Seg> Segs()
        {
            if (Flat) return new List<Seg> { Seg.ArcOf(center.X, center.Y, center.Z, radius, Start, Sweep) };
            var r = new List<Seg>();
            int n = Math.Max(4, (int)(Sweep / (2 * Math.PI) * 72));
            for (int i = 0; i < n; i++) r.Add(Seg.Line(PointAtAngle(Start + Sweep * i / n), PointAtAngle(Start + Sweep * (i + 1) / n)));
            return r;
        }
        internal void Transform(Matrix3d m)
        {
            Point3d s = PointAtAngle(Start), e = PointAtAngle(Start + Sweep);
            Point3d c = m.Apply(center);
            double r = m.Apply(PointAtAngle(0)).DistanceTo(c);
            if (Flat && m.IsPlan)
            {
                if (m.PlanDet < 0) { var t = s; s = e; e = t; }
                normal = Vector3d.ZAxis;
            }
            else
                normal = ((m.Det3 < 0 ? -1 : 1) * m.Apply(normal)).Unit();
            center = c; radius = r;
            Vector3d ax, ay; Axes(normal, out ax, out ay);
            Func<Point3d, double> ang = p => Math.Atan2((p - c).DotProduct(ay), (p - c).DotProduct(ax));
            if (!full) { a0 = Seg.Norm(ang(m.Apply(s))); a1 = Seg.Norm(ang(m.Apply(e))); }
        }
        internal double ParamOf(int i, double t, int count) { return Start + Sweep * (i + t) / count; }
    }

    public class Arc : Curve
    {
        internal Circ c = new Circ();
        internal Arc() { }
        /// <summary>
        /// Arcs can only be built inside this stub, for example by Polyline.ExplodeParts. AutoCAD's
        /// Arc has public constructors, including one that takes a center, a radius, a start angle
        /// and an end angle.
        /// </summary>
        internal Arc(Point3d center, double radius, double startAngle, double endAngle) { c.center = center; c.radius = radius; c.a0 = startAngle; c.a1 = endAngle; }
        public Point3d Center { get { return c.center; } }
        public double Radius { get { return c.radius; } }
        internal override List<Seg> PlanSegs() { return c.Segs(); }
        internal override void Transform(Matrix3d m) { c.Transform(m); }
        internal override double ParamOf(int i, double t) { return c.ParamOf(i, t, PlanSegs().Count); }
        internal override Point3d PointAtParam(double p) { return c.PointAtAngle(p); }
        internal override void CopyDeep() { c = (Circ)c.MemberwiseCloneCirc(); }
        public override DBObjectCollection GetOffsetCurves(double offsetDist)
        {
            var a = (Arc)Clone();
            a.c.radius += offsetDist;
            if (a.c.radius <= 0) throw new AcException(ErrorStatus.InvalidInput);
            var r = new DBObjectCollection(); r.Add(a); return r;
        }
    }

    public class Circle : Curve
    {
        internal Circ c = new Circ { full = true };
        public Circle() { }
        public Circle(Point3d center, Vector3d normal, double radius) { c.center = center; c.normal = normal.Unit(); c.radius = radius; }
        public Point3d Center { get { return c.center; } set { c.center = value; } }
        public double Radius { get { return c.radius; } set { c.radius = value; } }
        public override bool Closed { get { return true; } }
        public override double Area { get { return Math.PI * c.radius * c.radius; } }
        internal override List<Seg> PlanSegs() { return c.Segs(); }
        internal override void Transform(Matrix3d m) { c.Transform(m); }
        internal override double ParamOf(int i, double t) { return c.ParamOf(i, t, PlanSegs().Count); }
        internal override Point3d PointAtParam(double p) { return c.PointAtAngle(p); }
        internal override void CopyDeep() { c = (Circ)c.MemberwiseCloneCirc(); }
        public override DBObjectCollection GetOffsetCurves(double offsetDist)
        {
            var a = (Circle)Clone();
            a.c.radius += offsetDist;
            if (a.c.radius <= 0) throw new AcException(ErrorStatus.InvalidInput);
            var r = new DBObjectCollection(); r.Add(a); return r;
        }
    }

    public class Ellipse : Curve
    {
        internal Point3d center;
        internal Vector3d major = Vector3d.XAxis, normal = Vector3d.ZAxis;
        internal double ratio = 1, p0, p1 = 2 * Math.PI;
        public Ellipse() { }
        public Ellipse(Point3d center, Vector3d unitNormal, Vector3d majorAxis, double radiusRatio, double startAngle, double endAngle)
        {
            Set(center, unitNormal, majorAxis, radiusRatio, startAngle, endAngle);
        }
        public void Set(Point3d center, Vector3d unitNormal, Vector3d majorAxis, double radiusRatio, double startAngle, double endAngle)
        {
            this.center = center; normal = unitNormal.Unit(); major = majorAxis; ratio = radiusRatio;
            p0 = ParamOfAngle(startAngle);
            p1 = Math.Abs(endAngle - startAngle - 2 * Math.PI) < 1e-12 ? p0 + 2 * Math.PI : ParamOfAngle(endAngle);
            if (p1 <= p0) p1 += 2 * Math.PI;
        }
        double ParamOfAngle(double a) { return Math.Atan2(Math.Sin(a), ratio * Math.Cos(a)); }
        public Point3d Center { get { return center; } set { center = value; } }
        public double MajorRadius { get { return major.Length; } }
        internal Point3d At(double p)
        {
            Vector3d minor = (ratio * major.Length) * normal.CrossProduct(major).Unit();
            return center.Add(Math.Cos(p) * major).Add(Math.Sin(p) * minor);
        }
        internal override List<Seg> PlanSegs()
        {
            var r = new List<Seg>();
            int n = Math.Max(4, (int)((p1 - p0) / (2 * Math.PI) * 72));
            for (int i = 0; i < n; i++) r.Add(Seg.Line(At(p0 + (p1 - p0) * i / n), At(p0 + (p1 - p0) * (i + 1) / n)));
            return r;
        }
        internal override double ParamOf(int i, double t) { return p0 + (p1 - p0) * (i + t) / PlanSegs().Count; }
        internal override Point3d PointAtParam(double p) { return At(p); }
        internal override void Transform(Matrix3d m)
        {
            center = m.Apply(center); major = m.Apply(major);
            normal = ((m.Det3 < 0 ? -1 : 1) * m.Apply(normal)).Unit();
        }
    }

    public class Polyline : Curve
    {
        internal struct V { internal double X, Y, Bulge, Sw, Ew; }
        internal List<V> verts = new List<V>();
        internal bool closed;
        internal double elevation;
        internal Matrix3d ecs;           // identity unless transformed out of plan

        public Polyline() { }
        public Polyline(int vertices) { }
        public int NumberOfVertices { get { return verts.Count; } }
        public double Elevation { get { return elevation; } set { elevation = value; } }
        public override bool Closed { get { return closed; } set { closed = value; } }
        public void AddVertexAt(int index, Point2d pt, double bulge, double startWidth, double endWidth)
        {
            if (index < 0 || index > verts.Count) throw new AcException(ErrorStatus.InvalidIndex);
            verts.Insert(index, new V { X = pt.X, Y = pt.Y, Bulge = bulge, Sw = startWidth, Ew = endWidth });
        }
        V At(int i) { if (i < 0 || i >= verts.Count) throw new AcException(ErrorStatus.InvalidIndex); return verts[i]; }
        public Point2d GetPoint2dAt(int index) { var v = At(index); return new Point2d(v.X, v.Y); }
        public Point3d GetPoint3dAt(int index) { var v = At(index); return ecs.Apply(new Point3d(v.X, v.Y, elevation)); }
        public double GetBulgeAt(int index) { return At(index).Bulge; }
        public void SetBulgeAt(int index, double bulge) { var v = At(index); v.Bulge = bulge; verts[index] = v; }
        public void SetPointAt(int index, Point2d pt) { var v = At(index); v.X = pt.X; v.Y = pt.Y; verts[index] = v; }
        public void RemoveVertexAt(int index) { At(index); verts.RemoveAt(index); }
        public double Length { get { return CurveLength; } }
        public LineSegment3d GetLineSegmentAt(int index)
        {
            return new LineSegment3d(GetPoint3dAt(index), GetPoint3dAt((index + 1) % verts.Count));
        }
        public override Point3d StartPoint
        {
            get { return GetPoint3dAt(0); }
            set { SetPointAt(0, new Point2d(value.X, value.Y)); }
        }
        public override Point3d EndPoint
        {
            get { return closed ? GetPoint3dAt(0) : GetPoint3dAt(verts.Count - 1); }
            set { SetPointAt(verts.Count - 1, new Point2d(value.X, value.Y)); }
        }
        /// <summary>Segments in the polyline's own plane (world XY unless moved out of plan).</summary>
        internal List<Seg> LocalSegs()
        {
            var r = new List<Seg>();
            int n = verts.Count, m = closed ? n : n - 1;
            for (int i = 0; i < m; i++)
            {
                V a = verts[i], b = verts[(i + 1) % n];
                r.Add(Seg.FromBulge(new Point3d(a.X, a.Y, elevation), new Point3d(b.X, b.Y, elevation), a.Bulge));
            }
            return r;
        }
        internal override List<Seg> PlanSegs()
        {
            var segs = LocalSegs();
            if (ecs.IsIdentity) return segs;
            return segs.SelectMany(s => s.Sampled(72)).Select(s => s.Transformed(ecs)).ToList();
        }
        internal override Box Bounds()
        {
            if (verts.Count == 1) { var b = new Box(); b.Add(GetPoint3dAt(0)); return b; }
            return base.Bounds();
        }
        internal override double ParamOf(int i, double t) { return i + t; }
        internal override Point3d PointAtParam(double p)
        {
            var segs = LocalSegs();
            if (segs.Count == 0 || p < -1e-9 || p > segs.Count + 1e-9) throw new AcException(ErrorStatus.InvalidInput);
            int i = Math.Min((int)Math.Floor(p), segs.Count - 1);
            return ecs.Apply(segs[i].At(p - i));
        }
        internal override void Transform(Matrix3d m)
        {
            if (ecs.IsIdentity && m.IsPlan)
            {
                double z = elevation;
                for (int i = 0; i < verts.Count; i++)
                {
                    var v = verts[i];
                    Point3d p = m.Apply(new Point3d(v.X, v.Y, elevation));
                    v.X = p.X; v.Y = p.Y; z = p.Z;
                    if (m.PlanDet < 0) v.Bulge = -v.Bulge;
                    verts[i] = v;
                }
                elevation = verts.Count == 0 ? m.Apply(new Point3d(0, 0, elevation)).Z : z;
            }
            else ecs = m.Mul(ecs);
        }
        internal override IEnumerable<Entity> ExplodeParts()
        {
            foreach (var s in LocalSegs())
            {
                Seg w = ecs.IsIdentity ? s : s.Transformed(ecs);
                if (w == null || !w.Arc) yield return Props(new Line(ecs.Apply(s.A), ecs.Apply(s.B)));
                else
                {
                    double st = w.Sw > 0 ? w.A0 : w.A0 + w.Sw, en = w.Sw > 0 ? w.A0 + w.Sw : w.A0;
                    yield return Props(new Arc(new Point3d(w.Cx, w.Cy, w.A.Z), w.R, Seg.Norm(st), Seg.Norm(en)));
                }
            }
        }
        public override DBObjectCollection GetOffsetCurves(double offsetDist)
        {
            var r = new DBObjectCollection();
            var segs = Chain.Offset(LocalSegs(), offsetDist, closed);
            if (segs.Count == 0) return r;
            var pl = Props(new Polyline());
            pl.elevation = elevation; pl.ecs = ecs; pl.closed = closed;
            pl.xdata = null;
            foreach (var s in segs) pl.verts.Add(new V { X = s.A.X, Y = s.A.Y, Bulge = s.Bulge });
            if (!closed) pl.verts.Add(new V { X = segs[segs.Count - 1].B.X, Y = segs[segs.Count - 1].B.Y });
            r.Add(pl);
            return r;
        }
        internal override void CopyDeep() { verts = new List<V>(verts); }
    }

    public class Polyline3d : Curve
    {
        internal List<PolylineVertex3d> vertices = new List<PolylineVertex3d>();
        internal bool closed;
        public Polyline3d() { }
        public ObjectId AppendVertex(PolylineVertex3d vertexToAppend)
        {
            vertices.Add(vertexToAppend);
            vertexToAppend.owner = this;
            if (db != null) db.Register(vertexToAppend);
            return new ObjectId(vertexToAppend);
        }
        public double Length { get { return CurveLength; } }
        public override bool Closed { get { return closed; } set { closed = value; } }
        internal override List<Seg> PlanSegs()
        {
            var p = vertices.Where(v => !v.erased).Select(v => v.position).ToList();
            var r = new List<Seg>();
            for (int i = 0; i + 1 < p.Count; i++) r.Add(Seg.Line(p[i], p[i + 1]));
            if (closed && p.Count > 2) r.Add(Seg.Line(p[p.Count - 1], p[0]));
            return r;
        }
        internal override double ParamOf(int i, double t) { return i + t; }
        internal override Point3d PointAtParam(double p)
        {
            var s = PlanSegs();
            int i = Math.Max(0, Math.Min((int)Math.Floor(p), s.Count - 1));
            return s[i].At(p - i);
        }
        internal override void Transform(Matrix3d m) { foreach (var v in vertices) v.position = m.Apply(v.position); }
        internal override IEnumerable<Entity> ExplodeParts() { return PlanSegs().Select(s => (Entity)Props(new Line(s.A, s.B))); }
        internal override IEnumerable<DBObject> Owned() { return vertices; }
        internal override void CopyDeep()
        {
            vertices = vertices.Select(v => { var c = (PolylineVertex3d)v.Clone(); c.owner = this; return c; }).ToList();
        }
    }

    public class PolylineVertex3d : Entity
    {
        internal Point3d position;
        public PolylineVertex3d(Point3d position) { this.position = position; }
        internal override void Transform(Matrix3d m) { position = m.Apply(position); }
        internal override Box Bounds() { var b = new Box(); b.Add(position); return b; }
    }

    /// <summary>Kept as an object only (no geometry).</summary>
    public class Spline : Curve
    {
        public Spline() { }
        /// <summary>
        /// TransformBy leaves a Spline unchanged in this stub, unlike AutoCAD, which moves, rotates
        /// or scales its geometry.
        /// </summary>
        internal override void Transform(Matrix3d m) { }
    }
    /// <summary>Kept as an object only (no geometry).</summary>
    public class Polyline2d : Curve
    {
        internal Polyline2d() { }
        /// <summary>
        /// TransformBy does nothing to a Polyline2d here, whereas AutoCAD transforms its vertices.
        /// </summary>
        internal override void Transform(Matrix3d m) { }
    }
    /// <summary>Kept as an object only (no geometry).</summary>
    public class PolyFaceMesh : Entity
    {
        internal PolyFaceMesh() { }
        /// <summary>
        /// TransformBy does nothing to a PolyFaceMesh here, whereas AutoCAD transforms its
        /// vertices.
        /// </summary>
        internal override void Transform(Matrix3d m) { }
    }
    /// <summary>Kept as an object only (no geometry).</summary>
    public class DBPoint : Entity
    {
        internal Point3d position;
        internal DBPoint() { }
        internal override void Transform(Matrix3d m) { position = m.Apply(position); }
        internal override Box Bounds() { var b = new Box(); b.Add(position); return b; }
    }
    /// <summary>Kept as an object only.</summary>
    public class Group : DBObject { internal Group() { } }
}
