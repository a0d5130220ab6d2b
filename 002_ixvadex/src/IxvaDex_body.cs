using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace ixvadex
{
    /// <summary>
    /// Solids swept from outlines, given as drawn entities or in memory.
    /// </summary>
    static class IxvaDex_body
    {
        public static void Move(Solid3d body, double x, double y, double z)
        {
            body.TransformBy(Matrix3d.Displacement(new Vector3d(x, y, z)));
        }
        /// <summary>
        /// Sweeps the drawn outline prof along the drawn path; both stay in the drawing. Null when
        /// either cannot be read or the sweep fails.
        /// </summary>
        public static Solid3d Make_3d(ObjectId prof, ObjectId path)
        {
            return Make_3d_Ent(prof, acad_lib.get_obj_ByID(path));
        }
        /// <summary>
        /// Sweeps the drawn outline prof along path, an entity in memory.
        /// </summary>
        public static Solid3d Make_3d_Ent(ObjectId prof, Entity path)
        {
            try
            {
                Entity pr = acad_lib.get_obj_ByID(prof);
                if (pr == null || path == null) return null;
                return acad_lib.Sweep(path.Clone() as Entity, pr.Clone() as Entity);
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Plate of the closed outline with the closed holes cut through it, h thick, from z = h2
        /// up to h2 + h; each piece keeps the plan position of its outline.
        /// </summary>
        public static Solid3d Solid_Sweep_02(Entity outline, List<Entity> holes, double h, double h2 = 0)
        {
            Solid3d plate = Extrude(outline, h, h2);
            foreach (Entity hole in holes)
                plate.BooleanOperation(BooleanOperationType.BoolSubtract, Extrude(hole, h, h2));
            return plate;
        }
        /// <summary>
        /// Sweeps pl straight up by h and sets its lowest corner on the outline's own X, Y at z0.
        /// </summary>
        static Solid3d Extrude(Entity pl, double h, double z0)
        {
            Solid3d sol = acad_lib.Sweep(new Line(Point3d.Origin, new Point3d(0, 0, h)), pl);
            Extents3d ext_pl = pl.GeometricExtents;
            Extents3d ext_sol = sol.GeometricExtents;
            Move(sol, ext_pl.MinPoint.X - ext_sol.MinPoint.X, ext_pl.MinPoint.Y - ext_sol.MinPoint.Y, z0 - ext_sol.MinPoint.Z);
            return sol;
        }
    }
}
