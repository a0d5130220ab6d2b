using CTrassa = obmevel.psm_knl.psm_Kernel.Trassa;          //псми Трасса  
using CProfil = obmevel.psm_knl.psm_Kernel.Profil;          //псми Профиль 

using CSector = obmevel.psm_knl.psm_Kernel.Sector;
using CCommunics = obmevel.psm_knl.psm_Kernel.Communics;

using CSkvagine = obmevel.psm_knl.psm_Kernel.Skvagine;      //psm-класс - Скважина
using CGeology = obmevel.psm_knl.psm_Kernel.Геология;       //psm-класс - Геология  
using CLayer = obmevel.psm_knl.psm_Kernel.Layer;            //psm-класс - Схема слоев  


namespace psm_ifc
{
    /// <summary>
    /// Geometry and element kinds that exported objects are sorted into.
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
        /// <summary>
        /// Kind for elements that fit none of the specific shapes above.
        /// </summary>
        ProxyElem
    }

}
