/*
 * Sweeps a closed cross-section along a circle of radius 389.1 to form a ring. A mirror in the
 * Y-axis line, mapping (x, y, z) to (-x, y, -z), flips it, and it is lifted 113. It is then
 * wrapped in a block with the fixed name PSM_K_1a, with ms passed to the block builder.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Line = Autodesk.AutoCAD.DatabaseServices.Line;
using Poly = Autodesk.AutoCAD.DatabaseServices.Polyline;

namespace ixvadex
{
    class psm_K_1a
    {
        public static BlockReference Create(double ms)
        {
            // The outline ends on its first point, which closes the profile.
            double[] arr1 = { 301.069605915768, 2.74394128304262, 0, 499.774371268757, 2.74394128304262, 0, 499.774371268757, -38.2987877912696, 0, 419.865010045708, -117.375103697868, 0, 419.865010045708, -177.347458311869, 0, 349.771247556904, -177.347458311869, 0, 349.771247556904, -47.1221077197678, 0, 301.069605915768, -47.1221077197678, 0, 301.069605915768, 2.74394128304262, 0 };
            // тело
            Poly p1 = acad_lib.createfromArr(arr1);
            double r = 389.09999999999997;
            Circle c1 = new Circle(Point3d.Origin, Vector3d.ZAxis, r);
            Solid3d S = acad_lib.Sweep(c1, p1);
            Matrix3d m = Matrix3d.Mirroring(new Line3d(Point3d.Origin, Vector3d.YAxis));
            S.TransformBy(m);
            acad_lib.move(S, 0, 0, 113);
            string name_block = "PSM_K_1a";
            BlockReference block = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { S }, name_block, Point3d.Origin, ms);
            return block;
        }
    }
}
