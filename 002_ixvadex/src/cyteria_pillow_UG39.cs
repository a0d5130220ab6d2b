/*
 * Declares an empty class with no members and no geometry.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace ixvadex
{
    class cyteria_pillow_UG39
    {

    }
}
