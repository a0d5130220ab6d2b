/*
 * Names the kinds of model object, such as columns, pipes, rings, slabs, footings, cables, beams
 * and proxies, that one enumeration value picks between.
 */
using CTrassa = obmevel.psm_knl.psm_Kernel.Trassa;          //псми Трасса  

using CCommunics = obmevel.psm_knl.psm_Kernel.Communics;



namespace psm_ifc
{
    /// <summary>
    /// No member has an explicit value, so values run from 0 in declaration order: Column is 0 and
    /// ProxyElem is 13, so reordering members changes stored numbers.
    /// </summary>
    enum ObjectTypeEnum
    {
        Column,
        Pipe,
        Ring,
        ShiftedPipe,
        RectangularColumn,
        RectangularPipe,
        PolygonalColumn,
        PipeSet,
        RectangularolumnWithHoleSet,
        SlabElement,
        FootingElement,
        CabelElement,
        BeamElement,
        ProxyElem
    }

}
