using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using obmevel.psm_knl.psm_Global;
using obmevel.psm_knl.psm_Kernel;
using Xunit;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
using static cs_tests.Drawings;

namespace cs_tests
{
    /// <summary>
    /// 005 psm_cfunc: earthwork cartogram, slope strokes, node levels, sweeping, stretching and scan
    /// lines, each typed as in the runner on the example drawing examples/geo005.dwg.txt (or a few
    /// records of its kind). PSM_GET_AREA_1 and PSM_TEST_CROSS show a message box midway: they were
    /// run in the runner (examples/geo005.script.txt); here the rules they rest on are tested.
    /// </summary>
    [Collection("drawing")]
    public class Geo005Tests
    {
        Database db;

        /// <summary>The drawing: the example, or the given records (layer 0 and style Standard come with them).</summary>
        void Drawing(params string[] records)
        {
            string f = Path.Combine(Path.GetTempPath(), "geo005.txt");
            if (records.Length == 0) File.Copy(Path.Combine(Examples, "geo005.dwg.txt"), f, true);
            else File.WriteAllLines(f, new[] { "LAYER name=0 handle=F", "STYLE name=Standard handle=10", "REGAPP name=ACAD handle=11" }.Concat(records));
            db = new Database(false, true);
            db.ReadDwgFile(f, FileShare.Read, false, null);
            if (psm_Vars.psmSettings == null) psm_Vars.psmSettings = obmevel.psm_knl.psm_function_system.sys_Load_Settings("1");
            db.OpenDocument("geo005.dwg");
        }

        /// <summary>Types the command with its prompt answers, as the runner does.</summary>
        static void Run(string command, params string[] answers)
        {
            Answers(answers);
            MethodInfo m = Command(command);
            m.Invoke(m.IsStatic ? null : Activator.CreateInstance(m.DeclaringType, true), null);
            Application.DoEvents();
        }

        [Fact]
        public void PSM_TRG_LOAD_then_PSM_CART_cuts_the_grid_by_the_work_and_slope_outlines_with_the_levels_of_the_surface_file()
        {
            Drawing();
            File.Copy(Path.Combine(Examples, "geo005_surface.tsur"), Path.Combine(obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true), "file.tsur"), true);
            psm_Vars.Treangles.Clear(); psm_Vars.RedTreangles.Clear();
            try
            {
                Run("PSM_TRG_LOAD");
                Assert.Equal(2, psm_Vars.Treangles.Count);
                Run("PSM_CART", "#2A", "0,0", "0,10", "#2B");
            }
            finally { psm_Vars.Treangles.Clear(); }
            var pl = db.All<Polyline>();
            Assert.Equal(4, pl.Count(p => p.Layer == "PSM_CONTUR_AREA"));
            Assert.Equal(new[] { "30,0;40,0;40,20;30,20", "40,20;40,30;30,30;30,20" }, pl.Where(p => p.Layer == "PSM_CONTUR_OTKOS").Select(Pts));
            // The existing level of the file's plane 100 + 0.02 x at each node (a node shared by squares is labelled again); no planned surface is loaded, so no volume.
            var ml = db.All<MLeader>().GroupBy(m => m.GetVertex(0, 0).X + "," + m.GetVertex(0, 0).Y).ToDictionary(g => g.Key, g => g.First().MText.Contents);
            Assert.Equal(@"0 {\C1;-}\P100,00", ml["0,0"]);
            Assert.Equal(@"0 {\C1;-}\P100,60", ml["30,30"]);
            Assert.Empty(db.All<DBText>().Where(t => t.Layer == "TXT_BLNS"));
            Assert.Equal(3, db.All<Table>().Count);
        }

        [Fact]
        public void PSM_BERG_strokes_the_slope_long_and_short_between_the_picked_intervals()
        {
            Drawing();
            Run("PSM_BERG", "2", "#40", "#41", "0,50", "20,50", "0,44", "20,44", "1", "*cancel*");
            var l = db.All<Line>().Where(x => x.StartPoint.Y == 50).ToList();
            Assert.Equal(11, l.Count);
            Assert.Equal(new Point3d(0, 44, 0), l[0].EndPoint);
            Assert.Equal(new Point3d(2, 47, 0), l[1].EndPoint);
            Assert.Equal(new Point3d(20, 44, 0), l[10].EndPoint);
        }

        [Fact]
        public void PSM_TEST_UP_marks_the_node_of_each_block_with_the_levels_of_its_labels()
        {
            Drawing();
            Run("PSM_TEST_UP", "#44");
            Assert.Equal(new Point3d(60, 40, 0), db.All<Circle>().Single(c => c.ColorIndex == 1).Center);
            Assert.Equal(new[] { "120.5", "121.3", "121.1" }, db.All<DBText>().Where(t => t.Position.X == 60).Select(t => t.TextString));
        }

        [Fact]
        public void PSM_SWEEP_adds_the_solid_of_the_profile_along_the_axis()
        {
            Drawing();
            Run("PSM_SWEEP", "#42", "#43");
            Assert.Single(db.All<Solid3d>());
        }

        [Fact]
        public void PSM_STRETCH_X_puts_the_copy_stretched_along_x_at_the_picked_point()
        {
            Drawing();
            Run("PSM_STRETCH_X", "#45 #46", "2", "100,-20");
            Line l = db.All<Line>().Last();
            Assert.Equal(new Point3d(100, -20, 0), l.StartPoint);
            Assert.Equal(new Point3d(120, -20, 0), l.EndPoint);
            Assert.Equal(new Point3d(100, -18, 0), db.All<DBText>().Last().Position);
        }

        [Fact]
        public void PSM_OVS_marks_the_outermost_crossings_of_each_scan_line()
        {
            Drawing("LWPOLYLINE layer=0 handle=2A closed=1 pts=0,0;10,0;5,4");
            Run("PSM_OVS");
            var c = db.All<Circle>().Select(x => x.Center).ToList();
            Assert.Contains(new Point3d(1.25, 1, 0), c);
            Assert.Contains(new Point3d(8.75, 1, 0), c);
            Assert.Contains(new Point3d(3.75, 3, 0), c);
        }

        [Fact]
        public void PSM_LINE_CROSS_draws_nothing_for_a_vertical_line()
        {
            Drawing("LINE layer=0 handle=2A from=0,0 to=10,0");
            Run("PSM_LINE_CROSS", "0,0", "0,30");
            Assert.Single(db.All<Entity>());
        }

        /// <summary>The rules the commands above rest on: slope intervals, level labels, volumes and the surface file.</summary>
        [Collection("drawing")]
        public class Rules
        {
            [Fact]
            public void A_slope_interval_picked_against_the_polyline_is_walked_back_and_an_empty_one_is_refused()
            {
                var pl = new Polyline();
                pl.AddVertexAt(0, new Point2d(0, 0), 0, 0, 0);
                pl.AddVertexAt(1, new Point2d(40, 0), 0, 0, 0);
                Point3d a = new Point3d(30, 0, 0), b = new Point3d(10, 0, 0);
                double i = 0; bool rev = false;
                Assert.True(new psm_cfunc.psm_connamds_F().Get_ControlPoint(pl, ref a, ref b, ref i, ref rev));
                Assert.Equal(20, i, 9);
                Assert.True(rev);
                Assert.False(new psm_cfunc.psm_connamds_F().Get_ControlPoint(pl, ref a, ref a, ref i, ref rev));
            }

            [Fact]
            public void A_node_label_gives_one_level_per_dash_part_tagged_with_its_marker_under_the_users_culture()
            {
                var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("ru-RU");
                try
                {
                    var p = new psm_cfunc.psm_connamds_F().GetPiket("в.тр.121.30-121.10");
                    Assert.Equal(new[] { 121.3, 121.1 }, p.Select(x => x.H1.H));
                    Assert.Equal("В.ТР.", p[0].H1.type);
                    Assert.Empty(new psm_cfunc.psm_connamds_F().GetPiket("Ж-1"));
                }
                finally { System.Threading.Thread.CurrentThread.CurrentCulture = culture; }
            }

            [Fact]
            public void A_line_crossing_the_outline_is_marked_at_each_crossing_and_a_line_beside_it_is_not()
            {
                var pl = cartogramma_Earth_AutoCAD.acadfunc.quadro(0, 0, 20);
                var marks = new List<Entity>();
                var f = new psm_cfunc.psm_connamds_F();
                Assert.True(f.Intersect(pl, new Line(new Point3d(-5, 10, 0), new Point3d(30, 10, 0)), marks));
                Assert.Equal(new[] { 0.0, 20.0 }, marks.Cast<Circle>().Select(c => c.Center.X).OrderBy(x => x));
                Assert.False(f.Intersect(pl, new Line(new Point3d(-5, 30, 0), new Point3d(30, 30, 0)), marks));
            }

            [Fact]
            public void A_section_counts_for_a_site_when_its_centre_lies_inside_the_site_outline()
            {
                var site = new Polyline();
                foreach (var p in new[] { new Point2d(120, 0), new Point2d(180, 0), new Point2d(180, 40), new Point2d(120, 40) })
                    site.AddVertexAt(site.NumberOfVertices, p, 0, 0, 0);
                site.Closed = true;
                // The closing side counts: the point lies outside the triangle of the first three vertices.
                Assert.Equal(0, psm_cfunc.psm_connamds_F.point_InPolygone(new Point3d(130, 30, 0), site));
                Assert.Equal(-1, psm_cfunc.psm_connamds_F.point_InPolygone(new Point3d(190, 10, 0), site));
            }

            [Fact]
            public void A_square_of_the_cartogram_takes_the_platform_volume_without_its_slope_part()
            {
                var f = new cartogramma_Earth_AutoCAD.Figura(new Point2d(0, 0), null);
                f.plsCart.Add(cartogramma_Earth_AutoCAD.acadfunc.quadro(0, 0, 20));
                f.plsOtkos.Add(cartogramma_Earth_AutoCAD.acadfunc.quadro(10, 0, 10));
                f.nodes.Add(new piket(0, 0, new descrH(100, ""), new descrH(102, "")));
                f.nodesOtkos.Add(new piket(10, 0, new descrH(100, ""), new descrH(101, "")));
                Assert.Equal(300 * 2, f.Volume(), 9);
                Assert.Equal(100 * 1, f.Volume_Otkos(), 9);
            }

            [Fact]
            public void The_surface_file_gives_its_triangles_with_their_levels_and_another_file_is_refused()
            {
                var t = new arrPikets();
                var m = new psm_cfunc.psm_surface_model();
                Assert.True(m.load(Path.Combine(Examples, "geo005_surface.tsur"), ref t));
                Assert.Equal(2, t.Count);
                Assert.Equal(4, m.Pikets.Count);
                Assert.Equal(new[] { 99.8, 101.2, 101.2 }, new[] { t[0], t[0].GetBase(), t[0].GetBase().GetBase() }.Select(p => p.H1.H));
                Assert.Equal(100.6, milevo.acad_Func.Get_H_By_Pnt(new piket(30, 10), t).H1.H, 9);
                Assert.False(m.load(Path.Combine(Examples, "geo005.dwg.txt"), ref t));
            }
        }

    }
}
