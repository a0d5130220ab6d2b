/*
 * Builds one solid and adds it to the drawing. A closed outline, symmetric about the Y axis, is
 * drawn as a polyline and handed to IxvaDex_body.Make_3d together with a vertical line. A
 * horizontal cylinder is then cut out of the resulting body. Two rectangular plates are united
 * onto it: one at the bottom, and one at the top with a round cutout. All sizes are local
 * constants derived from each other.
 */
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace ixvadex
{
    static class PU
    {

        public static void Create()
        {
            double sidi = 1000;
            double D = 680;
            double d = 625;
            double secMapterXMain = 500;
            double secMapterYMain = 430;
            double secMapterYCircl = 290;
            double baseBoxThics = 1000;
            double d3 = 197;
            double secCircleZMove = 309;
            // (625 - 500) / 2 = 62.5. This value is the plate thickness and also feeds the
            // cylinder's X offset.
            double sloiR = (d - secMapterXMain) / 2;
            double d1 = 200;
            // (430 - 290) / 2 = 70, the height of the slanted step between pppppppp and ppppppppp.
            double secBaseMapterYMain = (secMapterYMain - secMapterYCircl) / 2;
            // 500 - 62.5 - 70 = 367.5, so the lowest outline points sit at y = -367.5 and the step
            // begins at y = -297.5.
            double yMinus = baseBoxThics / 2 - sloiR - secBaseMapterYMain;

            Point2d p0 = new Point2d(0, 0);
            // The points run from the lower left corner (-340, -500) up and across to the bottom
            // centre. They then mirror with positive X back to the lower right corner, and
            // arrCircle keeps that order.
            Point2d p = new Point2d(-D / 2, -sidi / 2);
            Point2d pp = new Point2d(-D / 2, 328);
            Point2d ppp = new Point2d(-312, 356);
            Point2d pppp = new Point2d(-312, 500);
            Point2d ppppp = new Point2d(-secMapterXMain / 2, 500);
            Point2d pppppp = new Point2d(-secMapterXMain / 2, 50);
            Point2d ppppppp = new Point2d(-secMapterYMain / 2, 50);
            Point2d pppppppp = new Point2d(-secMapterYMain / 2, -yMinus + secBaseMapterYMain);
            Point2d ppppppppp = new Point2d(-secMapterYCircl / 2, -yMinus);

            Point2d pppppppppp = new Point2d(secMapterYCircl / 2, -yMinus);
            Point2d ppppppppppp = new Point2d(secMapterYMain / 2, -yMinus + secBaseMapterYMain);
            Point2d pppppppppppp = new Point2d(secMapterYMain / 2, 50);
            Point2d ppppppppppppp = new Point2d(secMapterXMain / 2, 50);
            Point2d pppppppppppppp = new Point2d(secMapterXMain / 2, 500);
            Point2d ppppppppppppppp = new Point2d(312, 500);
            Point2d pppppppppppppppp = new Point2d(312, 356);
            Point2d ppppppppppppppppp = new Point2d(D / 2, 328);
            Point2d pppppppppppppppppp = new Point2d(D / 2, -sidi / 2);
            var arrCircle = new Point2d[] { p, pp, ppp, pppp,ppppp,pppppp, ppppppp, pppppppp, ppppppppp, pppppppppp, ppppppppppp, pppppppppppp, ppppppppppppp, pppppppppppppp, ppppppppppppppp, pppppppppppppppp, ppppppppppppppppp, pppppppppppppppppp };
            //now Make sketch

            ObjectId sloiRingID = acad_lib.DrawPline(arrCircle);


            // The line runs from z = -500 to z = 500, centred on the origin, and is passed with
            // the outline to Make_3d.
            Line txtLine = new Line(new Point3d(0, 0, -sidi / 2), new Point3d(0, 0, sidi / 2));
            ObjectId Traektoria = acad_lib.Add_Ent(txtLine);

            Solid3d mainSloiRing = IxvaDex_body.Make_3d(sloiRingID, Traektoria);

            //Сделаем цилиндр
            Solid3d moveCyl = new Solid3d();
            double radmoveCyl = d1 / 2;
            // CreateFrustum takes height, X radius, Y radius and top radius, so equal radii give a
            // cylinder of length 680 and radius 100 along Z, centred on the origin. The quarter
            // turn about Y lays it along X.
            moveCyl.CreateFrustum(D, radmoveCyl, radmoveCyl, radmoveCyl);
            moveCyl.TransformBy(Matrix3d.Rotation(Math.PI / 2, new Vector3d(0, 1, 0), new Point3d(0, 0, 0)));
            // axisX is (430 + 62.5) / 2 = 246.25. Because the cylinder now lies along X, this
            // slides it along its own axis to span x from -93.75 to 586.25. axisY is -297.5 + 100
            // = -197.5, which puts its lowest line at y = -297.5.
            double axisX = (secMapterYMain + sloiR) / 2;
            double axisY = -yMinus + secBaseMapterYMain + radmoveCyl;
            IxvaDex_body.Move(moveCyl, axisX, axisY, 0);

            if (mainSloiRing!=null)
            {
                mainSloiRing.BooleanOperation(BooleanOperationType.BoolSubtract, moveCyl);
            }



            //Теперь делаем основание
            Solid3d baseBox = new Solid3d();
            // CreateBox centres an 803 by 500 by 62.5 box on the origin. After the quarter turn
            // about Z, the 803 side lies along Y, spanning ±401.5.
            baseBox.CreateBox(baseBoxThics - d3, secMapterXMain, sloiR);
            baseBox.TransformBy(Matrix3d.Rotation(Math.PI / 2, new Vector3d(0, 0, 1), new Point3d(0, 0, 0)));


            Solid3d solid3DBaseR = new Solid3d();
            solid3DBaseR.CreateFrustum(D, secMapterXMain / 2, secMapterXMain / 2, secMapterXMain / 2);
            solid3DBaseR.TransformBy(Matrix3d.Rotation(Math.PI / 2, new Vector3d(0, 0, 1), new Point3d(0, 0, 0)));
            // This cylinder has radius 250 and is centred at y = 309. Subtracting it notches the
            // box from y = 59 out to its edge at 401.5.
            IxvaDex_body.Move(solid3DBaseR, 0, secCircleZMove, 0);

            if (baseBox != null)
            {
                baseBox.BooleanOperation(BooleanOperationType.BoolSubtract, solid3DBaseR);
            }


            // (1000 - 62.5) / 2 = 468.75, so the plate's upper face reaches z = 500, the top of
            // the path.
            IxvaDex_body.Move(baseBox, 0, 0, (sidi - sloiR) / 2);

            Solid3d baseArm = new Solid3d();
            baseArm.CreateBox(baseBoxThics - d3, secMapterXMain, sloiR);
            baseArm.TransformBy(Matrix3d.Rotation(Math.PI / 2, new Vector3d(0, 0, 1), new Point3d(0, 0, 0)));
            // The same plate without the notch, moved so its lower face sits at z = -500.
            IxvaDex_body.Move(baseArm, 0, 0, -(sidi - sloiR) / 2);

            mainSloiRing.BooleanOperation(BooleanOperationType.BoolUnite, baseArm);
            mainSloiRing.BooleanOperation(BooleanOperationType.BoolUnite, baseBox);
            acad_lib.Add_Ent(mainSloiRing);



        }
    }
}
