/*
 * Runs commands from the plug-in assembly against a fresh temporary copy of an example drawing,
 * feeding prompt answers through the shared Answers helper. Each test then checks the drawing's
 * entities, the clipboard, files written to disk, or message texts gathered by
 * Routes005Tests.MessageReader. The constructor and Dispose both reset the kernel's static route
 * state, so routes loaded by one test in the "drawing" collection do not carry into the next. Run
 * finds the command method by name and installs a message filter that types a path into any file
 * dialog. It also adds an Idle handler that closes any other visible modal form, invokes the
 * method, pumps pending messages, and then detaches both. Some tests call private members such as
 * psm_cover.sborka through reflection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using obmevel.psm_knl.psm_Global;
using obmevel.psm_knl.psm_Kernel;
using Xunit;
using static cs_tests.Drawings;

namespace cs_tests
{
    /// <summary>
    /// 005/002 commands of examples/misc005.script.txt not tested elsewhere, each typed with the script's
    /// answers on a copy of examples/misc005.dwg.txt. File dialogs are answered from a message filter (it
    /// sees them before the other classes' closers); message box texts are read from the collection's
    /// Routes005Tests.MessageReader, the boxes closed only while the command runs.
    /// </summary>
    [Collection("drawing")]
    public class Misc005bTests : IDisposable
    {
        /// <summary>
        /// Covers every member kind, so one value reaches FileDialog's non-public field and method,
        /// the dialog form's private owner field, and the private static sborka.
        /// </summary>
        static readonly BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance;
        /// <summary>
        /// The copy opened for this test; assertions query it with db.All&lt;T&gt; after each
        /// command has run.
        /// </summary>
        readonly Database db;

        public Misc005bTests()
        {
            // A new GUID name per test means each test edits its own copy and the example file
            // itself is never written.
            string f = Path.Combine(Path.GetTempPath(), "misc005_" + Guid.NewGuid().ToString("N") + ".dwg");
            File.Copy(Path.Combine(Examples, "misc005.dwg.txt"), f);
            // An empty database with no document attached; ReadDwgFile then fills it from the
            // copy.
            db = new Database(false, true);
            db.ReadDwgFile(f, FileShare.Read, false, null);
            db.OpenDocument(f);
            // Some tests leave a route active, for example through acadnet_load_comms, so the
            // route list and active route start empty here.
            psm_Vars.PrTrasses = new Trasses(false);
            psm_Vars.ActiveTrassa = null;
            // MessageReader is shared by the collection; clearing it lets Single and Last see only
            // this test's boxes.
            Routes005Tests.MessageReader.Messages.Clear();
        }
        /// <summary>
        /// Repeats the constructor's reset, so a route changed during the test (such as INDEX_PIK
        /// on the active route) does not outlive it.
        /// </summary>
        public void Dispose() { psm_Vars.PrTrasses = new Trasses(false); psm_Vars.ActiveTrassa = null; }

        /// <summary>Types the command with its prompt answers, as the runner does; a file dialog takes file.</summary>
        static void Run(string command, string file, params string[] answers)
        {
            // Answers are queued before the invoke because the command reads them from its prompts
            // while it runs.
            Answers(answers);
            // Finds the method carrying this command name in the assembly that holds
            // Panel_commands.
            MethodInfo m = Command(command, typeof(ixvadex.Panel_commands).Assembly);
            // The filter keeps the path only until it has answered one dialog; a null file leaves
            // every dialog to the Idle closer.
            var filter = new FileAnswer { File = file };
            // Idle fires once the message queue is empty. The filter sees a file dialog's messages
            // first, so the dialog gets its name before this handler would close it.
            EventHandler close = (s, e) => { foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal && f.Visible).ToList()) f.Close(); };
            Application.AddMessageFilter(filter);
            Application.Idle += close;
            // Instance commands get an instance made with non-public constructors allowed.
            // DoEvents runs any queued messages while the filter and closer are still attached.
            // The finally block detaches both even when the command throws, so later tests start
            // without them.
            try { m.Invoke(m.IsStatic ? null : Activator.CreateInstance(m.DeclaringType, true), null); Application.DoEvents(); }
            finally { Application.Idle -= close; Application.RemoveMessageFilter(filter); }
        }

        /// <summary>
        /// A message filter, so it runs on every message before dispatch and can fill in a file
        /// dialog as soon as the dialog's form appears.
        /// </summary>
        class FileAnswer : IMessageFilter
        {
            internal string File;
            public bool PreFilterMessage(ref Message msg)
            {
                // A file dialog shows as a modal form whose private "owner" field holds the
                // FileDialog; other modal forms fail the pattern match and are left to the Idle
                // closer.
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(x => x.Modal && x.Visible).ToList())
                    if (File != null && f.GetType().GetField("owner", Any)?.GetValue(f) is FileDialog d)
                    {
                        ((ComboBox)typeof(FileDialog).GetField("fileNameComboBox", Any).GetValue(d)).Text = File;
                        // Cleared before the button is pressed, so a second dialog in the same
                        // command is not answered with the same path.
                        File = null;
                        // Calling the private click handler accepts the typed name as if the Open
                        // or Save button had been pressed.
                        typeof(FileDialog).GetMethod("OnClickOpenSaveButton", Any).Invoke(d, new object[] { null, EventArgs.Empty });
                    }
                // Returning false passes every message on to normal dispatch; the filter only
                // watches.
                return false;
            }
        }

        [Fact]
        public void PSM_METALL_labels_the_mean_depth_between_the_red_and_the_last_polyline_every_step()
        {
            // "2" answers the step prompt. Labels then stand 2 units apart, at X = 1302, 1304,
            // 1306 and 1308, and their values grow by about 0.125 each step.
            Run("PSM_METALL", null, "2");
            Assert.Equal(new[] { "3.05", "3.18", "3.3", "3.43" }, db.All<DBText>().Where(t => t.Height == 0.25).Select(t => t.TextString));
            // Only lines above Y = 100 are the ones the command drew at the labels.
            Assert.Equal(new[] { 1302.0, 1304, 1306, 1308 }, db.All<Line>().Where(l => l.StartPoint.Y > 100).Select(l => l.StartPoint.X));
        }

        [Fact]
        public void PSM_PIKET_EDIT_ML_writes_the_pickets_and_pipe_levels_of_route_60_into_the_leaders_at_its_ends()
        {
            // Settings load only when no earlier test has loaded them, with the same argument the
            // plug-ins use.
            if (psm_Vars.psmSettings == null) psm_Vars.psmSettings = obmevel.psm_knl.psm_function_system.sys_Load_Settings("1");
            // The setting is switched on for this run and switched back in the finally block, so
            // other tests keep the default.
            psm_Vars.psmSettings.Oforml_Piket_otmOut = "Да";
            try { Run("PSM_PIKET_EDIT_ML", null, "#A0"); }
            finally { psm_Vars.psmSettings.Oforml_Piket_otmOut = "Нет"; }
            // Leaders keyed by handle, so each assertion names the leader at one end of route 60.
            var ml = db.All<MLeader>().ToDictionary(m => m.Handle.ToString(), m => m.MText.Contents);
            // The pipe top: 121.9 at its start, 121.5 at its end, plus half of 800.
            Assert.EndsWith(";ПК0\r\n122,30в.тр.", ml["A0"]);
            // At the end leader the pipe top is 121.5 + 0.4 = 121.90, written with a comma and two
            // decimals.
            Assert.EndsWith(";ПК1\r\n121,90в.тр.", ml["A1"]);
            // One summary box reports the count of leaders changed, here the two at the route's
            // ends.
            Assert.StartsWith("Изменено 2 мультивыносок", Routes005Tests.MessageReader.Messages.Single());
        }

        [Fact]
        public void PSM_PIKET_EDIT_ML_stacks_the_route_index_after_a_closed_width_code()
        {
            if (psm_Vars.psmSettings == null) psm_Vars.psmSettings = obmevel.psm_knl.psm_function_system.sys_Load_Settings("1");
            // Loads the active document's routes. The next line dereferences ActiveTrassa, so this
            // load must leave a route active.
            psm_cfunc.dwg_loader.acadnet_load_comms(Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument);
            psm_Vars.ActiveTrassa.INDEX_PIK = "А";
            Run("PSM_PIKET_EDIT_ML", null, "#A0");
            // \S…^; is the MText stack code, putting the index "А" above an empty lower part. It
            // must come after the \Q, \W and \H codes, and the group closes with "}".
            Assert.Contains(@"ПК0{\Q15;\W0.7;\H0.6x;\SА^;}", db.All<MLeader>().Single(m => m.Handle.ToString() == "A0").MText.Contents);
        }

        [Fact]
        public void PSM_ML_COPY_draws_a_leader_with_the_text_of_the_picked_MText()
        {
            // Two points place the leader, #A2 picks the MText whose text is copied, and *cancel*
            // ends the command's loop.
            Run("PSM_ML_COPY", null, "1100,-30", "1105,-25", "#A2", "*cancel*");
            MLeader m = db.All<MLeader>().Last();
            Assert.Equal("В1 ПЭ 110", m.MText.Contents);
            // The first vertex of the leader's first line is the first answered point, 1100,-30.
            Assert.Equal(-30, m.GetVertex(0, 0).Y);
        }

        [Fact]
        public void PSM_SET_LEN_scales_the_one_pipe_route_to_the_length_about_its_node()
        {
            Run("PSM_SET_LEN", null, "50", "1");
            // The route polyline ends 50 units long, the length answered first.
            Assert.Equal("1150,0;1200,0", Pts(db.All<Polyline>().Single(p => p.Handle.ToString() == "60")));
        }

        [Fact]
        public void PSM_KADASTR_POINTS_labels_the_points_outlines_the_plot_and_tables_its_coordinates()
        {
            // Answer order follows the command's prompts: a mode, two numbers, three point pairs
            // for labels, then more picks and points, each group ended by *cancel*.
            Run("PSM_KADASTR_POINTS", null, "т", "1", "1", "600,0", "605,5", "620,0", "625,5", "620,20", "625,25", "*cancel*",
                "610,10", "615,15", "#4F", "*cancel*", "650,0", "*cancel*", "*cancel*", "*cancel*");
            // The first two leaders belong to the drawing, so Skip(2) leaves only the ones this
            // command added. The plot is the triangle 600,0 / 620,0 / 620,20, whose area is 20 ×
            // 20 / 2 = 200.
            Assert.Equal(new[] { "т1", "т2", "т3", "ЗУ1 (200.00 м2)" }, db.All<MLeader>().Skip(2).Select(m => m.MText.Contents));
            // The outline is the polyline drawn in colour 77; its vertices run back from т3 to т1.
            Assert.Equal("620,20;620,0;600,0", Pts(db.All<Polyline>().Single(p => p.ColorIndex == 77)));
            Table t = db.All<Table>().Single();
            Assert.Equal("77:01:0004012:345", t.Cells[1, 1].Contents[0].TextString.Trim());
            // Row 5 holds point т2, with its Y of 0.00 before its X of 620.00.
            Assert.Equal(new[] { "т2", "0.00", "620.00" }, Enumerable.Range(0, 3).Select(c => t.Cells[5, c].Contents[0].TextString));
        }

        [Fact]
        public void PSM_CIR_ANG_and_PSM_TEST_GET_XY_show_the_half_angle_of_the_centres_and_the_first_vertex()
        {
            Run("PSM_CIR_ANG", null, "#40", "#41");
            Run("PSM_TEST_GET_XY", null, "#46");
            // Both commands report through message boxes, so the two texts arrive in run order.
            Assert.Equal(new[] { "22.5", "x = 0" }, Routes005Tests.MessageReader.Messages);
        }

        [Fact]
        public void PSM_PL_GET_COORD_puts_the_picked_polylines_into_the_clipboard_as_arrays()
        {
            Run("PSM_PL_GET_COORD", null, "#46", "#47", "*cancel*");
            // Each vertex is written as x,y,z followed by a comma and CRLF, and each picked
            // polyline becomes its own numbered array.
            Assert.Equal("double[] arr1 = {0,100,0,\r\n30,140,0,\r\n};\r\ndouble[] arr2 = {30,140,0,\r\n60,140,0,\r\n60,100,0,\r\n};\r\n", Clipboard.GetText());
        }

        [Fact]
        public void PSM_EXPORT_COORDS_writes_the_vertices_to_the_file_picked()
        {
            // A fresh temporary path that the filter types into the save dialog.
            string f = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".txt");
            Run("PSM_EXPORT_COORDS", f, "#4A");
            // The closed outline's first vertex is written again at the end, giving five rows for
            // four corners.
            Assert.Equal("200,0\r\n300,0\r\n300,50\r\n200,50\r\n200,0\r\n", File.ReadAllText(f));
        }

        [Fact]
        public void PSM_POLY_FROM_FILE_XY_and_YX_draw_the_outline_of_the_file_picked()
        {
            // A full path, because the text goes straight into the dialog's file-name box.
            string f = Path.GetFullPath(Path.Combine(Examples, "misc005_xy.txt"));
            Run("PSM_POLY_FROM_FILE_XY", f);
            Run("PSM_POLY_FROM_FILE_YX", f);
            // The drawing already holds 13 polylines, so only the two outlines drawn here remain
            // after the skip.
            var p = db.All<Polyline>().Skip(13).Select(Pts);
            // The YX command reads the same file with its columns swapped, so each point comes out
            // mirrored.
            Assert.Equal(new[] { "340.2,530.1;340.2,500.1;300.2,500.1", "530.1,340.2;500.1,340.2;500.1,300.2" }, p);
        }

        [Fact]
        public void PSM_TXT_DIF_and_PSM_TXT_OTM_rewrite_the_depth_and_the_network_mark_that_disagree()
        {
            Run("PSM_TXT_DIF", null, "#54", "#55", "#56", "*cancel*");
            Run("PSM_TXT_OTM", null, "#57", "#58", "#59", "*cancel*");
            // Texts are keyed by position, because the commands rewrite texts in place.
            var t = db.All<DBText>().ToDictionary(x => x.Position.X + "," + x.Position.Y, x => x.TextString);
            // The rewritten values use a comma as the decimal separator.
            Assert.Equal("1,9", t["800,-4"]);
            Assert.Equal("123,50", t["820,-2"]);
        }

        [Fact]
        public void PSM_MAKE_STRUCT_LINE_marks_the_crossings_of_the_layer_s_lines_in_order_of_colour()
        {
            Run("PSM_MAKE_STRUCT_LINE", null, "#5A", "#5D");
            // Crossing marks are circles of radius 0.2; along the line, X rises with the colour
            // index of the line crossed.
            Assert.Equal(new[] { "900/1", "910/2", "920/3" }, db.All<Circle>().Where(c => c.Radius == 0.2).Select(c => c.Center.X + "/" + c.ColorIndex));
        }

        [Fact]
        public void PSM_SUBS_draws_the_common_part_of_the_two_outlines()
        {
            Run("PSM_SUBS", null, "#5E", "#5F");
            // The common part is drawn in colour 5 as the 10 × 10 square from 1010,10 to 1020,20.
            Assert.Equal("1010,10;1020,10;1020,20;1010,20", Pts(db.All<Polyline>().Single(p => p.ColorIndex == 5)));
        }

        [Fact]
        public void PSM_TRG_SAVE_TXT_FILE_RED_and_PSM_ZIP_write_out_the_triangles()
        {
            // Three pickets with levels 100, 101 and 102 forming one triangle.
            piket p1 = P(0, 0, 100, "1"), p2 = P(20, 0, 101, "2"), p3 = P(20, 20, 102, "3");
            // These are static kernel lists, so they are emptied before use, and the triangle
            // lists again afterwards.
            psm_Vars.RedTreangles.Clear(); psm_Vars.Treangles.Clear(); psm_Vars.mggtPiketsAll.Clear();
            psm_Vars.RedTreangles.Add(p1.CreateTreang(p1, p2, p3));
            psm_Vars.Treangles.Add(p1.CreateTreang(p1, p2, p3));
            try { Run("PSM_TRG_SAVE_TXT_FILE_RED", null); Run("PSM_ZIP", null); }
            finally { psm_Vars.RedTreangles.Clear(); psm_Vars.Treangles.Clear(); }
            // The kernel's work folder, into which the save command writes TRGS_1.txt.
            string work = obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true);
            Assert.Equal("0;0;100,00;20;0;101,00;20;20;102,00;белый;щебень", File.ReadAllLines(Path.Combine(work, "TRGS_1.txt")).Single());
            // "0\n" + "1\n1|2|3": its length, packed and unpacked.
            string m = Routes005Tests.MessageReader.Messages.Single();
            // 9 is 2 characters for "0\n" plus 7 for "1\n1|2|3"; the same length appears before
            // and after the packed text.
            Assert.StartsWith("[9]\n", m);
            Assert.EndsWith("\n[9]", m);
        }
        /// <summary>
        /// A picket with an ID and a level, built the way the triangle tests need it.
        /// </summary>
        static piket P(double x, double y, double h, string id) { return new piket(x, y, new descrH(h, "сущ.")) { ID = id }; }

        [Fact]
        public void IXVADEX_POLY_LOT_and_COVER_draw_the_3d_polyline_the_tray_and_the_grid_of_covers()
        {
            // Three 3D points, then an empty answer to end the polyline.
            Run("IXVADEX_POLY", null, "0,200,1", "10,200,2", "10,210,3", "");
            Run("IXVADEX_LOT", null);
            Run("IXVADEX_COVER", null);
            var p = db.All<Polyline3d>().Single();
            Assert.Equal(3, p.EndPoint.Z);
            Assert.Equal(10, p.EndPoint.X);
            var b = db.All<BlockReference>().Where(x => x.Name.StartsWith("IXVADEX_")).ToList();
            Assert.Equal("IXVADEX_VDS_LOTOK_450", b[0].Name);
            // A row of grating covers, then one row for each of 3 radii x 4 overlaps with the 5 types across.
            Assert.Equal(1 + 4 + 12 * 5, b.Count);
            Assert.Equal("IXVADEX_COVER_RESH_IMG_RESH_UHO_0_PETL_0", b[1].Name);
            // The last cover reference sits lowest, at Y = -9600.
            Assert.Equal(-9600, b.Last().Position.Y);
        }

        [Fact]
        public void A_lettered_cover_of_psm_cover_without_an_ornament_has_its_base_and_the_grating_none()
        {
            // sborka is private, so it is found by name on psm_cover and invoked with a letter
            // code and the fixed arguments 2, 0, 0.
            MethodInfo sborka = typeof(psm_cfunc.acad_lib).Assembly.GetType("psm_cfunc.psm_cover").GetMethod("sborka", Any);
            Func<string, List<string>> parts = litera =>
                db.All<BlockReference>(((BlockReference)sborka.Invoke(null, new object[] { litera, 2, 0, 0 })).Name).Select(b => b.Name).ToList();
            Assert.Contains("IXVADEX_COVER_BASE_ELEM_", parts("Д"));
            Assert.DoesNotContain("IXVADEX_COVER_BASE_ELEM_", parts("РЕШ"));
        }

        [Fact]
        public void The_text_style_reader_lists_the_styles_of_the_drawing()
        {
            var tss = new List<TextStyleTableRecord>();
            // The same closer Run uses, without a file filter, because the reader shows a message
            // box listing the styles.
            EventHandler close = (s, e) => { foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal && f.Visible).ToList()) f.Close(); };
            Application.Idle += close;
            try { new psm_cfunc.psm_connamds_F().acadnet_getList_TT(db, ref tss); }
            finally { Application.Idle -= close; }
            Assert.Equal(new[] { "Standard" }, tss.Select(t => t.Name));
            // The box text is a fixed prefix followed by each style name and a newline.
            Assert.Equal("текстовые стилиStandard\n", Routes005Tests.MessageReader.Messages.Last());
        }

    }
}
