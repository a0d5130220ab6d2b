// Stand-in for the CAD host API (plan geometry behind Autodesk.AutoCAD.DatabaseServices curves) — plain in-memory behaviour for running the plug-ins; not the real library.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;

namespace CadStandIn
{
    /// <summary>A straight or circular piece of a curve, arcs taken in plan (XY) with a constant Z.</summary>
    internal sealed class Seg
    {
        internal Point3d A, B;
        internal bool Arc;
        internal double Cx, Cy, R, A0, Sw;   // arc: centre, radius, start angle, signed sweep (CCW > 0)

        internal static Seg Line(Point3d a, Point3d b) { return new Seg { A = a, B = b }; }
        internal static Seg ArcOf(double cx, double cy, double z, double r, double a0, double sw)
        {
            return new Seg
            {
                Arc = true, Cx = cx, Cy = cy, R = r, A0 = a0, Sw = sw,
                A = new Point3d(cx + r * Math.Cos(a0), cy + r * Math.Sin(a0), z),
                B = new Point3d(cx + r * Math.Cos(a0 + sw), cy + r * Math.Sin(a0 + sw), z)
            };
        }
        /// <summary>Polyline piece from a to b with the given bulge (tan of a quarter of the sweep).</summary>
        internal static Seg FromBulge(Point3d a, Point3d b, double bulge)
        {
            double dx = b.X - a.X, dy = b.Y - a.Y, d = Math.Sqrt(dx * dx + dy * dy);
            if (Math.Abs(bulge) < 1e-12 || d < 1e-12) return Line(a, b);
            double f = (1 - bulge * bulge) / (4 * bulge);
            double cx = (a.X + b.X) / 2 - dy * f, cy = (a.Y + b.Y) / 2 + dx * f;
            double r = Math.Sqrt((a.X - cx) * (a.X - cx) + (a.Y - cy) * (a.Y - cy));
            var s = new Seg { Arc = true, Cx = cx, Cy = cy, R = r, A0 = Math.Atan2(a.Y - cy, a.X - cx), Sw = 4 * Math.Atan(bulge), A = a, B = b };
            return s;
        }
        internal double Bulge { get { return Arc ? Math.Tan(Sw / 4) : 0; } }
        internal double Length { get { return Arc ? R * Math.Abs(Sw) : A.DistanceTo(B); } }

        internal Point3d At(double t)
        {
            double z = A.Z + (B.Z - A.Z) * t;
            if (!Arc) return new Point3d(A.X + (B.X - A.X) * t, A.Y + (B.Y - A.Y) * t, z);
            double a = A0 + Sw * t;
            return new Point3d(Cx + R * Math.Cos(a), Cy + R * Math.Sin(a), z);
        }
        /// <summary>Derivative of the point by t.</summary>
        internal Vector3d Deriv(double t)
        {
            if (!Arc) return B - A;
            double a = A0 + Sw * t;
            return new Vector3d(-R * Sw * Math.Sin(a), R * Sw * Math.Cos(a), B.Z - A.Z);
        }
        /// <summary>Parameter t of the point nearest p (within [0,1] unless extend).</summary>
        internal double Project(Point3d p, bool extend)
        {
            double t;
            if (!Arc)
            {
                Vector3d d = B - A;
                double l2 = d.DotProduct(d);
                t = l2 < 1e-24 ? 0 : (p - A).DotProduct(d) / l2;
                return extend ? t : Math.Max(0, Math.Min(1, t));
            }
            double ang = Math.Atan2(p.Y - Cy, p.X - Cx);
            double rel = Norm((ang - A0) * Math.Sign(Sw));
            double sw = Math.Abs(Sw);
            if (rel <= sw + 1e-12) return Math.Min(rel / sw, 1);
            if (extend) return rel > (sw + 2 * Math.PI) / 2 ? (rel - 2 * Math.PI) / sw : rel / sw;
            return At(0).DistanceTo(p) <= At(1).DistanceTo(p) ? 0 : 1;
        }
        internal bool OnArc(double px, double py)
        {
            double rel = Norm((Math.Atan2(py - Cy, px - Cx) - A0) * Math.Sign(Sw));
            return rel <= Math.Abs(Sw) + 1e-9 || rel >= 2 * Math.PI - 1e-9;
        }
        internal static double Norm(double a)
        {
            a %= 2 * Math.PI;
            if (a < 0) a += 2 * Math.PI;
            return a;
        }
        internal void AddTo(Box b)
        {
            b.Add(A); b.Add(B);
            if (!Arc) return;
            for (int k = 0; k < 4; k++)
            {
                double a = k * Math.PI / 2;
                if (OnArc(Cx + R * Math.Cos(a), Cy + R * Math.Sin(a))) b.Add(new Point3d(Cx + R * Math.Cos(a), Cy + R * Math.Sin(a), A.Z));
            }
        }
        internal Seg Transformed(Matrix3d m)
        {
            if (!Arc) return Line(m.Apply(A), m.Apply(B));
            // Any matrix that tilts the XY plane turns an arc into null here, because this stub
            // keeps arcs in plan only. The library's arcs carry their own normal and can be
            // rotated out of plan.
            if (!m.IsPlan) return null;
            Point3d a = m.Apply(A), b = m.Apply(B), mid = m.Apply(At(0.5));
            Point3d c = m.Apply(new Point3d(Cx, Cy, A.Z));
            // A mirror in plan reverses the sweep, so the mapped arc still runs from the mapped
            // start to the mapped end. For example, Sw = +π/2 under a PlanDet of -1 becomes -π/2.
            double sw = Sw * Math.Sign(m.PlanDet);
            var s = ArcOf(c.X, c.Y, a.Z, c.To2d().GetDistanceTo(a.To2d()), Math.Atan2(a.Y - c.Y, a.X - c.X), sw);
            s.A = a; s.B = b;
            return s;
        }
        /// <summary>Short straight pieces along the segment.</summary>
        internal IEnumerable<Seg> Sampled(int perTurn)
        {
            if (!Arc) { yield return this; yield break; }
            int n = Math.Max(2, (int)Math.Ceiling(Math.Abs(Sw) / (2 * Math.PI) * perTurn));
            for (int i = 0; i < n; i++) yield return Line(At((double)i / n), At((double)(i + 1) / n));
        }

        /// <summary>Intersections in plan of two segments; ext1/ext2 extend a line to infinity, an arc to its circle.</summary>
        internal static IEnumerable<Point3d> Intersect(Seg s1, Seg s2, bool ext1, bool ext2)
        {
            var pts = new List<double[]>();
            if (!s1.Arc && !s2.Arc)
            {
                double d1x = s1.B.X - s1.A.X, d1y = s1.B.Y - s1.A.Y, d2x = s2.B.X - s2.A.X, d2y = s2.B.Y - s2.A.Y;
                double den = d1x * d2y - d1y * d2x;
                if (Math.Abs(den) < 1e-14 * (1 + Math.Abs(d1x * d2x + d1y * d2y))) yield break;
                double t = ((s2.A.X - s1.A.X) * d2y - (s2.A.Y - s1.A.Y) * d2x) / den;
                pts.Add(new[] { s1.A.X + t * d1x, s1.A.Y + t * d1y });
            }
            else if (s1.Arc && s2.Arc)
            {
                double dx = s2.Cx - s1.Cx, dy = s2.Cy - s1.Cy, d = Math.Sqrt(dx * dx + dy * dy);
                if (d < 1e-12 || d > s1.R + s2.R + 1e-9 || d < Math.Abs(s1.R - s2.R) - 1e-9) yield break;
                double a = (s1.R * s1.R - s2.R * s2.R + d * d) / (2 * d);
                double h = Math.Sqrt(Math.Max(0, s1.R * s1.R - a * a));
                double mx = s1.Cx + a * dx / d, my = s1.Cy + a * dy / d;
                pts.Add(new[] { mx - h * dy / d, my + h * dx / d });
                if (h > 1e-12) pts.Add(new[] { mx + h * dy / d, my - h * dx / d });
            }
            else
            {
                Seg ln = s1.Arc ? s2 : s1, ar = s1.Arc ? s1 : s2;
                double dx = ln.B.X - ln.A.X, dy = ln.B.Y - ln.A.Y;
                double fx = ln.A.X - ar.Cx, fy = ln.A.Y - ar.Cy;
                double qa = dx * dx + dy * dy, qb = 2 * (fx * dx + fy * dy), qc = fx * fx + fy * fy - ar.R * ar.R;
                double disc = qb * qb - 4 * qa * qc;
                if (qa < 1e-24 || disc < -1e-12 * qa * ar.R * ar.R) yield break;
                disc = Math.Sqrt(Math.Max(0, disc));
                double t1 = (-qb - disc) / (2 * qa), t2 = (-qb + disc) / (2 * qa);
                pts.Add(new[] { ln.A.X + t1 * dx, ln.A.Y + t1 * dy });
                if (disc > 1e-12) pts.Add(new[] { ln.A.X + t2 * dx, ln.A.Y + t2 * dy });
            }
            foreach (var p in pts)
                if (Within(s1, p, ext1) && Within(s2, p, ext2))
                {
                    double t = s1.Project(new Point3d(p[0], p[1], 0), true);
                    yield return new Point3d(p[0], p[1], s1.A.Z + (s1.B.Z - s1.A.Z) * (s1.Arc ? 0 : t));
                }
        }
        static bool Within(Seg s, double[] p, bool ext)
        {
            if (ext) return true;
            if (s.Arc) return s.OnArc(p[0], p[1]);
            double dx = s.B.X - s.A.X, dy = s.B.Y - s.A.Y, l2 = dx * dx + dy * dy;
            if (l2 < 1e-24) return false;
            double t = ((p[0] - s.A.X) * dx + (p[1] - s.A.Y) * dy) / l2;
            double tol = 1e-9 / Math.Sqrt(l2);
            return t >= -tol && t <= 1 + tol;
        }
    }

    /// <summary>Axis-aligned box.</summary>
    internal sealed class Box
    {
        internal double X0 = double.MaxValue, Y0 = double.MaxValue, Z0 = double.MaxValue;
        internal double X1 = double.MinValue, Y1 = double.MinValue, Z1 = double.MinValue;
        internal bool Empty { get { return X0 > X1; } }
        internal void Add(Point3d p)
        {
            X0 = Math.Min(X0, p.X); Y0 = Math.Min(Y0, p.Y); Z0 = Math.Min(Z0, p.Z);
            X1 = Math.Max(X1, p.X); Y1 = Math.Max(Y1, p.Y); Z1 = Math.Max(Z1, p.Z);
        }
        internal void Add(Box b) { if (!b.Empty) { Add(b.Min); Add(b.Max); } }
        internal Point3d Min { get { return new Point3d(X0, Y0, Z0); } }
        internal Point3d Max { get { return new Point3d(X1, Y1, Z1); } }
        internal IEnumerable<Point3d> Corners()
        {
            for (int i = 0; i < 8; i++)
                yield return new Point3d((i & 1) == 0 ? X0 : X1, (i & 2) == 0 ? Y0 : Y1, (i & 4) == 0 ? Z0 : Z1);
        }
        internal Box Transformed(Matrix3d m)
        {
            var r = new Box();
            if (!Empty) foreach (var c in Corners()) r.Add(m.Apply(c));
            return r;
        }
        /// <summary>Box of the part on the side of the plane the normal points to.</summary>
        internal Box Clip(Point3d o, Vector3d n)
        {
            var r = new Box();
            if (Empty) return r;
            var cs = Corners().ToArray();
            Func<Point3d, double> side = p => (p - o).DotProduct(n);
            foreach (var c in cs) if (side(c) >= -1e-12) r.Add(c);
            for (int i = 0; i < 8; i++)
                for (int k = 0; k < 3; k++)
                {
                    int j = i | (1 << k);
                    if (j == i) continue;
                    double si = side(cs[i]), sj = side(cs[j]);
                    if ((si < 0) != (sj < 0))
                    {
                        double t = si / (si - sj);
                        r.Add(cs[i].Add(t * (cs[j] - cs[i])));
                    }
                }
            return r;
        }
        internal static Box Intersect(Box a, Box b)
        {
            var r = new Box();
            if (a.Empty || b.Empty) return r;
            r.X0 = Math.Max(a.X0, b.X0); r.Y0 = Math.Max(a.Y0, b.Y0); r.Z0 = Math.Max(a.Z0, b.Z0);
            r.X1 = Math.Min(a.X1, b.X1); r.Y1 = Math.Min(a.Y1, b.Y1); r.Z1 = Math.Min(a.Z1, b.Z1);
            if (r.X0 > r.X1 || r.Y0 > r.Y1 || r.Z0 > r.Z1) return new Box();
            return r;
        }
    }

    /// <summary>Walks a chain of segments by length, parameter and nearest point.</summary>
    internal static class Chain
    {
        internal static double Length(List<Seg> segs) { return segs.Sum(s => s.Length); }

        internal static Point3d AtDist(List<Seg> segs, double d)
        {
            double len = Length(segs);
            if (segs.Count == 0 || d < -1e-9 * (1 + len) || d > len + 1e-9 * (1 + len))
                throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput);
            foreach (var s in segs)
            {
                double l = s.Length;
                if (d <= l || s == segs[segs.Count - 1]) return s.At(l < 1e-300 ? 0 : Math.Max(0, Math.Min(1, d / l)));
                d -= l;
            }
            return segs[segs.Count - 1].B;
        }

        /// <summary>Index of the nearest segment, its t and the distance from the start to that point.</summary>
        internal static int Nearest(List<Seg> segs, Point3d p, bool extend, out double t, out double dist)
        {
            int best = -1; t = 0; dist = 0;
            double bestD = double.MaxValue, run = 0, bestRun = 0;
            for (int i = 0; i < segs.Count; i++)
            {
                bool ext = extend && ((i == 0 && segs.Count >= 1) || i == segs.Count - 1);
                double ti = segs[i].Project(p, ext);
                if (ext && !segs[i].Arc)
                {
                    if (i == 0 && segs.Count > 1) ti = Math.Min(ti, 1);
                    if (i == segs.Count - 1 && segs.Count > 1) ti = Math.Max(ti, 0);
                }
                double dd = segs[i].At(ti).DistanceTo(p);
                if (dd < bestD - 1e-12) { bestD = dd; best = i; t = ti; bestRun = run; }
                run += segs[i].Length;
            }
            if (best >= 0) dist = bestRun + segs[best].Length * t;
            return best;
        }

        internal static double Area(List<Seg> segs)
        {
            double a = 0;
            foreach (var s in segs)
            {
                a += (s.A.X * s.B.Y - s.B.X * s.A.Y) / 2;
                if (s.Arc) a += s.R * s.R / 2 * (s.Sw - Math.Sin(s.Sw));
            }
            return a;
        }

        internal static Box Bounds(IEnumerable<Seg> segs)
        {
            var b = new Box();
            foreach (var s in segs) s.AddTo(b);
            return b;
        }

        /// <summary>Offset of a chain of plan segments to the right (d > 0) of its direction.</summary>
        internal static List<Seg> Offset(List<Seg> segs, double d, bool closed)
        {
            var off = new List<Seg>();
            foreach (var s in segs)
            {
                if (s.Length < 1e-12) continue;
                if (!s.Arc)
                {
                    double dx = s.B.X - s.A.X, dy = s.B.Y - s.A.Y, l = Math.Sqrt(dx * dx + dy * dy);
                    var v = new Vector3d(dy / l * d, -dx / l * d, 0);
                    off.Add(Seg.Line(s.A.Add(v), s.B.Add(v)));
                }
                else
                {
                    double r = s.R + (s.Sw > 0 ? d : -d);
                    if (r <= 1e-12) continue;
                    off.Add(Seg.ArcOf(s.Cx, s.Cy, s.A.Z, r, s.A0, s.Sw));
                }
            }
            if (off.Count < 2) return off;
            // Corners: two straight pieces meet where their lines cross; otherwise the ends are joined by a straight piece.
            var res = new List<Seg>();
            int n = off.Count;
            var starts = off.Select(s => s.A).ToArray();
            var ends = off.Select(s => s.B).ToArray();
            for (int i = 0; i < n; i++)
            {
                int j = i + 1;
                if (j == n) { if (!closed) break; j = 0; }
                if (!off[i].Arc && !off[j].Arc)
                {
                    var x = Seg.Intersect(off[i], off[j], true, true).ToList();
                    if (x.Count > 0) { ends[i] = x[0]; starts[j] = x[0]; }
                }
            }
            for (int i = 0; i < n; i++)
            {
                Seg s = off[i];
                if (!s.Arc) s = Seg.Line(starts[i], ends[i]);
                // Any gap between neighbouring offset pieces that are not both straight is bridged
                // here by a straight piece. The library's curve offset instead extends or fillets
                // pieces to meet.
                if (i > 0 && !res[res.Count - 1].B.IsEqualTo(s.A)) res.Add(Seg.Line(res[res.Count - 1].B, s.A));
                res.Add(s);
            }
            if (closed && !res[res.Count - 1].B.IsEqualTo(res[0].A)) res.Add(Seg.Line(res[res.Count - 1].B, res[0].A));
            return res;
        }
    }
}
