/*
 * Builds a ring of 16 identical solids. One hard-coded profile is turned into a polyline and swept
 * 100 units up Z. The solid is then moved back over the profile by matching the minimum X and Y of
 * both extents and wrapped in block IXVADEX_RAMKA_wave. Clones of that block are added, each
 * rotated about the origin by an equal step.
 */
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System.Linq;

namespace ixvadex
{
    static class psm_wave
    {
        public static void Create()
        {
            double[] uniArr = new double[]
            {
                100.000000000065,-2.50000000001342,0.160364712215905,
                246.614477106764,85.1088891142437,-0.558350751712895,
                269.498850762114,82.729370855791,0,
                284.459888966049,71.5155140406355,0.0575362563402092,
                247.735371235492,156.195216267701,-0.221521892007893,
                245.463595901378,103.970368951356,-0.163358643366814,
                100.000000000065,2.49999999998658,0,
                100.000000000065,-2.50000000001342,0
            };
            Polyline secPoly = acad_lib.createfromArr(uniArr);

            Line traektoria = new Line(Point3d.Origin, new Point3d(0, 0, 100));
            Solid3d Solid =acad_lib.Sweep(traektoria, secPoly);

            Extents3d ext_sec = secPoly.GeometricExtents;
            Extents3d ext_res = Solid.GeometricExtents;
            double dx = ext_sec.MinPoint.X - ext_res.MinPoint.X;
            double dy = ext_sec.MinPoint.Y - ext_res.MinPoint.Y;
            Solid.TransformBy(Matrix3d.Displacement(new Vector3d(dx, dy, 0)));

            string k01ramkaNAME = "IXVADEX_RAMKA_wave";



            BlockReference k01ramka = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { Solid }.ToArray(), k01ramkaNAME, Point3d.Origin, 1);


            // The step is 2π / 16 = π/8, or 22.5°. With i running from 0 to 15, the last clone
            // sits at 337.5°, so no angle repeats the 0° copy.
            double angleStepRAD = Math.PI * 2 / 16;


            for (int i = 0; i < 16; i++)
            {
                BlockReference cloneBlockRef = k01ramka.Clone() as BlockReference;
                cloneBlockRef.Rotation = i * angleStepRAD;
                acad_lib.Add_Ent(cloneBlockRef);
            }
        }
    }
}
