/*
 * Builds a ring solid from Dmax, Dmin and h and lifts it by h/2. It wraps the ring in a block
 * named from Dmin/10 and h/100 (Dmin = 700, h = 200 gives CYTERIA_K_70_2). The reference is placed
 * at move shifted a·ms in X, then turned by rot about move.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace ixvadex
{
    public class cyteria_ring_neck
    {
        public static  BlockReference Create(double h,double Dmax, double Dmin, double a, double ms, double rot,Point3d move)
        {


            double R = Dmax / 2;
            double r = Dmin / 2;
            /* Создаём кольцо */
            Solid3d cone = acad_lib.CreateRing(R, r, h);
            string blockName_nash = "CYTERIA_K_" + ((Dmin / 10).ToString()) + "_" + (h / 100).ToString();

            /* Сдвинем его на 1/2 высотв*/
            acad_lib.move(cone, 0, 0, h / 2);



           BlockReference rec_RamkaPl_ugol = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { cone }, blockName_nash, Point3d.Origin, ms);
            // 3 сдвиг и поворот
            rec_RamkaPl_ugol.Position = new Point3d(move.X + a * ms, move.Y, move.Z);
            rec_RamkaPl_ugol.TransformBy(Matrix3d.Rotation(rot, Vector3d.ZAxis, move));


            return rec_RamkaPl_ugol;

        }
    }
}
