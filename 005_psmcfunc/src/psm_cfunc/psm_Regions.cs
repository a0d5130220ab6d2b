/*
 * Bins pikets and text labels into a square grid of rSize-unit cells (psm_Region), then groups
 * occupied cells into clusters of сSize × сSize cells (psm_Claster), so that lookups only scan
 * cells next to a point. The scans share the static Regs and Clstr lists, which must already be
 * assigned before ScanPikFnd, ScanPikAll or ScanClaster run; RegClear empties them. ScanClaster
 * reads Regs, so it must follow the scans, and getRegionsPikForTrg reads Clstr, so it must follow
 * ScanClaster. FindText matches pikets to the nearest text in neighbouring cells. The drawing
 * helpers and the PSM_LINE_CROSS command outline cells as closed polylines in AutoCAD for visual
 * checks.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using obmevel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices.ComTypes;
using psm_knl = obmevel.psm_knl;


namespace psm_cfunc
{
    public static class psm_Regions
    {
        /// <summary>
        /// Cells per cluster side: a cluster index spans сSize × сSize cell indices, so with these
        /// values one cluster covers 200 × 200 drawing units.
        /// </summary>
        public static int сSize = 5;
        /// <summary>
        /// Side of one region cell in drawing units; every cell index is a coordinate divided by
        /// this value.
        /// </summary>
        public static int rSize = 40;
        /// <summary>
        /// Holds only occupied cells, one entry per cell index, found by linear search on pos and
        /// created when the first piket lands in that cell.
        /// </summary>
        public static List<psm_Region> Regs;
        public static List<psm_Claster> Clstr;
        /// <summary>
        /// Asks for two points and outlines, in colour 5, each cell that line_MD returns for the
        /// segment between them; cancelling either prompt ends the command with nothing drawn.
        /// </summary>
        [CommandMethod("PSM_LINE_CROSS")]
        public static void comm_BZ()
        {
            Point3d p0 = new Point3d(0, 0, 0);
            Point3d p1 = new Point3d(0, 0, 0);
            if (!milevo.acad_Func.get_pnt("Set pnt 1", ref p0)) return;
            if (!milevo.acad_Func.get_pnt("Set pnt 2", ref p1)) return;
            
            psm_knl.psm_Kernel.piket pk1 = new psm_knl.psm_Kernel.piket(p0.X, p0.Y);
            pk1.Add(new psm_knl.psm_Kernel.piket(p1.X, p1.Y));
            
            // line_MD reads the segment start from pk1 itself and the end from pk1.GetBase().
            List<index2d> qrdt=line_MD(pk1);
            if (qrdt == null) return;

            List<Entity> ents=new List<Entity>();
            foreach (index2d i in qrdt)
                AddPL(i, rSize, ents, 5);
            milevo.acad_Func.add_Ents(ents, false);

        }
        /// <summary>
        /// Walks the grid along a line of slope k from pStart until x passes pEnd.x, appending each
        /// cell entered. Example with rSize 40, vector 1, start (10,10), k 0.5: start cell (0,0),
        /// kx 40; at xg 40 y is 25 &lt; 40, so (1,0) is added; at xg 80 y is 45 ≥ 40, so kx becomes
        /// 80 and (1,1) is added, then xg 80 is retested, y 45 &lt; 80, and (2,1) is added.
        /// </summary>
        public static void ProcessAddRect_VectorX(psm_knl.psm_Kernel.piket pStart, psm_knl.psm_Kernel.piket pEnd, int vector, double k, List<index2d> qrdt)
        {
            var npic = psm_Regions.GetIndexXY_01(new psm_knl.psm_Kernel.piket(pStart.x, pStart.y), psm_Regions.rSize);
            int size = vector * rSize;
            // kx is the y of the top edge of the current cell row; it rises by one step each time
            // the line crosses into the row above.
            double kx = (npic.y + 1) * size;
            for (double xg = (npic.x + 1) * size; xg < pEnd.x + size; xg += size)
            {
                if( k * (xg - pStart.x) + pStart.y < kx)
                    qrdt.Add(new index2d(npic.x += vector, npic.y));
                else
                {
                    kx += size;
                    qrdt.Add(new index2d(npic.x, npic.y += vector));
                    // Undoes the loop increment so the same vertical grid line is tested again
                    // against the raised row boundary, since the line may cross several rows
                    // before reaching it.
                    xg -= size;
                }
            }

        }
        public static void ProcessAddRect_VectorY(psm_knl.psm_Kernel.piket start, int vector)
        {

        }
        /// <summary>
        /// Takes the segment from Ln to Ln.GetBase() and returns its list of cell indices.
        /// </summary>
        public static List<index2d> line_MD(psm_knl.psm_Kernel.piket Ln)
        {                                   
            List<index2d> qrdt = new List<index2d>();

            double x0 = Ln.x;            
            double y0 = Ln.y;
            double x1 = Ln.GetBase().x;
            double y1 = Ln.GetBase().y;
            double dx = (x1 - x0);
            double dy = (y1 - y0);         

            // A vertical segment has no finite slope, so null is returned and comm_BZ stops
            // without drawing.
            if (dx == 0)
            {
                return null;
            }

            // Slope of the segment, e.g. from (0,0) to (80,40) it is 0.5.
            double kf = dy / dx;

            index2d Npic = GetIndexXY_01(new psm_knl.psm_Kernel.piket(x0, y0), rSize);

            return qrdt;

        }

        /// <summary>
        /// Adds a closed square of side w whose lower-left corner is the cell index p times w, with
        /// corners in counter-clockwise order. Example: p (2,3), w 40 gives (80,120), (120,120),
        /// (120,160), (80,160).
        /// </summary>
        public static void AddPL(index2d p, int w, List<Entity> ents, int clr)
        {
            int s = w;
            
            Polyline pl = new Polyline();
            pl.AddVertexAt(0, new Point2d(p.x * s, p.y * s), 0, 0, 0);
            pl.AddVertexAt(1, new Point2d((++p.x) * s, p.y * s), 0, 0, 0);
            pl.AddVertexAt(2, new Point2d(p.x * s, (++p.y) * s), 0, 0, 0);
            pl.AddVertexAt(3, new Point2d((--p.x) * s, p.y * s), 0, 0, 0);
            pl.Closed = true;
            pl.ColorIndex = clr;
            pl.LineWeight = LineWeight.LineWeight040;
            ents.Add(pl);
        }

        /// <summary>
        /// Outlines every cluster in colour 1 at cluster scale (side rSize × сSize) and each of its
        /// cells in colour 4 at cell scale; Clstr must be assigned.
        /// </summary>
        public static void Draw_Obj()
        {
            List<Entity> ents = new List<Entity>();
            foreach (psm_Claster cl in Clstr)
            {
                AddPL(cl.pos, сSize * rSize,ents,1);
                foreach (psm_Region rg in cl.rects)
                    AddPL(rg.pos,rSize,ents,4);
            }
            milevo.acad_Func.add_Ents(ents, false);
        }

        /// <summary>
        /// Groups the cells of Regs by cluster index, creating a cluster the first time its index
        /// is met. Cells are appended without a duplicate check, so running this twice without
        /// clearing Clstr lists each cell twice.
        /// </summary>
        public static void ScanClaster()
        {
            foreach(psm_Region reg in Regs)
            {
                index2d ci=GetIndexXYClasterPnt(reg.pos);
                psm_Claster cl = Clstr.Find(x => ( x.pos.x == ci.x ) && ( x.pos.y == ci.y ) );
                if(cl==null)
                {
                    cl = new psm_Claster(ci);
                    cl.rects.Add(reg);
                    Clstr.Add(cl);
                }
                else
                {
                    cl.rects.Add(reg);
                }
            }
        }

        /// <summary>
        /// Converts a cell index to a cluster index, e.g. cell 7 gives cluster 1 and cell -3 gives
        /// cluster -1.
        /// </summary>
        public static index2d GetIndexXYClasterPnt(index2d p)
        {
            return new index2d(IndexVal(p.x, сSize), IndexVal(p.y, сSize));
        }
        /// <summary>
        /// Piket coordinates go first to a cell index, then to a cluster index.
        /// </summary>
        public static index2d GetIndexXYClasterPiket(psm_knl.psm_Kernel.piket p)
        {
            index2d nptColf = GetIndexXY(p, rSize);
            return GetIndexXYClasterPnt(nptColf);
        }

        public static index2d GetIndexXY(psm_knl.psm_Kernel.piket p, int s)
        {
                       
            return new index2d(IndexVal( (double)p.x, s), IndexVal((double) p.y, s));
        }
        /// <summary>
        /// Rounds down for both signs: v -10, s 40 gives Floor(-0.25) = -1, and v 90 gives
        /// Truncate(2.25) = 2.
        /// </summary>
        public static int IndexVal( double v,int s)
        {
            return v<0 ? (int)Math.Floor(v / s) : (int)Math.Truncate(v / s);
        }
        public static index2d GetIndexXY_01(psm_knl.psm_Kernel.piket p, int s)
        {
            
            return new index2d(IndexVal_01(p.x, s), IndexVal_01(p.y, s));
        }
        /// <summary>
        /// Rounds toward zero, so v -10, s 40 gives 0, the same cell as v 10;
        /// ProcessAddRect_VectorX starts from this index.
        /// </summary>
        public static int IndexVal_01(double v, int s)
        {
            return (int)Math.Truncate(v / s);
        }

        /// <summary>
        /// Null lists are skipped.
        /// </summary>
        public static void RegClear()
        {
            if (Clstr != null) Clstr.Clear();
            if (Regs != null) Regs.Clear();

        }

        /// <summary>
        /// With asTxt every piket is filed as a text label; otherwise only pikets flagged NeedFindH
        /// are filed. asRed chooses the Red variant of the target list in the piket's cell, which
        /// is created if absent.
        /// </summary>
        public static void ScanPikFnd(psm_knl.psm_Kernel.arrPikets piks, bool asTxt, bool asRed)
        {
            foreach (psm_knl.psm_Kernel.piket p in piks)
            {                
                
                bool t = asTxt || (!asTxt && p.NeedFindH);                

                if (t)
                {
                    index2d IndR = psm_Regions.GetIndexXY(p, psm_Regions.rSize);                    
                    psm_Region reg = psm_Regions.Regs.Find(x => ( x.pos.x == IndR.x ) && ( x.pos.y == IndR.y ));
                    if (reg == null)
                    {
                        reg = new psm_Region(IndR);
                        psm_Regions.Regs.Add(reg);
                    }
                    if (asTxt)
                    {                        
                        if(asRed) reg.objsTxtRed.Add(p);
                        else reg.objsTxt.Add(p);
                    }
                    else
                    {                        
                        if(asRed)reg.objsPikFndRed.Add(p);
                        else reg.objsPikFnd.Add(p);
                    }
                }
            }            
        }

        /// <summary>
        /// Files each piket not flagged NeedFindH into the objsPikAll list (or its Red variant) of
        /// its cell, creating the cell if absent.
        /// </summary>
        public static void ScanPikAll( psm_knl.psm_Kernel.arrPikets piks, bool AsRed)
        {
            // добавить пикеты найденные, но без пометки - проверить через флаг NeedFindH
            foreach (psm_knl.psm_Kernel.piket p in piks)
                if (!p.NeedFindH)
                {
                    psm_Region reg;
                    index2d IndR = psm_Regions.GetIndexXY(p, psm_Regions.rSize);
                    reg = psm_Regions.Regs.Find(x => x.pos.x == IndR.x && x.pos.y == IndR.y);
                    if(reg==null)
                    {
                        reg = new psm_Region(IndR);
                        psm_Regions.Regs.Add(reg);
                    }
                    if (AsRed) reg.objsPikAllRed.Add(p); else reg.objsPikAll.Add(p);
                }
            // Each region in Regs, including those this call did not touch, has one list replaced
            // by a new list ordered by piket ID.
            foreach(psm_Region reg in psm_Regions.Regs)
            {
                if(AsRed) reg.objsPikFndRed=(from n in reg.objsPikFndRed orderby n.ID select n    ).ToList();
                else reg.objsPikAll = (from n in reg.objsPikAll    orderby n.ID select n    ).ToList();
            }
        }


        /// <summary>
        /// For each piket flagged NeedFindH, takes the text labels in its cell and the eight cells
        /// around it and keeps the nearest one passing the r2 test. A match gets a colour 6 line
        /// from piket to text, stored in AcadObj, and the text's ID and H1 are copied onto the
        /// piket.
        /// </summary>
        public static void FindText(psm_knl.psm_Kernel.arrPikets piks, psm_knl.psm_Kernel.arrPikets txt, double r2, bool AsRed)
        {
            
            foreach (psm_knl.psm_Kernel.piket pik in piks)
                if (pik.NeedFindH)
                {
                    List<psm_knl.psm_Kernel.piket> ret = psm_Regions.getRegionsText(pik, AsRed);
                    psm_knl.psm_Kernel.piket min=psm_Regions.FindMinText(ret, pik, r2);
                    if(min!=null)
                    {
                        Line l = new Line(new Point3d(pik.x, pik.y, 0), new Point3d(min.x, min.y, 0));
                        l.ColorIndex = 6;
                        pik.AcadObj = l;
                        pik.IDtext1 = min.ID;
                        pik.H1 = min.H1;
                        // Only the txt collection loses the match; the text stays in the region
                        // lists that getRegionsText reads.
                        txt.Remove(min);
                    }                    
                }
        }

        /// <summary>
        /// Orders all candidates by Len2 to p and returns the first if its Len2 is strictly below
        /// r2; an empty list or a first candidate at or beyond r2 gives null.
        /// </summary>
        public static psm_knl.psm_Kernel.piket FindMinText(List<psm_knl.psm_Kernel.piket> txts, psm_knl.psm_Kernel.piket p, double r2)
        {
            List<psm_knl.psm_Kernel.piket>l=( from n in txts 
                                              orderby n.Len2(p)
                                              select n
                                              ).ToList();
            if(l.Count>0)
                if(l[0].Len2(p)<r2)
                    return l[0];
            return null;
        }
        /// <summary>
        /// Collects the text labels (Red or plain by AsRed) from the 3 × 3 block of cells around p,
        /// so a label more than one cell away is never found, whatever r2 is.
        /// </summary>
        public static List<psm_knl.psm_Kernel.piket> getRegionsText(psm_knl.psm_Kernel.piket p, bool AsRed)
        {
            index2d ind = GetIndexXY(p, rSize);
            int minX = ind.x - 1;
            int minY = ind.y - 1;
            int maxX = ind.x + 1;
            int maxY = ind.y + 1;
            
            var w=psm_Regions.Regs.FindAll(x => ( x.pos.x >= minX && x.pos.x <= maxX ) && ( x.pos.y >= minY && x.pos.y <= maxY ));
            List<psm_knl.psm_Kernel.piket> rg = new List<psm_knl.psm_Kernel.piket>();
            if (w != null)
            {
                foreach (psm_Region pr in w)
                    rg.AddRange(AsRed?pr.objsTxtRed:pr.objsTxt);
            }

            return rg;
        }
        /// <summary>
        /// Treats vTrg and its next two bases as triangle vertices, picks the clusters they fall
        /// in, and gathers plain or Red pikets from cells of those clusters that lie within one
        /// cell of a vertex; with test set it also draws the cells, clusters and triangle.
        /// </summary>
        public static List<psm_knl.psm_Kernel.piket> getRegionsPikForTrg(psm_knl.psm_Kernel.piket vTrg, bool AsRed,bool test)
        {
            psm_knl.psm_Kernel.piket[] vrt = { vTrg, vTrg.GetBase(), vTrg.GetBase().GetBase() };

            /// нужен ли расчет последних или по 3-м вершинам

            index2d IndC1 = GetIndexXYClasterPiket(vrt[0]);
            index2d IndC2 = GetIndexXYClasterPiket(vrt[1]);
            index2d IndC3 = GetIndexXYClasterPiket(vrt[2]);


            // Each flag is true when that vertex lies in a different cluster from the first
            // vertex.
            bool calc_sec = !( IndC1.x == IndC2.x && IndC1.y == IndC2.y );
            bool calc_third = !( IndC1.x == IndC3.x && IndC1.y == IndC3.y );

            List<psm_Claster> cls = new List<psm_Claster>();

            // All three vertices share one cluster, so that cluster receives the whole vertex
            // array.
            if (!(calc_sec || calc_third))
            {                
                psm_Claster clst = Clstr.Find(x => ( x.pos.x == IndC1.x && x.pos.y == IndC1.y ));
                if (clst != null)
                {
                    clst.vts = vrt;
                    cls.Add(clst);
                }
            }
            else
            {
                // Otherwise each cluster found receives only its own vertex in the matching slot
                // of vts; a cluster absent from Clstr adds nothing.
                psm_Claster c2 = Clstr.Find(x => ( x.pos.x == IndC2.x && x.pos.y == IndC2.y ));
                psm_Claster c3 = Clstr.Find(x => ( x.pos.x == IndC3.x && x.pos.y == IndC3.y ));
                if(c2!=null)
                {
                    c2.vts[1] = vrt[1];
                    cls.Add(c2);
                }

                if (c3 != null)
                {
                    c3.vts[2] = vrt[2];
                    cls.Add(c3);
                }

                if (calc_sec || calc_third)
                {
                    psm_Claster c1 = Clstr.Find(x => ( x.pos.x == IndC1.x && x.pos.y == IndC1.y ));

                    if (c1 != null)
                    {
                        c1.vts[0] = vrt[0];
                        cls.Add(c1);
                    }
                }
            }

            // A cell near more than one vertex is added once per vertex.
            List<psm_Region> regs = new List<psm_Region>();
            foreach (psm_Claster cls1 in cls)
                foreach (psm_knl.psm_Kernel.piket p in cls1.vts)
                        if (p!=null)
                        {
                            index2d indreg = GetIndexXY(p, rSize);
                            List<psm_Region> retreg =getLoc_Rgns(indreg, cls1.rects);
                            if (retreg != null)  regs.AddRange(retreg);                            
                        }

            List<psm_knl.psm_Kernel.piket> ret = new List<psm_knl.psm_Kernel.piket>();
            List<Entity> ents = new List<Entity>();
            if (regs != null)
            {
                   foreach(psm_Region rg in regs)
                    {
                        ret.AddRange(AsRed?rg.objsPikAllRed:rg.objsPikAll);
                        if (test)
                        {
                            AddPL(rg.pos, rSize, ents, 5);
                        }
                    }
            }
            // Debug output: the three cluster squares in colour 3 at cluster scale, the cells
            // gathered above, then the triangle and piket markers.
            if(test)
            {
                int sv = rSize * сSize;
                AddPL(IndC1, sv, ents, 3);
                AddPL(IndC2, sv, ents, 3);
                AddPL(IndC3, sv, ents, 3);

                milevo.acad_Func.add_Ents(ents, false);

                DrawTest(ret, vrt);
            }
            return ret;
            
        }
        /// <summary>
        /// Returns the cells from regs within one index step of regInd on both axes, an empty list
        /// if none.
        /// </summary>
        public static List<psm_Region> getLoc_Rgns(index2d regInd, List<psm_Region> regs)
        {
            int minX = regInd.x - 1;
            int minY = regInd.y - 1;
            int maxX = regInd.x + 1;
            int maxY = regInd.y + 1;
            return regs.FindAll(x => ( x.pos.x >= minX && x.pos.x <= maxX ) && ( x.pos.y >= minY && x.pos.y <= maxY ));
        }
        /// <summary>
        /// Draws the triangle v as a closed colour 30 polyline and marks each piket in ret with a
        /// 0.5-radius circle; v must hold at least three vertices.
        /// </summary>
        public static void DrawTest(List<psm_knl.psm_Kernel.piket> ret, psm_knl.psm_Kernel.piket[] v)
        {
            Polyline vP = new Polyline();
            vP.AddVertexAt(0, new Point2d(v[0].x, v[0].y), 0, 0, 0);
            vP.AddVertexAt(1, new Point2d(v[1].x, v[1].y), 0, 0, 0);
            vP.AddVertexAt(2, new Point2d(v[2].x, v[2].y), 0, 0, 0);
            vP.Closed = true;
            vP.ColorIndex = 30;
            vP.LineWeight = LineWeight.LineWeight050;
            milevo.acad_Func.add_Ent(vP);

            foreach (psm_knl.psm_Kernel.piket p in ret)
            {
                Autodesk.AutoCAD.DatabaseServices.Circle cr = new Autodesk.AutoCAD.DatabaseServices.Circle();
                cr.Radius = 0.5;
                cr.Center = new Point3d(p.x, p.y, 0);
                cr.ColorIndex = 30;
                cr.LineWeight = LineWeight.LineWeight040;
                milevo.acad_Func.add_Ent(cr);
            }
        }
    }
}
