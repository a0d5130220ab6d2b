/*
 * Exposes one static, publicly writable array of ten standard element name strings that is shared
 * across the module.
 */
using Autodesk.AutoCAD.Geometry;
using obmevel.psm_knl.psm_Kernel;
using System.Windows.Forms;
using obmevel.psm_knl;

namespace psm_cfunc
{
    public static class PPU_VARS
    {
        //стандартные имена ЕЭ
        public static string[] STD_PPU_NAME = { "Труба", "Заглушка", "ТРОйник", "Отвод", "ПEреход", "ОБЧответвление", "ПАРответвление", "Кран", "Zэлемент", "ПЭлемент" };
    }
}
