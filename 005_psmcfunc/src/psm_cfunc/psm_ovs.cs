/*
 * Computes the combined 2D bounding box of the given objects from the X and Y of each entity's
 * geometric extents.
 */
using AcAp = Autodesk.AutoCAD.ApplicationServices.Application;
using Autodesk.AutoCAD.DatabaseServices;
using System.Linq;
using System;
using milevo;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
namespace psm_cfunc
{
    static class psm_ovs
    {
        public static Extents2d getRange(ObjectId[] ids, Document doc)
        {
            // Bounds start at opposite extremes so the first entity sets them; with no entity
            // found, the result keeps these inverted values.
            double minx = double.MaxValue;
            double miny = double.MaxValue;
            double maxx = double.MinValue;
            double maxy = double.MinValue;
            foreach (var id in ids)
            {
                Entity ent=null;
                acad_Func.get_obj_ByID(id, doc, ref ent);
                // Ids that resolve to no entity are skipped.
                if (ent != null)
                {
                    var ext = ent.GeometricExtents;
                    maxx = Math.Max(maxx, ext.MaxPoint.X);
                    minx = Math.Min(minx, ext.MinPoint.X);
                    maxy = Math.Max(maxy, ext.MaxPoint.Y);
                    miny = Math.Min(miny, ext.MinPoint.Y);
                }
            }
            return new Extents2d(minx, miny, maxx, maxy);


        }
    }
}
