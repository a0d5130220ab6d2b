/*
 * Builds a square 770×770×70 cover as solids: a box plate with a ring subtracted near its top,
 * plus several sets of stiffening ribs. Each rib set is built as solids, wrapped in a named block
 * by acad_lib.CREATE_BLOCK_ELEMENTS, and placed as cloned block references turned by half or
 * quarter turns, so one quadrant's layout repeats around the centre. The corner and triangular rib
 * profiles come from hard-coded coordinate arrays. These are turned into polylines, swept along a
 * vertical line, then shifted so each solid's lowest X and Y match its polyline's. The sets share
 * the heights h = 70, hr = 20 and rectH2 = 72.
 */
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using System.Collections.Generic;
using System;

namespace ixvadex
{
    /// <summary>
    /// Квадратная крышка 770×770×70.
    /// </summary>
    static class cyteria_luk_square
    {
        /// <summary>
        /// Each part goes to the drawing through acad_lib.Add_Ent. The plate goes in only after the
        /// ring has been subtracted from it. The two mirrored sets work only because their block
        /// reference is transformed before it is cloned.
        /// </summary>
        public static void Create()
        {
            // ──────────────────────────────────────────────
            // 1. ПОЛИЛИНИЯ
            // ──────────────────────────────────────────────
            #region свайпы
            double[] row_t1 = new double[]
            {-368.479412591565,81.5166738133048,0,
-369.710570413998,358.611241611114,-0.450249808243615,
-361.009682224947,367.449921624335,0,
-81.8630756775383,368.698679023764,-0.283859686384301,
-61.2566630904621,347.981311726857,-0.343297299345699,
-78.3060092110682,322.728156810546,0.0701053905198067,
-163.78874904447,291.052769010872,0.0537505434580509,
-253.672007119632,222.200669845115,0.0534048544532761,
-304.620950235243,136.063088248091,0.043313599086834,
-322.796718939062,77.7739790215055,-0.326833380518388,
-346.658879405542,60.6486310059627,-0.358852998243393,
-368.479412591565,81.5166738133048,0};
            // row_t2 to row_t6 are swept to the full 73 height below. row_t7 to row_t13 are swept
            // only hr = 20 high.
            double[] row_t2 = new double[]
            {-355.984735594378,-99.6586937587053,0,
-330.506195471753,-99.4628297682284,0,
-339.129700128222,-65.967770494819,0,
-355.592761747597,-65.1842716273168,0,
-355.984735594378,-99.6586937587053,0};
            double[] row_t3 = new double[]
            {-282.030842658613,-201.064410881401,0,
-308.313977525118,-200.817789585177,0,
-307.647509947332,-166.46659229073,0,
-303.046808619345,-166.555853175697,0,
-282.030842658613,-201.064410881401,0};
            double[] row_t4 = new double[]
            {-259.207449185327,-250.636106628954,0,
-259.006740649653,-230.172374201597,0,
-239.936548777041,-251.237986159831,0,
-259.211498232787,-251.048937221951,0};
            double[] row_t5 = new double[]
            {-210.3726136201,-301.606696033807,0,
-210.3726136201,-275.838674986306,0,
-177.133183396829,-295.796250240463,0,
-177.259626573214,-301.480381994821,0,
-210.3726136201,-301.606696033807,0};
            double[] row_t6 = new double[]
            {-78.0759184466006,-350.950520225291,0,
-110.876398782231,-350.438313364757,0,
-110.490681351621,-325.737908171724,0,
-77.5634234456229,-334.431570086781,0,
-78.0759184466006,-350.950520225291,0};
            double[] row_t7 = new double[]
            {-281.5,25,0,
-281.503121875486,9.98229416784102,0,
-306.1000644718,10.0331875594034,0,
-304.217197210587,25,0,
-281.5,25,0};
            double[] row_t8 = new double[]
            {-281.500000000001,50,0,
-281.500000000001,35,0,
-303.601905657965,35,0,
-301.750688747767,49.9946290998712,0,
-281.5,50,0};
            double[] row_t9 = new double[]
            {-281.5,75,0,
-281.498062530593,59.9855283717491,0,
-300.268899563801,60.0126549181993,0,
-296.799723862771,74.9930391944167,0,
-281.5,75,0};
            double[] row_t10 = new double[]
            {-281.5,100,0,
-281.5,85,0,
-294.944467033059,85,0,
-290.164817305448,100,0,
-281.5,100,0};
            double[] row_t11 = new double[]
            {-235.5,175,0,
-235.499568818775,159.99451386509,0,
-258.208649836415,160.001396093442,0,
-258.212129632195,163.508155709263,0,
-250.222417486163,175.000534159155,0,
-235.5,175,0};
            double[] row_t12 = new double[]
            {-189.666352134081,210,0,
-218.956909063555,210.008841439461,0,
-204.357472433663,224.993115907307,0,
-189.498938344638,224.999063264112,0,
-189.666352134081,210,0};
            double[] row_t13 = new double[]
            {-51.5,285,0,
-85.0789084363446,285.006206480326,0,
-85.0789084363446,291.476066460811,0,
-51.5692688197796,299.996659124733,0,
-51.5,285,0};
            #endregion

            // ──────────────────────────────────────────────
            // 2. ПЛИТА (БЛИНДАЖ)  – 770×770×70
            // ──────────────────────────────────────────────
            double l = 770;
            double b = 770;
            double h = 70;

            // CreateBox centres the box on the origin, so lifting it by h/2 = 35 puts the plate
            // between z = 0 and z = 70.
            Solid3d plita = new Solid3d();
            plita.CreateBox(l, b, h);
            plita.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, h / 2)));

            // ──────────────────────────────────────────────
            // 3. КОЛЬЦО ПОСАДОЧНОЕ
            //    высота 20
            // ──────────────────────────────────────────────
            double Rout = 626 / 2.0;
            double Rin = 635 / 2.0;
            double hr = 20;

            // The ring is lifted by h = 70, the plate's top, before the subtraction.
            // BooleanOperation consumes the ring solid, so it is not used again.
            Solid3d ring = acad_lib.CreateRing(Rin, Rout, hr, 0, 0);
            ring.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, h)));

            plita.BooleanOperation(BooleanOperationType.BoolSubtract, ring);

            // ──────────────────────────────────────────────
            // 4. РЁБРА ЖЕСТКОСТИ
            // ──────────────────────────────────────────────
            // ─── 4.1 массив прямоугольных ребер ───
            double rectW_long = 36 + 0; 
            double rectH = 15 + 0;
            double rectH2 = 72; 
            double thickness = 10;           // неизменна
            int rowsCnt = 12;

            // dy = 15 + 10 = 25 is the row pitch: boxes are 15 deep with 10 between rows. bias
            // marks a row's upper edge and starts at 25, so row 0 spans y 10..25 and row 11, with
            // bias 300, spans y 285..300.
            double dy = rectH + thickness;
            double bias = 25 + 0;

            // There is one count per row, 12 entries for rowsCnt = 12, falling from 6 to 1 so the
            // upper rows are shorter.
            double[] colCnt = new double[] { 6, 6, 6, 6, 6, 6, 5, 5, 4, 4, 3, 1 };

            List<Entity> rectsPart1 = new List<Entity>();

            for (int i = 0; i < rowsCnt; i++)
            {
                int nCols = (int)colCnt[i];
                double x = 5.5;                // левая кромка первой плиты
                // Boxes are 36 wide with 10 gaps, so x steps by 46. In a row of 6 they start at
                // 5.5, 51.5 … 235.5, and the last ends at 271.5. A one-box row ends at 41.5.
                for (int j = 0; j < nCols; j++)
                {
                    Solid3d box = new Solid3d();
                    box.CreateBox(rectW_long, rectH, hr);
                    double cx = x + rectW_long / 2;          // центр плиты
                    double cy = bias - rectH / 2;
                    // cz = 72 − 20/2 = 62 centres each 20-high box so it spans z 52..72, ending at
                    // rib height rectH2.
                    double cz = rectH2 - hr / 2;
                    box.TransformBy(Matrix3d.Displacement(new Vector3d(cx, cy, cz)));
                    rectsPart1.Add(box);

                    x += rectW_long + thickness;
                }
                bias += dy;
            }

            string blockName = "IXVADEX_RECR_mal";
            BlockReference rec = acad_lib.CREATE_BLOCK_ELEMENTS(rectsPart1.ToArray(), blockName);

            // Clones at rotation 0 and π put the grid in the quadrant where it was built (x and y
            // positive) and in the diagonally opposite one.
            for (int i = 0; i < 2; i++)
            {
                BlockReference rot4 = rec.Clone() as BlockReference;
                rot4.Rotation = i * Math.PI;
                acad_lib.Add_Ent(rot4);
            }

                // ───  Зеркалим и делаем второй ряд ребер ───
                Matrix3d m = Matrix3d.Mirroring(new Line3d(Point3d.Origin, Vector3d.YAxis));
                // Mirroring through the line along the Y axis is a half turn about that line in
                // 3D: (x, y, z) becomes (−x, y, −z). Boxes centred at z = 62 drop to −62, and the
                // shift of (72 − 10) × 2 = 124 brings them back to 62.
                rec.TransformBy(m);
                rec.TransformBy(Matrix3d.Displacement(new Vector3d(0,0, (rectH2 - hr / 2) * 2)));

                // rec is transformed before these clones are made, so both carry the mirror.
                // Rotations 0 and π give the mirrored grid and its half turn, filling the two
                // quadrants the first pair left empty.
                for (int i = 0; i < 2; i++)
                {
                    BlockReference rot4 = rec.Clone() as BlockReference;
                    rot4.Rotation = i * Math.PI;
                    acad_lib.Add_Ent(rot4);
                }

                acad_lib.Add_Ent(plita);

                // ─────────────────────────────────────────
                // угловые ребра 
                // ─────────────────────────────────────────

                // 1.  угловые прямоугольные ребра
                Polyline polylineRee1 = acad_lib.createfromArr(row_t1);
                // Sweeping along this 72-long vertical line makes a prism as tall as the rib grid
                // tops.
                Line path = new Line(Point3d.Origin, new Point3d(0, 0, rectH2)); // направление 
                Solid3d RamkaPl_ugol = acad_lib.Sweep(path, polylineRee1);
                // вернем на место
                var ext = polylineRee1.GeometricExtents;
                var ext2 = RamkaPl_ugol.GeometricExtents;
                // тут я получается ее сдвигаю из центра полилинии на центр солида
                // если не будет кривого солида - можно пвсегда из точек создавать
                var dx = ext.MinPoint.X - ext2.MinPoint.X;
                var dy2 = ext.MinPoint.Y - ext2.MinPoint.Y;
                // Only X and Y are corrected, moving the solid so its lowest X and Y equal the
                // polyline's. The height the sweep produced is kept.
                RamkaPl_ugol.TransformBy(Matrix3d.Displacement(new Vector3d(dx, dy2, 0)));

                string blockName_RamkaPl_ugol = "IXVADEX_RAMKA_pl_ugol";
                BlockReference rec_RamkaPl_ugol = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { RamkaPl_ugol }, blockName_RamkaPl_ugol);

                // Quarter turns 0, π/2, π and 3π/2 repeat the corner rib at each of the plate's
                // four corners.
                for (int i = 0; i < 4; i++)
                {
                    BlockReference rot4 = rec_RamkaPl_ugol.Clone() as BlockReference;
                    rot4.Rotation = i * Math.PI / 2;
                    acad_lib.Add_Ent(rot4);
                }

                #region основные ребра
                // ─── ОСНОВНЫЕ РЁБРА ЖЕСТКОСТИ (центр) ───
                double baseW = 33;
                double baseH = 16;
                int rowsVert = 5;
                // Rows hold 5, 3, 2, 1, 1 squares, so the group narrows row by row going down from
                // y = 356.
                int[] vertCnt = new int[] { 5, 3, 2, 1, 1 };

                // 33 + 16 = 49 serves as both row pitch and column pitch: squares are 33 wide with
                // 16 gaps.
                double vertDy = baseW + baseH;
                double startY = 356 + 0;     // верхняя кромка первой плиты

                List<Entity> rectsPart = new List<Entity>();

                for (int i = 0; i < rowsVert; i++)
                {
                    int nCols = vertCnt[i];
                    double xL = -350.5 + 0;      // левая кромка первой плиты
                    for (int j = 0; j < nCols; j++)
                    {
                        Solid3d box = new Solid3d();
                        // The squares are 73 tall (rectH2 + 1). Centred at z = 35 + 1 = 36, they
                        // span z −0.5..72.5, just past the plate bottom and the rib top.
                        box.CreateBox(baseW, baseW, rectH2 + 1);

                        double cx = xL + baseW / 2;          // центр плиты
                        // Example: row 0, column 0 is centred at (−334, 339.5), covering x
                        // −350.5..−317.5 and y 323..356. Row 1 starts 49 lower, at y 307.
                        double cy = startY - baseW / 2;
                        double cz = h / 2;
                        box.TransformBy(Matrix3d.Displacement(new Vector3d(cx, cy, cz + 1)));
                        rectsPart.Add(box);

                        xL += baseW + baseH;
                    }
                    startY -= vertDy;
                }

                string blockName1 = "IXVADEX_RECR";
                BlockReference rec1 = acad_lib.CREATE_BLOCK_ELEMENTS(rectsPart.ToArray(), blockName1);

                // The square group is repeated once per quarter turn about the plate centre.
                for (int i = 0; i < 4; i++)
                {
                    BlockReference rot4 = rec1.Clone() as BlockReference;
                    rot4.Rotation = i * Math.PI / 2;
                    acad_lib.Add_Ent(rot4);
                }

                #endregion
                #region  Треугольные ребра (по 2 гипотенузам, с ручной установкой Z) 
                // Each array becomes its own polyline. The same polyline is used for the outline
                // copy and the sweep.
                Polyline[] rows_t = new Polyline[] { acad_lib.createfromArr(row_t2),acad_lib.createfromArr (row_t3), acad_lib.createfromArr(row_t4), acad_lib.createfromArr(row_t5), acad_lib.createfromArr(row_t6)};

                // целевой список
                List<Entity> PoL = new List<Entity>();
                // создаем выдаивлением треугольники
                  Line path2 = new Line(Point3d.Origin, new Point3d(0, 0, rectH2 + 1)); // направление 
                for (int i = 0; i < rows_t.Length; i++)
                {
                     // A copy of each outline is added to the drawing on its own, besides the
                     // swept solid built from it.
                     acad_lib.Add_Ent(rows_t[i].Clone() as Entity);
                    var tri = acad_lib.Sweep(path2, rows_t[i]);
                    var ext1 = rows_t[i].GeometricExtents;
                    var ext3 = tri.GeometricExtents;
                    var dx2 = ext1.MinPoint.X - ext3.MinPoint.X;
                    var dy3 = ext1.MinPoint.Y - ext3.MinPoint.Y;
                    // This is the same XY realignment as for the corner rib, applied per profile
                    // before it joins the block list.
                    tri.TransformBy(Matrix3d.Displacement(new Vector3d(dx2, dy3, 0)));
                    PoL.Add(tri);
                }

                // a) создаём блок
                string triBlkName = "IXVADEX_Triangle";
                BlockReference triBlk = acad_lib.CREATE_BLOCK_ELEMENTS(PoL.ToArray(), triBlkName);       // helper-функция

                // b) 4 копии под 90° (90, 180, 270, 360)
                for (int i = 0; i < 4; i++)
                {
                    BlockReference r = triBlk.Clone() as BlockReference;
                    r.Rotation = i * Math.PI / 2;
                    acad_lib.Add_Ent(r); 
                }
                #endregion
                #region    Треугольники 7-13
                Polyline[] rows_t1 = new Polyline[] { acad_lib.createfromArr(row_t7), acad_lib.createfromArr(row_t8), acad_lib.createfromArr(row_t9), acad_lib.createfromArr(row_t10), acad_lib.createfromArr(row_t11), acad_lib.createfromArr(row_t12), acad_lib.createfromArr(row_t13) };

                // целевой список
                List<Entity> PoL1 = new List<Entity>();
                // создаем выдаивлением треугольники
                Line path3 = new Line(Point3d.Origin, new Point3d(0, 0, hr));
                // These prisms are only hr = 20 high. The alignment below also raises each one by
                // rectH2 − hr = 52, so a prism starting at z = 0 ends at z = 72, the rib height.
                for (int i = 0; i < rows_t1.Length; i++)
                {
                    var tri = acad_lib.Sweep(path3, rows_t1[i]);
                    // вернем на место
                    var ext1 = rows_t1[i].GeometricExtents;
                    var ext3 = tri.GeometricExtents;
                    var dx2 = ext1.MinPoint.X - ext3.MinPoint.X;
                    var dy3 = ext1.MinPoint.Y - ext3.MinPoint.Y;
                    tri.TransformBy(Matrix3d.Displacement(new Vector3d(dx2, dy3, rectH2 - hr)));
                    PoL1.Add(tri);
                }

                // a) создаём блок
                string triBlkName1 = "IXVADEX_Triangle_1";
                BlockReference triBlk1 = acad_lib.CREATE_BLOCK_ELEMENTS(PoL1.ToArray(), triBlkName1);       // helper-функция
                // This reference is added directly before the rotated clones are taken from it.
                acad_lib.Add_Ent(triBlk1);
             
                // b) 2 копии под 180°
                for (int i = 0; i < 2; i++)
                {
                    BlockReference r = triBlk1.Clone() as BlockReference;
                    r.Rotation = i * Math.PI;
                    acad_lib.Add_Ent(r); // создаем
                }
            #endregion


                Matrix3d m1 = Matrix3d.Mirroring(new Line3d(Point3d.Origin, Vector3d.YAxis));
                // As with the rectangular grid, the half turn about the Y-axis line negates z, and
                // the shift of 124 returns geometry from z = −62 to 62. It precedes the clones so
                // they inherit it.
                triBlk1.TransformBy(m1);
                triBlk1.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, (rectH2 - hr / 2) * 2)));

                for (int i = 0; i < 2; i++)
                {
                    BlockReference r = triBlk1.Clone() as BlockReference;
                    r.Rotation = i * Math.PI;
                    acad_lib.Add_Ent(r); 
                }




            }
        }
    }
