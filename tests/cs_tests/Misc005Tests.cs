/*
 * Runs psm_cfunc commands on small drawings written as text records. Drawing puts a fixed header
 * of layer 0, style Standard and the ACAD regapp before the records, reads the result into a new
 * Database in db, loads settings if none are loaded and opens the drawing as the document. Run
 * passes the prompt answers to Answers, then invokes the method Command returns for the command
 * name, on a new instance unless the method is static. Tests that use the clipboard or the
 * psm_Vars triangle and picket lists set them before the command and clear the lists in finally
 * blocks. Rules calls the parsing and area helpers directly, one of them through reflection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using obmevel.psm_knl.psm_Global;
using obmevel.psm_knl.psm_Kernel;
using Xunit;
using static cs_tests.Drawings;

namespace cs_tests
{
    /// <summary>
    /// 005 psm_cfunc: geometry import/export, areas, cadastre and surface commands, each typed as
    /// in the runner on a small drawing (the stand-in's text format), prompts and the clipboard
    /// answered as a user would. (Commands whose result is a message box or that ask for a file
    /// in a dialog were run in the runner; here their code is run behind the dialog, since the
    /// test classes' dialog closers would take each other's dialogs.)
    /// </summary>
    [Collection("drawing")]
    public class Misc005Tests
    {
        /// <summary>
        /// Replaced by every Drawing call, so each test calls Drawing before it runs a command or
        /// reads entities.
        /// </summary>
        Database db;

        /// <summary>The drawing, records as in the runner's files (layer 0 and style Standard come with it).</summary>
        void Drawing(params string[] records)
        {
            string f = Path.Combine(Path.GetTempPath(), "misc005.txt");
            // Each test writes over the same temp file, so a drawing holds only the header and
            // that test's records.
            File.WriteAllLines(f, new[] { "LAYER name=0 handle=F", "STYLE name=Standard handle=10", "REGAPP name=ACAD handle=11" }.Concat(records));
            db = new Database(false, true);
            db.ReadDwgFile(f, FileShare.Read, false, null);
            // psmSettings is static, so settings are loaded by the first test that finds them
            // missing and reused by all later tests.
            if (psm_Vars.psmSettings == null) psm_Vars.psmSettings = obmevel.psm_knl.psm_function_system.sys_Load_Settings("1");
            db.OpenDocument("misc005.dwg");
        }

        /// <summary>Types the command with its prompt answers, as the runner does.</summary>
        static void Run(string command, params string[] answers)
        {
            // The answers are queued before the call because the command reads its prompts while
            // it runs.
            Answers(answers);
            MethodInfo m = Command(command);
            // Command methods take no arguments. The true flag lets Activator use a non-public
            // constructor of the declaring type.
            m.Invoke(m.IsStatic ? null : Activator.CreateInstance(m.DeclaringType, true), null);
        }

        // ------------------------------------------------------------------ geometry import/export

        [Fact]
        public void PSM_POLY_FROM_BUFFER_XY_and_YX_draw_one_polyline_of_the_pasted_columns()
        {
            Drawing();
            // Columns may be split by tabs or spaces, and the "текст" line is not numeric and adds
            // no vertex. The XY command therefore draws three vertices, and the YX command draws
            // the same three with the columns swapped.
            System.Windows.Forms.Clipboard.SetText("10.5\t20\n30 40\nтекст\n50\t60.25\n");
            Run("PSM_POLY_FROM_BUFFER_XY");
            Run("PSM_POLY_FROM_BUFFER_YX");
            // p[0] comes from the XY run and p[1] from the YX run, in the order the commands ran.
            var p = db.All<Polyline>();
            Assert.Equal("10.5,20;30,40;50,60.25", Pts(p[0]));
            Assert.Equal("20,10.5;40,30;60.25,50", Pts(p[1]));
        }

        [Fact]
        public void PSM_POLY_FROM_BUFFER_XY_and_YX_add_no_empty_polyline_after_a_closing_s()
        {
            Drawing();
            // The "s" line ends the polyline. Since nothing follows it, each command draws exactly
            // one polyline, which is why the assertion lists exactly two.
            System.Windows.Forms.Clipboard.SetText("10 20\n30 40\ns\n");
            Run("PSM_POLY_FROM_BUFFER_XY");
            Run("PSM_POLY_FROM_BUFFER_YX");
            Assert.Equal(new[] { "10,20;30,40", "20,10;40,30" }, db.All<Polyline>().Select(Pts));
        }

        [Fact]
        public void PSM_POLY_FROM_BUFFER_XY_12345_starts_a_polyline_at_each_header_row_and_skips_the_number()
        {
            Drawing();
            // Each "1 2 3 4 5" row starts a polyline, and the rows after it drop their leading
            // point number, so "1 100 200" gives 100,200. The closing header gets no points and
            // draws nothing.
            System.Windows.Forms.Clipboard.SetText("1 2 3 4 5\n1 100 200\n2 110 200\n1 2 3 4 5\n");
            Run("PSM_POLY_FROM_BUFFER_XY_12345");
            // No polyline is added before the first header row.
            Assert.Equal(new[] { "100,200;110,200" }, db.All<Polyline>().Select(Pts));
        }

        [Fact]
        public void PSM_POLY_COORD_SWAP_XY_adds_the_mirrored_copy_and_PSM_PL_PLUS_appends_the_second()
        {
            // The "#2A" and "#2B" answers pick the polylines with those handles. The swap runs
            // first, so its mirrored copy, 100,0;140,30, is the third polyline (p[2]). PL_PLUS
            // then extends 2A (p[0]) with 2B, keeping the shared vertex 30,140 once.
            Drawing("LWPOLYLINE layer=0 handle=2A closed=0 pts=0,100;30,140 bulges=0.5;0", "LWPOLYLINE layer=0 handle=2B closed=0 pts=30,140;60,140;60,100");
            Run("PSM_POLY_COORD_SWAP_XY", "#2A");
            Run("PSM_PL_PLUS", "#2A", "#2B");
            var p = db.All<Polyline>();
            Assert.Equal("0,100;30,140;60,140;60,100", Pts(p[0]));
            Assert.Equal("100,0;140,30", Pts(p[2]));
            // The mirror turns the arc the other way.
            Assert.Equal(-0.5, p[2].GetBulgeAt(0));
        }

        [Fact]
        public void A_block_made_of_the_entities_of_a_drawing_has_their_centre_at_its_origin()
        {
            Drawing("LINE layer=0 handle=40 from=10,10 to=30,20");
            var ext = new Extents2d();
            psm_cfunc.dwgloader.Create_block_From_Ents(psm_cfunc.dwgloader.GetAllEnt(db, ref ext), ext, "B");
            var l = db.All<Line>("B").Single();
            Assert.Equal("(-10,-5,0) (10,5,0)", l.StartPoint + " " + l.EndPoint);
        }

        [Fact]
        public void Scaling_commands_scale_about_the_middle_of_the_entity()
        {
            Drawing("CIRCLE layer=0 handle=2C center=0,0 r=5", "CIRCLE layer=0 handle=2D center=10,10 r=5", "LINE layer=A handle=40 from=0,0 to=10,0",
                "LWPOLYLINE layer=B handle=2B closed=0 pts=0,100;30,140");
            // Circle 2D with radius 5 and factor 3 gives the 15 in the expected radii; 2C is
            // listed first because its handle comes first.
            Run("PSM_SCALE_MULTI_ENT", "3", "#2D");
            Run("PSM_SCALE_MAX_2", "#2C", "*cancel*");
            Run("PSM_SCALE_MIN_2", "#2B", "*cancel*");
            Run("PSM_LINE_STR", "5", "#40");
            Assert.Equal(new[] { 30.0, 15.0 }, db.All<Circle>().Select(c => c.Radius));
            Assert.Equal("7.5,110;22.5,130", Pts(db.All<Polyline>().Single()));
            Line l = db.All<Line>().Single();
            Assert.Equal(-2.5, l.StartPoint.X, 9);
            Assert.Equal(12.5, l.EndPoint.X, 9);
        }

        [Fact]
        public void PSM_TXT_INC_places_numbered_texts_until_cancelled()
        {
            Drawing();
            // Numbering starts at 1 and steps by 2, so the two picked points get Т-1 and Т-3. The
            // cancel answer ends the loop.
            Run("PSM_TXT_INC", "Т", "2.5", "1", "2", "200,0", "210,0", "*cancel*");
            Assert.Equal(new[] { "Т-1", "Т-3" }, db.All<DBText>().Select(t => t.TextString));
            Assert.Equal(2.5, db.All<DBText>()[1].Height);
            Assert.Equal(210, db.All<DBText>()[1].Position.X);
        }

        [Fact]
        public void PSM_ENT_TO_LAYER_moves_the_polyline_to_the_layer_of_the_text()
        {
            Drawing("LAYER name=ГРАНИЦА handle=20", "TEXT layer=ГРАНИЦА handle=42 pos=0,60 h=2 text=\"a\"", "LWPOLYLINE layer=0 handle=2B closed=0 pts=0,100;30,140");
            // The text is picked first and gives the target layer. The polyline picked next is
            // moved onto it, and the cancel ends the picking.
            Run("PSM_ENT_TO_LAYER", "#42", "#2B", "*cancel*");
            Assert.Equal("ГРАНИЦА", db.All<Polyline>().Single().Layer);
        }

        [Fact]
        public void PSM_POLY_CENTR_MASS_marks_the_centre_of_the_outline_with_a_circle_of_a_hundredth_of_its_area()
        {
            // The rectangle is 100 × 50, area 5000, centre 50,25. A circle of a hundredth of that
            // area (50) has radius √(50/π).
            Drawing("LWPOLYLINE layer=0 handle=2A closed=1 pts=0,0;100,0;100,50;0,50");
            Run("PSM_POLY_CENTR_MASS", "#2A");
            Circle c = db.All<Circle>().Last();
            Assert.Equal(50, c.Center.X, 9);
            Assert.Equal(25, c.Center.Y, 9);
            Assert.Equal(Math.Sqrt(50.0 / Math.PI), c.Radius, 9);
        }

        [Fact]
        public void PSM_TEST_RECT_INTERSECT_draws_the_rectangles_met_in_red_over_the_green_one()
        {
            Drawing();
            // The rectangles are random: a hundred runs give red ones to check.
            for (int i = 0; i < 100; i++) Run("PSM_TEST_RECT_INTERSECT");
            Extents3d g = new Extents3d();
            int red = 0;
            foreach (Polyline p in db.All<Polyline>())
            {
                Extents3d e = p.GeometricExtents;
                // Each red (colour 1) rectangle is checked against the last green (colour 3)
                // rectangle met before it. Touching edges count as a meeting.
                if (p.ColorIndex == 3) g = e;
                if (p.ColorIndex != 1) continue;
                red++;
                Assert.True(e.MinPoint.X <= g.MaxPoint.X && g.MinPoint.X <= e.MaxPoint.X && e.MinPoint.Y <= g.MaxPoint.Y && g.MinPoint.Y <= e.MaxPoint.Y);
            }
            Assert.NotEqual(0, red);
        }

        [Fact]
        public void PSM_OFFSET_draws_the_chamber_walls_around_the_corner_of_the_polyline()
        {
            Drawing("LWPOLYLINE layer=0 handle=2A closed=0 pts=0,0;100,0;100,50");
            // Only the magenta (colour 6) polylines are the walls: four of them. The first lies
            // within 1 of the corner 100,0.
            Run("PSM_OFFSET", "#2A");
            var walls = db.All<Polyline>().Where(p => p.ColorIndex == 6).ToList();
            Assert.Equal(4, walls.Count);
            Assert.Equal("101,-1;99,-1;99,1;99,1;99,1;101,1", Pts(walls[0]));
        }

        [Fact]
        public void PSM_CART_draws_the_cartogram_of_the_work_area_with_the_fill_between_the_surfaces()
        {
            Drawing("LWPOLYLINE layer=0 handle=2A closed=1 pts=0,0;40,0;40,30;0,30;0,0");
            // The existing surface at 100 and the design surface at 102 both cover more than the
            // 40 × 30 boundary, so every square of the cartogram has a fill of 2.
            piket e1 = G(-10, -10, 100), e2 = G(60, -10, 100), e3 = G(60, 60, 100), e4 = G(-10, 60, 100);
            piket r1 = G(-10, -10, 102), r2 = G(60, -10, 102), r3 = G(60, 60, 102), r4 = G(-10, 60, 102);
            psm_Vars.Treangles.Clear(); psm_Vars.RedTreangles.Clear();
            psm_Vars.Treangles.Add(e1.CreateTreang(e1, e2, e3)); psm_Vars.Treangles.Add(e1.CreateTreang(e1, e3, e4));
            psm_Vars.RedTreangles.Add(r1.CreateTreang(r1, r2, r3)); psm_Vars.RedTreangles.Add(r1.CreateTreang(r1, r3, r4));
            // The texts come in pairs, volume then area, one pair per square, column x 0–20 first.
            // A full square gives 800 = 400 × 2, and a square cut by the boundary gives 400 = 200
            // × 2.
            try { Run("PSM_CART", "#2A", "0,0", "0,10", "*cancel*"); }
            finally { psm_Vars.Treangles.Clear(); psm_Vars.RedTreangles.Clear(); }
            // Four squares of 20 (two cut to 20 x 10 by the boundary): the fill (2 m high) and the area of each.
            Assert.Equal("800 400 400 200 800 400 400 200", string.Join(" ", db.All<DBText>().Select(t => t.TextString)));
        }

        // ------------------------------------------------------------------ cadastre

        [Fact]
        public void PSM_KADASTR_GET_NUMS_labels_each_block_with_the_number_of_its_layer()
        {
            // The insert on the L_77_... layer gets the number read from its layer name. The
            // insert on layer 0 cannot be read, so it gets the layer name with a bracketed error
            // text, in colour 1.
            Drawing("LAYER name=L_77_01_0004012_345 handle=21", "BLOCK name=KAD handle=33", "CIRCLE layer=0 handle=34 center=0,0 r=1", "ENDBLOCK",
                "INSERT layer=L_77_01_0004012_345 handle=42 name=KAD pos=50,50", "INSERT layer=0 handle=43 name=KAD pos=0,0");
            Run("PSM_KADASTR_GET_NUMS");
            var t = db.All<DBText>();
            Assert.Equal("77:01:0004012:345", t[0].TextString);
            Assert.Equal("L_77_01_0004012_345", t[0].Layer);
            Assert.Equal("0[ERROR_KADASTR_NUM[0]]", t[1].TextString);
            Assert.Equal(1, t[1].ColorIndex);
        }

        [Fact]
        public void PSM_KADASTR_POLY_FROM_FILE_defines_a_block_of_the_outline_between_the_markers()
        {
            Drawing();
            int k = 0;
            // What the command does with the text of the file KAD.TXT picked in its dialog.
            new psm_cfunc.psm_connamds_F().CreatePL_from_text("Кадастровый номер: 77:01:0004012:345\n1 2 3 4 5\n1 1000.50 2000.25\n2 1010.50 2000.25\n3 1010.50 2010.25\nГосударственный регистратор ФГИС ЕГРН\n",
                "1 2 3 4 5", "ТОЧКИ X Y", "ГОСУДАРСТВЕННЫЙ РЕГИСТРАТОР ФГИС ЕГРН", "ПЕРЕЧЕНЬ КООРДИНАТ ХАРАКТЕРНЫХ", "KAD", ref k);
            var ents = db.All<Entity>("_PSM_KADASTR_KAD_0001");
            Assert.Equal("2000.25,1000.5;2000.25,1010.5;2010.25,1010.5", Pts(ents.OfType<Polyline>().Single()));
            // Three texts, as many as the points read.
            Assert.Equal(3, ents.OfType<DBText>().Count());
        }

        [Fact]
        public void PSM_KADASTR_POLY_FROM_FILE_takes_the_parcel_colours_round_again_after_255()
        {
            Drawing();
            int k = 0;
            // 256 parcels give blocks _0001 to _0256; the 256th gets colour index 2 instead of
            // running past 255.
            new psm_cfunc.psm_connamds_F().CreatePL_from_text(string.Concat(Enumerable.Repeat("1 2 3 4 5\n1 1000 2000\n2 1010 2000\nГосударственный регистратор ФГИС ЕГРН\n", 256)),
                "1 2 3 4 5", "ТОЧКИ X Y", "ГОСУДАРСТВЕННЫЙ РЕГИСТРАТОР ФГИС ЕГРН", "ПЕРЕЧЕНЬ КООРДИНАТ ХАРАКТЕРНЫХ", "KAD", ref k);
            Assert.Equal(2, db.All<Polyline>("_PSM_KADASTR_KAD_0256").Single().ColorIndex);
        }

        // ------------------------------------------------------------------ surfaces

        static piket G(double x, double y, double h) { return new piket(x, y, new descrH(h, "сущ.")); }
        static string Work { get { return obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true); } }

        [Fact]
        public void PSM_TRG_SAVE_TXT_FILE_and_PSM_TRG_SAVE_LOAD_keep_the_triangles_in_the_work_folder()
        {
            Drawing();
            psm_Vars.Treangles.Clear();
            piket p1 = G(0, 0, 100), p2 = G(20, 0, 101), p3 = G(20, 20, 102), p4 = G(0, 20, 103);
            psm_Vars.Treangles.Add(p1.CreateTreang(p1, p2, p3));
            psm_Vars.Treangles.Add(p1.CreateTreang(p1, p3, p4));
            try
            {
                Run("PSM_TRG_SAVE_TXT_FILE");
                // The file has one line per triangle: x;y;h for each of its three corners. Heights
                // have two decimals and a comma mark, as the assertion shows ("100,00").
                string[] l = File.ReadAllLines(Path.Combine(Work, "trgs.txt"));
                Assert.Equal(2, l.Length);
                Assert.Equal(new[] { "0", "0", "100,00", "20", "0", "101,00", "20", "20", "102,00" }, l[0].Split(';'));
                // PSM_TRG_SAVE stores the two current triangles. The list is then replaced by a
                // single triangle, so the count of 2 after PSM_TRG_LOAD shows the stored list came
                // back.
                Run("PSM_TRG_SAVE");
                psm_Vars.Treangles.Clear();
                psm_Vars.Treangles.Add(p1.CreateTreang(p1, p2, p4));
                Run("PSM_TRG_LOAD");
                Assert.Equal(2, psm_Vars.Treangles.Count);
                piket t = psm_Vars.Treangles.Cast<piket>().Last();
                // Two GetBase steps from the last triangle reach its third corner, p4 at 103.
                Assert.Equal(103, t.GetBase().GetBase().H1.H, 6);
            }
            finally { psm_Vars.Treangles.Clear(); }
        }

        [Fact]
        public void PSM_PIKET_REMONT_shows_its_progress_from_its_worker_through_the_window_s_own_thread()
        {
            // a mark with no leader lines gets its xdata all the same; the progress window's text is
            // changed on the thread that made the window, as Windows requires
            Drawing("TEXT layer=0 handle=2A pos=0,0 h=1 text=\"100.00\"");
            psm_Vars.mggtPiketsAll.Clear();
            // The picket's ID matches the handle of the mark text, which ties the picket to that
            // text.
            psm_Vars.mggtPiketsAll.Add(new piket(0, 0, new descrH(100, "сущ.")) { ID = "2A" });
            psm_Vars.Source_Piket_Vectors = new List<piket>();
            new BackgroundProcess.Commands().Initialize();
            // Initialize creates the progress window and keeps it in the private static MyFrm,
            // which is read by reflection.
            var frm = (psm_cfunc.FrmProc)typeof(BackgroundProcess.Commands).GetField("MyFrm", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            var threads = new List<int>();
            frm.label1.TextChanged += (s, e) => threads.Add(System.Threading.Thread.CurrentThread.ManagedThreadId);
            try
            {
                Run("PSM_PIKET_REMONT");
                // Pumps messages for up to 500 × 10 ms = 5 s, or until the window hides, so that
                // updates the worker sends to the window's thread can run.
                for (int i = 0; i < 500 && frm.Visible; i++) { System.Windows.Forms.Application.DoEvents(); System.Threading.Thread.Sleep(10); }
            }
            finally { psm_Vars.mggtPiketsAll.Clear(); }
            // The label changed exactly once, and on this test thread, which is the thread that
            // created the window.
            Assert.Equal(System.Threading.Thread.CurrentThread.ManagedThreadId, Assert.Single(threads));
            Assert.Equal("ОТМЕТКА v 3.0", db.All<DBText>()[0].XData.AsArray()[0].Value);
        }

        // ------------------------------------------------------------------ areas

        [Fact]
        public void PSM_GET_AREA_sums_the_floor_areas_of_the_building_blocks_inside_the_site()
        {
            Drawing("LAYER name=SITE handle=20",
                "BLOCK name=SEC1 handle=30", "LWPOLYLINE layer=0 handle=31 closed=1 pts=0,0;10,0;10,20;0,20", "ENDBLOCK",
                "LWPOLYLINE layer=SITE handle=2A closed=1 pts=-10,-10;100,-10;100,100;-10,100;-10,-10",
                "INSERT layer=0 handle=40 name=SEC1 pos=5,5", "  ATTRIB handle=41 pos=5,5 h=1 tag=ЭТАЖ text=\"5\"");
            // The 10 × 20 outline of SEC1 times its ЭТАЖ attribute of 5 floors gives the floor
            // area 1000. The insert at 5,5 lies inside the site outline 2A.
            Run("PSM_GET_AREA", "#2A", "#40");
            var t = db.All<DBText>().Select(x => x.TextString).ToList();
            Assert.Contains("S[5] = 1000", t);
            Assert.Contains("1000=S-1", t);
            Assert.Contains("Q = 0.0900 Гкал*чS-1", t);
        }

        // ------------------------------------------------------------------ drawing clean-up

        [Fact]
        public void Block_replace_puts_the_first_insert_of_each_listed_name_in_place_of_all_its_copies()
        {
            Drawing("BLOCK name=WELL handle=30", "CIRCLE layer=0 handle=31 center=0,0 r=1", "CIRCLE layer=0 handle=32 center=0,0 r=2", "ENDBLOCK",
                "BLOCK name=WELL_2 handle=33", "CIRCLE layer=0 handle=34 center=0,0 r=3", "CIRCLE layer=0 handle=35 center=0,0 r=4", "ENDBLOCK",
                "INSERT layer=0 handle=40 name=WELL pos=0,0", "INSERT layer=0 handle=41 name=WELL_2 pos=10,10 rot=30");
            string list = Path.Combine(Path.GetTempPath(), "BLOCKS_T.txt");
            // The list names only WELL; the blank line adds no name.
            File.WriteAllLines(list, new[] { "WELL", "" });
            // PSM_BLK_REPLACE with the list picked in its dialog.
            new psm_cfunc.psm_connamds_F().acad_blockReplace(false, list);
            var b = db.All<BlockReference>();
            // The WELL_2 insert is replaced by a WELL insert that keeps its position 10,10 and its
            // rotation of 30° (π/6).
            Assert.Equal(new[] { "WELL", "WELL" }, b.Select(x => x.Name));
            Assert.Equal(10, b[1].Position.X, 9);
            Assert.Equal(Math.PI / 6, b[1].Rotation, 9);
        }

        // ------------------------------------------------------------------ rules

        /// <summary>The rules the commands above rest on: reading coordinates from text, cadastral numbers, areas and volumes.</summary>
        [Collection("drawing")]
        public class Rules
        {
            [Fact]
            public void DelAllSpace_makes_tabs_and_runs_of_spaces_one_space()
            {
                // Both the tab and the run of four spaces become a single space.
                Assert.Equal("1 500.1 300.2", new psm_cfunc.psm_connamds_F().DelAllSpace("1\t 500.1    300.2"));
            }

            [Theory]
            [InlineData("12 2000,5 1000.25", true, 2000.5, 1000.25, 12)]
            [InlineData("12 2000,5", false, 0, 0, 0)]
            [InlineData("н1 2000 1000", false, 0, 0, 0)]
            public void getVals_reads_number_then_two_coordinates_with_either_decimal_mark(string line, bool ok, double a, double b, double n)
            {
                double[] v;
                // The values come back as the two coordinates first and the point number last. A
                // comma works as a decimal mark. A line with only two fields, or with a point
                // number that is not numeric, fails.
                Assert.Equal(ok, new psm_cfunc.psm_connamds_F().getVals(line, out v, ' '));
                if (ok) Assert.Equal(new[] { a, b, n }, v);
            }

            [Theory]
            [InlineData("L_77_01_0004012_345", "77:01:0004012:345")]
            [InlineData("KN_50_12_0000000_7", "50:12:0000000:7")]
            [InlineData("L_77_01", "ERROR_KADASTR_NUM[L_77_01]")]
            public void A_cadastral_number_is_read_from_a_layer_name_as_2_2_7_rest(string layer, string num)
            {
                // KAD_NUN is private, so it is called through reflection. The prefix before the
                // first underscore is dropped and the rest is joined with colons. A name with too
                // few parts gives an error text carrying the layer name.
                var m = typeof(psm_cfunc.psm_connamds_F).GetMethod("KAD_NUN", BindingFlags.NonPublic | BindingFlags.Instance);
                Assert.Equal(num, m.Invoke(new psm_cfunc.psm_connamds_F(), new object[] { layer }));
            }

            [Fact]
            public void A_square_of_the_cartogram_takes_its_area_and_the_mean_working_mark_of_its_nodes()
            {
                // quadro at 0,0 with side 20 makes a 20 × 20 square, area 400.
                var sq = cartogramma_Earth_AutoCAD.acadfunc.quadro(0, 0, 20);
                Assert.Equal(400, cartogramma_Earth_AutoCAD.Figura.PlArea(new List<Polyline> { sq }), 9);
                var n = new List<piket> { new piket(0, 0), new piket(1, 0), new piket(2, 0) };
                n[0].H1 = new descrH(100, ""); n[0].H2 = new descrH(101, "");
                n[1].H1 = new descrH(100, ""); n[1].H2 = new descrH(99, "");
                n[2].H1 = new descrH(100, "");
                // Nodes without both levels are left out: (1 - 1) / 2.
                Assert.Equal(0, cartogramma_Earth_AutoCAD.Figura.MeanDH(n), 9);
                n[1].H2 = new descrH(102, "");
                // Node 0 rises 1 and node 1 now rises 2. Node 2 still has no H2 and is left out,
                // so the mean is (1 + 2) / 2 = 1.5.
                Assert.Equal(1.5, cartogramma_Earth_AutoCAD.Figura.MeanDH(n), 9);
            }

            [Fact]
            public void A_beam_above_a_route_deeper_than_2_m_is_chosen_by_the_band_of_the_route_and_of_the_access_height()
            {
                var b = psm_cfunc.psm_contructions_elements.CreateBeam(1.5, 2.5);
                Assert.Equal(new[] { 9, 2500, 300 }, new[] { b.Num, b.Len, b.H });
                b = psm_cfunc.psm_contructions_elements.CreateBeam(2.5, 3.5);
                Assert.Equal(new[] { 6, 4000, 350 }, new[] { b.Num, b.Len, b.H });
            }
        }

    }
}
