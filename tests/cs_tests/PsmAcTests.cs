using System;
using System.IO;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using psm_cfunc;
using Xunit;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
using psm_Global = obmevel.psm_knl.psm_Global;

namespace cs_tests
{
    // 010 psm_ac, the kernel's CAD adapter, reached the way the kernel reaches it: psm_acad_Global
    // loads psm_ac.dll from the kernel's folder and late-binds its members.
    [Collection("drawing")]
    public class PsmAcTests
    {
        [Fact]
        public void Kernel_finds_the_adapter()
        {
            Assert.Null(PsmAcCheck.MissingAdapterObject());
        }

        [Fact]
        public void Route_saved_through_the_kernel_comes_back_from_the_drawing()
        {
            Assert.Equal("", PsmAcCheck.RouteRoundTrip(PsmAcCheck.NewDrawing("plan_route.dwg"), Path.Combine(Path.GetTempPath(), "psm_ac_plan.txt")));
        }

        [Fact]
        public void Visibility_of_a_route_axis_follows_its_layer()
        {
            Database db = PsmAcCheck.NewDrawing("plan_layers.dwg");
            string h = PsmAcCheck.AddAxis(db, "ВОДОПРОВОД В1", new Point2d(0, 0), new Point2d(40, 0));
            Trassa trs = new Trassa(0, 0, PsmAcCheck.Axis(h, new Point2d(0, 0), new Point2d(40, 0)));

            Assert.Equal("ВОДОПРОВОД В1", trs.SolutionName);
            Assert.True(trs.IsVisibleAxe());

            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                LayerTable lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForRead);
                ((LayerTableRecord)tr.GetObject(lt["ВОДОПРОВОД В1"], OpenMode.ForWrite)).IsOff = true;
                tr.Commit();
            }
            Assert.False(trs.IsVisibleAxe());
            // The plan's identifier is made once and kept in the drawing.
            string guid = trs.IDName;
            Assert.NotEqual("", guid);
            Assert.Equal(guid, trs.IDName);
        }
    }

    /// <summary>
    /// The checks, also run in the CAD runner as the command PSM_AC_CHECK (cs_tests.dll loaded as
    /// a plug-in next to psm_cfunc.dll): the kernel's adapter objects and a route's round trip
    /// through the drawing.
    /// </summary>
    public class PsmAcCheck
    {
        /// <summary>
        /// The name of the first of the kernel's six adapter objects that is Nothing, or null.
        /// </summary>
        public static string MissingAdapterObject()
        {
            if (psm_acad_Global.ObjAcfNet == null) return "ObjAcfNet";
            if (psm_acad_Global.ObjAcCmd == null) return "ObjAcCmd";
            if (psm_acad_Global.ObjAcCmdPanel == null) return "ObjAcCmdPanel";
            if (psm_acad_Global.ObjAcCmd_Panel_POS == null) return "ObjAcCmd_Panel_POS";
            if (psm_acad_Global.ObjAcfPPU == null) return "ObjAcfPPU";
            if (psm_Global.psm_Vars.ObjExec == null) return "ObjExec";
            return null;
        }

        /// <summary>
        /// A new drawing made the active document, as the host does when it opens one.
        /// </summary>
        public static Database NewDrawing(string name)
        {
            Database db = new Database(true, true);
            OpenDrawing(db, name);
            return db;
        }

        static void OpenDrawing(Database db, string name)
        {
            // The settings the plug-ins load on start (app_init, psm_connamds_F.CrossingTablesAndInit.cs).
            if (psm_Global.psm_Vars.psmSettings == null) psm_Global.psm_Vars.psmSettings = psm_function_system.sys_Load_Settings("1");
            db.OpenDocument(name);
        }

        /// <summary>
        /// A route axis: a polyline on the layer (made when missing); returns its handle.
        /// </summary>
        public static string AddAxis(Database db, string layer, params Point2d[] pnts)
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
                for (int i = 0; i < pnts.Length; i++) pl.AddVertexAt(i, pnts[i], 0, 0, 0);
                pl.Layer = layer;
                ms.AppendEntity(pl);
                tr.AddNewlyCreatedDBObject(pl, true);
                tr.Commit();
                return pl.Handle.ToString();
            }
        }

        /// <summary>
        /// The route's plan axis as the loaders build it from the polyline (ID = its handle).
        /// </summary>
        public static piket Axis(string handle, params Point2d[] pnts)
        {
            piket ax = new piket(pnts[0].X, pnts[0].Y);
            for (int i = 1; i < pnts.Length; i++) ax.Add(new piket(pnts[i].X, pnts[i].Y));
            ax.ID = handle;
            return ax;
        }

        /// <summary>
        /// Saves a two-pipe route into the drawing db through the kernel (SaveLocal_MainData,
        /// SaveLocal_Data_Segments), writes the drawing to file and opens it again; the route comes
        /// back as the loaders take it: main data from the axis (005 acadnet_Trassa_GetXdata), the
        /// pipes through the kernel's load (ESKIZ_CALC), and the whole route from the file
        /// (ProjModel.load). Returns "" or what differs.
        /// </summary>
        public static string RouteRoundTrip(Database db, string file)
        {
            Point2d[] pnts = { new Point2d(100, 200), new Point2d(150, 200), new Point2d(150, 260) };
            if (psm_Global.psm_Vars.psmSettings == null) psm_Global.psm_Vars.psmSettings = psm_function_system.sys_Load_Settings("1");
            string h = AddAxis(db, "_ТС_ОСЬ", pnts);

            Trassa trs = new Trassa(0, 0, Axis(h, pnts));
            trs.TypeComm = "Водопровод";
            trs.ZakName = "Заказ 7";
            trs.masx = "500";
            trs.ESKIZ_CALC(true, false);
            if (trs.Trubs.Count != 2) return "pipes made: " + trs.Trubs.Count;
            trs.Trubs[0].Mater = "Трубы ПЭ";
            trs.Trubs[1].Mater = "Трубы стальные";
            trs.SaveLocal_MainData();
            trs.SaveLocal_Data_Segments(false, false, false);
            db.SaveAs(file, DwgVersion.AC1027);

            Database db2 = new Database(false, true);
            db2.ReadDwgFile(file, FileShare.ReadWrite, false, null);
            OpenDrawing(db2, file);
            Trassa back = new Trassa(0, 0, Axis(h, pnts));
            Entity axis = null;
            milevo.acad_Func.get_obj_ByHandle(h, db2, ref axis);
            if (!dwg_loader.acadnet_Trassa_GetXdata(ref back, axis, db2)) return "no route data on the axis";
            if (back.TypeComm != "Водопровод" || back.ZakName != "Заказ 7") return "route data back: " + back.TypeComm + " / " + back.ZakName;
            back.ESKIZ_CALC(true, false);
            if (back.Trubs.Count != 2) return "pipes back: " + back.Trubs.Count;
            if (back.Trubs[0].Mater != "Трубы ПЭ" || back.Trubs[1].Mater != "Трубы стальные") return "materials back: " + back.Trubs[0].Mater + " / " + back.Trubs[1].Mater;

            ProjModel.load(file);
            if (ProjModel.Trasses == null || ProjModel.Trasses.Count != 1) return "routes in file: " + (ProjModel.Trasses == null ? "none" : ProjModel.Trasses.Count.ToString());
            Trassa f = ProjModel.Trasses[0];
            if (f.TypeComm != "Водопровод" || f.Trubs.Count != 2 || f.Trubs[1].Mater != "Трубы стальные") return "route in file: " + f.TypeComm + ", pipes " + f.Trubs.Count;
            return "";
        }

        [CommandMethod("PSM_AC_CHECK")]
        public void PSM_AC_CHECK()
        {
            string missing = MissingAdapterObject();
            Console.WriteLine(missing == null ? "adapter: the six objects are set" : "adapter: " + missing + " is Nothing");
            string res = RouteRoundTrip(Application.DocumentManager.MdiActiveDocument.Database, Path.Combine(Path.GetTempPath(), "psm_ac_runner_plan.txt"));
            Console.WriteLine(res == "" ? "route: saved and read back (2 pipes, type, order, materials)" : "route: " + res);
        }
    }
}
