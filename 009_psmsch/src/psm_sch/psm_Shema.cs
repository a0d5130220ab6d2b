/*
 * Builds a pipe network from drawing polylines and sizes it in flow order. Load asks for one
 * polyline and takes every entity of that type on its layer, turning each segment into a Potok. It
 * samples ground levels at both ends from two triangle surfaces and merges end points within 0.4
 * into shared nodes. Calc then links sections to nodes and calculates sections outward from nodes
 * without inflow, and each later round takes nodes whose inputs are done and whose outputs are
 * not. AddImageNodes and AddImageEdges draw node labels and flow arrows into the active document.
 */
using obmevel.psm_knl;
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using psm_cfunc;
using System.Runtime.CompilerServices;
using obmevel.psm_knl.psm_Global;
using obmevel.psm_knl.psm_Kernel;
using milevo;
using System.Drawing;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;

namespace psm_sch
{

    public class psm_Shema
    {

        public List<Potok> pts = new List<Potok>();
        public List<Node> nds = new List<Node>();



        public psm_Shema()
        {

        }

 
        /// <summary>
        /// Appends to each node the sections ending at it (Input) and starting at it (Output),
        /// through Potok.IsInput and IsOutput.
        /// </summary>
        public void SetLinks()
        {
            for (int i = 0; i < nds.Count; i++)
            {
                nds[i].Input.AddRange(
                    pts.FindAll(x => x.IsInput(nds[i])));
                nds[i].Output .AddRange(
                   pts.FindAll(x => x.IsOutput(nds[i])));
            }
        }


        public void Calc()
        {
            SetLinks();
            // Starts from nodes with no inflow; their outgoing sections are head sections with no
            // upstream data.
            List<Node> sorteds = nds.FindAll(x => x.Input.Count == 0);

            while (sorteds.Count > 0)
            {
                foreach (Node n in sorteds)
                {
                    foreach (Potok p in n.Output)
                    {
                        p.Calc();
                    }

                }

                // Next round uses nodes where Node.isCalcInputs holds and isCalcOuts does not; the
                // loop stops when this list is empty.
                sorteds = SelectCalcNodes();

            }


        }

        public List<Node> SelectCalcNodes()
        {
            return nds.FindAll(x => x.isCalcInputs() && !x.isCalcOuts());
        }


        public void Load()
        {
            List<Entity> ents = GET_ENTS();

            if (ents == null) return;

            foreach (Entity en in ents)
            {
                Polyline pl = en as Polyline;
                // One section per polyline segment, so n vertices give n − 1 sections.
                for (int i = 0, cnt = pl.NumberOfVertices - 1; i < cnt; i++)
                {
                    point2d start = new point2d(pl.GetPoint2dAt(i).X, pl.GetPoint2dAt(i).Y);
                    point2d end = new point2d(pl.GetPoint2dAt(i + 1).X, pl.GetPoint2dAt(i + 1).Y);

                    piket p = new piket(start.x, start.y);
                    p.Add(new piket(end.x, end.y));
                    Communic trb = new Communic(p);
                    // Default wall and diameter, used until sizing overwrites them.
                    trb.sw = 12.3;
                    trb.Dia_project = 225;

                    // Drawing handle of the source polyline, shared by all of its segments.
                    trb.AXE.ID = en.Handle.ToString();

                    Potok pot = new Potok(trb);
                    // With false, CalcZem samples psm_Vars.Treangles and the result feeds ExZem;
                    // with true, it samples RedTreangles and the result feeds PrZem.
                    piket zemRed = CalcZem(trb, false);
                    piket zemExtra = CalcZem(trb, true);


                    Node n1 = new Node(start);
                    Node n2 = new Node(end);

                    SetZemToNode(zemRed, ref n1, ref n2, false);
                    SetZemToNode(zemExtra, ref n1, ref n2, true);





                    // New nodes are replaced by existing ones within tolerance, so their sampled
                    // ground levels survive only at new positions.
                    addPot(pot, n1, n2);
                }

            }

        }

        public static void SetZemToNode(piket zem, ref Node n1, ref Node n2, bool asRed)
        {


            // -10 marks a missing ground level, the same default CalcZem uses.
            double noZemel = -10;

            if (asRed)
            {
                n1.PrZem = noZemel;
                n2.PrZem = noZemel;
            }
            else
            {
                n1.ExZem = noZemel;
                n2.ExZem = noZemel;
            }

            // The start point of zem sets n1, and its base sets n2.
            if (zem != null)
            {
                if (zem.H1 != null)
                {
                    if (asRed)
                        n1.PrZem = zem.H1.H;
                    else
                        n1.ExZem = zem.H1.H;
                }

                if (zem.GetBase() != null)
                    if (zem.GetBase().H1 != null)
                    {
                        if (asRed)
                            n2.PrZem = zem.GetBase().H1.H;
                        else
                            n2.ExZem = zem.GetBase().H1.H;
                    }

            }
        }

        /// <summary>
        /// Each piket and its base act as opposite rectangle corners, with the size taken as base
        /// minus start on each axis.
        /// </summary>
        public static bool IntersectRect(piket R1, piket R2)
        {
            System.Drawing.RectangleF RFF1 = new System.Drawing.RectangleF(
                new PointF((float)R1.x, (float)R1.y),
                new SizeF((float)(R1.GetBase().x - R1.x),
                      (float)(R1.GetBase().y - R1.y)));

            RectangleF RFF2 = new RectangleF(new PointF((float)R2.x, (float)R2.y),
                new SizeF((float)(R2.GetBase().x - R2.x),
           (float)(R2.GetBase().y - R2.y)));


            return RFF1.IntersectsWith(RFF2);
        }


        public static List<piket> SelectTrgInComm(Communic trb, bool AsRed)
        {
            object tdx = AsRed ? psm_Vars.RedTreangles : psm_Vars.Treangles;
            // Returns null when the chosen surface is not set; otherwise keeps only triangles
            // whose bounding box overlaps the section's.
            return tdx == null ? null : (tdx as arrPikets).FindAll(x => IntersectRect(x.ClientRect(1), trb.AXE.ClientRect(1)));
            //треугольники попадающие в площадь трубопровода trb

        }

        public static piket CalcZem(Communic trb, bool AsRed)
        {

            List <piket> DT = SelectTrgInComm(trb, AsRed);

            piket np1, np2, nAXE, intersectTreangle;

            nAXE = trb.AXE;

            np1 = new piket(nAXE.x, nAXE.y);
            np2 = new piket(nAXE.GetBase().x, nAXE.GetBase().y);

            // Both ends keep -10 when no triangle contains them.
            np1.H1 = new descrH(-10, "не определен");
            np2.H1 = new descrH(-10, "не определен");


            if (DT != null)
            {
                intersectTreangle = DT.Find(x => (x as piket).InTreang(np1));
                // The point is replaced by one whose height comes from the containing triangle via
                // tGeth.
                if (intersectTreangle != null) np1 = (intersectTreangle as piket).tGeth(np1);

                intersectTreangle = DT.Find(x => (x as piket).InTreang(np2));
                if (intersectTreangle != null) np2 = (intersectTreangle as piket).tGeth(np2);
            }



            piket p1 = np1;
            // The end point becomes the base of the start point, and its height is copied over
            // explicitly.
            p1.Add(np2);
            p1.GetBase().H1 = np2.H1;


            return p1;




        }


        public static List<Entity> GET_ENTS()
        {
            bool HasPrevSelection = false;
            Entity prims = null;
            acad_Func.get_ent("укажите полилинию", out HasPrevSelection, out prims);

            // Returns null when nothing was picked or the pick is not a lightweight polyline; Load
            // depends on every returned entity being a Polyline.
            if (!HasPrevSelection) return null;
            List<Entity> rEnts = new List<Entity>();
            if (prims.GetRXClass().DxfName.ToUpper () != "LWPOLYLINE")
                return null;
            // Collects all entities with the same type and layer as the picked one, so one pick
            // selects the whole layer.
            acad_Func.get_Ents_criteria_type_layer(prims.GetRXClass().DxfName, prims.Layer, ref rEnts);
            return rEnts;
        }



        public void addPot(Potok pot, Node n1, Node n2)
        {

            // CanAddNode never returns -1, so both ends always end up pointing at a node in nds.
            int isN1 = CanAddNode(pot, n1);
            int isN2 = CanAddNode(pot, n2);
            if (isN1 != (-1)) pot.n1 = nds[isN1];
            if (isN2 != (-1)) pot.n2 = nds[isN2];

            pts.Add(pot);

        }

        public int CanAddNode(Potok pot, Node n)
        {
            // The first node within tolerance wins; otherwise the new node is appended and its
            // index returned.
            int isAdd = nds.FindIndex(x => EqualPnt2d(x, n));
            if (isAdd != (-1)) return isAdd;
            else
            {

                nds.Add(n);

                return nds.Count - 1;
            }

        }

        public bool EqualPnt2d(Node n1, Node n2)
        {

            // Compares squared distances to avoid a square root: 0.4² = 0.16, so offsets of 0.3
            // and 0.3 give 0.18 and count as different points.
            double MaxD = 0.4 * 0.4;

            double len = (n1.pos.x - n2.pos.x) * (n1.pos.x - n2.pos.x) +
                (n1.pos.y - n2.pos.y) * (n1.pos.y - n2.pos.y);

            return len <= MaxD;


        }

        public const double dopusk = 0.4;



        public void AddImageNodes(double r)
        {
            foreach (Node n in nds)
            {
                string znach;
                n.nodeGetDH(n, out znach);
                // The label shows design and existing ground to two decimals, followed by text
                // from dataConnt, dataQ and dataV_I.
                string _txt = "пл." + string.Format("{0:##0.00}", Math.Round(n.PrZem, 2)) +
                    ", сущ." + string.Format("{0:##0.00}", Math.Round(n.ExZem, 2)) + "\r\n"
                    + n.dataConnt() + n.dataQ()  + n.dataV_I() ;

                Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                Database db = doc.Database;
                MLeader mL=null ;
                // The leader points at the node, with its text offset by 5 units in x and y.
                acad_Func.acadnet_add_MLeader(_txt, new Point3d( n.pos.x, n.pos.y,0), new Point3d(n.pos.x + 5, n.pos.y + 5, 0), ref mL, db );
                acad_Func.add_Ent(mL);

            }
        }


        public void AddImageEdges()
        {
            foreach (Potok p in pts)
            {
                Polyline pl = new Polyline();
                double l = 10;


                double len_tr = 3;

                // Builds a 10-unit arrow along x: 7 units at width 0.04, then a head tapering from
                // 0.6 to 0.001 over the last 3.
                pl.AddVertexAt(0, new Point2d(0, 0), 0, 0.04, 0.04);
                pl.AddVertexAt(1, new Point2d(l - len_tr, 0), 0, 0.04, 0.04);
                pl.AddVertexAt(2, new Point2d(l - len_tr, 0), 0, 0.6, 0.001);
                pl.AddVertexAt(3, new Point2d(l, 0), 0, 0.001, 0.001);


                Point3d cen = acad_Func.get_ent_center(pl);
                piket p4 = p.Center();

                // The arrow is rotated by the start-to-end direction, in degrees, about its own
                // center, then moved so that center sits at the section midpoint.
                double a = Math.Atan2(p.end.y - p.start.y, p.end.x - p.start.x);
                Entity ent = pl;
                psm_console.acadnet_Primitive_Rotate_ByRefEnt(ref ent, 180 * a / Math.PI, new piket(cen.X, cen.Y));

                Point3d mm = new Point3d(p4.x - cen.X, p4.y - cen.Y, 0); ;

                psm_console.Move(ent, mm);


                acad_Func.add_Ent(pl);

                // ACI colour 1 gives the arrow a red hatch fill.
                Autodesk.AutoCAD.Colors.Color c = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, 1);

                Hatch h = psm_console.acadnet_add_hatch_forent(pl, c);
                acad_Func.add_Ent(h);
            }

        }



    }
}
