// Stand-in for the CAD host API (Autodesk.AutoCAD.Geometry) — plain in-memory behaviour for running the plug-ins; not the real library.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.Geometry
{
    public struct Point3d
    {
        readonly double x, y, z;
        public Point3d(double x, double y, double z) { this.x = x; this.y = y; this.z = z; }
        public Point3d(double[] xyz) { x = xyz[0]; y = xyz[1]; z = xyz.Length > 2 ? xyz[2] : 0; }
        public double X { get { return x; } }
        public double Y { get { return y; } }
        public double Z { get { return z; } }
        public static Point3d Origin { get { return new Point3d(0, 0, 0); } }
        public static Vector3d operator -(Point3d a, Point3d b) { return new Vector3d(a.x - b.x, a.y - b.y, a.z - b.z); }
        public double[] ToArray() { return new[] { x, y, z }; }
        public bool IsEqualTo(Point3d p) { return DistanceTo(p) <= 1e-10; }
        public double DistanceTo(Point3d p) { return (this - p).Length; }
        public Point3d TransformBy(Matrix3d m) { return m.Apply(this); }
        public Vector3d GetAsVector() { return new Vector3d(x, y, z); }
        /// <summary>Projects the point onto the plane along dir.</summary>
        public Point3d Project(Plane plane, Vector3d dir)
        {
            Vector3d n = plane.Normal;
            double den = dir.DotProduct(n);
            if (Math.Abs(den) < 1e-12) return this;
            double t = (plane.origin - this).DotProduct(n) / den;
            return Add(t * dir);
        }
        internal Point3d Add(Vector3d v) { return new Point3d(x + v.x, y + v.y, z + v.z); }
        internal Point2d To2d() { return new Point2d(x, y); }
        public override string ToString() { return "(" + Fmt.N(x) + "," + Fmt.N(y) + "," + Fmt.N(z) + ")"; }
    }

    public struct Point2d
    {
        readonly double x, y;
        public Point2d(double x, double y) { this.x = x; this.y = y; }
        public double X { get { return x; } }
        public double Y { get { return y; } }
        public double GetDistanceTo(Point2d p) { return Math.Sqrt((x - p.x) * (x - p.x) + (y - p.y) * (y - p.y)); }
        public bool IsEqualTo(Point2d p) { return GetDistanceTo(p) <= 1e-10; }
        public Point2d TransformBy(Matrix2d m) { return m.Apply(this); }
        internal Point3d To3d(double z) { return new Point3d(x, y, z); }
        public override string ToString() { return "(" + Fmt.N(x) + "," + Fmt.N(y) + ")"; }
    }

    public struct Vector3d
    {
        /// <summary>
        /// The components are internal fields here, while the library's Vector3d exposes them as
        /// public X, Y and Z properties, which this stub does not have.
        /// </summary>
        internal readonly double x, y, z;
        public Vector3d(double x, double y, double z) { this.x = x; this.y = y; this.z = z; }
        public static Vector3d XAxis { get { return new Vector3d(1, 0, 0); } }
        public static Vector3d YAxis { get { return new Vector3d(0, 1, 0); } }
        public static Vector3d ZAxis { get { return new Vector3d(0, 0, 1); } }
        public static Vector3d operator *(double s, Vector3d v) { return new Vector3d(s * v.x, s * v.y, s * v.z); }
        public double Length { get { return Math.Sqrt(x * x + y * y + z * z); } }
        public Vector3d CrossProduct(Vector3d v) { return new Vector3d(y * v.z - z * v.y, z * v.x - x * v.z, x * v.y - y * v.x); }
        public double DotProduct(Vector3d v) { return x * v.x + y * v.y + z * v.z; }
        public Vector3d RotateBy(double angle, Vector3d axis) { return Matrix3d.Rotation(angle, axis, Point3d.Origin).Apply(this); }
        internal Vector3d Unit() { double l = Length; return l < 1e-300 ? this : new Vector3d(x / l, y / l, z / l); }
        internal Vector3d Neg() { return new Vector3d(-x, -y, -z); }
        internal Vector3d Plus(Vector3d v) { return new Vector3d(x + v.x, y + v.y, z + v.z); }
        public override string ToString() { return "(" + Fmt.N(x) + "," + Fmt.N(y) + "," + Fmt.N(z) + ")"; }
    }

    /// <summary>Affine 4x4 matrix, row-major; a null array is the identity (so default(Matrix3d) is the identity).</summary>
    public struct Matrix3d
    {
        readonly double[] m;
        internal Matrix3d(double[] m) { this.m = m; }
        internal double this[int r, int c] { get { return m == null ? (r == c ? 1 : 0) : m[r * 4 + c]; } }
        internal static Matrix3d Identity { get { return new Matrix3d(null); } }
        internal bool IsIdentity { get { return m == null; } }

        public static Matrix3d Displacement(Vector3d v)
        {
            return new Matrix3d(new double[] { 1, 0, 0, v.x, 0, 1, 0, v.y, 0, 0, 1, v.z, 0, 0, 0, 1 });
        }
        public static Matrix3d Rotation(double angle, Vector3d axis, Point3d center)
        {
            Vector3d u = axis.Unit();
            double c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c;
            double[] r = {
                t*u.x*u.x + c,     t*u.x*u.y - s*u.z, t*u.x*u.z + s*u.y, 0,
                t*u.x*u.y + s*u.z, t*u.y*u.y + c,     t*u.y*u.z - s*u.x, 0,
                t*u.x*u.z - s*u.y, t*u.y*u.z + s*u.x, t*u.z*u.z + c,     0,
                0, 0, 0, 1 };
            return Around(new Matrix3d(r), center);
        }
        /// <summary>Mirror about a line in space: a half turn about it (points in a plane through the line are reflected within it).</summary>
        public static Matrix3d Mirroring(Line3d line) { return Rotation(Math.PI, line.Direction, line.Point); }
        public static Matrix3d Mirroring(Plane plane)
        {
            Vector3d n = plane.Normal.Unit();
            double[] r = {
                1 - 2*n.x*n.x, -2*n.x*n.y, -2*n.x*n.z, 0,
                -2*n.x*n.y, 1 - 2*n.y*n.y, -2*n.y*n.z, 0,
                -2*n.x*n.z, -2*n.y*n.z, 1 - 2*n.z*n.z, 0,
                0, 0, 0, 1 };
            return Around(new Matrix3d(r), plane.origin);
        }
        public static Matrix3d Scaling(double s, Point3d center)
        {
            return Around(new Matrix3d(new double[] { s, 0, 0, 0, 0, s, 0, 0, 0, 0, s, 0, 0, 0, 0, 1 }), center);
        }
        internal static Matrix3d Scaling3(double sx, double sy, double sz)
        {
            return new Matrix3d(new double[] { sx, 0, 0, 0, 0, sy, 0, 0, 0, 0, sz, 0, 0, 0, 0, 1 });
        }
        static Matrix3d Around(Matrix3d lin, Point3d c)
        {
            Vector3d v = c.GetAsVector();
            return Displacement(v).Mul(lin).Mul(Displacement(v.Neg()));
        }
        /// <summary>this * b (b applied first).</summary>
        internal Matrix3d Mul(Matrix3d b)
        {
            if (m == null) return b;
            if (b.m == null) return this;
            double[] r = new double[16];
            for (int i = 0; i < 4; i++)
                for (int j = 0; j < 4; j++)
                {
                    double s = 0;
                    for (int k = 0; k < 4; k++) s += m[i * 4 + k] * b.m[k * 4 + j];
                    r[i * 4 + j] = s;
                }
            return new Matrix3d(r);
        }
        internal Point3d Apply(Point3d p)
        {
            if (m == null) return p;
            return new Point3d(m[0] * p.X + m[1] * p.Y + m[2] * p.Z + m[3],
                               m[4] * p.X + m[5] * p.Y + m[6] * p.Z + m[7],
                               m[8] * p.X + m[9] * p.Y + m[10] * p.Z + m[11]);
        }
        internal Vector3d Apply(Vector3d p)
        {
            if (m == null) return p;
            return new Vector3d(m[0] * p.x + m[1] * p.y + m[2] * p.z,
                                m[4] * p.x + m[5] * p.y + m[6] * p.z,
                                m[8] * p.x + m[9] * p.y + m[10] * p.z);
        }
        internal double Det3 { get { return m == null ? 1 : m[0] * (m[5] * m[10] - m[6] * m[9]) - m[1] * (m[4] * m[10] - m[6] * m[8]) + m[2] * (m[4] * m[9] - m[5] * m[8]); } }
        /// <summary>True when the matrix keeps the XY plane's directions in XY and maps Z to ±Z (a plan transform).</summary>
        internal bool IsPlan { get { return m == null || (Math.Abs(m[2]) < 1e-12 && Math.Abs(m[6]) < 1e-12 && Math.Abs(m[8]) < 1e-12 && Math.Abs(m[9]) < 1e-12); } }
        /// <summary>Sign of the 2D part (negative: a mirror in plan).</summary>
        internal double PlanDet { get { return m == null ? 1 : m[0] * m[5] - m[1] * m[4]; } }
        internal double[] ToArray12()
        {
            double[] r = new double[12];
            for (int i = 0; i < 12; i++) r[i] = this[i / 4, i % 4];
            return r;
        }
        internal static Matrix3d From12(double[] a)
        {
            double[] r = new double[16];
            Array.Copy(a, r, 12); r[15] = 1;
            return new Matrix3d(r);
        }
    }

    public struct Matrix2d
    {
        readonly double a, b, c, d, tx, ty;
        Matrix2d(double a, double b, double c, double d, double tx, double ty) { this.a = a; this.b = b; this.c = c; this.d = d; this.tx = tx; this.ty = ty; }
        public static Matrix2d Rotation(double angle, Point2d center)
        {
            double co = Math.Cos(angle), s = Math.Sin(angle);
            return new Matrix2d(co, -s, s, co, center.X - co * center.X + s * center.Y, center.Y - s * center.X - co * center.Y);
        }
        internal Point2d Apply(Point2d p)
        {
            if (a == 0 && b == 0 && c == 0 && d == 0) return p; // default(Matrix2d): identity
            return new Point2d(a * p.X + b * p.Y + tx, c * p.X + d * p.Y + ty);
        }
    }

    public class Plane
    {
        internal Point3d origin;
        Vector3d normal;
        public Plane() : this(Point3d.Origin, Vector3d.ZAxis) { }
        public Plane(Point3d origin, Vector3d normal) { this.origin = origin; this.normal = normal.Unit(); }
        public Plane(Point3d origin, Vector3d uAxis, Vector3d vAxis) : this(origin, uAxis.CrossProduct(vAxis)) { }
        public Vector3d Normal { get { return normal; } }
    }

    public class Line3d
    {
        internal Point3d Point;
        internal Vector3d Direction;
        public Line3d(Point3d point, Vector3d direction) { Point = point; Direction = direction; }
    }

    public class LineSegment3d
    {
        internal Point3d Start, End;
        /// <summary>
        /// This constructor is internal in the stub, whereas the library's LineSegment3d(Point3d,
        /// Point3d) constructor is public. The stub also gives only Length, not the library's
        /// StartPoint and EndPoint properties.
        /// </summary>
        internal LineSegment3d(Point3d s, Point3d e) { Start = s; End = e; }
        public double Length { get { return Start.DistanceTo(End); } }
    }

    public struct Scale3d
    {
        /// <summary>
        /// The factors are internal fields here, while the library's Scale3d exposes public X, Y
        /// and Z properties.
        /// </summary>
        internal readonly double x, y, z;
        public Scale3d(double x, double y, double z) { this.x = x; this.y = y; this.z = z; }
    }

    public class Point3dCollection : IEnumerable
    {
        internal readonly List<Point3d> items = new List<Point3d>();
        public Point3dCollection() { }
        public int Count { get { return items.Count; } }
        public Point3d this[int i] { get { return items[i]; } }
        public int Add(Point3d p) { items.Add(p); return items.Count - 1; }
        public void Clear() { items.Clear(); }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    /// <summary>
    /// This collection has no Count or indexer, unlike the library's Point2dCollection. It can only
    /// be added to and enumerated.
    /// </summary>
    public class Point2dCollection : IEnumerable
    {
        internal readonly List<Point2d> items = new List<Point2d>();
        public Point2dCollection() { }
        public int Add(Point2d p) { items.Add(p); return items.Count - 1; }
        IEnumerator IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }

    public class DoubleCollection : IEnumerable
    {
        internal readonly List<double> items = new List<double>();
        public DoubleCollection() { }
        public int Add(double d) { items.Add(d); return items.Count - 1; }
        IEnumerator IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }

    /// <summary>Number formatting shared by the stand-in (invariant culture, round-trip).</summary>
    internal static class Fmt
    {
        internal static string N(double d)
        {
            if (Math.Abs(d) < 1e-13) d = 0;
            return d.ToString("R", System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
