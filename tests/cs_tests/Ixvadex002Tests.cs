/*
 * Checks how the ixvadex well commands stack well parts as blocks in a fresh drawing. Each test
 * builds a route or a well description, runs a Panel_commands command and reads back the block
 * references in model space. Route makes a two-leg route with flat ground. AsProjectRoute puts
 * that route in the shared psm_Vars.PrTrasses for one command and empties the list again, even if
 * the command throws. Inserts returns model-space inserts in enumeration order, which the
 * assertions index by position. Rules tests the helpers directly: the opening offset, the slab
 * size read from a mark, and the part stacking.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using ixvadex;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Global;
using obmevel.psm_knl.psm_Kernel;
using Xunit;

namespace cs_tests
{
    /// <summary>
    /// 002 ixvadex: well parts built as blocks and stacked on the wells of the project routes, in
    /// a drawing of the CAD stand-in. Tests that draw share one collection, so that they do not run
    /// at once on the one active document.
    /// </summary>
    [Collection("drawing")]
    public class Ixvadex002Tests
    {
        /// <summary>
        /// Looks only at the top level of model space, so inserts nested inside block definitions
        /// are not returned. The transaction is committed before the list is returned; callers only
        /// read Name, Position and GeometricExtents from the results.
        /// </summary>
        internal static List<BlockReference> Inserts(Database db)
        {
            var res = new List<BlockReference>();
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var ms = (BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead);
                // Model space yields ObjectIds of every kind, and the pattern match drops anything
                // that is not a block reference.
                foreach (ObjectId id in ms)
                    if (tr.GetObject(id, OpenMode.ForRead) is BlockReference br) res.Add(br);
                tr.Commit();
            }
            return res;
        }
        /// <summary>Route 0,0 → 30,40 → 30,100 of two pipes, ground at 125 all along.</summary>
        internal static Trassa Route(string type)
        {
            var axe = new piket(0, 0);
            axe.Add(new piket(30, 40));
            axe.Add(new piket(30, 100));
            // The legs are 0,0→30,40 (length 50) and 30,40→30,100 (length 60). After ESKIZ_CALC
            // the tests reach the wells at these three points through the two pipes in t.Trubs.
            var t = new Trassa(0, 0, axe);
            t.ms = new piket(1, 1);
            t.TypeComm = type;
            t.TrassaPiket.x = 120;
            t.TrassaPiket.y = 118;
            t.ESKIZ_CALC(true, false);
            // The ground runs from 0 to 110, which is the 50 + 60 length of the route, so each
            // well, the last one included, finds ground at 125.
            var ground = new piket(0, 0, new descrH(125, "зем"));
            ground.Add(new piket(110, 0, new descrH(125, "зем")));
            t.RelefLines.Add(ground);
            // Marks the wells at both ends of every pipe visible; the well test expects one block
            // for each of the three well positions.
            foreach (Communic c in t.Trubs) { c.LColVis = true; c.RColVis = true; }
            return t;
        }

        /// <summary>Runs the command with t as the one project route.</summary>
        static void AsProjectRoute(Trassa t, System.Action command)
        {
            // PrTrasses is global state that the commands read. A new list holding only t keeps
            // routes from earlier tests out, and the finally block empties it again so later tests
            // start with no project route.
            psm_Vars.PrTrasses = new Trasses(false);
            psm_Vars.PrTrasses.Add(t);
            try
            {
                command();
            }
            finally
            {
                psm_Vars.PrTrasses = new Trasses(false);
            }
        }

        [Fact]
        public void PSM_TRS_3D_WELL_sets_each_duct_well_below_the_ground_by_neck_and_chamber()
        {
            Database db = PsmAcCheck.NewDrawing("test.dwg");
            Trassa t = Route("Телефонная канализация");
            // The middle well at 30,40 is reached through the second pipe's left end, so the three
            // entries are the wells at 0,0, 30,40 and 30,100 in that order.
            var wells = new List<DataColdec> { t.Trubs[0].dtColLeft, t.Trubs[1].dtColLeft, t.Trubs[1].dtColRight };
            for (int i = 0; i < 3; i++)
            {
                wells[i].Col_Number = "К" + (i + 1);
                wells[i].typeCol_ = "ККС-2-10";
                wells[i].Hgorlovina = 600;
                wells[i].cH = 1300;
                wells[i].Materials = new List<Vallevo_Izdelie>();
            }
            AsProjectRoute(t, () => new Panel_commands().trs_3d_model_well());
            // The test relies on the order model space yields the inserts in matching the order of
            // the wells list; the plan array below checks this by position.
            var kks = Inserts(db).Where(b => b.Name == "PSM_KKC_2_10").ToList();
            Assert.Equal(3, kks.Count);
            double[,] plan = { { 0, 0 }, { 30, 40 }, { 30, 100 } };
            for (int i = 0; i < 3; i++)
            {
                // 125 - (600 + 1300) / 1000; the two halves of a ККС-2 stand 1.3 high.
                Assert.Equal(plan[i, 0], kks[i].Position.X, 6);
                Assert.Equal(plan[i, 1], kks[i].Position.Y, 6);
                Assert.Equal(123.1, kks[i].Position.Z, 6);
                Assert.Equal(1.3, kks[i].GeometricExtents.MaxPoint.Z - kks[i].GeometricExtents.MinPoint.Z, 6);
            }
            Assert.All(wells, w => Assert.Empty(w.Materials));   // each well keeps its own parts list
        }

        [Fact]
        public void PSM_TRS_3D_LOCAL_draws_the_route_axis_through_both_levels_of_a_drop()
        {
            Database db = PsmAcCheck.NewDrawing("test.dwg");
            Trassa t = Route("Водопровод");
            double[] levels = { 122.5, 122.2, 122.1, 121.8 };   // the well at 30,40 has a drop of 0.1
            // H1 of each axis is the level at the start of the pipe and @base.H1 the level at its
            // end, so the pipes arrive at 30,40 at 122.2 and leave at 122.1.
            t.Trubs[0].AXE.H1.H = levels[0]; t.Trubs[0].AXE.@base.H1.H = levels[1];
            t.Trubs[1].AXE.H1.H = levels[2]; t.Trubs[1].AXE.@base.H1.H = levels[3];
            AsProjectRoute(t, () => new Panel_commands().PSM_COMM_TRS_3D_LOC());
            Polyline3d axis = db.All<Polyline3d>().Single();
            // The axis has four vertices because 30,40 appears twice: once at 122.2 as the end of
            // the first pipe and once at 122.1 as the start of the second. Parameters 1 and 2
            // therefore share X 30.
            Assert.Equal(levels, Enumerable.Range(0, 4).Select(i => axis.GetPointAtParameter(i).Z));
            Assert.Equal(30, axis.GetPointAtParameter(2).X, 6);
        }

        [Fact]
        public void A_lettered_cover_without_an_ornament_has_its_base_and_the_grating_none()
        {
            Database db = PsmAcCheck.NewDrawing("test.dwg");
            // Lists the names of the inserts inside the block definition that carries the cover's
            // name; this is how the parts of an assembled cover are seen.
            System.Func<BlockReference, List<string>> parts = cover => db.All<BlockReference>(cover.Name).Select(b => b.Name).ToList();
            Assert.Contains("IXVADEX_COVER_BASE_ELEM_", parts(cyteria_cap_cover.cyteria_cover.sborka("Д", 2, 0, 0, 1)));
            Assert.DoesNotContain("IXVADEX_COVER_BASE_ELEM_", parts(cyteria_cap_cover.cyteria_cover.sborka("РЕШ", 2, 0, 0, 1)));
        }

        /// <summary>The rules the stacking of a well and the choice of its slabs rest on.</summary>
        [Collection("drawing")]
        public class Rules
        {
            [Theory]
            [InlineData(1000, 150)]
            [InlineData(1500, 150)]
            [InlineData(1999, 150)]
            [InlineData(2000, 500)]
            [InlineData(2500, 500)]
            public void Select_offset_1_puts_the_opening_150_off_the_axis_below_2000_and_500_from_there(int D, int offset)
            {
                // The switch is at 2000: 1999 still gives 150, while 2000 and above give 500.
                Assert.Equal(offset, Panel_commands.Select_offset_1(D));
            }

            [Theory]
            [InlineData("1ПП15-2", "15")]
            [InlineData("2ПП20-1", "20")]
            [InlineData("ПК-10ч-1", "10")]
            [InlineData("КC-15-9", "")]
            public void GetDiaPP_reads_the_slab_size_from_the_mark(string mark, string dia)
            {
                // The size is the digits after a listed prefix, up to the next hyphen or letter:
                // "1ПП15-2" gives "15" and "ПК-10ч-1" gives "10". A mark with no listed prefix,
                // such as "КC-15-9", gives no size.
                Assert.Equal(dia, new Panel_commands().GetDiaPP(mark, new[] { "1ПП", "ПК-", "2ПП" }));
            }

            [Fact]
            public void Scan_materials_stacks_the_parts_by_their_heights_and_lists_them()
            {
                Database db = PsmAcCheck.NewDrawing("test.dwg");
                // cDia 1500 selects the 15-series parts and sets the ring width checked below;
                // AngelPlan 0 keeps the opening offset along X.
                var dc = new DataColdec { cDia = 1500, AngelPlan = 0, Materials = new List<Vallevo_Izdelie>() };
                string[,] parts =
                {
                    { psm_vallevo_konstructor.DNO_15, "" },
                    { "КC-15-9", psm_vallevo_konstructor.K15 },
                    { psm_vallevo_konstructor.PP15_2, "" },
                    { psm_vallevo_konstructor.KO_6, "" },
                    { "К-7-3", "" },
                };
                // Added in reverse: the stack follows the drawing order, not the list order.
                for (int i = parts.GetLength(0) - 1; i >= 0; i--)
                    dc.Materials.Add(new Vallevo_Izdelie(0, parts[i, 0], new System.Drawing.Point(0, 0), i, 0, parts[i, 1], ""));
                // Scan_materials appends one line per part to names after this header line.
                string names = "К1\r\n";

                // 10 and 20 are the plan point and 100 the bottom level: the lowest part's
                // MinPoint.Z comes out at 100, and the neck sits at X 10 + 0.15.
                new Panel_commands().Scan_materials(dc, 10, 20, 100, ref names);

                var brs = Inserts(db);
                // Bottom to top: base slab, ring, cover slab, plate, neck. This matches the order
                // of the parts array, not the reversed order in which they were added.
                string[] blocks = { "PSM_PN_2000_120", "PSM_KC_15_9", "PSM_PP_1680_350_150_150", "PSM_KO_6_0.7", "CYTERIA_K_70_2.9" };
                Assert.Equal(blocks, brs.Select(b => b.Name).ToArray());
                // ПН-15: 120 thick (a 2000 slab); ring 900; ПП 150; plate КО-6 70; neck К-7-3 3 dm less 10 mm.
                double[] levels = { 100, 100.12, 101.02, 101.17, 101.24 };
                double[] heights = { 0.12, 0.9, 0.15, 0.07, 0.29 };
                for (int i = 0; i < 5; i++)
                {
                    Assert.Equal(levels[i], brs[i].GeometricExtents.MinPoint.Z, 6);
                    Assert.Equal(heights[i], brs[i].GeometricExtents.MaxPoint.Z - brs[i].GeometricExtents.MinPoint.Z, 6);
                }
                // Ring 1500 inside, 1680 outside; the plate and the neck stand 150 off the axis, over the opening.
                Assert.Equal(0.84, brs[1].GeometricExtents.MaxPoint.X - 10, 6);
                // 0.15 is Select_offset_1(1500) = 150 mm, converted to metres.
                Assert.Equal(10.15, brs[4].Position.X, 6);
                Assert.StartsWith("К1\r\n", names);
                // Each part line pairs the kind of part with its full mark, separated by "||".
                Assert.Contains("КС-15 || КС-15-9\r\n", names);
                Assert.EndsWith("|| К-7-3\r\n", names);
            }
        }
    }
}
