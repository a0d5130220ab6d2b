using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using milevo;
using psm_cfunc;
using psm_Vars = obmevel.psm_knl.psm_Global.psm_Vars;

namespace psm_ac.PanelCommands
{
    /// <summary>
    /// Commands of the route panel the kernel calls (psm_acad_Global.ObjAcCmdPanel); 002 calls
    /// psm_trs_3dpoly.
    /// </summary>
    public class Commander
    {
        /// <summary>
        /// Writes the active route's connection marks (HStart / HEnd, held in TrassaPiket) with
        /// its main data to the drawing.
        /// </summary>
        public void COMM_GREEN_HOLE()
        {
            Trassa trs = psm_Vars.ActiveTrassa;
            if (trs != null) new acad_function_net().acadnet_Trassa_SetXdata(trs, "", null);
        }

        /// <summary>
        /// Adds a ground survey mark of height PZem at the plan point pUr (ground readings of a
        /// drilling, Trassa.DrillingAndArchives), to the drawing and to the marks of the project.
        /// </summary>
        public void COMM_ADD_SPECIAL_ONE_TRG_BY_PNT(piket pUr, double PZem)
        {
            piket pk = new piket(pUr.x, pUr.y, new descrH(PZem, "не определен"));
            acad_doc.AddPiketMark(pk, false);
            psm_Vars.mggtPiketsAll.Add(pk);
        }

        /// <summary>
        /// Gas routes: the routes joined to this one take its heights at the joints
        /// (Trassa.ConnectionZ), and their pipes are saved to the drawing.
        /// </summary>
        public void CALC_CONNECT_GAZ(Trassa trs)
        {
            acad_function_net net = new acad_function_net();
            foreach (Trassa t in trs.ConnectionZ())
                net.acadnet_Project_XRec_Save(t, false, false);
        }

        /// <summary>3D polylines drawn by psm_trs_3dpoly, by mode.</summary>
        static readonly Dictionary<int, List<ObjectId>> drawn = new Dictionary<int, List<ObjectId>>();
        /// <summary>
        /// 3D polylines of the pipe axes of the project routes (mode 0) or of the published ones
        /// (mode 1), through the plan ends of the pipes at their heights, on layer
        /// _IXVADEX_MODEL_AXIS; with erasePrev the 3D polylines this mode drew there before go first
        /// (PSM_TRS_3D_ALL draws both modes in turn, so one mode keeps the other's axes).
        /// </summary>
        public void psm_trs_3dpoly(int mode, bool erasePrev)
        {
            Trasses trss = mode == 0 ? psm_Vars.PrTrasses : psm_Vars.SvTrasses;
            Database db = acad_doc.Db();
            if (trss == null || db == null) return;
            string layer = psm_constants._3D_SLOY_AXIS;
            acad_Func.acadnet_Add_laeyer(layer);
            if (erasePrev)
                using (acad_doc.Lock(db))
                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    BlockTableRecord ms = (BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead);
                    foreach (ObjectId id in ms)
                    {
                        Entity ent = (Entity)tr.GetObject(id, OpenMode.ForRead);
                        if (ent is Polyline3d && ent.Layer == layer && drawn.ContainsKey(mode) && drawn[mode].Contains(id)) { ent.UpgradeOpen(); ent.Erase(); }
                    }
                    tr.Commit();
                }
            foreach (Trassa trs in trss)
            {
                List<Point3d> pnts = new List<Point3d>();
                Communic last = null;
                foreach (Communic c in trs.Trubs)
                {
                    if (c.AXE == null || c.AXE.PlanSegment == null) continue;
                    if (last != null && last.AXE.@base != null && last.AXE.@base.H1.H != c.AXE.H1.H)
                        pnts.Add(new Point3d(c.AXE.PlanSegment.x, c.AXE.PlanSegment.y, last.AXE.@base.H1.H));
                    pnts.Add(new Point3d(c.AXE.PlanSegment.x, c.AXE.PlanSegment.y, c.AXE.H1.H));
                    last = c;
                }
                if (last != null && last.AXE.PlanSegment.@base != null && last.AXE.@base != null)
                    pnts.Add(new Point3d(last.AXE.PlanSegment.@base.x, last.AXE.PlanSegment.@base.y, last.AXE.@base.H1.H));
                if (pnts.Count < 2) continue;
                Point3d[] arr = pnts.ToArray();
                double len;
                ObjectId pid;
                fnc.acadnet_primitive_Create3dPolyline(db, ref arr, out len, out pid, false);
                acad_Func.SetLayer_ent(pid, layer);
                if (!drawn.ContainsKey(mode)) drawn[mode] = new List<ObjectId>();
                drawn[mode].Add(pid);
            }
        }
    }
}
