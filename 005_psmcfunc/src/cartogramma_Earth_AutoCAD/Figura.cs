using System;
using System.Collections.Generic;

using obmevel.psm_knl;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;
using psm_Global = obmevel.psm_knl.psm_Global;
using milevo;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace cartogramma_Earth_AutoCAD
{
    /// <summary>
    /// One square of the earthwork cartogram. quPL is the whole square; plsCart are the parts of
    /// it inside the work boundary and plsOtkos the parts inside the slope boundary. The nodes are
    /// the vertices of those parts with the existing (H1) and planned (H2) ground levels, and the
    /// volumes are the areas times the mean working mark H2 - H1 of their nodes, fill positive and
    /// cut negative.
    /// </summary>
    public class Figura
    {
        //параметры...*****************************************
        public Point2d pos;
        public double Size;
        public Polyline quPL;
        public List<Polyline> plsCart = new List<Polyline>();
        public List<Polyline> plsOtkos = new List<Polyline>();
        public List<psm_Kernel.piket> nodes = new List<psm_Kernel.piket>();
        public List<psm_Kernel.piket> nodesOtkos = new List<psm_Kernel.piket>();

        //конструкторы...**************************************
        /// <summary>
        /// pos is the lower-left corner of the square in the unrotated grid; the side is the
        /// cartogram's Size, or 20 without a cartogram.
        /// </summary>
        public Figura(Point2d _pos, Cartogramma cart)
        {
            pos = _pos;
            Size = cart == null ? 20 : cart.Size;
            quPL = acadfunc.quadro(pos.X, pos.Y, Size);
        }

        //методы...*****************************************
        /// <summary>
        /// Centre of the square in the unrotated grid, moved up by dy; the report turns it into
        /// place together with the texts.
        /// </summary>
        public psm_Kernel.piket Centr(double dy)
        {
            return new psm_Kernel.piket(pos.X + Size / 2, pos.Y + Size / 2 + dy);
        }

        /// <summary>
        /// Takes the existing ground level (asRed false, into H1) or the planned one (asRed true,
        /// into H2) from the surface triangles at every node; a node outside the surface keeps no
        /// level. The nodes are made from the outlines on the first call.
        /// </summary>
        public void GET_OTMETKY(bool asRed)
        {
            if (nodes.Count == 0) nodes = Vertexes(plsCart);
            if (nodesOtkos.Count == 0) nodesOtkos = Vertexes(plsOtkos);
            psm_Kernel.arrPikets zem = asRed ? psm_Global.psm_Vars.RedTreangles : psm_Global.psm_Vars.Treangles;
            foreach (List<psm_Kernel.piket> lst in new[] { nodes, nodesOtkos })
                foreach (psm_Kernel.piket p in lst)
                {
                    psm_Kernel.piket h = null;
                    try { h = acad_Func.Get_H_By_Pnt(p, zem); } catch { }
                    if (h == null || h.H1 == null) continue;
                    if (asRed) p.H2 = new psm_Kernel.descrH(h.H1.H, "не определен");
                    else p.H1 = new psm_Kernel.descrH(h.H1.H, "не определен");
                }
        }

        public static List<psm_Kernel.piket> Vertexes(List<Polyline> pls)
        {
            List<psm_Kernel.piket> res = new List<psm_Kernel.piket>();
            foreach (Polyline pl in pls)
                for (int i = 0; i < pl.NumberOfVertices; i++)
                {
                    Point2d pt = pl.GetPoint2dAt(i);
                    res.Add(new psm_Kernel.piket(pt.X, pt.Y));
                }
            return res;
        }

        /// <summary>
        /// Plan area of closed outlines of straight segments (outer loops minus no holes, as the
        /// outlines come from the region faces).
        /// </summary>
        public static double PlArea(List<Polyline> pls)
        {
            double s = 0;
            foreach (Polyline pl in pls)
            {
                double a = 0;
                int n = pl.NumberOfVertices;
                for (int i = 0; i < n; i++)
                {
                    Point2d p1 = pl.GetPoint2dAt(i);
                    Point2d p2 = pl.GetPoint2dAt((i + 1) % n);
                    a += p1.X * p2.Y - p2.X * p1.Y;
                }
                s += Math.Abs(a) / 2;
            }
            return s;
        }

        /// <summary>
        /// Mean working mark H2 - H1 over the nodes that have both levels; 0 when none has.
        /// </summary>
        public static double MeanDH(List<psm_Kernel.piket> pks)
        {
            double err = psm_function_system.HErrVAl();
            double s = 0;
            int n = 0;
            foreach (psm_Kernel.piket p in pks)
            {
                if (p.H1 == null || p.H2 == null) continue;
                if (p.H1.H <= err || p.H2.H <= err) continue;
                s += p.H2.H - p.H1.H;
                n++;
            }
            return n == 0 ? 0 : s / n;
        }

        /// <summary>
        /// Area of the square inside the work boundary, slope part included.
        /// </summary>
        public double AREA()
        {
            return PlArea(plsCart);
        }
        public double AREA_OTKOS()
        {
            return PlArea(plsOtkos);
        }
        /// <summary>
        /// Volume of the platform part (the area without the slope part).
        /// </summary>
        public double Volume()
        {
            return Math.Max(AREA() - AREA_OTKOS(), 0) * MeanDH(nodes);
        }
        public double Volume_Otkos()
        {
            return AREA_OTKOS() * MeanDH(nodesOtkos);
        }
    }
}
