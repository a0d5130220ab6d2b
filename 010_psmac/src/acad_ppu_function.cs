using Autodesk.AutoCAD.DatabaseServices;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using psm_cfunc;

namespace psm_ac
{
    /// <summary>
    /// Drawing data of pre-insulated (PPU) pipe parts (psm_acad_Global.ObjAcfPPU).
    /// </summary>
    public class acad_ppu_function
    {
        /// <summary>
        /// Writes the branch tee's data as extended data of the entity it sits on (handle
        /// AXE.ID): placement, shown, main and branch diameters, main and branch lengths.
        /// </summary>
        public void acadnet_PPU_Troinik_SetXdata(Troinik_otvetvlenie trn)
        {
            Database db = acad_doc.Db();
            if (db == null || trn.AXE == null) return;
            int s = psm_constants.XD_STR;
            int[] types = { psm_constants.XD_APP, s, s, s, s, s, s };
            object[] data = { psm_constants.XDATA_TROINIK_PPU_OTV, trn.PositionLog ?? "", trn.Otv_Vis ?? "", trn.Dmain_troinik ?? "",
                              trn.D_otv_list ?? "", trn.Lmain.ToString(), trn.L_otv.ToString() };
            using (acad_doc.Lock(db))
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                Entity ent = (Entity)tr.GetObject(acad_doc.IdByHandle(trn.AXE.ID, db), OpenMode.ForWrite);
                dwg_loader.acadnet_primitive_write_Xdata(ent, types, data, db);
                tr.Commit();
            }
        }
    }
}
