/*
 * Loads survey pikets and utility routes out of AutoCAD drawings into the shared
 * psm_Global.psm_Vars collections, and writes route data back into the drawing as entity xdata and
 * as per-route dictionaries of xrecords. For a drawing file, acadnet_load_all reads model space
 * into mggtPiketsAll through acadnet_load_piket and saves the file. It then calls
 * psm_treangs_get_piket, which drops every triangle in Treangles that does not match three loaded
 * pikets. For an open document, acadnet_load_comms turns each qualifying polyline into a Trassa,
 * reads its settings from xdata, loads its pipes from xrecords keyed "0", "1" and so on, writes
 * the xdata back, and registers the route and its pipes globally. NOZ and mlist compute a least
 * common multiple from prime factors.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Globalization;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;
using psm_Global = obmevel.psm_knl.psm_Global;
using psm_User = obmevel.psm_knl.psm_User;

namespace psm_cfunc
{
    /// <summary>
    /// Holds no fields of its own. Every loaded piket, triangle and route goes into
    /// psm_Global.psm_Vars, so loads from different drawings fill the same global collections.
    /// </summary>
    public static class dwg_loader
    {
        /// <summary>
        /// Opens dwgFile as a side database, collects its model-space pikets into mggtPiketsAll,
        /// saves the file back in place, and then filters the global triangle list against those
        /// pikets. The working database is switched while the file is read and is restored before
        /// the side database is disposed.
        /// </summary>
        public static void acadnet_load_all(string dwgFile)
        {
#pragma warning disable 618
            // Kept here because acadnet_open_dwg_dataBase makes the new database the working one
            // on success and leaves it that way.
            Database prevDb = HostApplicationServices.WorkingDatabase;
#pragma warning restore 618
            Database db = acadnet_open_dwg_dataBase(dwgFile, FileShare.ReadWrite);
            // An unreadable file ends the call before the global piket collections are reset, so
            // the pikets from the previous load stay in place.
            if (db == null) return;

            // Both piket collections are reset before the scan, so pikets found in this drawing
            // replace earlier data rather than adding to it.
            psm_Global.psm_Vars.Source_PiketHVal_Black = new psm_Kernel.arrPikets();
            psm_Global.psm_Vars.mggtPiketsAll.Clear();

            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                BlockTable bt = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead);
                BlockTableRecord btr = (BlockTableRecord)(tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite));

                BlockTableRecordEnumerator it = btr.GetEnumerator();
                it.Reset();
                while (it.MoveNext())
                {
                    // Each model-space object is opened for write, and only Entity objects are
                    // passed on. Any other DBObject is skipped.
                    DBObject obj = tr.GetObject(it.Current, OpenMode.ForWrite);
                    if (obj is Entity) acadnet_load_piket(obj as Entity);
                }

                tr.Commit();
            }//using

            // CloseInput(true) reads the rest of the file into memory and releases it. SaveAs
            // needs this to overwrite the same path the database was read from.
            db.CloseInput(true);
            // The drawing is written back to the original path in the AC1027 format, whatever
            // format it had before.
            db.SaveAs(dwgFile, DwgVersion.AC1027);
#pragma warning disable 618
            // The previous working database is restored before Dispose, so the host is never left
            // pointing at a disposed database.
            HostApplicationServices.WorkingDatabase = prevDb;
#pragma warning restore 618
            db.Dispose();

            // Runs after the file is closed. It works only on the in-memory Treangles and
            // mggtPiketsAll lists that the scan above has just filled.
            psm_treangs_get_piket();
        }

        public static void psm_treangs_get_piket()
        {
            int indx= 0;
            psm_Kernel.arrPikets trl = psm_Global.psm_Vars.Treangles;
            foreach (psm_Kernel.piket trg in trl)
            {
                // The three vertex IDs are read through the @base chain: the head node, its base,
                // and its base's base.
                string[] id_piks = { trg.ID, trg.@base.ID, trg.@base.@base.ID };
                psm_Kernel.piket[] ploc = { trg, trg.GetBase(), trg.GetBase().GetBase() };
                int rz = 0;
                foreach (string id_pik in id_piks)
                {
                    // Each ID is looked up separately. A missing ID leaves rz unchanged, so the
                    // triangle ends up with fewer than three matches.
                    psm_Kernel.piket pfnd = psm_Global.psm_Vars.mggtPiketsAll.FindById(id_pik);
                    if (pfnd != null)
                    {
                        // Only the numeric height of H1 is taken, paired with a fixed description.
                        // H2 is assigned as the found piket's own object.
                        ploc[rz].H1 = new psm_Kernel.descrH(pfnd.H1.H, "не определен");
                        ploc[rz].H2 = pfnd.H2;
                        rz++;
                    }
                }
                // Example: two of three IDs found gives rz = 2, so the triangle is flagged and
                // later removed.
                if (rz != 3) { indx++; trg.FlRemove = true; }
            }

            // Removal runs as a separate backward pass after the foreach over the same list. Going
            // from the end keeps each RemoveAt from shifting entries that have not been checked
            // yet.
            for (int i = trl.Count - 1; i >= 0; i--)
            {
                if (trl[i].FlRemove) trl.RemoveAt(i);
            }
        }

        /// <summary>
        /// Returns a Database read from FileName, or null if it cannot be created or read. On
        /// success the returned database is already the working database, and the caller must
        /// restore the previous one and dispose it.
        /// </summary>
        public static Database acadnet_open_dwg_dataBase(string FileName, FileShare mode)
        {
            cDwgHost dwgHost = new cDwgHost();

            Database db = null;

            try
            {
                db = new Database();
            }
            catch { return null; }
#pragma warning disable 618
            Database prevDb = HostApplicationServices.WorkingDatabase;
            // The working database is switched before ReadDwgFile and is left switched on success.
            // acadnet_load_all restores it afterwards.
            HostApplicationServices.WorkingDatabase = db;
#pragma warning restore 618
            try
            {
                // mode controls file sharing while the file is read. Code-page conversion is off
                // and no password is supplied.
                db.ReadDwgFile(FileName, mode, false, null);

                return db;
            }
            catch
            {
#pragma warning disable 618
                // On a read failure the previous working database is restored here and the new one
                // is disposed, so the caller only has to handle null.
                HostApplicationServices.WorkingDatabase = prevDb;
#pragma warning restore 618
                db.Dispose(); return null;
            }

        }

        public static bool acadnet_Entity_IsText(Entity ent)
        {
            bool ret = ent is DBText;

            return ret;
        }

        /// <summary>
        /// Returns true only for an entity on the triangle layer set in the settings (wsTreangles)
        /// whose polyline has exactly three vertices and carries readable triangle xdata. In that
        /// case trg is rebuilt as a three-node piket chain at the vertex X,Y positions. A
        /// non-polyline entity on that layer makes acadnet_GetPlinePoints throw.
        /// </summary>
        public static bool acadnet_Entity_IsTreang(Transaction tr, ref Entity ent, ref psm_Kernel.piket trg)
        {
            int yCount = 0;
            if (ent.Layer == psm_Global.psm_Vars.psmSettings.wsTreangles)
            {
                Dictionary<int, Point3d> pnts = acadnet_GetPlinePoints(ent.ObjectId);
                if (pnts.Count == 3)
                {
                    // The first vertex becomes the head piket, and the other two are attached with
                    // Add in vertex order. Z is dropped.
                    trg = new psm_Kernel.piket(pnts.ElementAt(0).Value.X, pnts.ElementAt(0).Value.Y);
                    trg.Add(new psm_Kernel.piket(pnts.ElementAt(1).Value.X, pnts.ElementAt(1).Value.Y));
                    trg.Add(new psm_Kernel.piket(pnts.ElementAt(2).Value.X, pnts.ElementAt(2).Value.Y));

                    // Called with flredTrg false, so the non-plan application name is used. The
                    // vertex IDs and MasterH values are filled in from the xdata.
                    if (acadnet_Treang_GetXdata(ref trg, false, ref yCount, ent) == true) return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Returns the vertices of a lightweight, 2D or 3D polyline keyed by integer curve
        /// parameter. Callers read them by position with ElementAt. Any other object type, or an id
        /// that opens as no Curve, throws WrongObjectType.
        /// </summary>
        public static Dictionary<int, Point3d> acadnet_GetPlinePoints(ObjectId id)
        {
            Dictionary<int, Point3d> ret = new Dictionary<int, Point3d>();

            // Opens the object directly rather than through a transaction, and allows erased
            // objects. The using block closes it again.
            using (Curve curve = id.Open(OpenMode.ForRead, true) as Curve)
            {
                if (curve == null || !(curve is Polyline || curve is Polyline2d || curve is Polyline3d))
                {
                    throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.WrongObjectType);
                }

                int start = Convert.ToInt32(curve.StartParam);
                // A closed polyline's end parameter is one past its last vertex and returns to the
                // start point, so 1 is taken off to avoid repeating the first vertex. Example: a
                // closed three-vertex Polyline has parameters 0 to 3, so end = 2 and keys 0, 1 and
                // 2 are read. An open one already ends at 2.
                int end = Convert.ToInt32(curve.EndParam - (curve.Closed ? 1 : 0));

                for (int i = start; i <= end; i++)
                {
                    ret.Add(i, curve.GetPointAtParameter(i));
                }

            }
            return ret;
        }

        /// <summary>
        /// Treats a DBText whose string parses as a number as a height piket placed at the centre
        /// of the text's extents. pik is null whenever false is returned, including when the
        /// extents cannot be computed.
        /// </summary>
        public static bool acadnet_Entity_IsTextNumericVal(ref Entity ent, out psm_Kernel.piket pik)
        {
            if (ent is DBText)
            {
                psm_Kernel.descrH HTxt = psm_GetDescrH((ent as DBText).TextString);
                if (HTxt != null)
                {
                    pik = acadnet_Entity_Center2d(ref ent);
                    if (pik != null)
                    {
                        pik.H1 = HTxt;
                        return true;
                    }
                }
            }

            pik = null;
            return false;
        }

        /// <summary>
        /// Decides whether one entity is a height piket and, if so, appends it to mggtPiketsAll
        /// with its position and handle. A block reference qualifies by name. Other entities go
        /// through the point checks. In both cases the heights and link IDs come from the "ОТМЕТКА
        /// v 3.0" xdata.
        /// </summary>
        public static void acadnet_load_piket(Entity ent)
        {
            bool bpk = false;
            bool flSetAsNewPik = false;
            psm_Kernel.piket pk = null;
            // Block-name fragments and attribute names come from semicolon-separated settings
            // strings. An empty fragment, such as one left by a trailing ';', matches every block
            // name.
            string[] blkNames = psm_Global.psm_Vars.psmSettings.wsBlkNames.Split(';');
            string[] blkAtts = psm_Global.psm_Vars.psmSettings.wsBlkATT.Split(';');
            psm_Kernel.arrPikets piks = psm_Global.psm_Vars.mggtPiketsAll;

            if (acadnet_IsBlock(ent))
            {
                if (acadnet_IsBlockName(ent as BlockReference, blkNames) == true)
                {
                    // When the attribute check passes, bpk is set directly and the xdata read is
                    // skipped. pk then stays null.
                    if (acadnet_Block_IsAttr(ent as BlockReference, blkAtts) == true) bpk = true;
                    else flSetAsNewPik = true;
                }
            }
            else
            {
                // A non-block entity is flagged for the xdata read either as a point without a Z
                // check or through acadnet_isOther.
                if (acadnet_IsPoint(ent)) flSetAsNewPik = !acadnet_isZCoodr(ent as DBPoint); else flSetAsNewPik = acadnet_isOther(ent);
            }

            // acadnet_Piket_GetXdata creates pk when it is null. bpk becomes true only when the
            // piket xdata application is present on the entity.
            if (flSetAsNewPik == true) bpk = acadnet_Piket_GetXdata(ref pk, ent);

            if (bpk == true)
            {
                // Position is the block's insertion point, or the centre of the extents for other
                // entities. The piket is added only if a position is found.
                psm_Kernel.piket pLoc = acadnet_Entity_Center2d(ref ent);
                if (pLoc != null)
                {
                    pk.x = pLoc.x;
                    pk.y = pLoc.y;
                    // The entity handle, as a hex string, becomes the piket ID.
                    // psm_treangs_get_piket matches triangle vertices against this ID.
                    pk.ID = ent.Handle.ToString();
                    psm_Add_piket(ref piks, pk);
                }
            }
        }

        /// <summary>
        /// Returns an X,Y-only piket. A block reference gives its insertion point. Any other entity
        /// gives the centre of its geometric extents, or null when the extents cannot be computed,
        /// which makes the extents getter throw.
        /// </summary>
        public static psm_Kernel.piket acadnet_Entity_Center2d(ref Entity ent)
        {
            if (ent is BlockReference)
            {
                Point3d P = (ent as BlockReference).Position;
                return new psm_Kernel.piket(P.X, P.Y);
            }
            else
            {
                try
                {
                    Extents3d ext = ent.GeometricExtents;
                    double dx = ext.MaxPoint.X - ext.MinPoint.X;
                    dx /= 2;
                    double dy = ext.MaxPoint.Y - ext.MinPoint.Y;
                    dy /= 2;
                    // Example: extents from (0,0) to (10,4) give dx = 5 and dy = 2, so the piket
                    // is placed at (5,2).
                    return new psm_Kernel.piket(ext.MinPoint.X + dx, ext.MinPoint.Y + dy);
                }
                catch
                {
                    return null;
                }
            }
        }

        public static bool acadnet_IsBlock(Entity ent)
        {
            return (ent is BlockReference);
        }

        /// <summary>
        /// True when the block name contains any entry of Nms as a substring. The match is
        /// case-sensitive, and an empty list gives false.
        /// </summary>
        public static bool acadnet_IsBlockName(BlockReference blk, string[] Nms)
        {
            foreach(string N in Nms)
            {
                if (blk.Name.Contains(N)) return true; 
            }
            return false;
        }

        public static void psm_Add_piket(ref psm_Kernel.arrPikets piks, psm_Kernel.piket pik)
        {
            piks.Add(pik);
        }

        public static bool acadnet_Block_IsAttr(BlockReference blk, string[] AttNames)
        {
            return false;
        }

        public static bool acadnet_IsPoint(Entity ent)
        {
            return false;
        }
        public static bool acadnet_isOther(Entity ent)
        {
            return false;
        }

        public static bool psm_Find_HVal(psm_Kernel.piket pik)
        {
            return true;
        }

        public static bool acadnet_isZCoodr(DBPoint pnt)
        {
            return false;
        }

        /// <summary>
        /// Turns a polyline into a piket chain that acts as a route axis. The first vertex is the
        /// head and every later vertex is added in order, all without Z. A polyline with fewer than
        /// two vertices gives null.
        /// </summary>
        public static psm_Kernel.piket acadnet_Primitive_Load_CoordPolyLine2D_FOR_TRASSA(Polyline pl)
        {
            Dictionary<int, Point3d> pnts = acadnet_GetPlinePoints(pl.ObjectId);
            if (pnts.Count < 2) return null; else
            {
                psm_Kernel.piket PikMy = new psm_Kernel.piket(pnts.ElementAt(0).Value.X, pnts.ElementAt(0).Value.Y);

                for (int i = 1; i < pnts.Count; i++)
                {
                    PikMy.Add(new psm_Kernel.piket(pnts.ElementAt(i).Value.X, pnts.ElementAt(i).Value.Y));
                }

                // The axis ID is the polyline's handle. acadnet_Project_XRec_Load and
                // acadnet_Project_XRec_Save build the route's xrecord dictionary name from it.
                PikMy.ID = pl.Handle.ToString();
                return PikMy;
            }
        }

        /// <summary>
        /// Loads the routes of the open drawing into PrTrasses (acadnet_load_comm on each model-space
        /// entity), once a drawing; the first route is the active one (ActiveTrassa and its index
        /// ActiveTrassaIndex) until the main window picks one.
        /// </summary>
        public static void acadnet_load_comms(Document doc)
        {
            // A drawing counts as already loaded when any route in PrTrasses has MyDWGPlanFileName
            // equal to doc.Name. Calling this again for the same document therefore adds nothing.
            if (doc == null || (psm_Global.psm_Vars.PrTrasses as psm_Kernel.Trasses).ToList().Exists(t => t.MyDWGPlanFileName == doc.Name)) return;
            Database db = doc.Database;
            // The document is locked because loading rewrites xdata and can create dictionaries in
            // the drawing.
            using (doc.LockDocument())
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                // Each model-space object is opened for write, because acadnet_load_comm writes
                // the route xdata back. An object that is not an Entity arrives as null and is
                // rejected there.
                foreach (ObjectId id in (BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead))
                    acadnet_load_comm(tr.GetObject(id, OpenMode.ForWrite) as Entity, doc.Name, db);
                tr.Commit();
            }
            // Runs after the transaction commits, once every route of this drawing is in
            // PrTrasses.
            psm_User.functions.INDEX_ADD_ALL_OBJECTS(false);
            if (psm_Global.psm_Vars.ActiveTrassa == null && psm_Global.psm_Vars.PrTrasses.Count > 0)
            {
                psm_Global.psm_Vars.ActiveTrassa = psm_Global.psm_Vars.PrTrasses[0];
                psm_Global.psm_Vars.ActiveTrassaIndex = 0;
            }
        }

        /// <summary>
        /// Builds a Trassa from one lightweight polyline on the "_ТС_ОСЬ" layer, restores its
        /// settings and pipes from the drawing, writes its xdata back, and registers it in
        /// PrTrasses and its pipes in PrComms. It returns true only when a route is added.
        /// </summary>
        private static bool acadnet_load_comm(Entity pl, string Fn, Database db)
        {
            if (!(pl is Polyline)) return false;
            else
            {
                // The global route list is created on first use, so later steps can append to it.
                if (psm_Global.psm_Vars.PrTrasses == null) psm_Global.psm_Vars.PrTrasses = new psm_Kernel.Trasses(false);

                if (pl.Layer == "_ТС_ОСЬ")
                {
                    // Vertices come from acadnet_GetPlinePoints. A polyline with fewer than two
                    // vertices yields null and no route.
                    psm_Kernel.piket PikMy = acadnet_Primitive_Load_CoordPolyLine2D_FOR_TRASSA(pl as Polyline);
                    if (PikMy != null)
                    {
                        psm_Kernel.Trassa trs = new psm_Kernel.Trassa(0, 0, PikMy);
                        if (trs != null)
                        {
                            trs.acadSloy = pl.Layer;
                            if (trs.AXE != null)
                            {
                                // A new route takes the list position it is about to occupy. For
                                // example, with 3 routes loaded it gets ListIndex 3.
                                // acadnet_Trassa_GetXdata may then overwrite this with the stored
                                // value, or with -1 when the record is too short to hold one.
                                if (trs.ListIndex == -1) trs.ListIndex = (psm_Global.psm_Vars.PrTrasses as psm_Kernel.Trasses).Count;
                                trs.SolutionName = "";
                                trs.MyDWGPlanFileName = Fn;
                                // Pipes are read from the route's xrecords only when the "ПР.СЕТЬ"
                                // xdata was found and parsed.
                                if (acadnet_Trassa_GetXdata(ref trs, pl, db)) acadnet_Project_XRec_Load(ref trs, ref db);
                                // For a GNB route, control points are rebuilt from the pipes just
                                // loaded, so this has to follow the xrecord load.
                                if (trs.IsGNB) trs.GNB_SET_CONTROLPNTS_FROM_TRUBS(false);
                                // Writing the xdata back refreshes fields such as TrassaPiket from
                                // the loaded pipes. It also registers the application name in the
                                // drawing.
                                acadnet_Trassa_SetXdata(trs, pl, "", db);
                                (psm_Global.psm_Vars.PrTrasses as psm_Kernel.Trasses).Add(trs);
                                // Every pipe of the route is also added to the flat PrComms list,
                                // in route order.
                                foreach (psm_Kernel.Communic c in trs.Trubs) psm_Global.psm_Vars.PrComms.Add(c);
                                return true;
                            }
                        }
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Fills p from the "ОТМЕТКА v 3.0" xdata. p is created when null, so the caller holds a
        /// piket even when false is returned. Entry 0 of data is the application name, so fields
        /// start at index 1. A record too short or with the wrong types throws inside the try and
        /// gives false, possibly after some fields are already set.
        /// </summary>
        public static bool acadnet_Piket_GetXdata(ref psm_Kernel.piket p, Entity ent)
        {
            object[] data = null;
            try
            {
                if (p == null) p = new psm_Kernel.piket();

                if (acadnet_primitive_read_Xdata(ent, "ОТМЕТКА v 3.0", ref data) == true)
                {
                    // psm_GetDescrH returns null for text that is not numeric, so H1 or H2 can end
                    // up null while true is still returned.
                    p.H1 = psm_GetDescrH((string)data[1]);
                    p.H2 = psm_GetDescrH((string)data[2]);
                    p.ID_vector1 = (string)data[3];
                    p.ID_vector2 = (string)data[4];
                    p.IDtext1 = (string)data[5];
                    p.IDtext2 = (string)data[6];
                    return true;
                }
                else return false;
            }
            catch { return false; }
        }

        /// <summary>
        /// Fills pov from the "ПОВ. ОБ." xdata in groups guarded by the record length. Entries 1–2
        /// are read when the length is over 1, entries 3–5 when it is over 5, and entries 6–9 when
        /// it is over 9. True is returned whenever the application is present, even if no group was
        /// read.
        /// </summary>
        public static bool acad_Poverh_GetXData(Entity obj, ref psm_Kernel.ObjPoverh pov)
        {
            object[] data = null;
            if (acadnet_primitive_read_Xdata(obj, "ПОВ. ОБ.", ref data) == true)
            {
                if (data.Length > 1)
                {
                    pov._TypeObj = (string)data[1];
                    pov.opNum = (string)data[2];
                }
                if (data.Length > 5)
                {
                    pov.PovRight = (string)data[3];
                    pov.PovLeft = (string)data[4];
                    double dHp = 0.0;
                    // TryParse uses the current culture and leaves 0 on failure, so a value
                    // written under another decimal separator reads as 0.
                    double.TryParse((string)data[5], out dHp);
                    pov.Hpodval = dHp;
                }
                if (data.Length > 9)
                {
                    double dHp = 0.0;
                    double.TryParse((string)data[6], out dHp);
                    pov.Zd_EtazhCount = dHp;
                    pov.Zd_Type = (string)data[7];
                    pov.Zd_Mater = ((string)data[8]);
                    pov._SubTypeObj = (string)data[9];
                }
                return true;
            }
            else return false;
        }

        /// <summary>
        /// Reads triangle xdata into the three-node chain trg. The application name depends on
        /// flredTrg. Entries 1–6 are ID and MasterH pairs for the head, its base and its base's
        /// base. A missing entry or a non-numeric MasterH gives false.
        /// </summary>
        public static bool acadnet_Treang_GetXdata(ref psm_Kernel.piket trg,bool flredTrg,ref int YellowCount,Entity ent)
        {
            object[] data = null;
            string nm = flredTrg ? "ЭЛ.ПОВ.ПЛ." : "ЭЛ.ПОВ.";
            if (acadnet_primitive_read_Xdata(ent, nm, ref data) == false) return false;
            else
            {
                try
                {
                    trg.ID = (string)data[1];
                    trg.MasterH = Convert.ToInt16((string)data[2]);

                    trg.@base.ID = (string)data[3];
                    trg.@base.MasterH = Convert.ToInt16((string)data[4]);

                    trg.@base.@base.ID = (string)data[5];
                    trg.@base.@base.MasterH = Convert.ToInt16((string)data[6]);

                    // ManualAdd in entry 7 is optional. A record without it, or with a bad value,
                    // still returns true and leaves ManualAdd unchanged.
                    try { trg.ManualAdd = Convert.ToInt16((string)data[7]); }catch { }
                    return true;
                }
                catch { return false; }
            }
        }

        /// <summary>
        /// Parses a height from text and wraps it with a fixed description, or returns null when
        /// the text is not a number. A null s throws at Replace.
        /// </summary>
        public static psm_Kernel.descrH psm_GetDescrH(string s)
        {
            string sDef = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
            // Both '.' and ',' become the current culture's decimal separator, so "12.5" and
            // "12,5" both parse as 12.5. A string with a thousands separator, such as "1,234.5",
            // ends up with two separators and gives null.
            s = s.Replace(".", sDef);
            s = s.Replace(",", sDef);

            double d;
            if (double.TryParse(s, out d))
                return new psm_Kernel.descrH(d, "не определен");
            else return null;
        }

        /// <summary>
        /// Returns false when ent is null or has no xdata. Otherwise the whole xdata array,
        /// covering every application on the entity, is passed to acadnet_load_data to find
        /// AppName.
        /// </summary>
        public static bool acadnet_primitive_read_Xdata(Entity ent, string AppName, ref object[] data)
        {
            if (ent != null)
            {
                ResultBuffer rb = ent.XData;
                if (rb != null)
                {
                    TypedValue[] arr = rb.AsArray();
                    return acadnet_load_data(ref data, arr, AppName);
                }
            }
            return false;
        }

        /// <summary>
        /// Finds the first entry whose value, as a string, equals AppName and copies the values
        /// from there to the end of arr, all as strings. So data[0] is the application name, and
        /// the data of any application stored after it follows on. Example: arr = [A, "x", B, "y"]
        /// with AppName A gives data = ["A","x","B","y"]. Readers therefore treat data.Length only
        /// as a lower bound.
        /// </summary>
        public static bool acadnet_load_data(ref object[] data, TypedValue[] arr, string AppName)
        {
            try
            {
                int Lp = -1;
                // With an empty AppName the copy starts at entry 0, unless an entry whose value
                // prints as an empty string is found first.
                if (string.IsNullOrEmpty(AppName)) Lp = 0;
                for (int i = 0; i <= arr.Length - 1; i++)
                {
                    // The match is on the value, not on the type code, so any value whose text
                    // equals AppName also counts as a match.
                    if (AppName == arr[i].Value.ToString())
                    {
                        Lp = i; break;
                    }
                }

                if (Lp == -1) return false;

                // The array length is arr.Length − Lp. For example, a match at index 2 in a
                // 7-entry array gives 5 values.
                int j = arr.Length - 1 - Lp;
                data = new object[j + 1];
                int q = 0;

                for (int i = Lp; i <= arr.Length - 1; i++)
                {
                    data[q] = arr[i].Value.ToString();
                    q++;
                }

                return true;

            }
            catch { return false; }
        }

        /// <summary>
        /// Writes data as the entity's xdata, with dataType[i] as the type code for data[i] at each
        /// position, so dataType must be at least as long as data. data[0] must be the application
        /// name string.
        /// </summary>
        public static void acadnet_primitive_write_Xdata(Entity ent, int[] dataType, object[] data,Database db)
        {
            ResultBuffer rb = new ResultBuffer();
            for (int i = 0; i <= data.Length - 1; i++)
            {
                rb.Add(new TypedValue(dataType[i],data[i]));
            }

            // The application name is registered in the drawing before the buffer is assigned,
            // because AutoCAD rejects xdata for an unregistered application.
            acadnet_Table_AddRegAppRec((string)data[0],db);

            if(!ent.IsWriteEnabled) ent.UpgradeOpen();
            // Assigning XData replaces the stored values of the application in the buffer. The
            // entity is upgraded to write first if the caller opened it for read.
            ent.XData = rb;
        }

        /// <summary>
        /// Adds a registered-application record named name if it is missing, so repeated calls do
        /// nothing. It uses its own transaction, which nests inside any transaction the caller has
        /// open on db.
        /// </summary>
        public static void acadnet_Table_AddRegAppRec(string name, Database db)
        {
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                RegAppTable rt = (RegAppTable)tr.GetObject(db.RegAppTableId, OpenMode.ForRead, false);

                if (!rt.Has(name))
                {
                    rt.UpgradeOpen();
                    RegAppTableRecord rtr = new RegAppTableRecord();
                    rtr.Name = name;
                    rt.Add(rtr);
                    tr.AddNewlyCreatedDBObject(rtr, true);
                }
                tr.Commit();
            }

        }

        /// <summary>
        /// Stores a route's settings as "ПР.СЕТЬ" xdata on ent, using positions 0–59 that match the
        /// indexes acadnet_Trassa_GetXdata reads. It first refreshes TrassaPiket from the pipes and
        /// fills in missing posID and posData, so every slot has a value. Any failure is swallowed
        /// and nothing is written.
        /// </summary>
        public static void acadnet_Trassa_SetXdata(psm_Kernel.Trassa _trs, Entity ent, string CreateName,Database db)
        {
            psm_Kernel.Trassa[] trs = new psm_Kernel.Trassa[] { _trs };
            int I = 0;

            foreach (psm_Kernel.Trassa trItem in trs)
            {
                if (trItem != null)
                {
                    try
                    {
                        // TrassaPiket.x becomes the first pipe's start height, and y the last
                        // pipe's end height unless the route is GNB. With no pipes, indexing Trubs
                        // throws, the error is swallowed, and TrassaPiket stays as it was.
                        if (trItem.Trubs[0] != null)
                        {
                            trItem.TrassaPiket.x = trItem.Trubs[0].AXE.H1.H;
                            if (trItem.IsGNB == false) trItem.TrassaPiket.y = trItem.Trubs[trItem.Trubs.Count - 1].AXE.@base.H1.H;
                        }
                    }
                    catch { }

                    try
                    {
                        // One type code per value of youramrec, matched by position. Both arrays
                        // hold 60 entries. Positions holding 1070 get Convert.ToInt16 values in
                        // youramrec.
                        int[] yat = { 1001,1000,1040,1040,1070,1000,1040,1000,1040,1000,1000,
                                        1070,1000,1000,1000,1000,1000,1000,1000,1000,1000,1000,
                                        1000,1070,1000,1000,1040,1040,1040,1070,1040,1070,1040,
                                        1000,1070,1000,1000,1000,1040,1000,1000,1000,1070,1070,
                                        1070,1000,1000,1070,1070,1070,1040,1040,1040,1040,1040,
                                        1000,1000,1040,1000,1000};
                        // A null posID is stored as "-1", so slot 25 always holds a string.
                        if (trItem.posID == null) trItem.posID = "-1";

                        double dx = 0.0; double dy = 0.0; double gUklon = 0.0;
                        short gdiam = 0;
                        object gnbGlobalDia2 = 0;
                        object gnbUstavka = 10.001;
                        // GNB values are read one by one inside a single try. If one of them
                        // throws, the values before it keep what was read and the rest keep the
                        // defaults above.
                        try
                        {
                            gUklon = trItem.GNBStartUklon;
                            gdiam = Convert.ToInt16(trItem.gnbGlobalDia);
                            gnbGlobalDia2 = Convert.ToInt16(trItem.GNB_DFut);
                            gnbUstavka = trItem.GNB_USTAVKA;
                            dx = trItem.gnbPiket.x;
                            dy = trItem.gnbPiket.y;
                        }
                        catch { }

                        // Slot 37 holds "(BYLAYER)" unless a CreateName is given and the name mode
                        // in the settings equals the user-defined option. acadnet_Trassa_GetXdata
                        // skips this slot.
                        string s = "(BYLAYER)";
                        if (!string.IsNullOrEmpty(CreateName))
                        {
                            if (psm_Global.psm_Vars.psmSettings.ModeSetName == "Задано пользователем (не зависит от имени слоя оси сети)") s = CreateName;
                        }

                        // posData and its Transhea are created here when missing, because slots
                        // 46–54 read from them.
                        if (trItem.posData == null)
                        {
                            trItem.posData = new psm_Kernel.pos_Data(trItem);
                            trItem.posData.Transhea = new psm_Kernel.pos_Transhea();
                        }

                        string yNam = I == 0 ? "ПР.СЕТЬ" : "ПР.СЕТЬ2";
                        I++;
                        // A Convert.ToInt16 overflow in any of these slots, such as GlobalDia
                        // above 32767, throws and is caught by the outer try, so no xdata is
                        // written.
                        object[] youramrec = { yNam, trItem.InvertMake, trItem.TrassaPiket.x, trItem.TrassaPiket.y, Convert.ToInt16(trItem.GlobalDia), trItem.TypeComm,
                                                trItem._UGor, trItem.masx, trItem._Uklon, trItem.OutShapka,trItem.ShapkaName,trItem.SetEdit, trItem.ZakName,
                                                trItem.AutoUpdate, trItem.flLastEdit, trItem.AutorName, trItem.PublicLastDateTime.ToString(), trItem.PublicFile,
                                                trItem.masy,trItem.HStartEx,trItem.HEndEx,trItem.Suff,trItem.NameGroupe,Convert.ToInt16(trItem.VirtualAXE),trItem.virtualZemHandleObj,trItem.posID,
                                                dx,dy,gUklon,gdiam,trItem._GNBHag,gnbGlobalDia2,gnbUstavka,trItem.INDEX_PIK,
                                                Convert.ToInt16(trItem.ListIndex),trItem.Type_Otm,trItem.Arch_Settings,s,trItem.dobavkaLEN, Convert.ToString(trItem.peresLock),
                                                trItem.Zaglushka,trItem.type_Connect,Convert.ToInt16(trItem.GNB_CCount),Convert.ToInt16(trItem.HZalojenieControl),
                            Convert.ToInt16(trItem.Start_Num_Ugol),trItem.GrName,trItem.posData.posName,trItem.posData.IndexToList,
                            Convert.ToInt16(trItem.posData.Transhea.IsKotlovan),Convert.ToInt16(trItem.posData.Transhea.IsOtkos),
                            trItem.posData.Transhea.posHeight,trItem.posData.Transhea.posW1,trItem.posData.Transhea.posW2,
                            trItem.posData.Transhea.posWniz,trItem.posData.Transhea.Zaraza,trItem.PikOutMode,
                            trItem.IDKontur,trItem.WorkR,trItem.SelectorT,trItem.SolutionName};

                        try
                        {
                            if (db == null)
                                acadnet_primitive_write_Xdata(ent, yat, youramrec,db);
                            else acadnet_primitive_write_Xdata(ent, yat, youramrec, db);
                        }
                        catch { }

                        try
                        {
                            // After the write, the surface calculation runs only when the globally
                            // active route, not necessarily this one, has TypeComm "Теплосеть".
                            if (psm_Global.psm_Vars.ActiveTrassa != null)
                                if (psm_Global.psm_Vars.ActiveTrassa.TypeComm == "Теплосеть")
                                {
                                    COMM_CALC_POVERHN();
                                }
                        }
                        catch { }
                    }
                    catch { }
                }
            }

        }

        public static void COMM_CALC_POVERHN()
        {
        }

        /// <summary>
        /// Parses the string in obj with the current culture, giving 0 for text that is not numeric
        /// or for null. A value that is not a string throws InvalidCastException.
        /// </summary>
        public static double getDbl(object obj)
        {
            double d = 0;
            double.TryParse((string)obj, out d);
            return d;
        }

        /// <summary>
        /// Fills the route from its "ПР.СЕТЬ" xdata, reading positions in the order
        /// acadnet_Trassa_SetXdata writes them. Entries 1–10 are required, entries 11–18 fall back
        /// to defaults, and later ones are read only when data is long enough. Any other exception
        /// gives false, but fields set before it keep their new values.
        /// </summary>
        public static bool acadnet_Trassa_GetXdata(ref psm_Kernel.Trassa _trs, Entity ent, Database db = null)
        {
            psm_Kernel.Trassa[] trs = new psm_Kernel.Trassa[] { _trs };
            int I = 0;

            foreach (psm_Kernel.Trassa trItem in trs)
            {
                if (trItem != null)
                {
                    object[] data = null;
                    try
                    {
                        string yNam = I == 0 ? "ПР.СЕТЬ" : "ПР.СЕТЬ2";
                        I++;
                        // A missing application returns false at once, before any field is
                        // touched.
                        if (acadnet_primitive_read_Xdata(ent, yNam, ref data) == false) return false;
                        trItem.InvertMake = (string)data[1];
                        trItem.TrassaPiket.x = getDbl(data[2]);
                        trItem.TrassaPiket.y = getDbl(data[3]);
                        trItem.GlobalDia = Convert.ToInt32((string)data[4]);
                        trItem.TypeComm = (string)data[5];
                        trItem._UGor = getDbl(data[6]);
                        trItem.masx = (string)data[7];
                        trItem._Uklon = getDbl(data[8]);

                        trItem.OutShapka = (string)data[9];
                        trItem.ShapkaName = (string)data[10];
                        // Entries 11–18 each have their own try, so a short record still loads and
                        // these fields get fixed defaults instead.
                        try { trItem.SetEdit = Convert.ToInt16((string)data[11]); }catch { trItem.SetEdit = 1; }
                        try { trItem.ZakName = (string)data[12]; }catch { trItem.ZakName = ""; }
                        try { trItem.AutoUpdate = (string)data[13]; }catch { trItem.AutoUpdate = "Обновлять автоматически (при каждом изменении сети)"; }
                        try { trItem.flLastEdit = (string)data[14]; }catch { trItem.flLastEdit = ""; }
                        try { trItem.AutorName = (string)data[15]; }catch { trItem.AutorName = ""; }
                        try { trItem.PublicLastDateTime = Convert.ToDateTime((string)data[16]); }catch { }
                        try { trItem.PublicFile = (string)data[17]; }catch { trItem.PublicFile = "нет данных"; }
                        try { trItem.masy = (string)data[18]; } catch { trItem.masy = "100"; }

                        // From entry 19 on, each field is read only when data is longer than its
                        // index. Fields of a shorter record keep their previous values.
                        if (data.Length > 19) trItem.HStartEx = (string)data[19];
                        if (data.Length > 20) trItem.HEndEx = (string)data[20];
                        if (data.Length > 21) trItem.Suff = (string)data[21];
                        if (data.Length > 22) trItem.NameGroupe = (string)data[22];
                        if (data.Length > 23) trItem.VirtualAXE =Convert.ToInt32((string)data[23]);
                        if (data.Length > 24) trItem.virtualZemHandleObj=(string)data[24];
                        if (data.Length > 25) trItem.posID = (string)data[25];
                        // GNB entries 26–32 are applied only to a route that is already GNB, so
                        // IsGNB has to be known before this call.
                        if (trItem.IsGNB)
                        {
                            if (data.Length > 27) trItem.gnbPiket = new psm_Kernel.piket(Convert.ToDouble((string)data[26]), Convert.ToDouble((string)data[27]));
                            if (data.Length > 28) trItem.GNBStartUklon = Convert.ToDouble((string)data[28]);
                            if (data.Length > 29) trItem.gnbGlobalDia = Convert.ToInt32((string)data[29]);
                            if (data.Length > 30) trItem._GNBHag = Convert.ToDouble((string)data[30]);
                            if (data.Length > 31) trItem._GNB_DFut = Convert.ToInt32((string)data[31]);
                            if (data.Length > 32) trItem._GNB_USTAVKA = Convert.ToDouble((string)data[32]);
                        }
                       
                        if (data.Length > 33) trItem.INDEX_PIK =Convert.ToString((string)data[33]);
                        // A record too short to hold entry 34 resets ListIndex to -1, overriding
                        // whatever acadnet_load_comm set before this call.
                        if (data.Length > 34) trItem.ListIndex = Convert.ToInt32((string)data[34]); else trItem.ListIndex = -1;
                        if (data.Length > 35) trItem.Type_Otm = (string)data[35];
                        if (data.Length > 36) trItem.Arch_Settings = Convert.ToString((string)data[36]);
                        if (data.Length > 38) trItem.dobavkaLEN = Convert.ToDouble((string)data[38]);
                        if (data.Length > 39) trItem.peresLock = Convert.ToString((string)data[39]);
                        if (data.Length > 40) trItem.Zaglushka = Convert.ToString((string)data[40]);
                        if (data.Length > 41) trItem.type_Connect = Convert.ToString((string)data[41]);
                        if (data.Length > 42) trItem.GNB_CCount = Convert.ToInt32((string)data[42]);
                        if (data.Length > 43) trItem.HZalojenieControl =Convert.ToInt16( (string)data[43]);
                        if (data.Length > 44) trItem.Start_Num_Ugol = Convert.ToInt16((string)data[44]);
                        if (data.Length > 45) trItem.GrName = (string)data[45];
                        //Начало новых полей
                        if (data.Length > 46)
                        {
                            // A length over 46 replaces any existing posData with a new one.
                            // Entries 48–54 then write into its Transhea.
                            trItem.posData = new psm_Kernel.pos_Data(trItem);
                            trItem.posData.posName = (string)data[46];
                        }

                        if (data.Length > 47)
                        {
                            if (trItem.posData != null) trItem.posData.IndexToList = Convert.ToInt32((string)data[47]);
                        }
                        if (data.Length > 54)
                        {
                            // Only the exact string "0" reads as false. Any other text, including
                            // an empty one, reads as true.
                            bool gr = (((string)data[48]) == "0" ? false : true);
                            bool hb = (((string)data[49]) == "0" ? false : true);
                            trItem.posData.Transhea.IsKotlovan = gr;
                            trItem.posData.Transhea.IsOtkos = hb;
                            trItem.posData.Transhea.posHeight =Convert.ToInt32((string)data[50]);

                            trItem.posData.Transhea.posW1 =Convert.ToDouble((string)data[51]);
                            trItem.posData.Transhea.posW2 = Convert.ToDouble((string)data[52]);

                            trItem.posData.Transhea.posWniz= Convert.ToDouble((string)data[53]);
                            trItem.posData.Transhea.Zaraza = Convert.ToDouble((string)data[54]);
                        }
                       
                        if (data.Length > 55) trItem.PikOutMode = (string)data[55];
                        if (data.Length > 56) trItem.IDKontur = (string)data[56];
                        if (data.Length > 57) trItem.WorkR = Convert.ToDouble((string)data[57]);
                        if (data.Length > 58) trItem.SelectorT = Convert.ToString((string)data[58]);
                        if (data.Length > 59) trItem.SolutionName = Convert.ToString((string)data[59]);
                        if (data.Length > 60) trItem.gnbUklon = Convert.ToDouble((string)data[60]);

                        if (data.Length > 61) trItem.StartPiket_IDTrassa = (string)data[61];
                        if (data.Length > 62) trItem.TrbCountSec = Convert.ToInt32((string)data[62]);
                        if (data.Length > 63) trItem.gnbtCount = Convert.ToInt32((string)data[63]);
                        if (data.Length > 64) trItem.GNB_DPackTrb = Convert.ToInt32((string)data[64]);
                        if (data.Length > 65) trItem.gnbTrbMater = (string)data[65];
                        if (data.Length > 66) trItem.gnbOneTrbDia = Convert.ToInt32((string)data[66]);
                        if (data.Length > 67) trItem.gnbFutMater = (string)data[67];
                        if (data.Length > 68) trItem.gnbStenkaTrb = (string)data[68];
                        if (data.Length > 69) trItem.gnbStenkaFutl = (string)data[69];
                        if (data.Length > 70) trItem.DeveloperOrg = (string)data[70];
                        if (data.Length > 71) trItem._MaxZemVal = Convert.ToDouble((string)data[71]);
                        if (data.Length > 72) trItem._SHAPKA_W = Convert.ToDouble((string)data[72]);
                        if (data.Length > 73) trItem._SHAPKA_H = Convert.ToDouble((string)data[73]);
                        if (data.Length > 74) trItem.Purpose = Convert.ToString((string)data[74]);

                        return true;
                    }
                    catch (System.Exception)
                    {
                        return false;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Replaces trs.Trubs with the pipes stored as XML strings in the "PSM_DIC_OBJ_" + AXE.ID
        /// dictionary. It returns true only when at least one pipe was parsed.
        /// </summary>
        public static bool acadnet_Project_XRec_Load(ref psm_Kernel.Trassa trs,ref Database db)
        {
            string dictName = "PSM_DIC_OBJ_" + trs.AXE.ID;

            // The dictionary is created if it does not exist, so even a read can add an empty
            // dictionary to the drawing.
            acadnet_add_dict(dictName, db);
            try
            {
                // INIT_LOAD stays true while the pipes are parsed. It is reset only on the normal
                // path, and an exception returns false before the reset.
                psm_Global.psm_Vars.INIT_LOAD = true;
                trs.Trubs.Clear();
                List<string> f = acadnet_Xrecord_LoadToCollection(dictName, ref db);
                int coll = f.Count;
                for (int I = 0; I < coll; I++)
                {
                    string Msg = "";
                    // A string that PrComm_xmlFromString cannot turn into a pipe returns null and
                    // is skipped.
                    psm_Kernel.Communic cmm = psm_User.functions.PrComm_xmlFromString(f[I], ref Msg);
                    if (cmm != null)
                    {
                        // IndexColl is the pipe's position in Trubs at the moment it is added, so
                        // indexes stay 0, 1, 2 and so on even when some strings were skipped.
                        cmm.IndexColl = trs.Trubs.Count;
                        cmm.MyTrassa = trs;
                        trs.Trubs.Add(cmm);
                    }
                }
                psm_Global.psm_Vars.INIT_LOAD = false;
                return trs.Trubs.Count > 0;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Reads xrecords keyed "0", "1" and so on until the first missing key, each in its own
        /// transaction. Example: keys 0, 1 and 3 yield only the values of 0 and 1.
        /// </summary>
        public static List<string> acadnet_Xrecord_LoadToCollection(string dName, ref Database db)
        {
            List<string> temps = new List<string>();

            int I = 0;
            while (true)
            {
                string Fname = acadnet_xrecord_Get_String(dName, I.ToString(), ref db);
                if (Fname == null) { break; }
                temps.Add(Fname);
                I++;
            }

            return temps;
        }

        /// <summary>
        /// Returns the first value, as a string, of the xrecord under keyRec inside the
        /// named-objects dictionary dictName. It returns null when the dictionary or key is missing
        /// or the record cannot be read, for example when it is empty or not an Xrecord.
        /// </summary>
        public static string acadnet_xrecord_Get_String(string dictName, string keyRec, ref Database db)
        {
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                DBDictionary groupDict = (DBDictionary)tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead, false);
                if (groupDict.Contains(dictName))
                {
                    // We have found our dictionary - let's retrieve the data from it
                    DBDictionary storeDict = (DBDictionary)tr.GetObject(groupDict.GetAt(dictName), OpenMode.ForRead, false);
                    if (storeDict.Contains(keyRec))
                    {
                        try
                        {
                            Xrecord rec = (Xrecord)tr.GetObject(storeDict.GetAt(keyRec), OpenMode.ForRead, false);

                            ResultBuffer data = rec.Data;
                            TypedValue[] vals = data.AsArray();
                            // Returning here disposes the transaction without Commit. That aborts
                            // it, which changes nothing because the objects were only read.
                            return (vals[0].Value).ToString();
                        }
                        catch { }
                    }
                }
                tr.Commit();
            }
            return null;
        }

        /// <summary>
        /// Returns the ObjectId of the named-objects dictionary entry dict_Name, creating an empty
        /// DBDictionary under that name first if there is none. It runs in its own transaction,
        /// which nests inside any open transaction on db.
        /// </summary>
        public static ObjectId acadnet_add_dict(string dict_Name, Database db)
        {
            ObjectId dictId = new ObjectId();
            // Add a new group to the dictionary
            // First open the Named Objects dictionary for write
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                DBDictionary groupDict = (DBDictionary)tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForWrite, false);

                if (groupDict.Contains(dict_Name))
                {
                    #region Open dictionary

                    DBObject getObj = tr.GetObject(groupDict.GetAt(dict_Name), OpenMode.ForRead);
                    dictId = getObj.ObjectId;

                    #endregion
                }
                else
                {
                    #region Create dictionary

                    // Add a new group to the dictionary
                    DBObject newGroup = new DBDictionary();
                    groupDict.UpgradeOpen();
                    groupDict.SetAt(dict_Name, newGroup);
                    tr.AddNewlyCreatedDBObject(newGroup, true);
                    dictId=newGroup.ObjectId;
                    #endregion

                }

                tr.Commit();
            }

            return dictId;
        }

        /// <summary>
        /// Saves a route's pipes as XML xrecords in "PSM_DIC_OBJ_" + AXE.ID, one per pipe keyed by
        /// its index. Before that, optional recalculations run and the edit marker is set. The old
        /// keys are cleared first, so each save rewrites the whole numbered set.
        /// </summary>
        public static void acadnet_Project_XRec_Save(psm_Kernel.Trassa trs, bool WithAddHistory, bool WithAddStat, Database db,Entity ent,bool test=false)
        {
            // The recalculation for this route type runs with its failures ignored, so it never
            // stops the save.
            if (trs.IsNVKTel())
            {
                try { trs.COLODS_DEFAULT_CALC(null, null); }catch { }
            }
            // Only when auto-update is off and history is requested: the route is marked as edited
            // and its xdata is rewritten. The operator is a non-short-circuit &, but both sides
            // are plain comparisons.
            if (trs.AutoUpdate != "Обновлять автоматически (при каждом изменении сети)" & WithAddHistory==true)
            {
                trs.flLastEdit = "изм.";
                acadnet_Trassa_SetXdata(trs, ent,"",db);
            }

            string dictName = "PSM_DIC_OBJ_" + trs.AXE.ID;

            // Clearing removes keys from "0" up to the first gap, then pipes 0 to n−1 are written
            // fresh.
            acadnet_Xrecord_Clear(dictName, db);


            for (int i = 0; i <= trs.Trubs.Count - 1; i++)
            {
                try
                {
                    // A pipe whose serialization throws leaves its key unwritten. Since loading
                    // stops at the first missing key, the pipes after it are not read back.
                    string data = trs.Trubs[i].XmlToString();
                    acadnet_Xrecord_Set_String(dictName, i.ToString(), data, db, test);
                }
                catch { }
            }

            // In auto-update mode the route's PublicFile is passed to COMM_AUTO_REPUBLIC after the
            // xrecords are written.
            if (psm_isRemote(trs,true) == false)
            {
                if (trs.AutoUpdate == "Обновлять автоматически (при каждом изменении сети)")
                {
                    bool bRepublic = COMM_AUTO_REPUBLIC(trs.PublicFile, "Обновление данных сети на сервере по изменению сети");
                }
            }
        }

        public static bool psm_isRemote(psm_Kernel.Trassa trs,bool flag)
        {
            return false;
        }

        public static bool COMM_AUTO_REPUBLIC(string File, string Msg)
        {
            return true;
        }

        /// <summary>
        /// Removes xrecords "0", "1" and so on from dictName until the first missing key. Keys
        /// after a gap stay in place, and a missing dictionary does nothing.
        /// </summary>
        public static void acadnet_Xrecord_Clear(string dictName,  Database db)
        {
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                DBDictionary groupDict = (DBDictionary)tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead, false);
                Int32 c = 0;
                if (groupDict.Contains(dictName))
                {
                    try
                    {
                        DBDictionary storeDict = (DBDictionary)tr.GetObject(groupDict.GetAt(dictName), OpenMode.ForWrite, false);
                        while (true)
                        {
                            if (storeDict.Contains(c.ToString())) storeDict.Remove(c.ToString()); else { break; }
                            c++;
                        }
                    }
                    catch { }
                }
                tr.Commit();
            }
        }

        /// <summary>
        /// Same as the clearing overload above, but keys 0 to maxIndex are kept. Only keys from
        /// maxIndex+1 up to the first missing one are removed, and the document is locked while
        /// this runs.
        /// </summary>
        public static void acadnet_Xrecord_Clear(string dictName, Database db,Document doc,int maxIndex)
        {
            using (doc.LockDocument())
            {
                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    DBDictionary groupDict = (DBDictionary)tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead, false);
                    Int32 c = 0;
                    if (groupDict.Contains(dictName))
                    {
                        try
                        {
                            DBDictionary storeDict = (DBDictionary)tr.GetObject(groupDict.GetAt(dictName), OpenMode.ForWrite, false);
                            while (true)
                            {
                                // Example: maxIndex = 2 with keys 0–5 removes 3, 4 and 5 and stops
                                // at 6. If key 3 is already missing it stops at once. A negative
                                // maxIndex behaves like the unlimited overload.
                                if (c > maxIndex)
                                {
                                    if (storeDict.Contains(c.ToString())) storeDict.Remove(c.ToString()); else { break; }
                                }
                                c++;
                            }
                        }
                        catch { }
                    }
                    tr.Commit();
                }
            }
        }

        /// <summary>
        /// Stores val as a single text value in an xrecord under keyRec inside dictName, creating
        /// the dictionary when it is missing. Any failure is swallowed and the transaction is still
        /// committed.
        /// </summary>
        public static void acadnet_Xrecord_Set_String(string dictName, string keyRec, string val,  Database db, bool test=false)
        {
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {

                DBDictionary groupDict = (DBDictionary)tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead, false);

                try
                {
                    // acadnet_add_dict creates the dictionary in a nested transaction. The
                    // Contains check below then decides whether the record is written.
                    if (!groupDict.Contains(dictName)) acadnet_add_dict(dictName, db);

                    if (groupDict.Contains(dictName))
                    {
                        // We have found our dictionary - let's retrieve the data from it
                        DBDictionary storeDict = (DBDictionary)tr.GetObject(groupDict.GetAt(dictName), OpenMode.ForWrite, false);

                        Xrecord rec = new Xrecord();

                        DxfCode dx = DxfCode.Text;
                        TypedValue[] vals = { new TypedValue((Int32)dx, val) };

                        rec.Data = new ResultBuffer(vals);

                        // And add it to our dictionary
                        if (!storeDict.IsWriteEnabled) storeDict.UpgradeOpen();
                        // SetAt under an existing key replaces the stored entry, so a key holds
                        // one record at a time.
                        storeDict.SetAt(keyRec, rec);
                        tr.AddNewlyCreatedDBObject(rec, true);
                    }
                }
                catch { }

                tr.Commit();
            }
        }


        /// <summary>
        /// Reads consecutive xrecords of dName from the active document and returns the distinct
        /// values that are paths of existing files. Values whose file is missing are skipped
        /// without stopping the scan. With no active document the list is empty.
        /// </summary>
        public static List<string> acad_Xrecord_LoadToList(string dName)
        {
            List<string> temps = new List<string>();

            int I = 0;
            Document doc =Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (doc == null) return temps;
            Database db = doc.Database;
            while (true)
            {
                string Fname;
                try
                {
                    Fname = acadnet_xrecord_Get_String(dName, I.ToString(), ref db);
                    if (Fname == null) { break; }
                    if (temps.IndexOf(Fname) == -1) if (File.Exists(Fname)) temps.Add(Fname);
                }
                catch
                {
                    // An exception while reading ends the scan, returning the paths gathered so
                    // far.
                    break;
                }
                I++;
            }

            return temps;
        }

        public static List<int> mlist(int a, List<int> cnt = null)
        {
            int I = 2;

            List<int> d = new List<int>();

            do
            {
                if (a % I == 0)
                {
                    // When cnt is given, a factor found here that also appears in cnt is added to
                    // the result and a matching entry is taken out of cnt, so that a factor shared
                    // by both numbers is counted once across the two lists.
                    if (cnt != null)
                        foreach (int k in cnt) if (k == I)
                            {
                                // Remove takes out the first entry equal to the factor value k. The
                                // list is changed inside its own foreach, and the break right after
                                // keeps the enumerator from being advanced over the changed list.
                                cnt.Remove(k);
                                break;
                            }

                    d.Add(I);

                    a /= I;
                }
                else I++;
            } while (a != 1);

            return d;
        }

        /// <summary>
        /// Returns the least common multiple of |a| and |b|, or -1 when either is zero. Math.Abs of
        /// int.MinValue throws OverflowException.
        /// </summary>
        public static int NOZ(int a, int b)
        {
            if (a == 0 || b == 0) return -1;

            a = Math.Abs(a);
            b = Math.Abs(b);

            int d = 1;

            List<int> d1 = mlist(a);
            // The factorisation of b takes one matching entry out of d1 for each shared prime.
            // Example: a = 12 gives d1 = [2, 2, 3], and b = 18 gives d2 = [2, 3, 3], leaving d1 =
            // [2].
            List<int> d2 = mlist(b, d1);

            // The product of d2 and what is left of d1 is the result. In the example, 2·3·3 · 2 =
            // 36.
            foreach (int m in d2) d *= m;
            foreach (int m in d1) d *= m;

            return d;
        }
    }
}
