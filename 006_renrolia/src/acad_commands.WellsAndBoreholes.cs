/*
 * Implements Civil 3D commands that place manhole blocks built from DWG resource files, overlay a
 * pipe scheme at picked texts, copy borehole blocks onto label positions, mark structures with
 * radius-1 circles, and check structure names against MText labels. It also holds the selection,
 * text-parsing and database helpers these commands call. The commands read structures through
 * get_vallevos and model-space entities through psm_select or a picked sample. They collect the
 * new entities in lists and add each list to the drawing in one acad_Func.add_Ents call. get_Mtext
 * and its fragment callback share the fields OldLoc, GetMLinesUP and GetMLinesNorm, so get_Mtext
 * must reset them before each explode.
 */
using obmevel.psm_knl;
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Acad = Autodesk.AutoCAD.Geometry;
using System.IO;
using System.Windows.Forms;
using System;
using piket = obmevel.psm_knl.psm_Kernel.piket;
using static obmevel.psm_knl.psm_User.functions;

namespace renrolia
{


    internal partial class acad_commands
    {
        /// <summary>
        /// Command that builds one block per structure from two DWG files found by the structure
        /// name, inserts it at the structure position and then shows a report of counts and
        /// failures.
        /// </summary>
        [CommandMethod("PSM_CIVIL_COL")]
        public void COMM_MAKE_VALLEVO() // запуск расстановки колодцев по базе в текущем документе civil3d
        {
            List<Structure> vallevos = get_vallevos();
            // NamesRub gathers names that could not be split; NameBlockColofNotFound gathers
            // standard names of structures that could not be placed.
            string NamesRub = "", NameBlockColofNotFound = "";
            int FilesIsFinded = 0, ColInsert = 0;
            // The new block references are kept here and added to the drawing together after the
            // loop.
            List<Autodesk.AutoCAD.DatabaseServices.Entity> NesEnts = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();
            foreach (Structure col in vallevos)
            {
                // True means the name was split successfully; the catch sets it to false.
                bool isBadNameCOl = true;
                string CorrectColNameLeft = "", CorrectColNameRight = "", BlockVK = "", BlockKJ = "", BlockPROF = "";
                try
                {
                    // Example: name "k1 - 5" splits into "k1 " and " 5", which become "K1" and
                    // "5". The padding then turns "5" into "005"; parts of three or more
                    // characters stay as they are. A name without '-' throws at index [1] and
                    // lands in the catch.
                    CorrectColNameLeft = col.Name.Split('-')[0].ToUpper().Replace(" ", "");
                    CorrectColNameRight = col.Name.Split('-')[1].ToUpper().Replace(" ", "");
                    if (CorrectColNameRight.Length == 1) CorrectColNameRight = "00" + CorrectColNameRight;
                    if (CorrectColNameRight.Length == 2) CorrectColNameRight = "0" + CorrectColNameRight;
                    BlockKJ = "КЖ";
                    BlockPROF = "ПЛАН";
                    BlockVK = "ВК";
                }
                catch
                {
                    isBadNameCOl = false;
                    NamesRub += col.Name + "; ";
                }
                // Computed for every structure, but it is used only when the name split; for a bad
                // name both parts are empty.
                string StandartName = SET_STD_NANE_BOCK_COLDEC(CorrectColNameLeft, CorrectColNameRight);
                if (isBadNameCOl)// если все хорошо 1
                {
                    string[] FNAMES_VK = { CorrectColNameLeft, CorrectColNameRight, BlockVK };
                    string[] FNAMES = { CorrectColNameLeft, CorrectColNameRight, BlockKJ, BlockPROF };

                    // Both searches use the name parts as tokens, the VK file in the chambers
                    // folder and the KJ plan file in its KJ subfolder; an empty result means not
                    // found.
                    string filevk = find_file(psm_function_system._sys_GetAppPathWork(true) + @"\RESOURCES\Камеры\", FNAMES_VK, false, null);
                    string filekj = find_file(psm_function_system._sys_GetAppPathWork(true) + @"\RESOURCES\Камеры\КЖ\", FNAMES, false, null);
                    // Counts structures with at least one file found, so the total can exceed
                    // ColInsert, which needs both.
                    if (filevk != "" || filekj != "") FilesIsFinded++;
                    // чтото не нашлось
                    if (filevk == "" || filekj == "")
                    {
                        NameBlockColofNotFound += StandartName + ";  ";
                    }
                    // если все хорошо 2
                    if (filevk != "" && filekj != "")
                    {
                        List<Autodesk.AutoCAD.DatabaseServices.Entity> curv1 = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();
                        // From the VK file only objects on layer IKP_CNT are read, with filter
                        // PSM_CIR, and the first one found supplies the insertion point. The KJ
                        // file contributes objects from any layer through PSM_LIN.
                        read_db(filevk, IKP_CNT, PSM_CIR, ref curv1);

                        List<Autodesk.AutoCAD.DatabaseServices.Entity> curv2 = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();
                        read_db(filekj, "*", PSM_LIN, ref curv2);

                        if (curv2 != null && curv1 != null)
                            if (curv2.Count > 0 && curv1.Count > 0)
                            {
                                // The first entity read from the VK file is cast to Circle; its
                                // centre becomes the base point of the block.
                                double cntx = ((curv1[0] as Circle).Center.X), cnty = ((curv1[0] as Circle).Center.Y);
                                ObjectId KJ = new ObjectId();
                                if (acadnet_Blocks_AddByName_(StandartName, ref KJ, false))
                                {
                                    // Every line gets the same shift by minus the circle centre,
                                    // so that centre lands on the block origin. Example: centre
                                    // (500,300) moves a point at (510,305) to (10,5).
                                    for (int ss = 0; ss < curv2.Count; ss++)
                                    {
                                        Vector3d pntoff = new Vector3d(-cntx, -cnty, 0);
                                        Matrix3d disp = Matrix3d.Displacement(pntoff);
                                        curv2[ss].TransformBy(disp);
                                    }
                                    Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                                    Database adb = doc.Database;
                                    // The shifted geometry is written into the block definition
                                    // named StandartName in the active drawing.
                                    acadnet_add_entity_to_DataBase(doc, adb, StandartName, curv2);
                                    // The reference is placed at the Civil structure position with
                                    // scale factor 0.001 and is added to the drawing only after
                                    // the loop.
                                    BlockReference bl_col = acadnet_Create_BlockReference(KJ, col.Position, 0.001);
                                    NesEnts.Add(bl_col);
                                    ColInsert++;
                                }
                            }
                            else NameBlockColofNotFound += StandartName + ";  ";
                    }
                }
            }
            // All references collected in the loop are added in this one call.
            acad_Func.add_Ents(NesEnts, "");
            string ErorIns = "нет ошибок";
            // The error text lists the standard names of every structure that had a missing file
            // or empty geometry.
            if (NameBlockColofNotFound != "") ErorIns = "Что-то пошло не так!!! Не были расставлены колодцы: " + '\n' + NameBlockColofNotFound;
            if (NamesRub != "") System.Windows.Forms.MessageBox.Show("плохие имена колодцев: " + '\n' + NamesRub);
            System.Windows.Forms.MessageBox.Show(

                "   ОТЧЁТ от " + DateTime.Now.ToString() + '\n' +
                "1) Расставлены колодцы из файлов:  " + ColInsert.ToString() + " шт." + '\n' +
                "2) На плане Civil всего колодцев:  " + vallevos.Count.ToString() + " шт." + '\n' +
                "3) Найденных файлов с меткой *ВК*.dwg:  " + FilesIsFinded + " шт." + '\n' +
                "4) Ошибки: " + '\n' + ErorIns + '\n' +
                "Возможные причины ошибок: " + '\n' +
                "- Нет специальной окружности точки вставки колоца в файле осей;" + '\n' +
                "- В файле КЖ нет ни одной стенки колодца;" + '\n' +
                "- Не найдены нужные файлы dwg, имена  которых не удовлетворяют правилам." + '\n' +
                "Справка!!! Файлы именуются в формате: KXX - 000 - ВК [КЖ] [План]" + '\n' +
                "Команда расстановки колодцев в плане  PSM_CIVIL_COL" + '\n' +
                "Отчет сформирован программой автоматически." + '\n' +
                "ООО СтройТех, г Город, И.И. Иванов тел. +7 (000) 000-00-00" + '\n', "ТехПрограмма - ПС Профиль (версия для AutoCAD Civil)");
        }
        /// <summary>
        /// Command that repeatedly asks for a text and draws a copy of the whole pipe scheme at
        /// that text, with the matching layer highlighted.
        /// </summary>
        [CommandMethod("PSM_CIVIL_TRS")]
        public void COMM_MAKE_SHEMA()
        {
            // Nothing happens if GET_PIPES returns no data or no line list.
            DataDraw data_shema = GET_PIPES();
            if (data_shema == null) return;
            if (data_shema.list == null) return;

            // The loop only ends when get_ent reports a failed or cancelled pick.
            while (true)
            {
                bool isok;
                Autodesk.AutoCAD.DatabaseServices.Entity isnull;
                ObjectId curid = get_ent("Укажите текст", out isok, out isnull);
                if (isok == false) return;
                // A pick that is not a DBText, or a text with an empty string, is ignored and the
                // prompt repeats.
                if ((isnull as DBText) is DBText)
                {
                    string TrsNum = (isnull as DBText).TextString;
                    if (TrsNum != "")
                    {
                        Point3d pikPnt = (isnull as DBText).Position;
                        List<Autodesk.AutoCAD.DatabaseServices.Entity> curvNesTrs = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();
                        foreach (MYLINE dat in data_shema.list)
                        {
                            // The offset moves the scheme's reference point cnt onto the picked
                            // text. Example: cnt (10,20) and text at (110,220) shift every line by
                            // (100,200).
                            double
                                xs0 = dat.ln.StartPoint.X,
                                ys0 = dat.ln.StartPoint.Y,
                                xe0 = dat.ln.EndPoint.X,
                                ye0 = dat.ln.EndPoint.Y,
                                pikx = pikPnt.X - data_shema.cnt.X,
                                piky = pikPnt.Y - data_shema.cnt.Y;
                            // The clone keeps the source line's properties; only its endpoints are
                            // replaced, and Z is forced to 0.
                            Line new_ln = (Line)dat.ln.Clone();
                            new_ln.StartPoint = new Point3d(xs0 + pikx, ys0 + piky, 0);
                            new_ln.EndPoint = new Point3d(xe0 + pikx, ye0 + piky, 0);
                            // Lines whose stored sloy equals the picked text string are drawn in
                            // colour index 1 (red); all others keep their colour.
                            if (dat.sloy == TrsNum) new_ln.ColorIndex = 1;
                            curvNesTrs.Add(new_ln);

                        }
                        // Each accepted pick adds a complete new copy of the scheme.
                        acad_Func.add_Ents(curvNesTrs, "");
                    }
                }
            }
        }



        /// <summary>
        /// Returns model-space entities whose DXF name matches objTypeName case-insensitively, for
        /// example "TEXT" or "INSERT". When SLOY is not null, only entities on exactly that layer
        /// are kept (case-sensitive). Returns null only when there is no active document or
        /// database; otherwise it returns a list, which may be empty.
        /// </summary>
        public List<Autodesk.AutoCAD.DatabaseServices.Entity> psm_select(string objTypeName, string SLOY)
        {
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (doc == null) return null;
            Database db = doc.Database;
            if (db == null) return null;
            List<Autodesk.AutoCAD.DatabaseServices.Entity> sEntList = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();
            using (DocumentLock docLock = doc.LockDocument())
            using (Transaction trans = db.TransactionManager.StartTransaction())
            {
                BlockTable bt = (BlockTable)trans.GetObject(db.BlockTableId, OpenMode.ForRead);
                BlockTableRecord btr = (BlockTableRecord)trans.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                foreach (ObjectId objId in btr)
                {
                    var sEnt = trans.GetObject(objId, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Entity;
                    // Erased entities are skipped.
                    if (sEnt.IsErased) continue;
                    if (sEnt.GetRXClass().DxfName.ToUpper() == objTypeName.ToUpper())
                    {
                        if (SLOY != null)
                        {
                            if (sEnt.Layer == SLOY) sEntList.Add(sEnt);
                        }
                        else
                        {
                            sEntList.Add(sEnt);
                        }
                    }
                }
                trans.Commit();
            }
            if (sEntList != null)
                return sEntList;
            return null;

        }
        /// <summary>
        /// Finds the DBText nearest to pnt within distance dopusk, skipping texts that contain a
        /// comma. It returns the text with spaces removed and writes its position into pikX/pikY.
        /// Nums must hold only DBText, because the foreach casts each item.
        /// </summary>
        public string find_Skva(double dopusk, List<Autodesk.AutoCAD.DatabaseServices.Entity> Nums, Point3d pnt, ref double pikX, ref double pikY)
        {
            double min = double.MaxValue;
            string retName = "";
            foreach (DBText num in Nums)
            {
                if (num.TextString.IndexOf(",") == -1)
                {

                    Point3d p0 = num.Position;
                    double d = Math.Sqrt((p0.X - pnt.X) * (p0.X - pnt.X) + (p0.Y - pnt.Y) * (p0.Y - pnt.Y));
                    // Both comparisons are strict, so a text exactly at dopusk is rejected; on
                    // equal distances the earlier text wins. If nothing qualifies, "" is returned
                    // and pikX/pikY keep their incoming values.
                    if (d < dopusk)
                    {
                        if (d < min)
                        {
                            min = d;
                            retName = num.TextString.Replace(" ", "");
                            pikX = p0.X;
                            pikY = p0.Y;

                        }
                    }
                }
            }
            return retName;
        }
        /// <summary>
        /// Explodes the block reference and scans its texts for an elevation on layer
        /// "_psm_skava_ustie" and a number on layer "_psm_skva_num". Each value is the text after
        /// its key. A MY_SKV is returned as soon as both values are found; otherwise the result is
        /// null.
        /// </summary>
        public static MY_SKV acadnet_get_info(BlockReference blkref, string key_otm, string key_mun)
        {
            string retNumskv = "";
            double retSkvOtm = 0;
            DBObjectCollection blocks = new DBObjectCollection();
            blkref.Explode(blocks);
            // The keys are uppercased because each text is uppercased before the search, which
            // makes key matching case-insensitive.
            key_otm = key_otm.ToUpper();
            key_mun = key_mun.ToUpper();
            foreach (Autodesk.AutoCAD.DatabaseServices.Entity ent in blocks)
            {
                string res, part;
                if (ent as DBText is DBText)
                {
                    res = (ent as DBText).TextString;

                    if (res != null)
                    {
                        res = res.ToUpper();
                        if (res.IndexOf(key_otm) >= 0 && ent.Layer == "_psm_skava_ustie")
                        {

                            part = res;
                            try
                            {
                                // RemoveEmptyEntries with index [1] takes the piece after the key
                                // only when non-empty text comes before it. Example: key "ОТМ" and
                                // text "Z ОТМ 12.5 М" give "12.5" once spaces and both Cyrillic
                                // and Latin M are removed. If the key starts the text, the split
                                // yields one piece and the index throws into the catch.
                                part = part.Split(new string[] { key_otm }, StringSplitOptions.RemoveEmptyEntries)[1];
                                part = part.Replace(" ", "");
                                part = part.Replace("М", "");
                                part = part.Replace("M", "");
                                retSkvOtm = System.Convert.ToDouble(part);
                            }
                            catch (System.Exception ex)
                            {
                                MessageBox.Show(ex.Message);
                            }
                        }
                        if (res.IndexOf(key_mun) >= 0 && ent.Layer == "_psm_skva_num")
                        {
                            part = res;
                            try
                            {
                                // The number is whatever follows the key, trimmed, with inner
                                // spaces kept.
                                part = part.Split(new string[] { key_mun }, StringSplitOptions.RemoveEmptyEntries)[1];
                                part = part.Trim();

                                retNumskv = part;
                            }
                            catch
                            {
                            }
                        }
                        // An elevation of exactly 0 counts as not found, so such a block returns
                        // null.
                        if (retSkvOtm != 0 && retNumskv != "") return new MY_SKV(retNumskv, blkref, retSkvOtm);
                    }
                }
            }
            return null;
        }
        /// <summary>
        /// Command that copies borehole blocks onto the positions of their number texts: each TEXT
        /// on layer "_PSM_SKVA" receives a clone of every block whose name matches the text.
        /// </summary>
        [CommandMethod("PSM_CIVIL_SKVA_PLAN")]
        public void GET_SKVA_PLAN()
        {
            bool x;
            Autodesk.AutoCAD.DatabaseServices.Entity Base_Skva;
            ObjectId arPrim = get_ent("Укажите любой блок скважины", out x, out Base_Skva);
            if (!x) return;

            // The picked block only supplies the layer; every block reference on that layer is a
            // candidate.
            List<Autodesk.AutoCAD.DatabaseServices.Entity> BlockSkva = psm_select("INSERT", Base_Skva.Layer);
            List<Autodesk.AutoCAD.DatabaseServices.Entity> TextSkva = psm_select("TEXT", "_PSM_SKVA");
            if (TextSkva == null) return;
            List<Autodesk.AutoCAD.DatabaseServices.Entity> NewSkvas = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();
            // Shows the counts of candidate blocks and texts before matching.
            MessageBox.Show("skva = " + BlockSkva.Count + '\n' + "txt = " + TextSkva.Count);
            foreach (Autodesk.AutoCAD.DatabaseServices.Entity txt in TextSkva)
            {
                Point3d pos = (txt as DBText).Position;
                string nums = (txt as DBText).TextString;
                foreach (Autodesk.AutoCAD.DatabaseServices.Entity blk in BlockSkva)
                {
                    BlockReference blkSkva = blk as BlockReference;
                    // A block named "_PSM_SKVA_12" matches the text "12"; both sides are trimmed,
                    // and the comparison is case-sensitive.
                    if (blkSkva.Name.Replace("_PSM_SKVA_", "").Trim() == nums.Trim())
                    {
                        // The clone is not yet in the drawing; it is moved to the text position
                        // and added with the others at the end.
                        object nskva = blk.Clone();
                        if (nskva != null)
                        {
                            (nskva as BlockReference).Position = pos;
                            NewSkvas.Add(nskva as Autodesk.AutoCAD.DatabaseServices.Entity);
                        }
                    }
                }
            }
            acad_Func.add_Ents(NewSkvas, "");
        }
        /// <summary>
        /// Asks the user to pick one entity and returns the entities that
        /// acad_Func.get_Ents_criteriaByTypeOrColor gathers from it with flags (true, false).
        /// Returns null if the pick fails.
        /// </summary>
        public List<Autodesk.AutoCAD.DatabaseServices.Entity> comm_get_ents_ByLayer(string msg)
        {
            Autodesk.AutoCAD.DatabaseServices.Entity sel_obj = null;
            bool isOk = false;
            ObjectId startline = get_ent(msg, out isOk, out sel_obj);
            if (!isOk) return null;
            List<Autodesk.AutoCAD.DatabaseServices.Entity> TextSkva = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();
            acad_Func.get_Ents_criteriaByTypeOrColor(sel_obj, ref TextSkva, true, false);
            return TextSkva;
        }
        /// <summary>
        /// Same as comm_get_ents_ByLayer except that the flags passed are (false, true).
        /// </summary>
        public List<Autodesk.AutoCAD.DatabaseServices.Entity> comm_get_ents_ByTypeAndColor(string msg)
        {
            Autodesk.AutoCAD.DatabaseServices.Entity sel_obj = null;
            bool isOk = false;
            ObjectId startline = get_ent(msg, out isOk, out sel_obj);
            if (!isOk) return null;
            List<Autodesk.AutoCAD.DatabaseServices.Entity> TextSkva = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();
            acad_Func.get_Ents_criteriaByTypeOrColor(sel_obj, ref TextSkva, false, true);
            return TextSkva;
        }
        /// <summary>
        /// Builds mnpnt from the corners of r's extents through MakeLine, then returns the text of
        /// the first entity in nums whose extents minimum corner passes mnpnt.InRect. Returns "" if
        /// none passes. Entities in nums are read as DBText.
        /// </summary>
        public string findNum(Autodesk.AutoCAD.DatabaseServices.Entity r, List<Autodesk.AutoCAD.DatabaseServices.Entity> nums)
        {
            Extents3d bord = r.GeometricExtents;
            piket mnpnt = MakeLine(new piket(bord.MinPoint.X, bord.MinPoint.Y), new piket(bord.MaxPoint.X, bord.MaxPoint.Y));

            foreach (Autodesk.AutoCAD.DatabaseServices.Entity num in nums)
            {
                Extents3d bord_num = num.GeometricExtents;
                piket pnt_num = new piket(bord_num.MinPoint.X, bord_num.MinPoint.Y);
                if (mnpnt.InRect(pnt_num))
                {
                    string nomer = (num as DBText).TextString;
                    return nomer;
                }
            }
            return "";
        }
        /// <summary>
        /// Turns the named layer off when vis is false and on when it is true. If the name is
        /// absent, nothing changes and the transaction still commits.
        /// </summary>
        public void acadnet_Layer_SetVisible_ByName(string LName, bool vis, Database db)
        {
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                LayerTable lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForWrite);


                if (lt.Has(LName))
                {

                    DBObject tabrec = tr.GetObject(lt[LName], OpenMode.ForRead);
                    LayerTableRecord ltr = (LayerTableRecord)tr.GetObject(tabrec.Id, OpenMode.ForWrite);
                    ltr.UpgradeOpen();
                    ltr.IsOff = !vis;
                }
                tr.Commit();
            }
        }
        /// <summary>
        /// Opens a DWG into a side database with no document attached. CloseInput(true) loads it
        /// fully, so the file is not held after return. The caller owns the returned database and
        /// must dispose it. Any read error disposes the database and returns null.
        /// </summary>
        public Database OpenDB(string dwgFile)
        {
            Database db = new Database(false, true);
            try
            {

                db.ReadDwgFile(dwgFile, FileShare.Read, false, null);

                db.CloseInput(true);
                return db;
            }
            catch
            {
                db.Dispose();
                return null;
            }
        }
        /// <summary>
        /// Puts a radius-1 circle at every Civil structure, on a layer named network@structure, for
        /// example "Net@K1-005", so the structures are visible as plain AutoCAD objects.
        /// </summary>
        [CommandMethod("PSM_CIVIL_COL_TO_ACAD")] // запуск команды превращения колодцев в аутокад vallevoCiv3d
        public void COMM_CIVIL_COL_TO_ACAD()
        {
            List<Structure> all_vallevos = get_vallevos();
            if (all_vallevos == null) return;
            foreach (Structure block in all_vallevos)
            {

                Circle cnt = new Circle();
                cnt.Center = block.Position;
                cnt.Radius = 1;
                cnt.Layer = acad_Func.acadnet_Add_laeyer(block.NetworkName + '@' + block.Name);
                acad_Func.add_Ent(cnt);
            }
        }
        /// <summary>
        /// Fragment callback for get_Mtext that builds the shared lists. A stack-top fragment (the
        /// upper part of a stacked fraction) is wrapped in '^' and added to both lists. Other
        /// fragments go only to GetMLinesNorm. Any exception is ignored, and the return value is
        /// always Continue.
        /// </summary>
        public MTextFragmentCallbackStatus acadnet_primitive_GetMtextLines(MTextFragment Param, Object myData)
        {
            try
            {
                string txt_p = Param.Text;
                Point3d txt_po = Param.Location;
                Boolean ownFragm = Param.StackTop;
                bool OwnFragmBot = Param.StackBottom;
                if (ownFragm) txt_p = "^" + txt_p + "^";

                if (!ownFragm && !OwnFragmBot)
                {
                    // Only unstacked fragments update OldLoc. A fragment lower than the previous
                    // one starts a new line, so it gets a leading '\n'.
                    if (OldLoc == null) OldLoc = new piket(Param.Location.X, Param.Location.Y);
                    if (txt_po.Y < OldLoc.y) txt_p = '\n' + txt_p;

                    OldLoc = new piket(txt_po.X, txt_po.Y);
                }
                if (ownFragm)
                    GetMLinesUP.Add(txt_p);
                GetMLinesNorm.Add(txt_p);

            }
            catch
            {

            }
            return MTextFragmentCallbackStatus.Continue;
        }
        /// <summary>
        /// Explodes the MText into fragments through acadnet_primitive_GetMtextLines and joins
        /// them. UpStr and NormStr receive the shared lists themselves, so a later call clears
        /// them.
        /// </summary>
        public string get_Mtext(MText ObjMT, int Count, ref List<string> UpStr, ref List<string> NormStr)
        {
            // Clearing the lists and OldLoc first keeps fragments from an earlier MText out of the
            // result.
            GetMLinesNorm.Clear();
            GetMLinesUP.Clear();
            OldLoc = null;

            ObjMT.ExplodeFragments(new MTextFragmentCallback(acadnet_primitive_GetMtextLines));
            UpStr = GetMLinesUP;
            NormStr = GetMLinesNorm;
            string rst = "";
            if (GetMLinesNorm != null)
            {
                // Count -1 joins every fragment. Any other Count joins the first Count-1
                // fragments, but only if at least Count exist; otherwise "" is returned. Example:
                // Count 3 with 5 fragments joins fragments 0 and 1.
                if (Count == -1)
                {
                    for (int i = 0; i < GetMLinesNorm.Count; i++)
                        rst += GetMLinesNorm[i];
                }
                else
                {
                    if (GetMLinesNorm.Count >= Count)
                    {
                        for (int i = 0; i < Count - 1; i++)
                            rst += GetMLinesNorm[i];
                    }
                }
            }

            return rst;
        }

        /// <summary>
        /// Command that asks for a structure and a sample text, then shows the first label that
        /// contains the structure name, or an empty message.
        /// </summary>
        [CommandMethod("PSM_CIVIL_FIND_METKA")]
        public void COMM_CIVIL_COL_FIND_METKA()
        {
            bool isok = false;
            Autodesk.AutoCAD.DatabaseServices.Entity sel = null;
            acad_Func.get_ent("Укажите колодец", out isok, out sel);
            if (!isok) return;
            // A pick that is not a Civil structure ends the command silently.
            if (!(sel is Structure)) return;
            Structure col = (Structure)sel;
            string nap = "";
            try
            {
                // Any exception while collecting or matching texts is swallowed, leaving the
                // message empty.
                List<Autodesk.AutoCAD.DatabaseServices.Entity> txts = comm_get_ents_ByLayer("Укажите текст");
                nap = find_col_metka(col, txts);
            }
            catch { }
            System.Windows.Forms.MessageBox.Show(nap);
        }
        /// <summary>
        /// Returns the first text whose normalized uppercase content contains the normalized
        /// uppercase structure name, or "" if none does. Both sides go through NormTxt with '-' so
        /// that they compare the same way. Entries are read as MText.
        /// </summary>
        public string find_col_metka(Structure col, List<Autodesk.AutoCAD.DatabaseServices.Entity> txts)
        {
            string retstr = "";
            foreach (Autodesk.AutoCAD.DatabaseServices.Entity txt in txts)
            {
                List<string> ups = null, norms = null;
                string colnametrg = NormTxt(col.Name, '-').ToUpper();
                string r = get_Mtext(txt as MText, -1, ref ups, ref norms);
                string rnorm1 = NormTxt(r, '-').ToUpper();

                if (rnorm1.IndexOf(colnametrg) != -1) { retstr = rnorm1; break; }
            }
            return retstr;
        }
        /// <summary>
        /// Command that checks every Civil structure name against the MText labels gathered from a
        /// picked sample. Each structure with no label containing its name gets a radius-1 circle
        /// on a network@name layer.
        /// </summary>
        [CommandMethod("PSM_CIVIL_COL_AUDIT_NUMS")]
        public void COMM_CIVIL_COL_CONTROL_NAME()
        {
            List<Structure> cols = get_vallevos();
            List<Autodesk.AutoCAD.DatabaseServices.Entity> names = comm_get_ents_ByLayer("Укажите текст");
            if (cols == null || names == null) return;
            bool finded = false;
            foreach (Structure col in cols)
            {
                finded = false;
                foreach (Autodesk.AutoCAD.DatabaseServices.Entity name in names)
                {
                    if (name is MText)
                    {
                        List<string> normstrs = null, ustrs = null;
                        string r = get_Mtext(name as MText, -1, ref normstrs, ref ustrs);
                        // The match is a case-insensitive substring test on the joined fragments.
                        // A label that breaks the name across lines has '\n' inside it and so does
                        // not match.
                        if (r.ToUpper().IndexOf(col.Name.ToUpper()) != -1)
                        {
                            finded = true;
                            break;
                        }
                    }
                }

                // Only unmatched structures are marked; texts that are not MText are never
                // checked.
                if (!finded)
                {
                    Circle cnt = new Circle();
                    cnt.Center = col.Position;
                    cnt.Radius = 1;
                    cnt.Layer = acad_Func.acadnet_Add_laeyer(col.NetworkName + '@' + col.Name);
                    acad_Func.add_Ent(cnt);
                }

            }
        }



        /// <summary>
        /// Returns the first block reference whose name equals name, ignoring case and surrounding
        /// spaces, or null if there is none.
        /// </summary>
        public BlockReference findBlockSkva(String name, ref List<Autodesk.AutoCAD.DatabaseServices.Entity> blks)
        {
            foreach (Autodesk.AutoCAD.DatabaseServices.Entity r in blks)
            {
                if (r is BlockReference)
                    if ((r as BlockReference).Name.ToUpper().Trim() == name.ToUpper().Trim())
                        return r as BlockReference;

            }
            return null;
        }
        /// <summary>
        /// Writes blk into a new DWG based on a fixed template. The output path is folder + Fn
        /// joined with no separator, so folder must end with one.
        /// </summary>
        public void GenerDWGFile(string folder, string Fn, ref BlockReference blk)
        {
            string templatename = "C:\\WORK\\SKVA\\шаблон.dwg";
            // The folder is created when missing; the second check skips writing if that creation
            // did not take effect.
            if (!Directory.Exists(folder)) Directory.CreateDirectory(folder);
            if (Directory.Exists(folder))
            {
                List<Autodesk.AutoCAD.DatabaseServices.Entity> ents = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();
                ents.Add(blk);
                acad_Func.add_ents_to_file(ref ents, templatename, folder + Fn);
            }
        }
    }
}
