using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using psm_ifc;
using Xunit;
using psm_Global = obmevel.psm_knl.psm_Global;

namespace cs_tests
{
    // 008 psm_ifc: the command PSM_TEST_IFC exports a small model, built through the kernel's
    // classes and drawn into the drawing, to one IFC file, read back here as text.
    [Collection("drawing")]
    public class Ifc008ExportTests
    {
        static string ifc;
        static string Ifc { get { return ifc ?? (ifc = Ifc008Model.Export()); } }

        static int Count(string entity) { return Regex.Matches(Ifc, "^#\\d+=" + entity + "\\(", RegexOptions.Multiline).Count; }
        static List<string> Lines(string entity) { return Regex.Matches(Ifc, "^#\\d+=" + entity + "\\(.*$", RegexOptions.Multiline).Cast<Match>().Select(m => m.Value).ToList(); }
        static string Id(string line) { return line.Substring(0, line.IndexOf('=')); }
        static string Line(string id) { return Line(Ifc, id); }
        static string Line(string ifc, string id) { return Regex.Match(ifc, "^" + id + "=(.*)$", RegexOptions.Multiline).Groups[1].Value; }
        static List<string> Refs(string id) { return Refs(Ifc, id); }
        static List<string> Refs(string ifc, string id) { return Regex.Matches(Line(ifc, id), "#\\d+").Cast<Match>().Select(m => m.Value).ToList(); }
        static double[] Numbers(string id) { return Regex.Matches(Line(id), "-?\\d+\\.?\\d*(E-?\\d+)?").Cast<Match>().Select(m => Math.Round(double.Parse(m.Value, System.Globalization.CultureInfo.InvariantCulture), 9)).ToArray(); }
        // an element's placement and body: ...,#placement,#shape,$,$); the shape's one representation
        // holds the solid, which is swept from the profile
        static string[] PlacementAndBody(string element) { Match m = Regex.Match(element, "(#\\d+),(#\\d+),\\$,\\$\\);$"); return new[] { m.Groups[1].Value, m.Groups[2].Value }; }
        static string Profile(string element) { return Refs(Refs(Refs(PlacementAndBody(element)[1]).Last()).Last())[0]; }

        [Fact]
        public void One_file_with_a_site_per_network_type_and_a_building_per_route()
        {
            Assert.StartsWith("ISO-10303-21;", Ifc);
            Assert.Contains("FILE_SCHEMA(('IFC4'));", Ifc);
            Assert.Equal(new[] { "Сеть Бытовая канализация", "Сеть Водопровод", "Сеть Телефонная канализация" },
                Lines("IFCSITE").Select(l => l.Split('\'')[3]).OrderBy(s => s));
            Assert.Equal(3, Count("IFCBUILDING"));
            Assert.Equal(1, Count("IFCPROJECT"));
        }

        [Fact]
        public void A_storey_per_segment_and_per_well_aggregated_by_its_building()
        {
            List<string> storeys = Lines("IFCBUILDINGSTOREY");
            var names = storeys.Select(l => l.Split('\'')[3]).ToList();
            // 5 segments, 8 wells (К1-К3, С1-С2, В1-В3)
            Assert.Equal(13, storeys.Count);
            Assert.Contains("Участок К1 - К2", names);
            Assert.Contains("Участок С1", names);
            Assert.Equal(8, names.Count(n => n.StartsWith("Колодец ")));
            // decomposed by a building (IfcRelAggregates), not contained in it as elements
            var buildings = Lines("IFCBUILDING").Select(Id).ToList();
            var aggregated = Lines("IFCRELAGGREGATES").Select(a => Regex.Match(a, ",(#\\d+),\\(([^)]*)\\)\\);$"))
                .Where(m => buildings.Contains(m.Groups[1].Value)).SelectMany(m => m.Groups[2].Value.Split(',')).ToList();
            var contained = Lines("IFCRELCONTAINEDINSPATIALSTRUCTURE").SelectMany(r => Regex.Match(r, ",\\(([^)]*)\\),#\\d+\\);$").Groups[1].Value.Split(',')).ToList();
            Assert.Equal(storeys.Select(Id).OrderBy(x => x), aggregated.OrderBy(x => x));
            Assert.DoesNotContain(contained, e => storeys.Select(Id).Contains(e));
        }

        [Fact]
        public void Pipe_segments_with_geometry_and_property_sets()
        {
            List<string> pipes = Lines("IFCPIPESEGMENT");
            Assert.Equal(5, pipes.Count);
            // placement and representation are set
            Assert.All(pipes, p => Assert.Matches("',\\$,\\$,#\\d+,#\\d+,", p));
            Assert.Contains("IFCPROPERTYSINGLEVALUE('Material','Материал трубы',IFCTEXT('Трубы ПЭ'),$)", Ifc);
            // the sewer's classification code (Utils.GetCode_MMSK)
            Assert.Contains("IFCPROPERTYSINGLEVALUE('MGE_ElementCode','01.Код элемента',IFCTEXT('СС 30 40 10 10'),$)", Ifc);
            string pipe1 = Id(pipes[0]);
            Assert.True(Lines("IFCRELDEFINESBYPROPERTIES").Count(r => r.Contains("(" + pipe1 + ")")) > 5);
            Assert.DoesNotContain("IFCDIRECTION(())", Ifc);
        }

        [Fact]
        public void Well_bodies_by_network_type()
        {
            // sewer: from the well record
            Assert.Contains(Lines("IFCBUILDINGELEMENTPROXY"), l => l.Contains("'КолодецК1 (Д1500)"));
            // telephone duct: from the outlines drawn on _PSM_SS_VALLEVO, with neck and cover
            Assert.Equal(2, Lines("IFCBUILDINGELEMENTPROXY").Count(l => l.Contains("'колодец кабельной канализации марки ККС")));
            Assert.Equal(2, Lines("IFCBUILDINGELEMENTPROXY").Count(l => l.Contains("'Люк с обечайкой чугунный")));
            // water: bottom, wall, slab and cover from the PSM_VD_* outlines; the wall is cut by the
            // pipe body, in the model's context
            Assert.Single(Lines("IFCFOOTING"));
            Assert.Single(Lines("IFCSLAB"), l => l.Contains("'КП-12 #"));
            string wall = Assert.Single(Lines("IFCWALL"));
            string clip = Id(Assert.Single(Lines("IFCBOOLEANCLIPPINGRESULT")));
            Assert.Matches("IFCSHAPEREPRESENTATION\\(#\\d+,\\$,\\$,\\(" + clip + "\\)\\)", Ifc);
            Assert.Contains("IFCPROPERTYSINGLEVALUE('MGE_Position','Марка элемента',IFCTEXT('КП-12'),$)", Ifc);
        }

        [Fact]
        public void Pipes_and_rings_take_their_outer_radius_and_discs_are_solid_circles()
        {
            // IFC4: a hollow circle's Radius is the outer one, with the wall inside it and thinner
            // than it; sewer D300 (no wall given), telephone duct blocks 90 (2.5 mm), water D250/220
            Assert.Equal(new[] { "0.045 0.0025", "0.125 0.015", "0.15 0" },
                Lines("IFCPIPESEGMENT").Select(p => string.Join(" ", Numbers(Profile(p)))).Distinct().OrderBy(x => x));
            List<string> wells = Lines("IFCBUILDINGELEMENTPROXY").Where(l => l.Contains("'Колодец")).ToList();
            Assert.Equal(4, wells.Count);
            Assert.All(wells, w => Assert.Equal(new[] { int.Parse(Regex.Match(w, "\\(Д(\\d+)\\)").Groups[1].Value) / 2000.0, 0.08 }, Numbers(Profile(w))));
            Assert.All(Lines("IFCCIRCLEHOLLOWPROFILEDEF"), h => Assert.True(Numbers(Id(h))[1] < Numbers(Id(h))[0], h));
            // bottoms, hatches and covers are discs
            List<string> discs = Lines("IFCBUILDINGELEMENTPROXY").Where(l => Regex.IsMatch(l, "'(Дно|Люк|ОУЭ) ")).ToList();
            Assert.Equal(11, discs.Count);
            Assert.All(discs, d => Assert.StartsWith("IFCCIRCLEPROFILEDEF(", Line(Profile(d))));
        }

        [Fact]
        public void The_neck_of_a_well_under_a_KP_12_slab_stands_on_the_slab()
        {
            // the water well's КП-12 slab, 0.16 thick, lies on a make-up slab on the chamber top; the
            // neck rings (IfcLocalPlacement($,#a), #a = IfcAxis2Placement3D(#location,...)) start on its top
            Func<string, double[]> at = element => Numbers(Refs(Refs(PlacementAndBody(element)[0])[0])[0]);
            double slab = at(Assert.Single(Lines("IFCSLAB"), l => l.Contains("'КП-12 #")))[2];
            double neck = at(Assert.Single(Lines("IFCBUILDINGELEMENTPROXY"), l => l.Contains("'Кольца горловины") && at(l)[0] == 50.5))[2];
            Assert.Equal(slab + 0.16, neck, 6);
        }

        [Fact]
        public void A_pipe_along_X_level_or_sloped_has_a_reference_direction_across_its_axis_in_plan()
        {
            // IfcLocalPlacement($,#a), #a = IfcAxis2Placement3D(#location,#axis,#refDirection); the water's
            // first pipe is level along X, the sewer's first one (0,10 - 60,10) falls along X. A reference
            // direction along the axis in plan leaves no local X, or one nearly up (a channel's U on its side).
            Func<string, double[][]> axes = placement => Refs(Refs(placement)[0]).Skip(1).Select(Numbers).ToArray();
            List<double[][]> pipes = Lines("IFCPIPESEGMENT").Select(p => axes(PlacementAndBody(p)[0])).ToList();
            Assert.Contains(pipes, a => a[0].SequenceEqual(new[] { 1.0, 0, 0 }));
            Assert.Contains(pipes, a => a[0][0] > 0 && a[0][1] == 0 && a[0][2] < 0);
            foreach (double[][] a in Lines("IFCLOCALPLACEMENT").Select(Id).Select(axes).Where(a => a.Length == 2))
            {
                double[] z = a[0], x = a[1];
                // an upright axis: any reference direction in plan
                Assert.NotEqual(0, z[0] != 0 || z[1] != 0 ? z[0] * x[1] - z[1] * x[0] : Math.Abs(x[0]) + Math.Abs(x[1]));
            }
        }

        [Fact]
        public void The_pipe_bodies_cut_from_a_well_wall_have_a_reference_direction_across_their_axis()
        {
            // IfcRightCircularCylinder(#position,...), #position = IfcAxis2Placement3D(#location,#axis,#refDirection)
            List<string> cylinders = Lines("IFCRIGHTCIRCULARCYLINDER");
            Assert.NotEmpty(cylinders);
            foreach (double[][] a in cylinders.Select(c => Refs(Refs(Id(c))[0]).Skip(1).Select(Numbers).ToArray()))
                Assert.NotEqual(0, a[0][0] * a[1][1] - a[0][1] * a[1][0]);
        }

        [Fact]
        public void A_make_up_beam_in_a_well_below_level_zero_rises_from_its_bottom_to_its_top()
        {
            // a level water pipe 3 m below zero; its first well's chamber top is -3 + 2.4 = -0.6 and the
            // beam, 300 high, hangs from it
            Database db = Ifc008Model.Drawing();
            var trss = new Trasses(false);
            Trassa water = Ifc008Model.Route("Водопровод", "В", 0, 0, 50, 0);
            water.Trubs[0].AXE.H1.H = -3;
            water.Trubs[0].AXE.@base.H1.H = -3;
            trss.Add(water);
            Ifc008Model.H1 = "200";
            Ifc008Model.Box(db, "PSM_VD_DNO", 0, 0, 1.5);
            Ifc008Model.H1 = "2400";
            Ifc008Model.Box(db, "PSM_VD_WALL", 0, 0, 1.4);
            Ifc008Model.H1 = "300";
            Ifc008Model.Box(db, "PSM_VD_BL", 0, 0.9, 0.3);
            Ifc008Model.H1 = null;
            string ifc = Ifc008Model.Write(trss);
            string shape = Regex.Match(ifc, "^#\\d+=IFCBEAM\\(.*(#\\d+),\\$,\\$\\);$", RegexOptions.Multiline).Groups[1].Value;
            string solid = Refs(ifc, Refs(ifc, shape)[0]).Last();
            // IfcExtrudedAreaSolid(profile, position, direction, depth): up by the beam's height
            Assert.Equal(new[] { 0, 0, 0.3 }, Regex.Matches(Line(ifc, Refs(ifc, solid)[2]), "-?\\d+\\.\\d*").Cast<Match>().Select(m => Math.Round(double.Parse(m.Value, System.Globalization.CultureInfo.InvariantCulture), 9)));
        }

        [Fact]
        public void An_encasement_is_swept_from_an_outline_in_its_profile_s_plane()
        {
            // a sewer pipe in a concrete encasement 600 high and 800 wide: IfcArbitraryProfileDefWithVoids(.AREA.,$,
            // #outline,(#hole)), the outline an IfcPolyline of 2D points as the hole's circle is
            Ifc008Model.Drawing();
            var trss = new Trasses(false);
            Trassa sewer = Ifc008Model.Route("Бытовая канализация", "К", 0, 0, 40, 0);
            sewer.Trubs[0].prOboyma.ObGabarit = "600:800";
            trss.Add(sewer);
            string ifc = Ifc008Model.Write(trss);
            string outline = Regex.Match(ifc, "^#\\d+=IFCARBITRARYPROFILEDEFWITHVOIDS\\(\\.AREA\\.,\\$,(#\\d+),", RegexOptions.Multiline).Groups[1].Value;
            MatchCollection points = Regex.Matches(Line(ifc, outline), "#\\d+");
            Assert.Equal(5, points.Count);
            Assert.All(points.Cast<Match>(), p => Assert.Matches("^IFCCARTESIANPOINT\\(\\([^,]+,[^,]+\\)\\);$", Line(ifc, p.Value)));
        }
    }

    // 008 psm_ifc: the rules the export rests on.
    [Collection("drawing")]
    public class Ifc008RuleTests
    {
        [Fact]
        public void Routes_are_grouped_into_volumes_by_network_type()
        {
            Ifc008Model.Settings();
            var trss = new Trasses(false);
            trss.Add(Ifc008Model.Route("Дождевая канализация", "Д", 0, 0, 30, 0));
            Trassa outletTS = Ifc008Model.Route("Дождевая канализация", "ДВ", 0, 5, 30, 5);
            outletTS.Purpose = "Водовыпуск теплосети";
            trss.Add(outletTS);
            trss.Add(Ifc008Model.Route("Теплосеть", "Т", 0, 10, 30, 10));
            Trassa outletKN = Ifc008Model.Route("Бытовая канализация", "БВ", 0, 15, 30, 15);
            outletKN.Purpose = "Выпуск с напорной канализации";
            trss.Add(outletKN);
            trss.Add(Ifc008Model.Route("Напорная канализация", "Н", 0, 20, 30, 20));
            Trassa locked = Ifc008Model.Route("Водопровод", "В", 0, 25, 30, 25);
            locked.peresLock = "Да";
            trss.Add(locked);

            List<Psln2Icf.TOM> toms = Psln2Icf.CreateToms(trss);

            // no volume for the locked water route, nor for a domestic sewer of outlets only
            Assert.Equal(new[] { "Дождевая канализация", "Напорная канализация", "Теплосеть" }, toms.Select(t => t.TomName).OrderBy(s => s));
            Psln2Icf.TOM ts = toms.Single(t => t.TomName == "Теплосеть");
            Assert.Equal(new[] { "Теплосеть", "Дождевая канализация" }, ts.grps.Select(g => g.Name));
            Assert.Same(outletTS, ts.grps[1].trss.Single());
            Psln2Icf.TOM kn = toms.Single(t => t.TomName == "Напорная канализация");
            Assert.Equal(new[] { "Бытовая канализация", "Напорная канализация" }, kn.grps.Select(g => g.Name));
            Assert.Same(outletKN, kn.grps[0].trss.Single());
            Assert.DoesNotContain(outletTS, toms.Single(t => t.TomName == "Дождевая канализация").grps.Single().trss);
            Assert.Equal("Л24_ТС_ГП_П24", ts.GenerNameIFC("24", "ГП"));
        }

        [Fact]
        public void Well_position_and_outline_choice()
        {
            Ifc008Model.Settings();
            var trss = new Trasses(false);
            Trassa t = Ifc008Model.Route("Бытовая канализация", "К", 0, 0, 40, 0, 40, 30);
            trss.Add(t);
            trss.GET_DATABASE_VALLEVO_ALL();
            Communic c1 = t.Trubs[0], c2 = t.Trubs[1];

            // a well with a pipe leaving it sits at that pipe's start, at its bottom level
            piket p = Psln2Icf.WellPos(c2.dtColLeft, false);
            Assert.Equal(40.0, p.x, 6);
            Assert.Equal(0.0, p.y, 6);
            Assert.Equal(c2.dtColLeft.cDno, p.H1.H, 6);
            // as the end of a route only a well with no pipe leaving it counts
            Assert.Null(Psln2Icf.WellPos(c2.dtColLeft, true));
            c2.dtColRight._RightTrb = null;
            p = Psln2Icf.WellPos(c2.dtColRight, true);
            Assert.Equal(40.0, p.x, 6);
            Assert.Equal(30.0, p.y, 6);

            // parallel pipes and duct columns: square to the segment, positive to the right
            piket seg = new piket(0, 0);
            seg.Add(new piket(0, 10));
            piket o = psm_cfunc.c_psm_functions.offsetXY(new piket(0, 4), seg, 0.5);
            Assert.Equal(0.5, o.x, 9);
            Assert.Equal(4.0, o.y, 9);
            o = psm_cfunc.c_psm_functions.offsetXY(new piket(0, 4), seg, -0.25);
            Assert.Equal(-0.25, o.x, 9);

            // the outlines the export takes the well bodies from, read from the drawing by layer
            Database db = Ifc008Model.Drawing();
            Ifc008Model.H1 = "200";
            Ifc008Model.Box(db, "PSM_VD_DNO", 5, 5, 1);
            Ifc008Model.H1 = null;
            Ifc008Model.Box(db, "PSM_VD_PLIT_КП-10", 5, 5, 1);
            Ifc008Model.Box(db, "_PSM_SS_VALLEVO", 20, 5, 1);
            Ifc008Model.Box(db, "_PSM_SS_VALLEVO_IN", 20, 5, 0.8);
            Ifc008Model.Box(db, "_PSM_SS_COVERS", 20.5, 5, 0.3);
            Ifc008Model.Box(db, "ДРУГОЙ", 20, 5, 2);
            psm_commands_test_ifc.LoadWellContours();

            piket dno = Assert.Single(psm_acad_Global.Objs_vd_Dno);
            Assert.Equal(200.0, dno.H1.H);
            Assert.Equal(4, dno.getVertex().Count);          // closed: ends on the first vertex again
            Assert.True(dno.InPolygon(5.5, 5.9));
            Assert.Equal("КП-10", Assert.Single(psm_acad_Global.Objs_vd_Plits).Name);
            Assert.Single(psm_acad_Global.Conturs_ss_Vallevo);
            piket cover = Assert.Single(psm_acad_Global.Covers_ss_Vallevo);
            Assert.Equal(20.5, cover.x, 6);
            Assert.Equal(5.0, cover.y, 6);
            Assert.Empty(psm_acad_Global.Objs_vd_Wall);
            Assert.Empty(psm_acad_Global.Objs_vd_Luck);
            Assert.Empty(psm_acad_Global.Objs_vd_DobBalk);
        }
    }

    /// <summary>
    /// The model of the export tests: routes made through the kernel (Trassa, ESKIZ_CALC, its
    /// wells), outlines drawn into the stand-in drawing.
    /// </summary>
    public static class Ifc008Model
    {
        public static string H1;

        public static void Settings()
        {
            if (psm_Global.psm_Vars.psmSettings == null) psm_Global.psm_Vars.psmSettings = psm_function_system.sys_Load_Settings("1");
        }

        public static Database Drawing()
        {
            Settings();
            Database db = new Database(true, true);
            db.OpenDocument("ifc008.dwg");
            return db;
        }

        /// <summary>
        /// A route on the plan points, levels 120 to 118 under ground 122-121, pipes 300 mm of
        /// "Трубы ПЭ", a well at every point numbered pre + 1, 2, ...
        /// </summary>
        public static Trassa Route(string type, string pre, params double[] xy)
        {
            piket ax = new piket(xy[0], xy[1]);
            for (int i = 2; i < xy.Length; i += 2) ax.Add(new piket(xy[i], xy[i + 1]));
            Trassa t = new Trassa(0, 0, ax);
            t.ms = new piket(1, 1);
            t.TypeComm = type;
            t.Type_Otm = "верх";
            t.TrassaPiket.x = 120;
            t.TrassaPiket.y = 118;
            piket ground = new piket(0, 0, new descrH(122.0, "не определен"));
            ground.Add(new piket(200, 0, new descrH(121.0, "не определен")));
            t.RelefLines.Add(ground);
            t.ESKIZ_CALC(true, false);
            t.SetVisVallevo(true);
            int n = 0;
            foreach (Communic c in t.Trubs)
            {
                n++;
                c.Dia_project = 300;
                c.Mater = "Трубы ПЭ";
                c.ShowPipe = true;
                c.AXE.Name = pre + n;
                c.AXE.@base.Name = pre + (n + 1);
                c.dtColLeft.Col_Number = pre + n;
                c.dtColLeft.cH = 1800;
                if (c.IsLast())
                {
                    c.dtColRight.Col_Number = pre + (n + 1);
                    c.dtColRight.cH = 1800;
                }
            }
            return t;
        }

        /// <summary>
        /// A polyline on the layer; with H1 set it carries H1 as the kernel's point data.
        /// </summary>
        public static void Poly(Database db, string layer, bool closed, params double[] xy)
        {
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                LayerTable lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForWrite);
                if (!lt.Has(layer))
                {
                    LayerTableRecord ltr = new LayerTableRecord();
                    ltr.Name = layer;
                    lt.Add(ltr);
                    tr.AddNewlyCreatedDBObject(ltr, true);
                }
                BlockTableRecord ms = (BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite);
                Polyline pl = new Polyline();
                for (int i = 0; i < xy.Length; i += 2) pl.AddVertexAt(i / 2, new Point2d(xy[i], xy[i + 1]), 0, 0, 0);
                pl.Closed = closed;
                pl.Layer = layer;
                if (H1 != null)
                {
                    psm_cfunc.dwg_loader.acadnet_Table_AddRegAppRec("ОТМЕТКА v 3.0", db);
                    pl.XData = new ResultBuffer(new TypedValue(1001, "ОТМЕТКА v 3.0"), new TypedValue(1000, H1), new TypedValue(1000, "30"),
                        new TypedValue(1000, ""), new TypedValue(1000, ""), new TypedValue(1000, ""), new TypedValue(1000, ""));
                }
                ms.AppendEntity(pl);
                tr.AddNewlyCreatedDBObject(pl, true);
                tr.Commit();
            }
        }

        public static void Box(Database db, string layer, double x, double y, double r)
        {
            Poly(db, layer, true, x - r, y - r, x + r, y - r, x + r, y + r, x - r, y + r);
        }

        /// <summary>
        /// Sewer (2 pipes, 3 wells), telephone duct (1 segment, 2 wells on their outlines) and water
        /// (2 pipes D250/220, the first level, its middle well drawn as bottom, wall, slab and cover)
        /// exported by Write.
        /// </summary>
        public static string Export()
        {
            Database db = Drawing();
            var trss = new Trasses(false);
            trss.Add(Route("Бытовая канализация", "К", 0, 10, 60, 10, 60, 50));
            trss.Add(Route("Телефонная канализация", "С", 0, 30, 40, 30));
            Trassa water = Route("Водопровод", "В", 0, 0, 50, 0, 50, 40);
            water.Trubs[0].AXE.@base.H1.H = water.Trubs[0].AXE.H1.H;
            foreach (Communic c in water.Trubs) { c.Dia_project = 250; c.sw = 15; }
            trss.Add(water);
            Box(db, "_PSM_SS_VALLEVO", 0, 30, 0.8);
            Box(db, "_PSM_SS_VALLEVO", 40, 30, 0.8);
            Box(db, "_PSM_SS_COVERS", 0, 30, 0.3);
            Box(db, "_PSM_SS_COVERS", 40, 30, 0.3);
            H1 = "200";
            Box(db, "PSM_VD_DNO", 50, 0, 1.5);
            H1 = "2400";
            Poly(db, "PSM_VD_WALL", true, 48.6, -1.4, 51.4, -1.4, 51.4, 1.4, 48.6, 1.4, 48.6, -1.2, 48.8, -1.2, 48.8, 1.2, 51.2, 1.2, 51.2, -1.2, 48.6, -1.2);
            H1 = null;
            Box(db, "PSM_VD_PLIT_КП-12", 50, 0, 1.4);
            H1 = "840";
            Box(db, "PSM_VD_LUCK", 50.5, 0.5, 0.42);
            H1 = null;
            return Write(trss);
        }

        /// <summary>
        /// Exports the routes, with the outlines already drawn, by PSM_TEST_IFC; returns the file's
        /// text with the \X2\ strings decoded.
        /// </summary>
        public static string Write(Trasses trss)
        {
            Trasses before = psm_Global.psm_Vars.PrTrasses;
            string dirBefore = psm_Global.psm_Vars.IfcPathName;
            string dir = Path.Combine(Path.GetTempPath(), "ifc008");
            Directory.CreateDirectory(dir);
            try
            {
                psm_Global.psm_Vars.PrTrasses = trss;
                psm_Global.psm_Vars.IfcPathName = dir;
                if (File.Exists(Psln2Icf.outputFile ?? "")) File.Delete(Psln2Icf.outputFile);
                new psm_commands_test_ifc().test();
                Assert.StartsWith(dir, Psln2Icf.outputFile);
                string text = File.ReadAllText(Psln2Icf.outputFile);
                return Regex.Replace(text, "\\\\X2\\\\([0-9A-F]+)\\\\X0\\\\",
                    m => string.Concat(Enumerable.Range(0, m.Groups[1].Value.Length / 4).Select(i => (char)Convert.ToInt32(m.Groups[1].Value.Substring(i * 4, 4), 16))));
            }
            finally
            {
                psm_Global.psm_Vars.PrTrasses = before;
                psm_Global.psm_Vars.IfcPathName = dirBefore;
            }
        }
    }
}
