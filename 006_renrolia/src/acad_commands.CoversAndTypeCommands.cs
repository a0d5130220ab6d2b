/*
 * Holds AutoCAD command handlers and helpers for cover blocks placed over Civil 3D structures. The
 * commands move a cover block onto a picked structure, rotate a picked block by 180 degrees, and
 * call COMM_CALC_TYPE with four different flag sets. CalcAngel turns pipe geometry into a block
 * angle in degrees. FindMyCover matches a block to a structure by plan position. getpointZem12
 * explodes a cover block, uses GetPointCover to pick its marker circles or ellipses by colour, and
 * reads their elevations from a surface.
 */
using System;
using System.Linq;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.PlottingServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.GraphicsInterface;
using System.Collections.Generic;
using Autodesk.AutoCAD.Windows;

using static milevo.acad_Func;

namespace renrolia
{
    partial class acad_commands
    {
        [CommandMethod("PSM_CIVIL_COVER_MOVE")]
        public void COMM_COVER_PNT()
        {
            // Repeats until a pick is cancelled or fails, so each pass moves one cover.
            while (true)
            {
                Entity cover = null;
                bool res = false;
                acad_Func.get_ent("Укажите крышку", out res, out cover);
                if (!res) return;
                Entity struc = null;
                acad_Func.get_ent("Укажите колодец", out res, out struc);
                if (!res) return;
                try
                {
                    // The picked cover is cloned, the clone's insertion point is set to the
                    // structure's Part.Position (X, Y and Z), the clone is added, and the original
                    // is deleted. If the picks are not a BlockReference and a Structure, an
                    // as-cast yields null, the assignment throws, and the catch ends the command.
                    var ent = cover.Clone() as Entity;
                    (ent as BlockReference).Position = (((struc as Structure) as Part).Position);
                    add_Ent(ent);
                    delete_EntById(cover.ObjectId);
                }
                catch { return; }
            }
        }



        /// <summary>
        /// The four commands differ only in the flags passed to COMM_CALC_TYPE. The VDS pair passes
        /// true first, the KAN pair passes true second, and the PIPE_AXIS variants pass false as
        /// the third flag.
        /// </summary>
        [CommandMethod("PSM_CIVIL_VDS_COL_TYPE")]
        public void COMM_VDS_CALC_TYPE()
        {
            COMM_CALC_TYPE(true, false, true, true);
        }
        [CommandMethod("PSM_CIVIL_KAN_COL_TYPE")]
        public void COMM_KAN_CALC_TYPE()
        {
            COMM_CALC_TYPE(false, true, true, false);
        }
        [CommandMethod("PSM_CIVIL_VDS_COL_TYPE_PIPE_AXIS")]
        public void COMM_VDS_CALC_TYPE_AXE()
        {
            COMM_CALC_TYPE(true, false, false, true);
        }
        [CommandMethod("PSM_CIVIL_KAN_COL_TYPE_PIPE_AXIS")]
        public void COMM_KAN_CALC_TYPE_AXE()
        {
            COMM_CALC_TYPE(false, true, false, false);
        }
        [CommandMethod("PSM_ROT_PI")]
        public void COMM_ENT_ROT_180()
        {
            bool res = false;
            Entity ent = null;
            while (true)
            {
                acad_Func.get_ent("Укажите элемент", out res, out ent);
                // Works on a clone of the picked block. A marker circle of radius 3 (colour 82,
                // lineweight value 70) is added at the insertion point, then the clone is rotated
                // by π about that point and added, and the original is deleted.
                if (!res) return; var p = (ent.Clone() as Entity);
                var blk = (p as BlockReference);
                Circle cr = new Circle(blk.Position, Vector3d.ZAxis, 3);
                cr.LineWeight = (LineWeight)70;
                cr.ColorIndex = 82;

                add_Ent(cr);
                acadnet_Primitive_Rotate_blk(ref blk, Math.PI, blk.Position);
                add_Ent(blk);
                delete_EntById(ent.ObjectId);
            }
        }

        /// <summary>
        /// Returns a rotation in degrees from the points Get3HarPnt gives. With one connected pipe,
        /// it is the MyAng angle from p[1] to p[0], converted to degrees, plus 90. With two pipes,
        /// it is the midpoint of the two angles taken from p[1]: for example ang1 = 0.5 and ang2 =
        /// 1.5 rad give del = 1.0 and mid = 1.0 rad, about 57.3 degrees. Any other pipe count
        /// returns 0.
        /// </summary>
        public double CalcAngel(Structure col, Pipe t1, Pipe t2)
        {
            if (col.ConnectedPipesCount == 1)
            {
                var p = Get3HarPnt(col, t1, t2);
                var ang1 = MyAng(p[1], p[0]);
                return ang1 / Math.PI * 180 + 90;
            }
            else if (col.ConnectedPipesCount == 2)
            {
                var p = Get3HarPnt(col, t1, t2);
                var ang1 = MyAng(p[1], p[0]);
                var ang2 = MyAng(p[1], p[2]);
                var del = Math.Abs(ang1 - ang2);
                var mid = Math.Min(ang2, ang1) + del / 2;

                return mid / Math.PI * 180;
            }
            else return 0;
        }

        /// <summary>
        /// Поиск крышки над колодцем
        /// </summary>
        public BlockReference FindMyCover(Structure col, List<Entity> ents)
        {
            // A null list gives null, as does a list with no block within tolerance.
            if (ents == null) return null;
            foreach (var ent in ents)
            {
                if (ent is BlockReference)
                {
                    var e = (ent as BlockReference);
                    var p = e.Position;
                    // A block matches when both X and Y differ from the structure by at most 0.01.
                    // Z is ignored, so the first block in list order directly above or below the
                    // structure is returned.
                    if (!(Math.Abs(col.Position.X - p.X) > 0.01 || Math.Abs(col.Position.Y - p.Y) > 0.01))
                        return e;
                }
            }
            return null;
        }

        /// <summary>
        /// Точки свеч и отсчета
        /// </summary>
        public bool GetPointCover(int[] colorindex, DBObject obj, ref Point3d p, ref int c)
        {
            // c receives the entity colour even when the method returns false. colorindex must
            // hold at least two entries, and only a Circle or Ellipse in one of those two colours
            // writes its centre to p.
            c = (obj as Entity).ColorIndex;
            if (c != colorindex[0] && c != colorindex[1]) return false;
            if (obj is Circle)
            {
                p = (obj as Circle).Center;
                return true;
            }
            else if (obj is Ellipse)
            {
                p = (obj as Ellipse).Center;
                return true;
            }
            else return false;
        }
        /// <summary>
        /// Определение z отметок свечи и отсчета
        /// </summary>
        public bool getpointZem12(BlockReference cover, ref Point3d zemLuk, ref Point3d zemResh, Autodesk.Civil.DatabaseServices.Surface pov)
        {
            DBObjectCollection blockDBCol = new DBObjectCollection();
            // Explode fills blockDBCol with the block's component entities, which are then scanned
            // in collection order.
            cover.Explode(blockDBCol);
            int ret = 0;
            foreach (DBObject obj in blockDBCol)
            {
                int[] colorindex = { 5, 82 }; int c = 0;
                Point3d p = new Point3d();
                if (GetPointCover(colorindex, obj, ref p, ref c))
                {
                    double z = 0;
                    // Colour 5 fills zemResh and colour 82 fills zemLuk, each with the XY of the
                    // centre and a Z sampled from pov by getH_formSurface.
                    if (c == 5) { getH_formSurface(out z, pov, p.X, p.Y); zemResh = new Point3d(p.X, p.Y, z); ret++; }
                    if (c == 82) { getH_formSurface(out z, pov, p.X, p.Y); zemLuk = new Point3d(p.X, p.Y, z); ret++; }
                }

                // Stops at the second match. The result is true only when two matches were found;
                // otherwise any point whose colour was not met keeps the value the caller passed
                // in.
                if (ret == 2) break;
            }

            return ret == 2;
        }
    }

}
