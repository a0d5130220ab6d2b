/*
 * Pipe size from outer diameter and wall thickness s; inner diameter is outer minus two walls,
 * e.g. 200 and 11.9 give 176.2.
 */
using Autodesk.AutoCAD.Geometry;
using psm_cfunc;
namespace psm_sch
{
    public class PipeGeometry
    {
        public float s;
        public float DiamOuter;
        public float DiamInner { get { return DiamOuter - 2 * s; } }
        public PipeGeometry(float dOut, float st)
        {
            DiamOuter = dOut;
            s = st;
        }
    }
}
