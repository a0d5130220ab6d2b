using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using obmevel.psm_knl.psm_Kernel;
using Xunit;
using psm_Vars = obmevel.psm_knl.psm_Global.psm_Vars;

namespace cs_tests
{
    // The drill line of a directional drilling route, as the kernel's profile calculation
    // (ESKIZ_CALC, GNB_CALC) makes it for a route without pipes yet.
    [Collection("drawing")]
    public class DrillingTests
    {
        [Fact]
        public void Drill_line_that_starts_after_a_left_offset_comes_back_up_to_the_exit_level()
        {
            Database db = PsmAcCheck.NewDrawing("drilling.dwg");
            Point2d[] p = { new Point2d(0, 0), new Point2d(25, 0) };
            var t = new Trassa(0, 0, PsmAcCheck.Axis(PsmAcCheck.AddAxis(db, "_ТС_ОСЬ", p), p)) { TypeComm = "Проект ГНБ", masx = "500" };
            t.TrassaPiket.x = 100;   // entry level
            t.TrassaPiket.y = 100;   // exit level
            t.DXgnb1 = 10;
            t.GNBStartUklon = 20;
            psm_Vars.ActiveTrassa = t;   // its level rods take the active route's slope

            t.ESKIZ_CALC(true, false);

            // down and back up in 3 m rods, with one level rod between, ending by 25 m
            Assert.Equal(100, t.ControlSPnt[t.ControlSPnt.Count - 1].y, 6);
        }
    }
}
