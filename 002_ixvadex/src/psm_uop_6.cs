/*
 * Builds a single bored solid and wraps it as block PSM_UOP_6. A frustum is bored out and a flat
 * ring is united beneath it. Four square notches are cut at the rim and two slots at the bore
 * edge. The solid is then raised and passed with ms to acad_lib.CREATE_BLOCK_ELEMENTS.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using System;

namespace ixvadex
{
    class psm_uop_6
    {
        public static BlockReference acadnet_createimage_oporna_plita(Int32 ci, double ms)
        {
            double X = 800; double X01 = 510; double Z = 120; double R = 350; 
            double R01 = 390; double H = 330; double Da = 160; // простенок - z
            double D = 50; // дырка 50

            //ТЕЛО
                    Solid3d wall1 = new Solid3d();
                    wall1.CreateBox(Da, Da, H); // 160 160 330
                    // Each box is centred X - Da / 2 = 720 from the origin on one axis. It
                    // therefore spans 640 to 800, the outer 160 of the radius-800 rim.
                    wall1.TransformBy(Matrix3d.Displacement(new Vector3d(X - Da / 2, 0, 0)));


                    Solid3d wall2 = new Solid3d();
                    wall2.CreateBox(Da, Da, H);
                    wall2.TransformBy(Matrix3d.Displacement(new Vector3d(-X + Da / 2, 0, 0)));


                    Solid3d wall3 = new Solid3d();
                    wall3.CreateBox(Da, Da, H);
                    wall3.TransformBy(Matrix3d.Displacement(new Vector3d(0, X - Da / 2, 0)));


                    Solid3d wall4 = new Solid3d();
                    wall4.CreateBox(Da, Da, H);
                    wall4.TransformBy(Matrix3d.Displacement(new Vector3d(0, -X + Da / 2, 0)));


                    Solid3d s = new Solid3d();
                    // The frustum is 330 - 160 = 170 high and centred on the origin, so it spans z
                    // -85 to 85, with radius 800 at the bottom and 510 at the top. sOut bores
                    // radius 350 through it. sOut1 and s1 are lifted by 330 - 120 = 210, to z 45
                    // to 375 and z -285 to 705 respectively, so the radius-390 cut reaches the
                    // full frustum height.
                    s.CreateFrustum(H - Da, X, X, X01);
                    Solid3d sOut = new Solid3d();
                    sOut.CreateFrustum(H, R, R, R);
                    Solid3d sOut1 = new Solid3d();
                    sOut1.CreateFrustum(H, R01, R01, R01);
                    s.BooleanOperation(BooleanOperationType.BoolSubtract, sOut);
                    sOut1.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, H - Z)));
                    s.BooleanOperation(BooleanOperationType.BoolSubtract, sOut1);
                    Solid3d s1 = new Solid3d();
                    s1.CreateFrustum(H * 3, R01, R01, R01);
                    s1.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, H - Z)));
                    s.BooleanOperation(BooleanOperationType.BoolSubtract, s1);


                    //ОТВЕРСТИЯ
                    Solid3d sOut2 = new Solid3d();
                    Solid3d sOut3 = new Solid3d();
                    // sOut2 minus sOut3 is a 160-thick ring from radius 350 to 800. Shifted down
                    // by 80, it spans z -160 to 0 and is united below the frustum bottom at z -85.
                    sOut2.CreateFrustum(Da, X, X, X);
                    sOut3.CreateFrustum(Da, R, R, R);
                    sOut2.BooleanOperation(BooleanOperationType.BoolSubtract, sOut3);
                    sOut2.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, -Da / 2)));
                    sOut3.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, -Da / 2)));
                    s.BooleanOperation(BooleanOperationType.BoolUnite, sOut2);
                    s.BooleanOperation(BooleanOperationType.BoolSubtract, wall1);
                    s.BooleanOperation(BooleanOperationType.BoolSubtract, wall2);
                    s.BooleanOperation(BooleanOperationType.BoolSubtract, wall3);
                    s.BooleanOperation(BooleanOperationType.BoolSubtract, wall4);


                    //КРЕСТ
                    Solid3d anchor = new Solid3d();
                    Solid3d anchor1 = new Solid3d();
                    anchor.CreateBox(Da / 2, Da / 2, Z);
                    anchor1.CreateBox(Da / 2, Da / 2, Z);


                    // Each 80 x 80 x 120 slot is centred on the radius-390 bore edge at y = ±390
                    // and z = 330 / 2 - 80 = 85. It spans z 25 to 145.
                    anchor.TransformBy(Matrix3d.Displacement(new Vector3d(0, R01, H / 2 - Da / 2)));
                    anchor1.TransformBy(Matrix3d.Displacement(new Vector3d(0, -R01, H / 2 - Da / 2)));
                    s.BooleanOperation(BooleanOperationType.BoolSubtract, anchor);
                    s.BooleanOperation(BooleanOperationType.BoolSubtract, anchor1);

                    // вычисление высоты трехмерного тела
                    Double hh = s.GeometricExtents.MaxPoint.Z - s.GeometricExtents.MinPoint.Z;
                    // Raising by 160, equal to Da, brings the ring's bottom from z -160 to 0.
                    acad_lib.move(s, 0, 0, 160);

                    string name = "PSM_UOP_6";
                    BlockReference acadBlockReference = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { s }, name, Point3d.Origin, ms);
                    return acadBlockReference;
        }
    }
}
