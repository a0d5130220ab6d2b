/*
 * Computes profile positions for the pipes of a crossed network, builds AutoCAD tables of a
 * route's Pereses and its GNB protocol, draws a route's plan outline and offset contours as
 * polylines, and fills the shared psm_Vars state. The table commands take psm_Vars.ActiveTrassa
 * and build rows as tab-separated strings whose first entry is the header. They then ask for an
 * insertion point, turn the rows into a Table with CreateSmlpTable and add it through
 * acad_Func.add_Ent. app_init, run by the constructor, loads the settings, section library and
 * networks that the commands later read from psm_Vars. Smaller helpers cover a random-line
 * intersection test, a colour ramp, model-space filtering, queuing _PSM_TRS_3D_ALL and looking up
 * a dimension style.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using obmevel.psm_knl.psm_Global;
using obmevel.psm_knl.psm_User;
using static obmevel.psm_knl.psm_User.functions;
using Exception = System.Exception;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;



namespace psm_cfunc {
public partial class psm_connamds_F
{

    /// <summary>
    /// Appends to retF the centre positions of per's pipes by outer diameter DExt, and to retT the
    /// centres by Ud, in metres along the current route. Both groups are centred on per.ProfPos.x
    /// scaled down by trs.ms.x. Neighbouring centres are spaced by half of each pipe's size plus
    /// the L1 gap, with millimetre values divided by 1000 or 2000. The method only adds to the
    /// lists and never clears them.
    /// </summary>
    static public void getpositionsObj(Communic per, Trassa trs, List<double> retT, List<double> retF)
    {
        List<int> Ud = new List<int>(0);
        List<int> DExt = new List<int>(0);
        List<int> L1 = new List<int>(0);
        List<int> L2 = new List<int>(0);
        // For a project network only Ud is filled and DExt and L1 stay empty, so retF gets just
        // the single centre position and retT is spaced with zero gaps.
        if (per.IsProject)
        {
            Ud = per.Get_project_Diams_Int(false);
        }
        else
        {
            Ud = per.Get_Exist_Trubs_Int(false, 0);
            DExt = per.Get_Exist_Trubs_Int(true);
        }

        if (!per.IsProject)
        {
            L1 = per.GetTrbDistans();
            // L2 is the same list object as L1, so sumL2 always equals sumL1.
            L2 = L1;
        }
        int sumdiam = 0;
        int sumDext = 0;
        int sumL1 = 0;
        int sumL2 = 0;
        foreach (int i in Ud) sumdiam += i;
        foreach (int i in L1) sumL1 += i;//зазор между трубами
        foreach (int i in DExt) sumDext += i;
        foreach (int i in L2) sumL2 += i;

        obmevel.psm_knl.psm_Kernel.psm_point2d mscurr = trs.ms;
        //расстояние до пересекаемой трассы в масштабе
        double ur = per.ProfPos.x / mscurr.x;
        //смещение относительно середины трассы чтобы точно по центру расчитать, в метрах
        double metrL = 0;
        // Span from the first centre to the last, for example DExt [100, 200] and L1 [50]: (50 +
        // 300) / 1000 − (100 + 200) / 2000 = 0.35 − 0.15 = 0.2 m, so loc = ur − 0.1 and the second
        // centre lands at ur + 0.1. With one pipe or none the span stays 0.
        if (DExt.Count > 1) metrL = (sumL2 + sumDext) / 1000.0-(DExt[0]+DExt[DExt.Count-1])/2000.0; //в метрах
        // retF receives this first entry even when DExt is empty.
        double loc = ur- metrL/2;
        //найдем коорд первой точки на трассе текущей
        retF.Add(loc);
        //добавим расстояния до остальных точек относительно начальных координат первой
        for (int i = 1; i < DExt.Count; i++)
        {
            double l2 = 0;
            try
            {
                // When L1 has too few entries, for example when it is empty for a project network,
                // the index throws and the catch treats the gap as zero, so those pipes are placed
                // touching.
                l2 = L1[i - 1] / 1000.0;
            }
            catch (Exception ex)
            {
                l2 = 0;
            }

           double dur = DExt[i - 1] / 2000.0 + l2 + DExt[i] / 2000.0;
            dur = retF[i - 1] + dur;
            retF.Add(dur);
        }



        // With at most one outer diameter, retT is built from Ud alone, and any error in that step
        // is shown as message 1199 with both network names instead of being thrown.
        if (!(DExt.Count > 1))
        {
            try
            {
                double metr2 = 0;

                if (Ud.Count > 1) metr2 = (sumL1 + sumdiam) / 1000.0 - (Ud[0]+Ud[Ud.Count-1])/2000.0;



                //смещение относительно середины трассы чтобы точно по центру расчитать, в метрах
                double locT = ur- metr2/2;
                //найдем коорд первой точки на трассе текущей
                retT.Add(locT);
                //добавим расстояния до остальных точек относительно начальных координат первой
                for (int i = 1; i < Ud.Count; i++)
                {
                    double l2 = 0;
                    try
                    {
                        l2 = L1[i - 1] / 1000.0;
                    }
                    catch (Exception ex)
                    {
                        l2 = 0;
                    }

                    double dur = Ud[i - 1] / 2000.0 + l2 + Ud[i] / 2000.0;
                    dur = retT[i - 1] + dur;
                    retT.Add(dur);
                }

            }
            catch (Exception ex0)
            {
                System.Windows.Forms.MessageBox.Show("Ошибка 1199 " + ex0.Message
                + "\nПр. сеть: " + trs.SolutionName + "\nПерес. сеть: " + per.Name +
                "\nПроверьте вводные данные пересекаемой сети");
            }


        }
        else
        {
            // With several outer diameters and no more of them than Ud entries, retT copies the
            // DExt positions. Otherwise it is rebuilt from Ud below.
            if (DExt.Count <= Ud.Count)
                retT.AddRange(retF); //диаметр=диаметру то есть нормализована подземная труба,
            else
            {
                double metr2 = 0;

                if (Ud.Count > 1) metr2 = (sumL1 + sumdiam) / 1000.0 - (Ud[0]+Ud[Ud.Count-1])/2000.0;



                //смещение относительно середины трассы чтобы точно по центру расчитать, в метрах
                double locT = ur - metr2 / 2;
                //найдем коорд первой точки на трассе текущей
                retT.Add(locT);
                //добавим расстояния до остальных точек относительно начальных координат первой
                for (int i = 1; i < Ud.Count; i++)
                {
                    // Unlike the loops above, this reads L1[i - 1] with no fallback, so here L1
                    // needs at least Ud.Count − 1 entries or the method throws.
                    retT.Add(retT[i - 1] + Ud[i - 1] / 2000.0 + (double)L1[i - 1] / 1000 + (double)Ud[i] / 2000);
                }
            }
        }
    }

    /// <summary>
    /// Returns the model-space entities of the working database that match CLASSNAME. "BLOCK" gives
    /// block references, "HATCH" gives hatches, and any other value gives an empty list. Entities
    /// are opened for read in one transaction that is committed before returning.
    /// </summary>
    public List<Entity> get_elems(string CLASSNAME)
    {
        List<Entity> lst = new List<Entity>();
        Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
        Database db = HostApplicationServices.WorkingDatabase;
        using (Transaction trans = db.TransactionManager.StartTransaction())
        {
            // Open the Block table record for read 
            BlockTableRecord btr = (BlockTableRecord)trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead);
            foreach (ObjectId objId in btr)
            {
                // Объект текущий в трансакции
                Entity ent = (Entity)trans.GetObject(objId, OpenMode.ForRead);
                switch (CLASSNAME)
                {
                    case "BLOCK":
                        if (ent is BlockReference) lst.Add(ent as BlockReference);
                        break;
                    case "HATCH":
                        if (ent is Hatch) lst.Add(ent as Hatch);
                        break;
                }
            }
            trans.Commit();
        }
        return lst;
    }

    /// <summary>
    /// Returns count colours spread evenly along a blue, cyan, green, yellow, red ramp by stepping
    /// i through 0..1024 in steps of 1024 / (count − 1). For count 5 the step is 256, giving
    /// (0,0,255), (0,255,255), (0,255,0), (255,255,0) and (255,0,0).
    /// </summary>
    public System.Drawing.Color[] ColorLine(int count)
    {
        int sz = 1024;
        int step = sz / (count-1);

        int j = 0;
        System.Drawing.Color[] retColors = new System.Drawing.Color[count];
        try
        {
            // Integer division can leave more loop steps than colours; count 1000 gives step 1 and
            // 1025 steps. The write past the array end then throws, and the empty catch ends the
            // loop with every colour already set.
            for (int i = 0; i <= sz; i += step)
            {
                if (i >= 0 && i <= 255) retColors[j] = System.Drawing.Color.FromArgb(0, i, 255);
                if (i >= 256 && i <= 511) retColors[j] = System.Drawing.Color.FromArgb(0, 255, 511 - i);
                if (i >= 512 && i <= 767) retColors[j] = System.Drawing.Color.FromArgb(i - 512, 255, 0);
                if (i >= 768 && i <= 1024)
                {
                    // At i = 1024 lval would be −1, so it is clamped to 0 to give pure red.
                    int lval = 1024 - i - 1;
                    if (lval < 0) lval = 0;
                    retColors[j] = System.Drawing.Color.FromArgb(255, lval, 0);
                }

                j++;
            }
        }
        catch (Exception ex) { }


        return retColors;
    }
    List<ObjectId> dels = new List<ObjectId>();
    HashSet<Autodesk.AutoCAD.Geometry.Point2d> sqrs = new HashSet<Point2d>();

    string ref_files = "";

    /// <summary>
    /// Every construction runs app_init, which reloads the settings, section library and networks
    /// held in psm_Vars.
    /// </summary>
    public psm_connamds_F()
    {
        app_init();
    }





    /// <summary>
    /// Test command that, after a polyline is picked, creates 10000 segments with random integer
    /// endpoints in 0..999 and reports how many of them Intersect finds crossing the polyline. All
    /// segments, plus any entities Intersect put into cirs, are then added to the drawing.
    /// </summary>
    [CommandMethod("PSM_TEST_CROSS")]
    public void acad_test_crossing()
    {

        System.Random r = new Random();
        int cnt = 10000;
        Entity ent = null;
        bool res = false;
        milevo.acad_Func.get_ent("Select obj", out res, out ent);
        if (!res) return;
        if (!(ent is Polyline)) return;

        List<Entity> lst = new List<Entity>();

        int mn = 1000;

        for (int i = 0; i < cnt; i++)
        {
            double x1 = (double)r.Next(mn);
            double y1 = (double)r.Next(mn);

            double x2 = (double)r.Next(mn);
            double y2 = (double)r.Next(mn);

            Autodesk.AutoCAD.Geometry.Point3d pt1 = new Point3d(x1, y1, 0);
            Autodesk.AutoCAD.Geometry.Point3d pt2 = new Point3d(x2, y2, 0);

            Autodesk.AutoCAD.DatabaseServices.Line lin = new Line(pt1, pt2);
            lst.Add(lin);
        }

        System.Collections.Generic.List<Entity> cirs = new List<Entity>();
        List<Entity> cros = lst.FindAll(x => Intersect(ent, x, cirs));
        MessageBox.Show("cros.Count = " + cros.Count);
        lst.AddRange(cirs);
        milevo.acad_Func.add_Ents(lst, false);
        return;



    }

    /// <summary>
    /// BtnVal and LefVal truncate and subtract one for negative values, so −2.5 gives −3 and −2.0
    /// also gives −3, while positive values just truncate, so 2.7 gives 2. TopVal and RghVal are
    /// plain ceilings: 2.1 gives 3 and −2.5 gives −2.
    /// </summary>
    public static int BtnVal(double x)
    {
        return x < 0 ? (int)Math.Truncate(x) - 1 : (int)Math.Truncate(x);
    }

    public static int TopVal(double y)
    {
        return (int)Math.Ceiling(y);
    }

    public static int RghVal(double x)
    {
        return (int)Math.Ceiling(x);
    }

    public static int LefVal(double y)
    {
        return y < 0 ? (int)Math.Truncate(y) - 1 : (int)Math.Truncate(y);
    }


    /// <summary>
    /// Queues the _PSM_TRS_3D_ALL command on the active document, with the trailing space acting as
    /// Enter, and does nothing when no document is open.
    /// </summary>
    public static void PSM_COMM_3D()
    {

        Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
        if (doc == null)
            return;
        doc.SendStringToExecute("_PSM_TRS_3D_ALL ", true, false, false);
    }

    /// <summary>
    /// Draws two closed contours of the picked polyline, which needs at least three vertices, from
    /// KameraKontur with offsets 1 and 0.8. It then draws the two outlines that KameraKonturStena
    /// builds from that pair of point lists.
    /// </summary>
    [CommandMethod("PSM_OFFSET")]
    public static void OFF_SET()
    {
        bool res;
        Entity ent;
        milevo.acad_Func.get_ent("get polyline", out res, out ent);

        if (!res) return;

        Polyline ppp = ent as Polyline;

        if (ppp == null || ppp.NumberOfVertices < 3) return;

        double[] s_off = new double[2] { 1, 0.80 };

        var lst = new List<Point2d>();
        var lst2 = new List<Point2d>();

        // The j = 0 points go to lst and the j = 1 points go to lst2, and the two lists are passed
        // to KameraKonturStena in that order.
        for (int j = 0; j < s_off.Length; j++)
        {
            List<Point2d> ls = milevo.acad_Func.KameraKontur(ppp, 1, true, s_off[j], s_off[j], true);
            Polyline pol = new Polyline();
            int k = 0;
            foreach (Point2d pnt in ls)
            {
                pol.AddVertexAt(k++, pnt, 0, 0, 0);
            }
            if (j == 0)
                lst.AddRange(ls);
            else
                lst2.AddRange(ls);
            pol.Closed = true;
            pol.ColorIndex = 6;
            pol.LineWeight = LineWeight.LineWeight035;
            milevo.acad_Func.add_Ent(pol);
        }

        // pts needs at least two lists, because only pts[0] and pts[1] are drawn.
        var pts = milevo.acad_Func.KameraKonturStena(lst, lst2);
        milevo.acad_Func.add_Ent(CreatePolyFromListPnts(pts[0]));
        milevo.acad_Func.add_Ent(CreatePolyFromListPnts(pts[1]));
    }

    /// <summary>
    /// Builds a closed polyline through pnts in list order, with colour index 6 and a 0.35 mm
    /// lineweight, without adding it to the drawing. An empty list gives a polyline with no
    /// vertices.
    /// </summary>
    public static Autodesk.AutoCAD.DatabaseServices.Polyline CreatePolyFromListPnts(List<Point2d> pnts)
    {
        Polyline pol = new Polyline();
        int k = 0;
        foreach (Point2d pnt in pnts)
        {
            pol.AddVertexAt(k++, pnt, 0, 0, 0);
        }

        pol.Closed = true;
        pol.ColorIndex = 6;
        pol.LineWeight = LineWeight.LineWeight035;

        return pol;
    }

    [CommandMethod("PSM_PIKET_OPTN")]
    public static void COMM_PIK_OPT()
    {
        psm_cfunc.FrmOptionalPiket fop = new psm_cfunc.FrmOptionalPiket();
        fop.ShowDialog();

    }
    /// <summary>
    /// Draws the plan outline of the active route as one closed polyline. The outline goes along
    /// the right sides of the pipes in Trubs order, then back along the left sides from the last
    /// pipe through GetPrevTrb(1).
    /// </summary>
    [CommandMethod("PSM_TRS_CONTUR")]
    public static void COMM_CONTUR()
    {
        if (psm_Vars.ActiveTrassa == null) return;
        piket vertex = null;
        // Each pipe's side lines: the sides of its plan region (corners start-left, start-right, end-right, end-left).
        foreach (Communic c in psm_Vars.ActiveTrassa.Trubs)
        {
            // A pipe without a plan region keeps the PlanSegment values it already had.
            piket g = c.GetPlanRegion(null, 0);
            if (g == null) continue;
            // PlanSegment_R runs from the start-right corner to the end-right corner, and
            // PlanSegment_L runs from start-left to end-left.
            c.AXE.PlanSegment_R = g.@base.Copy(true); c.AXE.PlanSegment_R.Add(g.@base.@base);
            c.AXE.PlanSegment_L = g.Copy(true); c.AXE.PlanSegment_L.Add(g.@base.@base.@base);
        }
        try
        {

            foreach (Communic c in psm_Vars.ActiveTrassa.Trubs)
            {
                piket buf = c.AXE.PlanSegment_R;
                if (vertex == null)
                {
                    // vertex is the first pipe's PlanSegment_R object itself, not a copy, so the
                    // Add calls below act on that object.
                    vertex = buf;
                    vertex.Add(buf.@base);
                }
                else
                {
                    vertex.Add(buf);
                    vertex.Add(buf.@base);
                }
            }


        }
        catch (Exception ex)
        {
            // An error, such as a null PlanSegment_R, stops this loop and shows a message prefixed
            // "1", but the left-side pass still runs.
            MessageBox.Show("1 " + ex.Message);
        }

        try
        {
            Communic c = psm_Vars.ActiveTrassa.Trubs[psm_Vars.ActiveTrassa.Trubs.Count - 1];
            piket buf = c.AXE.PlanSegment_L;
            // Each left segment is added end point first, so the outline runs back toward the
            // start of the route.
            vertex.Add(buf.@base);
            vertex.Add(buf);

            for (Communic trub = c.GetPrevTrb(1); trub != null; trub = trub.GetPrevTrb(1))
            {
                buf = trub.AXE.PlanSegment_L;
                vertex.Add(buf.@base);
                vertex.Add(buf);
            }

        }
        catch (Exception ex)
        {
            MessageBox.Show("2 " + ex.Message);
        }
        // With no pipes, Trubs[Count − 1] throws above (message "2") and vertex stays null, so
        // nothing is drawn.
        if (vertex == null) return;

        Autodesk.AutoCAD.DatabaseServices.Polyline acPoly = CreatePoly(vertex);
        milevo.acad_Func.add_Ent(acPoly);

    }
    public static Autodesk.AutoCAD.DatabaseServices.Polyline CreatePoly(piket vertex, double lev = 0.0, bool closed = true)
    {
        Autodesk.AutoCAD.DatabaseServices.Polyline pol = new Autodesk.AutoCAD.DatabaseServices.Polyline();
        // Each later vertex is inserted at index 0, so the polyline gets the piket chain in
        // reverse order, with the head vertex last. MoveNext yields the head first and stops on the final point.
        while (vertex.MoveNext())
            pol.AddVertexAt(0, new Autodesk.AutoCAD.Geometry.Point2d(vertex.Current.x, vertex.Current.y), 0, 0, 0);
        // The loop ends without adding the point left in Current, so that point is added here and
        // becomes vertex 0.
        pol.AddVertexAt(0, new Autodesk.AutoCAD.Geometry.Point2d(vertex.Current.x, vertex.Current.y), 0, 0, 0);

        pol.Closed = closed;
        return pol;
    }

    /// <summary>
    /// Recalculates the active route's crossings with CALC_PROJECT_PERES, then builds their table
    /// and adds it at a picked point. Any exception is swallowed without a message.
    /// </summary>
    [CommandMethod("PSM_TAB_PERES")]
    public static void COMM_CreateTabl_Pereses()
    {
        try
        {

            if (psm_Vars.ActiveTrassa == null)
            {
                System.Windows.Forms.MessageBox.Show("Трасса на выбрана в списке проектных решений");
                return;
            }

            psm_Vars.ActiveTrassa.CALC_PROJECT_PERES();
            var tbl = CreateTabl_Pereses(psm_Vars.ActiveTrassa);
            if (tbl != null)
                milevo.acad_Func.add_Ent(tbl);
        }
        catch
        {
        }
    }

    /// <summary>
    /// Builds a table from ready tab-separated rows, the first being the header, at a point the
    /// user picks. An empty list shows error 808 instead.
    /// </summary>
    public static void COMM_CreateTabl_Pereses(List<string> recs)
    {
        if (recs.Count == 0)
        {
            MessageBox.Show("Ошибка 808. Нет данных для вставки таблицы.");
            return;
        }
        Autodesk.AutoCAD.Geometry.Point3d startP = new Autodesk.AutoCAD.Geometry.Point3d();


        if (!milevo.acad_Func.get_pnt("точку вставки таблицы", ref startP)) return;

        var tbl = CreateSmlpTable(recs, new piket(startP.X, startP.Y));
        if (tbl != null)
            milevo.acad_Func.add_Ent(tbl);
    }

    /// <summary>
    /// Adds the active route's GNB protocol table at a picked point, and does nothing when there is
    /// no active route or the prompt is cancelled.
    /// </summary>
    [CommandMethod("PSM_GNB_PROTOKOL")]
    public static void Add_tabl_GNB_Protokol()
    {
        if (psm_Vars.ActiveTrassa == null) return;
        Autodesk.AutoCAD.Geometry.Point3d startP = new Autodesk.AutoCAD.Geometry.Point3d();
        if (!milevo.acad_Func.get_pnt("точку вставки таблицы", ref startP)) return;


        var tbl = CreateTable_GNB_Protokol(psm_Vars.ActiveTrassa, new piket(startP.X, startP.Y));
        if (tbl != null)
            milevo.acad_Func.add_Ent(tbl);
    }



    /// <summary>
    /// Makes one row for each consecutive pair of ControlSPnt points, holding the pair's slope and,
    /// at the current length, the depth of the line below the ground piket. Rows are numbered by
    /// cnt, and the length column is cnt × DXplot, not the measured length.
    /// </summary>
    public static Table CreateTable_GNB_Protokol(Trassa trs, piket pos)
    {
        List<string> recs = new List<string>();
        recs.Add("№№ п/п\tДлина пилотной скважины, м\tУгол наклона буровой головки, %\tГлубина нахождения буровой головки, см\tПримечание (фискирование ориентиров по профилю бурения)");
        int cnt = 1;
        double DXplot = 3;
        // Ground pikets are found by length times the horizontal scale trs.ms.x, the scale the
        // ground profile is kept in, while curr_len_t itself is kept unscaled.
        double scrr = trs.ms.x;
        double curr_len_t = trs.DXgnb1;
        for (int i = 0; i < trs.ControlSPnt.Count - 1; i++)
        {
            obmevel.psm_knl.psm_Kernel.piket p = trs.ControlSPnt[i];
            obmevel.psm_knl.psm_Kernel.piket p2 = trs.ControlSPnt[i + 1];
            double lent = p2.x - p.x;
            // Slope as rise over run: p (0, 10) to p2 (3, 9.85) gives −0.05, which is printed as
            // "-5%".
            double angle = (p2.y - p.y) / lent;
            piket line = MakeLineH(p, p2);
            line = line.pGetCurrentH(curr_len_t);
            if (line != null)
            {

                // A pair with no point on the line or no ground piket at this length gives no row,
                // but cnt and curr_len_t still advance, so row numbers can skip.
                piket cur_bez = trs.GetBlkZemPiket(curr_len_t * scrr);
                if (cur_bez != null)
                {

                    string blk = "";


                    double depth = Math.Round(((cur_bez.H1.H - line.H1.H) * 100), 0);
                    recs.Add(cnt.ToString() + "\t"
                        + (cnt * DXplot).ToString() + "\t"
                        + Math.Round(angle * 100, 1).ToString() + "%"
                        + "\t"
                        + depth.ToString()  // в см.
                        + "\t"
                        + blk);
                }


            }
            curr_len_t += lent;
            cnt++;
        }

        Table tb = CreateSmlpTable(recs, pos);
        return tb;
    }

    //create common tabl
    public static Table CreateSmlpTable(List<string> recs, piket pStart)
    {
        // Turns tab-separated rows into a Table with the header and title rows suppressed, so
        // recs[0] becomes an ordinary first row. recs must be non-empty, and its first row sets
        // the column count.
        Table table = new Table();
        table.SetDatabaseDefaults();
        table.IsHeaderSuppressed = true;
        table.IsTitleSuppressed = true;
        table.ColorIndex = 7;

        Autodesk.AutoCAD.Colors.Color cl = Autodesk.AutoCAD.Colors.Color.FromColorIndex(
                                Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 7);
        int colCnt = recs[0].Split('\t').Length;

        table.SetSize(recs.Count, colCnt);

        string[] ss = recs[0].Split('\t');
        //set max width
        List<double> ws = new List<double>();
        for (int i = 0; i <= ss.Length - 1; i++)
            ws.Add(7.4);

        // Column widths start at 7.4 and grow to twice the longest text plus 6 found in any row
        // after the first, so a 4-character value gives 14. Text in the first row never widens a
        // column.
        for (int i = 1; i <= recs.Count - 1; i++)
        {
            string[] vals = recs[i].Split('\t');
            for (int j = 0; j <= ws.Count - 1; j++)
            {
                try
                {
                    ws[j] = Math.Max(ws[j], Convert.ToDouble(vals[j].Length * 2) + 6);
                }
                catch { }
            }
        }

        for (int j = 0; j <= recs.Count - 1; j++)
        {
            string[] vals = recs[j].Split('\t');

            // Fields beyond the first row's column count make ws[i] throw, and the empty catch
            // skips them.
            for (int i = 0; i <= vals.Length - 1; i++)
            {
                try
                {
                    SetWithCol(table, i, ws[i]);
                    SetValsCell(ref table, j, i, vals[i].Trim(), cl, 0, 2.5);

                }
                catch
                {
                }
            }
        }


        table.Position = new Point3d(pStart.x, pStart.y, 0);
        return table;

    }

    /// <summary>
    /// Adds a content entry to the cell, sets its text, colour, rotation and height, and then
    /// centres the cell.
    /// </summary>
    public static void SetValsCell(ref Autodesk.AutoCAD.DatabaseServices.Table t, int r, int c, string txt, Autodesk.AutoCAD.Colors.Color color, double ang, double htxt)
    {
        t.Cells[r, c].Contents.Add();
        t.Cells[r, c].Contents[0].TextString = txt;
        t.Cells[r, c].Contents[0].ContentColor = color;
        t.Cells[r, c].Contents[0].Rotation = ang;
        t.Cells[r, c].Contents[0].TextHeight = htxt;
        t.Cells[r, c].Alignment = Autodesk.AutoCAD.DatabaseServices.CellAlignment.MiddleCenter;
    }
    public static void SetWithCol(Autodesk.AutoCAD.DatabaseServices.Table t, int c, double w)
    {
        t.Columns[c].Width = w;
    }



    /// <summary>
    /// Appends one row for each Pereses entry of trs, sorted by ProfPos.x, both to rec and to the
    /// text s with CRLF line ends. The header is written only while s is empty, so several routes
    /// can share one rec and s under a single header. Each entry's Name and Specif are changed
    /// along the way.
    /// </summary>
    public static void CreateTabl_Pereses_buffer(Trassa trs, ref List<string> rec, ref string s)
    {
        if (trs.Pereses == null) return;

        if (trs.Pereses.Count == 0) return;


        if (s == "")
        {
            s = "№\tПикет\tсеть\tсечение\tотметка";
            rec.Add(s);
                        s= s+"\r\n";
        }

        List<Communic> comms = new List<Communic>();
        foreach (Communic c in trs.Pereses)
            comms.Add(c);
        comms = comms.OrderBy(x => x.ProfPos.x).ToList();

        foreach (Communic per in comms)
        {

            //handle piket
            string pik = functions.get_StandartPikNum_ByLen(trs, "", per.ProfPos.x / trs.ms.x + trs.dobavkaLEN, false, 0, false);
            // A piket string with carets keeps the parts before the first and after the second, so
            // "a^b^c" becomes "ac". With only one caret, sp[2] throws and the string is left as it
            // is.
            if (pik.IndexOf("^") != -1)
            {
                try
                {
                    string[] sp = pik.Split(new char[] { '^' });
                    pik = "" + sp[0] + sp[2];
                }
                catch { }
            }

            //handle text rule
            string lev = per.ProfPos.H1.type;

            string if1 = trs.INDEX_PIK;
            if (per.IsProject)
            {
                // Project entries get the suffix "лот.", or "о.тр." when their route IsNapor.
                // Specif and Name are recomputed on every call, so repeated calls do not stack the
                // "Пр." prefix.
                lev = "лот."; if (per.IsProject && per.MyTrassa.IsNapor()) lev = "о.тр.";
                if (per.MyTrassa.TypeComm == "Теплосеть")
                    per.Specif = per.ProjectSpecif();
                else
                    per.Specif = per.ShowDiam();
                per.Name = per.Select_Name_For_Proj_Peres();
                per.Name = "Пр." + per.Name;
            }
            else
            {
                string status = per.StatusPresent();
                // The status prefix is added only when it is missing, so repeated calls keep a
                // single prefix, and a null Name becomes just the status.
                if (per.Name == null || !per.Name.StartsWith(status))
                    per.Name = status + per.Name;
            }
            string tbl = if1
                + "\t" + pik
                + "\t" + per.Name + "\t"
                + per.Specif
                + "\t" + per.ProfPos.H1.FH(false, "#.00") +
                lev;
            s = s + tbl + "\r\n";
            rec.Add(tbl);

        }


    }

    /// <summary>
    /// Returns null when trs yields no crossing rows (only the header or nothing) or when the point
    /// prompt is cancelled.
    /// </summary>
    public static Table CreateTabl_Pereses(Trassa trs)
    {

        List<string> recs = new List<string>();
        string s = "";

        CreateTabl_Pereses_buffer(trs, ref recs, ref s);
        if (recs.Count <= 1) return null;

        Autodesk.AutoCAD.Geometry.Point3d startP = new Autodesk.AutoCAD.Geometry.Point3d();
        if (!milevo.acad_Func.get_pnt("точку вставки таблицы", ref startP)) return null;

        return CreateSmlpTable(recs, new piket(startP.X, startP.Y));
    }

    /// <summary>
    /// Fills psm_Vars with the stamps, the main settings (loaded only when not yet set) and the
    /// other users' settings with the main one inserted at index 0. It then loads the section
    /// library and the networks of the active document. Errors while loading settings are ignored.
    /// </summary>
    public static void app_init()
    {
        psm_Vars.oSHT = psm_function_system.sys_load_oShtamps();
        try
        {
            if (psm_Vars.psmSettings == null) psm_Vars.psmSettings = psm_function_system.sys_Load_Settings("1");
            psm_Vars.psmSettingsUsers = psm_function_system.sys_Load_Settings_Other();
            psm_Vars.psmSettingsUsers.Insert(0, psm_Vars.psmSettings);
        }
        catch { }
        // The project's section library, kept by Libs.SaveLocalDisk in its file.
        psm_Vars.psm_lib = psm_function_system.sys_Lib_Load(psm_Vars.psm_lib.FileName);
        dwg_loader.acadnet_load_comms(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument);
    }



    /// <summary>
    /// Finds a dimension style by name, comparing through ToUpper so that case is ignored, and
    /// returns its id, or ObjectId.Null when no style matches.
    /// </summary>
    public static ObjectId acadnet_Block_GetdimStyleByName_fromDatabase(string StName, ref Database db)
    {
        ObjectId result = new ObjectId();
        using (Transaction acTrans = db.TransactionManager.StartTransaction())
        {
            DimStyleTable acBlkTbl;
            acBlkTbl = acTrans.GetObject(db.DimStyleTableId, OpenMode.ForRead) as DimStyleTable;

            foreach (ObjectId BlkTblRecId in acBlkTbl)
            {
                DimStyleTableRecord BlkTblRec;
                BlkTblRec = acTrans.GetObject(BlkTblRecId,
                                                 OpenMode.ForRead, false, false) as DimStyleTableRecord;
                if (BlkTblRec.Name.ToUpper() == StName.ToUpper())
                {
                    result = BlkTblRecId;
                    break;
                }
            }
            acTrans.Commit();
        }
        return result;
    }
}
}
