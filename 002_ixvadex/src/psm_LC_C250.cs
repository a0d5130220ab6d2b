#region Using directives

using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Windows;
using acApp = Autodesk.AutoCAD.ApplicationServices.Application;
#endregion
#region Comments
/* https://help.autodesk.com/view/OARX/2018/ENU/?guid=GUID-ABF13707-79BB-4804-8F08-749C90CDC251 - свойства 2D полилинии
     Свойство Bulge - выпуклость у сегментов полилинии.
  https://help.autodesk.com/view/OARX/2018/ENU/?guid=GUID-79EE2338-A6F8-48AC-BBCE-8EC524732CC4 - свойства 3D полилинии.
  У 3D полилинии нет свойства Bulge
  Для создания окружности нужно, чтобы центр окружности был точкой на полилинии, например первой точкой.
  Как в методе CreateRing
*/
#endregion
namespace ixvadex
    {
    /// <summary>
    /// Static builder for the support ring model; every dimension is fixed inside Create, and only
    /// count, scale, rotation, offset and position come from callers.
    /// </summary>
    static class psm_LC_C250
        {
        /******************************************************************************************************************************/
        /*Отвод радиусом R1 угол в радианах. Труба в местах стыковки отвода с примыкающими кольцами умыкнута на w внутри тору
        Для фланцев, ушей, комплектующих
        */
        public static Solid3d otv1(double R1, double W, double w, double aCnt, double aSim, double h, double ang2 = 0, Solid3d bodyAdd = null)
            {            /*Отвод тупой краями симметричный относительно Центральная точка кольца называется координатнй центр w- ширина трубы, W ширина dop кольца, R1 радиус оси симметрии кольца*/
            // R is the axis radius of the bend tube, W/2 inside R1; with R1 = 425 and W = 100 it
            // is 375.
            double R = R1 - W / 2;
            // The bend spans aCnt ± aSim radians, so aSim is half the arc, not the whole arc.
            double Angle1 = aCnt - aSim;
            double Angle2 = aCnt + aSim;
            Solid3d osnTor = acad_lib.CreateRing(R + w / 2, R - w / 2, h, Angle1, Angle2);
            Solid3d tore1 = new Solid3d();
            // Round end plugs of diameter w, height h, placed at both arc ends so the bend gets
            // rounded tips.
            tore1.CreateFrustum(h, w / 2, w / 2, w / 2);
            Solid3d tore2 = tore1.Clone() as Solid3d;
            tore1.TransformBy(Matrix3d.Displacement(new Vector3d(R * (Math.Cos(Angle1)), R * (Math.Sin(Angle1)), 0)));
            tore2.TransformBy(Matrix3d.Displacement(new Vector3d(R * (Math.Cos(Angle2)), R * (Math.Sin(Angle2)), 0)));
            osnTor.BooleanOperation(BooleanOperationType.BoolUnite, tore1);
            osnTor.BooleanOperation(BooleanOperationType.BoolUnite, tore2);
            Solid3d outtor0 = osnTor.Clone() as Solid3d;  // метод Clone() Создание копии объекта внутреннего класса
            Point3d origin = new Point3d(0, 0, 0);
            // Rotating a copy by π and uniting gives the bend and its opposite; the π/2 copy below
            // then makes four bends, 90° apart.
            outtor0.TransformBy(Matrix3d.Rotation(Math.PI, Vector3d.ZAxis, origin));
            outtor0.BooleanOperation(BooleanOperationType.BoolUnite, osnTor);
            Solid3d outtor90 = outtor0.Clone() as Solid3d;
            outtor90.TransformBy(Matrix3d.Rotation(Math.PI / 2, Vector3d.ZAxis, origin));
            outtor0.BooleanOperation(BooleanOperationType.BoolUnite, outtor90);
            // ang2 = 0 means no extra copy; any other value adds the whole four-bend set again,
            // turned by ang2.
            if (ang2 != 0)
                {
                Solid3d oCnt = outtor0.Clone() as Solid3d;
                oCnt.TransformBy(Matrix3d.Rotation(ang2, Vector3d.ZAxis, origin));
                outtor0.BooleanOperation(BooleanOperationType.BoolUnite, oCnt);
                }
            // bodyAdd is united last, so it is not copied by the rotations above.
            if (bodyAdd != null) outtor0.BooleanOperation(BooleanOperationType.BoolUnite, bodyAdd);
            return outtor0;
            }
        public static BlockReference Create(int earscount, double ms, double rot, double aOff, Point3d move)
            {
            //дополнение  параметр для вставки позиций Axis отклонение от оси 0 в мм.
            double angle = Math.PI / 180 * 45; //45 угол для отвода
            double angle1 = Math.PI / 180 * 72;  // угол для второго отвода
            double angle2 = Math.PI / 180 * 6;
            double angle3 = Math.PI / 180 * 3;
            double Th = 10;  // толщина стенки кольца   
            double D = 425;   // радиус кольца
            double W = 100;   //  ширина кольца
            double w = 50;  // Ширина трубы внутри кольца
            double x = 115;  // расстояние между кольцами x
            double y = 100;  // диаметр трубы в районе ушей
            // The inner otv1 call gives four narrow bends at 72° ± 3°, doubled by the 36° turn; it
            // becomes bodyAdd of the outer call, which adds four 45° ± 6° bends.
            Solid3d s1 = otv1(D, W, w, angle, angle2, Th, 0, otv1(D, W, w, angle1, angle3, Th, Math.PI / 180 * 36));  //отвод 1
            // D is used as the outer radius, so ds = 425 - 100 = 325 is the inner edge of the
            // ring.
            double ds = D - W; // внутренний радиус кольца
            Solid3d ring = acad_lib.CreateRing(D, ds, Th, 0, 0, s1); // кольцо с отводами
            double deltaY = 6;   // Y- ширина вырезка от среза кольца
            double deltaZ = 6;   // Z- ширина кольца
            Solid3d cil = acad_lib.CreateRing(ds, ds - deltaY, x, 0, 0, null); // обечайка по высоте ушей
            // CreateRing output is moved up by x/2, which puts the shell between z = 0 and z = x
            // if the ring is centred on z = 0.
            cil.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, x / 2)));
            double erW = 50;  // ширина полки
            Solid3d oEr = acad_lib.CreateRing(ds - deltaY, ds - deltaY - erW, deltaZ, 0, 0, null); // полка внутри обечайки
            oEr.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, x / 2)));
            ring.BooleanOperation(BooleanOperationType.BoolUnite, cil);
            ring.BooleanOperation(BooleanOperationType.BoolUnite, oEr);
            // создание уха
            double y1 = 66;    //ширина
            double z1 = 66;    // Высота
            // Box depth (115 - 6) / 2 = 54.5, half the height left after the shelf.
            double z2 = (x - deltaZ) / 2;  //Длина
            Solid3d blok = new Solid3d();
            blok.CreateBox(y1, z1, z2);
            double w1 = 80;    //ширина    стали тоньше до первой высоты
            double z5 = 72;    // Высота
            Polyline rec = acad_lib.CreateRectangle(w1, w1, 0);  //Rectangle(double width, double length, double elev)
            Polyline rec1 = acad_lib.CreateRectangle(z5, z5, x);
            Solid3d t4_1 = acad_lib.Loft3d(rec, rec1);
            Polyline rec2 = acad_lib.CreateRectangle(w1 - deltaY, w1 - deltaY, 0);  //Rectangle(double width, double length, double elev)
            Polyline rec3 = acad_lib.CreateRectangle(z5 - deltaY, z5 - deltaY, x);
            Solid3d t4_2 = acad_lib.Loft3d(rec2, rec3);
            t4_1.BooleanOperation(BooleanOperationType.BoolSubtract, t4_2);
            // The lofted lug tube is pushed to -Y so its wall reaches the ring edge; the offset is
            // 425 - 66 = 359.
            t4_1.TransformBy(Matrix3d.Displacement(new Vector3d(0, -(D - (z5 - deltaY)), 0)));
            // Box sits at the top half of the lug height, z = 115 - 27.25, and cuts the inside of
            // the lug.
            blok.TransformBy(Matrix3d.Displacement(new Vector3d(0, -(D - z5 - (y1 - deltaY)), x - (x - deltaZ) / 2 / 2)));
            Solid3d uho1 = t4_1.Clone() as Solid3d;
            Solid3d bloc = blok.Clone() as Solid3d;
            // Counts 4 and 2 place lugs by 90° or 180°; count 1 and 3 are handled in the merge
            // section, and any other count gets no lugs.
            if (earscount == 4)  // для создания 4 колец совместить в один
                {
                // Each pass clones from uho1 and bloc so the rotations do not build on one
                // another.
                for (int i = 0; i < earscount; i++)
                    {
                    Solid3d uho = uho1.Clone() as Solid3d;
                    Solid3d bl = bloc.Clone() as Solid3d;
                    double chos = i * Math.PI / 2;
                    uho.TransformBy(Matrix3d.Rotation(chos, Vector3d.ZAxis, Point3d.Origin));
                    bl.TransformBy(Matrix3d.Rotation(chos, Vector3d.ZAxis, Point3d.Origin));
                    ring.BooleanOperation(BooleanOperationType.BoolUnite, uho);
                    ring.BooleanOperation(BooleanOperationType.BoolSubtract, bl);
                    }
                }
            else if (earscount == 2)
                {
                for (int i = 0; i < 2; i++)
                    {
                    Solid3d uho = uho1.Clone() as Solid3d;
                    Solid3d bl = bloc.Clone() as Solid3d;
                    double chos = i * Math.PI;
                    uho.TransformBy(Matrix3d.Rotation(chos, Vector3d.ZAxis, Point3d.Origin));
                    bl.TransformBy(Matrix3d.Rotation(chos, Vector3d.ZAxis, Point3d.Origin));
                    ring.BooleanOperation(BooleanOperationType.BoolUnite, uho);
                    ring.BooleanOperation(BooleanOperationType.BoolSubtract, bl);
                    }
                }
            // pricel 
            double[] points = new double[]
              { 
            -58.9377982666348,  319.611226235064,  0.00484781334668356, 
            -64.9485684550271,  318.443301011013,  0, 
            -64.9485684550271,  425,               0, 
            65,                 425,               0,
            65.0021928613771,   318.433218937994,  0.00524961610287335, 
            59,                 319.596351845848,  0, 
            59,                 419,               0, 
            -58.9485684550271,  419,               0, 
            -58.9377982666348,  319.611226235064,  0
            };
            Polyline pts = acad_lib.createfromArr(points);  //создание полилинии из массива       
            Line l = new Line(Point3d.Origin, new Point3d(0, 0, x));
            // Sweeping along a line from the origin can shift the profile; comparing minimum
            // corners of the profile and solid moves the solid back so its X/Y match the profile.
            Solid3d p = acad_lib.Sweep(l, pts);
            Extents3d spErr = pts.GeometricExtents;
            Extents3d phnErr = p.GeometricExtents;
            double delX = spErr.MinPoint.X - phnErr.MinPoint.X;
            double delY = spErr.MinPoint.Y - phnErr.MinPoint.Y;
            p.TransformBy(Matrix3d.Displacement(new Vector3d(delX, delY, 0)));
            // pricel cut
            string stroch5 = "IXVADEX_PETLY";
            double cutR = 10;
            double rLen = 150;
            double cutMove = 50;
            double cutA = Math.PI / 180 * 90;  // угол для фаски
            Solid3d cut = new Solid3d();
            // A rod of radius 10 and length 150 turned 90° about Y lies along X and cuts a hole
            // across the loop at height x/2.
            cut.CreateFrustum(rLen, cutR, cutR, cutR);
            cut.TransformBy(Matrix3d.Rotation(cutA, Vector3d.YAxis, Point3d.Origin));
            cut.TransformBy(Matrix3d.Displacement(new Vector3d(0, D - cutMove, x / 2)));
            p.BooleanOperation(BooleanOperationType.BoolSubtract, cut);
            // Loops go into a block so clones can be placed by Rotation only.
            BlockReference recPets = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { p }, stroch5, Point3d.Origin, 1);
            #region ramka ob.psm_LC_C250 
            double w10 = 118;    //ширина  
            double z20 = (x - deltaZ) / 2;  //Длина
            double z21 = D;
            Solid3d bloc1 = new Solid3d();
            bloc1.CreateBox(w10, z21, z20);
            // Cutter frame spans y from 0 to D, on the +Y side, at the upper half of the height.
            bloc1.TransformBy(Matrix3d.Displacement(new Vector3d(0, z21 / 2, x - z20 / 2)));
            #endregion
            #region merge
            List<Entity> list = new List<Entity>();
            // With count 1 the loop block goes into the final block with the ring.
            if (earscount == 1)
                {
                list.Add(recPets);
                ring.BooleanOperation(BooleanOperationType.BoolSubtract, bloc1);   //блок на выход
                ring.BooleanOperation(BooleanOperationType.BoolUnite, t4_1);
                ring.BooleanOperation(BooleanOperationType.BoolSubtract, blok);

                }

            else if (earscount == 3)
                {
                // 2π lands on the same spot as 0, so the three stations are +Y side turned by 90°,
                // -90° and a full turn.
                double[] M = new double[] { Math.PI / 2, -Math.PI / 2, 2 * Math.PI };
                for (int i = 0; i < M.Length; i++)
                    {
                    Solid3d bloc2 = bloc1.Clone() as Solid3d;
                    double f = M[i];
                    BlockReference ponr = recPets.Clone() as BlockReference;
                    ponr.Rotation = M[i];
                    bloc2.TransformBy(Matrix3d.Rotation(f, Vector3d.ZAxis, Point3d.Origin));
                    ring.BooleanOperation(BooleanOperationType.BoolSubtract, bloc2);           //блок для уменьшения рамки в зонах патрубков
                    // t4_1 and blok are not turned: the one lug stays at -Y, the quarter the three
                    // loops leave free; the first pass uses them up.
                    ring.BooleanOperation(BooleanOperationType.BoolUnite, t4_1);               //Додавание патрубка
                    ring.BooleanOperation(BooleanOperationType.BoolSubtract, blok);            // обрезка патрубка
                    list.Add(ponr);
                    }
                }

            // π/6 gives 30° steps; the ribs sit on all multiples of 30° except 60°, 150°, 240° and
            // 330°.
            double D1 = Math.PI / 6;
            Solid3d rmv = new Solid3d();        // ребро рамки
            rmv.CreateWedge(y, deltaY, y);
            rmv.TransformBy(Matrix3d.Rotation(D1, Vector3d.ZAxis, Point3d.Origin));
            // Rib is first turned 30° then moved to the mid radius 375 along that 30° direction,
            // so later rotations of the block swing it around the ring.
            rmv.TransformBy(Matrix3d.Displacement(new Vector3d(((D - W / 2) * Math.Cos(D1)), (D - W / 2) * Math.Sin(D1), y / 2 + deltaY)));
            #region rebro ob
            string stroch = "IXVADEX_RAMKA_REBRO";
            BlockReference recRMV = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { rmv }, stroch, Point3d.Origin, 1);
            double[] M1 = new double[] { D1, D1 * 3, D1 * 4, D1 * 6, D1 * 7, D1 * 9, D1 * 10, D1 * 12 };
            for (int i = 0; i < 8; i++)
                {
                BlockReference ponr1 = recRMV.Clone() as BlockReference;
                ponr1.Rotation = M1[i];
                list.Add((Entity)ponr1);

                }
            string stroch1 = "PSM_LC";
            list.Add(ring);
            // Everything, ring included, is raised by 5 before being put into the block.
            foreach (Entity k in list) acad_lib.move(k, 0, 0, 5);
            #endregion


            BlockReference ponr2 = acad_lib.CREATE_BLOCK_ELEMENTS(list.ToArray(), stroch1, Point3d.Origin, ms);
            // Position is set before rotating, so the aOff shift along X, scaled by ms, is turned
            // with the block around move.
            ponr2.Position = new Point3d(move.X + aOff * ms, move.Y, move.Z);
            ponr2.TransformBy(Matrix3d.Rotation(rot, Vector3d.ZAxis, move));
            return ponr2;
            #endregion
            }
        }
    }
