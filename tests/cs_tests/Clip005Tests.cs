using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using obmevel.psm_knl.psm_Kernel;
using Xunit;
using psm_Vars = obmevel.psm_knl.psm_Global.psm_Vars;
using static cs_tests.Drawings;

namespace cs_tests
{
    /// <summary>
    /// 005 commands that read text the user copied to the clipboard (the runner's --clipboard),
    /// with the texts of examples/clip005_*.txt. (PSM_POLY_FROM_BUFFER_XY, _YX and _XY_12345 are
    /// in Misc005Tests.)
    /// </summary>
    [Collection("drawing")]
    public class Clip005Tests
    {
        static Database db;

        /// <summary>Opens a copy of the example drawing (or an empty one) and puts the example text on the clipboard.</summary>
        static void Open(string dwg, string clip)
        {
            string f = Path.Combine(Path.GetTempPath(), "clip005_" + Guid.NewGuid().ToString("N") + ".txt");
            if (dwg == null) File.WriteAllLines(f, new[] { "LAYER name=0 handle=F", "STYLE name=Standard handle=10", "REGAPP name=ACAD handle=11" });
            else File.Copy(Path.Combine(Examples, dwg), f);
            db = new Database(false, true);
            db.ReadDwgFile(f, FileShare.Read, false, null);
            db.OpenDocument(f);
            psm_Vars.PrTrasses = new Trasses(false);
            psm_Vars.ActiveTrassa = null;
            psm_Vars.ActiveTrassaIndex = -1;
            if (clip != null) Clipboard.SetText(File.ReadAllText(Path.Combine(Examples, clip)));
        }

        /// <summary>Types the command, as the runner does; its message boxes are closed at once (as --autoclose does) while it runs.</summary>
        static void Run(string command)
        {
            MethodInfo m = Command(command);
            EventHandler close = (s, e) => { foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal && f.Visible).ToList()) f.Close(); };
            Application.Idle += close;
            try { m.Invoke(m.IsStatic ? null : Activator.CreateInstance(m.DeclaringType, true), null); Application.DoEvents(); }
            finally { Application.Idle -= close; }
        }


        [Fact]
        public void PSM_POLY_FROM_BUFFER_YX_12345_draws_the_copied_table_with_Y_as_x()
        {
            Open(null, "clip005_12345.txt");
            Run("PSM_POLY_FROM_BUFFER_YX_12345");
            // The header row adds no empty polyline; the table after it is drawn.
            Assert.Equal(new[] { "300.2,500.1;340.2,500.1;340.2,530.1;300.2,500.1" }, db.All<Polyline>().Select(Pts));
        }

        [Fact]
        public void PSM_KADASTR_POLY_BUFFER_defines_a_block_per_table_between_the_markers()
        {
            Open(null, "clip005_kadastr.txt");
            Run("PSM_KADASTR_POLY_BUFFER");
            Assert.Equal("300.2,500.1;340.2,500.1;340.2,530.1;300.2,530.1;300.2,500.1", Pts(db.All<Polyline>("_PSM_KADASTR__0001").Single()));
            Assert.Equal("305,505;315,505;315,515;305,505", Pts(db.All<Polyline>("_PSM_KADASTR__0002").Single()));
            Assert.Equal(4, db.All<DBText>("_PSM_KADASTR__0002").Count);
            // The same extract with tabs for spaces is read by the second pass.
            Open(null, null);
            Clipboard.SetText(File.ReadAllText(Path.Combine(Examples, "clip005_kadastr.txt")).Replace(' ', '\t'));
            Run("PSM_KADASTR_POLY_BUFFER");
            Assert.Equal("300.2,500.1;340.2,500.1;340.2,530.1;300.2,530.1;300.2,500.1", Pts(db.All<Polyline>("_PSM_KADASTR__0001").Single()));
        }

        [Fact]
        public void PSM_KADASTR_POLY_BUFFER_2_draws_each_parcel_on_the_layer_of_its_number()
        {
            Open(null, "clip005_kadastr.txt");
            Run("PSM_KADASTR_POLY_BUFFER_2");
            var p = db.All<Polyline>();
            // The ring ends where point 1 comes again; the vertices are added in reverse order.
            Assert.Equal(new[] { "50_20_0010101_15", "50_20_0010101_15_1" }, p.Select(x => x.Layer));
            Assert.Equal("300.2,530.1;340.2,530.1;340.2,500.1;300.2,500.1", Pts(p[0]));
            Assert.Equal("315,515;315,505;305,505", Pts(p[1]));
            Assert.True(p.All(x => x.Closed));
        }

        [Fact]
        public void PSM_KADASTR_POLY_BUFFER_2_ends_a_parcel_at_the_end_marker_when_point_1_is_not_repeated()
        {
            Open(null, null);
            var l = File.ReadAllLines(Path.Combine(Examples, "clip005_kadastr.txt"));
            // The extract without the rows that repeat point 1 before each end marker.
            Clipboard.SetText(string.Join("\n", l.Where((x, i) => i + 1 == l.Length || !l[i + 1].StartsWith("Государственный"))));
            Run("PSM_KADASTR_POLY_BUFFER_2");
            Assert.Equal(new[] { "300.2,530.1;340.2,530.1;340.2,500.1;300.2,500.1", "315,515;315,505;305,505" }, db.All<Polyline>().Select(Pts));
        }

        // ------------------------------------------------------------------ rules

        [Fact]
        public void Each_s_in_the_copied_text_starts_a_new_polyline()
        {
            Open(null, "clip005_xy.txt");
            Run("PSM_POLY_FROM_BUFFER_XY");
            Assert.Equal(new[] { "100.5,200.25;150,200.25;150,260", "300,400;320,410" }, db.All<Polyline>().Select(Pts));
        }

        [Theory]
        [InlineData("3 500,10 300.20", "500.1 300.2 3")]
        [InlineData("3 500.10", null)]
        [InlineData("3 500.10 -", null)]
        public void A_cadastral_row_gives_X_Y_and_the_point_number(string row, string expected)
        {
            Open(null, null);
            double[] vals;
            bool ok = new psm_cfunc.psm_connamds_F().getVals(row, out vals, ' ');
            Assert.Equal(expected, ok ? string.Join(" ", vals) : null);
        }

        /// <summary>
        /// Runs after the collection's other classes: the first message box shown in the collection
        /// (this command's) makes Routes005Tests' closer take the boxes Renrolia006Tests reads.
        /// </summary>
        [Collection("drawing")]
        public class Routes
        {
            [Fact]
            public void PSM_GET_PIK_BUFFER_labels_the_named_points_and_numbers_the_angles()
            {
                Open("clip005_pik.dwg.txt", "clip005_pik.txt");
                Run("PSM_GET_PIK_BUFFER");
                Assert.Equal(new[] { "Колодец УПГ1\nПК0", "Угол УПГ2, выход\nПК2+10.0" }, db.All<MLeader>().Select(m => m.MText.Text.Replace(",0", ".0")));
                Trassa trs = psm_Vars.PrTrasses.ToList().Single();
                Assert.Equal("т1\tКолодец УПГ1", trs.Trubs[0].AXE.NameHar);
                Assert.Equal("Т3\tУгол УПГ2, выход", trs.Trubs[1].AXE.GetBase().NameHar);
            }
        }
    }
}
