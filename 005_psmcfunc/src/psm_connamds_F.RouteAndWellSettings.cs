/*
 * Registers AutoCAD commands that work on the shared route collection psm_Vars.PrTrasses and on
 * objects the user picks in the drawing. Route commands loop over the selected routes, change
 * settings, pipe material or well types, and save each route through its SaveLocal methods. Other
 * commands export pipe axes to text files or copy tray material totals to the clipboard. The
 * earthwork grid command rotates the work boundary so the user's direction points up, cuts square
 * cells against the boundary and an optional slope contour, and hands the cells to Cartogramma for
 * drawing. The trusted-path commands read AutoCAD's TRUSTEDPATHS variable and extend it with two
 * folders under the application work path.
 */
using Autodesk;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using cartogramma_Earth_AutoCAD;
using midavan;
using obmevel;
using obmevel.psm_knl;
using obmevel.psm_knl.psm_Global;
using obmevel.psm_knl.psm_Kernel;
using milevo;
using psm_cfunc;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;


using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Exception = System.Exception;
using Polyline = Autodesk.AutoCAD.DatabaseServices.Polyline;
using Region = Autodesk.AutoCAD.DatabaseServices.Region;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;
  

 

namespace psm_cfunc {
public partial class psm_connamds_F
{
    // тестовая команда для вызова проверки пересечения прямоугольников
    [Autodesk.AutoCAD.Runtime.CommandMethod("PSM_TEST_RECT_INTERSECT")]
    public void COMM_TEST_INSERTSECT_RTECT()
    {
        // Количество прямоугольников
        int N = 1000;
        // Массив для прямоугольников
        List<RectangleF> rnds = new List<RectangleF>();

        
        // Test command that builds 1000 random rectangles and draws them all, with the one at
        // indexPokazR in thick green, then redraws in red every rectangle that overlaps it.
        Random rnd = new Random();
        // Левый нужний угол области построения
        int X0 = -1000;
        int Y0 = -1000;
        // Размер области построения
        int Sx = 20000;
        int Sy = 20000;
        // Диапазон рандомных размеров прямоугольников
        int Sp = 400;
        // минимальный размер прямоугольнка
        int dsr = 50;

        // Делаем прямоугольники
        for (int i = 0; i < N; i++)
        {
            // Next(Sx) returns 0 to Sx-1, so corners fall between -1000 and 18999 on both X and Y.
            float p_x = X0 + rnd.Next(Sx);
            float p_y = Y0 + rnd.Next(Sy);
            // Each side is dsr + Next(350), so widths and heights run from 50 to 399 units.
            RectangleF rct = new RectangleF(p_x, p_y, dsr + rnd.Next(Sp - dsr), dsr + rnd.Next(Sp - dsr));

            rnds.Add(rct);
        }

        // индекс прямоугольника который надо нарисовать
        int indexPokazR = 80;


        // Прямоугольник для которого ищем пересечение - выбираем индекс , который укажет какой прямоугольник надо закрасить и какой будет искать
        RectangleF ActiveRect = rnds[indexPokazR];

        // вызываем метод для определения пересечений прямоугольников
        List<RectangleF> InserSrc = rnds.FindAll(x => x.IntersectsWith(ActiveRect));


        // Вывлдим результаты в графику
        List<Entity> ents = new List<Entity>();
        int index2 = 0;
        foreach (RectangleF rct in rnds)
        {
            // Each vertex is inserted at index 0, so the stored order is the reverse of the
            // written order; the closed outline is the same rectangle either way.
            Polyline plRes = new Polyline();
            plRes.AddVertexAt(0, new Point2d(rct.X, rct.Y), 0, 0, 0);
            plRes.AddVertexAt(0, new Point2d(rct.X + rct.Width, rct.Y), 0, 0, 0);
            // The outline runs from Y to Y + Height, as RectangleF.IntersectsWith takes it.
            plRes.AddVertexAt(0, new Point2d(rct.X + rct.Width, rct.Y + rct.Height), 0, 0, 0);
            plRes.AddVertexAt(0, new Point2d(rct.X, rct.Y + rct.Height), 0, 0, 0);
            plRes.Closed = true;
            // Only the chosen rectangle gets colour 3 and weight 0.40 mm; the others keep default
            // properties.
            if (indexPokazR == index2)
            {
                plRes.LineWeight = LineWeight.LineWeight040;
                plRes.ColorIndex = 3;
            }
            ents.Add(plRes);
            index2++;
        }

        // The list is cleared after the entities are added so that it can be reused for the red
        // overlap outlines.
        acad_Func.add_Ents(ents);
        ents.Clear();



        // удаляем прямоугольник из пересечений
        try
        {


            // FindAll also returns the chosen rectangle, because a rectangle with positive size
            // intersects itself. Removing it keeps the green outline from being covered by a red
            // one. rnds[80] is the same element as ActiveRect only while indexPokazR is 80. Remove
            // compares by RectangleF value and drops the first match.
            InserSrc.Remove(rnds[80]);
        }
        catch
        {

        }


        // выводи пересечения в графику
        foreach (RectangleF rct in InserSrc)
        {
            Polyline plRes = new Polyline();
            plRes.AddVertexAt(0, new Point2d(rct.X, rct.Y), 0, 0, 0);
            plRes.AddVertexAt(0, new Point2d(rct.X + rct.Width, rct.Y), 0, 0, 0);
            plRes.AddVertexAt(0, new Point2d(rct.X + rct.Width, rct.Y + rct.Height), 0, 0, 0);
            plRes.AddVertexAt(0, new Point2d(rct.X, rct.Y + rct.Height), 0, 0, 0);
            plRes.Closed = true;
            plRes.ColorIndex = 1;
            plRes.LineWeight = LineWeight.LineWeight040;
            ents.Add(plRes);
        }

        acad_Func.add_Ents(ents);

    }
    /// <summary>
    /// Command wrapper around comcarta that shows any exception thrown during the grid build in a
    /// message box.
    /// </summary>
    [Autodesk.AutoCAD.Runtime.CommandMethod("PSM_PZM")]
    public void PSM_CARTOGRAMMA()
    {
        try
        {
            comcarta();
        }
        catch (Exception ex)
        {
            MessageBox.Show("Ошибка 193 " + ex.Message);
        }
    }
    [CommandMethod("PSM_TK_DIA")]
    public void PSM_TK_DIA()
    {
        // Replaces the shared StaticBase.mt with a new mgdTabs, then, if Tabs is not null, lists
        // the header data of each table it holds in the dialog.
        StaticBase.mt = new mgdTabs();
        FrmTabConstr fr = new FrmTabConstr();

        if (StaticBase.mt.Tabs != null)
        {
            foreach (var tb in StaticBase.mt.Tabs)
            {
                fr.L_tabs.Items.Add(tb.root.Hdata.Data());
            }
        }
        fr.ShowDialog();
    }

     

#region Наружная канализация

    // получить макчисло присоединений на трассах водоснабжения

    public int Max_Connects_Col(List<DataColdec> cols)
    {
        // For each well, GetDiaConnAll fills a new list of connections found within intrel. The
        // result is the largest list size, or 0 for an empty input.
        int intrel = 3;
        // Искать в радиусе - количество диаметров 3 диаметра // интервал трасс для поиска присоединений

        int sp_Connect_Max = 0;
        foreach (DataColdec col in cols)
        {
            List<obmevel.psm_knl.psm_Kernel.InfoConn> information = new List<obmevel.psm_knl.psm_Kernel.InfoConn>();
            
                psm_connector_nodes.GetDiaConnAll(col, ref information, intrel);

                sp_Connect_Max = Math.Max(sp_Connect_Max, information.Count);

        }
        return sp_Connect_Max;
    }
    public void PSM_COL_DRAW_TEBLE(Boolean isDk, Boolean isMg)
    {
        // Loads all records, selects rain sewer wells filtered by the two flags, builds the table
        // layout and places it at a point the user picks.
        Trasses trss = psm_Vars.PrTrasses;

        trss.GET_DATABASE_VALLEVO_ALL();

        List<DataColdec> clds = trss.SELECT_DATABASE_VALLEVO("Дождевая канализация", isDk, isMg);


        mgdTabs mgdTb = new mgdTabs();
        // Максимальное количество присоединений
        int max_count = Max_Connects_Col(clds)-1;

        // max_count is the largest connection count minus one, so with no wells MOSVODOSTOK
        // receives -1.
        TabShapka tbRoot = mgdTb.MOSVODOSTOK(clds, max_count);
        mgdTb.Tabs.Add(tbRoot);



        Point3d ent1 = new Point3d(0, 0, 0);

        // Cancelling the point pick returns before anything is drawn; the table then exists only
        // in the local mgdTabs.
        if (!acad_Func.get_pnt("Укажите точку размещения таблицы", ref ent1)) return;

        Entity f = tbRoot.CraeteTable(clds, ent1);
        acad_Func.add_Ent(f);

    }
   

#endregion

    [CommandMethod("PSM_TRS_SET_HORIZ")]
    public void COMM_TRS_SET_UGOR()
    {
        // Sets the same conditional horizon on every route and saves each route's main data right
        // after changing it.
        Trasses trs = psm_Vars.PrTrasses;
        if (trs == null) return;

        double val = 0;
        if (acad_Func.get_num_2023("условный горизонт", ref val) != bax_RuslultDialog.Ok) return;



        foreach (Trassa trb in trs)
        {
            trb.SetUgor(val);
            trb.SaveLocal_MainData();
        }
    }
    [CommandMethod("PSM_TRS_SET_MATER_ALL")]
    public void COMM_TRS_SET_MATER_ALL()
    {
        Trasses trs = psm_Vars.PrTrasses;
        if (trs == null)  return;


        foreach (Trassa trb in trs)
        {
            // Only routes for which isBlockKabKanaliz returns true are changed. Every pipe in such
            // a route gets the PE pipe material string, and the route's segment data is saved
            // once.
            if (trb.isBlockKabKanaliz())
            {
                foreach (Communic cm in trb.Trubs)
                {
                    cm.Mater = "Трубы ПЭ";
                }
                trb.SaveLocal_Data_Segments(false, false, false);
            }

        }
    }
    [CommandMethod("PSM_TRS_DATA_PIPE_AXIS_TO_TXT")]
    public void PSM_TRS_DATA_TO_TXT()
    {
        if (psm_Vars.PrTrasses == null) return;

        // Output goes to EXPORT\yyyy_MM_dd under the application work path. Each folder is created
        // if it is missing and checked again, and the command stops with a message if it still
        // does not exist.
        string path = psm_function_system._sys_GetAppPathWork(true) + @"\EXPORT";

        if (!Directory.Exists(path)) Directory.CreateDirectory(path);

        if (!Directory.Exists(path)) { MessageBox.Show("Нет досутпа или нет папки \n" + path); return; }


        DateTime now = DateTime.Now;
        string idData = string.Format("{0:0000}", now.Year) + "_" + string.Format("{0:00}", now.Month) + "_" + string.Format("{0:00}", now.Day);

        string path1 = path + @"\" + idData;

        if (!Directory.Exists(path1)) Directory.CreateDirectory(path1);

        if (!Directory.Exists(path1)) { MessageBox.Show("Нет досутпа или нет папки \n" + path1); return; }

        Trasses trss = psm_Vars.PrTrasses;

        string filesNames= "";

        foreach (Trassa trss_i in trss)
        {
            // Routes that produce empty text are skipped, so no file is written for a null route
            // or one without a pipe list. A file with the same name in the day's folder is
            // overwritten.
            string lines = PSM_TRS_DATA_XYZ(trss_i);

            if (lines!="")
            {
                string name = @"\PSM_EXP_AXIS_TRS_" + trss_i.TypeComm + "__" + trss_i.SolutionName + ".txt";
                string path2 = path1 + name;
                filesNames = filesNames + name + "\n";

                File.WriteAllText(path2, lines);

            }
            
        }
        // The folder message appears only when at least one file was written.
        if (filesNames != "")
        {
            MessageBox.Show("Созданы файлы с данными осей трасс в папке:\n" + path1 + "\n"+ filesNames);
        }
    }
    public string PSM_TRS_DATA_XYZ(Trassa trs)
    {
        // Builds one "x;y;h" line per pipe from the start plan point and the axis height H1.H. For
        // any pipe whose GetNextTrb(1) is null, the base point of its plan segment and the base
        // axis height are appended without a trailing line break. Numbers are formatted with the
        // current culture's ToString.
        if (trs == null) return "";
        if (trs.Trubs == null) return "";

        string res = "";
        
        foreach (Communic cm in trs.Trubs)
        {

            if (cm != null)
            {
                piket ppos = cm.AXE.PlanSegment;

                res = res + ppos.x.ToString() + ";" + ppos.y.ToString() + ";" + cm.AXE.H1.H.ToString() + "\r\n";

                if(cm.GetNextTrb(1)==null)
                {
                    res = res + ppos.GetBase().x.ToString() + ";" + ppos.GetBase().y.ToString() + ";" + cm.AXE.GetBase().H1.H.ToString() ; 
                }
            }
        }
        return res;
       

    }
    [CommandMethod("PSM_TRS_SET_SCALE_X")]
    public void COMM_TRS_SET_SACLE_X_ALL()
    {
        // The value is applied only when it is 100, 200, 500, 1000, 2000 or 5000. Any other entry,
        // for example 250, changes nothing and shows no message.
        Trasses trs = psm_Vars.PrTrasses;
        if (trs == null) return;

        double val = 0;
        if (acad_Func.get_num_2023("гор. мастштаб", ref val) != bax_RuslultDialog.Ok) return;

        string ers = "Не устновлены горизонтальные масштабы для трасс:\n";
        string ersmem = "";
        if (val == 200 || val == 500 || val == 1000 || val == 2000 || val == 100 || val == 5000)
        {
            foreach (Trassa trb in trs)
            {

                // A route that throws while its scale is set or saved is recorded by SolutionName,
                // and the remaining routes still get the new value. The list of failed routes is
                // shown once at the end.
                try
                {
                    trb.masx = val.ToString();
                    trb.SaveLocal_MainData();
                }
                catch
                {
                    ersmem = ersmem + trb.SolutionName + "\n";
                }

            }
        }
        if (ersmem != "")
            MessageBox.Show(ers + ersmem);
    }
    [CommandMethod("PSM_TRS_V_LOTOK")]
    public void COMM_TRS_V_LOTOK()
    {

        // Tab-separated report header with columns for route, concrete, crushed stone, dry mix and
        // waterproofing. Decimal points in the rows are turned into commas before the text is
        // copied.
        string ot = "линейка" + "\tбетон, м3" + "\tщебень, м3" + "\tсух. смесь, м3" + "\tгидроизол., м2\r\n";

        Trasses trs = psm_Vars.PrTrasses;
        if (trs == null) return;
        DataMareialLotok masAll = new DataMareialLotok();

        foreach (Trassa trb in trs)
        {
            // Only routes for which IsSamotek(false) is true are counted. A pipe's totals are
            // added to the route sum only when its concrete volume is positive, and a route gets
            // its own row only when its sum includes concrete.
            if (trb.IsSamotek(false))
            {
                DataMareialLotok masTr = new DataMareialLotok();
                foreach (Communic cm1 in trb.Trubs)
                {
                    DataMareialLotok masCm = cm1.LotokMaterial();
                    if (masCm.v_beton > 0) masTr.Add(masCm);
                }
                if (masTr.v_beton > 0)
                {
                    ot = ot + trb.SolutionName + "\t" + masTr.BETON_ALL().ToString().Replace(".", ",") + "\t" + masTr.SHEBEN_ALL().ToString().Replace(".", ",") + "\t" + masTr.v_suhsms.ToString().Replace(".", ",") + "\t" + masTr.s_bimtum.ToString().Replace(".", ",") + "\r\n";

                }
                // Every counted route's sum goes into the grand total, including sums with no
                // concrete.
                masAll.Add(masTr);
            }
        }
        // The two total rows differ only in the last column: the area s_bimtum for the bill of
        // quantities and MASSA_BUTUM() for the specification.
        ot = ot + "для ВОР: " + "\t" + masAll.BETON_ALL().ToString().Replace(".", ",") + "\t" + masAll.SHEBEN_ALL().ToString().Replace(".", ",") + "\t" + masAll.v_suhsms.ToString().Replace(".", ",") + "\t" + masAll.s_bimtum.ToString().Replace(".", ",") + "\r\n";
        ot = ot + "для спецификации: " + "\t" + masAll.BETON_ALL().ToString().Replace(".", ",") + "\t" + masAll.SHEBEN_ALL().ToString().Replace(".", ",") + "\t" + masAll.v_suhsms.ToString().Replace(".", ",") + "\t" + masAll.MASSA_BUTUM().ToString().Replace(".", ",") + "\r\n";

        if (ot != "")
        {
            Clipboard.SetText(ot);
            MessageBox.Show("Отчёт по объёмам лотков копирован в буфер обмена!");

        }
    }
    public List<Communic> getAllCommnucs(List<Trassa> trss)
    {
        List<Communic> res = new List<Communic>();
        // Flattens the pipe lists of all non-null routes into one list, keeping route order and
        // then pipe order.
        foreach (Trassa trs in trss)
        {
            if (trs != null)
            {
                foreach (Communic cmm in trs.Trubs)
                {
                    res.Add(cmm);
                }
            }
        }
        return res;
    }
    [CommandMethod("PSM_GET_TRUSTEDPATHS")]
    public void COMM_GET_TRUSTED()
    {
        // Shows the TRUSTEDPATHS value with each semicolon-separated entry on its own line.
        MessageBox.Show("Получение списка доверенных метоположений AutoCAD: \n" + Application.GetSystemVariable("TRUSTEDPATHS").ToString().Replace(";", "\r\n"));
    }
    public void COMM_SET_TRUSTED(bool show)
    {
        // The current list and the required paths are both uppercased, so the substring search
        // ignores case. When a save is needed, the uppercased list is what gets written back.
        string src = Application.GetSystemVariable("TRUSTEDPATHS").ToString().ToUpper();

        string appPath = psm_function_system._sys_GetAppPathWork(true).ToUpper();

        string[] needPaths = { appPath + @"\AC_LOADER", appPath + @"\MLOCAL\AC" };

        // An empty TRUSTEDPATHS always needs saving and gets both paths appended.
        bool needSave = (src.Length > 0) ? false : true;

        if (!needSave)
        {
            foreach (string np in needPaths)
            {
                // A path counts as present if it occurs anywhere in the list as a substring, so
                // only paths not found are appended, each after a semicolon.
                if (src.IndexOf(np) == -1)
                {
                    src = src + ";" + np;
                    needSave = true;
                }
            }
        }
        else
        {
            foreach (string np in needPaths)
            {
                src = src + ";" + np;
            }
        }

        if (needSave)
        {
            Application.SetSystemVariable("TRUSTEDPATHS", src);
            if (show) COMM_GET_TRUSTED();
        }
        else
        {
            if (show) MessageBox.Show("Пути для программы Профиль были ранее добавлены");
        }

    }
    #region Вставка линии пересечения плана с территорией
    #region копия отклоения полилинии

    public void acadnet_Primitive_Rotate_ByRefEnt(Entity ent, double angRad, Point3d basePnt)
    {
        // Rotates the entity in place about the Z axis through basePnt; a positive angle turns it
        // counter-clockwise.
        ent.TransformBy(Matrix3d.Rotation(angRad, Vector3d.ZAxis, basePnt));
    }
    #endregion
    #region
    [CommandMethod("PSM_SUBS")]
    public void comm_test_subs()
    {
        // Test command that turns two picked polylines into regions, subtracts them with
        // BoolSubstrackt into a Figura anchored at the lower-left corner of the second region's
        // extents, and draws the resulting outlines.
        Entity ent, ent2;
        bool fs;
        acad_Func.get_ent("get poly 1", out fs, out ent);
        if (!fs || !(ent is Polyline)) return;
        acad_Func.get_ent("get poly 2", out fs, out ent2);
        if (!fs || !(ent2 is Polyline)) return;

        Region rg1 = cartogramma_Earth_AutoCAD.acadfunc.Polyline_To_Region(ent as Polyline);
        Region rg2 = cartogramma_Earth_AutoCAD.acadfunc.Polyline_To_Region(ent2 as Polyline);

        Point2d po = new Point2d(rg2.GeometricExtents.MinPoint.X, rg2.GeometricExtents.MinPoint.Y);

        Figura figura = new Figura(po, null);

        bool exp = cartogramma_Earth_AutoCAD.acadfunc.BoolSubstrackt(rg1, rg2, ref figura, false);

        List<Entity> ps = new List<Entity>();
        ps.AddRange(figura.plsCart);
        acad_Func.add_Ents(ps);
    }
    [CommandMethod("PSM_CART")]
    public void comcarta()
    {
        bool sr;

        Entity ettmp;
        Point3d srcPnt = new Point3d();
        Point3d dstPnt = new Point3d();

        acad_Func.get_ent("Укажите контур границы работ", out sr, out ettmp);
        if (!sr) return;
        if (!(ettmp is Polyline)) return;
        if (!acad_Func.get_pnt("Укажите базовую точку", ref srcPnt)) return;
        if (!acad_Func.get_pnt("Укажите точку для направления вертикали сетки", ref dstPnt)) return;

        // Turns the chosen grid direction to point straight up. For example, a direction point due
        // east gives Atan2 = 0 and angRot = π/2, so a 90° counter-clockwise turn of the boundary
        // moves that direction onto +Y.
        double angRot = Math.PI / 2 - Math.Atan2(dstPnt.Y - srcPnt.Y, dstPnt.X - srcPnt.X);
        Cartogramma certogr = new Cartogramma(ettmp as Polyline, 20);

        Region reg_Otkos = null;

        Entity entTemp1;
        // The slope contour is optional. If the pick fails or the object is not a polyline,
        // reg_Otkos stays null and no slope subtraction is done.
        acad_Func.get_ent("Укажите контур границы откоса", out sr, out entTemp1);
        if (sr)
            if (entTemp1 is Polyline)
                reg_Otkos = cartogramma_Earth_AutoCAD.acadfunc.Polyline_To_Region(entTemp1 as Polyline);


        // A clone is rotated so the boundary in the drawing does not move, and its extents are
        // measured in the grid-aligned frame.
        Entity ents = ettmp.Clone() as Entity;
        acadnet_Primitive_Rotate_ByRefEnt(ents, angRot, srcPnt);
        Extents3d zcaExtRot = ents.GeometricExtents;

        // Кол-во квадратиков вверх и вниз
        int u1, u2, d1, d2;
        // Counts cells on each side of the base point and adds one so the grid covers the extents.
        // For example, if Size is 20 and the base point is 45 units right of the minimum X, u1 =
        // trunc(45/20) + 1 = 3.
        u1 = (int)(Math.Truncate((srcPnt.X - zcaExtRot.MinPoint.X) / certogr.Size) + 1);
        u2 = (int)(Math.Truncate((zcaExtRot.MaxPoint.X - srcPnt.X) / certogr.Size) + 1);
        d1 = (int)(Math.Truncate((srcPnt.Y - zcaExtRot.MinPoint.Y) / certogr.Size) + 1);
        d2 = (int)(Math.Truncate((zcaExtRot.MaxPoint.Y - srcPnt.Y) / certogr.Size) + 1);

        int col = u1 + u2; // количество по ширине
        int row = d1 + d2; // количество по высоте

        Region reg1 = cartogramma_Earth_AutoCAD.acadfunc.Polyline_To_Region(certogr.zastr);
        certogr.figuras = new Figura[col, row]; // Тут хранятся все фигуры до удаления нулевых

        for (int i = 0; i < col; i++)
        {
            for (int j = 0; j < row; j++)
            {
                // Cell (i, j) starts at offset (i - u1, j - d1) cells from the base point, so i =
                // u1 puts the cell corner on srcPnt. Each cell square is then rotated back by
                // -angRot about srcPnt into drawing coordinates.
                double xQ = srcPnt.X + (i - u1) * certogr.Size;
                double yQ = srcPnt.Y + (j - d1) * certogr.Size;

                Figura crFig = new Figura(new Point2d(xQ, yQ), certogr);

                acadnet_Primitive_Rotate_ByRefEnt(crFig.quPL, -angRot, srcPnt);

                Region reg2 = cartogramma_Earth_AutoCAD.acadfunc.Polyline_To_Region(crFig.quPL);

                // A cell is kept only when BoolSubstrackt against the boundary region returns
                // true; the other cells stay null in figuras. When a slope region exists, a kept
                // cell is cut by it before its elevations are read.
                bool Ok = cartogramma_Earth_AutoCAD.acadfunc.BoolSubstrackt(reg1, reg2, ref crFig, false);

                if (Ok) // надо сохранить
                {
                    if (reg_Otkos != null)
                    {
                        cartogramma_Earth_AutoCAD.acadfunc.BoolSubstrackt(reg2, reg_Otkos, ref crFig, true);
                    }

                    // Elevations are read twice, first with the flag false and then with it true.
                    crFig.GET_OTMETKY(false);

                    // отметки 
                    crFig.GET_OTMETKY(true);

                    certogr.figuras[i, j] = crFig;
                }

            }
        }

        // вывод в автокад
        try
        {
            // The report is drawn with the same -angRot and base point, so it lines up with the
            // rotated grid. An error during drawing is shown in a message box and not rethrown.
            certogr.acadReport(-angRot, srcPnt);
        }
        catch (Exception es)
        {
            MessageBox.Show(es.Message);
        }
        if (certogr != null) GC.SuppressFinalize(certogr);

    }
    #endregion
    #endregion
    #region 2023
    [CommandMethod("PSM_SET_TRUSTEDPATHS")]
    public void COMM_SET_TRUSTED_SHOW()
    {
        // Adds the program paths, then shows either the resulting list or a note that they were
        // already present.
        COMM_SET_TRUSTED(true);
    }
    [CommandMethod("PSM_SET_TRUSTEDPATHS_HIDE")]
    public void COMM_SET_TRUSTED()
    {
        // Same as PSM_SET_TRUSTEDPATHS but shows no message.
        COMM_SET_TRUSTED(false);
    }
    [CommandMethod("PSM_TRS_VDS_SET_DIA_COL")]
    public void COMM_TRS_VDS_SET_COL_DIA()
    {
        Trasses trs = psm_Vars.PrTrasses;
        if (trs == null) return;
        // Selects rain sewer routes whose peresLock is not "Да" and sets well types from the
        // largest pipe diameter meeting at each node.
        List<Trassa> trss = trs.FindByType("Дождевая канализация");
        trss = trss.FindAll(x => x.peresLock != "Да");
        int colorIndex = 1;
        if (trss == null) return;
        if(trss.Count==0)
        {
            MessageBox.Show("Нет трасс водосточных сетей для гидравлического расчета");
            return;
        }

        // Все трубы из канализации
        List<Communic> cmms = getAllCommnucs(trss);
        // cmms holds the pipes of all selected routes, so a node's diameter also counts pipes from
        // other routes that meet there.
        foreach (Trassa trb in trss)
        {
           
            
            // A single-pipe route is checked only at its end node, and only when IsColVis(true) is
            // true. In a longer route each pipe is checked only at its start node, and only when
            // it has a previous pipe.
            if (trb.Trubs.Count == 1)
            {
                if (trb.Trubs[0].IsColVis(true))
                {
                    Communic cm = trb.Trubs[0];
                    SelectTypeCol(ref cm, false, true, ref cmms);
                }
            }
            else
            {
                for (int m = 0; m < trb.Trubs.Count; m++)
                {
                    Communic cm = trb.Trubs[m];
                    

                    SelectTypeCol(ref cm, false, false,ref cmms); 
                }
            }

            // Each route is saved once, after all of its pipes are processed.
            trb.SaveLocal_Data_Segments(false, false, false);
        }
    }
    public int GetMaxDaimNode(List<Communic> cmms, piket pos)
    {
        // Takes the pipes whose plan start or base point matches pos through PntEqual2D with
        // tolerance argument 3 and returns their largest project diameter, or 0 when none match.
        List<Communic> cmmsP = cmms.FindAll(x => x.AXE.PlanSegment.PntEqual2D(pos, 3) || x.AXE.PlanSegment.GetBase().PntEqual2D(pos, 3));


        if (cmmsP == null) return 0;
        int maxDia = 0;
        foreach (Communic cm in cmmsP)
        {
            maxDia = Math.Max(maxDia, cm.GetProjectDia());
        }
        return maxDia;
    }
    public void SelectTypeCol(ref Communic trb, bool IsFirst, bool asRight, ref List<Communic> cmms)
    {




        // Each branch applies the same rule. A diameter from 600 to 800 gives ДКСУ-4 and a blue
        // 0.75 circle (colour 5); above 800 gives ДКСУ-6 and a red 1.00 circle (colour 1); below
        // 600 sets no type and draws nothing. For example, a largest diameter of 700 gives ДКСУ-4
        // with radius 0.75.
        if (asRight)
        {
            // Right-side well, only for a pipe with no next pipe. It is placed at the base point
            // of the plan segment, and its type goes into dtColRight.
            if (trb.IsColVis(true))
            {
                if(trb.GetNextTrb(1)==null)
                {
                    double radius = 0;
                    int colorIndex = 5;
                    int dia = GetMaxDaimNode(cmms, trb.AXE.PlanSegment.GetBase());

                    if (dia >= 600 && dia <= 800)
                    {
                        radius = 0.75;
                        trb.dtColRight.typeCol_ = "ДКСУ-4";
                    }
                    if (dia > 800)
                    {
                        colorIndex = 1;
                        radius = 1.00;
                        trb.dtColRight.typeCol_ = "ДКСУ-6";
                    }

                    if (radius > 0)
                    {
                        Point3d tmpPnt = new Point3d(trb.AXE.PlanSegment.GetBase().x, trb.AXE.PlanSegment.GetBase().y, 0);
                        Circle cir = new Circle(tmpPnt, Vector3d.ZAxis, radius);
                        cir.ColorIndex = colorIndex;
                        cir.LineWeight = LineWeight.LineWeight040;
                        acad_Func.add_Ent(cir);
                    }


                }

                 

            }

        }

        // Left-side well at the start of the first pipe, only when that pipe has no previous pipe;
        // its type goes into dtColLeft.
        if(IsFirst)
        {
            if (trb.GetPrevTrb(1) == null)
            {
                if (trb.IsColVis(false))
                {
                    double radius = 0;
                    int colorIndex = 5;
                    int dia = GetMaxDaimNode(cmms, trb.AXE.PlanSegment);

                    if (dia >= 600 && dia <= 800)
                    {
                        radius = 0.75;
                        trb.dtColLeft.typeCol_ = "ДКСУ-4";
                    }
                    if (dia > 800)
                    {
                        colorIndex = 1;
                        radius = 1.00;
                        trb.dtColLeft.typeCol_ = "ДКСУ-6";
                    }

                    if (radius > 0)
                    {
                        Point3d tmpPnt = new Point3d(trb.AXE.PlanSegment.x, trb.AXE.PlanSegment.y, 0);
                        Circle cir = new Circle(tmpPnt, Vector3d.ZAxis, radius);
                        cir.ColorIndex = colorIndex;
                        cir.LineWeight = LineWeight.LineWeight040;
                        acad_Func.add_Ent(cir);
                    }
                }

            }
        }

        // Left-side well at the start of a pipe that follows another pipe, with the diameter
        // measured at that pipe's plan start point.
        if (trb.IsColVis(false))
        {
            if (trb.GetPrevTrb(1) != null)
            {
                double radius = 0;
                int colorIndex = 5;
                int dia = GetMaxDaimNode(cmms, trb.AXE.PlanSegment);

                if (dia >= 600 && dia <= 800)
                {
                    radius = 0.75;
                    trb.dtColLeft.typeCol_ = "ДКСУ-4";
                }
                if (dia > 800)
                {
                    colorIndex = 1;
                    radius = 1.00;
                    trb.dtColLeft.typeCol_ = "ДКСУ-6";
                }

                if (radius > 0)
                {
                    Point3d tmpPnt = new Point3d(trb.AXE.PlanSegment.x, trb.AXE.PlanSegment.y, 0);
                    Circle cir = new Circle(tmpPnt, Vector3d.ZAxis, radius);
                    cir.ColorIndex = colorIndex;
                    cir.LineWeight = LineWeight.LineWeight040;
                    acad_Func.add_Ent(cir);
                }
            }
        }



    }
  


    #endregion
}
}
