/*
 * An AutoCAD extension application that runs long loops over drawing data on worker threads while
 * a shared progress window (FrmProc) reports progress. Every read or write of the drawing is sent
 * back to the window's thread through Invoke. Triangle loops match each triangle's three vertices
 * to survey points (piket) by 2D position, then write the matched IDs as extended data (XData) on
 * the triangle entity and recolour it. Another loop links pikets to vectors and height texts. The
 * current item reaches each callback through instance fields (CurrTrg, CurrPik, CurrObj, asRed,
 * modeProc). This relies on Invoke being synchronous, so each callback finishes before the loop
 * moves on.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Global;
using obmevel.psm_knl.psm_Kernel;
using psm_cfunc;
using System.Drawing.Imaging;
using System.Threading;
using System.Management;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices.Filters;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using obmevel.psm_knl.psm_User;


[assembly: ExtensionApplication(typeof(BackgroundProcess.Commands))]
namespace BackgroundProcess
{
    public class Commands : IExtensionApplication
    {
        /// <summary>
        /// Chooses between the ordinary and red variants. FinishedProcessing and
        /// acadnet_Treang_SetXdata read it to pick the XData application name and colour index 1 or
        /// 6. The two ProcessBackground entry points set it before their thread starts.
        /// </summary>
        bool asRed = false;
        /// <summary>
        /// Static, so every instance shares one progress window. Worker loops call Invoke on it,
        /// which needs a window handle to exist.
        /// </summary>
        static FrmProc MyFrm;
        #region Для обработки фонового процесса
        /// <summary>
        /// Runs when AutoCAD loads the assembly. CreateControl forces the form's handle to be
        /// created, so Invoke from a worker thread works even before the form is first shown.
        /// </summary>
        public void Initialize()
        {

            MyFrm = new FrmProc();
            MyFrm.CreateControl();
            psm_connamds_F.app_init();
        }
        public void Terminate()
        {
        }
        /// <summary>
        /// Starts triangle matching for psm_Vars.Treangles against psm_Vars.mggtPiketsAll. Any
        /// exception while starting is swallowed.
        /// </summary>
        public void ProcessBackground()
        {
            
            try
            {
                 asRed = false;
                if (MyFrm == null) MyFrm = new FrmProc();
                System.Threading.Thread Thread1 = new System.Threading.Thread(new System.Threading.ThreadStart(BackgroundProcessTRG));

                MyFrm.ProgBar.Value = 0;
                MyFrm.Show();

                // The thread starts only after the form is shown. By then its handle exists for
                // the worker's first Invoke.
                Thread1.Start();
            }
            catch
            { }
        }
        /// <summary>
        /// Red variant: sets asRed to true, so matched triangles get the red XData name and colour
        /// index 1, and runs over RedTreangles and RedPiketsAll.
        /// </summary>
        public void ProcessBackground_RED()
        {

            try
            {
                asRed = true;
                if (MyFrm == null) MyFrm = new FrmProc();
                System.Threading.Thread Thread1 = new System.Threading.Thread(new System.Threading.ThreadStart(BackgroundProcessTRG_RED));

                MyFrm.ProgBar.Value = 0;
                MyFrm.Show();

                Thread1.Start();
            }
            catch
            { }
        }
        /// <summary>
        /// Captured on the calling thread by Process_Face_SetColors, then used by the worker loop
        /// and by Set_Color_obj.
        /// </summary>
        Document Adoc;
        Database ActiveDB;
        /// <summary>
        /// Passed unchanged to functions.MyMethod for every object in the selection.
        /// </summary>
        int  modeProc = 0;
        /// <summary>
        /// Hands the current entity to Set_Color_obj, whose delegate takes no arguments.
        /// Set_Color_obj replaces it with the reopened object.
        /// </summary>
        private object CurrObj;
        /// <summary>
        /// Captures the active document and database, then stores the mode. Unlike
        /// ProcessBackground, it always creates a fresh FrmProc, which replaces the shared static
        /// one. It returns without starting the thread if no database is available.
        /// </summary>
        public void Process_Face_SetColors(int mode)
        {
            
                Adoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            
                ActiveDB = this.getDB();
                if (ActiveDB == null) return;
            modeProc = mode;
                System.Threading.Thread Thread1 = new System.Threading.Thread(new System.Threading.ThreadStart(process_SetColors));
                MyFrm = new FrmProc();
                MyFrm.ProgBar.Value = 0;
                MyFrm.Show();

            Thread1.Start();
        }
        #endregion
        /// <summary>
        /// Returns null instead of throwing when Adoc is null or its database cannot be read.
        /// Process_Face_SetColors uses that null to stop early.
        /// </summary>
        public Database getDB()
        {

            try
            {
                return Adoc.Database;
            }
            catch { return null; }
        }
        /// <summary>
        /// Returns the entity opened read-only in a transaction that is already committed, so the
        /// entity comes back closed and Set_Color_obj opens it again. Any failure shows a message
        /// box and returns null.
        /// </summary>
        public Entity getObjByID(ObjectId id, Database db, Autodesk.AutoCAD.ApplicationServices.Document doc)
        {
            Entity ent = null;
            try
            {

                // The document must be locked because this is called through the progress window's
                // Invoke, outside command context.
                using (doc.LockDocument())
                {

                    Transaction trans = db.TransactionManager.StartTransaction();  // создаем объект Transaction
                    //работаем со сторонними объектами. Заменяя open на GetObject.
                    using (trans)
                    {
                        ent = (Entity)trans.GetObject(id, OpenMode.ForRead);
                        trans.Commit();
                    }
                }
            }
            catch (System.Exception E)
            {
                MessageBox.Show(E.Message);
            }
            return ent;

        }
        #region точка входа фонового процесса
        /// <summary>
        /// Worker-thread loop over the ids of psm_Vars.SelectionFace, which is cast to
        /// SelectionSet. Each entity is fetched and then processed on the form's thread.
        /// psm_Vars.WiteProces stays true from before the first id until the loop ends.
        /// </summary>
        public void process_SetColors()
        {
            if (psm_Vars.SelectionFace == null) return;
        
            //получаем отобранные
              ObjectId[] selarr = (psm_Vars.SelectionFace as SelectionSet).GetObjectIds();
            // растет прогресс в основном потоке 
            MyFrm.Invoke(new Action(() => MyFrm.ProgBar.Maximum = selarr.Count()));
            int cnt = 0;
            psm_Vars.WiteProces = true;
            foreach (ObjectId id in selarr)
            {
                // Invoke returns the delegate's result as object, hence the cast. getObjByID shows
                // a message box and returns null on failure, and such ids are skipped.
                Entity ent = (Entity)MyFrm.Invoke(new Func<Entity>(() => getObjByID(id, this.ActiveDB, this.Adoc)));
                if (ent != null)
                {
                    // The label updates only when cnt is a multiple of 100. Because Invoke waits,
                    // the lambda sees the current cnt: on the 101st id cnt is 100, so the label
                    // shows 100 objects done.
                    if ((cnt % 100) == 0) MyFrm.Invoke(new Action(() =>
                    {
                        MyFrm.label1.Text = "Обработано " + cnt.ToString() + " объектов"; ;
                        MyFrm.ProgBar.Value = cnt;
                    }));
                    
                    CurrObj = ent;
                    
                // On the worker thread InvokeRequired is true. The direct call covers the case
                // where this method runs on the form's own thread.
                if (MyFrm.InvokeRequired)
                {
                    MyFrm.Invoke(new SetColorDelegate(Set_Color_obj));
                }
                else
                {
                    Set_Color_obj();
                }
            }
                // cnt grows for every id, including ones whose entity came back null. Progress
                // therefore counts ids, not processed entities.
                cnt++;
            }
            psm_Vars.WiteProces = false;
        }

    /// <summary>
    /// Locks the document and reopens CurrObj by its ObjectId inside a new transaction. It then
    /// passes the field by ref to functions.MyMethod with modeProc, so that method may replace
    /// CurrObj before the commit.
    /// </summary>
    private void Set_Color_obj()
        {
            // The entity of getObjByID is closed, so it is opened again for the recolouring.
            using (Adoc.LockDocument())
            using (Transaction trans = ActiveDB.TransactionManager.StartTransaction())
            {
                CurrObj = trans.GetObject(((Entity)CurrObj).ObjectId, OpenMode.ForRead);
                functions.MyMethod(ref CurrObj, modeProc);
                trans.Commit();
            }
        }

        /// <summary>
        /// Matches Set_Color_obj's signature so it can be passed to Control.Invoke.
        /// </summary>
        private delegate void SetColorDelegate();

        #endregion

        #region 14.03.24 установка привязок =================================
        /// <summary>
        /// Command PSM_PIKET_REMONT. It uses the static MyFrm without a null check, so it depends
        /// on Initialize having created it.
        /// </summary>
        [CommandMethod("PSM_PIKET_REMONT", CommandFlags.UsePickSet | CommandFlags.Modal)]
        public void Process_piket_remont()
        {
            System.Threading.Thread Thread1 = new System.Threading.Thread(new System.Threading.ThreadStart(Piket_Remont_process));
            MyFrm.ProgBar.Value = 0;
            MyFrm.Show();
            Thread1.Start();
        }
        /// <summary>
        /// For each piket, it finds vectors in Source_Piket_Vectors at the same 2D point. For each
        /// such vector, it finds height texts in Source_PiketHVal_Black at the vector's base point.
        /// The vector and text IDs are stored on the piket, and Set_ref_piket writes them as XData.
        /// </summary>
        private void Piket_Remont_process()
        {
            int cnt = 0;
            MyFrm.Invoke(new Action(() => MyFrm.ProgBar.Maximum = psm_Vars.mggtPiketsAll.Count()));
            foreach (piket pik_h in psm_Vars.mggtPiketsAll)
            {
                // CurrPik is set before the Ext check, so it can point at a piket that is never
                // processed when the loop stops.
                CurrPik = pik_h;
                if (MyFrm.Ext)
                {
                    break;
                }
                if ((cnt % 100) == 0) MyFrm.Invoke(new Action(() =>
                {
                    MyFrm.label1.Text = "Обработано " + cnt.ToString() + " отметок"; ;
                    MyFrm.ProgBar.Value = cnt;
                }));
                // Where is lazy and never returns null, so the block below runs for each piket
                // visited. Set_ref_piket writes XData even when no vector matched, keeping
                // whatever ID values the piket already holds.
                var pl = psm_Vars.Source_Piket_Vectors.Cast<piket>().Where(Ln => pik_h.PntEqual2D(Ln, 3, 0));

                if (pl != null)
                {
                    foreach (piket pl_h in pl)
                    {
                        var pt = psm_Vars.Source_PiketHVal_Black.Cast<piket>().Where(txt => pl_h.GetBase().PntEqual2D(txt, 1, 0));
                        if (pt != null)
                        {
                            foreach (piket txt_h in pt)
                            {
                                // MasterH 0 fills the first vector and text slots and MasterH 1
                                // fills the second. Other values are ignored, and a later match
                                // overwrites an earlier one in the same slot.
                                if (pl_h.MasterH == 0)
                                {

                                    CurrPik.ID_vector1 = pl_h.ID;
                                    CurrPik.IDtext1 = txt_h.ID;
                                }
                                if (pl_h.MasterH == 1)
                                {
                                    CurrPik.ID_vector2 = pl_h.ID;
                                    CurrPik.IDtext2 = txt_h.ID;
                                }
                            }
                        }

                    }
                    if (MyFrm.InvokeRequired)
                    {
                        MyFrm.Invoke(new SetrefpiketDelegate(Set_ref_piket));
                    }
                    else
                    {
                        Set_ref_piket();
                    }
                }
                cnt++;
            }
            // Ext is cleared so the next run does not stop on its first item.
            MyFrm.Ext = false;

            // Hides the progress window and shows the main form again if one is registered, both
            // on the form's thread.
            MyFrm.Invoke(new Action(MyFrm.Hide));
            if (psm_acad_Global.Fmain_ != null)
            {

                MyFrm.Invoke(new Action(() => ((Control)psm_acad_Global.Fmain_).Visible = true));
            }
        }
        private delegate void SetrefpiketDelegate();
        private piket CurrPik = null;
        /// <summary>
        /// Takes the document that is active when the callback runs, then writes CurrPik's XData.
        /// </summary>
        private void Set_ref_piket()
        {
            var doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            acadnet_Piket_SetXdata(ref CurrPik, ref doc);

        }

        /// <summary>
        /// Record layout: a 1001 application name, two 1040 reals for the H1 and H2 heights, then
        /// four 1000 strings (vector IDs 1 and 2, text IDs 1 and 2). A missing height is written as
        /// -1. For example, H1.H of 152.3 with H2 null gives 152.3 and -1. The target entity is
        /// found by the hex handle in p.ID.
        /// </summary>
        public void acadnet_Piket_SetXdata(ref piket p, ref Document doc)
        {
            double v0 = -1;
            double v1 = -1;
            if (p.H1 != null) v0 = p.H1.H;
            if (p.H2 != null) v1 = p.H2.H;
            int[] dataType = { 1001, 1040, 1040, 1000, 1000, 1000, 1000 };
            object[] data = { "ОТМЕТКА v 3.0", v0, v1, p.ID_vector1, p.ID_vector2, p.IDtext1, p.IDtext2 };
            acadnet_primitive_write_Xdata(p.ID, dataType, data, ref doc);

        }
        /// <summary>
        /// Same layout as acadnet_Piket_SetXdata, under a different application name.
        /// </summary>
        public void acadnet_RedPiket_SetXdata(ref piket p, ref Document doc)
        {
            double v0 = -1;
            double v1 = -1;
            if (p.H1 != null) v0 = p.H1.H;
            if (p.H2 != null) v1 = p.H2.H;
            int[] dataType = { 1001, 1040, 1040, 1000, 1000, 1000, 1000 };
            object[] data = { "ОТМ.ПЛ v3.0", v0, v1, p.ID_vector1, p.ID_vector2, p.IDtext1, p.IDtext2 };
            acadnet_primitive_write_Xdata(p.ID, dataType, data, ref doc);

        }
        #endregion


        #region Привязка треугольников к объектам
        /// <summary>
        /// The triangle that FinishedProcessing and acadnet_Treang_SetXdata work on, set at the top
        /// of each loop pass.
        /// </summary>
        piket CurrTrg = null;

        /// <summary>
        /// For each triangle, candidate pikets inside its enlarged rectangle are compared with its
        /// three vertices. When three matches are counted, FinishedProcessing writes XData and
        /// recolours the triangle. Triangles with fewer than three candidates are skipped.
        /// </summary>
        private void BackgroundProcessTRG()
        {
            int cnt = 0;
            int countTreanglesSet = 0;
            // Treangles is enumerated through Cast<piket>, so Count walks the whole collection
            // once to size the progress bar.
            int maxCount = psm_Vars.Treangles.Cast<piket>().Count();
            MyFrm.Invoke(new Action(() => MyFrm.ProgBar.Maximum = maxCount));
            foreach (piket trg in psm_Vars.Treangles)
            {
                if (MyFrm.Ext)
                {
                    break;
                }
                CurrTrg = trg;

                if ((cnt % 100) == 0) MyFrm.Invoke(new Action(() =>
                {
                    MyFrm.label1.Text = "Обработано " + cnt.ToString() + " треугольников"; ;
                    MyFrm.ProgBar.Value = cnt;
                }));

                // The triangle object is its own first vertex. GetBase gives the second and
                // GetBase of that gives the third, in the same order that acadnet_Treang_SetXdata
                // writes them.
                piket[] trgPiket = { trg, trg.GetBase(), trg.GetBase().GetBase() };
                var count = 0;
                var acR = trg.ClientRect(1.01);
                var pntPikets = psm_Vars.mggtPiketsAll.Cast<piket>().Where(pik => acR.InRect(pik));
                if (pntPikets != null)
                {
                    // The filter is lazy, so Count and the foreach below each scan mggtPiketsAll
                    // again.
                    if (pntPikets.Count() >= 3)
                    {
                        foreach (piket pik in pntPikets)
                        {
                            foreach (piket p in trgPiket)
                                if (pik.PntEqual2D(p, 3, 0))
                                {
                                    // This overwrites the vertex's ID with the matched piket's ID,
                                    // and these are the IDs that go into the triangle's XData.
                                    // Each candidate matches at most one vertex because of the
                                    // break.
                                    p.ID = pik.ID;
                                    count++;
                                    break;
                                }
                            // count is checked after each candidate. Once it reaches 3 the
                            // triangle is finished and the remaining candidates are not examined.
                            if (count == 3)
                            {
                                if (MyFrm.InvokeRequired)
                                {
                                    MyFrm.Invoke(new FinishedProcessingDelegate(FinishedProcessing));
                                }
                                else
                                {
                                    FinishedProcessing();
                                }
                                countTreanglesSet++;
                                break;
                            }
                        }
                    }
                }
                cnt++;
            }
            // Ext is reset, and the windows are restored the same way as in Piket_Remont_process.
            MyFrm.Ext = false;

            MyFrm.Invoke(new Action(MyFrm.Hide));
            if (psm_acad_Global.Fmain_ != null)
            {
                MyFrm.Invoke(new Action(() => ((Control)psm_acad_Global.Fmain_).Visible = true));
            }
        }

        /// <summary>
        /// Same matching as BackgroundProcessTRG, over RedTreangles and RedPiketsAll.
        /// ProcessBackground_RED has set asRed, so the red name and colour are used.
        /// </summary>
        private void BackgroundProcessTRG_RED()
        {
            int cnt = 0;
            int countTreanglesSet = 0;
            int maxCount = psm_Vars.RedTreangles.Count();
            MyFrm.Invoke(new Action(() => MyFrm.ProgBar.Maximum = maxCount));
            foreach (piket trg in psm_Vars.RedTreangles)
            {
                if (MyFrm.Ext)
                {
                    break;
                }
                CurrTrg = trg;

                if ((cnt % 100) == 0) MyFrm.Invoke(new Action(() =>
                {
                    MyFrm.label1.Text = "Обработано " + cnt.ToString() + " треугольников"; ;
                    MyFrm.ProgBar.Value = cnt;
                }));

                piket[] trgPiket = { trg, trg.GetBase(), trg.GetBase().GetBase() };
                var count = 0;
                var acR = trg.ClientRect(1.01);
                var pntPikets = psm_Vars.RedPiketsAll.Cast<piket>().Where(pik => acR.InRect(pik));
                if (pntPikets != null)
                {
                    if (pntPikets.Count() >= 3)
                    {
                        foreach (piket pik in pntPikets)
                        {
                            foreach (piket p in trgPiket)
                                if (pik.PntEqual2D(p, 3, 0))
                                {
                                    p.ID = pik.ID;
                                    count++;
                                    break;
                                }
                            if (count == 3)
                            {
                                if (MyFrm.InvokeRequired)
                                {
                                    MyFrm.Invoke(new FinishedProcessingDelegate(FinishedProcessing));
                                }
                                else
                                {
                                    FinishedProcessing();
                                }
                                countTreanglesSet++;
                                break;
                            }
                        }
                    }
                }
                cnt++;
            }
            MyFrm.Ext = false;

            MyFrm.Invoke(new Action(MyFrm.Hide));
            if (psm_acad_Global.Fmain_ != null)
            {
                MyFrm.Invoke(new Action(() => ((Control)psm_acad_Global.Fmain_).Visible = true));
            }
        }
        private delegate void FinishedProcessingDelegate();
        
        /// <summary>
        /// Writes CurrTrg's XData, then opens the triangle entity by its hex handle ID_trg in a
        /// separate transaction. It sets AutoCAD colour index 1 (red) when asRed is true, otherwise
        /// 6 (magenta). Exceptions here are not caught and come back out of the worker's Invoke
        /// call.
        /// </summary>
        private void FinishedProcessing()
        {
            var doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            acadnet_Treang_SetXdata(ref CurrTrg, asRed, ref doc);
            
            Database db = doc.Database;
            using (doc.LockDocument())
            {

                using (Transaction trans = doc.Database.TransactionManager.StartTransaction())
                {
                    // Открываем для записи
                    BlockTable bt = (BlockTable)trans.GetObject(doc.Database.BlockTableId, OpenMode.ForRead);
                    BlockTableRecord mSpc = (BlockTableRecord)trans.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);

                    // Parses the handle as hexadecimal, for example "1F" becomes 31. A string that
                    // is not hex throws FormatException.
                    long longValue = Convert.ToInt64(CurrTrg.ID_trg, 16);
                    var handle = new Handle(longValue);
                    var adobj = db.GetObjectId(false, handle, 0);
                    // The last argument forces opening on locked layers, so colouring also works
                    // there. acadnet_primitive_write_Xdata opens without that flag.
                    DBObject obj = trans.GetObject(adobj, OpenMode.ForWrite, false, true);
                    Entity ent = (Entity)obj;
                    if (ent != null)
                    {
                        // The object was already opened ForWrite, so this upgrade only acts if it
                        // somehow is not write-enabled.
                        if (!obj.IsWriteEnabled) obj.UpgradeOpen();
                        if (asRed )
                            ent.ColorIndex = 1;
                        else
                        ent.ColorIndex = 6;
                    }
                    trans.Commit();
                }

            }
        }


        #endregion

        #region Запись данных о треугольнике

        /// <summary>
        /// Layout: the application name, then three pairs of 1000 string ID and 1070 MasterH for
        /// the triangle, its base and its base's base, then ManualAdd as 1 or 0 via
        /// Convert.ToInt16.
        /// </summary>
        public void acadnet_Treang_SetXdata(ref piket trg, bool flRed, ref Document doc)
        {
            int[] dataType = {  1001,
                     1000,
                     1070,
                     1000,
                     1070,
                     1000,
                     1070,
                    1070
            };
            object[] data = {flRed? "ЭЛ.ПОВ.ПЛ.":"ЭЛ.ПОВ.", //V3.0
                                           trg.ID,
                                           trg.MasterH,
                                           trg.@base.ID,
                                           trg.@base.MasterH,
                                           trg.@base.@base.ID,
                                           trg.@base.@base.MasterH,
                                           Convert.ToInt16(trg.ManualAdd)
                                           };
            acadnet_primitive_write_Xdata(trg.ID_trg, dataType, data, ref doc);
        }
        /// <summary>
        /// dataType and data are parallel arrays. The loop is driven by data.Length, so dataType
        /// needs at least that many entries. data[0] must be the application name string. Any
        /// exception in the try block is swallowed and the transaction still commits, so a bad
        /// handle or an entity on a locked layer just leaves its XData unchanged.
        /// </summary>
        public void acadnet_primitive_write_Xdata(string H, int[] dataType, object[] data,ref Document doc)
        {
            //описание здесь http://adn.autodesk.com/thread/11609/
            //не забывай первый элемент ResultBuffer - это тип 1001 и имя своей группы 
            Database db = doc.Database;
            using (doc.LockDocument())
            {

                using (Transaction trans = db.TransactionManager.StartTransaction())
                {
                    try
                    {
                        long longValue = Convert.ToInt64(H, 16);
                        var handle = new Handle(longValue);
                        var adobj = db.GetObjectId(false, handle, 0);
                        DBObject obj = trans.GetObject(adobj, OpenMode.ForWrite, false, false);
                        ResultBuffer dxfRb = new ResultBuffer();
                        for (int i = 0; i <= data.Length - 1; i++)
                        {
                            dxfRb.Add(new TypedValue(dataType[i], data[i]));
                        }
                        string name = (string)data[0];
                        // The name is registered in the RegApp table before the XData is assigned,
                        // because AutoCAD rejects XData whose 1001 name is not registered.
                        acadnet_Table_AddRegAppRec(name, ref doc);
                        if (!obj.IsWriteEnabled) obj.UpgradeOpen();
                        obj.XData = dxfRb;
                    }
                    catch { }
                    trans.Commit();
                }
            }

        }

        /// <summary>
        /// Adds the name to the RegApp table only if it is missing, so repeated calls with the same
        /// name change nothing. The transaction commits in both cases.
        /// </summary>
        public void acadnet_Table_AddRegAppRec(string name, ref Document doc)
        {
            Database db = doc.Database;
            using (doc.LockDocument())
            {
                Transaction trans = db.TransactionManager.StartTransaction();
                using (trans)
                {
                    RegAppTable oRegTable = (RegAppTable)trans.GetObject(db.RegAppTableId, OpenMode.ForRead, false);
                    if (!oRegTable.Has(name))//используется для добавления имени записи в RegApps таблицу
                    {                        //RegApps  
                        oRegTable.UpgradeOpen();
                        RegAppTableRecord oRegRec = new RegAppTableRecord();
                        oRegRec.Name = name;//Устанавливает имя записи
                        oRegTable.Add(oRegRec);//используется для добавления имени записи в RegApps таблицу
                        trans.AddNewlyCreatedDBObject(oRegRec, true);//используется для добавления нового объекта в текущую транзакцию. 
                    }
                    trans.Commit();
                }
            }
        }

        #endregion
    }
}
