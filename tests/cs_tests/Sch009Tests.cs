/*
 * These tests check the sizing of a gravity sewer network: both the full command on a small
 * drawing, and the tables and formulas beneath it. For each test, Sch009NetworkTests reads
 * network.txt into a fresh database, loads the settings if they are missing, and replaces the
 * existing ground with two triangles of the plane H = 100 - 0.01 x, with no design ground. Calc
 * answers the command's prompt and returns the scheme that COMM_CALC leaves in the static
 * psm_console.sh. The other tests then inspect that scheme, the drawing and the edit dialog.
 * Sch009RulesTests needs no drawing: it builds standalone sections on a 40 m axis with a chosen
 * SDR 17 catalogue pipe and calls the sizing methods directly.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using psm_sch;
using Xunit;
using psm_Global = obmevel.psm_knl.psm_Global;
using static cs_tests.Drawings;

namespace cs_tests
{
    /// <summary>
    /// 009 psm_sch: PSM_KAN_SCH_CALC on data/sch009/network.txt (heads A (0,0)-(40,0)-(70,20) and B (70,60)-(70,20),
    /// outlet C (70,20)-(120,20), all on layer K1) over an existing ground H = 100 - 0.01 x, the prompt answered as in
    /// the runner; then the rules the sizing rests on.
    /// </summary>
    [Collection("drawing")]
    public class Sch009NetworkTests : IDisposable
    {
        /// <summary>
        /// The data folder is found from the test assembly's own location, one level up and then
        /// under tests/cs_tests/data/sch009.
        /// </summary>
        static readonly string Data = Path.Combine(Path.GetDirectoryName(typeof(Sch009NetworkTests).Assembly.Location), "..", "tests", "cs_tests", "data", "sch009");
        readonly Database db;

        public Sch009NetworkTests()
        {
            db = new Database(false, true);
            db.ReadDwgFile(Path.Combine(Data, "network.txt"), FileShare.Read, false, null);
            db.OpenDocument("sch009.dwg");
            // The node labels format levels with the settings, which the session loads (005 app_init).
            if (psm_Global.psm_Vars.psmSettings == null) psm_Global.psm_Vars.psmSettings = psm_function_system.sys_Load_Settings("1");
            // Existing ground as PSM_TRG_LOAD leaves it: two triangles over (-10,-10)-(130,70); no design ground.
            psm_Global.psm_Vars.Treangles.Clear();
            psm_Global.psm_Vars.RedTreangles.Clear();
            // The height depends only on x, so any point inside the rectangle gets exactly 100 -
            // 0.01 x. For example, the junction at x = 70 gets 99.3 and the outlet at x = 120 gets
            // 98.8.
            piket p1 = G(-10, -10), p2 = G(130, -10), p3 = G(130, 70), p4 = G(-10, 70);
            // Both triangles share the diagonal p1-p3, so together they cover the whole rectangle
            // and every node of the network.
            psm_Global.psm_Vars.Treangles.Add(p1.CreateTreang(p1, p2, p3));
            psm_Global.psm_Vars.Treangles.Add(p1.CreateTreang(p1, p3, p4));
        }
        public void Dispose()
        {
            // Only the existing ground is cleared here; the design ground is cleared again by each
            // constructor.
            psm_Global.psm_Vars.Treangles.Clear();
        }
        static piket G(double x, double y) { return new piket(x, y, new descrH(100 - 0.01 * x, "сущ.")); }

        static psm_Shema Calc()
        {
            // The reply "#A1" answers the command's prompt; with "#D1" or "*cancel*" instead, the
            // command calculates nothing.
            Answers("#A1");
            psm_console.COMM_CALC();
            return psm_console.sh;
        }
        static Potok Section(psm_Shema sh, double x1, double y1)
        {
            // This uses exact double equality on the start point, which works because the data
            // coordinates are whole numbers. Single throws when no section, or more than one,
            // starts at that point.
            return sh.pts.Single(p => p.start.x == x1 && p.start.y == y1);
        }

        [Fact]
        public void Every_segment_of_the_layer_is_a_section_and_touching_ends_are_one_node()
        {
            psm_Shema sh = Calc();
            // Polyline A has two segments, so handle A1 appears twice among the four sections,
            // next to B1 and C1.
            Assert.Equal(4, sh.pts.Count);
            // (0,0), (40,0), (70,60), the junction (70,20) and the outlet (120,20)
            Assert.Equal(5, sh.nds.Count);
            Node junction = sh.nds.Single(n => n.pos.x == 70 && n.pos.y == 20);
            Assert.Equal(2, junction.Input.Count);
            Assert.Single(junction.Output);
            Assert.Same(Section(sh, 70, 20), junction.Output[0]);
            Assert.Equal(new[] { "A1", "A1", "B1", "C1" }, sh.pts.Select(p => p.PrimitiveID).OrderBy(s => s));
            // ground from the triangles at each node: 100 - 0.01 x
            Assert.Equal(99.3, junction.ExZem, 6);
            // With no design ground, PrZem keeps the error value, so ActualZem falls back to the
            // existing ground.
            Assert.Equal(psm_console.hErrVal, junction.PrZem);
            Assert.Equal(99.3, junction.ActualZem(), 6);
        }

        [Fact]
        public void Heads_start_1_8_m_below_ground_and_grow_to_the_size_that_carries_the_peak_flow()
        {
            psm_Shema sh = Calc();
            Potok a1 = Section(sh, 0, 0), b = Section(sh, 70, 60);
            // 3 l/s at a head, peaking factor 6: 18 l/s. Full of 0.6 at v >= 0.9 m/s a 200 pipe carries ~13.7 l/s
            // and a 225 ~17.4 l/s, so 250x14.8 (inner 220.4) is taken; each growth drops both inverts by the growth
            // of the inner diameter: 98.20 - (220.4 - 176.2) / 1000 = 98.1558.
            Assert.Equal(3, a1.QSource);
            // Average 3 l/s times the peaking factor 6 at 3 l/s from the table gives 18 l/s.
            Assert.Equal(18, a1.QSource * a1.Select_knp(a1.QSource), 9);
            Assert.Equal("250х14.8", a1.DiamShow);
            Assert.Equal(250, a1.Mytrb.Dia_project);
            Assert.Equal(98.1558, a1.Otm1, 4);
            // Head B sits at x = 70, where the ground is 99.3. It starts 1.8 m below that and
            // drops by the same 0.0442 m growth from 176.2 to 220.4 mm inner diameter, giving
            // 97.4558.
            Assert.Equal(99.3 - 1.8 - 0.0442, b.Otm1, 4);
            // slope: the minimum 1 / 220.4 raised in steps of 0.0005 until v reaches 0.9 m/s: 4 steps
            Assert.Equal(1 / 220.4 + 4 * 0.0005, (a1.Otm1 - a1.Otm2) / 40, 6);
            // 1 / 220.4 = 0.004537, plus 0.002, gives 0.006537, shown rounded to 0.00654.
            Assert.Equal(0.00654, a1.iShow);
            // 98.1558 - 40 x 0.006537 = 98.1558 - 0.2615 = 97.8943.
            Assert.Equal(97.8943, a1.Otm2, 4);
            Assert.Equal(0.90755, a1.vshow);
            Assert.Equal(0.9, a1.Vmin);
            // The capacity of 21.69 l/s at the design fill exceeds the 18 l/s peak.
            Assert.Equal(21.6913, a1.q, 3);
            Assert.Equal(0.6, a1.maxH);
            // the computed inverts are on the section's axis, which the node labels show
            Assert.Equal(a1.Otm1, a1.Mytrb.AXE.H1.H);
            // GetBase of the axis is its end point, so the start and end inverts sit on the axis's
            // two points.
            Assert.Equal(a1.Otm2, a1.Mytrb.AXE.GetBase().H1.H);
        }

        [Fact]
        public void Downstream_sections_follow_on_from_the_lowest_crown_and_carry_the_sum_of_their_inflows()
        {
            psm_Shema sh = Calc();
            Potok a1 = Section(sh, 0, 0), a2 = Section(sh, 40, 0), b = Section(sh, 70, 60), c = Section(sh, 70, 20);
            // A2 continues A1's pipe from A1's end invert; it keeps A1's velocity as its minimum
            Assert.Equal(a1.Otm2, a2.Otm1, 6);
            Assert.Equal("250х14.8", a2.DiamShow);
            Assert.Equal(a1.v, a2.Vmin, 9);
            Assert.Equal(0.00654, a2.iShow);
            // A2 runs from (40,0) to (70,20), a length of about 36.06 m. At the same slope that
            // gives 97.8943 - 0.2358 = 97.6586.
            Assert.Equal(97.6586, a2.Otm2, 4);
            // B is 40 m long: 97.4558 - 40 x 0.006537 = 97.1943.
            Assert.Equal(97.1943, b.Otm2, 4);
            // C: 3 + 3 l/s, factor 4.6 - 0.22 = 4.38, peak 26.28 l/s. It starts from the lowest crown at the junction
            // (B's: 97.1943 + 0.2204) and needs 280x16.6, which drops it by (246.8 - 220.4) / 1000.
            Assert.Equal(6, c.QSource);
            // 6 l/s lies halfway between the table's 5 l/s (4.6) and 7 l/s (4.16), giving 4.38.
            Assert.Equal(4.38, c.Kf);
            Assert.Equal("280х16.6", c.DiamShow);
            // B's crown at the junction is 97.1943 + 0.2204 = 97.4147, which is lower than A2's
            // 97.6586 + 0.2204. C's invert is that crown minus C's 0.2468 inner diameter, i.e.
            // 97.1679.
            Assert.Equal(b.Otm2 - 0.0264, c.Otm1, 4);
            Assert.Equal(97.1679, c.Otm1, 4);
            // C is 50 m long: 97.1679 - 50 x 0.00605 = 96.8654, within the 4-decimal tolerance.
            Assert.Equal(96.8653, c.Otm2, 4);
            Assert.Equal(0.00605, c.iShow);
            Assert.Equal(0.94167, c.vshow);
            Assert.Equal(28.2214, c.q, 3);
            foreach (Potok p in sh.pts)
            {
                Assert.True(p.q > p.QSource * p.Select_knp(p.QSource), p.PrimitiveID + ": carries the peak flow");
                Assert.True(p.v >= p.Vmin, p.PrimitiveID + ": not slower than the minimum");
                // Since inner = outer - 2s, invert + (outer - s)/1000 is the top of the outer
                // wall, so this is the real cover. At the outlet it is 98.8 - 96.8653 - 0.2634 ≈
                // 1.67 m.
                Assert.True(p.n2.ActualZem() - p.Otm2 - (p.SelectPipe.DiamOuter - p.SelectPipe.s) / 1000 >= 1.1 - 1e-9, p.PrimitiveID + ": cover 1.1 m");
            }
        }

        [Fact]
        public void A_flow_entered_for_a_head_is_kept_and_carried_downstream()
        {
            Answers("#A1");
            psm_Shema sh = new psm_Shema();
            sh.Load();
            // B's flow is changed between Load and Calc, so the test checks that Calc keeps an
            // entered value instead of resetting it.
            Section(sh, 70, 60).QSource = 10;
            sh.Calc();
            // B keeps its 10 l/s, in the section and in its polyline's xdata; C takes 3 + 10
            Assert.Equal(10, Section(sh, 70, 60).QSource);
            // The flow is the second xdata value, after the application name checked in the label
            // test.
            Assert.Equal(10.0, Convert.ToDouble(db.All<Polyline>().Single(p => p.Handle.ToString() == "B1").XData.AsArray()[1].Value));
            Assert.Equal(13, Section(sh, 70, 20).QSource);
        }

        [Fact]
        public void The_command_labels_every_node_and_draws_a_red_arrow_on_every_section()
        {
            psm_Shema sh = Calc();
            List<MLeader> labels = db.All<MLeader>();
            Assert.Equal(5, labels.Count);
            // Labels sit 5 units up and to the right of their node: (5,5) belongs to the head at
            // (0,0) and x = 125 to the outlet at 120.
            string head = labels.Single(m => m.MText.Location.X == 5 && m.MText.Location.Y == 5).MText.Contents;
            Assert.Contains("d250х14.8", head);
            // The depths are written with a decimal comma, so these checks compare the text as
            // written, while the slope check swaps commas for points.
            Assert.Contains("Hсущ. 1,84", head);          // depth 100.00 - 98.16
            Assert.Contains("Qмакс = 18л/с", head);
            Assert.Contains("i = 0.00654", head.Replace(',', '.'));
            string outlet = labels.Single(m => m.MText.Location.X == 125).MText.Contents;
            Assert.Contains("d280х16.6", outlet);
            Assert.Contains("Hсущ. 1,93", outlet);        // depth 98.80 - 96.87
            List<Hatch> arrows = db.All<Hatch>();
            Assert.Equal(4, arrows.Count);
            Assert.All(arrows, h => Assert.Equal(1, h.ColorIndex));
            // Besides the three network polylines, four more are counted, as many as there are
            // sections and red arrows.
            Assert.Equal(3 + 4, db.All<Polyline>().Count);
            // the flow of each polyline is kept in its xdata (the last section written: C1 6 l/s)
            Polyline c1 = db.All<Polyline>().Single(p => p.Handle.ToString() == "C1");
            TypedValue[] xd = c1.XData.AsArray();
            Assert.Equal(psm_console.XD_NAME_POTOK, xd[0].Value);
            Assert.Equal(6.0, Convert.ToDouble(xd[1].Value));
        }

        [Fact]
        public void The_flow_kept_in_the_xdata_is_read_back()
        {
            psm_Shema sh = Calc();
            // The call fills its first parameter through the argument array, so args[0] holds the
            // flow read back after the call.
            object[] args = { 0.0, Section(sh, 70, 20) };
            typeof(psm_console).GetMethod("acadnet_Potok_Xdata_Read").Invoke(null, args);
            Assert.Equal(6.0, args[0]);
        }

        [Fact]
        public void Ground_lookup_without_design_ground_leaves_each_section_axis_two_points()
        {
            psm_Shema sh = Calc();
            // Without design ground, looking up the ground adds no intermediate points, so an
            // axis's end point has no further base.
            Assert.All(sh.pts, p => Assert.Null(p.Mytrb.AXE.GetBase().GetBase()));
        }

        [Fact]
        public void Picking_no_polyline_calculates_nothing()
        {
            // A cancelled pick leaves psm_console.sh with no sections, and no labels or arrows are
            // drawn.
            Answers("*cancel*");
            psm_console.COMM_CALC();
            Assert.Empty(psm_console.sh.pts);
            // Any drawing state left by the first call would show up in the label and hatch checks
            // below.
            Answers("#D1");                                // a line, not a polyline
            psm_console.COMM_CALC();
            Assert.Empty(psm_console.sh.pts);
            Assert.Empty(db.All<MLeader>());
            Assert.Empty(db.All<Hatch>());
        }

        [Fact]
        public void The_edit_dialog_lists_each_outlet_with_its_sections_upstream()
        {
            psm_Shema sh = Calc();
            using (var dlg = new psm_kan_dialog())
            {
                Assert.NotNull(dlg.Icon);
                TreeView tree = Find<TreeView>(dlg);
                Assert.Single(tree.Nodes);
                TreeNode outlet = tree.Nodes[0];
                Assert.Equal("Сток 1", outlet.Text);
                TreeNode c = outlet.Nodes[0];
                Assert.Equal("Участок 1 [d 280мм]", c.Text);
                Assert.Same(Section(sh, 70, 20), c.Tag);
                // A1's first segment starts at (0,0) and is nested under the first upstream child,
                // so the tree runs from the outlet towards the heads.
                Assert.Equal(new[] { "Участок 2 [d 250мм]", "Участок 4 [d 250мм]" }, c.Nodes.Cast<TreeNode>().Select(n => n.Text));
                Assert.Equal("Участок 3 [d 250мм]", c.Nodes[0].Nodes[0].Text);
                Assert.Same(Section(sh, 0, 0), c.Nodes[0].Nodes[0].Tag);
            }
            // the outlet is marked in the drawing
            Assert.Single(db.All<Ellipse>(), e => e.Center.X == 120 && e.Center.Y == 20);
        }
        /// <summary>
        /// Searches depth first through nested controls and returns the first control of type T, or
        /// null if there is none.
        /// </summary>
        static T Find<T>(Control c) where T : Control
        {
            foreach (Control x in c.Controls)
            {
                if (x is T t) return t;
                T r = Find<T>(x);
                if (r != null) return r;
            }
            return null;
        }
    }

    /// <summary>009 psm_sch: the tables and formulas the sizing of a section rests on.</summary>
    public class Sch009RulesTests
    {
        /// <summary>
        /// Index and catalogue entry are set together, because NextPipe steps on from SelectIndex
        /// and the hydraulics read SelectPipe.
        /// </summary>
        static Potok Pipe(int index)
        {
            var axe = new piket(0, 0);
            axe.Add(new piket(40, 0));
            var p = new Potok(new Communic(axe));
            p.SelectIndex = index;
            p.SelectPipe = psmCatalog.SDR17[index];
            return p;
        }

        [Theory]
        [InlineData(3, 6.0)]
        [InlineData(5, 4.6)]
        [InlineData(7, 4.16)]
        [InlineData(10, 3.5)]
        [InlineData(15, 3.2)]
        [InlineData(35, 2.6)]
        [InlineData(75, 2.15)]
        [InlineData(200, 1.925)]
        [InlineData(400, 1.83)]
        [InlineData(750, 1.78)]
        [InlineData(3000, 1.635)]
        [InlineData(6000, 1.52)]
        public void Peaking_factor_falls_with_the_average_flow(double q, double k)
        {
            // The factor is read from this table, interpolated between rows; 6 l/s gives 4.38, as
            // in the network test.
            Assert.Equal(k, Pipe(0).Select_knp(q), 9);
        }

        [Theory]
        [InlineData(0.75, 200, 0.6)]
        [InlineData(0.7, 200, 0.6)]      // at the band's speed limit
        [InlineData(0.85, 350, 0.7)]
        [InlineData(0.85, 400, 0.7)]     // 400 is in two bands: the lower one wins
        [InlineData(0.95, 450, 0.75)]
        [InlineData(1.05, 600, 0.75)]
        [InlineData(1.15, 900, 0.75)]
        [InlineData(1.25, 1000, 0.6)]    // 1000 is in no band
        [InlineData(1.25, 1100, 0.8)]
        [InlineData(1.35, 1400, 0.8)]
        [InlineData(1.55, 1700, 0.8)]
        [InlineData(1.65, 2000, 0.8)]
        [InlineData(0.5, 1100, 0.6)]
        public void Largest_fill_by_velocity_and_inner_diameter(double v, double din, double hd)
        {
            Assert.Equal(hd, kan_params.Select_maxHD_HB_V(v, din));
        }

        [Theory]
        [InlineData(0.6, 176.2, 0.7)]
        [InlineData(0.7, 300, 0.8)]
        [InlineData(0.7, 250, 0.7)]
        [InlineData(0.75, 400, 0.7)]
        [InlineData(0.75, 450, 0.9)]
        [InlineData(0.75, 440.6, 0.9)]   // inner diameter of 500x29.7
        [InlineData(0.75, 600, 1.0)]
        [InlineData(0.75, 900, 1.1)]
        [InlineData(0.8, 1100, 1.2)]
        [InlineData(0.8, 1300, 1.3)]
        [InlineData(0.8, 1700, 1.5)]
        [InlineData(0.8, 2000, 1.6)]
        public void Minimum_velocity_by_fill_and_inner_diameter(double hd, double din, double v)
        {
            Assert.Equal(v, kan_params.Select_minV_By_HD(hd, din));
        }

        [Fact]
        public void Velocity_at_half_fill_is_Pavlovsky_with_the_hydraulic_radius_of_a_quarter_diameter()
        {
            Potok p = Pipe(0);
            double d = 0.1762, n = 0.014, i = 0.005, omega = 0;
            // CalcV returns the velocity and writes the wetted area into omega through the ref
            // parameter.
            double v = p.CalcV(0.5, i, n, ref omega);
            Assert.Equal(Math.PI * d * d / 8, omega, 8);
            double R = d / 4;
            // This is the Pavlovsky exponent for the roughness n and the hydraulic radius R, which
            // is d/4 at half fill.
            double y = 2.5 * Math.Sqrt(n) - 0.13 - 0.75 * Math.Sqrt(R) * (Math.Sqrt(n) - 0.1);
            Assert.Equal(1 / n * Math.Pow(R, y) * Math.Sqrt(R * i), v, 6);
            Assert.Equal(0.63738, v, 5);
        }

        [Fact]
        public void Wetted_areas_of_complementary_fills_make_the_full_circle_and_velocity_rises_with_fill_and_slope()
        {
            Potok p = Pipe(0);
            double o3 = 0, o7 = 0, o6 = 0, o6s = 0;
            double v3 = p.CalcV(0.3, 0.005, 0.014, ref o3);
            double v7 = p.CalcV(0.7, 0.005, 0.014, ref o7);
            // The wetted segments at fills 0.3 and 0.7 are complements, so their areas add up to
            // the full πd²/4.
            Assert.Equal(Math.PI * 0.1762 * 0.1762 / 4, o3 + o7, 8);
            Assert.True(v3 < v7);
            double v6 = p.CalcV(0.6, 0.005, 0.014, ref o6);
            double v6s = p.CalcV(0.6, 0.02, 0.014, ref o6s);
            Assert.Equal(o6, o6s);
            // The fill and the wetted area stay the same, so quadrupling the slope from 0.005 to
            // 0.02 doubles v.
            Assert.Equal(2 * v6, v6s, 9);                  // v grows with the root of the slope
        }

        [Fact]
        public void The_catalogue_is_SDR_17_in_ascending_sizes_and_agrees_with_the_assortment_table()
        {
            PipeGeometry[] c = psmCatalog.SDR17;
            Assert.Equal(15, c.Length);
            Assert.Equal(200, c[0].DiamOuter);
            Assert.Equal(1000, c[c.Length - 1].DiamOuter);
            for (int k = 1; k < c.Length; k++) Assert.True(c[k].DiamOuter > c[k - 1].DiamOuter);
            Assert.All(c, g => Assert.InRange(g.DiamOuter / g.s, 16.7, 17.0));
            // Each wall thickness must equal the library's SDR 17 assortment entry, keyed by the
            // outer diameter as a short.
            Assert.All(c, g => Assert.Equal(IS.Hydro.Common.PipesAssortment.Catalog["SDR 17"][(short)g.DiamOuter], g.s));
            // 200 - 2 x 11.9 = 176.2 mm.
            Assert.Equal(176.2, c[0].DiamInner, 4);
        }

        [Fact]
        public void Next_pipe_steps_through_the_catalogue_and_stops_after_the_last_size()
        {
            Potok p = Pipe(0);
            // The minimum slope is 1 over the inner diameter in mm; the 225 pipe's inner diameter
            // is 198.2, so minI(2) gives 2 / 198.2.
            Assert.Equal(1 / 176.2, p.minI(), 6);
            Assert.True(p.NextPipe());
            Assert.Equal(225, p.SelectPipe.DiamOuter);
            Assert.Equal(225, p.Mytrb.Dia_project);
            Assert.Equal(2 / 198.2, p.minI(2), 6);
            p = Pipe(13);
            // Index 13 steps to 14, the last entry (1000). A further NextPipe returns false and
            // keeps the pipe as it is.
            Assert.True(p.NextPipe());
            Assert.Equal(1000, p.SelectPipe.DiamOuter);
            Assert.False(p.NextPipe());
            Assert.Equal(1000, p.SelectPipe.DiamOuter);
        }

        [Fact]
        public void A_section_grows_from_the_pipe_it_starts_with()
        {
            Potok head = Pipe(3), down = Pipe(0);
            head.n1 = new Node(new psm_cfunc.point2d(0, 0));
            head.Set_Start_Diam();                          // a head starts from the smallest size
            Assert.True(head.NextPipe());
            Assert.Equal(225, head.SelectPipe.DiamOuter);
            down.n1 = new Node(new psm_cfunc.point2d(40, 0));
            // Pipe(3) is the 280 entry, so the downstream section starts there and the next size
            // is 315.
            down.n1.Input.Add(Pipe(3));
            down.Set_Start_Diam();                          // takes on the upstream 280
            Assert.True(down.NextPipe());
            Assert.Equal(315, down.SelectPipe.DiamOuter);
        }

        [Fact]
        public void Sewer_pipe_grows_through_the_sizes_of_its_series()
        {
            var p = new IS.Hydro.Sewerage.SewerPipe(432, 160, 0.005f, psm_console.SDR_17, 40, "пп") { H_D = 0.6f };
            // CalcDiam keeps moving to the next size of the series until the capacity Q reaches
            // the peak flow; 250 is the first size to do so.
            p.CalcDiam();   // 23 l/s at its peak: 160, 180, 200, 225, 250
            Assert.Equal(250, p.Dnom);
            Assert.True(p.Q >= p.Qmax_l_per_sec);
        }

        [Fact]
        public void Cast_iron_sewer_pipe_has_the_roughness_of_the_section_sizing()
        {
            var p = new IS.Hydro.Sewerage.SewerPipe(432, 200, 0.005f, psm_console.SDR_17, 40, psm_console.MAT_HI_C_STELL) { H_D = 0.5f };
            double omega = 0;
            // At half fill with a slope of 0.005, the sewer pipe's velocity must match CalcV's
            // result for the 200 catalogue pipe with roughness 0.014.
            Assert.Equal(Pipe(0).CalcV(0.5, 0.005, 0.014, ref omega), p.V, 4);   // 0.637 m/s
        }

        [Fact]
        public void Design_ground_takes_priority_over_existing_ground()
        {
            var n = new Node(new psm_cfunc.point2d(0, 0));
            // With neither ground set, ActualZem returns the error value; setting ExZem gives a
            // result, and PrZem then overrides it.
            Assert.Equal(psm_console.hErrVal, n.ActualZem());
            n.ExZem = 99.5;
            Assert.Equal(99.5, n.ActualZem());
            n.PrZem = 100.2;
            Assert.Equal(100.2, n.ActualZem());
        }
    }
}
