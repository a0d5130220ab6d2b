/*
 * Sweeps four closed outlines 100 units up along Z, puts each solid back over its outline, and
 * groups them into one block at scale 1. It then adds 24 rotated copies of that block to the
 * drawing. The block built first serves only as the template for the clones and is not added
 * itself.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;
using Line = Autodesk.AutoCAD.DatabaseServices.Line;
using Poly = Autodesk.AutoCAD.DatabaseServices.Polyline;

namespace ixvadex
{
    static class psm_cover
    {
        public static void Create()
        {
            // крыша
            double[] arr1 = { 122.703445017924, 48.660708797498, 0, 130.594654916108, 19.2103125242974, 0, 98.9353383049363, 14.5533100853821, 0, 92.9571553165543, 36.8641733314403, 0, 122.703445017924, 48.660708797498, 0 };
            double[] arr2 = { 182.821033552838, 46.9339098016326, 0, 188.738947615324, 1.98288972275157, 0, 141.803865404047, 1.48979016206829, 0, 137.357601928529, 35.2625142424978, 0, 182.821033552838, 46.933909801633, 0 };
            double[] arr3 = { 233.686951221692, 32.2268597158136, 0, 231.713047999912, 62.0873240873973, 0, 218.492266148794, 88.9341964128792, 0, 179.896209558978, 72.772599122321, 0, 189.802604833553, 50.857454686541, 0, 192.180987083731, 26.9251852402627, 0, 233.686951221692, 32.2268597158136, 0 };
            double[] arr4 = { 239.779120299706, 62.5401317551896, 0, 241.80887663332, 31.834742547614, 0, 247.795422083815, 1.65027450970189, 0, 297.738947615324, 1.98288972275105, 0, 288.106948618347, 75.1451857178074, 0, 239.779120299706, 62.5401317551899, 0 };
            Poly[] arrpl = { acad_lib.createfromArr(arr1), acad_lib.createfromArr(arr2), acad_lib.createfromArr(arr3), acad_lib.createfromArr(arr4) };
            Line lp = new Line(Point3d.Origin, new Point3d(0, 0, 100));
            // формирование тела над точкой
            List<Entity> entlist = new List<Entity>();
            for (int i = 0; i < 4; i++)
            {
                Solid3d s = acad_lib.Sweep(lp, arrpl[i]);
                // The difference of the minimum corners of the outline and solid extents moves the
                // swept solid back to where its outline lies in XY.
                Extents3d ext_c = arrpl[i].GeometricExtents;
                Extents3d ext_s = s.GeometricExtents;
                double xxx = ext_c.MinPoint.X - ext_s.MinPoint.X;
                double yyy = ext_c.MinPoint.Y - ext_s.MinPoint.Y;
                s.TransformBy(Matrix3d.Displacement(new Vector3d(xxx, yyy, 0)));
                entlist.Add(s);
            }
            string name_block = "IXVADEX_RAMKA_cover";
            BlockReference block = acad_lib.CREATE_BLOCK_ELEMENTS(entlist.ToArray(), name_block, Point3d.Origin, 1);
            double phi = 15 * Math.PI / 180;
            // Steps of 15° with a limit of 360° minus half a step give exactly 24 angles, from 0°
            // to 345°. The half-step margin keeps rounding in the repeated additions from
            // producing a 25th copy at 360°.
            for (double angle = 0; angle < 360 * Math.PI / 180 - phi / 2; angle += phi)
            {
                BlockReference tmp_block = block.Clone() as BlockReference;
                // Each clone gets an absolute rotation taken from the unrotated template, so the
                // turns do not add up.
                tmp_block.Rotation = angle;
                acad_lib.Add_Ent(tmp_block);
            }
        }
    }
}
