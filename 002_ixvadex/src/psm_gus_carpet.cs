/*
 * Builds a head solid by uniting and subtracting primitives placed around the origin: a ring, a
 * tapered collar, a lug with a rounded end and side slots, two upright plates, and a cut pocket
 * with a plug. Several small cylinders and a block of two swept outlines go into the drawing as
 * separate entities. The head solid is added last, after all its cuts and unions.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using System;
using System.Collections.Generic;
using System.Linq;
using Line = Autodesk.AutoCAD.DatabaseServices.Line;
using Poly = Autodesk.AutoCAD.DatabaseServices.Polyline;

namespace ixvadex
{
    class psm_gus_carpet
    {
        public static void Create()
        {
            double[] narr = { -131.152414831094, 14.4328973488005, 0, -194.986951594848, 142.649800223854, 0, -194.943839787478, 172.089298590321, 0.374128230542303, -177.433016265782, 155.009334870974, 0, -123.439178781373, 155.177221439488, 0, -131.152414831094, 14.4328973488005, 0 };
            double[] arr1 = { -56.0825338118885, -43.2386087193717, 0, -70.5722590363677, -43.2053464437143, 0, -70.5722590363677, 47.5708343574519, 0, -56.5153789847987, 47.5708343574519, 0, -30.5318856426348, 13.3272004900551, 0, -2.6933748036732, 47.5708343574519, 0, 9.32246138738356, 47.5708343574519, 0, 9.41966822619136, -42.7049938524391, 0, -4.83872684943622, -42.7329027581999, 0, -4.9668425020159, 22.7201682258384, 0, -29.8679997345294, -9.24294424202722, 0, -56.7562838584354, 22.4719120395838, 0, -56.0825338118885, -43.2386087193717, 0 };
            double[] arr2 = { 42.808760117535, -43.107727999095, 0, 28.8497497435575, -43.191545023448, 0, 28.3047660836066, 47.5708343574519, 0, 88.3652561510969, 47.4744187221638, 0, 88.3393995899095, 31.3675110434287, 0, 42.7102734990316, 31.3071217750555, 0, 42.808760117535, -43.107727999095, 0 };
            
            // оголовок
            double R1 = 195; // внешний диаметр зубчатого венца d195
            double R2 = 127.5; // диаметр стакана
            double H1 = 220; // 10 мм выше опорной плоскости серьги конечной, это для выравнивания втулки
            double h1 = 20; // высота зубчатого венца
            double zag = 15; // величина заплечика для театра
            double h2 = 200; // высота стакана + заплечик
            Solid3d s0 = acad_lib.CreateRing(R1, R2, h1, 0, 0, null); // тело оголовка
            // Raises the ring by h1/2, and the collar pieces are later raised by h1 so they start
            // at the ring's top face.
            acad_lib.move(s0, 0, 0, h1/2);

            Circle c1 = acad_lib.CreateCircle(R2, R2 + 2 * zag,0);
            Circle c2 = acad_lib.CreateCircle(R2, R2+zag, h2);
            Circle c3 = acad_lib.CreateCircle(R2, R2, 0);
            Circle c4 = acad_lib.CreateCircle(R2, R2 - zag, h2);
            Solid3d s1 = acad_lib.Loft3d(c1, c2);
            Solid3d s2 = acad_lib.Loft3d(c3, c4);
            acad_lib.move(s1, 0, 0, h1);
            acad_lib.move(s2, 0, 0, h1);
            // Removing the inner loft from the outer one leaves a hollow collar h2 tall before it
            // joins the ring.
            s1.BooleanOperation(BooleanOperationType.BoolSubtract, s2);
            s0.BooleanOperation(BooleanOperationType.BoolUnite, s1);
            
            double w1 = 120; // ширина проушины
            double w2 = 60; // толщина
            double h3 = 30;
            double Hz = 170;
            double L1 = 120; // длина проушины
            Solid3d ss0 = new Solid3d();
            ss0.CreateBox(w2, w1, h3); // тело
            // CreateBox centres the box on the origin, so the lug spans x -180 to -120 (centre
            // -150) at height Hz 170.
            acad_lib.move(ss0, -L1 - w2 / 2, 0, Hz); // позиционировние проушины
            s0.BooleanOperation(BooleanOperationType.BoolUnite, ss0); // осн корпус
            double r1 = 15;
            double L3 = 180;
            double phi1 = 90 * Math.PI / 180;
            Solid3d s10 = new Solid3d();
            s10.CreateFrustum(w1, r1, r1, r1);
            // The 90° turn about X lays the cylinder's axis along Y, and at x -180 its radius 15
            // rounds the lug's outer end.
            s10.TransformBy(Matrix3d.Rotation(phi1, Vector3d.XAxis, Point3d.Origin));
            acad_lib.move(s10, -L3, 0, Hz); // позиционировние головки
            Solid3d s01 = new Solid3d();
            s01.CreateBox(w2 + r1, w1, h3 + h1);
            // Centre x = -120 - 7.5 - 30 = -157.5 and z = 170 + 25 = 195 for this 75 by 120 by 50
            // box.
            acad_lib.move(s01, -L1 - r1 / 2 - w2 / 2, 0, Hz + 25);
            s0.BooleanOperation(BooleanOperationType.BoolUnite, s10); //добавим округление
            s0.BooleanOperation(BooleanOperationType.BoolUnite, s01);

            double wh1 = 100;
            double wh2 = 60;
            double wh3 = 30;
            double wh4 = 5;
            Solid3d sh11 = new Solid3d();
            sh11.CreateBox(wh1, wh2, wh3);
            // Centre x = -120 - 30 + 5 = -145, z = 170 + 30 + 5 = 205.
            acad_lib.move(sh11, -L1 - wh2 / 2 + wh4, 0, Hz + wh3 + wh4);
            s0.BooleanOperation(BooleanOperationType.BoolUnite, sh11);


            double W = 82;
            double w = 5;
            double H = 65;
            double LL = 154;
            double LB = 32.5;
            Solid3d sh1 = new Solid3d();
            sh1.CreateBox(W, w, H);
            // The slot centres at y 32.5 and z 220 - 32.5 = 187.5, so it spans z 155 to 220.
            // Mirroring in the plane through the origin with normal Y gives its twin at y -32.5,
            // and both are cut from the head.
            acad_lib.move(sh1, -LL, LB, H1 - H / 2);
            Matrix3d mb = Matrix3d.Mirroring(new Plane(Point3d.Origin, Vector3d.YAxis));
            Solid3d sh2 = sh1.Clone() as Solid3d;
            sh2.TransformBy(mb);
            s0.BooleanOperation(BooleanOperationType.BoolSubtract, sh1);
            s0.BooleanOperation(BooleanOperationType.BoolSubtract, sh2);

            double wh = 5;
            double L2 = 165;
            Solid3d sh = new Solid3d();
            sh.CreateFrustum(130, wh, wh, wh);
            sh.TransformBy(Matrix3d.Rotation(phi1, Vector3d.XAxis, Point3d.Origin));
            acad_lib.move(sh, -L2, 0, h2);
            // This pin and the two discs below are added as their own entities and are not joined
            // to the head.
            acad_lib.Add_Ent(sh);
            double H3 = 10;
            double LH3 = 62;
            Solid3d sh3 = new Solid3d();
            // A frustum 5 high with radius 10 makes a thin disc. After the turn its axis runs
            // along Y, and it sits at y 62, mirrored to y -62.
            sh3.CreateFrustum(wh, H3, H3, H3);
            sh3.TransformBy(Matrix3d.Rotation(phi1, Vector3d.XAxis, Point3d.Origin));
            acad_lib.move(sh3, -L2, LH3, h2);
            Matrix3d mb2 = Matrix3d.Mirroring(new Plane(Point3d.Origin, Vector3d.YAxis));
            Solid3d sh4 = sh3.Clone() as Solid3d;
            sh4.TransformBy(mb2);
            acad_lib.Add_Ent(sh3);
            acad_lib.Add_Ent(sh4);

            // продолжение стрелы
            Poly p0 = acad_lib.createfromArr(narr); // полилиния
            double Hh = 25;
            Line ll = new Line(Point3d.Origin, new Point3d(0, 0, Hh));
            Solid3d vv0 = acad_lib.Sweep(ll, p0);
            // построение
            Extents3d ext_c0 = p0.GeometricExtents;
            Extents3d ext_s0 = vv0.GeometricExtents;
            double xxx0 = ext_c0.MinPoint.X - ext_s0.MinPoint.X;
            double yyy0 = ext_c0.MinPoint.Y - ext_s0.MinPoint.Y;
            // Shifts the swept plate back over its outline in XY, using the difference of the
            // minimum corners of the two extents.
            vv0.TransformBy(Matrix3d.Displacement(new Vector3d(xxx0, yyy0, 0)));

            double phi2 = 90 * Math.PI / 180;
            double L4 = 35;
            double L5 = 60;
            // поворот
            vv0.TransformBy(Matrix3d.Rotation(phi2, Vector3d.XAxis, Point3d.Origin));
            Solid3d vv1 = vv0.Clone() as Solid3d;
            // If the thickness spans y -25 to 0 after the turn, the shifts -35 and +60 place the
            // plates at y -60 to -35 and 35 to 60, symmetric about the XZ plane.
            acad_lib.move(vv0, 0, -L4, 0);
            acad_lib.move(vv1, 0, L5, 0);
            s0.BooleanOperation(BooleanOperationType.BoolUnite, vv0);
            s0.BooleanOperation(BooleanOperationType.BoolUnite, vv1);

            // подточка
            double hs = 20;
            double ds = 1.5;
            Solid3d ssh = new Solid3d();
            // Radius 127.5 - 10 - 1.5 = 116, and the 20-high cylinder centred at z 210 spans 200
            // to 220.
            ssh.CreateFrustum(hs, R2 - h1 / 2 - ds, R2 - h1 / 2 - ds, R2 - h1 / 2 - ds);
            acad_lib.move(ssh, 0, 0, h2 + hs / 2);

            // соединение
            Poly[] arr = { acad_lib.createfromArr(arr1), acad_lib.createfromArr(arr2) };
            Line lp = new Line(Point3d.Origin, new Point3d(0, 0, 5));
            // формирование тела над точкой
            List<Entity> entlist = new List<Entity>();
            for (int i = 0; i < arr.Length; i++)
            {
                Solid3d s = acad_lib.Sweep(lp, arr[i]);
                // ориентация по первоначальному каркасу
                Extents3d ext_c = arr[i].GeometricExtents;
                Extents3d ext_s = s.GeometricExtents;
                double xxx = ext_c.MinPoint.X - ext_s.MinPoint.X;
                double yyy = ext_c.MinPoint.Y - ext_s.MinPoint.Y;
                s.TransformBy(Matrix3d.Displacement(new Vector3d(xxx, yyy, 0)));
                s.TransformBy(Matrix3d.Rotation(phi2, Vector3d.ZAxis, Point3d.Origin));
                entlist.Add(s);
            }
            string name_block = "IXVADEX_MG";
            BlockReference block = acad_lib.CREATE_BLOCK_ELEMENTS(entlist.ToArray(), name_block, Point3d.Origin, 1);
            // The lettering block is raised to z 220 and added separately from the head.
            acad_lib.move(block, 0, 0, 220);
            acad_lib.Add_Ent(block);
            double W1 = 30;
            double W2 = 30;
            double LL1 = 108;
            Solid3d sb1 = new Solid3d();
            sb1.CreateBox(W1, W1, W2);
            // The 30 cube centred at x 123, z 205 spans x 108 to 138 and z 190 to 220, cutting a
            // pocket into the collar's top.
            acad_lib.move(sb1, LL1 + W1 / 2, 0, h2 + h1 - W2/2);
            s0.BooleanOperation(BooleanOperationType.BoolSubtract, sb1);
            Solid3d s3 = new Solid3d();
            s3.CreateBox(W1-2, W1-2, W2-2);
            // The 28 box centred at x 120, z 205.5 spans x 106 to 134 and z 191.5 to 219.5. It is
            // joined to the ssh cylinder, and both enter the head only after the pocket has been
            // cut.
            acad_lib.move(s3, LL1 + W1 / 2 -3, 0, h2 + h1 - W2 / 2 +0.5 );
            ssh.BooleanOperation(BooleanOperationType.BoolUnite, s3);
            s0.BooleanOperation(BooleanOperationType.BoolUnite, ssh);
            acad_lib.Add_Ent(s0);

        }
    }
}
