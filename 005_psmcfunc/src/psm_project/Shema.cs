/*
 * Builds a set of pipe junction nodes from the plan geometry of routes and sorts the angles at
 * which pipes meet. Calc walks the unlocked routes of one named type and puts a psmNode at each
 * pipe segment end. It finds nodes by exact coordinate match through GetNodeByPOS and collects
 * every touching pipe into the node's CnnList, which drops entries with identical segment
 * geometry. clacNode then takes one node, measures the angles between pairs of its segments with
 * Angel, and sorts them through AngelControl into near-right, near-straight or other. For a
 * straight or right-angle pair it may attach an inner network and a patrubok. The static nodes
 * list is shared state that Calc fills and GetNodeByPOS reads, so Calc has to run before any
 * lookup.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Transactions;
using System.Windows.Documents;
using System.Windows.Media.Media3D;
using static System.Net.Mime.MediaTypeNames;

namespace psm_project
{
    public static class Shema
    {
        public static double m = 0;
        public static System.Drawing.Point cPnt;
        public static System.Drawing.Graphics gr;
        /// <summary>
        /// Created empty by Calc together with nodes.
        /// </summary>
        public static List<obmevel.psm_knl.psm_Kernel.Communic> axis;

        /// <summary>
        /// Stays null until Calc first runs. GetNodeByPOS calls nodes.Count, so it needs this list
        /// to exist.
        /// </summary>
        public static List<psmNode> nodes;

        /// <summary>
        /// The result is a new piket built from the rotated x and y only, so no other data carried
        /// by pnt is passed on.
        /// </summary>
        public static obmevel.psm_knl.psm_Kernel.piket RotatePnt(double rad, obmevel.psm_knl.psm_Kernel.piket PntBase, obmevel.psm_knl.psm_Kernel.piket pnt)
        {
            // A copy of pnt is shifted, so the caller's point stays where it is. Positive rad turns
            // clockwise in a y-up frame: rotating (1,0) by pi/2 about the origin gives (0,-1).
            pnt = pnt.Copy(true);
            pnt.x -= PntBase.x;
            pnt.y -= PntBase.y;
            double x = pnt.x * Math.Cos(rad) + pnt.y * Math.Sin(rad);
            double y = pnt.y * Math.Cos(rad) - pnt.x * Math.Sin(rad);
            x += PntBase.x;
            y += PntBase.y;
            return new obmevel.psm_knl.psm_Kernel.piket(x, y);
        }

        /// <summary>
        /// The three values stay in the static fields for all later calls until init is called
        /// again.
        /// </summary>
        public static void init(double _m, System.Drawing.Point _cPnt, System.Drawing.Graphics _gr)
        {
            m = _m;
            gr = _gr;
            cPnt = _cPnt;
        }

        /// <summary>
        /// Adds to n.Conns each pipe from the other routes whose plan segment has its end point or
        /// its base point exactly at n.pos. cAdd then drops any pipe whose geometry is already
        /// listed.
        /// </summary>
        public static void AddConn(ref psmNode n, ref List<obmevel.psm_knl.psm_Kernel.Trassa> trss, string id)
        {
            foreach (obmevel.psm_knl.psm_Kernel.Trassa tr in trss)
            {
                // This condition guards the whole inner loop, so pipes of the route whose axis ID
                // equals id are never tested. Within that route, connections come from GetPrevTrb
                // and GetNextTrb in Calc.
                if (id != tr.AXE.ID)
                foreach (obmevel.psm_knl.psm_Kernel.Communic c in tr.Trubs)
                {
                    var tp = c.AXE.PlanSegment;
                    if (tp != null)
                    {
                        // Coordinates are compared with exact equality, so ends that differ by any
                        // rounding are not joined.
                        if (n.pos.x == tp.x && n.pos.y == tp.y)
                            n.Conns.cAdd(c);
                        if (n.pos.x == tp.GetBase().x && n.pos.y == tp.GetBase().y)
                            n.Conns.cAdd(c);
                    }
                }
            }
        }
        public static double Angel(obmevel.psm_knl.psm_Kernel.piket p1, obmevel.psm_knl.psm_Kernel.piket p2, ref obmevel.psm_knl.psm_Kernel.piket Vector )
        {
            // pPnts is [p1 end, p1 base, p2 end, p2 base], copied so that the chain built below
            // leaves the callers' segments as they are; the branches below reorder pa, pb, pc
            // so that pb is the shared point when the segments meet end to end.
            var pPnts = new[] { p1.Copy(true),p1.GetBase().Copy(true),p2.Copy(true),p2.GetBase().Copy(true) };
            var pa = pPnts[0];
            var pb = pPnts[1];
            var pc = pPnts[3];
            // The third test overrides the first when both hold. With no shared point, the
            // defaults pa = p1 end, pb = p1 base and pc = p2 base are kept.
            if( pPnts[0].PntEqual2D(pPnts[2]))
            {
                pa = pPnts[1];
                pb = pPnts[0];
            }
            if (pPnts[1].PntEqual2D(pPnts[3]))
            {
                pb = pPnts[1];
                pc = pPnts[2];
            }
            if( (pPnts[0].PntEqual2D(pPnts[3])))
            {
                pa = pPnts[1];
                pb = pPnts[0];
                pc = pPnts[2];
            }
            pb.Add(pc);
            Vector = pa;
            Vector.Add( pb );
            Vector.Add( pc );
            // The result is |180 - degrees|. A raw angle of pi/2 gives 90, 0 gives 180 and pi
            // gives 0, which AngelControl reads as a right angle, straight and other.
            double rad = obmevel.psm_knl.psm_User.functions.PSM_COMM_GET_ANGEL(pa, pb);
            return Math.Abs(180 - (180*rad/Math.PI));
        }

        /// <summary>
        /// A position with no matching node gets a new psmNode that is not added to nodes. asNew
        /// tells the caller to add it, so that repeated lookups find the same node.
        /// </summary>
        public static psmNode GetNodeByPOS( obmevel.psm_knl.psm_Kernel.piket posPlan, ref bool asNew )
        {
            psmNode sel = null;
            if( nodes.Count>0 )
                sel = nodes.Find( n => n.pos.x == posPlan.x && n.pos.y == posPlan.y);
            asNew = (sel == null);
            if (asNew)
                sel = new psmNode(posPlan);
            return sel;
        }
        /// <summary>
        /// It runs only once: a second call returns at once while nodes is non-null, so nodes has
        /// to be set to null to rebuild.
        /// </summary>
        public static void Calc ()
        {
            if (nodes != null)
                return;
            nodes = new List<psmNode>();
            axis = new List<obmevel.psm_knl.psm_Kernel.Communic>();
            List<obmevel.psm_knl.psm_Kernel.Trassa> vds =
            (obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses as obmevel.psm_knl.psm_Kernel.Trasses).FindByType("Водопровод");
            foreach (var vd in vds)
            {
                if (vd != null )
                    if (vd.peresLock == "Нет")
                {
                    {
                        foreach (obmevel.psm_knl.psm_Kernel.Communic tsf in vd.Trubs)
                        {
                            var p = tsf.AXE.PlanSegment;
                            if (p != null) //точка
                            {
                                bool asNew = false;
                                // A node is placed at each segment's end point. The pipe, pipes of
                                // other routes touching that point and the previous pipe of the
                                // same route become its connections.
                                psmNode n = GetNodeByPOS(p, ref asNew);
                                if (n != null)
                                {
                                    n.Conns.cAdd(tsf);
                                    AddConn(ref n, ref vds, vd.AXE.ID);
                                    obmevel.psm_knl.psm_Kernel.Communic TRS = tsf.GetPrevTrb(1);

                                    if (TRS != null)
                                        n.Conns.cAdd(TRS);

                                    if (asNew)
                                        nodes.Add(n);
                                    // A pipe with no next pipe ends its route, so its base point
                                    // also gets a node. Without it the last joint of a route would
                                    // be lost.
                                    obmevel.psm_knl.psm_Kernel.Communic trs = tsf.GetNextTrb(1);
                                    if (trs == null)
                                    {
                                        // The asNew flag from the first lookup is overwritten here
                                        // and is not needed again.
                                        psmNode n2 = GetNodeByPOS(p.GetBase(),ref asNew);
                                        n2.Conns.cAdd(tsf);
                                        AddConn(ref n2, ref vds, vd.AXE.ID);
                                        if (asNew)
                                            nodes.Add(n2);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Nodes with fewer than two connections are left unchanged.
        /// </summary>
        public static void clacNode(psmNode n)
        {
            if (n == null) return;

            if (n.Conns.Count > 1)
            {
                double s = 1;
                Autodesk.AutoCAD.DatabaseServices.Circle c = new Autodesk.AutoCAD.DatabaseServices.Circle();
                c.Radius = s;
                c.Center = new Autodesk.AutoCAD.Geometry.Point3d(n.pos.x, n.pos.y, 0);
                c.ColorIndex = 1;

                
                List<Autodesk.AutoCAD.Geometry.Point3d> list = new List<Point3d>();
                if (n.Conns == null)
                    return;
                foreach (var conn in n.Conns)
                {
                    var plan = conn.AXE.PlanSegment;
                    Line l = new Autodesk.AutoCAD.DatabaseServices.Line(new Point3d(plan.x,plan.y,0), new Point3d(plan.GetBase().x, plan.GetBase().y, 0));
                    Point3dCollection intpts =  new Point3dCollection();
                }

                // The branch is chosen by the number of collected points, where two points mean a
                // bend or straight pass.
                if (list.Count == 2)
                {
                    var p1 = n.Conns[0].AXE.PlanSegment;
                    var p2 = n.Conns[1].AXE.PlanSegment;
                    obmevel.psm_knl.psm_Kernel.piket Vectors = null;
                    // Only the first two connections are compared.
                    double angel = Angel(p1,p2, ref Vectors);
                    int rs = AngelControl(angel);
                    Autodesk.AutoCAD.Geometry.Point3d center = new Point3d(n.pos.x, n.pos.y, 0);
                    double ang = 0;
                    if (rs == 2)
                    {
                        double minx = Math.Min(list[0].X, list[1].X);
                        double miny = Math.Min(list[0].Y, list[1].Y);
                        double maxx = Math.Max(list[0].X, list[1].X);
                        double maxy = Math.Max(list[0].Y, list[1].Y);
                        Autodesk.AutoCAD.Geometry.Point2d pmin = new Point2d(minx, miny);
                        Autodesk.AutoCAD.Geometry.Point2d pmax = new Point2d(maxx, maxy);
                        // Atan2 gets a zero or negative y, so the angle lies between -90 and 0
                        // degrees. Points (0,0) and (10,10) give atan2(-10,10) = -45 and center
                        // (5,5).
                        ang = 180 * Math.Atan2( (miny - maxy), (maxx - minx))/3.141592653589793;
                        center =  new Point3d(minx + (maxx - minx) / 2, miny + (maxy - miny) / 2, 0);
                    }
                    if (rs == 1)
                    {

                    }
                    // Both the right-angle and the straight case create an inner network at
                    // center.
                    if (rs != 0)  //Создаем NetWork в месте разворота.
                    {
                        n.nwInner = new psmNetWork( new psmNode(new obmevel.psm_knl.psm_Kernel.piket(center.X, center.Y)));
                        // A patrubok of length 500 is made only when both pipes have the same
                        // design diameter. It is placed at n.pos, not at the computed center.
                        int d1 = n.Conns[0].GetProjectDia(false);
                        int d2 = n.Conns[1].GetProjectDia(false);
                        if (d1 == d2)
                        {
                            int ldefault = 500;
                            var pat = new psmPatrubok(n.pos, ldefault, d1, ang);
                            n.StartElem = pat;
                        }
                    }
                }
                // With three points, the test is whether Conns[0] runs straight through to
                // Conns[1] or else to Conns[2].
                if (list.Count == 3)
                {
                    var p1 = n.Conns[0].AXE.PlanSegment;
                    var p2 = n.Conns[1].AXE.PlanSegment;
                    var p3 = n.Conns[2].AXE.PlanSegment;
                    obmevel.psm_knl.psm_Kernel.piket Vectors = null;
                    double angel = Angel(p1, p2, ref Vectors);
                    int rs = AngelControl(angel);
                    if (rs == 2)
                    {
                    }
                    else
                    {
                        obmevel.psm_knl.psm_Kernel.piket Vectors2 = null;
                        double angel2 = Angel(p1, p3, ref Vectors2);
                        int rs2 = AngelControl(angel2);
                        if (rs2 == 2)
                        {
                        }
                    }
                    
                }
                if (list.Count == 4)
                {
                    obmevel.psm_knl.psm_Kernel.piket Vectors3 = null;
                    obmevel.psm_knl.psm_Kernel.piket Vectors4 = null;
                    int i1 = 0, i2 = 0;
                    // Select180 returns i1 and i2 as the indices of the opposite pair. If no pair
                    // is found, both stay 0 and the box shrinks to the single point list[0].
                    var is180Deg = Select180(n, ref Vectors3, ref Vectors4, ref i1, ref i2);                
                    double minx = Math.Min(list[i1].X, list[i2].X);
                    double miny = Math.Min(list[i1].Y, list[i2].Y);
                    double maxx = Math.Max(list[i1].X, list[i2].X);
                    double maxy = Math.Max(list[i1].Y, list[i2].Y);
                    Autodesk.AutoCAD.Geometry.Point2d pmin = new Point2d(minx, miny);
                    Autodesk.AutoCAD.Geometry.Point2d pmax = new Point2d(maxx, maxy);
                    Autodesk.AutoCAD.Geometry.Point3d center = new Point3d(minx + (maxx - minx) / 2, miny + (maxy - miny) / 2, 0);
                }
            }
        }

        /// <summary>
        /// Needs at least four connections, since it reads Conns[3]. Conns[0] is tested against
        /// Conns[1], Conns[2] and Conns[3] in that order, and the first near-straight pair wins.
        /// The return value is the Vector that Angel built for that pair, or null with i1 and i2
        /// unchanged.
        /// </summary>
        public static obmevel.psm_knl.psm_Kernel.piket Select180(psmNode n, ref obmevel.psm_knl.psm_Kernel.piket perp1, ref obmevel.psm_knl.psm_Kernel.piket perp2, ref int i1, ref int i2)
        {
            var p1 = n.Conns[0].AXE.PlanSegment;
            var p2 = n.Conns[1].AXE.PlanSegment;
            var p3 = n.Conns[2].AXE.PlanSegment;
            var p4 = n.Conns[3].AXE.PlanSegment;
            obmevel.psm_knl.psm_Kernel.piket Vectors1 = null;
            obmevel.psm_knl.psm_Kernel.piket Vectors2 = null;
            obmevel.psm_knl.psm_Kernel.piket Vectors3 = null;
            int rs1 = AngelControl(Angel(p1, p2, ref Vectors1));
            int rs2 = AngelControl(Angel(p1, p3, ref Vectors2));
            int rs3 = AngelControl(Angel(p1, p4, ref Vectors3));
            if (rs1 == 2)
            {
                i1 = 0;
                i2 = 1;
                return Vectors1;
            }
            else
            if (rs2 == 2)
            {
                i1 = 0;
                i2 = 2;
                return Vectors2;
            }
            else
            if (rs3 == 2)
            {
                i1 = 0;
                i2 = 3;
                return Vectors3;
            }
            return null;
        }

        public static obmevel.psm_knl.psm_Kernel.piket  piket3(obmevel.psm_knl.psm_Kernel.piket p1, obmevel.psm_knl.psm_Kernel.piket p2)
        {

            return null; 
                 }
        /// <summary>
        /// Both bands are inclusive: 85 and 95 give 1, 178 gives 2, and 100 or 0 give 0.
        /// </summary>
        public static int AngelControl(double a)
        {
            if (a >= 85 && a <= 95)
                return 1;
            else if (a >= 175 && a <= 185)
                return 2;
            return 0;
        }
    }

    /// <summary>
    /// A connection list in which no two entries share the same segment geometry.
    /// </summary>
    public class CnnList : List<obmevel.psm_knl.psm_Kernel.Communic>
    {
        /// <summary>
        /// Two entries count as duplicates only when the end matches end and base matches base
        /// exactly. The same segment stored in reverse is kept as a separate entry.
        /// </summary>
        public void cAdd( obmevel.psm_knl.psm_Kernel.Communic c ) 
        {
            // An empty list takes c without reading its PlanSegment. Once entries exist, both c's
            // and each stored pipe's PlanSegment are dereferenced in the search.
            bool cn = Count == 0;
            if (!cn)
            {
                var c_plna = c.AXE.PlanSegment;
                var reg = base.Find(x => x.AXE.PlanSegment.x == c_plna.x &&
                                        x.AXE.PlanSegment.y == c_plna.y &&
                                        x.AXE.PlanSegment.GetBase().x == c_plna.GetBase().x &&
                                        x.AXE.PlanSegment.GetBase().y == c_plna.GetBase().y);
                if (reg == null)
                    base.Add(c);
            }
            else base.Add(c);
        }
    }
}
