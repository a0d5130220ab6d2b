using Autodesk.AutoCAD.ApplicationServices;
using milevo;
using psm_cfunc;
using obmevel.psm_knl;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
namespace psm_sch
{
    /// <summary>
    /// Select_maxHD_HB_V tests its bands in order, so at the shared bounds 400 and 500 mm the lower
    /// band wins (Din 400, v 0.85 gives 0.7). Din exactly 1000, or any speed at or below its band's
    /// limit, falls through to 0.6.
    /// </summary>
    public static class kan_params
    {
        /// <summary>
        /// По нормативам (367, стр. 24) для по диаметру, и по (367, стр. 25)
        /// Минимальная скорость на окончательном расчетном расходе
        /// </summary>
        /// <param name="v">скорость движения в трубопроводе</param>
        /// <param name="Din">Диаметр трубопровода в мм</param>
        /// <returns></returns>
        public static double Select_maxHD_HB_V(double v, double Din)
        {
            // Условия закрывают ист
            // 1) диапазон Dn 150 - 1900;2)диапазон v 0.7 - 1.6
            //3) гарантирует что макс. D/hb не будет на условие выше 0.8,
            //если все значения за пределом ист. этого не произойдет)
            //Вывод по диаметру
            if (Din < 300 && v > 0.7) return 0.6;
            else if (Din >= 300 && Din <= 400 && v > 0.8) return 0.7;
            else if (Din >= 400 && Din <= 500 && v > 0.9) return 0.75;
            else if (Din > 500 && Din <= 800 && v > 1) return 0.75;
            else if (Din > 800 && Din < 1000 && v > 1.1) return 0.75;
            else if (Din > 1000 && Din <= 1200 && v > 1.2) return 0.8;
            else if (Din > 1200 && Din < 1600 && v > 1.3) return 0.8;
            else if (Din >= 1600 && Din <= 1900 && v > 1.5) return 0.8;
            else if (Din > 1900 && v > 1.6) return 0.8;
            //Вывод за границы диапазона
            else return 0.6;
        }
        /// <summary>
        /// Returns the minimum speed in m/s for a filling ratio and an inner diameter in mm.
        /// </summary>
        public static double Select_minV_By_HD(double hd, double Din)
        {

            // Ratios are compared exactly, so hd must be one of the constants Select_maxHD_HB_V
            // returns. A ratio of 0.75 with Din of 400 or below, e.g. 400, falls through to 0.7.
            if (hd == 0.6) return 0.7;
            else if (hd == 0.7 && Din >= 300) return 0.8;
            else if (hd == 0.75 && Din > 400 && Din <= 500) return 0.9;
            else if (hd == 0.75 && Din >= 500 && Din <= 800) return 1;
            else if (hd == 0.75 && Din > 800) return 1.1;

            else if (hd == 0.8 && Din >= 1000 && Din <= 1200) return 1.2;
            else if (hd == 0.8 && Din > 1200 && Din < 1600) return 1.3;
            else if (hd == 0.8 && Din >= 1600 && Din <= 1900) return 1.5;
            else if (hd == 0.8 && Din > 1900) return 1.6;

            //Вывод за границы диапазона
            else return 0.7;
        }

       

    }
}
