/*
 * AutoCAD commands and helpers for the sewer scheme calculation. PSM_KAN_SCH_CALC builds a fresh
 * psm_Shema, loads, calculates and draws it, and keeps it in sh. PSM_KAN_SCH_EDIT opens the
 * dialog, which reads that same sh, so it shows nothing until a calculation has run. A flow's
 * design discharge and its hStok are stored as extended data on its drawing entity under the
 * XD_NAME_POTOK application name. The remaining helpers rotate, move or hatch entities.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using System.Windows.Forms;
using psm_cfunc;
using Autodesk.AutoCAD.Geometry;

using obmevel.psm_knl;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;
using Autodesk.AutoCAD.EditorInput;
using milevo;
namespace psm_sch
{
    public static class psm_console
    {
        /// <summary>
        /// Used as the xdata application name for both writing and reading, so the two must stay
        /// equal.
        /// </summary>
        public const string XD_NAME_POTOK = "Расчетный участок сети канализации";
        public const string T_LOT = "лот.";
        /// <summary>
        /// минимальный заглубление колодца
        /// </summary>
        public const double MinGlub = 1.1;
        /// <summary>
        /// шаг по ув наклона
        /// </summary>
        public const double stepI = 0.0005;
        /// <summary>
        /// Значение ошибки для функции LineNewH (плохая глубина)
        /// </summary>
        public const double hErrVal = -10d;
        /// <summary>
        /// Диаметр по умолчанию
        /// </summary>
        public const double defDiam = 150;
        /// <summary>
        /// Начальная глубина
        /// </summary>
        public const double StartGl = 1.8;

        /// <summary>
        /// Stays null until PSM_KAN_SCH_CALC has run; each run replaces it.
        /// </summary>
        public static psm_Shema sh;

        public const string SDR_11 = "SDR 11";
        public const string SDR_17 = "SDR 17";

        public const string MAT_HI_C_STELL = "Чугун";
        /// <summary>
        /// Запись Xdta
        /// </summary>
        /// <param name="pot"></param>
        /// <param name="Q"></param>
        public static void acadnet_Potok_Xdata_Write(Potok pot,double Q)
        {
            // DXF group codes: 1001 application name, 1000 string, 1040 real. Q goes under the
            // string code and hStok under the real code, and the reader takes Q back from index 1.
            int[] codes = new int[3] { 1001, 1000, 1040 };
            object[] values = new object[3] { XD_NAME_POTOK, Q, pot.hStok };
            Document dd = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            acad_Func.acadnet_primitive_write_Xdata(pot.PrimitiveID, codes, values, ref dd);
            
        }
        /// <summary>
        /// Чтение
        /// </summary>
        /// <param name="Q"></param>
        /// <param name="pot"></param>
        public static void acadnet_Potok_Xdata_Read(ref double Q, Potok pot)
        {
            
            object[] val = null;
            Document dd = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Entity ent=null;
            acad_Func.get_obj_ByHandle(pot.PrimitiveID, dd, ref ent);
            // When no entity matches the handle, Q keeps the caller's value.
            if (ent == null)
                return;
            psm_connamds_F reader = new psm_connamds_F();
            if (reader.acadnet_primitive_read_XdataByID(ent.ObjectId, ref val, XD_NAME_POTOK))
            {
                try
                {
                    // A value that fails to convert is ignored, and Q keeps its previous value.
                    Q = Convert.ToDouble(val[1]);
                }
                catch
                {
                    
                }
            }

        }
        /// <summary>
        /// /расчет
        /// </summary>
        [CommandMethod("PSM_KAN_SCH_CALC")]
        public static void COMM_CALC()
        {
            // ents is emptied before each run; the scheme must be loaded and calculated before its
            // nodes and edges are drawn.
            ents.Clear();
            sh = new psm_Shema();
            sh.Load();
            sh.Calc();
            sh.AddImageNodes(0.1);
            sh.AddImageEdges();
            
        }
        [CommandMethod("PSM_KAN_SCH_EDIT")]
        public static void COMM_EDIT()
        {
            psm_kan_dialog p = new psm_kan_dialog();
            p.Show();
        }
        /// <summary>
        /// Вращает примитив
        /// </summary>
        /// <param name="Ent">Трубопровод</param>
        /// <param name="angGradus">Угол в градусах</param>
        /// <param name="basePnt">Ось координат</param>
        public static void acadnet_Primitive_Rotate_ByRefEnt(ref Entity Ent, double angGradus, psm_Kernel.piket basePnt)
        {
            psm_Kernel.piket  ll=basePnt;
            // Degrees to radians, e.g. 90 becomes π/2; the turn is about the Z axis through
            // basePnt, and its z is taken as 0.
            double uu = (angGradus * Math.PI) / 180;
            Vector3d propVec = Vector3d.ZAxis;
            Point3d pt = new Point3d(ll.x, ll.y, 0);
            Matrix3d ObjMatrix = Matrix3d.Rotation(uu, propVec, pt);
            Ent.TransformBy(ObjMatrix);
        }
        public static void Move(Autodesk.AutoCAD.DatabaseServices.Entity ent, Autodesk.AutoCAD.Geometry.Point3d move)
        {
            // Only X and Y of move are used; the entity is never shifted in Z.
            Autodesk.AutoCAD.Geometry.Vector3d dispVector = new Autodesk.AutoCAD.Geometry.Vector3d(move.X, move.Y, 0);
            Autodesk.AutoCAD.Geometry.Matrix3d displaceMatrix = Autodesk.AutoCAD.Geometry.Matrix3d.Displacement(dispVector);
            ent.TransformBy(displaceMatrix);
        }
        /// <summary>
        /// Solid hatch in colour c with the vertices and bulges of pl as its one loop. It is
        /// returned without being added to the drawing.
        /// </summary>
        public static Hatch acadnet_add_hatch_forent(Polyline pl, Autodesk.AutoCAD.Colors.Color c)
        {
            Hatch h = new Hatch();
            h.SetDatabaseDefaults();
            h.SetHatchPattern(HatchPatternType.PreDefined, "SOLID");
            h.Color = c;
            Point2dCollection pnts = new Point2dCollection();
            DoubleCollection bulges = new DoubleCollection();
            for (int i = 0; i < pl.NumberOfVertices; i++)
            {
                pnts.Add(pl.GetPoint2dAt(i));
                bulges.Add(pl.GetBulgeAt(i));
            }
            h.AppendLoop(HatchLoopTypes.Default, pnts, bulges);
            h.EvaluateHatch(true);
            return h;
        }
        public static int k = 0;

        /// <summary>
        /// Shared entity list, cleared at the start of each calculation.
        /// </summary>
        public static List<Autodesk.AutoCAD.DatabaseServices.Entity> ents = new List<Autodesk.AutoCAD.DatabaseServices.Entity>();

    }
}
