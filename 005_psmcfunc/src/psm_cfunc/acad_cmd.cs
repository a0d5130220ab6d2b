/*
 * Selects every object in the active drawing, takes their combined bounding box from
 * psm_ovs.getRange, and scans it with a horizontal line at each whole step of 1 in Y from the
 * bottom edge. At each level it gathers the points acad_Func.cross_ent_pnts returns for that line
 * against each selected entity. Where a level has at least two points, red circles of radius 0.1
 * mark its leftmost and rightmost X. All markers are collected and passed to acad_Func.add_Ents in
 * one call after the scan.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;
using milevo;
using Autodesk.AutoCAD.ApplicationServices;
namespace psm_cfunc
{
    public class acad_cmd
    {
        [Autodesk.AutoCAD.Runtime.CommandMethod("PSM_OVS")]
        public void COMMM_OVS()
        {

            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            var db = doc.Database;
            Autodesk.AutoCAD.EditorInput.PromptSelectionResult ss = doc.Editor.SelectAll();
            // A cancelled or empty selection ends the command before any range is computed.
            if (ss.Status != PromptStatus.OK || ss.Value == null) return;
            Extents2d lims = psm_ovs.getRange(ss.Value.GetObjectIds(), doc);
            List<Entity> ents = new List<Entity>();
            double stepY = 1;
            // Y advances by adding 1 while it stays at or below the top, so a range from 0 to 2.5
            // gives levels 0, 1 and 2, and the top edge is only scanned when the height is a whole
            // number.
            for (var y = lims.MinPoint.Y; y <= lims.MaxPoint.Y; y += stepY)
            {
                List<Point3d> pnts = new List<Point3d>();
                // The scan line is never added to the drawing; it only serves as the first
                // argument to the intersection call.
                var ls = new Autodesk.AutoCAD.DatabaseServices.Line();
                ls.StartPoint = new Point3d(lims.MinPoint.X, y, 0);
                ls.EndPoint = new Point3d(lims.MaxPoint.X, y, 0);
                foreach (var id in ss.Value.GetObjectIds())
                {
                    Entity ent = null;
                    acad_Func.get_obj_ByID(id, doc, ref ent);
                    Point3dCollection ints_ = new Point3dCollection();
                    if (acad_Func.cross_ent_pnts(ls, ent, ref ints_))
                    {
                        foreach (Point3d pp in ints_)
                            pnts.Add(pp);
                    }

                }

                // A single hit has no pair, so that level gets no markers.
                if (pnts.Count>1)
                {
                    var minX = pnts[0].X;
                    var maxX = pnts[0].X;
                    foreach (var pp in pnts)
                    {
                        maxX = Math.Max(maxX, pp.X);
                        minX = Math.Min(minX, pp.X);
                    }
                    var c =new Circle();
                    c.Radius = 0.1;
                    // Both markers take the Y of the first collected point, not the loop's y.
                    c.Center = new Point3d(minX, pnts[0].Y, 0);
                    c.ColorIndex = 1;
                    ents.Add(c);
                    var c2 = new Circle();
                    c2.Radius = 0.1;
                    c2.ColorIndex = 1;
                    c2.Center = new Point3d(maxX, pnts[0].Y, 0);
                    ents.Add(c2);

                }
            }
            acad_Func.add_Ents(ents, false);


        }

    }
}
