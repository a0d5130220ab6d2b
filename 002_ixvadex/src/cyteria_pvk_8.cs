/*
 * Builds a solid, wraps it in block CYTERIA_PVK_8 and returns the reference turned by −π/2. Sizes
 * are divided by 2000, so d = 1000 gives R = 0.5. A cylinder of radius r, cut at x = ±wr/2000, is
 * subtracted from a 0.085-high disc and from a frustum placed below it. The frustum is then
 * trimmed at y = ±(r_out − 0.12) and united with the disc.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System;

namespace ixvadex
{
    public class cyteria_pvk_8
    {
        public static BlockReference cyteria_plta_resh(int d,int dmin,int wr,bool smesh)
        {
            double R = d / 2000.0;
            double r = dmin / 2000.0;
            double r_out = R - 0.1;
            double centr = 0;
            // With smesh, the cutter is shifted by −centr in Y. Example: d = 1000 and dmin = 600
            // give 0.5 − 0.1 − 0.3 = 0.1.
            if (smesh) { centr = R - 0.1- r; }
            /* Конус.Дно конуса в круг диаметра 2 * r, высота 1 м*/
            Solid3d cone = new Solid3d();

            cone.CreateFrustum(1, r, r, r);

            /* Режем сверху призмой, тоже сверху на оставшиеся 1.1 м */

            Double d_rs = wr / 2000.0;
            cone.Slice(acad_lib.cyteria_body_Podreska(new Point3d((d_rs), -3, 0), new Point3d((d_rs), 3, 0), 1));
            cone.Slice(acad_lib.cyteria_body_Podreska(new Point3d(-(d_rs), -3, 0), new Point3d(-(d_rs), 3, 0), -1));


            /* Копируем cone */
            if (centr != 0) { acad_lib.move(cone, 0, -centr, 0); }
            // The clone is taken after the shift so both cutters match. A second solid is needed
            // because BooleanOperation empties the solid it is given.
            Solid3d cone2 = ((Solid3d)cone.Clone());







            Solid3d sm_nat_pl1 = new Solid3d();
            sm_nat_pl1.CreateFrustum(0.085, R, R, R);

            sm_nat_pl1.BooleanOperation(BooleanOperationType.BoolSubtract, cone);




            Solid3d D = new Solid3d();
            D.CreateFrustum(0.085, r_out, r_out, r_out - 0.05);
            acad_lib.cyteria_body_RotateX(ref D, Math.PI);
            acad_lib.move(D, 0, 0, -0.085);
            D.BooleanOperation(BooleanOperationType.BoolSubtract, cone2);


            var r_s = r_out - 0.12;
            D.Slice(acad_lib.cyteria_body_Podreska(new Point3d(-3, r_s, 0), new Point3d(3, r_s, 0),-1));
            D.Slice(acad_lib.cyteria_body_Podreska(new Point3d(-3, -r_s, 0), new Point3d(3, -r_s, 0), 1));

            sm_nat_pl1.BooleanOperation(BooleanOperationType.BoolUnite, D);



            acad_lib.move(sm_nat_pl1, 0, 0, 0.0425);
            string blockName_RamkaPl_ugol = "CYTERIA_PVK_8";
            BlockReference rec_RamkaPl_ugol = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { sm_nat_pl1 }, blockName_RamkaPl_ugol);
            rec_RamkaPl_ugol.Rotation = -Math.PI * 0.5;
            return rec_RamkaPl_ugol;
        }
    }
}
