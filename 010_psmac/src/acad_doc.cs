using System;
using System.Globalization;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Kernel;
using milevo;
using psm_cfunc;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace psm_ac
{
    /// <summary>
    /// The drawing the adapter works on: the active document of the CAD host, or a database the
    /// kernel hands over (Trassa.acad_Db).
    /// </summary>
    internal static class acad_doc
    {
        public static Document Doc
        {
            get
            {
                try { return AcApp.DocumentManager.MdiActiveDocument; }
                catch { return null; }
            }
        }

        /// <summary>
        /// db when it is a Database, otherwise the database of the active document; null when
        /// there is none.
        /// </summary>
        public static Database Db(object db = null)
        {
            Database d = db as Database;
            if (d != null) return d;
            Document doc = Doc;
            return doc == null ? null : doc.Database;
        }

        /// <summary>
        /// The entity with the hexadecimal handle h, or null when there is none.
        /// </summary>
        public static Entity ByHandle(string h, Database db)
        {
            Entity ent = null;
            if (db == null || string.IsNullOrEmpty(h)) return null;
            acad_Func.get_obj_ByHandle(h, db, ref ent);
            return ent;
        }

        /// <summary>
        /// The ObjectId of the hexadecimal handle h; throws when the text is no handle or the
        /// drawing has no such object.
        /// </summary>
        public static ObjectId IdByHandle(string h, Database db)
        {
            return db.GetObjectId(false, new Handle(System.Convert.ToInt64(h, 16)), 0);
        }
    
        /// <summary>
        /// Locks the active document while db, its database, is written; null (nothing to lock)
        /// for a database that is not open in the editor.
        /// </summary>
        public static IDisposable Lock(Database db)
        {
            Document doc = Doc;
            if (doc == null || doc.Database != db) return null;
            return doc.LockDocument();
        }

        static string HText(descrH h)
        {
            return h == null ? "" : h.H.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Extended data of a survey mark in the order dwg_loader.acadnet_Piket_GetXdata reads:
        /// heights 1 and 2, the handles of the two lines and of the two height texts.
        /// </summary>
        public static void Piket_SetXdata(Entity ent, piket p, bool asRed, Database db)
        {
            int[] types = { psm_constants.XD_APP, psm_constants.XD_STR, psm_constants.XD_STR, psm_constants.XD_STR,
                            psm_constants.XD_STR, psm_constants.XD_STR, psm_constants.XD_STR };
            object[] data = { asRed ? psm_constants.RED_PIKET_XD_NAME : psm_constants.XDATA_PIKET,
                              HText(p.H1), HText(p.H2), p.ID_vector1 ?? "", p.ID_vector2 ?? "", p.IDtext1 ?? "", p.IDtext2 ?? "" };
            dwg_loader.acadnet_primitive_write_Xdata(ent, types, data, db);
        }

        /// <summary>
        /// Draws the survey mark pk (a circle at its height H1) in model space of the active
        /// drawing, on the layer of local or of planned (asRed) marks, with its extended data;
        /// pk.ID becomes the circle's handle.
        /// </summary>
        public static void AddPiketMark(piket pk, bool asRed)
        {
            Database db = Db();
            if (db == null) return;
            string layer = asRed ? psm_constants.RED_PIKET_LAEYR : psm_constants.SL_PIK_LOCAL;
            acad_Func.acadnet_Add_laeyer(layer);
            using (Lock(db))
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                double z = pk.H1 == null ? 0 : pk.H1.H;
                Circle c = new Circle(new Point3d(pk.x, pk.y, z), Vector3d.ZAxis, asRed ? psm_constants.RED_PIKET_RADIUS : psm_constants.RADIUS_PIKET);
                c.Layer = layer;
                c.ColorIndex = asRed ? psm_constants.RED_PIKET_COLOR : psm_constants.WORK_COLOR;
                BlockTableRecord ms = (BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite);
                ms.AppendEntity(c);
                tr.AddNewlyCreatedDBObject(c, true);
                pk.ID = c.Handle.ToString();
                Piket_SetXdata(c, pk, asRed, db);
                tr.Commit();
            }
        }
    }
}
