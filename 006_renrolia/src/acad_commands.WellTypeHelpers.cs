using System;
using System.Collections.Generic;
using System.Text;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;

namespace renrolia
{
    partial class acad_commands
    {
        /// <summary>
        /// Rows of the positions file of COMM_CALC_TYPE; v adds one row.
        /// </summary>
        StringBuilder csv = new StringBuilder();

        void v(string row)
        {
            csv.AppendLine(row);
        }

        /// <summary>
        /// Ring heights in mm of the standard neck rings К-7-1, К-7-1,5, К-7-2, К-7-3, К-7-5, К-7-7, К-7-10, in the order of
        /// their report columns.
        /// </summary>
        static readonly int[] STD_RINGS = { 100, 150, 200, 300, 500, 700, 1000 };

        /// <summary>
        /// Writes the separator c one way: other dashes become c and spaces around it go, so "К1 – 12" gives "К1-12".
        /// </summary>
        public string NormTxt(string s, char c)
        {
            if (s == null) return "";
            foreach (char d in new char[] { '‐', '‑', '‒', '–', '—', '−' }) s = s.Replace(d, c);
            while (s.IndexOf(" " + c) != -1) s = s.Replace(" " + c, c.ToString());
            while (s.IndexOf(c + " ") != -1) s = s.Replace(c + " ", c.ToString());
            return s.Trim();
        }

        /// <summary>
        /// The structure centre in plan (slot 1) and the far ends of its two pipes (slots 0 and 2): the end of each pipe
        /// farther from the centre.
        /// </summary>
        public Point2d[] Get3HarPnt(Structure col, Pipe t1, Pipe t2)
        {
            Point2d c = new Point2d(col.Position.X, col.Position.Y);
            return new Point2d[] { FarEnd(t1, c), c, FarEnd(t2, c) };
        }

        static Point2d FarEnd(Pipe t, Point2d c)
        {
            Point2d s = Pnt3dToPnt2d(t.StartPoint), e = Pnt3dToPnt2d(t.EndPoint);
            return s.GetDistanceTo(c) > e.GetDistanceTo(c) ? s : e;
        }

        /// <summary>
        /// Angle in degrees at p[1] between the directions to p[0] and to p[2]: 180 for a straight run.
        /// </summary>
        static double PipesAngle(Point2d[] p)
        {
            double a = Math.Abs(MyAng(p[1], p[0]) - MyAng(p[1], p[2])) * 180 / Math.PI;
            return a > 180 ? 360 - a : a;
        }

        /// <summary>
        /// A two-pipe structure needs an individual design when the angle between the pipe it takes in and the pipe it
        /// gives out is under 90 degrees. angle gets that angle in whole degrees, info the reason, indivor the result.
        /// </summary>
        public bool ColsIndivid(Pipe t0, Pipe t1, Structure cl, ref bool indivor, ref int angle, ref string info)
        {
            angle = (int)Math.Round(PipesAngle(Get3HarPnt(cl, t0, t1)));
            indivor = angle < 90;
            info = indivor ? "угол " + angle + " < 90" : "";
            return indivor;
        }

        /// <summary>
        /// Two pipes with a common end: true when they meet there at 90 degrees or more, so a standard well takes the
        /// joint.
        /// </summary>
        public bool COMM_CIVIL_VDS_COL(Pipe p1, Pipe p2)
        {
            Point3d j = p1.EndPoint;
            if (!isEqalPnt2d(j, p2.StartPoint) && !isEqalPnt2d(j, p2.EndPoint)) j = p1.StartPoint;
            Point2d c = Pnt3dToPnt2d(j);
            return PipesAngle(new Point2d[] { FarEnd(p1, c), c, FarEnd(p2, c) }) >= 90;
        }

        public static void acadnet_Primitive_Rotate(ref Entity ent, double ang, Point3d basePnt)
        {
            ent.TransformBy(Matrix3d.Rotation(ang, Vector3d.ZAxis, basePnt));
        }

        public static void acadnet_Primitive_Rotate_blk(ref BlockReference blk, double ang, Point3d basePnt)
        {
            blk.TransformBy(Matrix3d.Rotation(ang, Vector3d.ZAxis, basePnt));
        }

        /// <summary>
        /// The report columns К-7-1 … К-7-10 of a ring set "1000x1,300x2": the count of each ring, "-" for none, each
        /// column closed by a tab.
        /// </summary>
        public string STD_GORLOVINA(string set)
        {
            int[] n = new int[STD_RINGS.Length];
            foreach (string part in set.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] hx = part.Split('x');
                int i = Array.IndexOf(STD_RINGS, int.Parse(hx[0]));
                if (i >= 0) n[i] += int.Parse(hx[1]);
            }
            return RingColumns(n);
        }

        /// <summary>
        /// The rings of both necks: the columns of STD_GORLOVINA summed.
        /// </summary>
        public string GorlUnion(string g1, string g2)
        {
            return RingColumns(SumColumns(g1, g2));
        }

        /// <summary>
        /// The rings of both necks as a ring set "1000x2+300x1", closed by a tab.
        /// </summary>
        public string GorlUnion_Str(string g1, string g2)
        {
            int[] n = SumColumns(g1, g2);
            List<string> parts = new List<string>();
            for (int i = STD_RINGS.Length - 1; i >= 0; i--)
                if (n[i] > 0) parts.Add(STD_RINGS[i] + "x" + n[i]);
            return string.Join("+", parts) + (char)9;
        }

        static int[] SumColumns(string g1, string g2)
        {
            int[] n = new int[STD_RINGS.Length];
            foreach (string g in new string[] { g1, g2 })
            {
                string[] cols = g.Split((char)9);
                for (int i = 0; i < n.Length; i++)
                    if (cols[i] != "-") n[i] += int.Parse(cols[i]);
            }
            return n;
        }

        static string RingColumns(int[] n)
        {
            string s = "";
            foreach (int k in n) s += (k > 0 ? k.ToString() : "-") + (char)9;
            return s;
        }
    }
}
