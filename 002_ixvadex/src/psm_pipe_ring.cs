/*
 * Declares a static Create taking a length and two diameters; its body is empty, so calling it has
 * no effect.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.EditorInput;

namespace ixvadex
{
    class psm_pipe_ring
    {
        public static void Create(double length, double d_internal, double d_external)
        {
        }
    }
}
