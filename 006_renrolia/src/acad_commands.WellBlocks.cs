/*
 * Gathers the Civil 3D structures and pipes in model space and works with them in two ways. One
 * command copies a tab-separated register of structures to the clipboard. Another places 3D bodies
 * at the structures. For each structure name, that command builds a block name, finds a matching
 * DWG in the resource folders and reads its entities. It shifts them so a centre point lies at the
 * block origin, defines the block once per run and adds one reference per structure, turned by a
 * rotation read from ROTATE_2D.DWG. Name building, file lookup, block definition and insertion
 * must run in that order for each structure, and all references are added to the drawing together
 * at the end.
 */
using System;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.Runtime;

using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using Microsoft.Win32;
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.Civil.DatabaseServices;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;

namespace renrolia
{
    partial class acad_commands
    {
        /// <summary>
        /// Walks every entity in the working database's model space in one read transaction and
        /// keeps those that are Civil 3D structures, in model-space order; an empty list means
        /// there are none.
        /// </summary>
        public List<Structure> get_vallevos()
        {
            List<Structure> strs = new List<Structure>();
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database db = HostApplicationServices.WorkingDatabase;
            using (var trans = db.TransactionManager.StartTransaction())
            {
                BlockTableRecord btr = (BlockTableRecord)trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead);
                foreach (ObjectId id in btr)
                {
                    var entity = (Entity)trans.GetObject(id, OpenMode.ForRead);
                    if (entity is Autodesk.Civil.DatabaseServices.Structure)
                    {
                        strs.Add(entity as Autodesk.Civil.DatabaseServices.Structure);
                    }
                }
                trans.Commit();
            }
            return strs;
        }

        /// <summary>
        /// Collects every Civil 3D pipe in model space in the same way as get_vallevos. With
        /// createline set, it also adds a plain Line with colour index 70 from each pipe's start
        /// point to its end point through acad_Func.add_Ent, while the read transaction is still
        /// open.
        /// </summary>
        public List<Pipe> get_pipes(bool createline = false)
        {
            List<Pipe> strs = new List<Pipe>();
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database db = HostApplicationServices.WorkingDatabase;
            using (var trans = db.TransactionManager.StartTransaction())
            {
                BlockTableRecord btr = (BlockTableRecord)trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead);
                foreach (ObjectId id in btr)
                {
                    var entity = (Entity)trans.GetObject(id, OpenMode.ForRead);
                    if (entity is Autodesk.Civil.DatabaseServices.Pipe)
                    {
                        strs.Add(entity as Autodesk.Civil.DatabaseServices.Pipe);
                        if (createline)
                        {
                            Line l = new Line((entity as Autodesk.Civil.DatabaseServices.Pipe).StartPoint, (entity as Autodesk.Civil.DatabaseServices.Pipe).EndPoint);
                            l.ColorIndex = 70;
                            acad_Func.add_Ent(l);
                        }
                    }
                }
                trans.Commit();
            }
            return strs;
        }

        /// <summary>
        /// Returns the full path of the first DWG file directly in root whose name contains every
        /// string in crit, or "" when none does. Subfolders are not searched, and an empty crit
        /// never matches. Names are compared in upper case with spaces removed. A name containing
        /// any NotsubStr entry is skipped before the criteria are checked. For example, crit {"К",
        /// "005"} matches "к 1-5.dwg", because it is normalised to "К1-005.DWG".
        /// </summary>
        public string find_file(string root, string[] crit, bool msg, string[] NotsubStr = null)
        {
            string[] allfiles = System.IO.Directory.GetFiles(root);
            foreach (string path in allfiles)
            {
                string fn = Path.GetFileName(path).ToUpper().Replace(" ", "");
                bool res = true;
                if (NotsubStr != null)
                {
                    foreach (var item in NotsubStr)
                    {
                        if (fn.IndexOf(item) != -1)
                        {
                            res = false;
                            break;
                        }
                    }
                }
                if (res)
                {
                    // Only names that contain ".DWG" after upper-casing are considered; other
                    // files are passed over.
                    if (fn.ToUpper().Replace(".DWG", "").Length < fn.Length)
                    {
                        int countii = 0;
                        if (fn.Replace("-", "").Length < fn.Length)
                        {
                            // Names with a dash are rebuilt from their first two dash parts, with
                            // "ВК" removed from the second part and its number padded to three
                            // digits ("К1-2.DWG" becomes "К1-002.DWG"), before they are matched.
                            var sp = fn.Split('-');
                            sp[1] = sp[1].Replace("ВК", "");
                            if (sp[1].Replace(".DWG", "").Length == 1) sp[1] = "00" + sp[1];
                            if (sp[1].Replace(".DWG", "").Length == 2) sp[1] = "0" + sp[1];
                            fn = sp[0] + "-" + sp[1];
                        }
                        // countii grows once for each criterion found, so the path is returned
                        // only when all of crit.Length criteria occur in the normalised name.
                        foreach (var item in crit)
                        {
                            if (fn.IndexOf(item) != -1) countii++;
                            if (countii == crit.Length) return path;
                        }
                    }
                }
            }
            return "";
        }

        /// <summary>
        /// Returns the ObjectId of a block definition through id and reports whether one was found
        /// or made. With filer set, it only searches: the first block table record whose name
        /// contains bName wins, and nothing is created. Without filer, it returns the existing
        /// record named exactly bName or adds a new empty one. A null or blank name, or any
        /// exception, gives false. The document is locked for the write.
        /// </summary>
        public static bool acadnet_Blocks_AddByName_(string bName, ref ObjectId id, bool filer)
        {
            bool result = false;
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument; 
            if (doc == null) return result;
            Database db = doc.Database;
            using (DocumentLock documentLock = doc.LockDocument())
            using (Transaction tran = db.TransactionManager.StartTransaction())
            {

                BlockTableRecord btr = new BlockTableRecord();
                btr.Name = bName;
                BlockTable bt = tran.GetObject(db.BlockTableId, OpenMode.ForWrite) as BlockTable;
                // The transaction still commits when the name is rejected, so the early exits
                // leave the block table unchanged.
                if (bName != null)
                {
                    if (bName.Trim() != "")
                    {
                        try
                        {
                            if (filer)
                            {
                                foreach (ObjectId id_t in bt)
                                {
                                    DBObject obj = tran.GetObject(id_t, OpenMode.ForRead);
                                    if (obj != null)
                                    {
                                        if ((obj as BlockTableRecord).Name.IndexOf(bName) != -1)
                                        {
                                            id = id_t;
                                            result = true;
                                            break;
                                        }
                                    }
                                }
                            }
                            else
                            {
                                if (!bt.Has(bName))
                                {
                                    //Добавляем это определение блока в таблицу определений блоков 
                                    id = bt.Add(btr);
                                    tran.AddNewlyCreatedDBObject(btr, true);
                                    result = true;
                                }
                                else
                                {
                                    id = bt[bName];
                                    result = true;
                                }
                            }
                        }
                        catch { result = false; }
                    }
                }
                tran.Commit();
            }
            return result;
        }

        /// <summary>
        /// Appends each entity in ents to the block definition named BlockName and registers it
        /// with the transaction. The entities must be new, unowned objects, as the clones and
        /// file-read entities passed by COMM_MAKE_VALLEVO_3D are. Exceptions are swallowed and the
        /// transaction still commits, so entities appended before a failure stay in the definition.
        /// </summary>
        public void acadnet_add_entity_to_DataBase(Document doc, Database db, string BlockName, List<Entity> ents)
        {

            using (DocumentLock documentLock = doc.LockDocument())
            using (Transaction tran = db.TransactionManager.StartTransaction())
            {
                try
                {
                    BlockTable bt = (BlockTable)tran.GetObject(db.BlockTableId, OpenMode.ForWrite);
                    BlockTableRecord btr = (BlockTableRecord)tran.GetObject(bt[BlockName], OpenMode.ForWrite, false);
                    foreach (Entity ent in ents)
                    {
                        btr.AppendEntity(ent);
                        tran.AddNewlyCreatedDBObject(ent, true);
                    }
                }
                catch { }
                tran.Commit();
            }
        }

        /// <summary>
        /// For example, c1 "К" and c2 "005" give "_ИКП_К_005". COMM_MAKE_VALLEVO_3D and its
        /// rotation lookup both depend on this exact format.
        /// </summary>
        public string SET_STD_NANE_BOCK_COLDEC (string c1, string c2)
        {
            return "_ИКП_" + c1 + "_" + c2;
        }

        /// <summary>
        /// Makes sure an empty block definition exists for each structure type: "К-5" gives c1 "К",
        /// c2 "005" and the block "_ИКП_К_005". Second parts of three or more characters are kept
        /// unpadded.
        /// </summary>
        [CommandMethod("VELSANIX_COL_TYPE")]
        public void COMM_MAKE_VALLEVO_TYPE()
        {
            List<Structure> strs = get_vallevos();
            string c1 = "";
            string c2 = "";
            foreach(var str in strs)
            {
                // A structure whose name has no dash has no type number and is skipped.
                if (str.Name.IndexOf('-') == -1) continue;
                c1 = str.Name.Split('-')[0].ToUpper().Replace(" ", ""); ;
                c2 = str.Name.Split('-')[1].ToUpper().Replace(" ", "");
                if (c2.Length == 1) c2 = "00" + c2;
                if (c2.Length == 2) c2 = "0" + c2;
                ObjectId idbl = new ObjectId();
                string bname = this.SET_STD_NANE_BOCK_COLDEC(c1, c2);
                if (!acadnet_Blocks_AddByName_(bname, ref idbl, false))
                {
                    Circle c = new Circle();
                }
            }
        }

        /// <summary>
        /// Adds model-space entities to ents by type. An empty TypeObj hands every entity to
        /// _load_ents. Polylines and circles must have SpecSloy within their layer name. Lines are
        /// taken without a layer test. Block references must match NameBlk exactly unless NameBlk
        /// is empty. Polylines, lines and circles are added as clones, but block references are
        /// added as the opened objects themselves. Any exception ends the scan silently, leaving
        /// whatever was already added.
        /// </summary>
        public void acadnet_select(Database db, string SpecSloy, string TypeObj, string NameBlk, ref List<Entity> ents)
        {
            try
            {
                using (var trans = db.TransactionManager.StartTransaction())
                {
                    BlockTableRecord btr = (BlockTableRecord)trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead);
                    foreach (ObjectId id in btr)
                    {
                        var entity = (Entity)trans.GetObject(id, OpenMode.ForRead);
                        if (TypeObj == "")
                            _load_ents(entity, ref ents);
                        else
                        {
                            if (TypeObj.ToUpper() == PSM_PLY)
                            {
                                if (entity is Polyline)
                                    if (entity.Layer.IndexOf(SpecSloy) != -1)
                                        ents.Add((Entity)entity.Clone());
                            }
                            if (TypeObj.ToUpper() == PSM_BRF)
                                if(entity is BlockReference)
                                    if (NameBlk != "")
                                    {
                                        if (NameBlk == (entity as BlockReference).Name)
                                            ents.Add(entity);
                                    }
                                    else
                                        ents.Add(entity);
                            if (TypeObj.ToUpper() == PSM_LIN)
                                if (entity is Line)
                                    ents.Add((Entity)entity.Clone());
                            if (TypeObj.ToUpper() == PSM_CIR)
                                if (entity is Circle)
                                    if(entity.Layer.IndexOf(SpecSloy) != -1)
                                        ents.Add((Entity)entity.Clone());
                        }
                    }
                    trans.Commit();
                }
            }
            catch { }
        }

        /// <summary>
        /// Returns the active document's database, or null when there is no active document.
        /// </summary>
        public Database getDB() 
        { 
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (doc == null) return null;
        
            Database cDB = doc.Database; 
            if (cDB == null) return null;

            return cDB;
        }

        /// <summary>
        /// Finds the lowest Z among pipe ends lying within 2 drawing units of the structure in
        /// plan. Height is ignored for the distance. It returns 5000 when no pipe end is that
        /// close. After five touching pipes it stops scanning, so later pipes are not considered.
        /// For example, pipe ends at Z 101.2 and 100.8 within reach give 100.8.
        /// </summary>
        public double get_civil_getminH(Structure str, List<Pipe> pps)
        {
            double minZ = 5000;
            int StopCount = 5;
            int Count = 0;
            Pipe pp = null;
            foreach (Pipe p1 in pps)
            {
                var ps = p1.StartPoint;
                var pe = p1.EndPoint;
                var pos = str.Position;
                var ds = Math.Sqrt((ps.X - pos.X) * (ps.X - pos.X) + (ps.Y - pos.Y) * (ps.Y - pos.Y));
                var de = Math.Sqrt((pe.X - pos.X) * (pe.X - pos.X) + (pe.Y - pos.Y) * (pe.Y - pos.Y));
                // A pipe with both ends near the structure still counts once towards StopCount,
                // but both of its Z values are compared.
                if (ds < 2 || de < 2) Count++;
                if (ds < 2) minZ = Math.Min(minZ, ps.Z);
                if (de < 2) minZ = Math.Min(minZ, pe.Z);
                if (Count == StopCount) { break; }
            }
            return minZ;
        }

        /// <summary>
        /// Returns the plan direction, in radians, of the first pipe in the list that has its start
        /// or end within 2 units of the structure, turned by a quarter turn. The angle is always
        /// taken from start to end, whichever end touches. For example, a pipe from (0,0) to (10,0)
        /// gives atan2(0,10) + π/2 ≈ 1.5708. With no touching pipe, the result is 0.
        /// </summary>
        public double get_civil_angel_typeVallevo(Structure str, List<Pipe> pps)
        {
            double Angel = 5000;
            Pipe pp = null;
            double pangel = 0;
            foreach (Pipe p1 in pps)
            {
                var ps = p1.StartPoint;
                var pe = p1.EndPoint;
                var pos = str.Position;
                var ds = Math.Sqrt((ps.X - pos.X) * (ps.X - pos.X) + (ps.Y - pos.Y) * (ps.Y - pos.Y));
                if (ds < 2 )
                {
                    pp = p1;
                    pangel = Math.Atan2(pe.Y - ps.Y, pe.X - ps.X) + Math.PI / 2;
                    break;
                }
                if (pp == null)
                {
                    var de = Math.Sqrt((pe.X - pos.X) * (pe.X - pos.X) + (pe.Y - pos.Y) * (pe.Y - pos.Y));
                    if (de < 2)
                    {
                        pangel = Math.Atan2(pe.Y - ps.Y, pe.X - ps.X) + Math.PI / 2;
                        break;
                    }
                }
            }
            return pangel;
        }

        /// <summary>
        /// Builds the structure register: for each structure, its name, X, Y and Z position, the
        /// lowest connected pipe-end Z from get_civil_getminH and the pipe angle from
        /// get_civil_angel_typeVallevo, tab-separated with one row per structure. It puts the text
        /// on the Windows clipboard and reports how many structures were listed.
        /// </summary>
        [CommandMethod("VELSANIX_COLS_LIST")]
        public void GET_COL_REG()
        {
            int ii = 0;
            List<Structure> strs = get_vallevos();
            List<Pipe> ppx = get_pipes();
            string res = "номер" + '\t' + "xyотм. дна" + '\t' + "поворот" + '\n';
            foreach (Structure str in strs)
            {
                ii++;
                var minz = get_civil_getminH(str, ppx);
                var pangel = get_civil_angel_typeVallevo(str, ppx);
                res = res + str.Name + '\t' + str.Position.X + '\t' + str.Position.Y + '\t' + str.Position.Z + '\t' + minz + '\t' + pangel + '\n';
            }
            if (res != "")
            {
                System.Windows.Forms.Clipboard.SetText(res);
                System.Windows.Forms.MessageBox.Show("Реестр из " + ii.ToString() + " колодцев в буфере обмена");
            }
        }

        /// <summary>
        /// Only lines longer than 1200 units take part in the centre calculation. Without such a
        /// line the centre is the origin, so the model keeps its place.
        /// </summary>
        public Point2d acadnet_getcenter_collection(List<Entity> ents)
        {
            // Although named the other way round, XMax ends up holding the smallest minimum X of
            // the qualifying lines and XMin the largest maximum X, and likewise for Y. Together
            // they give the outer bounding box. For example, lines spanning X 0–2000 and 500–3000
            // leave XMax 0 and XMin 3000, so the centre X is 1500.
            double XMin = Double.MinValue;
            double XMax = Double.MaxValue;
            double YMin = Double.MinValue;
            double YMax = Double.MaxValue;
            foreach (var en in ents)
            {
                if (en is Line)
                {
                    if ((en as Line).Length > 1200)
                    {
                        Extents3d box = en.GeometricExtents;
                        XMax = Math.Min(XMax, box.MinPoint.X);
                        YMax = Math.Min(YMax, box.MinPoint.Y);
                        XMin = Math.Max(XMin, box.MaxPoint.X);
                        YMin = Math.Max(YMin, box.MaxPoint.Y);
                    }
                }
            }
            // XMin keeps Double.MinValue only when no line passed the length test, which is how
            // the origin fallback is detected.
            if (XMin == Double.MinValue) return new Point2d(0, 0);
            return new Point2d(XMax + (XMin - XMax) / 2, YMax + (YMin - YMax) / 2);
        }

        /// <summary>
        /// Asks a question on the command line that accepts only the YES_RUS or NO_RUS keywords,
        /// and returns the keyword text. If reading the result throws, it returns "0".
        /// </summary>
        public string acadnet_GetBoolYesNot(string User_Msg)
        {
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;
            PromptKeywordOptions keyOptions = new PromptKeywordOptions("\n" + User_Msg + ": ");
            keyOptions.Keywords.Add(YES_RUS);
            keyOptions.Keywords.Add(NO_RUS);
            PromptResult plRes = ed.GetKeywords(keyOptions);
            try
            {
                string res = plRes.StringResult;
                return res;
            }
            catch { return "0"; }

        }

        /// <summary>
        /// Places a 3D body block at every structure whose name gives a type file. The rotation
        /// drawing must exist, or the command stops before doing anything. Structure names that
        /// cannot be split collect in res, and block names that could not be defined collect in
        /// res2. The final message compares the references placed with the number of structures.
        /// </summary>
        [CommandMethod("VELSANIX_COL_3D")]
        public void COMM_MAKE_VALLEVO_3D()
        {
            List<string> dens = new List<string>();
            string isar = this.acadnet_GetBoolYesNot("для типовых");
            bool bisar = isar == YES_RUS;

            DateTime startdt = DateTime.Now;

            List<Rotation_col> rots = new List<Rotation_col>();
            List<Entity> csl = new List<Entity>();
            List<Pipe> ppx = get_pipes();
            if (System.IO.File.Exists(obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true) + @"\RESOURCES\BODY_3D\ROTATE_2D.DWG"))
            {
                // Block references read from ROTATE_2D.DWG go into csl. Their names are the 2D
                // block names, and their rotations are reused for the 3D references.
                read_db(obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true) + @"\RESOURCES\BODY_3D\ROTATE_2D.DWG", "*", PSM_BRF, ref csl);
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("Не найден файл углов поворотов: " + obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true) + @"\RESOURCES\BODY_3D\ROTATE_2D.DWG");
                return;
            }
            List<Structure> strs = get_vallevos();
            string res = "";
            string res2 = "";
            int countok = 0;
            int countok1 = 0;
            List<Entity> t = new List<Entity>();
            foreach (Structure str in strs)
            {
                bool ish = true;
                string c1 = "";
                string c2 = "";

                try
                {
                    // A name without a dash makes Split return one part, so index 1 throws. The
                    // catch then marks the structure as skipped and adds its name to res.
                    c1 = str.Name.Split('-')[0].ToUpper().Replace(" ", ""); ;
                    c2 = str.Name.Split('-')[1].ToUpper().Replace(" ", "");
                    if (c2.Length == 1) c2 = "00" + c2;
                    if (c2.Length == 2) c2 = "0" + c2;
                }
                catch 
                {
                    ish = false;
                    res = res + str.Name + "; "; 
                }
                var bname = this.SET_STD_NANE_BOCK_COLDEC(c1, c2) + "_3D";
                if (ish)
                {
                    string[] mas = new string[] { c1, c2 };
                    // Type files whose names contain "КЖ" or "КР" are excluded from the
                    // typical-body search. The camera centre file is searched without exclusions.
                    string[] masnot = new string[] { "КЖ", "КР" };
                    var fn = find_file(obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true) + @"\RESOURCES\BODY_3D\ТИПОВЫЕ\", mas, false, masnot);
                    var ikp = find_file(obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true) + @"\RESOURCES\BODY_3D\КАМЕРЫ\CENTER_2D\", mas, false);
                    if (fn != "")
                    {
                        countok1++;
                    }
                    if (fn != "")
                    {
                        List<Entity> csl2 = new List<Entity>();
                        List<Entity> csl3 = new List<Entity>();
                        read_db(fn, "*", "", ref csl2);
                        // When a centre file exists, circles selected with the IKP_CNT filter are
                        // read from it. The first such circle's centre becomes the insertion base.
                        if (ikp != "") read_db(ikp, IKP_CNT, PSM_CIR, ref csl3);
                        if (csl2 != null)
                        {
                            if (csl2.Count > 0)
                            {
                                var ftopodminz = 0.0;
                                var ftopodminx = 0.0;
                                if (csl3.Count > 0)
                                {
                                    ftopodminz = (csl3[0] as Circle).Center.X;
                                    ftopodminx = (csl3[0] as Circle).Center.Y;
                                }
                                else
                                {
                                    // Without a centre circle, the middle of the bounding box of
                                    // lines longer than 1200 units is used instead.
                                    Point2d pca = acadnet_getcenter_collection(csl2);
                                    ftopodminz = pca.X;
                                    ftopodminx = pca.Y;
                                }
                                ObjectId id = new ObjectId();

                                double ang = 0.0;
                                bool fisnull = false;
                                // The rotation is taken from the reference in the rotation drawing
                                // whose name equals the 2D block name, which is bname without
                                // "_3D". If none matches, ang stays 0 and the body is inserted
                                // unrotated.
                                foreach (var item2 in csl)
                                {
                                    try
                                    {
                                        if (item2 is BlockReference && (item2 as BlockReference).Name == bname.Replace("_3D", "")) { 
                                            ang = (item2 as BlockReference).Rotation;
                                            fisnull = true;
                                            break;
                                        }
                                    }
                                    catch (System.Exception ex) { System.Windows.Forms.MessageBox.Show(ex.Message + "\n" + "Name = " + (item2 as BlockReference).Name + "\n" + "BN = " + bname); }
                                }
                                try
                                {
                                     bool isNew = true;
                                    // dens holds the types already defined in this run. A later
                                    // structure of the same type gets no new definition, only a
                                    // reference to the first one's.
                                    if (dens.Count > 0)
                                    {
                                        if (dens.IndexOf(bname) != -1)
                                        {
                                            isNew = false;
                                        }
                                    }
                                    // acadnet_Blocks_AddByName_ without filer returns the existing
                                    // definition for a repeated type, so each type gets one
                                    // definition and many references.
                                    if (acadnet_Blocks_AddByName_(bname, ref id, false))
                                    {
                                        if (isNew)
                                        {
                                            dens.Add(bname);
                                            for (int iiii = 0; iiii < csl2.Count; iiii++)
                                            {
                                                // Each entity is moved by the negative centre, so
                                                // the chosen centre point lands on the block's base
                                                // point at the origin. For example, a centre of
                                                // (1500, 800) moves every entity by (-1500, -800).
                                                Vector3d pdw = new Vector3d(-ftopodminz, -ftopodminx, 0);
                                                Matrix3d mat = Matrix3d.Displacement(pdw);
                                                csl2[iiii].TransformBy(mat);
                                            }
                                            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                                            Database db = doc.Database;
                                            acadnet_add_entity_to_DataBase(doc, db, bname, csl2);
                                        }
                                        // The reference is placed at the structure's position and
                                        // given the looked-up rotation. It is only collected in t
                                        // here; every reference is added to the drawing in one
                                        // call after the loop.
                                        BlockReference bref = acadnet_Create_BlockReference(id, str.Position, 0.001);
                                        bref.Rotation = ang;
                                        t.Add(bref);
                                        countok++;
                                    }
                                    else
                                    {
                                        res2 = res2 + bname + ";  ";
                                    }
                                }
                                catch { }
                            }
                        }
                    }
                }
            }
            acad_Func.add_Ents(t);
            DateTime finishdt = DateTime.Now;
            System.Windows.Forms.MessageBox.Show("Начало расстановки: " + startdt + "\n" + "Конец расстановки: " + finishdt + "\n" + "Расставлено: " + t.Count + " из " + strs.Count);
            string upress = "нет ошибок";
            if (res2 != "")
            {
                upress = "Что-то пошло не так!!! Не были расставлены колодцы: " + "\n" + res2;
            }
        }
    }
}
