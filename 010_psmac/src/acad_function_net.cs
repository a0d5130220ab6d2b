using System;
using System.IO;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using milevo;
using psm_cfunc;
using psm_User = obmevel.psm_knl.psm_User;

namespace psm_ac
{
    /// <summary>
    /// The kernel's link to the drawing (psm_acad_Global.ObjAcfNet): routes, their pipes and the
    /// plan data are kept in the drawing as extended data of the axis polylines and as Xrecords in
    /// dictionaries of the named-objects dictionary; entities are found by their handles.
    /// </summary>
    public class acad_function_net
    {
        /// <summary>
        /// Identifier of the plan drawing, kept in the plan-data dictionary; made on first use.
        /// "" without a drawing.
        /// </summary>
        public string GET_GUID_FILE_PLAN()
        {
            Database db = acad_doc.Db();
            if (db == null) return "";
            string guid = dwg_loader.acadnet_xrecord_Get_String(psm_constants.XDIC_MAIN_DATA, "GUID", ref db);
            if (guid == null)
            {
                guid = Guid.NewGuid().ToString();
                using (acad_doc.Lock(db))
                {
                    dwg_loader.acadnet_add_dict(psm_constants.XDIC_MAIN_DATA, db);
                    dwg_loader.acadnet_Xrecord_Set_String(psm_constants.XDIC_MAIN_DATA, "GUID", guid, db);
                }
            }
            return guid;
        }

        public Entity acadnet_Primitive_GetByHandle(string h)
        {
            return acad_doc.ByHandle(h, acad_doc.Db());
        }

        /// <summary>
        /// A 2D polyline through the points of c, on layer sloy; returns its handle.
        /// </summary>
        public string acadnet_add_polyLine2d(piket c, bool aClosed, bool modeH, string BlkName, string sloy, int color)
        {
            string h = fnc.acadnet_add_polyLine2d(c, aClosed, modeH, BlkName, sloy, color);
            // fnc leaves the polyline on the current layer.
            if (h != null && !string.IsNullOrEmpty(sloy))
            {
                acad_Func.acadnet_Add_laeyer(sloy);
                acad_Func.SetLayer_ent(acad_doc.IdByHandle(h, acad_doc.Db()), sloy);
            }
            return h;
        }

        /// <summary>
        /// The route's crossings with their profile offsets, as Xrecords "0", "1", … of the
        /// dictionary PSM_DIC_OFFS_&lt;axis handle&gt;, one crossing's XML each.
        /// </summary>
        public void acadnet_Oformlenie_Peres_Xrec_Save(Trassa trs)
        {
            Database db = acad_doc.Db();
            if (db == null || trs.Pereses == null) return;
            string dictName = psm_constants.XDIC_OFORM_PER_OFFS + "_" + trs.AXE.ID;
            using (acad_doc.Lock(db))
            {
                dwg_loader.acadnet_add_dict(dictName, db);
                dwg_loader.acadnet_Xrecord_Clear(dictName, db);
                int k = 0;
                for (int i = 0; i < trs.Pereses.Count; i++)
                {
                    Communic per = trs.Pereses[i];
                    if (per == null || per.offData == null) continue;
                    dwg_loader.acadnet_Xrecord_Set_String(dictName, k.ToString(), per.XmlToString(), db);
                    k++;
                }
            }
        }

        /// <summary>
        /// Gives the survey mark p (entity by p.ID) the height H from the height text idText, as
        /// its first height or, with asH2, its second: the mark's extended data (read back by
        /// dwg_loader.acadnet_Piket_GetXdata) gets the height and the text's handle, and the
        /// line from the mark to the text is drawn on the mark's layer.
        /// </summary>
        public void acadnet_Piket_UpdateH(piket p, piket line, double H, bool asH2, string idText, bool AsRed)
        {
            Database db = acad_doc.Db();
            if (db == null || p == null) return;
            if (asH2) { p.H2 = new descrH(H, "не определен"); p.IDtext2 = idText; }
            else { p.H1 = new descrH(H, "не определен"); p.IDtext1 = idText; }
            using (acad_doc.Lock(db))
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                Entity ent = (Entity)tr.GetObject(acad_doc.IdByHandle(p.ID, db), OpenMode.ForWrite);
                if (line != null && line.@base != null)
                {
                    Line ln = new Line(new Point3d(line.x, line.y, 0), new Point3d(line.@base.x, line.@base.y, 0));
                    ln.Layer = ent.Layer;
                    BlockTableRecord ms = (BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite);
                    ms.AppendEntity(ln);
                    tr.AddNewlyCreatedDBObject(ln, true);
                    if (asH2) p.ID_vector2 = ln.Handle.ToString(); else p.ID_vector1 = ln.Handle.ToString();
                }
                acad_doc.Piket_SetXdata(ent, p, AsRed, db);
                tr.Commit();
            }
        }

        public void acadnet_primitive_setLayer_ArrayObj(arrPikets arr, string LyrName)
        {
            Database db = acad_doc.Db();
            if (db == null || arr == null) return;
            acad_Func.acadnet_Add_laeyer(LyrName);
            for (int i = 0; i < arr.Count; i++)
            {
                try { acad_Func.SetLayer_ent(acad_doc.IdByHandle(arr[i].ID, db), LyrName); }
                catch { }
            }
        }

        /// <summary>
        /// Outlines the index cell with corner pos and side Size (see SelectAnyCommForLine).
        /// </summary>
        public void acadnet_add_SQRT(piket pos, int color, double Size)
        {
            piket sq = new piket(pos.x, pos.y);
            sq.Add(new piket(pos.x + Size, pos.y));
            sq.Add(new piket(pos.x + Size, pos.y + Size));
            sq.Add(new piket(pos.x, pos.y + Size));
            fnc.acadnet_add_polyLine2d(sq, true, false, "", "0", color);
        }

        /// <summary>
        /// Keeps an existing network's data with its axis entity: the Communic's XML as Xrecord
        /// &lt;handle&gt; of the project-objects dictionary, and the entity marked with extended data.
        /// </summary>
        public bool acadnet_ExComm_setXdata(Communic cmm)
        {
            Database db = acad_doc.Db();
            if (db == null || cmm == null || cmm.AXE == null) return false;
            string h = cmm.AXE.ID;
            using (acad_doc.Lock(db))
            {
                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    Entity ent = (Entity)tr.GetObject(acad_doc.IdByHandle(h, db), OpenMode.ForWrite);
                    dwg_loader.acadnet_primitive_write_Xdata(ent, new int[] { psm_constants.XD_APP, psm_constants.XD_STR },
                                                             new object[] { psm_constants.XDATA_EXCOMM, h }, db);
                    tr.Commit();
                }
                dwg_loader.acadnet_add_dict(psm_constants.XDIC_PR_TRS_OBJECTS, db);
                dwg_loader.acadnet_Xrecord_Set_String(psm_constants.XDIC_PR_TRS_OBJECTS, h, cmm.XmlToString(), db);
            }
            return true;
        }

        /// <summary>
        /// The existing network kept by acadnet_ExComm_setXdata with the entity plObj (or, without
        /// it, the entity of handle h); null when the entity holds none.
        /// </summary>
        public Communic acadnet_primitive_load_comm_Data(object plObj, string h)
        {
            Database db = acad_doc.Db();
            if (db == null) return null;
            Entity ent = plObj as Entity ?? acad_doc.ByHandle(h, db);
            object[] data = null;
            if (!dwg_loader.acadnet_primitive_read_Xdata(ent, psm_constants.XDATA_EXCOMM, ref data)) return null;
            string xml = dwg_loader.acadnet_xrecord_Get_String(psm_constants.XDIC_PR_TRS_OBJECTS, h, ref db);
            if (xml == null) return null;
            string msg = "";
            Communic cmm = psm_User.functions.PrComm_xmlFromString(xml, ref msg);
            if (cmm != null && cmm.AXE != null) cmm.AXE.ID = h;
            return cmm;
        }

        public Document acadnet_WorKDoc()
        {
            return acad_doc.Doc;
        }

        public string acadnet_WorKDoc_GetName()
        {
            Document doc = acad_doc.Doc;
            return doc == null ? "" : doc.Name;
        }

        /// <summary>
        /// The drawing's file name without folder and extension.
        /// </summary>
        public string acadnet_WorKDoc_Get_Only_Name()
        {
            Document doc = acad_doc.Doc;
            return doc == null ? "" : Path.GetFileNameWithoutExtension(doc.Name.Replace('\\', '/'));
        }

        /// <summary>
        /// Length along the arc of the plan segment basePnt (its curve in ArcData) from the
        /// segment start to p; 0 when p is farther than dopusk from the arc.
        /// </summary>
        public double LenArc(piket basePnt, piket p, double dopusk)
        {
            Curve arc = basePnt.ArcData as Curve;
            if (arc == null || p == null) return 0;
            Point3d pp = new Point3d(p.x, p.y, 0);
            Point3d onArc = arc.GetClosestPointTo(pp, false);
            if (onArc.DistanceTo(pp) > dopusk) return 0;
            Point3d start = arc.GetClosestPointTo(new Point3d(basePnt.x, basePnt.y, 0), false);
            return Math.Abs(arc.GetDistAtPoint(onArc) - arc.GetDistAtPoint(start));
        }

        public int acadnet_primitive_GetcolorIndexByHandle(string h)
        {
            return acad_doc.ByHandle(h, acad_doc.Db()).ColorIndex;
        }

        /// <summary>
        /// Layer of the entity of handle h in db (a Database, or the active drawing).
        /// </summary>
        public string acadnet_Primitive_GetLayerName(string h, object db)
        {
            return acad_doc.ByHandle(h, acad_doc.Db(db)).Layer;
        }

        /// <summary>
        /// True when the drawing has a layer of that name and it is on.
        /// </summary>
        public bool acadnet_Layer_isVisible(string name)
        {
            Database db = acad_doc.Db();
            if (db == null || string.IsNullOrEmpty(name)) return false;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                LayerTable lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForRead);
                bool vis = false;
                if (lt.Has(name))
                {
                    LayerTableRecord ltr = (LayerTableRecord)tr.GetObject(lt[name], OpenMode.ForRead);
                    vis = !ltr.IsOff;
                }
                tr.Commit();
                return vis;
            }
        }

        /// <summary>
        /// Writes the route's main data as extended data of its axis entity (handle AXE.ID) in db
        /// (a Database, or the active drawing), and lists the axis in the PSM_TRASSES dictionary,
        /// where the routes of a drawing are found again (ProjModel.load).
        /// </summary>
        public void acadnet_Trassa_SetXdata(Trassa trs, string CreateName, object db)
        {
            Database d = acad_doc.Db(db);
            if (d == null || trs == null || trs.AXE == null) return;
            using (acad_doc.Lock(d))
            {
                using (Transaction tr = d.TransactionManager.StartTransaction())
                {
                    Entity ent = (Entity)tr.GetObject(acad_doc.IdByHandle(trs.AXE.ID, d), OpenMode.ForWrite);
                    dwg_loader.acadnet_Trassa_SetXdata(trs, ent, CreateName, d);
                    tr.Commit();
                }
                dwg_loader.acadnet_add_dict(psm_constants.XDIC_PR_TRS_AXE, d);
                dwg_loader.acadnet_Xrecord_Set_String(psm_constants.XDIC_PR_TRS_AXE, psm_constants.XREC_PR_TRS_AXE + trs.AXE.ID, trs.AXE.ID, d);
            }
        }

        /// <summary>
        /// Removes the route's pipe records from the drawing.
        /// </summary>
        public void acadnet_Project_XRec_Crear(Trassa trs)
        {
            Database db = acad_doc.Db();
            if (db == null) return;
            using (acad_doc.Lock(db))
                dwg_loader.acadnet_Xrecord_Clear(psm_constants.XDIC_PR_TRS_OBJECTS + "_" + trs.AXE.ID, db);
        }

        /// <summary>
        /// Writes the route's pipes as Xrecords of PSM_DIC_OBJ_&lt;axis handle&gt; in the active drawing.
        /// </summary>
        public void acadnet_Project_XRec_Save(Trassa trs, bool WithHistory, bool WithStatistic)
        {
            Database db = acad_doc.Db();
            if (db == null) return;
            using (acad_doc.Lock(db))
            {
                dwg_loader.acadnet_add_dict(psm_constants.XDIC_PR_TRS_OBJECTS + "_" + trs.AXE.ID, db);
                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    Entity ent = (Entity)tr.GetObject(acad_doc.IdByHandle(trs.AXE.ID, db), OpenMode.ForWrite);
                    dwg_loader.acadnet_Project_XRec_Save(trs, WithHistory, WithStatistic, db, ent);
                    tr.Commit();
                }
            }
        }

        public void acadnet_Primitive_SetColor(string h, int color, object db)
        {
            acad_Func.SetColor_EntById(acad_doc.IdByHandle(h, acad_doc.Db(db)), color);
        }

        /// <summary>
        /// Removes the record of the route's default section.
        /// </summary>
        public void acadnet_Project_Xrec_DefaultSec_Clear(Trassa trs)
        {
            Database db = acad_doc.Db();
            if (db == null) return;
            string key = psm_constants.XREC_PR_TRS_DEF_SEC + trs.AXE.ID;
            using (acad_doc.Lock(db))
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                DBDictionary nod = (DBDictionary)tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead);
                if (nod.Contains(psm_constants.XDIC_PR_TRS_DEF_SEC))
                {
                    DBDictionary dict = (DBDictionary)tr.GetObject(nod.GetAt(psm_constants.XDIC_PR_TRS_DEF_SEC), OpenMode.ForWrite);
                    if (dict.Contains(key)) dict.Remove(key);
                }
                tr.Commit();
            }
        }

        /// <summary>
        /// Cross-section area of the pipe's construction in m², from its outline
        /// (Communic.psm_konstruction_getContur, points in mm); the partial areas come back by
        /// reference. A construction without outline (a point carrying radius and pipe count)
        /// gives the pipes' circles.
        /// </summary>
        public double getAreaSec(Communic cmm, ref double v_osn_bet, ref double v_osn_pes, ref double a_pes_bk, ref double a_Trb_bk)
        {
            piket c = cmm.psm_konstruction_getContur(ref v_osn_bet, ref v_osn_pes, ref a_pes_bk, ref a_Trb_bk);
            if (c == null) return 0;
            if (c.@base == null)
            {
                double r = c.H1 == null ? 0 : c.H1.H;
                double k = c.H2 == null ? 1 : c.H2.H;
                return Math.PI * r * r * k;
            }
            arrPikets pnts = fnc.acadnet_FillCoord_piket(c);
            Polyline pl = new Polyline();
            for (int i = 0; i < pnts.Count; i++)
                pl.AddVertexAt(i, new Point2d(pnts[i].x, pnts[i].y), 0, 0, 0);
            pl.Closed = true;
            return Math.Abs(pl.Area) / 1000000.0;
        }

        /// <summary>
        /// Reloads the route's pipes from the drawing; false when it holds none.
        /// </summary>
        public bool acadnet_Project_XRec_Load(Trassa trs)
        {
            Database db = acad_doc.Db();
            if (db == null) return false;
            using (acad_doc.Lock(db))
                return dwg_loader.acadnet_Project_XRec_Load(ref trs, ref db);
        }

        /// <summary>
        /// Rotation (radians) of the block reference of handle h; 0 for any other entity.
        /// </summary>
        public double acadnet_primitive_BlockRef_GetRotation(string h)
        {
            BlockReference br = acad_doc.ByHandle(h, acad_doc.Db()) as BlockReference;
            return br == null ? 0 : br.Rotation;
        }
    }
}
