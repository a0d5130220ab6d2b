/*
 * Builds one solid and wraps it as block PSM_OP1_D. A 1600 x 1600 x 120 slab, a loft between
 * square 1050 and 1600 rectangles, and a 30-thick cap are united. A rounded pocket is then
 * subtracted, and the result goes to acad_lib.CREATE_BLOCK_ELEMENTS with ms.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace ixvadex
{
    static class OP1_D
    {
        public static BlockReference Create(double ms)
        {
            double X = 1600; double Y = 1600; double R = 120;
            double X1 = 1050; double Y1 = 1050; double H1 = 220;
            double Y2 = 400; double D2 = 800;
            double H = 30;
            double keepH = 250;
            Solid3d fasad1 = new Solid3d(); fasad1.CreateBox(Y, X, R);
            Polyline oppl = acad_lib.CreateRectangle(X, Y, R);
            Polyline oppl1 = acad_lib.CreateRectangle(X1, Y1, H1);
            Solid3d op = acad_lib.Loft3d(oppl1, oppl);
            // CreateBox centres the box on the origin, so lifting it by R / 2 = 60 puts the slab
            // at z 0 to 120. Lifting the cap by 220 + 15 puts it at z 220 to 250.
            fasad1.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, (R / 2))));
            op.BooleanOperation(BooleanOperationType.BoolUnite, fasad1);
            Solid3d fasad2 = new Solid3d();
            fasad2.CreateBox(Y1, X1, H);
            fasad2.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, H1 + (H / 2))));
            op.BooleanOperation(BooleanOperationType.BoolUnite, fasad2);
            Solid3d keepholder = new Solid3d();
            keepholder.CreateBox(D2, Y2, keepH);
            keepholder.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, keepH / 2)));
            Solid3d keepholder1 = new Solid3d();
            keepholder1.CreateFrustum(keepH, D2/2, Y2, D2/2);
            keepholder1.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, keepH / 2)));
            // The 800 x 400 box and the radius-400 cylinder both span z 0 to 250. Intersecting
            // them trims the box corners, which lie about 447 from the axis. The subtraction then
            // cuts this shape through z 0 to 250.
            keepholder.BooleanOperation(BooleanOperationType.BoolIntersect, keepholder1);
            op.BooleanOperation(BooleanOperationType.BoolSubtract, keepholder);
            string name = "PSM_OP1_D";
            BlockReference acadBlockReference = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { op }, name, Point3d.Origin, ms);
            return acadBlockReference;
        }
    }
}
