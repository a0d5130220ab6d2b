/*
 * Adds AutoCAD commands that work with Civil 3D TIN surfaces. One command draws a small circle at
 * each surface vertex and copies the polylines of the surface's plan border into model space.
 * Another builds a surface named "test" from selected objects used as breaklines and reports its
 * triangle count. A third redraws each triangle as a 3D face through getpoverh. Helpers test
 * whether an entity is a TinSurface and read the elevation at an XY point. The rest of the partial
 * class holds shared lists, a table of values, static fields and small data holder types.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using obmevel.psm_knl;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace renrolia {
partial class acad_commands
{
    /// <summary>
    /// get_ent is given a prompt and reports success through result; when result is false nothing
    /// is drawn. Circles and border copies share one transaction. Commit runs after the catch, so
    /// circles appended before an exception in the border step stay in the drawing while the
    /// message box shows the error.
    /// </summary>
    [CommandMethod("PSM_CIVIL_GET_KONTUR")]
    public void COMM_GET_KONTUR()
    {
        bool result;
        Autodesk.AutoCAD.DatabaseServices.Entity entity=null;
        ObjectId _world = get_ent("Укажите поверхность", out result, out entity);
        if (result)
        {
            Database acDb = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            
            using (DocumentLock doclck = doc.LockDocument())
            {
                using (Transaction acTrans = acDb.TransactionManager.StartTransaction())
                {

                    // The as cast gives null when the picked object is not a TinSurface; the
                    // exception that ExtractBorder then raises is caught below and its message
                    // shown.
                    TinSurface tin = acTrans.GetObject(_world, OpenMode.ForWrite) as TinSurface;
                    try
                    {                        
                        ObjectIdCollection tinborder = tin.ExtractBorder(Autodesk.Civil.SurfaceExtractionSettingsType.Plan);

                        BlockTable acBlkTbl;
                        acBlkTbl = acTrans.GetObject(acDb.BlockTableId, OpenMode.ForWrite) as BlockTable;

                        // Open the Block table record Model space for write
                        BlockTableRecord acBlkTblRec;
                        acBlkTblRec = acTrans.GetObject(acBlkTbl[BlockTableRecord.ModelSpace],OpenMode.ForWrite) as BlockTableRecord;

                        // Each vertex gets a circle of radius 0.2 with normal +Z, centred at the
                        // vertex's full 3D location. A vertex at (100, 50, 12.3) gives a flat
                        // circle lying in the plane Z = 12.3.
                        foreach (TinSurfaceVertex v in tin.Vertices )
                        {
                            Circle c = new Circle(new Point3d(v.Location.X,v.Location.Y,v.Location.Z),new Vector3d(0,0,1),0.2);
                            ObjectId acObjId = acBlkTblRec.AppendEntity(c);

                            // Add the new object to the transaction
                            acTrans.AddNewlyCreatedDBObject(c, true);
                            c.Dispose();
                        }



                        foreach (ObjectId id in tinborder)
                        {
                            // Each border id is read back as a Polyline3d; an id of another entity
                            // type gives null here, and Clone then throws into the catch.
                            Polyline3d pl = id.GetObject(OpenMode.ForRead) as Polyline3d;
                            // Clone returns a new entity not yet in the database; it must be
                            // appended to model space and registered with the transaction before
                            // Commit, which the next two lines do.
                            Autodesk.AutoCAD.DatabaseServices.Entity acEnt3dPoly = pl.Clone() as Autodesk.AutoCAD.DatabaseServices.Entity;
                            ObjectId acObjId = acBlkTblRec.AppendEntity(acEnt3dPoly);
                            acTrans.AddNewlyCreatedDBObject(acEnt3dPoly, true);
                        }
                    }
                    catch (System.Exception ex)
                    {
                        MessageBox.Show(ex.Message);
                    }
                    acTrans.Commit();
                }
            }
        }
    }
    /// <summary>
    /// Every selected object is added as a standard breakline of a new surface named "test". The
    /// number of triangles is then shown in a message box.
    /// </summary>
    [CommandMethod("PSM_CIVIL_MAKE_TRG")]
    public void SurfaceBreaklines()
    {
        Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
        
        Editor editor = doc.Editor;
        PromptEntityOptions param = new PromptEntityOptions("\nВыберите объекты: ");
        // GetSelection is called without options, so the editor's default prompt is shown. Any
        // status other than OK, such as a cancel, returns before a transaction starts.
        PromptSelectionResult res = editor.GetSelection();

        if (res.Status != PromptStatus.OK) return;

        ObjectId[] ids = res.Value.GetObjectIds();



        using (Transaction ts = doc.Database.TransactionManager.StartTransaction())
        {


            // Create adds the surface to the database and returns its id. The next line's
            // id.GetObject opens it through the top transaction, so it must run inside ts.
            ObjectId sid = TinSurface.Create(doc.Database, "test");



            TinSurface surface = sid.GetObject(OpenMode.ForWrite) as TinSurface;
            surface.BreaklinesDefinition.AddStandardBreaklines(new ObjectIdCollection(ids), 10, 5, 5.0, 0);

            
            try
            {

                // Reading the triangles sits in try so that a failure shows its message and
                // ts.Commit still runs, keeping the new surface and its breaklines.
                TinSurfaceTriangleCollection coll = surface.GetTriangles(false);

                MessageBox.Show("Trgs.Count = "+coll.Count);

            }
            catch (System.Exception ex)
            {
                MessageBox.Show(ex.Message);
            }

            ts.Commit();
        }

    }
    /// <summary>
    /// After a successful pick, the active database and the picked id are passed to getpoverh,
    /// which does all the drawing.
    /// </summary>
    [CommandMethod("PSM_CIVIL_GET_TRG")]
    public void COMM_GET_TRG()
    {
        bool result;
        Autodesk.AutoCAD.DatabaseServices.Entity entity=null;
        ObjectId _world = get_ent("Укажите поверхность", out result, out entity);
        if (result)
        {
            Database acDb = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
            getpoverh(acDb, _world);
        }
    }


		
    
    #region Civil 3d functions

    

    /// <summary>
    /// Returns true for a TinSurface or any subclass of it. Any other entity, and a null reference,
    /// gives false.
    /// </summary>
    public bool civ_IsTIN(Autodesk.AutoCAD.DatabaseServices.Entity ent)
    {
      if (ent is Autodesk.Civil.DatabaseServices.TinSurface)      
        return true;
      else
        return false;
    
    }


    /// <summary>
    /// On success H holds the surface elevation at (x, y) and the result is true. When the entity
    /// is not a TinSurface, or the lookup throws at that point, the exception is swallowed, H stays
    /// 0 and the result is false. Callers must check the return value before using H.
    /// </summary>
    public bool getH_formSurface(out double  H, Autodesk.AutoCAD.DatabaseServices.Entity pov, double x, double y)
    {

        H = 0;

        try
        {

            H = (pov as TinSurface).FindElevationAtXY(x, y);
            return true;

        }
        catch 
        {

        }

        return false;
    }


        /// <summary>
        /// All faces are added in one transaction. An exception anywhere inside leaves the using
        /// block before Commit and is swallowed by the outer catch, so the transaction ends
        /// uncommitted and no face from that run stays.
        /// </summary>
        public void getpoverh(Database db, ObjectId surfaceId)
        {

            try
            {
                Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

                using (DocumentLock doclck = doc.LockDocument())
                {
                    using (Transaction tr = db.TransactionManager.StartTransaction())
                    {

                        TinSurface surface = tr.GetObject(surfaceId, OpenMode.ForRead) as TinSurface;
                        TinSurfaceTriangleCollection coll = surface.GetTriangles(false);
                        // An empty triangle collection draws nothing but still reaches Commit.
                        if (coll.Count > 0)
                        {
                            foreach (TinSurfaceTriangle trg in coll)
                            {
                                // The three corners come from the triangle's vertices in the order
                                // Vertex1, Vertex2, Vertex3.
                                Point3d[] ps = new Point3d[] { trg.Vertex1.Location, trg.Vertex2.Location, trg.Vertex3.Location };



                                Face f = new Face();

                                if (f != null)
                                {
                                    // A Face has four corners; repeating the first vertex as the
                                    // fourth makes it a triangle. Triangle A, B, C gives corners
                                    // A, B, C, A.
                                    f.SetVertexAt(0, ps[0]);
                                    f.SetVertexAt(1, ps[1]);
                                    f.SetVertexAt(2, ps[2]);
                                    f.SetVertexAt(3, ps[0]);

                                    BlockTable acBlkTbl;
                                    acBlkTbl = tr.GetObject(db.BlockTableId, OpenMode.ForWrite) as BlockTable;

                                    // Open the Block table record Model space for write
                                    BlockTableRecord acBlkTblRec;
                                    acBlkTblRec = tr.GetObject(acBlkTbl[BlockTableRecord.ModelSpace],
                                                                    OpenMode.ForWrite) as BlockTableRecord;

                                    ObjectId acObjId = acBlkTblRec.AppendEntity(f);

                                    // Add the new object to the transaction
                                    tr.AddNewlyCreatedDBObject(f, true);
                                    f.Dispose();
                                }


                            }
                        }

                        tr.Commit();
                    }
                }

            }
            catch
            {

            }

        }

        #endregion

        /// <summary>
        /// Per-instance list of UCH_SUMM counters, each filled through AddSumm.
        /// </summary>
        public List<UCH_SUMM> us = new List<UCH_SUMM>();

        /// <summary>
        /// Six ascending values from 1 to 5; the step is 0.5 only between 1 and 2 and 1 afterwards.
        /// </summary>
        double[] upor_glubins = new double[] { 1, 1.5, 2, 3, 4, 5 };


        /// <summary>
        /// One Civ_Trassa per alignment, each holding the pipes grouped under it by addTruba.
        /// </summary>
        public List<Civ_Trassa> CivTrs = new List<Civ_Trassa>();

        public acad_commands()
        {

        }

        

        /// <summary>
        /// Static, so one value is shared by every instance of acad_commands; it starts as null.
        /// </summary>
        private static DrawableOverrule _overrule = null;

        /// <summary>
        /// Pairs a list of MYLINE entries with one 2D point, cnt.
        /// </summary>
        public class DataDraw
        {
            public List<MYLINE> list;
            public Point2d cnt;
        }

        /// <summary>
        /// Static string lists, shared by every instance of the class for the whole session.
        /// </summary>
        public static List<string> GetMLinesNorm = new List<string>();
        public static List<string> GetMLinesUP = new List<string>();

        /// <summary>
        /// Holds a running length for one diameter under a key. lens starts at 0 and addlen adds to
        /// it: addlen(12.5) followed by addlen(7.5) leaves 20.
        /// </summary>
        public class PipesLens
        {
            public int dia;
            public double lens;
            public string key;

            public PipesLens(int d, string _key)
            {
                dia = d;
                key = _key;
            }

            public void addlen(double L)
            {
                lens += L;
            }
        }
        /// <summary>
        /// Counters for one named item, all starting at zero and raised only by AddSumm.
        /// </summary>
        public class UCH_SUMM
        {
            public string Name;
            public int vg20;
            public int vd08;
            public int kl20;
            public int indv;

            public UCH_SUMM(string name)
            {
                Name = name;
            }

            public void AddSumm(string type)
            {
                // The checks are independent. A type matching none of the constants changes no
                // counter; the 15 variants count under the 20 names, as in the overall totals.
                if (type == TYPE_INDIV)
                    indv++;
                if (type == TYPE_VD_08)
                    vd08++;
                if (type == TYPE_KL_20 || type == TYPE_KL_15)
                    kl20++;

                if (type == TYPE_VG_20 || type == TYPE_VG_15)
                    vg20++;
            }
        }

        /// <summary>
        /// Holds two 3D points. The constructor builds each one anew from its X, Y, Z coordinate
        /// array.
        /// </summary>
        public struct trbdata
        {
            public Autodesk.AutoCAD.Geometry.Point3d p1;
            public Autodesk.AutoCAD.Geometry.Point3d p2;

            public trbdata(Autodesk.AutoCAD.Geometry.Point3d _p1, Autodesk.AutoCAD.Geometry.Point3d _p2) 
            {
                p1= new Point3d(_p1.ToArray());
                p2 = new Point3d(_p2.ToArray());
            }

        }

        /// <summary>
        /// Static and starts as null, so one value is shared by every instance of the class.
        /// </summary>
        public static obmevel.psm_knl.psm_Kernel.piket OldLoc = null;

        /// <summary>
        /// Groups the Civil 3D pipes belonging to one alignment. The list starts empty and is
        /// filled in the order addTruba accepts pipes.
        /// </summary>
        public class Civ_Trassa
        {
            public List<Autodesk.Civil.DatabaseServices.Pipe> pipes;
            public Autodesk.Civil.DatabaseServices.Alignment trassa;

            public Civ_Trassa(Autodesk.Civil.DatabaseServices.Alignment trs)
            {
                trassa = trs;
                pipes = new List<Autodesk.Civil.DatabaseServices.Pipe>();
            }

            public void addTruba(Autodesk.Civil.DatabaseServices.Pipe pp)
            {
                // A pipe is kept only when its reference alignment is this alignment. Any
                // other pipe is dropped silently.
                if (pp.RefAlignmentId == trassa.ObjectId)
                    pipes.Add(pp);

            }
        }

        /// <summary>
        /// Pairs a string Num with a double Rot.
        /// </summary>
        private struct Rotation_col
        {
            public string Num;
            public double Rot;
            public Rotation_col(string _Num, double _Rot)
            {
                Rot = _Rot;
                Num = _Num;
            }
        }
        /// <summary>
        /// Holds a block reference with its Num string and its Ustie value. The constructor takes
        /// them in the order n, b, u, which differs from the order of the fields.
        /// </summary>
        public class MY_SKV
        {
            public double Ustie;
            public BlockReference blkref;
            public string Num;
            public MY_SKV(string n, BlockReference b, double u)
            {
                Num = n;
                Ustie = u;
                blkref = b;
            }
        }
        /// <summary>
        /// Pairs a Line with the string sloy.
        /// </summary>
        public struct MYLINE
        {
            public string sloy;
            public Line ln;
        }
    }
  
}
