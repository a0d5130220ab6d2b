/*
 * Builds a 3D solid model of a trough section and wraps it in a block reference. A profile is
 * swept along Z to form the trough body. Thin lofted end pieces close both ends. Four tapered
 * support beams are lofted, copied by rotation and merged. Every part is rotated so the length
 * runs along Y, and all parts are united into one solid. A clone of that solid is handed to
 * acad_Func.CREATE_BLOCK_ELEMENTS. All dimensions are integers in drawing units, and scale is used
 * only when the block is created.
 */
using System;
using Autodesk.AutoCAD.Geometry;
using milevo;
using Autodesk.AutoCAD.DatabaseServices;
using System.Collections.Generic;
using AcCm = Autodesk.AutoCAD.Colors.Color;

namespace psm_cfunc
{
    static class psm_Lotok
    {
        /// <summary>
        /// The scale argument is not used in the geometry; it is only passed to
        /// CREATE_BLOCK_ELEMENTS, so the solid is always built at full size.
        /// </summary>
        public static BlockReference create(double scale)
        {
            //************************ ЗАДАВАЕМЫЕ ПАРАМЕТРЫ ***********************
            //лоток
            int Lb = 590;//длина
            int Wb = 400;//ширина верхняя
            int W1 = 550;//ширина верхняя полилинии
            int W = 450;//ширина нижняя 
            int H = 75;//Высота
            int H1 = 330;//высота
            int T = 3;//толщина
            // Half length: the body is swept to ±(LL − T_TR) = ±745, and the 5-thick end pieces
            // fill the rest up to ±750, giving a total length of 1500.
            int LL = 750; //получуммма длина (в одном направлении) А

            //опора 
            int Lop = 200;
            //**********************************************************************
            double Wop = (W1 - Wb) / 2;
            int H_Top_Base = 30;
            int H_Base = 80;


            //толщина трубы
            int T_TR = 5;


            //опорная балка
            int h_b = 75;
            // neot = 3 × 200 / 2 = 300 is the distance of each beam pair's centre from the middle,
            // measured along the length.
            int neot = 3 * Lop / 2;           

            //прочее
            double r_mx = Math.PI / 8;
            // S = (590 − 550) / 2 = 20 is both the depth and the widening of the beam loft. The
            // beams add 20 on each side, bringing the overall width from W1 = 550 to Lb = 590.
            double S = (Lb - W1) / 2;

            Point3d o = new Point3d(0, 0, 0);

            #region полилиния
            /* полилиния*/
            List<Point2d> line = new List<Point2d>();
            // The profile is traced from the outer bottom corner. With the given values the points
            // are (275,0), (275,450), (272,450), (272,405), (200,405), (200,275), (0,75), forming
            // the 3-thick wall and the ledge at H + H1 = 405.
            line.Add(new Point2d(W1 / 2, 0));
            line.Add(new Point2d(W1 / 2, W));                       //
            line.Add(new Point2d(W1/ 2 - T, W));                     //
            line.Add(new Point2d(W1 / 2 - T, H + H1));              //_|
            line.Add(new Point2d(W1 / 2 - Wop, H + H1));            //
            line.Add(new Point2d(W1 / 2 - Wop, H + Wb / 2));        //
            line.Add(new Point2d(0, H));

            // Only points with x ≥ 0 are listed before add_Simetric_Pnts_ByY. The bulge indices
            // set below depend on the vertex order of the list it returns.
            line = acad_lib.add_Simetric_Pnts_ByY(line);

            Polyline polly_line = acad_lib.CreatePoly(line, 0, true);
            // A bulge is the tangent of a quarter of the arc angle, so π/8 ≈ 0.393 turns each of
            // these two segments into an arc of about 86°.
            polly_line.SetBulgeAt(5, r_mx);
            polly_line.SetBulgeAt(6, r_mx);

            /*вытягивание*/
            Line path_za_line = new Line(
                new Point3d(0, 0, -LL + T_TR),
                new Point3d(0, 0, LL-T_TR));

            // The sweep path runs along Z, so the profile is extruded from −745 to 745 before the
            // rotation below.
            Solid3d za_plita = acad_lib.Sweep(path_za_line as Entity, polly_line);
            #endregion

            #region труба       
            /* труба */
            List<Point2d> circle1 = new List<Point2d>();
            circle1.Add(new Point2d(W1 / 2, 0));
            circle1.Add(new Point2d(W1 / 2, H_Base));
            // End piece outline: (275,0), (275,80), then a 30-wide chamfer down to (245,50), then
            // across to (0,50). circle2 repeats this with every top point raised by T_TR = 5.
            circle1.Add(new Point2d(W1 / 2 - H_Top_Base, H_Base - H_Top_Base));
            circle1.Add(new Point2d(0, H_Base - H_Top_Base));

            circle1 = acad_lib.add_Simetric_Pnts_ByY(circle1);
            List<Point2d> circle2 = new List<Point2d>();
            circle2.Add(new Point2d(W1 / 2, 0));
            circle2.Add(new Point2d(W1 / 2, H_Base + T_TR));
            circle2.Add(new Point2d(W1 / 2 - H_Top_Base, H_Base - H_Top_Base + T_TR));
            circle2.Add(new Point2d(0, H_Base - H_Top_Base + T_TR));

            circle2 = acad_lib.add_Simetric_Pnts_ByY(circle2);

            Polyline POLL1 = acad_lib.CreatePoly(circle1, 0, true);
            Polyline POLL2 = acad_lib.CreatePoly(circle2, 0, true);
            // Setting Elevation to T_TR puts the second outline 5 above the first, so Loft3d
            // yields a piece 5 thick.
            POLL2.Elevation = T_TR;

            /*вытягивание*/
            Solid3d tr = acad_lib.Loft3d(POLL1, POLL2);
            #endregion   

            #region опорная балка 
            /*опорная балка полилиния*/
            List<Point2d> line_2_1 = new List<Point2d>();
            line_2_1.Add(new Point2d(Lop / 2, 0));
            line_2_1.Add(new Point2d(Lop / 2, h_b));
            line_2_1.Add(new Point2d(-Lop / 2, h_b));
            line_2_1.Add(new Point2d(-Lop / 2, 0));


            List<Point2d> line_2_2 = new List<Point2d>();
            line_2_2.Add(new Point2d(Lop / 2 + S, 0));
            line_2_2.Add(new Point2d(Lop / 2 + S, (h_b + S)));
            line_2_2.Add(new Point2d(-Lop / 2 - S, (h_b + S)));
            line_2_2.Add(new Point2d(-Lop / 2 - S, 0));

            /*вытягивание полилинии*/
            Polyline polly_line_2_1 = acad_lib.CreatePoly(line_2_1, 0, true);
            Polyline polly_line_2_2 = acad_lib.CreatePoly(line_2_2, 0, true);
            // At elevation S = 20 the larger rectangle (240 by 95, against 200 by 75) makes the
            // loft flare outward over a depth of 20.
            polly_line_2_2.Elevation = S;

            Solid3d line_1_2D3 = acad_lib.Loft3d(polly_line_2_1, polly_line_2_2);
            #endregion

            /*поворот лотка*/
            za_plita.TransformBy(Matrix3d.Rotation(Math.PI / 2, Vector3d.XAxis, o));

            /*параметры для поворота на 90 c 2 боков*/
            line_1_2D3.TransformBy(Matrix3d.Rotation( Math.PI / 2,Vector3d.XAxis, o));
            line_1_2D3.TransformBy(Matrix3d.Rotation(Math.PI / 2, Vector3d.ZAxis, o));
            // After both rotations the beam's depth of 20 runs along X from 0 to 20, with its
            // width along Y. The shift by −Lb/2 = −295 and neot = 300 places it at X −295 to −275,
            // flared face against the outer wall at −W1/2 = −275.
            line_1_2D3.TransformBy(Matrix3d.Displacement(new Vector3d(-Lb / 2.0, neot, 0)));

            /*опорная балка с 1 боку*/
            Solid3d line_2_2D3 = line_1_2D3.Clone() as Solid3d;
            // The half turn about the vertical line through (0, 300) moves the copy to X 275 to
            // 295 on the opposite wall, keeping it at Y = 300.
            line_2_2D3.TransformBy(Matrix3d.Rotation(Math.PI, Vector3d.ZAxis, new Point3d(0, neot, 0)));

            /*2 опорных балки*/
            line_1_2D3.BooleanOperation(BooleanOperationType.BoolUnite, line_2_2D3);

            /*опорные балки с другого конца*/
            Solid3d line_3_2D3 = line_1_2D3.Clone() as Solid3d;
            // A half turn about the origin copies the pair to Y = −300, giving four beams in
            // total.
            line_3_2D3.TransformBy(Matrix3d.Rotation(Math.PI, Vector3d.ZAxis, o));
            line_1_2D3.BooleanOperation(BooleanOperationType.BoolUnite, line_3_2D3);

            /*труба с одного конца лотка*/
            tr.TransformBy(Matrix3d.Rotation(Math.PI / 2, Vector3d.XAxis, o));
            // Rotated like the body, the 5-thick end piece spans Y 0 to −5. Moving it by LL = 750
            // places it at 745 to 750, exactly closing the gap left by the shortened sweep.
            tr.TransformBy(Matrix3d.Displacement(new Vector3d(0, LL, 0)));
            // A clone is united here because tr itself is turned round next and reused for the far
            // end.
            za_plita.BooleanOperation(BooleanOperationType.BoolUnite, tr.Clone() as Solid3d);

            /*труба с другого конца лотка*/
            tr.TransformBy(Matrix3d.Rotation(Math.PI, Vector3d.ZAxis, o));
            // After the half turn tr lies at Y −745 to −750 and is united directly.
            za_plita.BooleanOperation(BooleanOperationType.BoolUnite, tr);

            /*конечная сумма*/
            za_plita.BooleanOperation(BooleanOperationType.BoolUnite, line_1_2D3);


            List<Entity> blrefs = new List<Entity>();
            blrefs.Add(za_plita.Clone() as Entity);
            string blockname = "_IXVADEX_VDS_LOTOK_450_OSNOVA";
            BlockReference br = acad_Func.CREATE_BLOCK_ELEMENTS(ref blrefs, blockname, new Point3d(0, 0, 0), scale);


            // Only a clone of the merged solid goes into the block list, so the working solid is
            // disposed here.
            if (!za_plita.IsDisposed) za_plita.Dispose();

            return br;

        }    
    }
}
