/*
 * Calls the commands and helper methods of the renrolia assembly's acad_commands class by
 * reflection on a Civil 3D drawing loaded from test data. Prompt answers are queued through
 * Answers, and a file name for open-file dialogs is set in FileAnswer. One Idle handler, attached
 * by the first test constructed, answers file dialogs; it records the text of other modal forms
 * that have a msgbox_text field and closes them, so Messages keeps the texts in the order shown.
 * Each test reloads the drawing and makes a fresh command instance. The last tests call the typing
 * helpers directly, pinning the rules with worked numbers.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using Xunit;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using static cs_tests.Drawings;

namespace cs_tests
{
    /// <summary>
    /// 006 renrolia: the Civil 3D commands run on the drawing data/renrolia006/civil.txt (a sewer network К1 of five
    /// structures, a crossing pipe of К2_ОС, two alignments with profile views, a TIN surface z = 102 + 0.01x + 0.02y,
    /// labels, covers, elbow and borehole blocks), prompts answered as the runner answers them.
    /// </summary>
    [Collection("drawing")]
    public class Renrolia006Tests
    {
        /// <summary>
        /// The data folder is reached from the test assembly's folder: one level up, then
        /// tests/cs_tests/data.
        /// </summary>
        static readonly string Data = Path.Combine(Path.GetDirectoryName(typeof(Renrolia006Tests).Assembly.Location), "..", "tests", "cs_tests", "data", "renrolia006");
        /// <summary>
        /// The type is looked up with throwOnError set, so a missing class fails every test at type
        /// initialisation rather than with a null.
        /// </summary>
        static readonly Type Cmds = Assembly.Load("renrolia").GetType("renrolia.acad_commands", true);
        /// <summary>Texts of the message boxes shown (closed at once, as the runner's --autoclose does).</summary>
        static readonly List<string> Messages = new List<string>();
        /// <summary>The file name an open-file dialog is answered with.</summary>
        static string FileAnswer;
        /// <summary>
        /// Static, like the handler it guards: the Idle handler is attached once and stays attached
        /// for the rest of the run.
        /// </summary>
        static bool closer;

        /// <summary>
        /// The instance on which instance commands are invoked; static ones are invoked with a null
        /// target.
        /// </summary>
        readonly object cmds;
        readonly Database db;

        public Renrolia006Tests()
        {
            if (!closer)
            {
                closer = true;
                System.Windows.Forms.Application.Idle += (s, e) =>
                {
                    // The open forms are copied first, because closing a form changes OpenForms
                    // during the loop.
                    foreach (var f in System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().ToList())
                        if (f.Modal && f.Visible)
                        {
                            // A file dialog's modal form keeps its FileDialog in a private "owner"
                            // field. Forms without the field give null and are treated as plain
                            // boxes.
                            var owner = f.GetType().GetField("owner", BindingFlags.NonPublic | BindingFlags.Instance);
                            var dlg = owner == null ? null : owner.GetValue(f) as System.Windows.Forms.FileDialog;
                            if (dlg != null && FileAnswer != null)
                            {
                                ((System.Windows.Forms.ComboBox)typeof(System.Windows.Forms.FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(dlg)).Text = FileAnswer;
                                typeof(System.Windows.Forms.FileDialog).GetMethod("OnClickOpenSaveButton", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(dlg, new object[] { null, EventArgs.Empty });
                                // A file dialog is not closed here; pressing its button ends it.
                                // FileAnswer stays set, so every file dialog in the test gets the
                                // same name.
                                continue;
                            }
                            // Only forms with a msgbox_text field add a text. Other modal forms
                            // are still closed.
                            var text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                            if (text != null) Messages.Add((string)text.GetValue(f));
                            f.Close();
                        }
                };
            }
            // Both fields are static and shared with the handler, so each test starts them empty.
            Messages.Clear();
            FileAnswer = null;
            db = new Database(false, true);
            db.ReadDwgFile(Path.Combine(Data, "civil.txt"), FileShare.Read, false, null);
            // Opened under a fixed .dwg name, although the data is read from civil.txt.
            db.OpenDocument("civil.dwg");
            // A new command object per test, made with a non-public constructor allowed.
            cmds = Activator.CreateInstance(Cmds, true);
        }

        object Call(string name, params object[] args)
        {
            // Matches on name and argument count only, so two overloads with the same count would
            // make Single throw.
            var m = Cmds.GetMethods(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static)
                .Single(x => x.Name == name && x.GetParameters().Length == args.Length);
            // For ref and out parameters, reflection writes the results back into args;
            // SelectTypeCol_2 and ColsIndivid are checked that way.
            return m.Invoke(m.IsStatic ? null : cmds, args);
        }
        /// <summary>
        /// A network part or alignment found by name; Single throws when the name is absent or
        /// repeated.
        /// </summary>
        T Get<T>(string name) where T : Feature { return db.All<T>().Single(f => f.Name == name); }
        static string Work { get { return obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true); } }
        /// <summary>
        /// The positions file is read as Windows-1251, so the Cyrillic well names compare as
        /// written.
        /// </summary>
        static string[] Positions() { return File.ReadAllLines(Path.Combine(Work, "positions_test_01.txt"), Encoding.GetEncoding(1251)); }

        // ------------------------------------------------------------------ well types

        [Fact]
        public void PSM_CIVIL_VDS_COL_TYPE_types_the_labelled_wells_from_their_covers()
        {
            // Cancels the first pick, then picks the surface and the label text.
            Answers("*cancel*", "#100", "#501");
            Call("COMM_VDS_CALC_TYPE");
            string[] rows = File.ReadAllLines(Path.Combine(Work, "positions_test_02.txt"), Encoding.GetEncoding(1251));
            Assert.Equal(4, rows.Length);   // К1-4 (pipes at 34°) is individual, ДК-1 has no label
            Assert.StartsWith("К1\tК1-1\tКЛ-20\tПК-20\t300x1+150x1+100x1\t", rows[0]);
            Assert.Contains("\t102007\t30,0\tgreen\t101993", rows[0]);   // ground at the two cover points, cover turned 30°
            Assert.StartsWith("К1\tК1-5\tВД-8\t", rows[3]);   // label with "Р"
            // Typed wells get circles on the layer named after the network and type, here at X =
            // 0, 50 and 80.
            Assert.Equal(new[] { 0.0, 50, 80 }, db.All<Circle>().Where(c => c.Layer == "К1_КЛ-20").Select(c => c.Center.X));
        }

        [Fact]
        public void PSM_CIVIL_KAN_COL_TYPE_types_every_sewer_well_from_the_surface()
        {
            // One surface pick for each of the two runs.
            Answers("#100", "#100");
            Call("COMM_KAN_CALC_TYPE");
            Call("COMM_KAN_CALC_TYPE");   // a second run counts afresh
            string[] rows = Positions();
            Assert.Equal(4, rows.Length);
            Assert.Equal("К1\tК1-1\tКЛ-15\tПК-15\t2,75\t00000\t00000\t98900\t90,0\t98460\t00000\t102000\t9999,0\tasfalt\t102000", rows[0]);   // top 0.54 below the pipe axis
            // Four typed wells over two runs give 8 circles: the positions file is rewritten, but
            // the circles add up.
            Assert.Equal(8, db.All<Circle>().Count(c => c.Layer == "К1_КЛ-15"));
            Assert.Contains("К1\t\nиндивид.\t2\n", System.Windows.Forms.Clipboard.GetText());   // К1-4 and ДК-1
        }

        [Fact]
        public void PSM_CIVIL_KAN_COL_TYPE_counts_the_15_wells_under_the_20_names_in_the_section_totals()
        {
            Get<Pipe>("Т-4").StartPoint = new Autodesk.AutoCAD.Geometry.Point3d(100, 60, 101.5);   // К1-5 2.7 m deep: ВГ-15
            Answers("#100");
            Call("COMM_KAN_CALC_TYPE");
            Assert.Contains("К1\t\nиндивид.\t2\nКЛ-20\t3\nВГ-20\t1\nВД-8\t0\n", System.Windows.Forms.Clipboard.GetText());
            Assert.Contains("ВГ-20\t1\nКЛ-20\t3\n", System.Windows.Forms.Clipboard.GetText());   // as the overall totals
        }

        [Fact]
        public void PSM_CIVIL_VDS_COL_TYPE_PIPE_AXIS_places_the_cover_template_turned_along_the_pipes()
        {
            // Picks the cover template, the surface and the label text.
            Answers("#611", "#100", "#501");
            Call("COMM_VDS_CALC_TYPE_AXE");
            // The template block in the data lies at a negative X, so only the copies placed by
            // the command remain.
            var covers = db.All<BlockReference>().Where(b => b.Layer == "ШАБЛОН" && b.Position.X > -1).ToList();
            Assert.Equal(4, covers.Count);
            Assert.Equal(270, covers[0].Rotation * 180 / Math.PI, 6);   // one pipe to the east: 0 + 90 + 180
            // The bisector of 180° and 53.13° is (180 + 53.13) / 2 = 116.565; adding 180 gives
            // 296.565.
            Assert.Equal(296.565, covers[1].Rotation * 180 / Math.PI, 3);   // between 180° and 53.13°, + 180
            Assert.StartsWith("К1\tК1-1\tКЛ-20\t", Positions()[0]);
        }

        [Fact]
        public void PSM_CIVIL_KAN_COL_TYPE_PIPE_AXIS_takes_the_inverts_at_the_pipe_axes()
        {
            Answers("#100");
            Call("COMM_KAN_CALC_TYPE_AXE");
            // Taking the inverts at the pipe axes raises the level from 98900 to 99000, so the
            // depth drops from 2,75 to 2,65.
            Assert.Equal("К1\tК1-1\tКЛ-15\tПК-15\t2,65\t00000\t00000\t99000\t90,0\t98460\t00000\t102000\t9999,0\tasfalt\t102000", Positions()[0]);
        }

        [Fact]
        public void VELSANIX_COLS_LIST_lists_the_wells()
        {
            Call("GET_COL_REG");
            // The register counts 6 wells, one more than the four typed by the other commands.
            Assert.Equal("Реестр из 6 колодцев в буфере обмена", Messages.Single());
            var pipes = db.All<Pipe>();
            // The lowest level among the pipes connected to К1-2.
            Assert.Equal(98.5, (double)Call("get_civil_getminH", Get<Structure>("К1-2"), pipes));
            // К1-1 has a single pipe, and its angle comes out as a quarter turn.
            Assert.Equal(Math.PI / 2, (double)Call("get_civil_angel_typeVallevo", Get<Structure>("К1-1"), pipes), 9);
        }

        [Fact]
        public void VELSANIX_COL_TYPE_defines_a_block_for_each_well()
        {
            Call("COMM_MAKE_VALLEVO_TYPE");
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var bt = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead);
                // Block names join a prefix, the network and a three-digit well number taken after
                // the dash, as in К1-1 → _ИКП_К1_001.
                Assert.True(bt.Has("_ИКП_К1_001") && bt.Has("_ИКП_К1_005") && bt.Has("_ИКП_ДК_001"));
            }
        }

        [Fact]
        public void PSM_CIVIL_COL_and_VELSANIX_COL_3D_place_the_well_drawings_of_the_work_folder()
        {
            string res = Path.Combine(Work, "RESOURCES");
            var made = new List<string>();
            // Copies the test drawings into the work folder without overwriting any there, and
            // records only the copies so the finally block deletes just those.
            foreach (string f in Directory.GetFiles(Path.Combine(Data, "RESOURCES"), "*", SearchOption.AllDirectories))
            {
                string to = Path.Combine(res, f.Substring(Path.Combine(Data, "RESOURCES").Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(to));
                if (!File.Exists(to)) { File.Copy(f, to); made.Add(to); }
            }
            try
            {
                Call("COMM_MAKE_VALLEVO");
                // "Да" answers the 3D command's prompt.
                Answers("Да");
                Call("COMM_MAKE_VALLEVO_3D");
            }
            finally { foreach (string f in made) File.Delete(f); }
            var ins = db.All<BlockReference>().Where(b => b.Name.StartsWith("_ИКП_К1_002")).ToList();
            Assert.Equal(new[] { "_ИКП_К1_002", "_ИКП_К1_002_3D" }, ins.Select(b => b.Name));
            // Both the plan and the 3D reference of К1-2 sit at the well, 50,0.
            Assert.True(ins.All(b => b.Position.X == 50 && b.Position.Y == 0));
            // Only the 3D reference is turned, by 30°.
            Assert.Equal(30, ins[1].Rotation * 180 / Math.PI, 6);
            Assert.Contains("Расставлены колодцы из файлов:  1 шт.", Messages[0]);
        }

        [Fact]
        public void PSM_CIVIL_COL_lists_the_wells_whose_drawings_are_not_both_found()
        {
            string kj = Path.Combine(Work, "RESOURCES", "Камеры", "КЖ", "КЖ ПЛАН К1-003.dwg");   // К1-3 has its structural drawing alone
            Directory.CreateDirectory(Path.GetDirectoryName(kj));
            File.Copy(Path.Combine(Data, "RESOURCES", "Камеры", "КЖ", "КЖ ПЛАН К1-002.dwg"), kj);
            try { Call("COMM_MAKE_VALLEVO"); }
            finally { File.Delete(kj); }
            // The report lists wells for which both drawings were not found.
            Assert.Contains("Не были расставлены колодцы: \n_ИКП_К1_001;", Messages.Last());   // К1-1 has none
            Assert.Contains("_ИКП_К1_003;", Messages.Last());
        }

        // ------------------------------------------------------------------ covers and blocks

        [Fact]
        public void PSM_CIVIL_COVER_MOVE_puts_the_cover_on_the_well()
        {
            // Picks the cover and the well, then *cancel* ends the loop.
            Answers("#612", "#306", "*cancel*");
            Call("COMM_COVER_PNT");
            var covers = db.All<BlockReference>().Where(b => b.Layer == "КРЫШКИ").ToList();
            Assert.Equal(200, covers.Single().Position.X);
            Assert.Equal(0, covers.Single().Position.Y);
        }

        [Fact]
        public void PSM_ROT_PI_turns_the_block_half_a_turn_and_marks_it()
        {
            Answers("#613", "*cancel*");
            Call("COMM_ENT_ROT_180");
            var arrow = db.All<BlockReference>().Single(b => b.Name == "ARROW");
            // A half turn from 15° gives 195°.
            Assert.Equal(195, arrow.Rotation * 180 / Math.PI, 6);
            // The turned block is marked with a circle of radius 3 in colour 82.
            Assert.Contains(db.All<Circle>(), c => c.ColorIndex == 82 && c.Radius == 3);
        }

        [Fact]
        public void PSM_CIVIL_COL_TO_ACAD_marks_each_well_on_its_own_layer()
        {
            Call("COMM_CIVIL_COL_TO_ACAD");
            // Each of the 6 wells gets a circle on a layer named network@well.
            Assert.Equal(6, db.All<Circle>().Count(c => c.Layer.StartsWith("К1@")));
            Assert.Contains(db.All<Circle>(), c => c.Layer == "К1@К1-3" && c.Center.X == 80);
        }

        [Fact]
        public void Block_selection_takes_the_blocks_of_the_name_asked_or_every_block()
        {
            var ents = new List<Entity>();
            // An empty block name selects every block reference, while "ARROW" selects only that
            // block.
            Call("acadnet_select", db, "", "BLK_REF", "ARROW", ents);
            Assert.Equal(new[] { "ARROW" }, ents.Select(e => ((BlockReference)e).Name));
            ents.Clear();
            Call("acadnet_select", db, "", "BLK_REF", "", ents);
            Assert.Equal(db.All<BlockReference>().Count, ents.Count);
        }

        [Fact]
        public void VELSANIX_COL_TYPE_skips_a_well_whose_name_has_no_dash()
        {
            // The dashless name drops К1-1, but the command still defines the blocks of the other
            // wells.
            Get<Structure>("К1-1").Name = "К11";
            Call("COMM_MAKE_VALLEVO_TYPE");
            using (var tr = db.TransactionManager.StartTransaction())
                Assert.True(((BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead)).Has("_ИКП_К1_005"));
        }

        /// <summary>
        /// VELSANIX_COL_3D with the rotations drawing of the data and the given drawings (a path under BODY_3D, then
        /// its text) in the work folder, whose centre drawings folder may be empty.
        /// </summary>
        void Col3D(params string[] files)
        {
            // Tracks only the files this helper wrote, so existing files in the work folder are
            // left alone.
            var made = new List<string>();
            // Created empty, so the command finds the centre drawings folder even with nothing in
            // it.
            Directory.CreateDirectory(Path.Combine(Work, "RESOURCES", "BODY_3D", "КАМЕРЫ", "CENTER_2D"));
            // files holds path/text pairs; the rotations drawing from the data is always added
            // last.
            files = files.Concat(new[] { "ROTATE_2D.DWG", Body("ROTATE_2D.DWG") }).ToArray();
            try
            {
                for (int i = 0; i < files.Length; i += 2)
                {
                    string to = Path.Combine(Work, "RESOURCES", "BODY_3D", files[i]);
                    Directory.CreateDirectory(Path.GetDirectoryName(to));
                    // Written only when absent, so a drawing the work folder already holds is kept
                    // and not deleted afterwards.
                    if (!File.Exists(to)) { File.WriteAllText(to, files[i + 1]); made.Add(to); }
                }
                Answers("Да");
                Call("COMM_MAKE_VALLEVO_3D");
            }
            finally { foreach (string f in made) File.Delete(f); }
        }
        static string Body(string name) { return File.ReadAllText(Path.Combine(Data, "RESOURCES", "BODY_3D", name)); }

        [Fact]
        public void VELSANIX_COL_3D_leaves_a_well_model_without_long_lines_in_place()
        {
            // A model with just one circle, and no long lines, stays at its own origin inside the
            // block.
            Col3D("ТИПОВЫЕ/ТИП К1-003.dwg", "CIRCLE layer=0 center=0,0,0 r=600");
            var c = db.All<Circle>("_ИКП_К1_003_3D").Single();
            Assert.Equal(new[] { 0.0, 0.0 }, new[] { c.Center.X, c.Center.Y });
        }

        [Fact]
        public void VELSANIX_COL_3D_places_every_well_of_a_type()
        {
            // Renaming ДК-1 gives the К1-2 type two wells, at X = 50 and 200.
            Get<Structure>("ДК-1").Name = "К1-2";
            Col3D("ТИПОВЫЕ/ТИП К1-002.dwg", Body("ТИПОВЫЕ/ТИП К1-002.dwg"));
            Assert.Equal(new[] { 50.0, 200.0 }, db.All<BlockReference>().Where(b => b.Name == "_ИКП_К1_002_3D").Select(b => b.Position.X));
            // The model drawing's four lines end up in the block definition.
            Assert.Equal(4, db.All<Line>("_ИКП_К1_002_3D").Count);
        }

        [Fact]
        public void VELSANIX_COL_3D_takes_a_well_drawing_numbered_with_one_digit()
        {
            // "К1-2" in the file name matches the three-digit block number 002.
            Col3D("ТИПОВЫЕ/ТИП К1-2.dwg", Body("ТИПОВЫЕ/ТИП К1-002.dwg"));
            Assert.Equal(50, db.All<BlockReference>().Single(b => b.Name == "_ИКП_К1_002_3D").Position.X);
        }

        // ------------------------------------------------------------------ pipes

        [Fact]
        public void PSM_CIVIL_VODA_cuts_the_pipes_at_the_well_outline()
        {
            // Picks the well outline.
            Answers("#701");
            Call("COMM_CIVIL_VODA");
            var t2 = db.All<Pipe>().Where(p => p.Name == "Т-2").ToList();
            Assert.Equal(77.75, t2[0].EndPoint.X, 9);   // where Т-2 enters the outline around К1-3
            Assert.Equal(37, t2[0].EndPoint.Y, 9);
            Assert.Equal(80, t2[1].EndPoint.X, 9);      // the piece inside the well is a pipe of its own
            Assert.Equal(2, t2.Count);
            Assert.Equal(50, Get<Pipe>("Т-1").EndPoint.X);   // the building outline round К1-2 is on another layer
        }

        [Fact]
        public void PSM_CIVIL_VODA_OTVOD_counts_the_elbows_at_the_turns_outside_the_wells()
        {
            Answers("#701");
            Call("COMM_CIVIL_VODA_OTV");
            Assert.EndsWith("Отводов: 5\nПоворотов:3\nУопров: 3", Messages.Single());
            Assert.Equal(2, db.All<BlockReference>().Count(b => b.Name == "_ИКП_отвод_10+45_Д_200_ВЧШГ"));
            // The turn angle is written in red, followed by the degree sign code.
            Assert.Contains(db.All<DBText>(), t => t.TextString == "146.31%%d" && t.ColorIndex == 1);
        }

        [Fact]
        public void PSM_CIVIL_VODA_OTVOD_sizes_a_joint_by_its_larger_pipe()
        {
            Get<Pipe>("В-1").StartPoint = new Autodesk.AutoCAD.Geometry.Point3d(100, 90, 98.1);   // Т-5 (200) turns 3° into В-1 (500)
            Get<Pipe>("В-1").EndPoint = new Autodesk.AutoCAD.Geometry.Point3d(102.6168, 139.9315, 98);
            Answers("#701");
            Call("COMM_CIVIL_VODA_OTV");
            Assert.Single(db.All<BlockReference>(), b => b.Name == "_ИКП_отвод_10_Д_500_ВЧШГ");
            // Angles under 10 are written with two integer digits, as in 03.00.
            Assert.Single(db.All<DBText>(), t => t.TextString == "03.00%%d");
        }

        [Fact]
        public void PSM_CIVIL_VODA_OTVOD_counts_both_pieces_of_a_double_10_degree_elbow()
        {
            Get<Pipe>("В-1").StartPoint = new Autodesk.AutoCAD.Geometry.Point3d(100, 90, 98.1);   // Т-5 turns 20° into В-1: 10+10
            Get<Pipe>("В-1").EndPoint = new Autodesk.AutoCAD.Geometry.Point3d(117.101, 136.9846, 98);
            Answers("#701");
            Call("COMM_CIVIL_VODA_OTV");
            Assert.Single(db.All<BlockReference>(), b => b.Name == "_ИКП_отвод_10+10_Д_500_ВЧШГ");
            Assert.StartsWith("Отвод 10 градусов 4 шт.", Messages.Single());   // with the two 10+45 elbows
        }

        [Fact]
        public void PSM_CIVIL_VODA_OTVOD_tells_of_an_elbow_it_could_not_place()
        {
            Get<Pipe>("В-1").StartPoint = new Autodesk.AutoCAD.Geometry.Point3d(100, 90, 98.1);   // Т-5 turns 15° into В-1: no such elbow block
            Get<Pipe>("В-1").EndPoint = new Autodesk.AutoCAD.Geometry.Point3d(112.941, 138.2963, 98);
            Answers("#701");
            Call("COMM_CIVIL_VODA_OTV");
            Assert.Equal(3, Messages.Count);   // the failure at each of the joint's two visits, then the report
            Assert.StartsWith("Отвод 10 градусов 2 шт.\nОтвод 15 градусов 0 шт.", Messages.Last());   // the elbow is not counted
        }

        [Fact]
        public void PSM_CIVIL_VDS_COL_counts_the_joints_a_standard_well_takes()
        {
            Call("COMM_CIVIL_VDS_COL");
            // Counts the joints that a standard well can take.
            Assert.Equal("Найдено решений 3", Messages.Single());
        }

        [Fact]
        public void PSM_CIVIL_COLS_CONNECT_COTROL_marks_wells_whose_pipes_do_not_match()
        {
            Call("COMM_CIVIL_COLS_CONTROLS_CONNECTION_PIPE");
            // The report ends with the number of wells whose pipes do not match.
            Assert.EndsWith("Ошибок подключений колодцев к трубам: 2", Messages.Single());
            Assert.Contains(db.All<Circle>(), c => c.ColorIndex == 6 && c.Center.X == 100);   // К1-5: two pipe ends, one pipe
            Assert.Contains(db.All<Circle>(), c => c.ColorIndex == 1 && c.Center.X == 200);   // ДК-1: no pipe
        }

        [Fact]
        public void PSM_CIVIL_PERES_PLAN_marks_the_crossings_of_the_storm_pipes()
        {
            Call("COMM_CIVIL_PERES_MLEADER_CROSS_PIPE");
            // The storm pipe crossing is marked by the only red circle, at 25,0.
            var c = db.All<Circle>().Single(x => x.ColorIndex == 1);
            Assert.Equal(25, c.Center.X, 9);
            Assert.Equal(0, c.Center.Y, 9);
            Assert.Equal("К1", db.All<MLeader>().Single(m => m.Layer == "0").MText.Contents);
        }

        [Fact]
        public void PSM_CIVIL_TRUBA_labels_the_pipe_ends_with_axis_and_ground()
        {
            Answers("#100");
            Call("COMM_GET_DATA");
            var t = db.All<DBText>().Select(x => x.TextString).ToList();
            // Every label either starts with "ось." for the pipe axis or "СПОЗУ" for the ground.
            Assert.Equal(12 * 4, t.Count(x => x.StartsWith("ось.") || x.StartsWith("СПОЗУ")));
            // The surface z = 102 + 0.01·130 + 0.02·40 = 104.1 at 130,40 is written in millimetres
            // as 104100.
            Assert.Contains("СПОЗУ.Z = 104100", t);   // ground at 130,40
        }

        // ------------------------------------------------------------------ labels

        [Fact]
        public void Level_labels_give_a_well_with_one_pipe_the_angle_of_that_pipe()
        {
            Answers("#100");
            // Runs for the network К1 only; the flag is passed unchanged.
            Call("draw_otmetky", true, new HashSet<string> { "К1" });
            Assert.StartsWith("К1\tК1-1\t180.00\nК1\tК1-2\t00.00\n", System.Windows.Forms.Clipboard.GetText());   // К1-1 has only Т-1, turned 180° from east
        }

        [Fact]
        public void PSM_CIVIL_FIND_METKA_shows_the_label_of_the_well()
        {
            Answers("#302", "#502");
            Call("COMM_CIVIL_COL_FIND_METKA");
            // The pick answers are a well and a label; the message shows the label found for the
            // well.
            Assert.Equal("К1-2 ДК", Messages.Single());
        }

        [Fact]
        public void PSM_CIVIL_COL_AUDIT_NUMS_marks_wells_without_a_label()
        {
            Answers("#501");
            Call("COMM_CIVIL_COL_CONTROL_NAME");
            // Only К1-2 and ДК-1 lack a label, so only they get an @ layer circle.
            Assert.Equal(new[] { "К1@К1-2", "К1@ДК-1" }, db.All<Circle>().Where(c => c.Layer.Contains("@")).Select(c => c.Layer));
        }

        [Fact]
        public void PSM_CIVIL_COL_AUDIT_NUMS_stops_when_the_text_pick_is_cancelled()
        {
            Answers("*cancel*");
            Call("COMM_CIVIL_COL_CONTROL_NAME");
            // A cancelled first pick ends the command before any well is marked.
            Assert.DoesNotContain(db.All<Circle>(), c => c.Layer.Contains("@"));
        }

        // ------------------------------------------------------------------ profiles

        [Fact]
        public void PSM_CIVIL_PERES_draws_the_crossings_in_the_profile_view()
        {
            // Picks the surface and two profile objects.
            Answers("#100", "#804", "#805");
            Call("COMM_CIVIL_PERES");
            var labels = db.All<DBText>().Where(t => t.Layer == "ВЫНОСКИ").ToList();
            // 101.55 + 0.7 = 102.25, which is what the surface gives at 25,0.
            Assert.Single(labels, t => t.TextString == "Кабель связи 101.55" && t.Position.X == 25);   // 0.7 under the ground
            Assert.Contains(db.All<Ellipse>(), e => e.Center.X == 70);   // D=160 at station 70 of Трасса-1
            Assert.Equal(new[] { "Водопровод D=160 БД", "Кабель связи" }, db.All<MLeader>().Where(m => m.Layer == "ВЫНОСКИ_1").Select(m => m.MText.Contents).Distinct().OrderBy(x => x));
        }

        [Fact]
        public void PSM_CIVIL_SKVA_puts_the_borehole_at_its_station_and_mouth_level()
        {
            Answers("#801", "#803");
            Call("GET_SKVA_PROFIL");
            // The borehole is placed at station 40 and at the profile Y that its mouth level maps
            // to.
            Assert.Contains(db.All<BlockReference>(), b => b.Name == "_PSM_SKVA_12" && b.Position.X == 40 && Math.Abs(b.Position.Y + 135) < 1e-9);
        }

        [Fact]
        public void PSM_CIVIL_SKVA_PLAN_copies_the_borehole_to_its_number()
        {
            Answers("#801");
            Call("GET_SKVA_PLAN");
            Assert.Contains(db.All<BlockReference>(), b => b.Name == "_PSM_SKVA_12" && b.Position.X == 40 && b.Position.Y == 5);
        }

        [Fact]
        public void PSM_CIVIL_SKVA_PLAN_stops_when_the_block_pick_is_cancelled()
        {
            Answers("*cancel*");
            Call("GET_SKVA_PLAN");
            // Cancelling the first pick ends the command before any box appears.
            Assert.Empty(Messages);
        }

        [Fact]
        public void PSM_CIVIL_TRS_draws_the_scheme_at_the_text_with_its_route_in_red()
        {
            Answers("#807", "*cancel*");
            Call("COMM_MAKE_SHEMA");
            var lines = db.All<Line>();
            Assert.Equal(4, lines.Count);
            // Three of the four lines are red: the route within the scheme.
            Assert.Equal(3, lines.Count(l => l.ColorIndex == 1));
            Assert.Contains(lines, l => l.StartPoint.X == 293.5 && l.StartPoint.Y == -51);
        }

        [Fact]
        public void PSM_CIVIL_TRS_2D_copies_each_alignment_to_its_layer()
        {
            Call("COMM_MAKE_TRS");
            Assert.Equal("Видов профилей:2", Messages.Single());
            var pl = db.All<Polyline>().Single(p => p.Layer == "_PSM_Трасса-1");
            Assert.Equal(4, pl.NumberOfVertices);
            // The copied alignment has four vertices, the last at X = 130.
            Assert.Equal(130, pl.GetPoint2dAt(3).X);
        }

        [Fact]
        public void PSM_CIVIL_LENS_draws_the_horizontal_legs()
        {
            Answers("0,0", "5,3", "12,3", "*cancel*");
            Call("GET_LENS");
            // Legs from 0,0 to 5,3 and from 5,3 to 12,3 have horizontal lengths 5 and 12 − 5 = 7.
            Assert.Equal(new[] { 5.0, 7 }, db.All<Line>().Select(l => l.Length));
        }

        // ------------------------------------------------------------------ surfaces and points

        [Fact]
        public void PSM_CIVIL_HORIZONTALI_extracts_contours_every_10_cm()
        {
            Answers("#100");
            Call("PSM_COMM_CIVIL_HORIZONTALI");
            // Rounding to 6 places joins elevations that differ only by floating-point noise.
            var levels = db.All<Polyline>().Where(p => p.Layer == "C-TOPO").Select(p => Math.Round(p.Elevation, 6)).Distinct().ToList();
            // 53 levels at 0.1 steps from 101.3 reach 106.5.
            Assert.Equal(53, levels.Count);
            Assert.Equal(101.3, levels.Min(), 6);
        }

        [Fact]
        public void PSM_CIVIL_GET_KONTUR_copies_the_border_and_marks_the_points()
        {
            Answers("#100");
            Call("COMM_GET_KONTUR");
            // The border points are marked with circles of radius 0.2.
            Assert.Equal(20, db.All<Circle>().Count(c => c.Radius == 0.2));
            Assert.Equal(2, db.All<Polyline3d>().Count(p => p.Layer == "C-TOPO" && p.Closed));
        }

        [Fact]
        public void PSM_CIVIL_GET_TRG_draws_a_face_for_each_triangle()
        {
            Answers("#100");
            Call("COMM_GET_TRG");
            Assert.Equal(24, db.All<Face>().Count);
        }

        [Fact]
        public void PSM_CIVIL_MAKE_TRG_builds_a_surface_from_the_breaklines()
        {
            // Both handles go in one answer string.
            Answers("#901 #911");
            Call("SurfaceBreaklines");
            Assert.Equal("Trgs.Count = 14", Messages.Single());
            Assert.Single(db.All<TinSurface>(), t => t.Name == "test");
        }

        [Fact]
        public void PSM_CIVIL_SET_PNT_adds_a_cogo_point_for_each_line_of_the_file()
        {
            // The Idle handler types this path into the open-file dialog.
            FileAnswer = Path.GetFullPath(Path.Combine(Data, "points.txt"));
            Call("COMM_SET_POINT");
            Assert.Equal(2, db.All<CogoPoint>().Count);
        }

        // ------------------------------------------------------------------ the rules of the well typing

        [Theory]
        [InlineData(5, "10"), InlineData(12.5, "10"), InlineData(12.6, "15"), InlineData(17.5, "10+10"), InlineData(25, "10+15")]
        [InlineData(30, "30"), InlineData(40, "10+30"), InlineData(45, "45"), InlineData(53.13, "10+45"), InlineData(60, "15+45")]
        [InlineData(70, "30+45"), InlineData(85, "90"), InlineData(146.31, "90")]
        public void Elbow_for_a_turn(double angle, string elbow)
        {
            // 12.5 still takes a 10° elbow, while 12.6 takes 15°; larger turns combine two elbows
            // until 85° calls for a 90° one.
            Assert.Equal(elbow, Call("select_std_otvod", angle, 2.0));
        }

        [Fact]
        public void Neck_rings_are_picked_greedily_from_each_ring_size_down()
        {
            // 1260 is filled greedily from each ring size down, dropping the 60 remainder: 1000 +
            // 200, 700 + 500, 2·500 + 200 and so on, each totalling 1200.
            Assert.Equal(new[] { "1000x1+200x1", "700x1+500x1", "500x2+200x1", "300x4", "200x6", "150x8", "100x12" }, (List<string>)Call("G_podborka", 1260.0));
            Assert.Equal(new[] { "100x1" }, (List<string>)Call("G_podborka", 40.0));   // at least one 100 mm ring
            // Zero height needs no rings, so the list is empty.
            Assert.Empty((List<string>)Call("G_podborka", 0.0));
            Assert.Equal("-\t-\t-\t2\t-\t1\t1\t", Call("STD_GORLOVINA", "1000x1,700x1,300x2"));   // К-7-1 … К-7-10 columns
        }

        [Theory]
        [InlineData(3100, "КЛ-20", 300, 178, 0, "300x1")]     // neck raised to the 300 mm minimum
        [InlineData(4000, "КЛ-20", 1022, 0, 0, "1000x1")]
        [InlineData(2000, "ВГ-20", 300, 428, 128, "300x1")]   // too shallow for КЛ-20: ВГ-20 cut by 128 mm
        public void Well_type_from_the_invert_depth(int depth, string type, int neck, int raised, int cut, string rings)
        {
            // Positions 4 to 7 are ref or out parameters: the ring list, neck height, raise and
            // cut, read back from args. At depth 3100 the neck is raised by 178 to reach 300.
            var args = new object[] { depth, 388, 100, 3030, new List<string>(), 0, 0, 0, 300 };
            Assert.Equal(type, Call("SelectTypeCol_2", args));
            Assert.Equal(neck, args[5]);
            Assert.Equal(raised, args[6]);
            Assert.Equal(cut, args[7]);
            Assert.Equal(rings, ((List<string>)args[4])[0]);
        }

        [Theory]
        [InlineData("Водопровод D=160 БД", 160), InlineData("Ø D = 315 ст", 315), InlineData("d=110", 110)]
        [InlineData("Газопровод", 200), InlineData("D=", 200), InlineData("D=ст D=225", 225)]
        [InlineData("К1 L=25 D=160", 160)]   // a field before "D=" is not the diameter
        public void Pipe_diameter_from_the_leader_text(string text, int dia)
        {
            // With no number after "D=", or no "D=" at all, the diameter defaults to 200.
            Assert.Equal(dia, Call("findDia", text));
        }

        [Fact]
        public void Two_pipe_well_is_individual_under_90_degrees()
        {
            object[] a = { Get<Pipe>("Т-3"), Get<Pipe>("Т-4"), Get<Structure>("К1-4"), false, 0, "" };
            // К1-4's pipes meet at 34°, under 90, so the well is individual; the angle is written
            // back through args.
            Assert.True((bool)Call("ColsIndivid", a));
            Assert.Equal(34, a[4]);
            a = new object[] { Get<Pipe>("Т-1"), Get<Pipe>("Т-2"), Get<Structure>("К1-2"), false, 0, "" };
            // К1-2's pipes meet at 127°, so that well is standard.
            Assert.False((bool)Call("ColsIndivid", a));
            Assert.Equal(127, a[4]);
        }
    }
}
