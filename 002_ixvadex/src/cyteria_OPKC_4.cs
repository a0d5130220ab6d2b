using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using System;

namespace ixvadex
{
        /// <summary>
        /// Builds a quarter of a flat ring of 450 outer and 375 inner diameter, 4 thick.
        /// </summary>
        class cyteria_OPKC_4
        {
            public static void Create()
            {

            double D = 450;
            double d = 375;
            double th = 4;    // толщина пластикового листа


            /* Координаты внешнего кольца кольца */
            double R_out = D / 2.0;
            double R_in = d / 2.0;
            double h_out = th; // высота внешнего кольца

            /* Внешнее кольцо */
            Solid3d metalRing = acad_lib.CreateRing(R_in, R_out, h_out);

            /* Параметры сектора */
            double a0 = 0;                                    // меньший угол (рад)
            // The sector spans 0 to pi / 2, so it is one quarter of the ring.
            double a1 = Math.PI * 0.5;    // другой угол (pi/2)

            /* Сектор кольца */
            Solid3d pillar = acad_lib.SliceRing(metalRing, a0, a1);

            acad_lib.Add_Ent(pillar);

        }
    }
}
