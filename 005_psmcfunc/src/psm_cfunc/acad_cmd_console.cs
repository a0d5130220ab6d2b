/*
 * Acts as an AutoCAD extension application that reads triangle data from files and draws each
 * triangle as a 3D face. PSM_LOAD_TRGS_FROM_SERVER loads every file into a point array and puts
 * that file's faces on a layer named after the file, colored by a running index. It collects the
 * faces from every file and adds them to the drawing in one call at the end. GetCount is a
 * standalone helper that counts block table records.
 */
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using milevo;
using obmevel.psm_knl;
using System.IO;
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;
using psm_Global = obmevel.psm_knl.psm_Global;

namespace psm_cfunc
{
    /// 
    /// Расширение макросов AutoCAD
    /// 
    public class acad_cmd_console : Autodesk.AutoCAD.Runtime.IExtensionApplication
    {
        public void Initialize()
        {
            // Replaces the form made by the field initializer, so after loading f holds the
            // instance created here.
            f = new FrmLoaderData();
        }

        public int GetCount(Autodesk.AutoCAD.DatabaseServices.BlockTableRecordEnumerator enu)
        {
            // Reset before counting so earlier MoveNext calls do not shorten the count, and again
            // after so the caller gets the enumerator back at its start; an empty table gives 0.
            enu.Reset();
            int cnt = 0;
            while (enu.MoveNext())
            {
                cnt++;
            }
            enu.Reset();
            return cnt;
        }
        public void Terminate()
        {
        }
        public void PSM_LOAD_TRGS_FROM_SERVER(string[] files, psm_Global.povType_ TypeZem, psm_Kernel.piket Range)
        {
            List<Entity> ents = new List<Entity>();
            // cnt1 is both the color index and the value passed to LoadAsTrg; it starts at 1 and
            // rises only after a file that yielded points, so with three files where the second is
            // empty the faces get colors 1 and 2.
            int cnt1 = 1;
            foreach (var item in files)
            {
                // An exception skips the rest of that file, keeps faces already collected from it
                // and leaves cnt1 unchanged; the remaining files still load.
                try
                {
                    psm_Kernel.arrPikets pts = new psm_Kernel.arrPikets();
                    pts.LoadAsTrg(item, Range, cnt1);

                    if (pts.Count > 0)
                    {
                        string lr = Path.GetFileName(item);
                        // Commas become underscores, so a file a,b.txt puts its faces on layer
                        // a_b.txt.
                        lr = lr.Replace(",", "_");
                        acad_Func.acadnet_add_Layer(lr);

                        foreach (var point in pts)
                        {
                            psm_Kernel.piket pR = point.GetBase();
                            psm_Kernel.piket pL = point.GetBase().GetBase();
                            Face f = new Face();
                            // The point, its base and the base's base give the three corners; the
                            // fourth vertex repeats the first so the four-corner Face is a
                            // triangle.
                            f.SetVertexAt(0, new Point3d(point.x, point.y, point.H1.H));
                            f.SetVertexAt(1, new Point3d(pR.x, pR.y, pR.H1.H));
                            f.SetVertexAt(2, new Point3d(pL.x, pL.y, pL.H1.H));
                            f.SetVertexAt(3, new Point3d(point.x, point.y, point.H1.H));
                            f.ColorIndex = cnt1;
                            // If the layer cannot be set, the face is still added.
                            try
                            {
                                f.Layer = lr;
                            }
                            catch
                            {
                            }
                            ents.Add(f);
                        }
                        cnt1++;
                    }
                }
                catch
                {

                }
            }
            // Faces from all files go to the drawing together in one add_Ents call after the loop.
            acad_Func.add_Ents(ents, false);
        }
        public FrmLoaderData f = new FrmLoaderData();
    }
}
