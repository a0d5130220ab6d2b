/*
 * Commands and helpers for pipeline routes held in the shared PrTrasses collection, and for
 * general edits in the active AutoCAD document. Well numbers are matched to pipe plan points by
 * looking for multileader positions within a tolerance. Each number is written to the visible
 * well's column data or, failing that, to the plan point's NameHar, and results are saved route by
 * route. The well table runs COMM_DARW_COL_TABL → GET_COL_INFO → get_info_col → getminZemRedCol:
 * rows are collected, sorted, given a header and put on the clipboard. Other commands stretch a
 * selection along X, average the depth between two polylines, turn image pixels into a block,
 * rescale single-pipe axes and move polylines to a picked text's layer.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;

using Autodesk.AutoCAD.DatabaseServices;
using ae = Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.ApplicationServices;
using obmevel;
using milevo;
using System.Linq;
using Exception = System.Exception;


namespace psm_cfunc
{
  public partial class psm_connamds_F
  {

    //*********************#### FUNCTIONS ####***************************

    public void Can_Set_Num(obmevel.psm_knl.psm_Kernel.Communic trb, obmevel.psm_knl.psm_Kernel.piket PlanPnt, List<posML> pml, double razval, bool asRight, ref int k)
    {
      // Matching uses a square window, not a circle: both the X and the Y difference must be at
      // most razval, bounds included. Example: with razval 0.5, a leader at (10.4, 20.5) matches a
      // point at (10, 20).
      List<posML> fnds = pml.FindAll(x => Math.Abs(x.p.X - PlanPnt.x) <= razval && Math.Abs(x.p.Y - PlanPnt.y) <= razval);
      if (fnds != null)
        if (fnds.Count > 0)
        {
          // When several leaders fall inside the window, only the first one in list order is used.
          string nm = fnds[0].name;

          // asRight selects the pipe's right end (the base of AXE). The name goes to that side's
          // Col_Number when its well is visible, otherwise to the corresponding plan point's
          // NameHar.
          if (asRight)
          {
            if (trb.IsColVis(true)) trb.dtColRight.Col_Number = nm;
            else trb.AXE.GetBase().NameHar = nm;
          }
          else
          {
            if (trb.IsColVis(false)) trb.dtColLeft.Col_Number = nm;
            else trb.AXE.NameHar = nm;
          }
          // k counts successful assignments across calls and is left unchanged when nothing
          // matches.
          k = k + 1;
        }
    }

    /// <summary>
    /// Assigns numbers from multileader text to the pipe ends of one route, or of every route in
    /// PrTrasses when atrs is null, then reports the count in a message box.
    /// </summary>
    public void COL_FND_NUMCOL_TRASSA(obmevel.psm_knl.psm_Kernel.Trassa atrs)
    {
      try
      {

      
      List<Entity> mleaders = getMLS();
      // With no leader list the command ends without any message.
      if (mleaders == null) return;
      obmevel.psm_knl.psm_Kernel.Trasses prtrs = new obmevel.psm_knl.psm_Kernel.Trasses();
      // A single route is wrapped in a new collection so that the same loop serves one route or
      // all of them.
      if (atrs != null) prtrs.Add(atrs);
      else prtrs = obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses;
      if (prtrs == null) return;
      // DopuskPlanLen is the plan tolerance; comparisons against it below are strict (<), unlike
      // the inclusive test in Can_Set_Num.
      double dlen = obmevel.psm_knl.psm_Global.psm_Vars.psmSettings.DopuskPlanLen;
      int kk = 0;
      int alltrb = 0;
      foreach (obmevel.psm_knl.psm_Kernel.Trassa ltrs in prtrs)
      {
        if (ltrs == null) continue;
        // The possible count is pipes plus one per route, because a chain of n pipes has n+1 ends
        // that can carry a well; for example, two routes of 3 pipes give 8.
        alltrb = alltrb + ltrs.Trubs.Count + 1;
        foreach (obmevel.psm_knl.psm_Kernel.Communic trb in ltrs.Trubs)
        {
          if (trb.AXE == null) continue;
          obmevel.psm_knl.psm_Kernel.piket axe = trb.AXE.PlanSegment;
          if (axe == null) continue;

          // Both ends are first reset to "!", so an end that no leader reaches shows that marker
          // rather than an earlier number.
          if (trb.LColVis) trb.dtColLeft.Col_Number = "!";
          else trb.AXE.NameHar = "!";

          if (trb.RColVis) trb.dtColRight.Col_Number = "!";
          else trb.AXE.GetBase().NameHar = "!";

          foreach (Entity act in mleaders)
          {
            // Entities are treated as MLeader, and leaders without MText are skipped.
            if ((act as MLeader).MText != null)
            {
              try
              {
                string laTxt = (act as MLeader).MText.Text;

                Point3d p = new Point3d(0, 0, 0);
                // Only leaders for which getPOSML returns true, after filling p, are compared with
                // the plan point.
                if (getPOSML(act as MLeader, ref p))
                {

                  if (Math.Abs(p.X - axe.x) < dlen && Math.Abs(p.Y - axe.y) < dlen)
                  {
                    if (trb.IsColVis(false)) trb.dtColLeft.Col_Number = laTxt;
                    else trb.AXE.NameHar = laTxt;
                    kk++;
                    // The first leader within tolerance wins for the left end; break stops the
                    // search for this pipe.
                    break;
                  }


                }
              }
              catch
              {
                // A leader that throws while being read is given colour index 1 (red) in the
                // drawing, so the user can find it.
                acad_Func.SetColor_EntById(act.ObjectId, 1);
              }
            }
          }

          // Only the last pipe of a chain, which has no next pipe, gets its right end matched. Any
          // other right end is the next pipe's left end and is handled there.
          if (trb.GetNextTrb(1) == null)
          {
            foreach (Entity act in mleaders)
            {
              if ((act as MLeader).MText != null)
              {
                try
                {
                  string laTxt = (act as MLeader).MText.Text;

                  Point3d p = new Point3d(0, 0, 0);
                  if (getPOSML(act as MLeader, ref p))
                  {

                    if (axe.GetBase()!=null)
                    if (Math.Abs(p.X - axe.GetBase().x) < dlen && Math.Abs(p.Y - axe.GetBase().y) < dlen)
                    {
                      if (trb.IsColVis(true)) trb.dtColRight.Col_Number = laTxt;
                      else trb.AXE.GetBase().NameHar = laTxt;
                      kk++;
                      break;
                    }

                  }
                }
                catch
                {
                  acad_Func.SetColor_EntById(act.ObjectId, 1);
                }
              }
            }
          }
        }


        // The route's data is saved once all of its pipes have been processed.
        ltrs.SaveLocal_Data_Segments(false, false, false);
      }
      if (kk > 0)
      {
        string pr_tr = "";
        if (atrs!=null) pr_tr = "\nОбрботана трасса:" + atrs.SolutionName;
        System.Windows.Forms.MessageBox.Show("Присвоено номеров " + kk.ToString() + " из " + alltrb.ToString() + " возможных.\nОбработано " + mleaders.Count.ToString() + " мультивыносок."+ pr_tr);
      }
      else System.Windows.Forms.MessageBox.Show("Номера не были присвоены. \n Возможно пр. трасс нет или они не загружены в ПС Профиль");

      }
      catch (Exception a)
      {
        // Any exception ends the whole run with this message; routes finished before it have
        // already been saved.
        System.Windows.Forms.MessageBox.Show("Ошибка 104: Ошибка команды PSM_COL_GET_NUM\n" + a.Message);
      }
    }

    /// <summary>
    /// Дарисовать таблицу пп по колодцам
    /// </summary>
    [CommandMethod("PSM_COL_INFO")]
    public void COMM_DARW_COL_TABL_INFO()
    {
      FrmListData a = new FrmListData();
      // Show, not ShowDialog, so the form does not block AutoCAD.
      a.Show();
    }

    /// <summary>
    /// Builds the well table for the routes whose network type is in TYPE_NET.
    /// </summary>
    public void COMM_DARW_COL_TABL(string[] TYPE_NET)
    {
      obmevel.psm_knl.psm_Kernel.Trasses trs = obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses;
      if (trs == null) return;
      List<string> data = new List<string>();

      foreach (obmevel.psm_knl.psm_Kernel.Trassa t in trs)
      {
        if (t != null)
          if (t.IsNetWorkType(TYPE_NET))
            GET_COL_INFO(t, ref data);
      }
      // Sorting is by text. X is formatted with at least three integer digits, so rows whose X
      // values have the same digit count come out in X order. The header is inserted after sorting
      // so that it stays first.
      data.Sort();
      string hh = "X\tY\t№ колодца\tПикет\tотм. н.тр.\tотм. сущ. зем.\tгл. от сущ. зем\tотм. пл. зем.\tгл. от пл. зем.";
      data.Insert(0, hh);
      string ress = "";
      foreach (string nl in data)
        ress = ress + nl + "\r\n";
      if (ress == "")
        System.Windows.Forms.MessageBox.Show("Нет данных");
      else
      {
        // Tab-separated columns with CRLF line ends let the text be pasted straight into a
        // spreadsheet grid.
        System.Windows.Forms.Clipboard.SetText(ress);
        System.Windows.Forms.MessageBox.Show("Данные по колодцам в буфере обмена.");
      }
    }

    /// <summary>
    /// Appends one row for each visible left well. For the last pipe of a chain it also adds a row
    /// for a visible right well at the base of the plan point. Empty rows returned by get_info_col
    /// are dropped.
    /// </summary>
    public void GET_COL_INFO(obmevel.psm_knl.psm_Kernel.Trassa t, ref List<string> data)
    {
      //делаем команду экспорт для пользователя 
      if (t.Trubs != null)
      {
        foreach (obmevel.psm_knl.psm_Kernel.Communic trb in t.Trubs)
        {
          obmevel.psm_knl.psm_Kernel.piket Ln = trb.AXE.PlanSegment;
          if (Ln != null)
          {
            if (trb.LColVis)
            {
              string a = get_info_col(trb.dtColLeft, trb, Ln, false);
              if (a != "") data.Add(a);

            }
            if (trb.RColVis)
              if (trb.GetNextTrb(1) == null) //крайний трубопровод
                if (Ln.GetBase() != null)
                {
                  string b = get_info_col(trb.dtColRight, trb, Ln.GetBase(), true);
                  if (b != "") data.Add(b);
                }
          }
        }
      }
    }

    /// <summary>
    /// For each route made of exactly one pipe, scales its axis polyline so that its length becomes
    /// the requested value. The entered vertex number is passed to SetScale_EntById.
    /// </summary>
    [CommandMethod("PSM_SET_LEN")]
    public void COMM_POLY_SET_LEN()
    {
      double LSet = 1.825;
      double l = milevo.acad_Func.get_num("Укажите нужную длину");
      double n = milevo.acad_Func.get_num("Укажите номер узла базовой точки удлинения(для полилинии)");

      // A value that is not positive keeps the 1.825 default.
      if (l > 0) LSet = l;

      Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
      if (doc == null) return;
      foreach (obmevel.psm_knl.psm_Kernel.Trassa trs in obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses)
        if (trs.Trubs.Count == 1)
        {
          Entity e = null;
          milevo.acad_Func.get_obj_ByHandle(trs.AXE.ID, doc, ref e);
          if (e != null)
          {
            double length = (e as Polyline).Length;
            // The factor is target length over current length; for example, a 3.65 polyline with
            // target 1.825 gets 0.5.
            double NEWLEN = LSet / length;
            milevo.acad_Func.SetScale_EntById(e.ObjectId, NEWLEN, (int)n);
          }
        }

    }

    /// <summary>
    /// Lowers retmin to the smallest H1.H among RZems from index 1 on, so entry 0 is left out. With
    /// fewer than two entries it returns false and retmin is untouched. Callers seed retmin with
    /// double.MaxValue so that the first value compared wins.
    /// </summary>
    public bool getminZemRedCol(obmevel.psm_knl.psm_Kernel.DataColdec col, ref double retmin)
    {
      if (col.RZems == null) return false;
      if (col.RZems.Count < 2) return false;
      for (int i = 1; i < col.RZems.Count; i++)
        retmin = Math.Min(col.RZems[i].H1.H, retmin);
      return true;
    }

    /// <summary>
    /// Builds one tab-separated row: X, Y, well number, plan point name, level at the pipe end,
    /// ground level from RZems[0] with depth below it, then the minimum of the later RZems with
    /// depth below that.
    /// </summary>
    public string get_info_col(obmevel.psm_knl.psm_Kernel.DataColdec col, obmevel.psm_knl.psm_Kernel.Communic trb, obmevel.psm_knl.psm_Kernel.piket Ln, bool AsRight)
    {
      string ret = "";
      // The right end reads H1 from the base of AXE instead; in both cases any comma in FH's
      // output becomes a dot.
      string nlik = trb.AXE.H1.FH(true, "#.00").Replace(",", ".");
      if (AsRight) nlik = trb.AXE.GetBase().H1.FH(true, "#.00").Replace(",", ".");
      string nMoz = "0.0";
      string nRTran = "нет данных";
      if (AsRight)
      {
        if (trb.dtColRight != null)
        {
          // CalcZem runs before RZems is read; the row relies on it to leave at least an entry at
          // index 0.
          trb.dtColRight.CalcZem();
          nMoz = string.Format("{0:000.00}", trb.dtColRight.RZems[0].H1.H);
          double minRed = double.MaxValue;
          if (getminZemRedCol(trb.dtColRight, ref minRed))
            nRTran = string.Format("{0:000.00}", minRed);
        }

      }
      else
      {
        if (trb.dtColLeft != null)
        {
          trb.dtColLeft.CalcZem();
          nMoz = string.Format("{0:000.00}", trb.dtColLeft.RZems[0].H1.H);
          double minRed = double.MaxValue;
          if (getminZemRedCol(trb.dtColLeft, ref minRed))
            nRTran = string.Format("{0:000.00}", minRed);
        }
      }
      // When no design-ground level comes from the well, the pipe's selected value for the well's
      // side is used, but only if it is above the HErrVAl error marker.
      if (nRTran == "нет данных")
      {
        if (!AsRight && trb.L_SelectZemValForVallevo > obmevel.psm_knl.psm_function_system.HErrVAl())
          nRTran = string.Format("{0:000.00}", trb.L_SelectZemValForVallevo);
        else if (AsRight && trb.R_SelectZemValForVallevo > obmevel.psm_knl.psm_function_system.HErrVAl())
          nRTran = string.Format("{0:000.00}", trb.R_SelectZemValForVallevo);
      }
      double ddoub1 = 0;
      double ddoub2 = 0;
      double dd = obmevel.psm_knl.psm_function_system.HErrVAl();
      double ZEM = dd;
      // A row is built only when both the end level and the ground level parse; otherwise "" is
      // returned and the caller skips the row. Example: end level 95.10 and ground 97.35 give a
      // depth of 2.25.
      if (Double.TryParse(nlik, out ddoub1) && Double.TryParse(nMoz, out ddoub2))
      {
        string zg = "нет данных";
        // If the second ground value is still the no-data text, the last depth column holds that
        // text too.
        if (Double.TryParse(nRTran, out ZEM))
          zg = string.Format("{0:#.00}", ZEM - ddoub1);
        else
          ZEM = dd;

        ret = string.Format("{0:000.00}", Ln.x) + "\t" + string.Format("{0:000.00}", Ln.y) + "\t" + col.Col_Number + "\t" + Ln.Name + "\t" + nlik + "\t" + nMoz + "\t" + string.Format("{0:#.00}", ddoub2 - ddoub1) + "\t" + nRTran + "\t" + zg;

      }

      return ret;
    }

    /// <summary>
    /// ОБРАБОТЧИК КОММАНД
    /// ##############################################################################################
    /// ##############################################################################################
    /// ##############################################################################################
    /// ##############################################################################################
    /// ##############################################################################################
    /// </summary>

    [CommandMethod("PSM_STRETCH_X")]
    public void COMM_MOVE_STRAECH()
    {
      // Adds copies of the selected lines, polylines, texts, circles, ellipses and block
      // references with X multiplied by the factor and Y unchanged. The copies are then moved so
      // that the stretched selection starts at the picked point; the originals stay where they
      // are.
      Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
      Database dbase = doc.Database;


      PromptSelectionResult sel = doc.Editor.GetSelection();

      double dr = milevo.acad_Func.get_num("Укажите коэффициент растягивания");
      // A factor of 1 would only duplicate the selection, so the command stops there.
      if (dr == 1) return;

      Point3d PointTo = new Point3d(0, 0, 0);
      if (!milevo.acad_Func.get_pnt("Укажите точку вставки", ref PointTo)) return;
      List<Entity> newEnts = new List<Entity>();
      try
      {
        // Extents are taken from the originals before any copy is made; their minimum corner is
        // the reference for the final move.
        Autodesk.AutoCAD.DatabaseServices.Extents2d ext = psm_ovs.getRange(sel.Value.GetObjectIds(), doc);
        foreach (ObjectId id in sel.Value.GetObjectIds())
        {
          Entity ent1 = null;
          milevo.acad_Func.get_obj_ByID(id, doc, ref ent1);
          if (ent1 != null)
          {
            if (ent1 is Line)
            {
              Line newLine = ent1.Clone() as Line;

              // Only endpoint X is scaled, and lines keep their Z.
              newLine.StartPoint = new Point3d(newLine.StartPoint.X * dr, newLine.StartPoint.Y, newLine.StartPoint.Z);
              newLine.EndPoint = new Point3d(newLine.EndPoint.X * dr, newLine.EndPoint.Y, newLine.EndPoint.Z);
              newEnts.Add(newLine);
            }
            if (ent1 is Polyline)
            {
              Polyline newLine = ent1.Clone() as Polyline;
              for (int i = 0; i < newLine.NumberOfVertices; i++)
              {
                newLine.SetPointAt(i, new Point2d(newLine.GetPoint2dAt(i).X * dr, newLine.GetPoint2dAt(i).Y));
              }

              newEnts.Add(newLine);
            }
            if (ent1 is DBText)
            {
              DBText txt = ent1.Clone() as DBText;
              // For texts, circles, ellipses and block references only the insertion or centre
              // point moves, with Z set to 0, so sizes and radii stay the same.
              txt.Position = new Point3d(txt.Position.X * dr, txt.Position.Y, 0);

              newEnts.Add(txt);
            }
            if (ent1 is MText)
            {
              MText txt = ent1.Clone() as MText;


              txt.Location = new Point3d(txt.Location.X * dr, txt.Location.Y, 0);
              newEnts.Add(txt);
            }
            if (ent1 is Circle)
            {
              Circle txt = ent1.Clone() as Circle;


              txt.Center = new Point3d(txt.Center.X * dr, txt.Center.Y, 0);
              newEnts.Add(txt);
            }
            if (ent1 is Ellipse)
            {
              Ellipse txt = ent1.Clone() as Ellipse;


              txt.Center = new Point3d(txt.Center.X * dr, txt.Center.Y, 0);
              newEnts.Add(txt);
            }
            if (ent1 is BlockReference)
            {
              BlockReference txt = ent1.Clone() as BlockReference;
              txt.Position = new Point3d(txt.Position.X * dr, txt.Position.Y, 0);

              newEnts.Add(txt);
            }
          }
        }

        List<ObjectId> iids = new List<ObjectId>();
        milevo.acad_Func.add_Ents_ids(newEnts, ref iids);
        foreach (ObjectId id in iids)
        {
          Entity ent = null;
          milevo.acad_Func.get_obj_ByID(id, doc, ref ent);
          if (ent != null)
          {
            Extents3d z1 = ent.GeometricExtents;
            // Every copy is moved by the same vector so that the stretched image of the
            // selection's lower-left corner (its X times the factor) lands on the picked point.
            Point3d p1 = new Point3d(PointTo.X - ext.MinPoint.X * dr, PointTo.Y - ext.MinPoint.Y, 0);
            milevo.acad_Func.Move(id, p1);
          }
        }
      }
      catch
      {

      }
    }

    /// <summary>
    /// Расчет средней глубины для полилинии без сдвига
    /// </summary>
    [CommandMethod("PSM_METALL")]
    public void COMM_METALL()
    {
      // Takes every LWPOLYLINE. The last one with colour index 1 becomes the upper (red) line and
      // the last of any other colour the lower one, since depth is red Y minus lower Y.
      List<Entity> ents = new List<Entity>();
      milevo.acad_Func.get_Ents_criteria_type("LWPOLYLINE", ref ents);
      int bstep = (int)milevo.acad_Func.get_num("Шаг расчета средней глубины, 2,4,8,...");

      Entity PoliRed = null;
      Entity PoliBlue = null;
      foreach (Entity e in ents)
      {
        if (e.ColorIndex == 1) PoliRed = e;
        else PoliBlue = e;
      }
      if (PoliRed == null || PoliBlue == null) return;

      double maxY = PoliRed.GeometricExtents.MaxPoint.Y;
      double minY = PoliBlue.GeometricExtents.MinPoint.Y;

      // Sampling covers only the X range where both polylines overlap.
      double min1 = Math.Max(PoliBlue.GeometricExtents.MinPoint.X, PoliRed.GeometricExtents.MinPoint.X);
      double max2 = Math.Min(PoliBlue.GeometricExtents.MaxPoint.X, PoliRed.GeometricExtents.MaxPoint.X);
      double AddVal = 0.25;
      List<double> deps = new List<double>();
      // Depth is sampled every 0.25 along X by crossing a vertical line spanning minY..maxY with
      // both polylines. Positions where either crossing fails add no sample.
      for (double x = min1; x < max2; x = x + AddVal)
      {
        Line ln = new Line(new Point3d(x, minY, 0), new Point3d(x, maxY, 0));
        Point3d pRE = new Point3d(0, 0, 0);
        Point3d pB = new Point3d(0, 0, 0);
        if (milevo.acad_Func.cross_ent_pnt(ln, PoliRed, ref pRE))
          if (milevo.acad_Func.cross_ent_pnt(ln, PoliBlue, ref pB))
          {
            deps.Add(pRE.Y - pB.Y);
          }
      }
      List<LenData> ldt = new List<LenData>();
      double stepRash = 0;
      double dr = 0;
      double nnX = min1;
      double Xfff = min1;
      int kkk = 0;
      // Samples per averaging window; for example, a step of 2 gives 2 / 0.25 = 8 samples.
      int stepk = (int)(bstep / AddVal);
      for (int k = 0; k < deps.Count; k++)
      {
        dr = dr + deps[k];
        kkk++;
        // nnX advances 0.25 for each collected sample and gives the X at which a full window ends.
        nnX = nnX + AddVal;
        if (kkk == stepk)
        {
          kkk = 0;
          // The window's mean depth; for example, eight samples summing to 20 give 2.5.
          stepRash = dr / stepk;
          Point3d p1 = new Point3d(0, 0, 0);
          Point3d p2 = new Point3d(0, 0, 0);
          Line ln = new Line(new Point3d(nnX, minY, 0), new Point3d(nnX, maxY, 0));
          milevo.acad_Func.cross_ent_pnt(ln, PoliRed, ref p2);
          milevo.acad_Func.cross_ent_pnt(ln, PoliBlue, ref p1);

          // A vertical marker is drawn between the two lines at the end of the window.
          Line l1 = new Line(p1, p2);
          milevo.acad_Func.add_Ent(l1);

          DBText t = new DBText();
          // The label sits one step back from the window end, at the lower line's height.
          t.Position = new Point3d(nnX - bstep, p1.Y, 0);
          t.TextString = Math.Round(stepRash, 2).ToString();
          t.Height = 0.25;
          // Means above 3 get colour index 7 and the others 30.
          t.ColorIndex = stepRash > 3 ? 7 : 30;
          milevo.acad_Func.add_Ent(t);
          // Samples after the last full window are never averaged.
          dr = 0;
        }
      }

    }

    /// <summary>
    /// Тестовая комманда для координат полилинии
    /// </summary>
    [CommandMethod("PSM_TEST_GET_XY")]
    public void COMM_TEST_XY()
    {
      Entity poli = null;
      bool cl;
      milevo.acad_Func.get_ent("Укажите поли", out cl, out poli);
      if (poli is Polyline)
      {
        // The Y text is passed as the message box caption; the using block disposes the picked
        // Polyline object afterwards.
        using (Polyline pnew = poli as Polyline)
        {
          System.Windows.Forms.MessageBox.Show("x = " + pnew.GetPoint2dAt(0).X.ToString(), "y = " + pnew.GetPoint2dAt(0).Y.ToString());
        }
      }
    }

    [CommandMethod("PSM_TEST_10")]
    public void COMM_TEST_SEND()
    {
      mgdlc a = new mgdlc();
      // Gener_ID is asked for the ProcessorId property of the WMI Win32_Processor class; the
      // command shows its first 10 characters.
      string id = a.Gener_ID("Win32_Processor", "ProcessorId");

      string id06 = id.Substring(0, 10);
      System.Windows.Forms.MessageBox.Show(id06);
    }
    public static string COMM_TEST_SEND_06()
    {
      mgdlc a = new mgdlc();
      string id = a.Gener_ID("Win32_Processor", "ProcessorId");
      // The static variant returns the first 6 characters of the same value.
      return id.Substring(0, 6);
    }

    [CommandMethod("PSM_FROM_IMAGE")]
    public void PMS_ADD_FROM_IMAGE()
    {
      System.Windows.Forms.OpenFileDialog ofd2 = new System.Windows.Forms.OpenFileDialog();
      if (ofd2.ShowDialog() != System.Windows.Forms.DialogResult.OK) return;
      // The resulting block is meant to be 40 drawing units wide.
      int size = 40;
      string ext1 = System.IO.Path.GetExtension(ofd2.FileName).ToUpper();
      
      if (ext1 == ".JPG" || ext1 == ".BMP")
      {
        try
        {
          
          System.Drawing.Bitmap bmp = new System.Drawing.Bitmap(ofd2.FileName);
       
          List<Entity> ents = new List<Entity>();
        double wCoeff = size / bmp.Size.Width;
          double hCoeff =wCoeff;
          for (int i = 0; i < bmp.Size.Width; i++)
         {
              for (int h = 0; h < bmp.Size.Height; h++)
              {
                System.Drawing.Color pixColor = bmp.GetPixel(i, h);
                // A pixel is kept when red and green are below 240 and blue is below 255, so
                // near-white pixels are skipped.
                if (pixColor.R < 240 && pixColor.G < 240 && pixColor.B < 255)
                {
                  // ветка для работы с непрозрачным пикселом
                  double x = (double)i;
                  // Each kept pixel becomes a zero-length line in its own colour at (column,
                  // height − row), so the image stays upright with Y growing upwards.
                  double y = bmp.Size.Height - h;
                  Point3d p = new Point3d(x,y,0);
                  Line l = new Line(p, p);
                  l.Color = Color.FromRgb(pixColor.R, pixColor.G, pixColor.B);
                  l.LineWeight = LineWeight.LineWeight025;
                    ents.Add(l);
                }
              }
            }
        // Computed with a double divisor; for example, a 200-pixel-wide image gives 0.2, making
        // the block 40 units wide.
        double coeff = size/(double)bmp.Size.Width;
    CREATE_BLOCK_ELEMENTS(ref ents,"pridefen",new Point3d(0,0,0),coeff);
        }  
    catch(Exception exx)
{
          System.Windows.Forms.MessageBox.Show(exx.Message);
        }
      }
    }

    /// <summary>
    /// Комманда запуска импортера ПСП
    /// </summary>
    [CommandMethod("PSM_IMPORT_NETWORK")]
    public void PMS_IMPORT_NETWORK()
    {
      ReadXLS.FSpb_Convert azac = new ReadXLS.FSpb_Convert();
      azac.Show();
    }

    [CommandMethod("PSM_ZIP")]
    public void COMPRESS_PROPJECT()
    {
      psm_zip.Compress_TRGS(obmevel.psm_knl.psm_Global.psm_Vars.Treangles, obmevel.psm_knl.psm_Global.psm_Vars.mggtPiketsAll,false,14);
    }

    /// <summary>
    /// Назначить слою - текст объекта
    /// </summary>

    [CommandMethod("PSM_ENT_TO_LAYER")]
    public void PSM_ENT_LAEYR_RENAME()
    {
      while (L_RENAME()) ; 
    }

    /// <summary>
    /// Pairs one picked text with one picked polyline and moves the polyline to the text's layer.
    /// It returns false when a pick is cancelled or is the wrong type, which ends the loop in
    /// PSM_ENT_LAEYR_RENAME.
    /// </summary>
    public bool L_RENAME()
    {
      Entity txt = null;
      bool cl = false;
      milevo.acad_Func.get_ent("Укажите текст", out cl, out txt);
      if (!cl) return false;
      if (!(txt is DBText)) return false;

      Entity poli = null;
      cl = false;
      milevo.acad_Func.get_ent("Укажите текст", out cl, out poli);
      if (!cl) return false;
      if (!(poli is Polyline)) return false;

      milevo.acad_Func.SetLayer_ent(poli.ObjectId, txt.Layer);
      return true;

    }
  }
}
