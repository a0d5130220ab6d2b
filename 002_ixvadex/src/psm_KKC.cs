/*
 * Picks a shape record from codecol and addcode and lofts an outer and an inner outline into a
 * shell. It then doubles the shell with a flipped copy, cuts it with a swept profile and a
 * cylinder, and wraps the solid in a block named from both codes. All sizes come from the chosen
 * record, and only the ten listed code pairs are accepted.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System;
using Line = Autodesk.AutoCAD.DatabaseServices.Line;
using Poly = Autodesk.AutoCAD.DatabaseServices.Polyline;

namespace ixvadex
{
    static class psm_KKC
    {
        public static BlockReference Create(int codecol, int addcode, double ms, double RotRadians)
        {
            CYTERIA_KKC.IShapeData data = null;
            if (codecol == 1 && addcode == 10)
            {
                // Both codecol 1 cases take the one ККС-1 shape.
                data = PSM_KKC.KKC_1_10.CreateKKC_1();
            }
            else if (codecol == 1 && addcode == 80)
            {
                data = PSM_KKC.KKC_1_10.CreateKKC_1();
            }
            else if (codecol == 2 && addcode == 10)
            {
                data = new PSM_KKC.KKC_2_10();
            }
            else if (codecol == 2 && addcode == 80)
            {
                data = new PSM_KKC.KKC_2_80();
            }
            else if (codecol == 3 && addcode == 10)
            {
                data = new PSM_KKC.KKC_3_10();
            }
            else if (codecol == 3 && addcode == 80)
            {
                data = new PSM_KKC.KKC_3_80();
            }
            else if (codecol == 4 && addcode == 10)
            {
                data = new PSM_KKC.KKC_4_10();
            }
            else if (codecol == 4 && addcode == 80)
            {
                data = new PSM_KKC.KKC_4_80();
            }
            else if (codecol == 5 && addcode == 10)
            {
                data = new PSM_KKC.KKC_5_10();
            }
            else if (codecol == 5 && addcode == 80)
            {
                data = new PSM_KKC.KKC_5_80();
            }
            // Any pair outside codecol 1 to 5 with addcode 10 or 80 leaves data null and ends
            // here.
            if (data == null)
            {
                throw new InvalidOperationException("Неверное значение");
            }
            double[] arr1 = data.Arr1;
            double[] arr2 = data.Arr2;
            double[] arr3 = data.Arr3;
            double[] arr4 = data.Arr4;
            double[] arr5 = data.Arr5;
            double H = data.H;
            double Bt = data.Bt;
            double L = data.L;
            Poly p0 = acad_lib.createfromArr(arr1);
            p0.Elevation = 0;
            Poly p3 = acad_lib.createfromArr(arr3);
            p3.Elevation = H;
            // The outer loft runs from arr1 at z 0 to arr3 at z H, while the inner loft from arr2
            // stops at H - Bt. Subtracting it leaves Bt of material below z H.
            Solid3d w0 = acad_lib.Loft3d(p0, p3);
            Poly p10 = acad_lib.createfromArr(arr2);
            p10.Elevation = 0;
            Poly p30 = acad_lib.createfromArr(arr4);
            p30.Elevation = H-Bt;
            Solid3d w10 = acad_lib.Loft3d(p10, p30);
            w0.BooleanOperation(BooleanOperationType.BoolSubtract, w10);
            double phi = 90 * Math.PI / 180;
            double phi2 = 180 * Math.PI / 180;
            Solid3d sc0 = w0.Clone() as Solid3d;
            Point3d p000 = new Point3d(0, 0, 0);
            Vector3d v000 = Vector3d.XAxis;
            // Mirroring in the X-axis line maps (x, y, z) to (x, -y, -z), and the 180° turn about
            // Z then makes it (-x, y, -z). The copy sits below z 0, so the union spans -H to H.
            sc0.TransformBy(Matrix3d.Mirroring(new Line3d(p000, v000)));
            sc0.TransformBy(Matrix3d.Rotation(phi2, Vector3d.ZAxis, p000));

            w0.BooleanOperation(BooleanOperationType.BoolUnite, sc0);

            Poly pp0 = acad_lib.createfromArr(arr5);
            Line lll = new Line(Point3d.Origin, new Point3d(0,0,Bt));
            Solid3d Sqqq = acad_lib.Sweep(lll, pp0);
            Extents3d ext_c = pp0.GeometricExtents;
            Extents3d ext_s = Sqqq.GeometricExtents;
            double xxx = ext_c.MinPoint.X - ext_s.MinPoint.X;
            double yyy = ext_c.MinPoint.Y - ext_s.MinPoint.Y;
            // The 90° turn about X maps (x, y, z) to (x, -z, y), standing the Bt-thick profile
            // upright with its thickness along -Y. The XY offset measured before the turn is
            // applied after it.
            Sqqq.TransformBy(Matrix3d.Rotation(phi, Vector3d.XAxis, Point3d.Origin));
            Sqqq.TransformBy(Matrix3d.Displacement(new Vector3d(xxx, yyy, 0)));
            // Example: L = 1000 and Bt = 20 shift the cutter 480 toward -Y.
            Sqqq.TransformBy(Matrix3d.Displacement(new Vector3d(0,-(L/2-Bt),0)));
            Solid3d Sqqq1 = (Sqqq.Clone()) as Solid3d;
            // Turned 180° about Y, the clone lands at (-x, y, -z), giving the cutter a twin on the
            // opposite X side and below z 0.
            Sqqq1.TransformBy(Matrix3d.Rotation(phi2, Vector3d.YAxis, Point3d.Origin));
            Sqqq.BooleanOperation(BooleanOperationType.BoolUnite, Sqqq1);
            for (int i = 0; i <2; i++)
            {
                Solid3d Sqqq2 = (Sqqq.Clone()) as Solid3d;
                Sqqq2.TransformBy(Matrix3d.Mirroring(new Line3d(p000, v000)));
                // Each pass removes a copy mapped to (x, -y, -z), which reaches the opposite Y
                // side.
                w0.BooleanOperation(BooleanOperationType.BoolSubtract,Sqqq2);
            }
            w0.BooleanOperation(BooleanOperationType.BoolSubtract, Sqqq);

            double R = 300;
            double h = 200;
            Solid3d wosrtia = new Solid3d();
            // With all radii 300 this is a cylinder 200 tall, centred on the origin. After the
            // lift it spans H - 100 to H + 100 and cuts into the top of the doubled body.
            wosrtia.CreateFrustum(h, R, R, R);
            acad_lib.move(wosrtia, 0, 0, H);
            w0.BooleanOperation(BooleanOperationType.BoolSubtract, wosrtia);
            // This lift moves the body from -H..H to 0..2H.
            acad_lib.move(w0, 0, 0, H);
            // codecol 3 with addcode 80 gives PSM_KKC_3_80.
            string name_block = "PSM_KKC_" + codecol.ToString() + "_" + addcode.ToString();
            BlockReference block = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { w0 }, name_block, Point3d.Origin, ms);
            block.Rotation = RotRadians;
            return block;
        }
    }
}
