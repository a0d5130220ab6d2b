using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using psm_cfunc;
using System.Collections.Generic;

namespace milevo
{
    /// <summary>
    /// Критерии отбора объектов из чертежа
    /// </summary>
    public class FilterCriteria
    {
        public List<string> Layers;
        public List<string> ElemTypes;
        public List<string> BlockNames;
        public List<string> AttrTags;
        /// <summary>
        /// Point ranges whose meaning is given by the code that fills these fields; this class only
        /// holds them.
        /// </summary>
        public point2d RangeArea;
        public point2d RangePiket;

        /// <summary>
        /// Предварительная проверка на принадлежность выбранному набору
        /// </summary>
        /// <param name="e"></param>
        /// <returns></returns>
        public bool ValidObj(Entity e)
        {

            return false;
        }
    }
}
