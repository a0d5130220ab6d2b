/*
 * Builds the grated cover plate as a block and joins it with the trough base into one assembly
 * block. create cuts a box plate with rows of round-ended slots, shallow diagonal grooves and four
 * recessed holes. Each feature comes from boolean subtraction of tool solids that are moved
 * between cuts. craete_vds_lotok_sborka_450 calls psm_Lotok.create and create at scale 0.001. It
 * places three cover copies end to end above the base and wraps them all into one block at scale
 * 1.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using milevo;

using System;
using System.Collections.Generic;

using AcCm = Autodesk.AutoCAD.Colors.Color;

//Здесь методы для создания объекта 



namespace psm_cfunc
{
    static class psm_Lotok_resh
    {
        public static BlockReference craete_vds_lotok_sborka_450()
        {
            double mm = 0.001;
            // 427.5 = 405 + 45 / 2: the ledge height H + H1 of the base profile plus half the
            // plate thickness, since CreateBox centres the box on the origin.
            double X = 427.5*mm;
            // 500 × 0.001 = 0.5 is the cover's Y size, so covers at −0.5, 0 and 0.5 abut. Together
            // they span 1.5, matching the base's 2 × 750 length at that scale.
            double rasst = 500*mm;

            BlockReference b = psm_Lotok.create(mm);
            // b1 is only a template; just its displaced clones enter the list.
            BlockReference b1 = create(mm);
            Vector3d[] vect = { new Vector3d(0, rasst, X), new Vector3d(0, 0, X), new Vector3d(0, -rasst, X) };
            List<Entity> blrefs = new List<Entity>();
            blrefs.Add(b);
            foreach (Vector3d offset in vect)
            {
                Entity new_br = b1.Clone() as Entity;
                new_br.TransformBy(Matrix3d.Displacement(offset));
                blrefs.Add(new_br);
            }
            string blockname = "IXVADEX_VDS_LOTOK_450";
            // Scale 1 here, because both parts were already built at 0.001.
            BlockReference br = acad_Func.CREATE_BLOCK_ELEMENTS(ref blrefs, blockname, new Point3d(0, 0, 0), 1);
            return br;
        }

        public static BlockReference create(double scale)
        {
            //************************ ЗАДАВАЕМЫЕ ПАРАМЕТРЫ ***********************
            int dim_X_opor = 537;
            int dim_Y_opor = 500;
            int height_opor = 45;

            int NumberCover = 15;
            //**********************************************************************

            double dist_centr = 500.0 / (NumberCover - 1);
            double width_hole = dist_centr / 2;
            double radiush_hole = width_hole / 2;
            double dist_gran = 190; // от каждой решетки >190<
            // dist_osi ≈ 190 − 17.857 = 172.143 is the straight part of a slot. The round ends add
            // one hole width, so each slot is 190 long overall.
            double dist_osi = 190 - width_hole;

            Solid3d plita = new Solid3d();
            plita.CreateBox(dim_X_opor, dim_Y_opor, height_opor);

            //буквенная синхронизация
            Solid3d A = new Solid3d();
            A.CreateBox(dist_osi, width_hole, height_opor);

            Solid3d B1 = new Solid3d();
            // Equal radii make the frustum a cylinder of plate height. Placed at ±aud ≈ ±86.07,
            // the two cylinders round off the slot ends.
            B1.CreateFrustum(height_opor, radiush_hole, radiush_hole, radiush_hole);

            double aud = dist_osi/2;

            var B = B1.Clone() as Solid3d;
            B1.TransformBy(Matrix3d.Displacement(new Vector3d(aud * (-1), 0, 0)));
            B.TransformBy(Matrix3d.Displacement(new Vector3d(aud, 0, 0)));

            A.BooleanOperation(BooleanOperationType.BoolUnite, B1);
            A.BooleanOperation(BooleanOperationType.BoolUnite, B);

            // dist_ao ≈ (172.143 + 35.714) / 2 ≈ 103.93. The two slots of a row thus sit 207.86
            // apart, leaving a 17.857 bar between them, equal to the slot width.
            double dist_ao = (dist_osi + dist_centr) / 2;

            double aao = dim_Y_opor/2;

            // Rows start at Y = −250, the plate edge, and the loop steps them by 35.714 up to
            // +250. The first and last rows are therefore centred on the edges.
            A.TransformBy(Matrix3d.Displacement(new Vector3d(-dist_ao, -aao , 0)));


            Solid3d A1 = A.Clone() as Solid3d;
            A1.TransformBy(Matrix3d.Displacement(new Vector3d(2*dist_ao, 0, 0)));
            A.BooleanOperation(BooleanOperationType.BoolUnite, A1);

            Solid3d UUH = new Solid3d();
            UUH.CreateBox(2*dim_X_opor, width_hole- width_hole/10, 5);
            UUH.TransformBy(Matrix3d.Rotation(Math.PI/4.0, Vector3d.ZAxis, new Point3d(0, 0, 0)));
            // A 5-thick strip, twice the plate width and turned 45°, is centred on the top face at
            // Z 22.5. It cuts a diagonal groove 2.5 deep and about 0.9 of a slot width wide.
            UUH.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, height_opor /2.0)));

            // UUH1 starts where UUH is. In the loop one steps toward +Y and the other toward −Y,
            // so together the grooves cover offsets from −500 to +500.
            Solid3d UUH1 = UUH.Clone() as Solid3d;

            Solid3d k1 = new Solid3d();
            k1.CreateBox(2*width_hole, 2* width_hole, 10);

            //отверстие стойки
            Solid3d otv1 = new Solid3d();
            otv1.CreateFrustum(height_opor, radiush_hole, radiush_hole, radiush_hole);
            // Raised to Z 22.5, the 10-thick square cuts a recess 5 deep and about 35.7 square
            // around the through hole.
            k1.TransformBy(Matrix3d.Displacement(new Vector3d(0, 0, height_opor/2.0)));
            k1.BooleanOperation(BooleanOperationType.BoolUnite, otv1);

            Solid3d otv2 = k1.Clone() as Solid3d;

            double t = dist_gran + radiush_hole;
            // t starts at the outer slot end, 103.93 + 95 ≈ 198.93, and is moved halfway to the
            // plate edge at 268.5, giving about 233.71.
            t = t + (dim_X_opor / 2.0 - t) / 2;
            // zao = 250 − 2 × 35.714 ≈ 178.57. With the half-turned copy k2, the four holes sit at
            // (±233.71, ±178.57).
            double zao = dim_Y_opor / 2 - 2 * dist_centr;
            k1.TransformBy(Matrix3d.Displacement(new Vector3d(-t, zao, 0)));
            otv2.TransformBy(Matrix3d.Displacement(new Vector3d(t, zao, 0)));

            k1.BooleanOperation(BooleanOperationType.BoolUnite, otv2);
          

            Solid3d k2 = k1.Clone() as Solid3d;
            k2.TransformBy(Matrix3d.Rotation(Math.PI, Vector3d.ZAxis, new Point3d(0, 0, 0)));
            k1.BooleanOperation(BooleanOperationType.BoolUnite, k2);

            // Clones are subtracted so the tool solids stay usable. The loop relies on this too,
            // since A, UUH and UUH1 are moved and cut again on every pass.
            plita.BooleanOperation(BooleanOperationType.BoolSubtract, k1.Clone() as Solid3d);

            for (int c = 0; c < NumberCover; c++)
            {
                plita.BooleanOperation(BooleanOperationType.BoolSubtract, A.Clone() as Solid3d);
                plita.BooleanOperation(BooleanOperationType.BoolSubtract, UUH.Clone() as Solid3d);
                plita.BooleanOperation(BooleanOperationType.BoolSubtract, UUH1.Clone() as Solid3d);

                A.TransformBy(Matrix3d.Displacement(new Vector3d(0, dist_centr, 0)));
                UUH.TransformBy(Matrix3d.Displacement(new Vector3d(0, dist_centr , 0)));
                UUH1.TransformBy(Matrix3d.Displacement(new Vector3d(0, -dist_centr , 0)));
            }

            plita.ColorIndex = 253;
            List<Entity> blrefs = new List<Entity>();
            blrefs.Add(plita.Clone() as Entity);
            string blockname = "_IXVADEX_VDS_LOTOK_450_COVER";
            BlockReference br = acad_Func.CREATE_BLOCK_ELEMENTS(ref blrefs, blockname, new Point3d(0, 0, 0), scale);

            if (!plita.IsDisposed) plita.Dispose();

            return br;

        }
    }
}
