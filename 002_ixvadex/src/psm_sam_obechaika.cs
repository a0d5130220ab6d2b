using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace ixvadex.Samolet
{
    /// <summary>
    /// Обечайка крышки «Самолёт»: the band round the cover that holds the ornament of psm_samolet,
    /// of the cover's radius 300, 10 thick and 25 high like the ornament, standing on z = 0.
    /// </summary>
    static class psm_obechaika
    {
        public const double R = 300;
        public const double th = 10;
        public const double h = 25;
        public static Solid3d Band()
        {
            Solid3d band = acad_lib.CreateRing(R, R - th, h);
            acad_lib.move(band, 0, 0, h / 2);
            return band;
        }
        public static void Create()
        {
            acad_lib.Add_Ent(acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { Band() }, "IXVADEX_OBECHAIKA"));
        }
    }
}
namespace ixvadex.PSM_Samolet
{
    using ixvadex.Samolet;
    /// <summary>
    /// The band closed by a bottom 5 thick, so the ornament has a floor.
    /// </summary>
    static class psm_obechaika2
    {
        public static Solid3d Body()
        {
            Solid3d body = psm_obechaika.Band();
            Solid3d floor = new Solid3d();
            floor.CreateFrustum(5, psm_obechaika.R, psm_obechaika.R, psm_obechaika.R);
            acad_lib.move(floor, 0, 0, 2.5);
            body.BooleanOperation(BooleanOperationType.BoolUnite, floor);
            return body;
        }
        public static void Create()
        {
            acad_lib.Add_Ent(acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { Body() }, "IXVADEX_OBECHAIKA_2"));
        }
    }
    /// <summary>
    /// The closed band with the cover's two lugs at 0 and 180 degrees, as the covers of
    /// cyteria_cover carry them.
    /// </summary>
    static class psm_obechaika3
    {
        public static void Create()
        {
            BlockReference uho1 = cyteria_cap_cover.cyteria_cover.CreateUshko(10, -5);
            BlockReference uho2 = uho1.Clone() as BlockReference;
            uho2.Rotation = Math.PI;
            Entity[] ents = { psm_obechaika2.Body(), uho1, uho2 };
            acad_lib.Add_Ent(acad_lib.CREATE_BLOCK_ELEMENTS(ents, "IXVADEX_OBECHAIKA_3"));
        }
    }
}
