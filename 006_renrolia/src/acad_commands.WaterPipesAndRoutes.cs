/*
 * Adds AutoCAD Civil 3D commands to the partial acad_commands class, along with the geometry and
 * drawing-reading helpers they share. The commands prompt through the active document's editor and
 * gather pipes, alignments, a surface or picked points. Three of them collect new lines, text or
 * polylines in a list and hand it to acad_Func.add_Ents. Pipe endpoints are compared in plan only,
 * with a 0.01 tolerance on X and Y. read_db and read_from_refernce call each other: read_db copies
 * model-space entities of one drawing into the caller's list, then follows that drawing's block
 * table to referenced files in the same folder. The read_db_files list stops a drawing from being
 * entered again while it is still being read higher up the chain.
 */
using System;
using System.IO;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices.Core ;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using System.Windows.Forms;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using Surface = Autodesk.Civil.DatabaseServices.Surface;
namespace renrolia
{
    partial class acad_commands
    {

        /// <summary>
        /// Explodes the block into a temporary collection and keeps a clone of the longest polyline
        /// among the pieces. It returns four points from that clone: vertex 0, the origin (0,0) as
        /// the second element, and the last two vertices. The block itself is not changed. Returns
        /// null when no piece is a polyline.
        /// </summary>
        public static Point2d[] get3pnt(BlockReference bref)
        {
            DBObjectCollection curvesOut = new DBObjectCollection();
            bref.Explode(curvesOut);
            object maxMA = null;
            double maxLEN = 0;

            Point2d Pnt = new Point2d(0, 0);

            foreach (Entity ent in curvesOut)
            {
                if (ent is Polyline)
                {
                    Polyline pline = ent as Polyline;
                    // The comparison is strict, so among polylines of equal length the first one
                    // found is kept. A zero-length polyline is never chosen, because maxLEN starts
                    // at 0.
                    if (pline.Length > maxLEN)
                    {
                        maxLEN = pline.Length;
                        maxMA = ent.Clone();
                    }
                }

            }
            if (maxMA != null)
            {
                Polyline maPl = maxMA as Polyline;
                bool for2 = false;
                if (for2)
                {
                    return new Point2d[]
                               {
                                   maPl.GetPoint2dAt(1),Pnt,maPl.GetPoint2dAt(maPl.NumberOfVertices-2)
                               };
                }
                else
                {
                    // kol is the index of the second-to-last vertex; for a six-vertex polyline it
                    // is 4, giving vertices 0, origin, 4 and 5.
                    int kol = maPl.NumberOfVertices - 2;
                    return new Point2d[]
                               {
                                   maPl.GetPoint2dAt(0),Pnt,maPl.GetPoint2dAt(kol),
                                   maPl.GetPoint2dAt(kol+1)
                               };
                }






            }
            else
            {

                return null;
            }

        }


        /// <summary>
        /// Tests the four end pairings in a fixed order (start–start, end–end, end–start,
        /// start–end) and stops at the first one that matches in plan. pConnect then takes t1's
        /// point, so its Z is t1's elevation. When nothing matches, pConnect keeps the value passed
        /// in and the result is false.
        /// </summary>
        bool IsConnect(Pipe t1, Pipe t2, ref Point3d pConnect )
        {
            if  (isEqalPnt2d(t1.StartPoint, t2.StartPoint, 0.01))
            {
                
                pConnect = t1.StartPoint;
                return true;
            }

            else if (isEqalPnt2d(t1.EndPoint, t2.EndPoint, 0.01))
            {
                pConnect = t1.EndPoint;
                return true;
            }

            else if (isEqalPnt2d(t1.EndPoint, t2.StartPoint, 0.01))
            {
                pConnect = t1.EndPoint;
                return true;
            }
            else if(isEqalPnt2d(t1.StartPoint, t2.EndPoint, 0.01))
            {
                pConnect = t1.StartPoint;
                return true;
            }
                
            return false;
        }

         /// <summary>
         /// Compares X and Y only and ignores Z; the bounds are inclusive. With the default 0.01,
         /// (1.000, 2.000) and (1.005, 1.995) count as equal, while (1.000, 2.000) and (1.020,
         /// 2.000) do not.
         /// </summary>
         bool isEqalPnt2d(Point3d p1, Point3d p2, double dopusk = 0.01)
        {
            return (Math.Abs(p1.X - p2.X) <= dopusk) && (Math.Abs(p1.Y - p2.Y) <= dopusk);
        }

        /// <summary>
        /// Asks for one well outline. For every pipe from get_pipes(false) and every entity that
        /// acadnet_select put into polys, the index from pipeInPolygone is passed to
        /// acadnet_pipe_edit_point together with the point where CrossP2d finds the pipe crossing
        /// that outline.
        /// </summary>
        [CommandMethod("PSM_CIVIL_VODA")]
        public void COMM_CIVIL_VODA()
        {
            List<Entity> polys = new List<Entity>();
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (doc == null) return ;
            bool ok = false;
            Entity ent = null;
            acad_Func.get_ent("Укажите контур колодца", out ok, out ent);
            if (!ok) return ;
            Database db = doc.Database;
            // The picked entity supplies only its layer name to the selection; the outlines
            // actually processed are whatever acadnet_select collects.
            acadnet_select(db, ent.Layer, PSM_PLY, "", ref polys);
            List<Pipe> pipes = get_pipes(false);
            foreach (Pipe p in pipes)
            {
                foreach (Entity pol in polys)
                {
                    // Each entity in polys is cast to Polyline here. An index of -1 skips this
                    // pipe and outline pair without calling CrossP2d.
                    int ind = pipeInPolygone(p, (Polyline)pol);
                    if (ind == -1) continue;
                    Point2d pnt = new Point2d(0, 0);
                    if (CrossP2d(p, pol, ref pnt))
                    {
                        acadnet_pipe_edit_point(p, ind, pnt, true);


                    }

                }

            }
            
            

        }

        [CommandMethod("PSM_CIVIL_LENS_1")]
        public void GET_LENS_1()
        {



        }
        /// <summary>
        /// Measures horizontal distances between successive picked points until a prompt is
        /// cancelled or fails. One FrmType instance is created up front and reused, so each pass
        /// updates the same form's LN.
        /// </summary>
        [CommandMethod("PSM_CIVIL_LENS")]
        public void GET_LENS()
        {
            psm_civil.FrmType frm = new psm_civil.FrmType();
             
            double x = 0, y = 0;
            bool ok = GET_POINT("Укажите первую точку", ref x, ref y);
            if (!ok) return;
            Point2d pn1 = new Point2d(x, y);
            while (true)
            {
                double x1 = 0, y1 = 0;
                ok = GET_POINT("Укажите следующую точку", ref x1, ref y1);
                if (!ok) return;
                Point2d pn2 = new Point2d(x1, y1);
                // The line runs from the previous point to the new point's X at the previous
                // point's Y, so only the horizontal component is drawn. Picking (10,5) and then
                // (13,9) draws (10,5,0)–(13,5,0) and sets LN to 3.
                Line l = new Line(new Point3d(pn1.X, pn1.Y, 0), new Point3d(pn2.X, pn1.Y, 0));
                l.LineWeight = LineWeight.LineWeight040;
                l.ColorIndex = 21;
                // Each segment is written out as soon as it is made, so segments from earlier
                // passes stay in the drawing when a later prompt is cancelled.
                acad_Func.add_Ents(new List<Entity>() { l }, "");

                frm.LN = Math.Abs(pn1.X - pn2.X);
                
            try
            {
                // If showing the form throws, the command ends; the line for this pass has already
                // been added.
                frm.Show();
            }
            catch{ return; }
                // The new point becomes the start of the next segment, so segments chain end to
                // start.
                pn1 = new Point2d(x1, y1);
            }
        }

        /// <summary>
        /// Fills x and y from a picked point and returns true only when the prompt status is OK; Z
        /// is dropped. On cancel, any other status, a missing document or an exception, it returns
        /// false and leaves x and y as they were.
        /// </summary>
        public bool GET_POINT(string msg, ref double x, ref double y)
        {
             try
            {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (doc == null) return false;
            PromptPointOptions ppo = new PromptPointOptions("\n"+msg+": ");
            PromptPointResult ppr = doc.Editor.GetPoint(ppo);
            if (ppr.Status == PromptStatus.OK)
            {


                x = ppr.Value.X;
                y = ppr.Value.Y;
                return true;

            }
            else
            {
                if (ppr.Status == PromptStatus.Cancel)
                {
                    return false;


                }
                return false;
            }
            }
             catch { return false; }
        }
        public DBText CreateText(Point3d p, string s, double htxt)
        {
            return new DBText() { Position = p, TextString = s, Height = htxt };
            
        }
        /// <summary>
        /// Looks through trbs for the first other entry whose p1 or p2 coincides in plan with
        /// either end of trb, using Point2d.Equals. An endpoint whose Z is -999 is passed over. A
        /// matching endpoint gets its Z set to -999 and adds 1 to k. Both ends of that entry are
        /// checked before returning, so k grows by 0, 1 or 2 per call.
        /// </summary>
        public bool Find_civil_ConnectTrb(trbdata trb, List<trbdata> trbs, ref int k)
        {
            Point2d P1, P2;
            P1 = new Point2d(trb.p1.X, trb.p1.Y);
            P2 = new Point2d(trb.p2.X, trb.p2.Y);
            int cnt = 0;
            bool res = false;
            for (int i = 0; i < trbs.Count; i++)
            {
                trbdata tt = (trbdata)trbs[i];
                // The entry equal to trb is not compared with itself.
                if (trb.Equals((object)tt)) continue;
                Point2d t1, t2;

                t1 = new Point2d(tt.p1.X, tt.p1.Y);
                t2 = new Point2d(tt.p2.X, tt.p2.Y);

                // A Z of -999 is the marker written below for an endpoint that has already
                // matched.
                if (tt.p1.Z != -999)
                {
                    if (t1.Equals((object)P1) || t1.Equals((object)P2))
                    {
                        tt.p1 = new Point3d(tt.p1.X, tt.p1.Y, -999);
                        k = k + 1;
                        cnt++;
                    }
                }
                if (tt.p2.Z != -999)
                {
                    if (t2.Equals((object)P1) || t2.Equals((object)P2))
                    {
                        tt.p2 = new Point3d(tt.p2.X, tt.p2.Y, -999);
                        k = k + 1;
                        cnt++;
                    }
                }


                // cnt becomes nonzero only in the entry that matched, so the search stops after
                // the first entry with any match.
                if (cnt > 0) return res;
            }
            return res;



            
        }
        /// <summary>
        /// Builds a block reference to block definition id at pos, with scale sc on X, Y and Z. It
        /// is not added to any database here. Null comes back if construction throws.
        /// </summary>
        public BlockReference acadnet_Create_BlockReference(ObjectId id, Point3d pos, double sc)
        {
           try
            {
           return new BlockReference(pos, id) { ScaleFactors = new Autodesk.AutoCAD.Geometry.Scale3d(sc, sc, sc) };
           
            
            }
           catch 
            {
                return null;
            
            }
            
            
        }


        /// <summary>
        /// Labels both ends of every pipe in model space. Each label is a leader line from the
        /// point plus four text rows: the point's X, Y and Z, and the elevation h read from the
        /// picked surface at that X and Y.
        /// </summary>
        [CommandMethod("PSM_CIVIL_TRUBA")]
        public void COMM_GET_DATA()
        {
            Entity ent;
            bool ok4 = false;
            ObjectId id= get_ent("Укажите поверхность-tin", out ok4, out ent);
            // Nothing is done unless a Civil surface is picked.
            if (ent == null) return;
             if (!(ent is Surface))
             {
                 return;
             }
             Surface sur = (Surface)ent;
            List<Entity> ents = new List<Entity>();
            // htxt is both the text height and the spacing between rows; dist1 is how far the
            // label block sits from the point on each axis.
            double htxt = 1;
            double dist1 = 7;
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database db = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {

                // Model space is only read here; the new entities collect in ents and are added
                // after this transaction ends.
                BlockTableRecord btr = (BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead);

                foreach (ObjectId id2 in btr)
                {
                   
                    Entity ent2 = (Entity)tr.GetObject(id2, OpenMode.ForRead);
                    if (ent2 is Pipe)
                    {

                        Point3d[] pnts = new Point3d[] { (ent2 as Pipe).StartPoint, (ent2 as Pipe).EndPoint };
                        for (int i = 0; i < pnts.Length; i++)
                        {
                            double h = 0;
                            getH_formSurface(out h, sur, pnts[i].X, pnts[i].Y);



                            // Each value is multiplied by 1000 and truncated toward zero by the
                            // int cast. The format item {00000} is index 0 with no format string,
                            // so it prints the plain integer: 123.4567 becomes 123456 and -1.2345
                            // becomes -1234.
                            string[] strs = new string[] {                                
                                "ось.X = "+string.Format("{00000}",(int)(pnts[i].X*1000)),
                                "ось.Y = "+string.Format("{00000}",(int)(pnts[i].Y*1000) ),
                                "ось.Z = "+string.Format("{00000}",(int)(pnts[i].Z*1000)),
                                "СПОЗУ.Z = "+string.Format("{00000}",(int)(h*1000))
                           };
                            // The leader is drawn at Z 0, running diagonally by dist1 on both
                            // axes; for example, from (100,200) to (107,207).
                            Line l = new Line(new Point3d(pnts[i].X, pnts[i].Y, 0), new Point3d(pnts[i].X + dist1, pnts[i].Y + dist1, 0));
                            ents.Add(l);
                            for (int i2 = 0; i2 < strs.Length; i2++)
                            {
                                // Rows step down by htxt from dist1 + 0.2 above the point. With
                                // htxt 1 and dist1 7, the four rows sit at Y + 7.2, 6.2, 5.2 and
                                // 4.2, each at X + 7.
                                Point3d p21 = new Point3d(pnts[i].X + dist1, pnts[i].Y + dist1 - i2 * htxt + 0.2, 0);
                                DBText ttt = CreateText(p21, strs[i2], htxt);
                                ents.Add(ttt);
                            }
                        }












                    }
                }
                tr.Commit();

            }
            acad_Func.add_Ents(ents, "");
        }

        /// <summary>
        /// First reports the total number of profile views across all alignments. Then, in a second
        /// transaction, it copies each alignment's polyline onto a layer named _PSM_ plus the
        /// alignment name, and adds those copies to the drawing at the end.
        /// </summary>
        [CommandMethod("PSM_CIVIL_TRS_2D")]
        public void COMM_MAKE_TRS()
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            CivilDocument cDoc = CivilDocument.GetCivilDocument(db);
            DBObjectCollection cols = new DBObjectCollection();
            // tinIds and myC both hold the drawing's alignment ids.
            ObjectIdCollection tinIds = cDoc.GetAlignmentIds();
            int i = 0;
            
             

           
            ObjectIdCollection myC = cDoc.GetAlignmentIds();

            using (Transaction tr = db.TransactionManager.StartTransaction())
            {

                foreach (ObjectId id in myC)
                {

                    DBObject ent = tr.GetObject(id, OpenMode.ForRead);
                    if (ent is Alignment) i += (ent as Alignment).GetProfileViewIds().Count;
                }
                MessageBox.Show("Видов профилей:" + i.ToString());
            }
           List<Entity> polRoad = new List<Entity>();
            CivTrs.Clear();
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {


                foreach (ObjectId id in tinIds)
                {


                    Alignment Ali = (Alignment)tr.GetObject(id, OpenMode.ForRead);
                    //получим полилинию трассы

                    ObjectId poid = Ali.GetPolyline();

                    // The polyline from GetPolyline is opened read-only and cloned. Only the clone
                    // gets the _PSM_ layer, and it is left out when acadnet_Add_laeyer returns
                    // null.
                    Polyline pol = (Polyline)tr.GetObject(poid, OpenMode.ForRead);
                    if (pol != null)
                    {
                        Polyline pol2 = (Polyline)pol.Clone();
                        
                        string lay = acad_Func.acadnet_Add_laeyer("_PSM_" + Ali.Name);
                        if (lay != null)
                        {
                            
                            pol2.Layer = lay;
                            polRoad.Add(pol2);
                        }


                        
                    
                    }
                    // Each alignment entity's sub-entities are read by index; for straight-line
                    // ones, the start point is turned into a station and offset along Ali.
                    foreach (AlignmentEntity aliEnt in Ali.Entities)
                    {
                        
                        int c = aliEnt.SubEntityCount;
                        for (int j = 0; j < c; j++)
                        {
                        AlignmentSubEntity baseSub = aliEnt[j];
                       
                        
                        
                        if (baseSub.SubEntityType == AlignmentSubEntityType.Line)
                        {
                            AlignmentSubEntityLine line = baseSub as AlignmentSubEntityLine;
                            Point2d p1 = line.StartPoint;
                            Point2d p2 = line.EndPoint;
                            double sta1 = line.StartStation, sta2 = line.EndStation;


                             double St1 = 0, Off1 = 0;
                            Ali.StationOffset(p1.X, p1.Y, ref St1, ref Off1);
                        }
                        

                        }

                       


                    }
                    
                    

                }
               



                


                 


                        tr.Commit();
             
            }
      
      
         

               acad_Func.add_Ents(polRoad, "");
            
            
          
         }
        /// <summary>
        /// Flattens ent into ents. A block reference is exploded and each piece is handled again by
        /// this method, so nested blocks at any depth end up as plain entities; anything else is
        /// added as a clone. If exploding or a nested step throws, the exception is swallowed and
        /// the pieces already added stay in ents.
        /// </summary>
        public void _load_ents(Entity ent, ref List<Entity> ents)
        {
            if (ent is BlockReference)
                {
                    try
                    {
                        BlockReference lBlkRef = (BlockReference)ent;
                        DBObjectCollection curvesOut = new DBObjectCollection();
                        lBlkRef.Explode(curvesOut);
                        if (curvesOut != null)
                        {



                            foreach (DBObject dbo in curvesOut)
                            {
                                Entity ent2 = (Entity)dbo;
                                _load_ents(ent2 as Entity, ref ents);
                            }


                        }
                    }
                    catch { }

                }
            else
            ents.Add((Entity)ent.Clone());
            
        }
        /// <summary>
        /// Opens fullFileName as a separate database. For each block table record, it looks in
        /// fullFileName's folder for a file with the same name as the record's PathName, and reads
        /// each one found through read_db with layer filter "*" and no type filter. Only the
        /// file-name part of PathName is used.
        /// </summary>
        public void read_from_refernce(string fullFileName, ref List<Entity> ents)
        {
            // A null list ends the call before the file is opened.
            if (ents == null) return;
            Database destDb = new Database(false, true);
            //читаем файл
            destDb.ReadDwgFile(fullFileName, FileShare.Read, false, null);
            string directory = Path.GetDirectoryName(fullFileName);

            ObjectId curblockid = destDb.BlockTableId;
            BlockTableRecord btr = null;
            using (Transaction trans = destDb.TransactionManager.StartTransaction())
            {
                using (BlockTable bt = curblockid.GetObject(OpenMode.ForRead) as BlockTable)
                {
                    foreach (ObjectId id in bt)
                    {
                        using (btr = id.GetObject(OpenMode.ForRead) as BlockTableRecord)
                        {
                        // A record with an empty PathName gives the folder itself plus a
                        // backslash, which File.Exists rejects.
                        string path = directory + "\\" + Path.GetFileName(btr.PathName);
                        if (File.Exists(path))
                        {
                            int c = ents.Count;
                            // Every reference found is read into the same list. A reference that
                            // points back to a drawing still being read is skipped by read_db.
                            read_db(path, "*", "", ref ents);

                        }
                        }
                    }

                }
                trans.Commit();
            }



        }
        /// <summary>Drawings read_db is reading now: the one asked for and the references followed from it.</summary>
        List<string> read_db_files = new List<string>();
        /// <summary>
        /// Appends clones of the model-space entities of drawing fn to ents, filtered by TypeObj
        /// and SpecSloy, and then follows fn's references through read_from_refernce.
        /// </summary>
        public void read_db(string fn, string SpecSloy, string TypeObj, ref List<Entity> ents)
        {
            // A drawing that references itself, or one that references it back, is not read again.
            if (read_db_files.Contains(fn)) return;
            read_db_files.Add(fn);
            Database destDb = new Database(false, true);
            try
            {
                
                destDb.ReadDwgFile(fn, FileShare.Read, false, null);

                using (Transaction trans = destDb.TransactionManager.StartTransaction())
                {
                    BlockTableRecord curSpace = (BlockTableRecord)trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(destDb), OpenMode.ForRead);
                 
                    foreach (ObjectId idEnt in curSpace)
                    {
                        Entity ent = (Entity)trans.GetObject(idEnt, OpenMode.ForRead);
                        // An empty TypeObj takes every entity, with block references flattened by
                        // _load_ents; SpecSloy is not used in that case.
                        if (TypeObj == "")
                        {
                            _load_ents(ent, ref ents);
                        }
                        else
                        {
                            // TypeObj is upper-cased before it is compared with PSM_BRF, PSM_LIN
                            // and PSM_CIR. Block references taken here are cloned whole, not
                            // exploded.
                            if (TypeObj.ToUpper() == PSM_BRF)
                            {
                                if (ent is BlockReference)
                                {
                                    try
                                    {

                                        ents.Add((Entity)ent.Clone());
                                    }
                                    catch { }

                                }



                            }
                            if (TypeObj.ToUpper() == PSM_LIN)
                            {
                                if (ent is Line)
                                {
                                    // Lines on layer A-FLOR-____-OTLN are left out. Other lines
                                    // are kept when their layer name contains SpecSloy or SpecSloy
                                    // is "*". Polylines below are taken from every layer.
                                    if (ent.Layer != "A-FLOR-____-OTLN")
                                        if ((ent.Layer.IndexOf(SpecSloy) != -1 || SpecSloy == "*")) ents.Add((Entity)ent.Clone());
                                }
                                if (ent is Polyline)
                                {

                                    ents.Add((Entity)ent.Clone());

                                }
                            }
                            if (TypeObj.ToUpper() == PSM_CIR)
                            {
                                if (ent is Autodesk.AutoCAD.DatabaseServices.Circle)
                                {
                                    // This is only a substring test: "*" is not a wildcard here.
                                    // An empty SpecSloy matches every layer, because IndexOf of an
                                    // empty string returns 0.
                                    if (ent.Layer.IndexOf(SpecSloy) != -1) ents.Add((Entity)ent.Clone());
                                }
                            }

                        }
                    }
                    trans.Commit();

                }
                // CloseInput(true) loads the rest of the file into memory and releases it before
                // read_from_refernce opens the same file again by name.
                destDb.CloseInput(true);
                // References are followed only after this drawing's own entities have been added,
                // so their entities come after them in ents.
                read_from_refernce(fn, ref ents);
              
            }
            catch { destDb.Dispose(); }
            // fn leaves the list whether or not reading failed. A later, separate call can
            // therefore read it again, and a drawing reached through two different references is
            // read once along each path.
            read_db_files.Remove(fn);
        }



    }
}
