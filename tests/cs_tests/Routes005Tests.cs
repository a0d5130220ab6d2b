using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using psm_cfunc;
using Xunit;
using psm_Vars = obmevel.psm_knl.psm_Global.psm_Vars;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
using static cs_tests.Drawings;

namespace cs_tests
{
    // 005 commands on routes, well numbering and storm drainage, run as the runner runs them on the
    // example drawing examples/routes005.dwg.txt: two storm-sewer routes (axes on _ТС_ОСЬ, their
    // data on the axis and their pipes in the drawing), wells K1.1-K1.3, K2.1, multileaders
    // ДК-1..ДК-4 at the wells and two basin outlines.
    [CollectionDefinition("drawing")]
    public class DrawingCollection : ICollectionFixture<Routes005Tests.MessageReader> { }

    [Collection("drawing")]
    public class Routes005Tests
    {
        static readonly string Example = Path.Combine(Examples, "routes005.dwg.txt");
        readonly Database db;
        readonly string file;

        /// <summary>
        /// Made before the first test of the collection: the texts of the message boxes are taken
        /// before any test class's closer (the runner's --autoclose) closes them.
        /// </summary>
        public class MessageReader
        {
            /// <summary>Texts of the message boxes shown (closed at once, as the runner's --autoclose does); kept here so
            /// that making the fixture doesn't register this class's closer before those of the classes that run first.</summary>
            internal static readonly List<string> Messages = new List<string>();
            static readonly HashSet<Form> Seen = new HashSet<Form>();
            public MessageReader()
            {
                Application.Idle += (s, e) =>
                {
                    foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal && f.Visible && Seen.Add(f)))
                    {
                        var text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                        if (text != null) Messages.Add((string)text.GetValue(f));
                    }
                };
            }
        }

        static Routes005Tests()
        {
            Application.Idle += (s, e) =>
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal && f.Visible).ToList()) f.Close();
            };
        }

        public Routes005Tests()
        {
            file = Path.Combine(Path.GetTempPath(), "routes005_" + Guid.NewGuid().ToString("N") + ".txt");
            File.Copy(Example, file);
            db = new Database(false, true);
            db.ReadDwgFile(file, FileShare.Read, false, null);
            db.OpenDocument(file);
            psm_Vars.PrTrasses = new Trasses(false);
            psm_Vars.ActiveTrassa = null;
            MessageReader.Messages.Clear();
        }


        /// <summary>The command's method run as the runner runs it: an instance of its class made for the drawing.</summary>
        static void Run(string method, params string[] answers)
        {
            Answers(answers);
            MethodInfo m = typeof(psm_connamds_F).GetMethod(method);
            m.Invoke(m.IsStatic ? null : new psm_connamds_F(), null);
            Application.DoEvents();
        }

        static Trassa Route(string name) { return psm_Vars.PrTrasses.ToList().Single(t => t.SolutionName == name); }


        /// <summary>The route's pipes as they stand in the drawing now (the loader's reading); by default in the first drawing.</summary>
        Trassa Saved(string axis, Database d = null)
        {
            if (d == null) d = db;
            Entity ent = null;
            milevo.acad_Func.get_obj_ByHandle(axis, d, ref ent);
            var t = new Trassa(0, 0, new piket(0, 0) { ID = axis });
            Assert.True(dwg_loader.acadnet_Trassa_GetXdata(ref t, ent, d));
            dwg_loader.acadnet_Project_XRec_Load(ref t, ref d);
            return t;
        }

        // ------------------------------------------------------------------ routes and profiles

        [Fact]
        public void PSM_TRS_INIT_loads_the_routes_of_the_drawing_and_lists_them_by_type()
        {
            Run("COMM_TRS_INIT");
            Assert.Equal(new[] { "Дождевая К1", "Дождевая К2" }, psm_Vars.PrTrasses.ToList().Select(t => t.SolutionName).ToArray());
            Assert.Equal(new[] { 2, 1 }, psm_Vars.PrTrasses.ToList().Select(t => t.Trubs.Count).ToArray());
            Form f = Application.OpenForms.Cast<Form>().Last(x => x is FrmStartData);
            TreeView tree = (TreeView)f.Controls.Find("TrassaTree", true).Single();
            f.Close();
            Assert.Equal("Дождевая канализация", tree.Nodes[0].Text);
            Assert.Equal(2, tree.Nodes[0].Nodes.Count);
        }

        [Fact]
        public void The_start_of_psm_cfunc_loads_the_settings_and_the_routes_before_any_command()
        {
            psm_Vars.psmSettings = null;
            new BackgroundProcess.Commands().Initialize();
            Assert.NotNull(psm_Vars.psmSettings);
            Assert.Equal(new[] { "Дождевая К1", "Дождевая К2" }, psm_Vars.PrTrasses.ToList().Select(t => t.SolutionName).ToArray());
        }

        [Fact]
        public void PSM_TRS_SET_HORIZ_and_SET_SCALE_X_write_each_route()
        {
            Run("COMM_TRS_SET_UGOR", "115");
            Run("COMM_TRS_SET_SACLE_X_ALL", "1000");
            foreach (string h in new[] { "21", "28" })
            {
                Entity axis = null;
                milevo.acad_Func.get_obj_ByHandle(h, db, ref axis);
                object[] data = null;
                Assert.True(dwg_loader.acadnet_primitive_read_Xdata(axis, "ПР.СЕТЬ", ref data));
                Assert.Equal(new object[] { "115", "1000" }, new[] { data[6], data[7] });
            }
        }

        [Fact]
        public void PSM_TRS_CONTUR_draws_the_outline_of_the_active_route_its_section_wide()
        {
            Database d = Second("heat002.dwg.txt");  // a heating route 0,0 - 40,0 in a channel 400 wide in plan
            Run("COMM_TRS_INIT");
            Run("COMM_CONTUR");
            Polyline c;
            using (var tr = d.TransactionManager.StartTransaction())
                c = ((BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(d), OpenMode.ForRead)).Cast<ObjectId>()
                    .Select(id => tr.GetObject(id, OpenMode.ForRead)).OfType<Polyline>().Single(p => p.Layer == "0");
            Assert.True(c.Closed);
            var pts = Enumerable.Range(0, c.NumberOfVertices).Select(i => c.GetPoint2dAt(i)).ToList();
            foreach (var p in new[] { new Point2d(0, 0.2), new Point2d(40, 0.2), new Point2d(40, -0.2), new Point2d(0, -0.2) })
                Assert.Contains(pts, q => q.GetDistanceTo(p) < 1e-6);
        }

        [Fact]
        public void PSM_TRS_COL_RENAME_renumbers_the_multileaders_of_the_active_route_from_the_start_number()
        {
            Run("COMM_TRS_SET_UGOR", "115");
            Run("COMM_COL_RENAME", "5", "#40", "#42");
            Assert.Equal(new[] { "ДК-5", "ДК-6", "ДК-7", "ДК-4" }, db.All<MLeader>().Where(m => m.Layer == "_НОМЕРА_КОЛОДЦЕВ").Select(m => m.MText.Contents).ToArray());
        }

        [Fact]
        public void PSM_TRS_COL_RENAME_keeps_a_one_letter_prefix_and_replaces_the_whole_number()
        {
            foreach (var m in db.All<MLeader>().Where(m => m.Layer == "_НОМЕРА_КОЛОДЦЕВ")) { var t = m.MText; t.Contents = "К1"; m.MText = t; }
            Run("COMM_TRS_SET_UGOR", "115");
            Run("COMM_COL_RENAME", "5", "#40", "#42");
            Assert.Equal(new[] { "К5", "К6", "К7", "К1" }, db.All<MLeader>().Where(m => m.Layer == "_НОМЕРА_КОЛОДЦЕВ").Select(m => m.MText.Contents).ToArray());
        }

        [Fact]
        public void PSM_TEST_SEC_draws_the_pipes_of_the_sample_section_row_by_row_at_their_size()
        {
            milevo.acad_Func.COMM_TEST_SEC();
            var e = db.All<Ellipse>();
            Assert.Equal(10, e.Count);
            Assert.Equal(new[] { 0.05, 0.05, 0.1, 0.1, 0.05, 0.05, 0.15, 0.15, 0.15, 0.15 }, e.Select(x => Math.Round(x.MajorRadius, 6)).ToArray());
            Assert.Equal(0.65, e[9].Center.Y, 6);
        }

        /// <summary>Another example drawing opened in place of the first one; by default examples/routes005b.dwg.txt: a cable
        /// duct К3 (asbestos-cement pipes, axis #29, blocks КОЛОДЕЦ #62.. at its wells), a 6 m storm drain in trays Л1
        /// (axis #2E) and, first and so the active route, a directional drilling ГНБ-1 (axis #21, its drill line drawn as #70).</summary>
        Database Second(string name = "routes005b.dwg.txt")
        {
            string f = Path.Combine(Path.GetTempPath(), "routes005b_" + Guid.NewGuid().ToString("N") + ".txt");
            File.Copy(Path.Combine(Path.GetDirectoryName(Example), name), f);
            var d = new Database(false, true);
            d.ReadDwgFile(f, FileShare.Read, false, null);
            d.OpenDocument(f);
            return d;
        }

        [Fact]
        public void PSM_TRS_SET_MATER_ALL_gives_the_pipes_of_a_cable_duct_polyethylene()
        {
            Database d = Second();
            Run("COMM_TRS_SET_MATER_ALL");
            var t = Saved("29", d);
            Assert.Equal(new[] { "Трубы ПЭ", "Трубы ПЭ" }, new[] { t.Trubs[0].Mater, t.Trubs[1].Mater });
        }

        [Fact]
        public void PSM_TRS_COL_BLK_numbers_the_wells_from_the_attribute_of_the_blocks_at_them_named_in_setting_62()
        {
            Database d = Second();
            Run("COMM_TRS_INIT");
            string old = psm_Vars.psmSettings.AttColNumColBlk;
            psm_Vars.psmSettings.AttColNumColBlk = "НОМЕР";
            try { Run("COMM_COL_BLK", "#62"); } finally { psm_Vars.psmSettings.AttColNumColBlk = old; }
            var t = Saved("29", d);
            Assert.True(new[] { "КК-11", "КК-12", "КК-13" }.SequenceEqual(new[] { t.Trubs[0].dtColLeft.Col_Number, t.Trubs[1].dtColLeft.Col_Number, t.Trubs[1].dtColRight.Col_Number }), string.Join("|", MessageReader.Messages));
        }

        [Fact]
        public void PSM_TRS_GET_PROFIL_makes_the_pipes_of_the_drilling_from_the_drill_line_every_rod_length()
        {
            Database d = Second();
            Run("COMM_TRS_GET_PROFIL", "#70", "0,500", "120", "1");
            var t = Saved("21", d);
            Assert.Equal(16, t.Trubs.Count);  // points every 3 m (WorkR) along the 50.7 m line
            Assert.Equal(3 * 12 / Math.Sqrt(12 * 12 + 3 * 3), t.Trubs[0].AXE.GetBase().x - t.Trubs[0].AXE.x, 6);  // x is the drill line's x
            Assert.Equal(120, t.Trubs[0].AXE.H1.H, 6);
        }

        [Fact]
        public void PSM_TRS_GET_PROFIL_adds_the_ground_level_to_the_scaled_height_of_the_drill_line()
        {
            Database d = Second();
            Run("COMM_TRS_GET_PROFIL", "#70", "0,500", "120", "2");
            var t = Saved("21", d);
            // The line starts at the base point (ground 120) and falls 3 in 12 over its first 3 m.
            Assert.Equal(120, t.Trubs[0].AXE.H1.H, 6);
            Assert.Equal(120 - 2 * 3 * 3 / Math.Sqrt(12 * 12 + 3 * 3), t.Trubs[0].AXE.GetBase().H1.H, 6);
        }

        [Fact]
        public void PSM_GNB_PROTOKOL_puts_the_drilling_log_at_the_picked_point_with_its_header()
        {
            Database d = Second();
            Run("COMM_TRS_GET_PROFIL", "#70", "0,500", "120", "1");
            Run("Add_tabl_GNB_Protokol", "60,500");
            Table t;
            using (var tr = d.TransactionManager.StartTransaction())
                t = ((BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(d), OpenMode.ForRead)).Cast<ObjectId>()
                    .Select(id => tr.GetObject(id, OpenMode.ForRead)).OfType<Table>().Single();
            Assert.Equal(new Point3d(60, 500, 0), t.Position);
            // Only the header: its rows need the ground profile under the drilling, which nothing here builds (README).
            Assert.Equal(1, t.NumRows);
            Assert.Equal(new[] { "№№ п/п", "Длина пилотной скважины, м", "Угол наклона буровой головки, %", "Глубина нахождения буровой головки, см", "Примечание (фискирование ориентиров по профилю бурения)" },
                Enumerable.Range(0, t.NumColumns).Select(i => t.Cells[0, i].Contents[0].TextString).ToArray());
        }

        [Fact]
        public void IXVADEX_TRS_LOT_puts_a_tray_every_1_5_m_of_a_storm_drain_in_trays_at_its_level()
        {
            Database d = Second();
            Run("COMM_TRS_INIT");
            psm_commands.create_lot_trassa();
            var ins = new List<BlockReference>();
            using (var tr = d.TransactionManager.StartTransaction())
                foreach (ObjectId id in (BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(d), OpenMode.ForRead))
                    if (tr.GetObject(id, OpenMode.ForRead) is BlockReference b && b.Name == "IXVADEX_VDS_LOTOK_450") ins.Add(b);
            Assert.Equal(new[] { 0.75, 2.25, 3.75, 5.25 }, ins.Select(b => Math.Round(b.Position.X, 6)).ToArray());
            Assert.All(ins, b => Assert.Equal(300, b.Position.Y, 6));
            Assert.Equal(121 - 0.005 * 5.25, ins[3].Position.Z, 6);
        }

        [Fact]
        public void PSM_SHEMA_writes_each_part_chosen_for_the_route_one_under_the_other()
        {
            Run("acad_comm_shema", "ТРОйник", "", "*cancel*");
            Assert.Equal(new[] { "ТРОйник 0", "Труба 2" }, db.All<DBText>().Select(t => t.TextString + " " + t.Position.Y).ToArray());
        }

        [Fact]
        public void PSM_TRS_PIKET_100_labels_every_100_m_of_a_route()
        {
            Run("COMM_TRS_PIKET_100");
            var pk = db.All<MLeader>().Where(m => m.Layer == "_PSM_TRS_PIKET_100").ToList();
            Assert.Equal(new[] { "ПК1", "ПК2" }, pk.Select(m => m.MText.Contents).ToArray());
            Assert.Equal(100, pk[0].GetVertex(0, 0).X, 6);
            Assert.Equal(80, pk[1].GetVertex(0, 0).Y, 6);
        }

        [Fact]
        public void PSM_TRS_TEST_LOAD_reads_the_routes_of_the_drawing_file_and_the_pipes_at_K1_3_and_K1_2()
        {
            new panel_commands().test_load();
            Assert.Equal(2, ProjModel.Trasses.Count);
            psmNodeData pd = ProjModel.Get_Connects("K1.3", ProjModel.Trasses);
            Assert.Equal(new[] { 120.65, 121.5 }, pd.connects.Select(c => Math.Round(c.otmetka.H, 6)).ToArray());
            // Within route K1: the pipe leaving K1.2 at its start level, the one coming in at its end level.
            Assert.Equal(new[] { 121.1, 121.9 }, ProjModel.Get_Connects("K1.2", ProjModel.Trasses).connects.Select(c => Math.Round(c.otmetka.H, 6)).ToArray());
        }

        [Fact]
        public void PSM_TRS_PEREPAD_CONTROL_puts_the_drop_at_K1_2_on_the_clipboard()
        {
            Clipboard.SetText("-");
            Run("COMM_PEREPAD_CONTROL");
            // 121.9 at the end of the first pipe, 121.1 + 0.15 at the top of the next.
            Assert.Equal("Дождевая К1\tK1.2\t0.65\r\n", Clipboard.GetText().Replace(",", "."));
        }

        [Fact]
        public void PSM_TRS_V_LOTOK_puts_the_materials_of_the_routes_in_trays_on_the_clipboard()
        {
            Second();
            Run("COMM_TRS_INIT");
            Clipboard.SetText("-");   // Л1: one 6 m pipe of material Лоток, 550
            Run("COMM_TRS_V_LOTOK");
            Assert.Equal(new[] { "линейка\tбетон, м3\tщебень, м3\tсух. смесь, м3\tгидроизол., м2", "Лоток Л1\t1,68\t0,54\t0,06\t2,04",
                "для ВОР: \t1,68\t0,54\t0,06\t2,04", "для спецификации: \t1,68\t0,54\t0,06\t4,49", "" },
                Clipboard.GetText().Split(new[] { "\r\n" }, StringSplitOptions.None));
        }

        [Fact]
        public void PSM_TRS_DATA_PIPE_AXIS_TO_TXT_writes_x_y_H_of_each_route_to_the_export_folder()
        {
            Run("PSM_TRS_DATA_TO_TXT");
            string dir = Path.Combine(psm_function_system._sys_GetAppPathWork(true), "EXPORT", DateTime.Now.ToString("yyyy_MM_dd"));
            string[] rows = File.ReadAllText(Path.Combine(dir, "PSM_EXP_AXIS_TRS_Дождевая канализация__Дождевая К2.txt")).Split(new[] { "\r\n" }, StringSplitOptions.None);
            Assert.Equal(new[] { "200;90;121.9", "120;90;121.5" }, rows.Select(r => r.Replace(",", ".")).ToArray());
        }

        // ------------------------------------------------------------------ well numbering

        [Fact]
        public void PSM_COL_GET_NUM_numbers_the_wells_from_the_multileaders_at_them()
        {
            Run("COMM_DARW_COL_FND_NUMCOL", "#40");
            Trassa k1 = Saved("21"), k2 = Saved("28");
            Assert.Equal(new[] { "ДК-1", "ДК-2", "ДК-3" }, new[] { k1.Trubs[0].dtColLeft.Col_Number, k1.Trubs[1].dtColLeft.Col_Number, k1.Trubs[1].dtColRight.Col_Number });
            Assert.Equal(new[] { "ДК-4", "ДК-3" }, new[] { k2.Trubs[0].dtColLeft.Col_Number, k2.Trubs[0].dtColRight.Col_Number });
        }

        [Fact]
        public void PSM_COL_GET_NUM_TRASSA_numbers_the_wells_of_the_active_route_only()
        {
            Run("COMM_DARW_COL_FND_NUMCOL_TRS", "#40");
            Trassa k1 = Saved("21"), k2 = Saved("28");
            Assert.Equal(new[] { "ДК-1", "ДК-2", "ДК-3" }, new[] { k1.Trubs[0].dtColLeft.Col_Number, k1.Trubs[1].dtColLeft.Col_Number, k1.Trubs[1].dtColRight.Col_Number });
            Assert.Equal(new[] { "K2.1", "K1.3" }, new[] { k2.Trubs[0].dtColLeft.Col_Number, k2.Trubs[0].dtColRight.Col_Number });
            Assert.Equal("Присвоено номеров 3 из 3 возможных.\nОбработано 4 мультивыносок.\nОбрботана трасса:Дождевая К1", MessageReader.Messages.Single());
        }

        [Fact]
        public void PSM_COL_GET_NUM_ML_numbers_the_wells_of_every_route_from_the_multileaders()
        {
            Run("COMM_DARW_COL_FND_NUMCOL_ML", "#40");
            Assert.Equal(new[] { "ДК-4", "ДК-3" }, new[] { Saved("28").Trubs[0].dtColLeft.Col_Number, Saved("28").Trubs[0].dtColRight.Col_Number });
            Assert.Equal("ДК-2", Saved("21").Trubs[1].dtColLeft.Col_Number);
        }

        [Fact]
        public void PSM_COL_DBL_MARKER_and_DEL_NUM_mark_the_same_number_red_and_remove_a_copy_at_the_same_place()
        {
            Run("COMM_DARW_COL_DBL_MARKER", "#45");
            Run("COMM_DARW_COL_DEL_NUM", "#45");
            var dup = db.All<MLeader>().Where(m => m.Layer == "_НОМЕРА_ДУБЛИ").ToList();
            Assert.Equal(2, dup.Count);
            Assert.All(dup, m => Assert.Equal(1, m.ColorIndex));
            Assert.Equal(5, db.All<MLeader>().Count(m => m.ColorIndex != 1));
        }

        [Fact]
        public void PSM_COL_INFO_opens_with_the_network_types_of_the_routes()
        {
            Run("COMM_DARW_COL_TABL_INFO");
            Form f = Application.OpenForms.Cast<Form>().Last(x => x is FrmListData);
            var types = (CheckedListBox)typeof(FrmListData).GetField("lstTypes", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f);
            f.Close();
            Assert.Equal(new object[] { "Дождевая канализация" }, types.CheckedItems.Cast<object>().ToArray());
        }

        /// <summary>The modal dialog of type T the command shows, seen while it is open (the closer above then closes it).</summary>
        static T Dialog<T>(string method) where T : Form
        {
            var filter = new DialogSeen<T>();
            Application.AddMessageFilter(filter);
            try { Run(method); } finally { Application.RemoveMessageFilter(filter); }
            Assert.NotNull(filter.Form);
            return filter.Form;
        }

        class DialogSeen<T> : IMessageFilter where T : Form
        {
            internal T Form;
            public bool PreFilterMessage(ref Message m)
            {
                if (Form == null) Form = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Modal && f.Visible);
                return false;
            }
        }

        [Fact]
        public void PSM_PIKET_OPTN_shows_the_settings_in_its_dialog()
        {
            FrmOptionalPiket f = Dialog<FrmOptionalPiket>("COMM_PIK_OPT");
            Assert.Equal("Параметры пикетов", f.Text);
            Assert.Same(psm_Vars.psmSettings, f.Controls.OfType<PropertyGrid>().Single().SelectedObject);
        }

        [Fact]
        public void PSM_TK_DIA_lists_the_table_templates_in_its_dialog()
        {
            FrmTabConstr f = Dialog<FrmTabConstr>("PSM_TK_DIA");
            Assert.Equal("Конструктор таблиц", f.Text);
            Assert.Equal(new object[] { "Ведомость колодцев водостока" }, f.L_tabs.Items.Cast<object>().ToArray());
        }

        [Fact]
        public void PSM_TRS_CONNECTS_finds_the_pipes_meeting_at_a_well()
        {
            Run("COMM_TRS_CONN");
            Form f = Application.OpenForms.Cast<Form>().Last(x => x is FrmSummTrs);
            Func<string, object> field = n => typeof(FrmSummTrs).GetField(n, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f);
            ((TextBox)field("txtNum")).Text = "K1.3";
            typeof(FrmSummTrs).GetMethod("btnFind_Click", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(f, new object[] { null, EventArgs.Empty });
            string res = ((TextBox)field("txtRes")).Text;
            f.Close();
            Assert.Contains("Отм. = 120.65", res.Replace(",", "."));
            Assert.Contains("Д нар. = 800", res);
        }

        [Fact]
        public void PSM_COL_ADD_NUM_draws_numbered_multileaders_from_the_start_number()
        {
            Run("acad_comm_col_num_add", "ДК-", "10", "0,-20", "5,-15", "10,-20", "15,-15", "", "");
            Assert.Equal(new[] { "ДК-10", "ДК-11" }, db.All<MLeader>().Where(m => m.GetVertex(0, 0).Y == -20).Select(m => m.MText.Contents).ToArray());
        }

        [Fact]
        public void PSM_FIND_DIA_shows_the_diameter_written_in_a_multileader()
        {
            Run("COMM_TEST_DIA", "#44", "#42", "*cancel*");
            // The diameter is read after "D=" (latin, any case); without one the default 200.
            Assert.Equal(new[] { "d=1500\n1500", "ДК-3\n200" }, MessageReader.Messages.Select(m => m.Replace("\r", "")).ToArray());
        }

        // ------------------------------------------------------------------ storm drainage

        [Fact]
        public void PSM_TRS_VDS_SET_DIA_COL_marks_the_well_where_an_800_pipe_ends_as_DKSU_4()
        {
            Run("COMM_TRS_VDS_SET_COL_DIA");
            Circle c = db.All<Circle>().Single();
            Assert.Equal(new[] { 120, 90, 0.75, 5 }, new[] { c.Center.X, c.Center.Y, c.Radius, c.ColorIndex });
            Assert.Equal("ДКСУ-4", Route("Дождевая К2").Trubs[0].dtColRight.typeCol_);
        }

        [Fact]
        public void PSM_TRS_VDS_SHEMA_S_and_DIA_take_the_basins_and_calculate_the_flow_to_the_outfall()
        {
            Run("COMM_TRS_VDS_SHEMA", "#50");
            Assert.Equal(new[] { "50", "50" }, Saved("21").Trubs.Cast<Communic>().Select(c => c.Bassein_ID).ToArray());
            Assert.Equal("51", Saved("28").Trubs[0].Bassein_ID);
            Run("COMM_TRS_VDS_SHOW");
            Assert.Single(ManagerData_VDS.shems);
            Assert.Equal(3, ManagerData_VDS.shems[0].pots.Count);
            // The outfall's main section is the widest one coming in: K2's 800.
            Assert.Equal("Выпуск 1 (Дождевая К2)", ManagerData_VDS.shems[0].Name);
            // Interval, basin area of the section (ha), its end time (min) and the design flow Qр (l/s) of each section.
            Func<string[]> values = () => ManagerData_VDS.shems[0].pots.Select(p => p.Report_TB.Split('\t')).Select(c => c[0] + " " + c[3] + " " + c[11] + " " + c[14]).OrderBy(x => x).ToArray();
            Assert.Equal(new[] { "K1.1-K1.2 0.84 8.14 115.64", "K1.2-K1.3 1.68 10.49 191.07", "K2.1-K1.3 0.48 0.7 418.92" }, values());
            // "Расчет" again on the same data gives the same values.
            Form f = Recalc();
            Assert.Equal(new[] { "K1.1-K1.2 0.84 8.14 115.64", "K1.2-K1.3 1.68 10.49 191.07", "K2.1-K1.3 0.48 0.7 418.92" }, values());
            Assert.Equal(3, ((TreeView)typeof(FrmQParam).GetField("treeShems", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f)).Nodes[0].Nodes.Count);
        }

        [Fact]
        public void PSM_TRS_VDS_SHEMA_DIA_starts_every_run_from_each_sections_own_area_none_without_a_basin()
        {
            // Basin 50 cut back to the first section (0.42 ha): K1.2-K1.3 has no outline of its own.
            Polyline basin = db.All<Polyline>().Single(p => p.Handle.ToString() == "50");
            basin.SetPointAt(1, new Point2d(60, -10));
            basin.SetPointAt(2, new Point2d(60, 50));
            Run("COMM_TRS_VDS_SHEMA", "#50");
            // K1.2-K1.3: its own area, the area with the upstream one (ha) and Qр (l/s), after each run.
            Func<string> k12 = () => ManagerData_VDS.shems[0].pots.Select(p => p.Report_TB.Split('\t')).Where(c => c[0] == "K1.2-K1.3").Select(c => c[2] + " " + c[3] + " " + c[14]).Single();
            var runs = new List<string>();
            Run("COMM_TRS_VDS_SHOW");
            runs.Add(k12());
            Recalc();
            runs.Add(k12());
            Run("COMM_TRS_VDS_SHOW");
            runs.Add(k12());
            Assert.Equal(new[] { "0 0.42 47.77", "0 0.42 47.77", "0 0.42 47.77" }, runs.ToArray());
        }

        /// <summary>"Расчет" clicked in the storm-drain window; the window is returned.</summary>
        static Form Recalc()
        {
            Form f = Application.OpenForms.Cast<Form>().Single(x => x is FrmQParam);
            typeof(FrmQParam).GetMethod("btnCalc_Click", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(f, new object[] { null, EventArgs.Empty });
            return f;
        }

        /// <summary>The rules these jobs rest on: routes loaded from the drawing, wells numbered from multileaders.</summary>
        [Collection("drawing")]
        public class Rules
        {
            static Autodesk.AutoCAD.ApplicationServices.Document Doc { get { return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument; } }

            [Fact]
            public void Polylines_on_the_axis_layer_load_once_as_routes_with_the_data_and_pipes_saved_with_them()
            {
                Database db = PsmAcCheck.NewDrawing("rules_routes.dwg");
                Point2d[] p = { new Point2d(0, 0), new Point2d(30, 40), new Point2d(30, 100) };
                string saved = PsmAcCheck.AddAxis(db, "_ТС_ОСЬ", p);
                string bare = PsmAcCheck.AddAxis(db, "_ТС_ОСЬ", new Point2d(0, 0), new Point2d(-50, 0));
                PsmAcCheck.AddAxis(db, "ГРАНИЦА", new Point2d(0, 0), new Point2d(10, 0));
                var t = new Trassa(0, 0, PsmAcCheck.Axis(saved, p)) { TypeComm = "Водопровод" };
                t.masx = "2000";
                t.ESKIZ_CALC(true, false);
                t.SaveLocal_MainData();
                t.SaveLocal_Data_Segments(false, false, false);
                psm_Vars.PrTrasses = new Trasses(false);
                psm_Vars.ActiveTrassa = null;

                dwg_loader.acadnet_load_comms(Doc);
                dwg_loader.acadnet_load_comms(Doc);

                Assert.Equal(new[] { saved, bare }, psm_Vars.PrTrasses.ToList().Select(r => r.AXE.ID).ToArray());
                Trassa a = psm_Vars.PrTrasses[0], b = psm_Vars.PrTrasses[1];
                Assert.Equal(new object[] { "Водопровод", "2000", 2 }, new object[] { a.TypeComm, a.masx, a.Trubs.Count });
                Assert.Equal(50, a.Trubs[0].AXE.GetBase().x - a.Trubs[0].AXE.x, 6);
                Assert.Equal(0, b.Trubs.Count);
                Assert.Same(a, psm_Vars.ActiveTrassa);
                // The route's data now stands on the bare axis too.
                Entity axis = null;
                milevo.acad_Func.get_obj_ByHandle(bare, db, ref axis);
                object[] data = null;
                Assert.True(dwg_loader.acadnet_primitive_read_Xdata(axis, "ПР.СЕТЬ", ref data));
            }

            [Fact]
            public void A_well_takes_the_text_of_the_multileader_pointing_at_it_and_a_well_without_one_gets_a_mark()
            {
                Database db = PsmAcCheck.NewDrawing("rules_wells.dwg");
                Point2d[] p = { new Point2d(0, 0), new Point2d(30, 40) };
                var t = new Trassa(0, 0, PsmAcCheck.Axis(PsmAcCheck.AddAxis(db, "_ТС_ОСЬ", p), p)) { masx = "500" };
                t.ESKIZ_CALC(true, false);
                t.Trubs[0].LColVis = true;
                t.Trubs[0].RColVis = true;
                MLeader ml = null;
                milevo.acad_Func.acadnet_add_MLeader("ДК-7", new Point3d(0.1, -0.1, 0), new Point3d(5, 5, 0), ref ml);
                ObjectId id = milevo.acad_Func.add_Ent(ml);
                Answers("#" + ml.Handle);
                new psm_connamds_F().COL_FND_NUMCOL_TRASSA(t);
                Assert.Equal(new[] { "ДК-7", "!" }, new[] { t.Trubs[0].dtColLeft.Col_Number, t.Trubs[0].dtColRight.Col_Number });
            }
        }

        /// <summary>
        /// The plan index, ground profile and crossings on examples/peres005.dwg.txt (drilling route ГНБ-2 from -5,50 to
        /// 45,50, the active one; water В1 0,10 - 50,10; sewer К1 25,0 - 25,55 from 98 to 97), as
        /// examples/peres005.script.txt runs them, on a surface file of 32 triangles (plane 100 + 0.02 x + 0.01 y on a
        /// 20 m grid from -20,-20, diagonals alternating): each route crosses several of them.
        /// </summary>
        [Collection("drawing")]
        public class Crossings : IDisposable
        {
            readonly Database db = new Database(false, true);

            public Crossings()
            {
                string f = Path.Combine(Path.GetTempPath(), "peres005_" + Guid.NewGuid().ToString("N") + ".txt"), dir = Path.GetDirectoryName(Example);
                File.Copy(Path.Combine(dir, "peres005.dwg.txt"), f);
                using (var w = new BinaryWriter(File.Create(Path.Combine(obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true), "file.tsur"))))
                {
                    // The header (no points), then each triangle's corners x, y, H, the first with the triangle's ID.
                    w.Write("PSM_SURFACE"); w.Write(""); w.Write(""); w.Write(false); w.Write(0L); w.Write(0); w.Write(32);
                    // Corners (dx dy) of a cell's two triangles: diagonal 0,0 - 1,1 where i + j is even, 1,0 - 0,1 where odd.
                    string[] corners = { "001011", "001101", "001001", "101101" };
                    for (int k = 0; k < 32; k++)
                    {
                        int i = k / 8, j = k / 2 % 4;
                        string s = corners[(i + j) % 2 * 2 + k % 2], id = "T" + k;
                        for (int c = 0; c < 6; c += 2)
                        {
                            double x = -20 + 20 * (i + s[c] - '0'), y = -20 + 20 * (j + s[c + 1] - '0');
                            w.Write(x); w.Write(y); w.Write(100 + 0.02 * x + 0.01 * y);
                            if (c == 0) { w.Write(id.Length); w.Write(System.Text.Encoding.ASCII.GetBytes(id)); }
                        }
                    }
                }
                db.ReadDwgFile(f, FileShare.Read, false, null);
                db.OpenDocument(f);
                Dispose();
            }
            public void Dispose()
            {
                psm_Vars.PrTrasses = new Trasses(false);
                psm_Vars.PrComms = new Communics();
                psm_Vars.ActiveTrassa = null;
                psm_Vars.Treangles.Clear();
            }

            /// <summary>The routes read as the start reads them, then the surface loaded (PSM_TRG_LOAD).</summary>
            static void Load()
            {
                psm_connamds_F.app_init();
                new psm_commands_test().psm_command_load();
            }
            /// <summary>The ground profile's points "x:H" (x = length × ms.x), as its readers take it (the first).</summary>
            static string Ground(Trassa t)
            {
                string s = "";
                for (piket p = t.RelefLines[0]; p != null; p = p.GetBase()) s += (s == "" ? "" : ";") + Math.Round(p.x, 3) + ":" + Math.Round(p.H1.H, 3);
                return s;
            }

            /// <summary>"Установить" after the surface is loaded, also when it was pressed once before (no surface yet).</summary>
            [Theory]
            [InlineData(false)]
            [InlineData(true)]
            public void PSM_TRS_INIT_Установить_sets_the_ticked_routes_and_their_ground_from_the_loaded_surface(bool setBeforeLoad)
            {
                Action set = () =>
                {
                    Run("COMM_TRS_INIT");
                    Form f = Application.OpenForms.Cast<Form>().Last(x => x is FrmStartData);
                    TreeNode[] groups = ((TreeView)f.Controls.Find("TrassaTree", true).Single()).Nodes.Cast<TreeNode>().ToArray();
                    groups.Single(n => n.Text == "Проект ГНБ").Checked = true;
                    TreeNode kan = groups.Single(n => n.Text == "Бытовая канализация");
                    kan.Checked = true;
                    ((SetInitDataCommunic)kan.Tag).Mater = "Трубы ПЭ";
                    ((SetInitDataCommunic)kan.Tag).Dia = "200:11.9";
                    ((Button)f.Controls.Find("bOK", true).Single()).PerformClick();
                };
                psm_connamds_F.app_init();
                if (setBeforeLoad) set();
                new psm_commands_test().psm_command_load();
                set();
                Communic k1 = Route("Канализация К1").Trubs[0];
                Assert.Equal(new object[] { "Трубы ПЭ", 200, 11.9, 100 }, new object[] { k1.Mater, k1.Dia_project, k1.sw, k1.Podsypka });
                // The end level: the ground at 25,55 (100 + 0.5 + 0.55) less 1 m and the invert (0.1 + 0.0119)
                Assert.Equal(99.9381, k1.AXE.GetBase().H1.H, 6);
                // 100 + 0.02 x + 0.5 at x = -5, at the sides of the 6 triangles crossed (x = 0, 10 … 40) and at 45, kept at
                // length × ms.x (scale 500: 0.2)
                Assert.Equal("0:100.4;1:100.5;3:100.7;5:100.9;7:101.1;9:101.3;10:101.4", Ground(Route("ГНБ-2")));
            }

            [Fact]
            public void PSM_TAB_PERES_lists_the_crossing_with_the_other_project_route_and_its_level_there()
            {
                // The surface loaded before the routes are read (as for a drawing opened after it).
                new psm_commands_test().psm_command_load();
                psm_connamds_F.app_init();
                Route("ГНБ-2").CALC_BLACK_ZEM();
                Answers("0,-30");
                psm_connamds_F.COMM_CreateTabl_Pereses();
                Table t = db.All<Table>().Single();
                // К1 crossed at 25,50, 50 of its 55 m: 98 - 1 × 50 / 55, in the format "#.00" that the table asks for
                Assert.Equal(new[] { "Пр.К1", "∅150", "97,09лот." }, Enumerable.Range(2, 3).Select(c => t.Cells[1, c].Contents[0].TextString));
            }

            [Fact]
            public void PSM_GNB_PROTOKOL_gives_the_depth_under_the_ground_at_each_rod_also_after_the_drawing_is_reopened()
            {
                Load();
                Run("COMM_TRS_GET_PROFIL", "#70", "0,600", "100.4", "1");
                // Reopened: the routes read again, the drill line taken back from the pipes.
                psm_Vars.PrTrasses = new Trasses(false);
                psm_Vars.ActiveTrassa = null;
                psm_connamds_F.app_init();
                Route("ГНБ-2").CALC_BLACK_ZEM();
                Run("Add_tabl_GNB_Protokol", "60,-30");
                Table t = db.All<Table>().Single();
                // Ground 100.4 + 0.02 L less the drill line (100.4 - 0.3 L to L = 9.578, 97.4 to 40, then up 0.3 a metre):
                // at L = 2.873 100.457 - 99.538; at 38.56 101.171 - 97.4; at 44.367 101.287 - 98.71.
                Assert.Equal(17, t.NumRows);
                Assert.Equal(new[] { "0", "92", "377", "258" }, new[] { 1, 2, 14, 16 }.Select(r => t.Cells[r, 3].Contents[0].TextString));
            }
        }
    }
}
