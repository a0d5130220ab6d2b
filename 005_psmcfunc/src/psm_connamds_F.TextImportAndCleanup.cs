/*
 * Turns coordinate text into AutoCAD geometry and runs cleanup passes on the active drawing. The
 * text readers split their input into lines and parse fields into points, which become 2D or 3D
 * polylines, labels and numbered blocks in the drawing. The cleanup commands choose their steps
 * from the drawing's file name ending. Each one calls EXPLODE_INSERT three times and may replace
 * block references named in a text file from the RESOURCES folder. Some then gather ids of short
 * lines, regions or polyface meshes in their own read-only transactions, delete those entities,
 * and save. A test command reads level labels from exploded blocks and marks each node with a
 * circle and its heights.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Runtime;
using psm_cfunc;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using obmevel;
using obmevel.psm_knl;
using System.Windows.Forms;
using psm_knl = obmevel.psm_knl;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;

namespace psm_cfunc {
public partial class psm_connamds_F
{
    /// <summary>
    /// Scans txt for a line holding START_REC_1 or START_REC_2, then reads every following line as
    /// a "Z Y X" point until a line holds END_REC_1 or END_REC_2. Lines are upper-cased before the
    /// search, so the markers must be given in upper case to match. Each closed record yields one
    /// polyline and a DBText at each vertex. nn is shared with the caller, carries the block count
    /// across calls and goes into every block name.
    /// </summary>
    public void CreatePL_from_text(string txt, string START_REC_1, string START_REC_2, string END_REC_1, string END_REC_2, string fn, ref int nn)
    {
        string reclist = "";
        var recs = txt.Split('\n');

        // Holds whether the previous outer line opened a record. The block for that record is
        // built at the top of the next outer pass, after the inner scan has filled ents.
        bool RecOpen = false;
        int SumColor = 1;

        List<Entity> ents = new List<Entity>();
        // Cleared only when an end marker is found, so the points of a record that has no end
        // marker carry into the next record that does.
        List<Point3d> points = new List<Point3d>();

        for (int i = 0; i < recs.Length; i++)
        {
            if (RecOpen)
            {
                if (ents.Count > 0)
                {
                    nn = nn + 1;
                    // The counter is padded to four digits: with fn "A" and nn going from 0 to 1,
                    // the block is named _PSM_KADASTR_A_0001.
                    string BlokName = "_PSM_KADASTR_" + fn + "_" + string.Format("{0:0000}", nn);
                    CREATE_BLOCK_ELEMENTS(ref ents, BlokName, new Point3d(0, 0, 0), 0);
                    ents.Clear();
                }
            }

            string rec = recs[i].Trim().ToUpper();

            // Recomputed on every outer line, including coordinate lines the inner scan has
            // already read, so any of them that holds a start marker opens another record.
            RecOpen = rec.IndexOf(START_REC_1) != -1 || rec.IndexOf(START_REC_2) != -1;
            if (RecOpen)
            {
                // The scan starts after the start line, so that line's own text is never read as a
                // point.
                for (int j = i + 1; j < recs.Length; j++)
                {
                    string rec2 = recs[j].Trim().ToUpper();
                    bool RecClose = rec2.IndexOf(END_REC_1) != -1 || rec2.IndexOf(END_REC_2) != -1;
                    if (RecClose)
                    {
                        Autodesk.AutoCAD.DatabaseServices.Polyline pl = new Autodesk.AutoCAD.DatabaseServices.Polyline();
                        int k = 0;
                        foreach (Point3d pt in points)
                        {
                            // Every point whose first field is 1 moves the colour index up by one.
                            // SumColor is never reset, so colours keep rising from record to
                            // record and go round from 255 back to 1.
                            if (pt.Z == 1)
                            {
                                SumColor = SumColor % 255 + 1;
                            }

                            pl.AddVertexAt(k, new Point2d(pt.X, pt.Y), 0, 0, 0);
                            k++;

                            DBText txtNum = new DBText();
                            txtNum.Position = new Point3d(pt.X, pt.Y, 0);
                            // The label shows nn before the block increment: with nn at 0 on
                            // entry, the first record's labels read 0 and its block ends in 0001.
                            txtNum.TextString = nn.ToString();
                            txtNum.Height = 0.555;
                            txtNum.ColorIndex = 6;
                            ents.Add(txtNum);
                        }
                        // Set after the loop, so the polyline takes the value reached after all of
                        // its points. Starting at 1, a record with three points whose first field
                        // is 1 ends at 4.
                        pl.ColorIndex = SumColor;
                        ents.Add(pl);
                        points.Clear();
                        // This ends only the inner scan. The outer loop then steps through the
                        // same coordinate lines one by one and rechecks each for a start marker.
                        break;
                    }

                    try
                    {

                        // The expected layout is "Z Y X", separated by single spaces or tabs. A
                        // double space shifts the indices and the line is silently skipped by the catch.
                        string[] coord = recs[j].Split(' ', '\t');  // разбиваем запись на подстроки
                        
                        // Double.Parse uses the current culture. A blank line or a field that does
                        // not parse throws, and the line is passed over by the catch.
                        double X = Double.Parse(coord[2].Trim()); // широта
                        double Y = Double.Parse(coord[1].Trim()); // долгота

                        reclist = reclist + recs[j] + "\r\n";

                        int Zint = 0;
                        // When the first field is not an integer, TryParse leaves Zint at 0, so
                        // the point is still kept but never steps the colour.
                        int.TryParse(coord[0].Trim(), out Zint);
                        
                        // The first field is stored in Z only as the colour-step flag. The
                        // polyline uses only X and Y.
                        points.Add(new Point3d(X, Y, Zint));  // формируем коллекция точек
                    }
                    catch
                    { }
                }
            }
        }
        milevo.acad_Func.add_Ents(ents, false);
    }

    [CommandMethod("PSM_POLY_IMPORT_FROM_TEXT_FILE")]
    public void acad_comm_import_textfile()
    {
        // Lets the user pick a text file and draws the closed polylines CreateRectFromText builds
        // from it, with pairs read from the first field of each line.
        OpenFileDialog fd = new OpenFileDialog();
        string dirname = @"I:\Объект\_PROJECT_CIVIL\Автоматизация REVIT";
        // The start folder is used only when it exists. Otherwise the dialog opens at its default
        // location.
        if (Directory.Exists(dirname))
            fd.InitialDirectory = dirname;
        if (fd.ShowDialog() == DialogResult.OK)
            if (fd.FileName != "")
            {
                if (File.Exists(fd.FileName))
                {
                    string txt = File.ReadAllText(fd.FileName);
                    List<Entity> ents = CreateRectFromText(txt);
                    // null comes back only when the file text is empty.
                    if (ents != null)
                        milevo.acad_Func.add_Ents(ents, false);
                }
            }
    }
    /// <summary>
    /// Each line becomes one closed polyline built from colon-separated x:y pairs read from index
    /// StartCoordIndex (0 when it is -1). Reading stops at the first field that does not convert or
    /// at the end of the line. A line with no valid pair adds nothing.
    /// </summary>
    public List<Entity> CreateRectFromText(string txt, int StartCoordIndex = -1)
    {
        // Only the empty string returns null. Text made only of line breaks returns an empty list.
        if (txt == "")
            return null;
        List<Entity> ents = new List<Entity>();
        var recs = txt.Split('\n');
        foreach (string s in recs)
        {
            Autodesk.AutoCAD.DatabaseServices.Polyline pl =
                new Autodesk.AutoCAD.DatabaseServices.Polyline();
            var pts = s.Split(':');
            // With StartCoordIndex 1, the line "A:10:20:30:40" gives vertices (10,20) and (30,40)
            // and the label "A". With -1, "10:20:30:40" gives the same vertices and no label.
            int k = (StartCoordIndex == -1) ? 0 : StartCoordIndex;
            int j = 0;
            while (true)
            {
                try
                {
                    double x = Convert.ToDouble(pts[k]);
                    k++;
                    double y = Convert.ToDouble(pts[k]);
                    k++;
                    pl.AddVertexAt(j, new Point2d(x, y), 0, 0, 0);
                    j++;
                }
                catch
                {
                    break;
                }
            }
            // A line with a single pair still becomes a closed polyline with one vertex.
            pl.Closed = true;
            if (StartCoordIndex != -1)
            {
                // If no vertex was read, GetPoint2dAt(0) throws, and both the label and the
                // polyline are left out.
                try
                {
                    DBText txt1 = new DBText();
                    txt1.TextString = pts[0];
                    txt1.Height = 50;
                    txt1.Position = new Point3d(pl.GetPoint2dAt(0).X, pl.GetPoint2dAt(0).Y, 0);
                    ents.Add(txt1);
                }
                catch
                {
                }
            }
            if (j > 0) ents.Add(pl);
        }
        return ents;
    }

    [CommandMethod("PSM_BLK_REPLACE")]
    public void acad_comm_blockReplace_02()
    {
        // Asks for the names file through the picker and replaces blocks without any message.
        acad_blockReplace(false, "");
    }

    [CommandMethod("PSM_BLK_REPLACE_MSG")]
    public void acad_comm_blockReplace_01()
    {
        // Same as the silent command, but it reports missing files and per-block counts in message
        // boxes.
        acad_blockReplace(true, "");
    }

    [CommandMethod("PSM_OPTIMA_MGGT")]
    public void acad_comm_optima_any()
    {
        Autodesk.AutoCAD.ApplicationServices.Document actDoc = 
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
        if (actDoc == null) return;
        // Document.Name includes the extension, which isLastchar strips before comparing. The
        // checks run in order and only the first match runs: "PLAN_KL.dwg" runs the KL pass, and a
        // name matching none does nothing.
        string fn = actDoc.Name;
        if (isLastchar(fn,"TP") || isLastchar(fn, "BRD"))
            acad_comm_optima_tp();
        else if (isLastchar(fn, "UP") || isLastchar(fn, "PP"))
            acad_comm_optima_up();
        else if (isLastchar(fn, "KL"))
            acad_comm_optima_kl();
    }

    public bool isLastchar(string s, string suff)
    {
        // suff must already be upper case, since only s is upper-cased. Every ".DWG" is removed,
        // not only a trailing one.
        s = s.ToUpper();
        s = s.Replace(".DWG", "");
        int nn = suff.Length;
        // For "ROAD_tp.dwg", s becomes "ROAD_TP" and its last two characters "TP" match. A name
        // shorter than suff makes Substring throw ArgumentOutOfRangeException.
        string s1 = s.Substring(s.Length - nn, nn);
        return s1 == suff;
    }

    [CommandMethod("PSM_OPTIMA_TP_BRD")]
    public void acad_comm_optima_tp()
    {
        // All three passes run before block replacement and cleanup, so those steps see the
        // drawing as these calls leave it.
        EXPLODE_INSERT(false);
        EXPLODE_INSERT(false);
        EXPLODE_INSERT(false);
        // The call runs without messages, so a missing BLOCKS_TP.txt is passed over quietly and
        // the cleanup below still runs.
        string fname = psm_function_system._sys_GetAppPathWork(true) + "\\RESOURCES\\BLOCKS_TP.txt";
        acad_blockReplace(false, fname);
        Autodesk.AutoCAD.ApplicationServices.Document actDoc =
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
        if (actDoc != null)
        {
            Autodesk.AutoCAD.DatabaseServices.Database db = actDoc.Database;
            acadnet_block_clear(db);
            // delete_line_00801 only collects ids. The deletion happens here, after its
            // transaction has closed.
            List<ObjectId> ids = delete_line_00801(db);
            if (ids.Count > 0)
                milevo.acad_Func.delete_EntByList(ids);
            // A failed save is swallowed, and the changes stay only in the open drawing.
            try
            {
                db.Save();
            }
            catch { }
        }
    }

    [CommandMethod("PSM_OPTIMA_UP_PP")]
    public void acad_comm_optima_up()
    {
        EXPLODE_INSERT(false);
        EXPLODE_INSERT(false);
        EXPLODE_INSERT(false);
        string fname = psm_function_system._sys_GetAppPathWork(true) + "\\RESOURCES\\BLOCKS_UP.txt";
        acad_blockReplace(false, fname);
        Autodesk.AutoCAD.ApplicationServices.Document actDoc =
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
        if (actDoc != null)
        {
            // Unlike the TP and KL passes, this one neither deletes entities nor saves the
            // database.
            Autodesk.AutoCAD.DatabaseServices.Database db = actDoc.Database;
            acadnet_block_clear(db);
        }
    }

    [CommandMethod("PSM_OPTIMA_KL")]
    public void acad_comm_optima_kl()
    {
        EXPLODE_INSERT(false);
        EXPLODE_INSERT(false);
        EXPLODE_INSERT(false);
        // No block replacement file is applied in this pass.
        Autodesk.AutoCAD.ApplicationServices.Document actDoc =
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
        if (actDoc != null)
        {
            Autodesk.AutoCAD.DatabaseServices.Database db = actDoc.Database;
            acadnet_block_clear(db);
            // удаляем тела 3d
            List<ObjectId> ids = delete_as_mesh(db);
            // Each scan opens its own transaction, so the region scan reads model space after the
            // meshes are gone.
            if (ids.Count > 0)
                milevo.acad_Func.delete_EntByList(ids);
            // удаляем регионы
            List<ObjectId> ids1 = delete_as_region(db);
            if (ids1.Count > 0)
                milevo.acad_Func.delete_EntByList(ids1);
            try
            {
                db.Save();
            }
            catch { }
        }
    }
    public List<ObjectId> delete_line_00801(Autodesk.AutoCAD.DatabaseServices.Database Sourcedb)
    {
        // The names are upper-cased so that they match the upper-cased layer name. Matching is by
        // substring, so a layer named "Откосы_2" also counts.
        string[] excelayers = { "Граница растительности и грунта".ToUpper(),
                                   "Полоса деревьев".ToUpper(),
                                   "Откосы".ToUpper() };
        List<ObjectId> ents = new List<ObjectId>();
        // The transaction only reads and is disposed without Commit, so no object is changed here.
        using (Transaction myT = Sourcedb.TransactionManager.StartTransaction())
        {
            BlockTable bt = (BlockTable)myT.GetObject(Sourcedb.BlockTableId, OpenMode.ForRead);
            BlockTableRecord btr = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead);
            BlockTableRecordEnumerator btrenum = btr.GetEnumerator();
            btrenum.Reset();
            while (btrenum.MoveNext())
            {
                Entity ent = myT.GetObject(btrenum.Current, OpenMode.ForRead) as Entity;
                string lay = ent.Layer.ToUpper();
                if (lay.IndexOf(excelayers[0]) != -1 || lay.IndexOf(excelayers[1]) != -1 || lay.IndexOf(excelayers[2]) != -1)
                    if (ent is Line)
                        if ((ent as Line).Length < 0.0801)
                            ents.Add(ent.ObjectId);
            }
        }
        return ents;
    }

    /// <summary>
    /// Gathers the ids of every Region in model space for the caller to delete.
    /// </summary>
    public List<ObjectId> delete_as_region(Autodesk.AutoCAD.DatabaseServices.Database Sourcedb)
    {
        List<ObjectId> ents = new List<ObjectId>();
        using (Transaction myT = Sourcedb.TransactionManager.StartTransaction())
        {
            BlockTable bt = (BlockTable)myT.GetObject(Sourcedb.BlockTableId, OpenMode.ForRead);
            BlockTableRecord btr = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead);
            BlockTableRecordEnumerator btrenum = btr.GetEnumerator();
            btrenum.Reset();
            while (btrenum.MoveNext())
            {
                Entity ent = myT.GetObject(btrenum.Current, OpenMode.ForRead) as Entity;
                if (ent is Region)
                    ents.Add(ent.ObjectId);
            }
        }
        return ents;
    }

    /// <summary>
    /// Gathers ids in model space of PolyFaceMesh entities, or of types derived from it, for the
    /// caller to delete.
    /// </summary>
    public List<ObjectId> delete_as_mesh(Autodesk.AutoCAD.DatabaseServices.Database Sourcedb)
    {
        List<ObjectId> ents = new List<ObjectId>();
        using (Transaction myT = Sourcedb.TransactionManager.StartTransaction())
        {
            BlockTable bt = (BlockTable)myT.GetObject(Sourcedb.BlockTableId, OpenMode.ForRead);
            BlockTableRecord btr = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead);
            BlockTableRecordEnumerator btrenum = btr.GetEnumerator();
            btrenum.Reset();
            while (btrenum.MoveNext())
            {
                Entity ent = myT.GetObject(btrenum.Current, OpenMode.ForRead) as Entity;
                if (ent is PolyFaceMesh)
                    ents.Add(ent.ObjectId);
            }
        }
        return ents;
    }

    /// <summary>
    /// Finds each listed marker in a label and reads the '-'-separated numbers left once the marker
    /// is removed. For "В.ТР. 12.30-11.80", the marker В.ТР. matches and leaves " 12.30-11.80",
    /// which gives two pikets with 12.30 and 11.80. Parts that are not numbers are ignored.
    /// </summary>
    public List<psm_knl.psm_Kernel.piket> GetPiket(string s)
    {
        string dec_point = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
        s = s.ToUpper();
        // The lowercase entries match as well, since each is upper-cased before the search. The
        // description keeps the entry as written.
        string[] recs = new string[] { "ЛОТ.", "В.ТР.", "Н.ТР.", "Н.К.", 
            "В.К.", "П.К.", "Н.Щ.П", "Н.Б.П", 
            "Н.кол.", "В.кол.", "о.тр." };
        List<psm_knl.psm_Kernel.piket> pks = new List<psm_knl.psm_Kernel.piket>();
        foreach (string s1 in recs)
        {
            if (s.IndexOf(s1.ToUpper()) != -1)
            {
                // Removing the marker shrinks s for the markers checked later. The numbers left in
                // s are read again for each later marker that also matches, so a label with two
                // markers yields its heights twice.
                s = s.Replace(s1.ToUpper(), "");
                double h0 = 0.0;
                // '-' is the separator, so a leading minus sign is not kept: "Н.К. -1.5" gives
                // 1.5.
                var h = s.Split('-');
                foreach (string h1 in h)
                {
                    // A "." in the label becomes the culture's separator before parsing with the culture.
                    if (double.TryParse(h1.Trim().Replace(".", dec_point), out h0))
                        pks.Add(new psm_Kernel.piket(0, 0, new psm_Kernel.descrH(h0, s1)));
                }
            }
        }
        return pks;
    }

    [CommandMethod("PSM_TEST_UP")]
    public void Create_UP_Nodes()
    {
        string dec_point = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
        Entity acadEnt = null;
        bool isOk = false;
        // A cancelled prompt ends the command.
        milevo.acad_Func.get_ent("Укажите элемент", out isOk, out acadEnt);
        if (!isOk) return;

        string BlockName = "";
        List<Entity> ents = new List<Entity>();
        Entity acadBlk = null;
        // With empty names, the block references come from whatever get_Ents_criteria_block
        // returns for that case.
        milevo.acad_Func.get_Ents_criteria_block("", ref ents, ref acadBlk, BlockName);
        List<psmNodeData> nodes = new List<psmNodeData>();
        foreach (Entity entB in ents)
        {
            if ((entB) is BlockReference)
            {
                Line Line1 = null;
                Line Line2 = null;
                psmNodeData node_i = new psmNodeData();
                DBObjectCollection items = new DBObjectCollection();
                (entB as BlockReference).Explode(items);
                bool isfind = false;
                foreach (Entity ent in items)
                {
                    if (ent is DBText)
                    {
                        var pkts = GetPiket((ent as DBText).TextString);
                        if (pkts.Count > 0)
                        {
                            isfind = true;
                            foreach (psm_Kernel.piket pkt in pkts)
                                node_i.connects.Add(new ConnectInfo(null, pkt.H1));
                        }
                    }
                    else if (ent is Line)
                    {
                        // The first Line becomes Line1 and each later one overwrites Line2, so
                        // with three lines Line2 is the third.
                        if (Line1 == null)
                            Line1 = ent as Line;
                        else
                            Line2 = ent as Line;
                    }
                }
                if (isfind)
                {
                    if (Line1 != null && Line2 != null)
                    {

                        // The shared end is found by exact coordinate equality. When several pairs
                        // match, the last check wins. With no shared point, pos keeps the value
                        // psmNodeData gave it.
                        if (Line1.StartPoint.X == Line2.StartPoint.X &&
                           Line1.StartPoint.Y == Line2.StartPoint.Y)
                            node_i.pos = new Point2d(Line1.StartPoint.X, Line1.StartPoint.Y);
                        if (Line1.StartPoint.X == Line2.EndPoint.X &&
                           Line1.StartPoint.Y == Line2.EndPoint.Y)
                            node_i.pos = new Point2d(Line1.StartPoint.X, Line1.StartPoint.Y);
                        if (Line1.EndPoint.X == Line2.StartPoint.X &&
                           Line1.EndPoint.Y == Line2.StartPoint.Y)
                            node_i.pos = new Point2d(Line1.EndPoint.X, Line1.EndPoint.Y);
                        if (Line1.EndPoint.X == Line2.EndPoint.X &&
                           Line1.EndPoint.Y == Line2.EndPoint.Y)
                            node_i.pos = new Point2d(Line1.EndPoint.X, Line1.EndPoint.Y);
                    }
                    // A node is kept whenever a label gave heights, even without two lines.
                    nodes.Add(node_i);
                }
            }
        }
        foreach (psmNodeData node in nodes)
        {
            Point3d pt1 = new Point3d(node.pos.X, node.pos.Y, 0);
            Circle cir = new Circle(pt1, Vector3d.ZAxis, 0.2);
            cir.ColorIndex = 1;
            milevo.acad_Func.add_Ent(cir);
            foreach (ConnectInfo oto in node.connects)
            {
                // Every height of a node is written at the same point with height 1, so several
                // heights overlap.
                DBText txt = new DBText();
                txt.Height = 1;
                txt.Position = pt1;
                txt.TextString = oto.otmetka.H.ToString();
                milevo.acad_Func.add_Ent(txt);
            }
        }
    }

    /// <summary>
    /// Reads block names one per line and replaces the references of each name. A line may be
    /// "name" or "name:flag". Flag "1" makes every reference take the template copy, skipping the
    /// single-entity test.
    /// </summary>
    public void acad_blockReplace(bool WithMsg, string filename)
    {
        if (filename == "")
        {
            // With no file name given, a picker over the RESOURCES folder supplies one. A name
            // that does not exist is stopped by the File.Exists check below.
            var selF = new FileSelect();
            string path = psm_function_system._sys_GetAppPathWork(true) + "\\RESOURCES\\";
            selF.INIT(path);
            selF.ShowDialog();
            filename = selF.SelectFileName;
        }
        // For a missing file, a message is shown only when WithMsg is set, and nothing is
        // replaced.
        if (!File.Exists(filename))
        {
            if (WithMsg)
            {
                System.Windows.Forms.MessageBox.Show("Нет файла определения имён блоков " + filename +
                    ". \nСоздайте нужный текстовый файл (BLOCKS.txt) и заполните его именами блоков.");
            }
            return;
        }
        var blocks = System.IO.File.ReadAllLines(filename);
        string info = "Заменено блоков: \n";
        int sum_all = 0;
        foreach (string block in blocks)
        {
            if (block.Trim() == "")
                continue;
            List<Entity> ents = new List<Entity>();
            Entity acadBlk = null;
            bool isSimple = false;
            string inBlock = block;
            try
            {
                // A line with no colon makes u1[1] throw, and the catch keeps the whole line as
                // the name with isSimple false. "PIPE:1" gives the name PIPE as simple, and
                // "PIPE:0" gives PIPE as not simple.
                var u1 = block.Split(':');
                isSimple = u1[1] == "1";
                inBlock = u1[0];
            }
            catch
            {
            }
            milevo.acad_Func.get_Ents_criteria_block(inBlock, ref ents, ref acadBlk, "");
            if (acadBlk != null)
            {
                // Nothing happens unless acadBlk is set and at least two entities came back.
                if (ents.Count > 1)
                {
                    List<Entity> ents_add = new List<Entity>();
                    int sum1 = 0;
                    int sum2 = 0;
                    foreach (Entity e in ents)
                    {
                        DBObjectCollection coll = new DBObjectCollection();
                        if (!isSimple)
                            if (acadnet_blk_isOneElem(e as BlockReference, ref coll))
                            {
                                ents_add.Add(coll[0].Clone() as Entity);
                                milevo.acad_Func.delete_EntById(e.ObjectId);
                                sum2++;
                                continue;
                            }

                        // Only the normal, position and rotation come from the old reference.
                        // Scale factors and everything else come from the clone of acadBlk.
                        BlockReference be = acadBlk.Clone() as BlockReference;
                        be.Normal = (e as BlockReference).Normal;
                        be.Position = (e as BlockReference).Position;
                        be.Rotation = (e as BlockReference).Rotation;
                        ents_add.Add(be.Clone() as Entity);

                        // Originals are deleted one at a time inside the loop, while the
                        // replacements are added only after it, in one add_Ents call.
                        milevo.acad_Func.delete_EntById(e.ObjectId);
                        sum1++;
                    }
                    milevo.acad_Func.add_Ents(ents_add, false);
                    // Totals are counted only when messages are on.
                    if (WithMsg)
                    {
                        info = info + inBlock + ":  [замена " + sum1 + " шт.]  ; [разбиты " + sum2 + " шт.]\n";
                        sum_all = sum_all + sum1 + sum2;
                    }
                }
            }
            ents.Clear();
        }
        if (WithMsg)
            System.Windows.Forms.MessageBox.Show(info + "\nвсего: " + sum_all);
    }

    /// <summary>
    /// Explodes into the caller's collection, which keeps the pieces whether or not the result is
    /// true. When it is true, coll[0] is the entity that replaces the reference.
    /// </summary>
    bool acadnet_blk_isOneElem(BlockReference blk, ref DBObjectCollection coll)
    {
        blk.Explode(coll);
        return coll.Count == 1;
    }

    /// <summary>
    /// Reads tab-separated lines of exactly three numbers, turning commas into the culture's
    /// separator. The first two fields are swapped: "7450.2\t2100.5\t135" gives Point3d(2100.5,
    /// 7450.2, 135). Lines with another field count, or with a field that fails to parse, are
    /// skipped.
    /// </summary>
    public Point3dCollection LoadPointFromtxt(string[] recs)
    {
        Point3dCollection ps = new Point3dCollection();
        foreach (string rec in recs)
        {
            var uu = rec.Split('\t');
            if (uu.Length == 3)
            {
                double x = 0, y = 0, z = 0;
                string dec_point = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
                if (double.TryParse(uu[0].Replace(",",dec_point).Trim(), out x) &&
                double.TryParse(uu[1].Replace(",", dec_point).Trim(), out y) &&
                Double.TryParse(uu[2].Replace(",", dec_point).Trim(), out z))
                ps.Add(new Point3d(y, x, z));
            }
        }
        return ps;
    }

    [CommandMethod("PSM_PL_3D_FROM_FILES")]
    public void COMM_LOAD_PL3D()
    {
        using (var fbd = new FolderBrowserDialog())
        {
            DialogResult result = fbd.ShowDialog();

            if (result == System.Windows.Forms.DialogResult.OK && !string.IsNullOrWhiteSpace(fbd.SelectedPath))
            {
                // Subfolders are searched as well.
                string[] files = Directory.GetFiles(fbd.SelectedPath,"*.txt",SearchOption.AllDirectories);
                foreach (string file in files)
                {
                    var recs = File.ReadAllLines(file);
                    var p3c = LoadPointFromtxt(recs);
                    // Files with fewer than three valid points are skipped.
                    if (p3c.Count > 2)
                    {
                        var db = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase;
                        // "Route_1.txt" gives the name "ROUTE_1". Replace removes ".TXT" wherever
                        // it appears in the name.
                        string name0 = Path.GetFileName(file).ToUpper().Replace(".TXT","");
                        add_polyLine3d(p3c, db, name0);
                    }
                }
            }
        }
    }

    [CommandMethod("IXVADEX_POLY")]
    public void My3dPoly()
    {
        // There is no point-count check here, unlike the folder import, and the polyline gets an
        // empty name.
        Point3dCollection p3c = getpoints();
        var db = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase;
        add_polyLine3d(p3c, db, "");
    }

}
}
