/*
 * Builds a ring solid of height h from the fixed values 420 and 290, wraps it in a block whose
 * name comes from h, places the reference a times ms along X from move, and then turns it by rot
 * about move.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Line = Autodesk.AutoCAD.DatabaseServices.Line;
using Poly = Autodesk.AutoCAD.DatabaseServices.Polyline;

namespace ixvadex
{
    public class PSM_base_plate
    {
        public static BlockReference Create(double h, double a, double ms, double rot, Point3d move)
        {
            double D = 420;
            double d = 290;
            Solid3d sld = acad_lib.CreateRing(D, d, h, 0, 0, null);
            // For h = 250 the name ends in 2.5; the decimal separator follows the current culture.
            string name_block = "PSM_KO_6_" + (h/100).ToString();
            acad_lib.move(sld, 0, 0, h / 2);
            BlockReference block = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { sld }, name_block, Point3d.Origin, ms);
            block.Position = new Point3d(move.X + a * ms, move.Y, move.Z);
            // The rotation pivots on move itself, so the X offset set just above swings around
            // that point.
            block.TransformBy(Matrix3d.Rotation(rot, Vector3d.ZAxis, move));
            return block;
        }
    }
}
