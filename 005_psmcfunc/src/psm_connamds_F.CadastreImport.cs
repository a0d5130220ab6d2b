/*
 * Provides AutoCAD commands for cadastre drafting: multileaders that copy text or number picked
 * points, coordinate tables and area labels for land parcels, incrementing text, slope strokes
 * between two polylines, file and folder name lists copied to the clipboard, and polylines built
 * from coordinate text in files or the clipboard. Every command prompts through the
 * milevo.acad_Func helpers and hands new entities to add_Ent or add_Ents. Many commands loop until
 * a prompt returns false, and that ends the command. The oldPath member keeps the last folder used
 * for file picking between runs. Create_kadatstr_Shem fills the static KadastrShema collections
 * after calling KadastrShema.init.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.AutoCAD.Runtime;
using milevo;
using System.IO;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Colors;
using System.Globalization;
using System.Text;






namespace psm_cfunc {
public partial class psm_connamds_F
{
    /// <summary>
    /// Repeats until a point prompt is cancelled: it takes an arrow point and a landing point, then
    /// builds a psm_500 multileader from the contents of a picked MText. A failed pick or a
    /// non-MText entity only restarts the loop.
    /// </summary>
    [CommandMethod("PSM_ML_COPY")]
    public void PSM_TRASSA_ML_CP()
    {
        Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
        // Without an active drawing there is no database to add leaders to.
        if (doc == null) return;
        Autodesk.AutoCAD.DatabaseServices.Database db = doc.Database;
        //
        while (true)
        {
            Point3d P1 = new Point3d(0, 0, 0);
            Point3d P2 = new Point3d(0, 0, 0);
            if (!milevo.acad_Func.get_pnt("Укажите позицию на оси сети в поане", ref P1)) return;
            if (!milevo.acad_Func.get_pnt("Укажите позицию полочки выноски", ref P2)) return;
            Entity ent = null;
            bool ok = false;
            milevo.acad_Func.get_ent("Укажите текст", out ok, out ent);
            if (ok)
            {
                if (ent is MText)
                {

                    MLeader MLeader1 = null;
                    // Contents keeps the MText formatting codes, so the leader gets the formatted
                    // string and not only the plain text.
                    string MLeaderContents = (ent as MText).Contents;
                    milevo.acad_Func.acadnet_add_MLeader(MLeaderContents, P1, P2, ref MLeader1, db, "psm_500", null);
                    milevo.acad_Func.add_Ent(MLeader1);
                }
            }
        }

    }
    /// <summary>
    /// The outer loop handles one parcel per pass. The inner loop collects its boundary points,
    /// labels each one and builds a coordinate row for it. The pass then draws the closed parcel
    /// outline and its area leader, reads cadastral numbers from picked parcels, and places a
    /// table.
    /// </summary>
    [CommandMethod("PSM_KADASTR_POINTS")]
    public void acad_comm_kadastr_pnt()
    {
        Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
        if (doc == null) return;
        Autodesk.AutoCAD.DatabaseServices.Database db = doc.Database;
        string marker = milevo.acad_Func.get_str("Маркер");
        // The cast truncates, so an answer of 12.7 starts numbering at 12.
        int NumPt = (int)milevo.acad_Func.get_num("Начать с номера");
        int nzu = (int)milevo.acad_Func.get_num("НОМЕР ЗУ");
        int k = 1;
        while (true)
        {
            // val and lst are reset on each pass, so every table holds only the points of one
            // parcel.
            string val = "";
            Point3d pt = new Point3d(0, 0, 0);
            Point3d pos = new Point3d(0, 0, 0);
            List<Point3d> lst = new List<Point3d>();
            while (true)
            {
                bool FindByBlockName = false;
                if (!milevo.acad_Func.get_pnt("укажите точку кадастра", ref pt))
                {
                    // Cancelling the point prompt ends point collection for the current parcel,
                    // and the code moves on to the outline and the table.
                    break;
                }
                else
                {
                    // If no text position is given, the user may pick an existing leader instead.
                    // Its digits set the point number, and no new leader is drawn.
                    if (!milevo.acad_Func.get_pnt("укажите точку размещения текста", ref pos))
                    {
                        Entity Mpt = null;
                        bool G844 = false;
                        milevo.acad_Func.get_ent("Укажите мультивыноску с номером точки", out G844, out Mpt);
                        // If no leader is picked, the position is asked again, and cancelling that
                        // prompt ends the whole command without a table.
                        if (!G844) { if (!milevo.acad_Func.get_pnt("укажите точку размещения текста", ref pos)) return; }
                        else
                        {
                            if (Mpt is MLeader)
                            {
                                string mpt_txt = (Mpt as MLeader).MText.Text;
                                string n = "";
                                FindByBlockName = true;
                                // Each character goes through int.Parse, and non-digits throw and
                                // are skipped. For example "т15а" gives "15". Scattered digits are
                                // joined, so "1-2" gives 12.
                                foreach (char ch in mpt_txt)
                                {
                                    try
                                    {
                                        int ii = int.Parse(ch.ToString());
                                        n += ii.ToString();
                                    }
                                    catch { }
                                }
                                // If the leader text holds no digits, NumPt keeps its current
                                // value.
                                if (n != "") NumPt = int.Parse(n);
                            }
                            else
                            {
                                if (!milevo.acad_Func.get_pnt("укажите точку размещения текста", ref pos)) return;
                            }


                        }
                    }
                    // The label is the marker followed by the number, for example marker "т" and
                    // NumPt 7 give "т7".
                    string mtext = marker + NumPt.ToString();
                    if (!FindByBlockName)
                    {
                        MLeader MLeader1 = null;
                        milevo.acad_Func.acadnet_add_MLeader(mtext, pt, pos, ref MLeader1, db, "psm_500", null);
                        milevo.acad_Func.add_Ent(MLeader1);
                    }
                    //
                    string sstr = mtext + "\t" + string.Format("{0:#0.00}", pt.Y) + "\t" + string.Format("{0:#0.00}", pt.X) + "\n";
                    // Each row is label, Y and X with two decimals, separated by tabs and ending
                    // in a newline. Point (100.456, 200.1) with label "т7" gives
                    // "т7\t200.10\t100.46\n", so the table column headed "x" holds pt.Y.
                    val += sstr;
                    lst.Add(pt);
                    // The number moves on after every recorded point. A number read from a leader
                    // restarts the sequence there, so the next point gets that value plus one.
                    NumPt += k;
                }
            }
            string lstr = "";
            // An outline needs at least three points. Each vertex is inserted at index 0, so the
            // polyline runs in the reverse of the pick order.
            if (lst.Count > 2)
            {
                Autodesk.AutoCAD.DatabaseServices.Polyline py = new Polyline();
                py.SetDatabaseDefaults();
                py.ColorIndex = 77;
                foreach (Point3d p3 in lst) py.AddVertexAt(0, new Point2d(p3.X, p3.Y), 0, 0, 0);
                py.Closed = true;
                double s = py.Area;
                milevo.acad_Func.add_Ent(py);
                if (s > 0)
                {
                    Point3d ptz = new Point3d(0, 0, 0);
                    Point3d posz = new Point3d(0, 0, 0);
                    // Both points are needed. Cancelling either one skips the area leader, leaves
                    // lstr empty for the table and does not advance nzu.
                    if (milevo.acad_Func.get_pnt("укажите 1 точку (ПОЗИЦИЯ ВЫНОСКИ ЗУ)", ref ptz) && milevo.acad_Func.get_pnt("укажите 2 точку (ПОЗИЦИЯ ТЕКСТА ЗУ)", ref posz))
                    {
                        MLeader MLeader2 = null;
                        // With nzu 3 and an area of 1234.5 the text is "ЗУ3 (1234.50 м2)", and it
                        // uses the psm_2000 style.
                        lstr = "ЗУ" + nzu.ToString() + " (" + string.Format("{0:#0.00}", s) + " м2)";
                        milevo.acad_Func.acadnet_add_MLeader(lstr, ptz, posz, ref MLeader2, db, "psm_2000", null);
                        milevo.acad_Func.add_Ent(MLeader2);
                        nzu++;
                    }

                }
            }
            //выбор землепользований 
            string areaStr = "";
            // Each picked entity's layer name goes through KAD_NUN, and the results are joined
            // with CRLF into the table header text. The first failed pick ends the loop.
            // FindByBlockName here only holds the pick result.
            while (true)
            {
                bool FindByBlockName = false;
                Entity zu_ent = null;
                milevo.acad_Func.get_ent("Укажите земельный участок", out FindByBlockName, out zu_ent);
                if (!FindByBlockName) 
                { 
                    break;
                }
                areaStr += KAD_NUN(zu_ent.Layer) + "\r\n";
            }
            Point3d p = new Point3d(0,0,0);
            // Cancelling this prompt ends the command. Otherwise the table is placed and a new
            // parcel pass starts, with NumPt continuing from where it stopped.
            if (!milevo.acad_Func.get_pnt("Укажите точку размещения таблицы", ref p)) return;
            else
                       acadnet_Add_Table(val,areaStr, p,lstr);

        }



    }
    public void SetCell(Table t, int row, int col, string val)
    {
        t.Cells[row, col].Value = val;
    }
    /// <summary>
    /// Builds a three-column table from the newline- and tab-separated rows that
    /// acad_comm_kadastr_pnt produces. Row 1 holds the cadastral number text, row 2 the coordinate
    /// headings, row 3 the parcel name, and rows from 4 on the points. The last row repeats the
    /// first point so the listed contour closes.
    /// </summary>
    public void acadnet_Add_Table(string s, string Header, Point3d pnt,string NameZU)
    {
        string[] lst = s.Split('\n');

        try { if (lst.Length == 0) return; }
        catch { return; }


        Table Tbl = new Table();
        Tbl.SetDatabaseDefaults();
        Tbl.IsHeaderSuppressed = true;
        Tbl.Position = pnt;
        Tbl.IsTitleSuppressed = true;
        Tbl.NumColumns = 3;
        // num is the count of rows above the point rows and the row offset for the first point.
        int num = 4;

        // The trailing newline leaves one empty element at the end of lst. With three points, lst
        // has 4 elements, the table has 8 rows, points fill rows 4 to 6, and row 7 repeats the
        // first point.
        Tbl.NumRows = lst.Length + num;
        // Fields of the first point, written into the final row to close the coordinate list.
        string[] arend=lst[0].Split('\t');
        //
        Tbl.MergeCells(CellRange.Create(Tbl,1,1,1,2));
        SetCell(Tbl, 1, 0, "Кадастровый номер земельного участка (в случае наличия)");
        if (Header!="") SetCell(Tbl, 1, 1, Header);
        //
        SetCell(Tbl, 2, 0, "Координаты");
        SetCell(Tbl, 2, 1, "x");
        SetCell(Tbl, 2, 2, "y");
        //
        Tbl.MergeCells(CellRange.Create(Tbl,3,0,3,2));
        SetCell(Tbl, 3, 0, NameZU);

        // end skips the empty element left by the trailing newline. With no points lst is {""},
        // end is -1 and no point rows are written.
        int end = lst.Length - 2;
        for (int i = 0; i <= end; i++)
        {
            string[] l = lst[i].Split('\t');
            for (int j = 0; j < 3; j++)
            {
                // Each row from val has exactly three tab fields, so l[0] to l[2] exist.
                SetCell(Tbl, i + num, j, l[j]);
                // When the last point row is written, the same pass fills the bottom row with the
                // first point.
                if (i == end) SetCell(Tbl, Tbl.Rows.Count - 1, j, arend[j]);
            }
           
        }
        //
        double d = 30 ;
        // Each column is 30 drawing units wide.
        Tbl.SetColumnWidth(0, d);
        Tbl.SetColumnWidth(1, d);
        Tbl.SetColumnWidth(2, d);
        // 
        
        milevo.acad_Func.add_Ent(Tbl);
    }


    /// <summary>
    /// Places single-line texts with a running number at each picked point until a pick is
    /// cancelled. Marker "P", start 5 and step 2 give "P-5", "P-7" and so on. A negative step
    /// counts down, and a zero step or a non-positive height ends the command at once.
    /// </summary>
    [CommandMethod("PSM_TXT_INC")]
    public void acad_comm_text_increment()
    {
        string str = milevo.acad_Func.get_str("Маркер(необязательно):");
        double h = milevo.acad_Func.get_num("Высота текста");
        if (h <= 0) return;
        int v = (int)milevo.acad_Func.get_num("Начать с номера");
        int s = (int)milevo.acad_Func.get_num("Укажите шаг следования");
        if (s == 0) return;
        Point3d p = new Point3d(0, 0, 0);
        while (true)
        {
            if (!milevo.acad_Func.get_pnt("укажите точку размещения", ref p)) return;
            //
            DBText DBText1 = new DBText();
            DBText1.SetDatabaseDefaults();
            DBText1.Position = new Point3d(p.X, p.Y, 0);
            string ss = "";
            // A blank marker means no prefix. A non-blank marker is used untrimmed, with a hyphen
            // after it.
            if (str.Trim() != "") ss = str + "-"; ;
            DBText1.TextString = ss + v.ToString();
            DBText1.Height = h;
            milevo.acad_Func.add_Ent(DBText1);
            v = v + s;
        }
    }

    /// <summary>
    /// Draws slope strokes between a top and a bottom polyline. Each pass takes an interval picked
    /// on each line and divides the top one into steps of k. The bottom interval gets the same
    /// number of steps, so the strokes spread evenly over both, and long and short strokes
    /// alternate.
    /// </summary>
    [CommandMethod("PSM_BERG")]
    public void acad_comm_berg()
    {
        double k = 1;
        k = milevo.acad_Func.get_num("Укажите шаг");
        // A zero step becomes 1, because k is later used as a divisor.
        if (k == 0) k = 1;
        Autodesk.AutoCAD.DatabaseServices.Polyline AcdLine1 = milevo.acad_Func.get_pl("Укажите полилинию верха откоса");
        if (AcdLine1 == null) return;
        Autodesk.AutoCAD.DatabaseServices.Polyline AcdLine2 = milevo.acad_Func.get_pl("Укажите полилинию подошвы откоса");
        if (AcdLine2 == null) return;
        double s_k1 = 0;
        double s_k2 = 0;
        Point3d p0 = new Point3d(0, 0, 0);
        Point3d p1 = new Point3d(0, 0, 0);
        List<Autodesk.AutoCAD.DatabaseServices.Entity> ens = null;
        while (true)
        {
            double intrv_0 = 0;//1 интервал
            double intrv_1 = 0;// 2-й интервал
            Point3d p_1_0 = new Point3d(0,0,0);
            Point3d p_1_1 = new Point3d(0,0,0);
            Point3d p_2_0 = new Point3d(0,0,0);
            Point3d p_2_1 = new Point3d(0,0,0);
            if (!milevo.acad_Func.get_pnt("Укажите 1 точку верхнего интервала", ref p_1_0)) return;
            if (!milevo.acad_Func.get_pnt("Укажите 2 точку верхнего интервала", ref p_1_1)) return;
            if (!milevo.acad_Func.get_pnt("Укажите 1 точку нижнего интервала", ref p_2_0)) return;
            if (!milevo.acad_Func.get_pnt("Укажите 2 точку нижнего интервала", ref p_2_1)) return;
            bool r1 = false;
            bool r2=false;
            try
            {
                // Get_ControlPoint gives each interval's length along its polyline and whether it
                // runs backwards. Zero length or a failure ends the command.
                if (!Get_ControlPoint(AcdLine1, ref p_1_0, ref p_1_1, ref intrv_0, ref r1)) return;
                if (!Get_ControlPoint(AcdLine2, ref p_2_0, ref p_2_1, ref intrv_1, ref r2)) return;
                //
                double s1 = AcdLine1.GetDistAtPoint(p_1_0); ;
                double s2 = AcdLine2.GetDistAtPoint(p_2_0);
                //
                s_k1 = (int)(intrv_0 / k);
                s_k2 = (intrv_1 / s_k1);
                //
                if (ens == null)
                    ens = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();
                else ens.Clear();
                p0 = p_1_0;
                p1 = p_2_0;
                // Asked on each pass: any non-zero answer starts with a long stroke and 0 starts
                // with a short one.
                double fstr=milevo.acad_Func.get_num("Начать 1 с длинного штриха или 0 - с короткого:");
                fstr = fstr == 0 ? 0 : 1;
                bool fstrike = fstr == 1;
                for (int i = 0; i <= s_k1; i++)
                {


                    Autodesk.AutoCAD.DatabaseServices.Line ln = new Autodesk.AutoCAD.DatabaseServices.Line(p0, p1);
                    if (!fstrike)
                    {
                        // A short stroke ends at the point get_ent_center returns for the full
                        // top-to-bottom line.
                        Point3d ptc = milevo.acad_Func.get_ent_center((Autodesk.AutoCAD.DatabaseServices.Entity)ln);
                        ln.EndPoint = ptc;
                    }
                    fstrike = !fstrike;
                    ens.Add(ln);
                    // Distances shrink when the picks ran against the polyline direction, so the
                    // walk always goes from the first pick toward the second.
                    if (r1) s1 -= k; else s1 += k;
                    if (r2) s2 -= s_k2; else s2 += s_k2;
                    try
                    {
                        // When a distance runs past the polyline, the exception is ignored and the
                        // previous points stay in place for the next stroke.
                        p0 = AcdLine1.GetPointAtDist(s1);
                        p1 = AcdLine2.GetPointAtDist(s2);
                    }
                    catch { }
                }
                // The strokes of this interval pair are added together, and the loop then asks for
                // the next pair.
                milevo.acad_Func.add_Ents(ens, false);
            }
            catch (System.Exception ex) { MessageBox.Show(ex.Message); return; }
        }
        

    }
    //
    public bool Get_ControlPoint(Autodesk.AutoCAD.DatabaseServices.Polyline pl, ref Point3d p1, ref Point3d p2, ref double interval, ref bool revers)
    {
        // Measures arc length from the start of the polyline to each point. Distances 40 and 15
        // give -25, and the recomputation gives 25 with revers set. The points themselves are not
        // swapped, and revers is only ever set to true. The method returns false for equal
        // distances or any exception.
        try
        {
            double l1 = pl.GetDistAtPoint(p1);
            double l2 = pl.GetDistAtPoint(p2);
            interval = l2 - l1;
            if (interval == 0) return false;
            if (interval < 0)
            {
                l1 = pl.GetDistAtPoint(p2);
                l2 = pl.GetDistAtPoint(p1);
                interval = l2 - l1;
                if (interval == 0) return false;
                revers = true;
            }
            return interval > 0;
           
        }
        catch { return false;}
    }
    [CommandMethod("PSM_COLS_TEST")]
    public void acad_comm_import_textfile_01()
    {


        // The preset folder is used as the dialog start only when it exists.
        OpenFileDialog fd = new OpenFileDialog();
        string path0 = @"I:\Объект\_PROJECT_CIVIL\Автоматизация REVIT";
        if (Directory.Exists(path0))
            fd.InitialDirectory = path0;
        if (fd.ShowDialog() == DialogResult.OK)
        {
            if (fd.FileName != "")
            {
                if (File.Exists(fd.FileName))
                {
                    string txt = File.ReadAllText(fd.FileName);
                    // CreateRectFromText turns the file text into entities, and a null result
                    // means nothing is added.
                    List<Autodesk.AutoCAD.DatabaseServices.Entity> LineCont = CreateRectFromText(txt,1);
                    if (LineCont != null) milevo.acad_Func.add_Ents(LineCont, false);
                }
            }
        }
    }
    //

    public Autodesk.AutoCAD.DatabaseServices.BlockReference acadnet_Create_BlockReference(Autodesk.AutoCAD.DatabaseServices.ObjectId id, Point3d pos, double rot, double sc)
    {
        // Builds a reference with a uniform scale on all three axes and a rotation in radians,
        // without adding it to the database. Any exception returns null.
        try
        {
            Autodesk.AutoCAD.DatabaseServices.BlockReference blkRef = new Autodesk.AutoCAD.DatabaseServices.BlockReference(pos, id);
            blkRef.ScaleFactors = new Scale3d(sc, sc, sc);
            blkRef.Rotation = rot;
            return blkRef;
        }
        catch
        {
            return null;
        }
    }
    /// <summary>
    /// Gets the block id by name, passes ents and the block name to acadnet_add_entity_to_DataBase,
    /// then inserts one unrotated reference at pos with the given scale. Errors are shown in a
    /// message box.
    /// </summary>
    public void CREATE_BLOCK_ELEMENTS(ref List<Entity> ents, string BlkName, Point3d pos, double scale)
    {
        try
        {
            Autodesk.AutoCAD.DatabaseServices.ObjectId id = new ObjectId();
            milevo.acad_Func.acadnet_Blocks_AddByName_(BlkName, ref id, false);
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Autodesk.AutoCAD.DatabaseServices.Database db = doc.Database;
            milevo.acad_Func.acadnet_add_entity_to_DataBase(doc, db, BlkName, ents);

            Autodesk.AutoCAD.DatabaseServices.BlockReference br = acadnet_Create_BlockReference(id, pos, 0, scale);
            if (br != null)
            {
                br.Position = pos;
                milevo.acad_Func.add_Ent(br);
            }

        }
        catch (System.Exception ex) { MessageBox.Show("err = " + ex.Message); }
    }
    //
    [CommandMethod("PSM_SYSTEM_GET_FOLDERS")]
    public void getFolders()
    {
        // Copies only the names of the immediate subfolders of the work folder to the clipboard,
        // one per CRLF-ended line.
        string s = "";

        string folderPath = obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true);
        // получаем путь к папкам
        string[] folders = Directory.GetDirectories(folderPath);
        foreach (string name in folders) s += Path.GetFileName(name) + "\r\n";
        Clipboard.SetText(s);
        MessageBox.Show("Список папок в буфере обмена");



    }
    //
    [CommandMethod("PSM_FILES_GET_NAMES")]
    public void getFilses()
    {
        // Lists only the files directly in the chosen folder, not its subfolders. The clipboard is
        // left unchanged when there are no files.
        string s = "";

        FolderBrowserDialog fd = new FolderBrowserDialog();
        if (fd.ShowDialog() == DialogResult.OK)
        {
            string path = fd.SelectedPath;
            string[] files = Directory.GetFiles(path);
            foreach (string name in files) s += Path.GetFileName(name) + "\r\n";
            if (s != "") Clipboard.SetText(s);
        }
        MessageBox.Show("Список файлов в буфере обмена");
    }
    [CommandMethod("PSM_SYSTEM_FILE_RENAME")]
    public void get_Files_rename()
    {
        psm_cfunc.FrmFile frm = new psm_cfunc.FrmFile();
        frm.ShowDialog();
    }
    [CommandMethod("PSM_KADASTR_POLY_BUFFER")]
    public void acad_comm_import_buffer()
    {
        // Parses clipboard text with space-separated markers first. k is passed by reference, and
        // a second pass with the spaces in the markers replaced by tabs runs only while k is still
        // 0.
        string txt = System.Windows.Forms.Clipboard.GetText();
        string Start1 = "1 2 3 4 5";
        string Start2 = "ТОЧКИ X Y";
        // The end markers are uppercased and trimmed, and the start markers are already uppercase.
        string End1 = "Государственный регистратор ФГИС ЕГРН".ToUpper().Trim();
        string End2 = "Перечень координат характерных".ToUpper().Trim();
        int k = 0;
        CreatePL_from_text(txt, Start1, Start2, End1,End2,"",ref k);
        if (k == 0)
        {
            Start1 = Start1.Replace(' ', '\t');
            Start2 = Start2.Replace(' ', '\t');
            End1 = End1.Replace(' ', '\t');
            End2 = End2.Replace(' ', '\t');
            CreatePL_from_text(txt, Start1, Start2, End1, End2, "", ref k);
        }
    }
    /// <summary>
    /// Turns tabs into spaces and collapses runs of spaces, so "1\t\t 2" becomes "1 2". A single
    /// leading or trailing space can remain.
    /// </summary>
    public string DelAllSpace(string s)
    {
        string r = s;
      
        r = r.Replace("\t", " ");
        while (r.IndexOf("  ") != -1)
        { 
             r = r.Replace("  ", " ");
        }
        return r;
    }
    [CommandMethod("PSM_POLY_FROM_FILE_XY")]
    public void acad_comm_import_textfile_coordXY()
    {
        acad_comm_import_textfile_coord(true);
    }
    [CommandMethod("PSM_POLY_FROM_FILE_YX")]
    public void acad_comm_import_textfile_coordYX()
    {
        acad_comm_import_textfile_coord(false);
    }

    /// <summary>
    /// Reads a coordinate file line by line. A line holding "ТОЧКИ X Y" or an underscore starts a
    /// new polyline and adds the previous one. Other lines become vertices, and lines that fail to
    /// parse, including those before the first header, are skipped. Only the last polyline needs at
    /// least two vertices to be added.
    /// </summary>
    public void acad_comm_import_textfile_coord(bool xy)
    {
        OpenFileDialog fd = new OpenFileDialog();
        if (fd.ShowDialog() == DialogResult.OK)
        {
            string[] lns = File.ReadAllLines(fd.FileName);
            bool test = false;
            bool ok_pl = false;
            Autodesk.AutoCAD.DatabaseServices.Polyline AcdPl = null;
            foreach (string s in lns)

            {
                string ss = s.ToUpper();
                // The literal is uppercased before the search, so it matches the uppercased line
                // in any letter case.
                test = ss.IndexOf("точки X Y".ToUpper()) != -1 || (ss.IndexOf("_".ToUpper()) != -1);
                if (test)
                {
                    if (AcdPl != null) milevo.acad_Func.add_Ent(AcdPl);
                    AcdPl = new Autodesk.AutoCAD.DatabaseServices.Polyline();
                    continue;

                }
                try
                {
                    ss = DelAllSpace(ss);
                    string[] aa=ss.Split(' ');
                    int k = 0;
                    // With three or more fields the first one is taken as a point number and
                    // skipped.
                    if (aa.Length > 2) k = 1;
                    // Commas and dots both become the current culture's decimal separator, so
                    // "12,5" and "12.5" parse alike.
                    string s_d = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
                    double xx = Convert.ToDouble(aa[k].Replace(",", s_d).Replace(".", s_d));
                    double yy = Convert.ToDouble(aa[k+1].Replace(",", s_d).Replace(".", s_d));
                    // With xy true, "1 5000.25 3000.5" gives a vertex at (3000.5, 5000.25), so the
                    // file's first value is used as Y.
                    double x = xy ? yy : xx;
                    double y = xy ? xx : yy;
                    // Each vertex is inserted at index 0, which reverses the file order.
                    AcdPl.AddVertexAt(0, new Point2d(x,
                                                   y),
                                                   0.0,
                                                   0.0,
                                                   0.0);
                    ok_pl = AcdPl.NumberOfVertices >= 2;
                    continue;
                }
                catch { }
            }
            if (ok_pl) milevo.acad_Func.add_Ent(AcdPl);
        }

    }



    /// <summary>
    /// Shows the default start and end markers and lets the user type their own. Each selected file
    /// is read as Windows-1251 text and passed to CreatePL_from_text together with its name.
    /// </summary>
    [CommandMethod("PSM_KADASTR_POLY_FROM_FILE")]
    public void acad_comm_import_textfile_02()
    {
        string Start1 = "1 2 3 4 5";
        string Start2 = "ТОЧКИ X Y";
        string End1 = "Государственный регистратор ФГИС ЕГРН".ToUpper().Trim();
        string End2 = "Перечень координат характерных".ToUpper().Trim();
        DialogResult DR = MessageBox.Show("Команда PSM_KADASTR_POLY_FROM_FILE в загрузке из файла учитывает два условия:\n"+
                                        "1) Начало таблицы координат выражения: \n"+
                                        Start1 + "\nили\n" + Start2+
                                        "\n2) Конец таблицы координат выражения: \n"+
                                        End1+"\nили\n"+End2+
                                        "\nВы хотите задать другие условия с командной строки AutoCAD?", "ПС Профиль", MessageBoxButtons.YesNo);
        if (DR == System.Windows.Forms.DialogResult.Yes)
        {
            // Underscores stand for spaces, so "точки_x_y" becomes "ТОЧКИ X Y". One typed marker
            // fills both the start and the end alternatives.
            Start1 = milevo.acad_Func.get_str("Введите признак начала (если есть пробел заменить символом '_')").Replace("_"," ").ToUpper();
            End1 = milevo.acad_Func.get_str("Введите признак конца (если есть пробел заменить символом '_')").Replace("_", " ").ToUpper(); 
            Start2 = Start1;
            End2 = End1;

        }
        OpenFileDialog fd = new OpenFileDialog();
        fd.Multiselect = true;
        string folderPath = @"C:\";
        if (Directory.Exists(folderPath))
            fd.InitialDirectory = folderPath;
        // A remembered folder overrides the C: root, so the dialog reopens where the last file was
        // taken.
        if (Directory.Exists(oldPath))
            fd.InitialDirectory = oldPath;
        if (fd.ShowDialog() == DialogResult.OK)
        {
            foreach (string FileName in fd.FileNames)
            {
                oldPath = Path.GetDirectoryName(FileName);
                // k starts at 0 for every file.
                int k = 0;
                if (FileName != "")
                {
                    if (File.Exists(FileName))
                    {
                        string txt = File.ReadAllText(FileName,Encoding.GetEncoding(1251));
                        // Uppercases the file name and removes ".TXT", so "plot.txt" becomes
                        // "PLOT".
                        string name = Path.GetFileName(FileName).ToUpper().Replace(".TXT", "");

                        CreatePL_from_text(txt, Start1, Start2, End1, End2, name,ref k);
                    }
                }

            }
           
        }

    }

    //
    [CommandMethod("PSM_KADASTR_POLY_BUFFER_2")]
    public void acad_comm_import_buffer_02()
    {
        string txt = System.Windows.Forms.Clipboard.GetText();
        // An empty clipboard ends the command with nothing drawn.
        if (txt == "") return;
        string Start1 = "1 2 3 4 5";
        string End1 = "Государственный регистратор ФГИС ЕГРН".ToUpper().Trim();
        char splt = ' ';
        Create_kadatstr_Shem(txt, Start1, End1,splt);
    }

     /// <summary>
     /// Needs at least three delimiter-separated fields, with the first three numeric. "3 512.1
     /// 2044.7" gives {512.1, 2044.7, 3}, so vals[2] is the point number. Repeated delimiters
     /// create empty fields that fail to parse.
     /// </summary>
     public bool getVals(string s, out double[] vals, char delim)
    {
        string[] ss = s.Split(delim);
        double a = 0;
        double b = 0;
        double c = 0;
        string s_d = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
        if (ss.Length >= 3 &&
            Double.TryParse(ss[0].Replace(",", s_d).Replace(".", s_d), out a) &&
            Double.TryParse(ss[1].Replace(",", s_d).Replace(".", s_d), out b) &&
            Double.TryParse(ss[2].Replace(",", s_d).Replace(".", s_d), out c))
        {
            double[] vls = { b, c, a };
            vals = vls;
            return true;
        }
        else
        {
            vals = null;
            return false;
        }
    }
    /// <summary>
    /// Scans the lines and tracks the current parcel name. Each line equal to StartStr opens a
    /// coordinate block that is read into a closed polyline. The polyline is stored in
    /// KadastrShema.fragments with its name, put on a layer named after the parcel, and
    /// KadastrShema.ents is added at the end.
    /// </summary>
    public void Create_kadatstr_Shem(string txt, string StartStr, string EndStr,char delim)
    {
        KadastrShema.init();
        string[] lns = txt.Split('\n');
        string MarkCadNum = "Кадастровый номер:".ToUpper();
        string MarkCadChst = "Учетный номер части:".ToUpper();
        string currentParcelName = "";
        for (int i = 0; i < lns.Length; i++)
        {
            // Lines are uppercased because all markers are compared in uppercase.
            string s = lns[i].Trim().ToUpper();
            //
            if (currentParcelName == "")
            {
                // A cadastral number is taken only while no name is pending.
                if (s.IndexOf(MarkCadNum) != -1)
                {
                    currentParcelName = s.Replace(MarkCadNum, "").Trim();
                }
            }
            // A part number always replaces the current name.
            if (s.IndexOf(MarkCadChst) != -1)
            {
                currentParcelName = s.Replace(MarkCadChst, "").Trim();
            }

            //
            bool s1 = s.Trim() == StartStr;
            if (s1)
            {
                // The block starts on the line after the marker. When the loop stops, the outer
                // for step moves past the line it stopped on.
                i += 1;
                Polyline pl = new Polyline();
                s = i < lns.Length ? lns[i].Trim().ToUpper() : "";
                double[] vals = null;
                while (i < lns.Length)
                {
                    if (s.IndexOf(EndStr) != -1) break;
                    if (getVals(s.Trim(), out vals, delim))
                    {
                        // Point number 1 appearing after more than two vertices marks the ring
                        // returning to its start. Points 1, 2, 3, 4, 1 give four vertices, and
                        // Closed supplies the last edge.
                        if (pl.NumberOfVertices > 2)
                            if (vals[2] == 1)
                            {
                                break;
                            }
                        // The third field is used as X and the second as Y, and insertion at index
                        // 0 reverses the point order.
                        pl.AddVertexAt(0, new Point2d(vals[1], vals[0]), 0.0, 0.0, 0.0);
                    }
                    i += 1;
                    if (i < lns.Length) s = lns[i].Trim().ToUpper();
                }
                KadastrShema.fragments.Add(new KadastrData(currentParcelName, pl));
                // "50:21:0100101:123" becomes the layer name "50_21_0100101_123".
                string lname = currentParcelName.Replace("/", "_");
                lname = lname.Replace(":", "_");
                pl.ColorIndex = 192;
                    if (lname.Trim() != ":")
                    {
                        // If the layer cannot be made or assigned, the polyline stays on its
                        // default layer.
                        try
                        {
                            milevo.acad_Func.acadnet_add_Layer(lname);
                            pl.Layer = lname;
                        }
                        catch { }
                    }
                pl.LineWeight = LineWeight.ByLayer;
                pl.Closed = true;
                // The name is cleared so the next block takes a new marker and is not given this
                // parcel's name.
                currentParcelName = "";
            }
        }
         milevo.acad_Func.add_Ents(KadastrShema.ents,false);
    }
}
}
