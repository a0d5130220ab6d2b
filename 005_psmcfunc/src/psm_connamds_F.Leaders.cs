/*
 * AutoCAD commands that link drawing objects to the project routes held in
 * obmevel.psm_knl.psm_Global.psm_Vars: they build polylines from clipboard text, mirror a
 * polyline's coordinates, find or remove duplicate multileaders, and move well numbers, station
 * labels and point descriptions between multileaders or blocks and the route segments. The
 * multileader commands all start with getMLS, which collects every multileader on the layer of one
 * picked leader. IsValidDML then turns each leader into a posML snapshot, and GET_MLEADER matches
 * it to a segment's plan point within the DopuskPlanLen tolerance. Commands that change routes
 * save only the routes they touched, through SaveLocal_Data_Segments. Most commands depend on
 * PrTrasses, ActiveTrassa and psmSettings being loaded first.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using obmevel.psm_knl.Sec_Clsses;

namespace psm_cfunc {
public partial class psm_connamds_F
{
    #region Угол между центрами двух окружностей
    /// <summary>
    /// Asks for two entities and shows a number derived from the angle MyAng returns for their
    /// centers. Both picks are cast to Circle, so each must be a circle. Cancelling either pick
    /// ends the command without a message.
    /// </summary>
    [CommandMethod("PSM_CIR_ANG")]
    public void COMM_ANG()
    {
        Entity ent1 = null;
        bool b = false;
        milevo.acad_Func.get_ent("окружность 1", out b, out ent1);
        if (b == false) return;

        Entity ent2 = null;
        milevo.acad_Func.get_ent("окружность 2", out b, out ent2);
        if (b == false) return;
        double ug = MyAng(milevo.acad_Func.Pnt3dToPnt2d(((Circle)ent1).Center), milevo.acad_Func.Pnt3dToPnt2d(((Circle)ent2).Center));
        // The value from MyAng is taken as radians, converted to degrees and then halved; for
        // example, ug = π gives 180 / 2 = 90.
        MessageBox.Show((180.0 * ug / Math.PI / 2.0).ToString());
    }
    #endregion
    #region Консольный инструмент
    [CommandMethod("PSM_CONSOLE_TOOL")]
    public void comm_console_tool()
    {

    }
    #endregion
    /// <summary>
    /// Builds a text block with one line per section type used by any project route and copies it
    /// to the clipboard.
    /// </summary>
    [CommandMethod("PSM_PSW_PROJ_TS")]
    public void comm_pasword_ts_project()
    {
        Dictionary<string, string> d = new Dictionary<string, string>();
        // cn numbers segments across all routes in order, so the second route continues from where
        // the first stopped instead of restarting at 1.
        int cn = 1;
        foreach (obmevel.psm_knl.psm_Kernel.Trassa tr in obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses)
            foreach (obmevel.psm_knl.psm_Kernel.Communic trb in tr.Trubs)
            {
                // Segments are grouped by section name, so every segment that shares a section
                // adds to one dictionary entry.
                obmevel.psm_knl.psm_uni_Sec.psm_Universal_Sec sc = trb.GetSecObj();
                if (d.Keys.Contains(sc.Name))
                {
                    // Each segment adds its "n-n" piece, e.g. "1-1, 2-2" for a section on segments 1 and 2.
                    d[sc.Name] = d[sc.Name] + ", " + cn.ToString() + "-" + cn.ToString();
                }
                else d.Add(sc.Name, cn.ToString() + "-" + cn.ToString());
                cn++;
            }
        SecUserCollection vcs = obmevel.psm_knl.psm_Global.psm_Vars.psm_lib.Secs;
        string s = "";
        foreach(KeyValuePair<string, string> cl in d)
        {
            // Only names that the section library can resolve produce output; unknown section
            // names are silently dropped.
            obmevel.psm_knl.psm_uni_Sec.psm_Universal_Sec sn = vcs.FindByName(cl.Key);
            if(sn != null)
            {
                s += sn.USER_DECRIPTION_SEC(cl.Value) + "\r\n";
            }
        }
        // The clipboard is left unchanged when no section matched, so earlier clipboard content
        // survives an empty result.
        if (s != "") System.Windows.Forms.Clipboard.SetText(s);
    }
    #region Импорт через буфер обмена координат полилинии.
    /// <summary>
    /// The four clipboard import commands differ only in column order (invert) and in whether the
    /// first column is a row number to skip (startInd 1).
    /// </summary>
    [CommandMethod("PSM_POLY_FROM_BUFFER_XY")]
    public void comm_import_XY()
        {
            acad_comm_import_polyline(false, 0);
        }
    #endregion
    #region Импорт через буфер обмена координат полилинии.
    [CommandMethod("PSM_POLY_FROM_BUFFER_YX")]
    public void comm_import_YX()
        {
            acad_comm_import_polyline(true, 0);
        }
    #endregion
    #region Импорт через буфер обмена координат полилинии
    [CommandMethod("PSM_POLY_FROM_BUFFER_XY_12345")]
    public void comm_import_XY_12345()
    {
        acad_comm_import_polyline(false, 1);
    }
    #endregion
    #region Импорт через буфер обмена координат полилинии
    [CommandMethod("PSM_POLY_FROM_BUFFER_YX_12345")]
    public void comm_import_YX_12345()
    {
        acad_comm_import_polyline(true, 1);
    }
    #endregion
    #region Изменение координат x y полилинии
    /// <summary>
    /// Adds a mirrored copy of the picked polyline and leaves the original untouched. A picked
    /// entity that is not a Polyline is ignored without a message.
    /// </summary>
    [CommandMethod("PSM_POLY_COORD_SWAP_XY")]
    public void comm_pl_swap_YX()
    {
        Entity axe_pl = null;
        bool bres = false;
        milevo.acad_Func.get_ent("Укажите полилинию", out bres, out axe_pl);
        if (bres == false) return;
        if (axe_pl is Polyline)
        {
            // Working on a clone keeps the source entity unmodified; the clone is a new object
            // that add_Ent puts into the drawing.
            Entity en = (Entity)axe_pl.Clone();
            Polyline pl = en as Polyline;
            int cnum = pl.NumberOfVertices;
            for (int i = 0; i < cnum; i++)
            {
                // For example, a vertex at (10, 20) becomes (20, 10).
                Point2d pnt = pl.GetPoint2dAt(i);
                // Swapping X and Y mirrors every vertex about the line Y = X; a mirror turns each
                // arc the other way, so its bulge changes sign.
                pl.SetPointAt(i, new Point2d(pnt.Y, pnt.X));
                pl.SetBulgeAt(i, -pl.GetBulgeAt(i));
            }
            milevo.acad_Func.add_Ent(pl);
        }
    }
    #endregion
    #region Импорт через буфер обмена координат полилинии
    /// <summary>
    /// Parses the clipboard into one or more lightweight polylines and adds each one that has at
    /// least one vertex. invert swaps the two parsed values into (Y, X) order. startInd is the
    /// index of the X column: 0 for plain "X Y" rows and 1 for rows led by a number. Any exception
    /// outside the per-row parsing shows a failure message; any polylines already added stay in the
    /// drawing.
    /// </summary>
    public void acad_comm_import_polyline(bool invert, int startInd)
    {
        try
        {
            string s = Clipboard.GetText();
            if (s.Trim() == "")
            {
                MessageBox.Show("Буфер обмена пуст :(");
                return;
            }
            // Each 's' in the clipboard text starts a new polyline.
            string[] sPolys = s.Split('s');
            foreach (string sp in sPolys)
            {
                // Lines are split on '\n' only, so a trailing '\r' from Windows text is removed
                // later by Trim.
                string[] sc = sp.Trim().Split('\n');
                Polyline Poly = new Polyline();
                int CnVertex = 0;
                foreach (string sn in sc)
                {
                   
                    // In numbered mode the header row "1 2 3 4 5" closes the current polyline (if it
                    // has vertices) and starts a new one; with startInd 0 the same row is simply
                    // parsed as coordinates.
                    if (sn.Trim() == "1 2 3 4 5" && startInd != 0)
                    {
                        // The finished polyline is added before the reference is replaced; a
                        // polyline with no vertices is dropped.
                        if (CnVertex > 0) milevo.acad_Func.add_Ent(Poly);
                        Poly = new Polyline();
                        CnVertex = 0;
                    }
                    else
                    {
                        try
                        {
                            // Tabs become spaces, so tab-separated and space-separated columns are
                            // read the same way. Columns must be separated by single characters,
                            // because two spaces leave an empty field that fails to parse.
                            string stn = sn.Replace('\t', ' ').Trim();
                            string[] vec = stn.Split(' ');
                            // With startInd 1, a two-field row passes this check but vec[2] is out
                            // of range. The inner catch then skips the row.
                            if (vec.Length < 2) continue;                            
                            double X = 0;
                            double Y = 0;
                            // For example, with startInd 1 the row "3\t100.5\t200.25" gives X =
                            // 100.5 and Y = 200.25. A row where either value fails TryParse
                            // (current culture) adds no vertex.
                            if (double.TryParse(vec[startInd], out X) &&
                                double.TryParse(vec[startInd + 1], out Y))
                            {
                                Point2d p2d = (invert == false) ? new Point2d(X, Y) : new Point2d(Y, X);
                                // CnVertex is both the insertion index and the count, so vertices
                                // are appended in clipboard order.
                                Poly.AddVertexAt(CnVertex, p2d, 0, 0, 0);
                                CnVertex++;
                            }
                        }
                        catch { }
                    }
                }
                if (CnVertex > 0) 
                    milevo.acad_Func.add_Ent(Poly);
            }
        }
        catch { MessageBox.Show("НЕ ПОЛУЧИЛОСЬ!"); }
    }
    #endregion
    #region Выбор мультивыносок на слое указанной мультивыноски
    /// <summary>
    /// Returns all multileaders on the layer of the leader the user picks. It returns null when the
    /// pick is not a multileader, and callers stop on null.
    /// </summary>
    public List<Entity> getMLS()
    {
        bool b = false;
        Entity ml = null;
        milevo.acad_Func.get_ent("Укажите мультивыноску", out b, out ml);
        // With nothing picked, acad_comm_col_num_add runs on a new instance, and the caller still
        // gets null and stops.
        if (ml == null)
        {
            psm_connamds_F t = new psm_connamds_F();
            t.acad_comm_col_num_add();
            return null;
        }
        if (!(ml is MLeader))
        {
            MessageBox.Show("Выбранный элемент не является мультивыноской");
            return null;
        }
        string targetLayer = ml.Layer;
        List<Entity> str = new List<Entity>();
        // The search covers every MULTILEADER entity on that layer, including the picked one.
        milevo.acad_Func.get_Ents_criteria_type_layer("MULTILEADER", targetLayer, ref str);
        return str;
    }
    #endregion
    #region Колодцы. Отметить дубликаты мультивыносок
    /// <summary>
    /// Colors with index 1 every multileader on the picked layer whose text equals another's. It
    /// deletes nothing, and the del flags stay false throughout.
    /// </summary>
    [CommandMethod("PSM_COL_DBL_MARKER")]
    public void COMM_DARW_COL_DBL_MARKER()
    {

        List<Entity> str = getMLS();
        if (str == null) return;
        List<ElemDel> es = new List<ElemDel>();
        foreach (Entity e in str) es.Add(new ElemDel(e));

        foreach (ElemDel del1 in es)
        {
            foreach (ElemDel del2 in es)
            {
                if (del1.del == true) continue;
                if (del2.del == true) continue;
                // Comparing OldId skips pairing a leader with itself, so a unique text never
                // colors its own leader.
                if (del1.e.ObjectId.OldId == del2.e.ObjectId.OldId) continue;
                string s1 = (del1.e as MLeader).MText.Text;
                string s2 = (del2.e as MLeader).MText.Text;

                if (s1 != s2) continue;                
                milevo.acad_Func.SetColor_ByID(del1.e.ObjectId, 1);
                milevo.acad_Func.SetColor_ByID(del1.e.ObjectId, 1);
            }
        }
    }
    #endregion
    #region Колодцы. Удалить мультивыноски с одинаковым местоположением, совпадающим номером колодца
    /// <summary>
    /// Deletes multileaders that repeat another leader's text at exactly the same first vertex,
    /// keeping one leader of each such group.
    /// </summary>
    [CommandMethod("PSM_COL_DEL_NUM")]
    public void COMM_DARW_COL_DEL_NUM()
    {

        List<Entity> str = getMLS();
        if (str == null) return;

        List<ElemDel> es = new List<ElemDel>();
        foreach (Entity e in str) es.Add(new ElemDel(e));

        int cnm1 = 0;
        foreach (ElemDel del1 in es)
        {
            foreach (ElemDel del2 in es)
            {
                if (del1.del == true) continue;
                if (del2.del == true) continue;
                if (del1.e.ObjectId.OldId == del2.e.ObjectId.OldId) continue;
                string s1 = (del1.e as MLeader).MText.Text;
                string s2 = (del2.e as MLeader).MText.Text;
                Point3d p3d1 = (del1.e as MLeader).GetVertex(0, 0);
                Point3d p3d2 = (del2.e as MLeader).GetVertex(0, 0);
                if (p3d1.X != p3d2.X) continue;
                if (p3d1.Y != p3d2.Y) continue;

                if (s1 != s2) continue;
                // cnm1 is the index of del1, so the outer leader is marked. Example: A and B
                // match; A is marked while it is the outer item, and later the inner check skips A
                // when B is outer, so B survives.
                es[cnm1].del = true;
            }
            cnm1++;
        }

        int cn1 = 0;
        foreach (ElemDel del in es)
        {
            if (del.del == true)
            {
                // Deletion happens only after all pairs are checked, so marking never changes the
                // list while it is being iterated.
                milevo.acad_Func.delete_EntById(del.e.ObjectId);
                cn1++;
            }
        }
        MessageBox.Show("Удалил совпадающие мультивыноски " + cn1.ToString() + " шт. из " + es.Count.ToString());
    }
    #endregion
    #region Позиция мультивыноски
    /// <summary>
    /// Returns the first vertex of the first leader line, trying indices 0 through 9. It returns
    /// false when none of them gives a vertex without an exception, and ret is then unchanged.
    /// </summary>
    public bool getPOSML(MLeader ml, ref Point3d ret)
    {
        int num = 0;
        while (num < 10)
        {
            try
            {
                ret = ml.GetVertex(num, 0);
                return true;
            }
            catch { }
            num++;
        }
        return false;
    }
    #endregion
    #region Сводная информация по трассам
    [CommandMethod("PSM_TRS_CONNECTS")]
    public void COMM_TRS_CONN()
    {
        psm_cfunc.FrmSummTrs f = new psm_cfunc.FrmSummTrs();
        f.Show();
    }
    #endregion
    #region Позиция и текст мультивыноски
    /// <summary>
    /// Snapshot of a multileader used for matching. It holds the position, the text and the id
    /// needed to edit the leader later without reopening the entity.
    /// </summary>
    public class posML
    {
        public Point3d p { get; set; }
        public string name { get; set; }
        public ObjectId id { get; set; }
        public posML(Point3d pn, string nm, ObjectId idn)
        {
            p = pn;
            name = nm;
            id = idn;
        }
    }
    #endregion
    #region Колодцы. Назначить номер колодца
    /// <summary>
    /// Writes well numbers from block attributes into the segments of every route that allows them.
    /// The blocks are all references that share the original name of one picked block. Each block
    /// position is offered to every eligible route, so one block can be counted once for each route
    /// that accepts it.
    /// </summary>
    [CommandMethod("PSM_TRS_COL_BLK")]
    public static void COMM_COL_BLK()
    {
        /*** ПРОВЕРКА общих условий работы функции **********/
        if (obmevel.psm_knl.psm_Global.psm_Vars.psmSettings == null)
        {
            MessageBox.Show("Ошибка 17 Настройки не определены");
            return;
        }
        string[] ssnames = null;
        try
        {
            // The setting can list several attribute names separated by ';'; an empty first name
            // counts as not configured.
            ssnames = obmevel.psm_knl.psm_Global.psm_Vars.psmSettings.AttColNumColBlk.Split(';');
        }
        catch { }
        bool isNull = false;        
        if (ssnames == null) isNull = true;
        else
        {
            if (ssnames.Length == 0) isNull = true;
            else isNull = ssnames[0].Trim() == "";
        }
        if (isNull)
        {
            MessageBox.Show("Ошибка 18 Имя атрибута (настройка № 62) не задано");
            return;
        }  
        obmevel.psm_knl.psm_Kernel.Trasses trss = (obmevel.psm_knl.psm_Kernel.Trasses)obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses;
        if (trss == null)
        {
            MessageBox.Show("Ошибка 15 Нет проектируемых трсасс или они не загружены.");
            return;
        }
        if (trss.Count == 0)
        {
            MessageBox.Show("Ошибка 15 Нет проектируемых трсасс или они не загружены.");
            return;
        }
        /*** Фильтрация трасс, для которых допустима простановка номеров колодцев ******************/
        List<obmevel.psm_knl.psm_Kernel.Trassa> trs = trss.ToList().FindAll(x => x.isCanVallevo() == true);
        if(trs.Count == 0)
        {
            MessageBox.Show("Ошибка 16 Нет проектируемых трсасс удовлетворяющих условию для назначения номеров колодцев.");
            return;
        }
        Entity entBlock = null;
        bool b1 = false;
        milevo.acad_Func.get_ent("Укажите элемент входжения блока", out b1, out entBlock);
        if (b1 == false) return;
        if (!(entBlock is BlockReference)) return;
        string sname = milevo.acad_Func.OriginalNameBlock(entBlock as BlockReference);
        List<Entity> str = new List<Entity>();
        milevo.acad_Func.get_Ents_criteria_block_ByOrigName(sname, ref str);
        // Stops without a message when no reference of that block exists.
        if (str.Count == 0) return;
        int cnt1 = 0;
        int cnt_all = 0;
        // The tolerance is squared, which suggests SetNumVallevo compares squared distances; for
        // example, 0.5 becomes 0.25.
        double dd1 = obmevel.psm_knl.psm_Global.psm_Vars.psmSettings.DopuskPlanLen;
        dd1 *= dd1;
        
        // CanSave is cleared first so that only flags raised during this run lead to a save.
        foreach (obmevel.psm_knl.psm_Kernel.Trassa tr in trs) tr.CanSave = false;
        foreach (Entity e in str)
        {
            string sval = milevo.acad_Func.GetAtrVal(e as BlockReference, ssnames);
            // Blocks whose attribute is blank are skipped, so they never reach any route.
            if (sval.Trim() == "") continue;
            foreach (obmevel.psm_knl.psm_Kernel.Trassa tr in trs)
            {
                BlockReference br = e as BlockReference;
                Point3d p3d = br.Position;
                obmevel.psm_knl.psm_Kernel.psm_point2d p2d = new obmevel.psm_knl.psm_Kernel.psm_point2d(p3d.X, p3d.Y);                

                if (tr.SetNumVallevo(p2d, sval, ref cnt_all, dd1) == true) cnt1 += 1;
            }
        }
        // When no number was set, the command ends without saving and without a report.
        if(cnt1 > 0)
        {
            int cn2 = 0;
            foreach (obmevel.psm_knl.psm_Kernel.Trassa tr in trs) if (tr.CanSave)
                {
                    cn2++;
                    tr.SaveLocal_Data_Segments(true, false, false);
                    tr.CanSave = false;
                }
            MessageBox.Show("Результат выполнения команды PSM_TRS_COL_BLK: \n\n"
                + "1) Найдены " + cnt1.ToString() + " номеров колодцев из " + cnt_all.ToString() + " возможных"
                + "\n2) Обработано " + cn2.ToString() + " проект. трасс: \n"
                + "3) Обработано " + str.Count.ToString() + " элементов (блоков) в плане.");
        }   
    }
    #endregion
    #region Колодцы. Найти номер колодца
    /// <summary>
    /// Runs the well-number search with a null route argument, unlike PSM_COL_GET_NUM_TRASSA, which
    /// passes the active route.
    /// </summary>
    [CommandMethod("PSM_COL_GET_NUM")]
    public void COMM_DARW_COL_FND_NUMCOL()
    {        
        COL_FND_NUMCOL_TRASSA(null);        
    }
    #endregion
    #region Прокладка МПХ-ВП. Найти номер колодца
    [CommandMethod("PSM_COL_GET_NUM_ML")]
    public void COMM_DARW_COL_FND_NUMCOL_ML()
    {
        COL_FND_NUMCOL_TRASSA_ML();
    }
    #endregion
    #region Трасса. Простановка описаний точек в план трассы
    [CommandMethod("PSM_PIKET_EDIT_ML")]
    public void COMM_PIKETS_EDIT_ML()
    {
        COMM_TRASSA_PIKET_ML_EDIT();
    }
    #endregion
    #region Нумерация углов поворота
    /// <summary>
    /// Appends the counter value to "УПГ" and advances the counter once. Example: n = 3 turns "УПГ"
    /// into "УПГ3", and n becomes 4. All occurrences in one name get the same number, and names
    /// without the marker leave n unchanged.
    /// </summary>
    public string ReplaceNumUgol(string name, ref int n)
    {
        if (name.IndexOf("УПГ") != -1)
        {
            name = name.Replace("УПГ", "УПГ" + n.ToString());
            n += 1; 
        }
        return name;
    }
    #endregion
    #region Трасса. Описания точек из буфера обмена
    /// <summary>
    /// Matches clipboard rows to route points by their first tab-separated field, stores the row as
    /// the point's description, numbers turning points and draws a multileader at each matched
    /// point.
    /// </summary>
    [CommandMethod("PSM_GET_PIK_BUFFER")]
    public void COMM_GET_PIK_BUFFER()
    {
        obmevel.psm_knl.psm_Kernel.Trasses trss = (obmevel.psm_knl.psm_Kernel.Trasses)obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses;
        if (trss == null)
        {
            MessageBox.Show("Ошибка 8: Проектируемые трассы не загружены в ПС Профиль");
            return;
        }
        if (trss.Count == 0)
        {
            MessageBox.Show("Ошибка 8: Проектируемые трассы не загружены в ПС Профиль");
            return;
        }
        string s = null;
        try
        {
            s = Clipboard.GetText();
        }
        catch { return; }
        // Each clipboard line is one candidate row, and its first tab field is the key compared
        // with NameHar1.
        List<string> vct = s.Split('\n').ToList();

        int cnTrs = 0;
        int cnAll = 0;

        // One counter is shared across all routes, so turning-point numbers run on from one route
        // to the next.
        int ugOlCnamric = 1;

        foreach (obmevel.psm_knl.psm_Kernel.Trassa trs in trss)
        {
            int cnTr1 = 0;
            foreach (obmevel.psm_knl.psm_Kernel.Communic trb in trs.Trubs)
            {
                string oldName = trb.AXE.NameHar1();
                // The comparison ignores case and surrounding spaces. When several rows share a
                // key, Find takes the first one.
                string ss = vct.Find(x => x.Split('\t')[0].Trim().ToUpper() == oldName.Trim().ToUpper());
                if (ss != null)
                {
                    cnTr1 += 1;
                    trb.AXE.NameHar = ss;
                    obmevel.psm_knl.psm_Kernel.piket p1 = trb.AXE.PlanSegment;
                    string s6 = obmevel.psm_knl.psm_User.functions.Trassa_Generate_PiketName(trs, p1, null, false);
                    string s7 = ReplaceNumUgol(trb.AXE.NameHar2(), ref ugOlCnamric);
                    // NameHar is first set to the whole clipboard row so that NameHar2 reads the
                    // row's description. It is then rebuilt with the numbered description.
                    trb.AXE.NameHar = trb.AXE.NameHar1() + "\t" + s7;
                    MLeader mln = null;
                    // The leader points at the plan point, with the text placed 7 units up and
                    // right of it in X and Y.
                    milevo.acad_Func.acadnet_add_MLeader(s7 + "\n" + s6, 
                        new Point3d(p1.x,p1.y,0), new Point3d(p1.x+7, p1.y+7, 0), ref mln, null, "");
                    milevo.acad_Func.add_Ent(mln);
                }
                
                // Only the last segment goes on to handle its end point, so intermediate points
                // are handled once, as starts of segments.
                if (trb.GetNextTrb(1) != null) continue;
                oldName = trb.AXE.GetBase().NameHar1();
                ss = vct.Find(x => x.Split('\t')[0].Trim().ToUpper() == oldName.Trim().ToUpper());
                if (ss == null) continue;
                cnTr1 += 1;
                trb.AXE.GetBase().NameHar = ss;
                obmevel.psm_knl.psm_Kernel.piket p2 = trb.AXE.PlanSegment.GetBase();
                string s1 = obmevel.psm_knl.psm_User.functions.Trassa_Generate_PiketName(trs, p2, null, false);
                string s8 = ReplaceNumUgol(trb.AXE.GetBase().NameHar2(), ref ugOlCnamric);
                trb.AXE.GetBase().NameHar = trb.AXE.GetBase().NameHar1() + "\t" + s8;

                MLeader mln2 = null;
                milevo.acad_Func.acadnet_add_MLeader(s8 + "\n" + s1,
                    new Point3d(p2.x, p2.y, 0), new Point3d(p2.x + 7, p2.y + 7, 0), ref mln2, null, "");
                milevo.acad_Func.add_Ent(mln2);
            }
            // A route is saved only when at least one of its points matched.
            if (cnTr1 > 0)
            {
                cnAll += cnTr1;
                cnTrs += 1;
                trs.SaveLocal_Data_Segments(false, false, false);
            }
        }
        if (cnTrs > 0) 
            MessageBox.Show("Найдены " + cnAll.ToString() + " описаний точек \nдля " + cnTrs.ToString() + " трасс");
    }
    #endregion
    #region Колодцы. Найти номер колодца у трассы
    /// <summary>
    /// Exceptions from the active-route search end in a generic initialization error message.
    /// </summary>
    [CommandMethod("PSM_COL_GET_NUM_TRASSA")]
    public void COMM_DARW_COL_FND_NUMCOL_TRS()
    {
        try
        {
            if (obmevel.psm_knl.psm_Global.psm_Vars.ActiveTrassa == null)
            {
                MessageBox.Show("Ошибка 7. Трасса не выбрана. \nЗапустите ПС Профиль и выберите с списке нужную трассу.");
                return;
            }
            COL_FND_NUMCOL_TRASSA(obmevel.psm_knl.psm_Global.psm_Vars.ActiveTrassa);
        }
        catch { MessageBox.Show("Ошибка 0. В Инициализации данных"); }
    }
    #endregion
    #region Проектирование ВТР. Корректность мультивыноски.
    /// <summary>
    /// Accepts a multileader only when it has non-empty MText and a leader vertex that getPOSML can
    /// read. It then writes a new posML into pml. Any exception counts as invalid.
    /// </summary>
    public bool IsValidDML(ref posML pml, MLeader ml)
    {
        if (ml.MText != null)        
        {
            try
            {
                Point3d p = new Point3d(0, 0, 0);
                if (ml.MText.Text.Trim() != "" && getPOSML(ml, ref p))
                {
                    pml = new posML(p, ml.MText.Text, ml.ObjectId);
                    return true;
                }
            }
            catch { }
        }
        return false;
    }
    #endregion
    #region Прокладка МПХ-ВП. Простановка высотных отметок
    /// <summary>
    /// Returns the pipe-top elevation text: point height plus half the project diameter divided by
    /// 1000. Example: H = 120.30 and diameter 530 give 120.30 + 0.265 = 120.565, formatted with
    /// "#.00" and followed by "в.тр.". asRight takes the height of the segment's end point instead
    /// of its start point.
    /// </summary>
    public string PresentationVTR(obmevel.psm_knl.psm_Kernel.Communic trb, bool asRight)
    {
        double RADIUS_OF_64 = trb.GetProjectDia(false) / 2000.0;
        double H = (asRight) ? trb.AXE.GetBase().H1.H : trb.AXE.H1.H;
        obmevel.psm_knl.psm_Kernel.descrH dH = new obmevel.psm_knl.psm_Kernel.descrH(H + RADIUS_OF_64, "в.тр.");
        return dH.FH(true, "#.00") + dH.type;
    }
    /// <summary>
    /// Rewrites the text of multileaders that sit at the active route's points with station labels,
    /// and optionally with elevations and turning-angle text. Routes with peresLock set to "Да" are
    /// skipped. Exceptions are swallowed, and the count made before one occurred is still reported.
    /// </summary>
    public void COMM_TRASSA_PIKET_ML_EDIT()
    {
        int cn = 0;
        try
        {
            // Elevations are added only when setting Oforml_Piket_otmOut is exactly "Да".
            bool bOutDown = obmevel.psm_knl.psm_Global.psm_Vars.psmSettings.Oforml_Piket_otmOut == "Да";

            List<Entity> str = getMLS();
            if (str == null) return;
            if (obmevel.psm_knl.psm_Global.psm_Vars.ActiveTrassa == null) return;
            obmevel.psm_knl.psm_Kernel.Trasses trss = new obmevel.psm_knl.psm_Kernel.Trasses();
            trss.Add(obmevel.psm_knl.psm_Global.psm_Vars.ActiveTrassa);

            // Unlike PSM_TRS_COL_BLK, this tolerance is used unsquared, as the half-width of the
            // square window GET_MLEADER checks.
            double afs = obmevel.psm_knl.psm_Global.psm_Vars.psmSettings.DopuskPlanLen;
            
            List<posML> posMLs = new List<posML>();            
            foreach (Entity e in str)
            {
                posML mn = null;
                if (IsValidDML(ref mn, e as MLeader)) posMLs.Add(mn);
            }
            foreach (obmevel.psm_knl.psm_Kernel.Trassa tr in trss)
                if (tr != null)
                {
                    // ixPos starts one past the route's starting turn number and is passed by ref,
                    // so str_Plan_Ugol can advance it along the route.
                    int ixPos = tr.Start_Num_Ugol + 1;
                    if (tr.peresLock != "Да")
                    {
                        // lenAll starts at the route's added length and grows by each segment's
                        // length, so each start label shows the distance up to that point.
                        double lenAll = tr.dobavkaLEN;
                        foreach (obmevel.psm_knl.psm_Kernel.Communic trb in tr.Trubs)
                        {
                            double ll1 = tr.LEN_T1_T2(trb,trb);
                            obmevel.psm_knl.psm_Kernel.piket p = trb.AXE.PlanSegment;
                            if (p != null)
                            {
                                posML ml1 = GET_MLEADER(p, posMLs, afs);
                                if (ml1 != null)
                                {
                                    string ss = obmevel.psm_knl.psm_User.functions.get_StandartPikNum_ByLen(
                                     tr, "", lenAll, false, 0, false);
                                    if (bOutDown) ss += "\r\n" + PresentationVTR(trb, false);
                                    string hh = trb.str_Plan_Ugol(ref ixPos);
                                    if (hh != "") ss += "\n" + hh;
                                    if (acadnet_MLeader_Edit_text(ss,ml1.id)) 
                                    {
                                        // A leader that was edited is removed from the pool, so no
                                        // other point can claim it.
                                        posMLs.Remove(ml1);
                                        cn++;
                                    }
                                }
                                // The length is added after the start label is written, so after
                                // the last segment lenAll is the full length used for the end
                                // label.
                                lenAll += ll1;
                                if (trb.GetNextTrb(1) == null)
                                {
                                    // The end point of the last segment gets a label without
                                    // turning-angle text, and its elevation comes from the end
                                    // point's height.
                                    posML ml2 = GET_MLEADER(p.GetBase(), posMLs, afs);
                                    if (ml2 != null)
                                    {
                                        string ss = obmevel.psm_knl.psm_User.functions.get_StandartPikNum_ByLen(
                                                          tr, "", lenAll, false, 0, false);
                                        if (bOutDown) ss += "\r\n" + PresentationVTR(trb, true);
                                        
                                        if (acadnet_MLeader_Edit_text(ss, ml2.id))
                                        {
                                            cn++;
                                            posMLs.Remove(ml2);
                                        }
                                    }
                                }                                
                            }
                        }
                    }
                }
        }
        catch { }
        if (cn > 0)
        {
            MessageBox.Show("Изменено " + cn.ToString() + " мультивыносок для трассы \r\n" 
                + obmevel.psm_knl.psm_Global.psm_Vars.ActiveTrassa.SolutionName);
        }
        else
        {
            MessageBox.Show("Мультивыноски не были изменены");
        }
    }
    #endregion
    #region Изменение текста мультивыноски
    /// <summary>
    /// Delegates the text change to acad_Func and passes its success result back, which callers use
    /// to decide whether to count and release the leader.
    /// </summary>
    public bool acadnet_MLeader_Edit_text(string txt, ObjectId idML)
    {
        return milevo.acad_Func.acadnet_MLeader_Edit_Text_ByID(idML, txt);
    }
    #endregion
    #region Прокладка МПХ-ВП. Найти номер колодца
    /// <summary>
    /// Offers every segment start of every project route, plus each route's final end point, to
    /// Can_Set_Num. The candidates are the valid multileaders on the picked layer, and only routes
    /// whose count grew are saved.
    /// </summary>
    public void COL_FND_NUMCOL_TRASSA_ML()
    {
        try
        {            

            List<Entity> str = getMLS();
            if (str == null) return;

            obmevel.psm_knl.psm_Kernel.Trasses trss = (obmevel.psm_knl.psm_Kernel.Trasses)obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses;
            double delta_max = obmevel.psm_knl.psm_Global.psm_Vars.psmSettings.DopuskPlanLen;
            int ctAll = 0;
            int numTrs = 0;
            int cnTrbAll = 0;
            List<obmevel.psm_knl.psm_Kernel.Trassa> TrssRW = new List<obmevel.psm_knl.psm_Kernel.Trassa>();
            List<posML> posMLs = new List<posML>();
            foreach (Entity e in str)
            {
                posML mn = null;
                if (IsValidDML(ref mn, e as MLeader)) posMLs.Add(mn);
            }
            foreach (obmevel.psm_knl.psm_Kernel.Trassa tr in trss)
            {
                if (tr != null)
                {
                    // ct0 marks the total before this route, so a rise in ctAll shows this route
                    // received at least one number.
                    int ct0 = ctAll;
                    if (tr.Trubs != null)
                    {
                        foreach (obmevel.psm_knl.psm_Kernel.Communic trb in tr.Trubs)
                        {
                            if (trb != null)
                            {
                                obmevel.psm_knl.psm_Kernel.piket p = trb.AXE.PlanSegment;
                                if (p != null)
                                {
                                    Can_Set_Num(trb, p, posMLs, delta_max, false, ref ctAll);
                                    if (trb.GetNextTrb(1) == null)
                                        Can_Set_Num(trb, p.GetBase(), posMLs, delta_max, true, ref ctAll);
                                }
                            }
                        }
                    }
                    if (ctAll > ct0)
                    {
                        // The possible count for a route is its segment count plus one, since the
                        // final end point is also a candidate.
                        cnTrbAll += tr.Trubs.Count + 1;
                        numTrs += 1;
                        TrssRW.Add(tr);
                    }
                }
            }
            foreach (obmevel.psm_knl.psm_Kernel.Trassa tr in TrssRW) tr.SaveLocal_Data_Segments(false, false, false);
            if (ctAll > 0)
            {
                MessageBox.Show("Присвоено номеров " + ctAll.ToString() + " из " + cnTrbAll.ToString() + " возможных" +
                    "\nОбработано: " + str.Count.ToString() + " мультивыносок.\nОбработано: " + numTrs.ToString() + " трасс.");
            }
            else MessageBox.Show("Номера не были присвоены. \n Возможно пр. трасс нет или они не загружены в ПС Профиль");

        }
        catch { }
    }
    #endregion
    #region Возвращает первую точку в пределах разрешенного диапозона
    /// <summary>
    /// Returns the first leader in list order whose position lies within razval of the point on
    /// both X and Y. The area is a square, not a circle. Example: with razval 0.5, a leader 0.4 off
    /// in X and 0.4 off in Y matches even though it is about 0.57 away. FindAll never returns null,
    /// so only the empty case returns null.
    /// </summary>
    public posML GET_MLEADER(obmevel.psm_knl.psm_Kernel.piket PlanPnt, List<posML> mls, double razval)
    {
        List<posML> pos = mls.FindAll(x =>
                   Math.Abs(x.p.X - PlanPnt.x) <= razval &&
                   Math.Abs(x.p.Y - PlanPnt.y) <= razval);
        if (pos != null) if (pos.Count > 0) return pos[0];
        return null;
    }
    #endregion
}
}
