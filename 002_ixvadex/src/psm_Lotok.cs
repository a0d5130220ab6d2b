/*
 * Builds a conveyor trough as one solid: half of a closed cross-section is laid out as 2D points,
 * add_Simetric_Pnts_ByY extends it to the full outline, and two segments get arcs. The outline is
 * swept along a straight Z path, and the solid is added to the drawing.
 */
#region Using directives

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Windows;
using System;
using System.Collections.Generic;
using acApp = Autodesk.AutoCAD.ApplicationServices.Application;
#endregion


namespace ixvadex
    {
    static class psm_Lotok
        {
        public static void create()
            {
            int Height = 590, ah1 = 400, Width = 550, Width1 = 450, h1 = 75, h2 = 330, er = 3, alL = 750;   // alL примерная длина полилинии для лотка
            // (550 - 400) / 2 is integer arithmetic, so ah2 is exactly 75.
            double ah2 = (Width - ah1) / 2, R1 = 30;
            int pR1 = 80,
                pR2 = 5,
                rLen = 200,// Радиус патрубка       Длинна патрубка
                rAng = 75;
            double ang1 = Math.PI / 8;  // выпуклость скругления на стенке конвейерного лотка
            double aOfs = (Height - Width) / 2, fR = 3 * rLen / 2;  //Расстояние до оси патрубка от центра полилинии сечения
            Point3d origin = new Point3d(0, 0, 0);
            List<Point2d> pnts = new List<Point2d>();
            pnts.Add(new Point2d(Width / 2, 0));
            pnts.Add(new Point2d(Width / 2, Width1));
            pnts.Add(new Point2d(Width / 2 - er, Width1));
            pnts.Add(new Point2d(Width / 2 - er, h1 + h2));
            pnts.Add(new Point2d(Width / 2 - ah2, h1 + h2));
            pnts.Add(new Point2d(Width / 2 - ah2, h1 + ah1 / 2));
            pnts.Add(new Point2d(0, h1));
            pnts = acad_lib.add_Simetric_Pnts_ByY(pnts);

            Polyline pl1 = acad_lib.CreatePoly(pnts, 0, true);
            // Bulge π/8 ≈ 0.393 gives an arc of 4·atan(0.393) ≈ 86°. The indices 5 and 6 depend on
            // the vertex order returned by add_Simetric_Pnts_ByY.
            pl1.SetBulgeAt(5, ang1);
            pl1.SetBulgeAt(6, ang1);

            // The path runs from z = -745 to z = 745, a 1490 mm trough centred on the origin.
            Line axPath = new Line(new Point3d(0, 0, (-alL + pR2)), new Point3d(0, 0, ((alL - pR2))));  //Полилинии по оси лотка
            Solid3d LotokWithFr = acad_lib.Sweep(axPath, pl1);
            acad_lib.Add_Ent(LotokWithFr);
            }
        }
    }
