/*
 * Loads route axes from a drawing file into a static in-memory list and answers which pipes
 * connect to a named manhole. load opens the file as a side database, get_Ids_PrTrs collects the
 * entities registered under a named dictionary, and each polyline is turned into a chain of
 * pikets. Routes whose xdata loads become Trassa objects in Trasses. Get_Connects then scans a
 * given list of routes for pipes whose visible left or right manhole matches the name, and gathers
 * them with elevations into one psmNodeData. load must run before Trasses is read, and each call
 * that gets past reading the file replaces the list.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using obmevel.psm_knl.psm_Kernel;
using milevo;

namespace psm_cfunc
{


    /// <summary>
    /// Holds the result of Get_Connects: the matched manhole data and each pipe connection found.
    /// Both constructors create connects empty, so callers can add to it without a null check.
    /// </summary>
    public class psmNodeData
    {
        public Point2d pos;
        public DataColdec dataCol;
        public List<ConnectInfo> connects;
        public psmNodeData()
        {
            this.connects = new List<ConnectInfo>();
        }
        public psmNodeData(Point2d p)
        {
            this.pos = p;
            this.connects = new List<ConnectInfo>();
        }
    }






    //Модель в памяти


    public static class ProjModel
    {
        /// <summary>
        /// Stays null until load has reached its assignment.
        /// </summary>
        public static List<Trassa> Trasses;
        
        //Возвращяет список всех коллекторов, подключающихся к колодцу с имененм NameCol
        public static psmNodeData Get_Connects(string NameCol, List<Trassa> trss)
        {
            // dataCol stays null when no pipe end matches, which callers use to detect a missing
            // manhole.
            psmNodeData res = new psmNodeData();
            

            foreach (Trassa t in trss)
            {
                // Routes whose TypeComm equals the heat-network value get one elevation type
                // label, and every other type gets the second.
                string str64 = t.TypeComm == "Теплосеть" ? "о.тр." : "н.тр.";
                List<Communic> list2 = new List<Communic>();



                ////Текущий коллектор принадлежит списку коллекторов текущей трассы
                foreach (Communic current in t.Trubs)
                {
                    if (current.IsColVis(false))
                    {
                        // Both names are trimmed, so surrounding spaces on either side do not
                        // prevent a match.
                        if (current.dtColLeft.Col_Number.Trim() == NameCol.Trim())
                        {
                            // When several pipes match, dataCol ends up holding the manhole data
                            // of the last match.
                            res.dataCol = current.dtColLeft;
                            // A pipe whose left end is the manhole is reported with its start
                            // elevation H1, and the preceding pipe, if any, with its end elevation.
                            res.connects.Add(new ConnectInfo(current, new descrH(current.AXE.H1.H, str64)));
                            Communic prev = current.GetPrevTrb(1);
                            if (prev != null)
                                res.connects.Add(new ConnectInfo(prev, new descrH(prev.AXE.GetBase().H1.H, str64)));
                        }
                    }
                    // Right ends are checked only for a pipe that has no next pipe, the last one
                    // in its chain.
                    if (current.GetNextTrb(1) == null)
                        if (current.IsColVis(true))
                            if (current.dtColRight.Col_Number.Trim() == NameCol.Trim())
                            {
                                res.dataCol = current.dtColRight;
                                res.connects.Add(new ConnectInfo(current, new descrH(current.AXE.GetBase().H1.H, str64)));
                                
                            }


                }

            }

            return res;
        }



        //Загружает все трассы проекта в память
        public static void load(string DwgFileName)
        {
            // Starts as null so that finally disposes only a database that was actually created.
            Database q = null;
            try
            {
                // ReadDwgFile reads the saved file from disk with sharing allowed, so unsaved
                // edits in an open drawing are not seen.
                q = new Database(false, true);
                q.ReadDwgFile(DwgFileName,  FileOpenMode.OpenForReadAndAllShare, false, null);

                List<Entity> xents = new List<Entity>();
                List<string> ids = get_Ids_PrTrs(q, ref xents);
                Trasses = new List<Trassa>();

                foreach(Entity ent in xents)
                {
                    // A non-polyline entity gives null from the as cast, the converter then
                    // returns null, and the entity is skipped.
                    piket p = acadnet_Primitive_Load_CoordPolyLine2D_FOR_TRASSA(ent as Polyline);
                    if (p != null)
                    {
                        Trassa t = new Trassa(0, 0, p);
                        t.SolutionName = ent.Layer;
                        t.PublicSolutionName = ent.Layer;

                        // A route is kept only when its xdata loads; project xrecord data is then
                        // loaded into it.
                        if (dwg_loader.acadnet_Trassa_GetXdata(ref t, ent, q))
                        {
                            dwg_loader.acadnet_Project_XRec_Load(ref t, ref q);
                            Trasses.Add(t);

                        }

                    }
                }

            }
            catch (Exception ex)
            {
                // Any exception is shown to the user and swallowed, so Trasses may be left partly
                // filled.
                MessageBox.Show(ex.Message);
            }
            finally
            {
                if (q != null)
                    q.Dispose();
            }
        }



        //Возвращает список ID всех трасс в типизированном массиве
        private static List<string> get_Ids_PrTrs(Database db, ref List<Entity> ents)
        {
            #region ListObjects
            string name1 = "PSM_TRASSES";
            List<string> ids = new List<string>();
            using (Transaction transaction = db.TransactionManager.StartTransaction())            
            {                
                DBDictionary box = (DBDictionary)transaction.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead, false);
                if (box.Contains(name1))
                {
                    DBDictionary box1 = (DBDictionary)transaction.GetObject(box.GetAt(name1), OpenMode.ForRead, false);
                    foreach (DBDictionaryEntry entry in box1)
                    {
                        // Dictionary keys are the axis handle with a prefix, for example
                        // "PSM_TRS_AXE2A3F" gives handle "2A3F".
                        string id = entry.Key.Replace("PSM_TRS_AXE", "");
                        Entity obj=null;
                        acad_Func.get_obj_ByHandle(id, db, ref obj);
                        // Entries whose handle no longer resolves to an entity are skipped.
                        if (obj != null)
                        {
                            ents.Add(obj);
                            ids.Add(id);
                        }
                    }
                }
                transaction.Commit();
            }
            #endregion
            return ids;
        }


        //Переводит объект 2дполилинию в объект ось трассы
        private static piket acadnet_Primitive_Load_CoordPolyLine2D_FOR_TRASSA(Polyline npl)
        {
            if (npl == null) return null;
            piket ax=null;
            int verticesCount = npl.NumberOfVertices;
            
            for (int i = 0; i < verticesCount; i++)
            {
                Point2d pt = npl.GetPoint2dAt(i);
                // The first vertex creates the head piket, and every later vertex is appended to
                // it in vertex order.
                if (i == 0)
                    ax = new piket(pt.X, pt.Y, null, null, null, null, "",false);
                else
                    ax.Add(new piket(pt.X, pt.Y, null, null, null, null, "", false));
            }
            // A polyline with zero vertices never creates a head, so it yields null.
            if (ax == null) return null;
            // The handle string has the same form as the handles collected by get_Ids_PrTrs.
            ax.ID = npl.Handle.ToString();//запоминаем ID
            return ax;
        }



    }
}
