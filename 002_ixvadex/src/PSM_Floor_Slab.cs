using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace ixvadex.PSM_Floor_Slab
{
    /// <summary>
    /// Round precast parts of a well as blocks standing on z = 0 at the well axis; sizes in
    /// millimetres, ms scales them to the drawing.
    /// </summary>
    public static class PSM_Botton_Rings
    {
        /// <summary>
        /// Bottom slab ПН: a plate of diameter D and height H.
        /// </summary>
        public static class PSM_PN_Botton
        {
            public static BlockReference Create(int D, double H, double ms)
            {
                Solid3d sld = new Solid3d();
                sld.CreateFrustum(H, D / 2.0, D / 2.0, D / 2.0);
                acad_lib.move(sld, 0, 0, H / 2);
                return acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { sld }, "PSM_PN_" + D.ToString() + "_" + H.ToString(), Point3d.Origin, ms);
            }
        }
    }
    public static class PSM_Wall_Rings
    {
        /// <summary>
        /// Wall ring КС: h high, outer diameter Dout, inner Din.
        /// </summary>
        public static class KC_STNT
        {
            public static BlockReference Create(double h, double Dout, double Din, double ms)
            {
                Solid3d sld = acad_lib.CreateRing(Dout / 2, Din / 2, h);
                acad_lib.move(sld, 0, 0, h / 2);
                return acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { sld }, "PSM_KC_" + (Din / 100).ToString() + "_" + (h / 100).ToString(), Point3d.Origin, ms);
            }
        }
    }
    /// <summary>
    /// Slab with a passage ПП: a plate of diameter Dout and height H with a round opening of radius
    /// rOff whose centre lies aOff from the axis; the block is turned by rot, so the opening sits
    /// under the neck rings that are shifted by the same aOff and turned by the same angle.
    /// </summary>
    public static class PSM_PP_OffSet
    {
        public static BlockReference Create(double Dout, double rOff, double aOff, double H, double ms, double rot)
        {
            Solid3d sld = new Solid3d();
            sld.CreateFrustum(H, Dout / 2, Dout / 2, Dout / 2);
            Solid3d hole = new Solid3d();
            hole.CreateFrustum(H * 3, rOff, rOff, rOff);
            acad_lib.move(hole, aOff, 0, 0);
            sld.BooleanOperation(BooleanOperationType.BoolSubtract, hole);
            acad_lib.move(sld, 0, 0, H / 2);
            string name = "PSM_PP_" + Dout.ToString() + "_" + rOff.ToString() + "_" + aOff.ToString() + "_" + H.ToString();
            BlockReference block = acad_lib.CREATE_BLOCK_ELEMENTS(new Entity[] { sld }, name, Point3d.Origin, ms);
            block.Rotation = rot;
            return block;
        }
    }
}
