/*
 * Builds block PSM_OP1_K from one solid. A 1600 x 1600 x 120 base is united with a loft between
 * 1050 and 1600 square rectangles. A tapered conical hole is subtracted, and a body swept from a
 * radius-427 circle and a closed profile is united in. Only hr goes to
 * acad_lib.CREATE_BLOCK_ELEMENTS.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System.Collections.Generic;

namespace ixvadex
{
    static class OP1_K
    {
        public static BlockReference Create(double ms)
        {
            double X = 1600;
            double Y1 = 1050; double X1 = 1600; double Y2 = 1050;
            double X2 = 1030; double X3 = 120; double Y3 = 30; double H3 = 110;
            double H = 10;
            double a1 = 15; double brX = 413;
            double z1 = 113; double y1 = 95;
            double y2 = 125; double x2 = 103;
            double x4 = 43;
            double y3 = 23;
            double x5 = 63;
            double y4 = 35;
            double x6 = 85;
            double x7 = 83;
            double y5 = 103;
            //---------------------------
            //ТЕЛО-ТРУБА
            List<Point2d> polyPt_Trub = new List<Point2d>();
            // The closed profile runs through offsets from brX = 413: (526, 125), (526, -95),
            // (516, -125), (456, -125), (436, -35), (350, -35), (330, 85), (310, 85), (300, 125).
            polyPt_Trub.Add(new Point2d(z1 + brX, y2));
            polyPt_Trub.Add(new Point2d(z1 + brX, -y1));
            polyPt_Trub.Add(new Point2d(x2 + brX, -y2));
            polyPt_Trub.Add(new Point2d(x4 + brX, -y2));
            polyPt_Trub.Add(new Point2d(y3 + brX, -y4));
            polyPt_Trub.Add(new Point2d(brX - x5, -y4));
            polyPt_Trub.Add(new Point2d(brX - x7, x6));
            polyPt_Trub.Add(new Point2d(brX - y5, x6));
            polyPt_Trub.Add(new Point2d(brX - z1, y2));
            Polyline acPoly_Trub = acad_lib.CreatePoly(polyPt_Trub, 0, true);

            Circle fat414 = new Circle();
            fat414.Radius = 427;
            Solid3d Trub1 = acad_lib.Sweep(fat414, acPoly_Trub);
            // The lowest Z of the sweep is read from its extents and subtracted, so the swept body
            // starts at z = 0 whatever height the sweep produced.
            double aa = Trub1.GeometricExtents.MinPoint.Z;
            Trub1.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, -aa)));
            //-----------------------------
            Solid3d reseption = new Solid3d();
            reseption.CreateBox(X1, X, X3);
            Polyline plshort = acad_lib.CreateRectangle(X, X1, X3);
            Polyline pllong = acad_lib.CreateRectangle(Y1, Y2, 220);
            
            Solid3d hr = acad_lib.Loft3d(pllong, plshort);
            reseption.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, X3 / 2)));
            hr.BooleanOperation(BooleanOperationType.BoolUnite, reseption);


            Solid3d x1_ = new Solid3d();
            // The frustum is centred on the origin, so it spans z -250 to 250. It widens from
            // radius 300 at the bottom to 1030 / 2 = 515 at the top, and the subtraction below
            // cuts that tapered opening from hr.
            x1_.CreateFrustum(500, 300, 300, X2 / 2);

            hr.BooleanOperation(BooleanOperationType.BoolSubtract, x1_);
            hr.BooleanOperation(BooleanOperationType.BoolUnite, Trub1);

            string name = "PSM_OP1_K";
            BlockReference acadBlockReference = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { hr }, name, Point3d.Origin, ms);
            return acadBlockReference;
        }
    }
}
