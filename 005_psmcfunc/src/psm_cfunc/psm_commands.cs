/*
 * Registers AutoCAD commands for building and inspecting geometry. PSM_SWEEP sweeps a picked
 * profile along a picked axis, and PSM_POLY_CENTR_MASS marks a polyline's centre of mass.
 * PSM_PL_GET_COORD copies polyline vertices to the clipboard as C# array code. The remaining
 * commands insert the trough assembly from psm_Lotok_resh, either once at the origin or repeatedly
 * along routes with a set TypeComm. Picking and adding entities go through acad_Func, geometry
 * through acad_lib; create_cover lays out a grid of blocks from psm_cover.sborka.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;

using milevo;
using obmevel.psm_knl.psm_Kernel;
using obmevel.psm_knl.psm_Global;

using acad = Autodesk.AutoCAD.ApplicationServices.Application;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;

namespace psm_cfunc
{
    public class psm_commands
    {
        /// <summary>
        /// Lays out 64 blocks. The first row holds four blocks with type "РЕШ" and 0 as third
        /// argument. Then, for each of 1, 2 and 3 in diasc and each of the four diass/axs pairs,
        /// comes a row of five blocks, one per mtypes entry. Columns and rows are 800 apart, and
        /// rows go down in −Y.
        /// </summary>
        public void create_cover()
        {
            int[] diasc = { 1,2,3 };
            string[] mtypes = { "В", "Д", "ГТС", "К", "ТС" };
            int[] axs = { 0, 0, 0, 1};
            int[] diass = { 0, 2, 4, 1};
            int yes = 0;
            int xes = 800;
            System.Diagnostics.Stopwatch stopwatch = new System.Diagnostics.Stopwatch();
            stopwatch.Start();
            List<Entity> blrefs = new List<Entity>();
            int xs = 0;
            for (int diass_c = 0; diass_c < diass.Length; diass_c++)
            {
                // Position is set on the clone, not on the block returned by sborka.
                BlockReference bl = psm_cover.sborka("РЕШ", diass[diass_c], 0, axs[diass_c]).Clone() as BlockReference;
                bl.Position = new Point3d(xs, yes, 0);

                blrefs.Add(bl);
                xs += xes;
            }
            yes -= xes;
            foreach (int ds in diasc)
            {
                for (int diass_c = 0; diass_c < diass.Length; diass_c++)
                {
                    int xs2 = 0;
                    foreach (string s in mtypes)
                    {
                        BlockReference bl = psm_cover.sborka(s, diass[diass_c], ds, axs[diass_c]).Clone() as BlockReference;
                        bl.Position = new Point3d(xs2, yes, 0);

                        blrefs.Add(bl);
                        xs2 += xes;
                    }
                    yes -= xes;
                }
            }

            acad_Func.add_Ents(blrefs, false);
        }

        [CommandMethod("PSM_SWEEP")]
        public void COMM_SWEEP() //Вытягивание профиля вдоль оси
        {
            bool b = false;
            Entity pr_prof = null;
            Entity ax_XD = null;
            acad_Func.get_ent("Укажите профиль вытягивания", out b, out pr_prof);
            if (!b) return;
            acad_Func.get_ent("Укажите ось вытягивания", out b, out ax_XD);
            if (!b) return;

            // Both picked entities are cloned before being passed, so Sweep does not receive the
            // objects in the drawing. The new solid is then added on its own.
            Solid3d ks = acad_lib.Sweep((ax_XD as Entity).Clone() as Entity, (pr_prof as Entity).Clone() as Entity);
            acad_Func.add_Ent(ks);
        }

        [CommandMethod("PSM_POLY_CENTR_MASS")]
        public void COMM_Centr_mass_PL() //Определение центра масс полилинии или водной линии 
        {
            bool b = false;
            Entity pr_prof = null;
            acad_Func.get_ent("Укажите профиль", out b, out pr_prof);
            if (!b) return;

            if (pr_prof is Polyline)
            {
                // The marker circle's area equals the polyline area divided by 100. Its radius is
                // √(m/π), so an area of 31416 gives m ≈ 314.16 and a radius of 10. Entities other
                // than polylines are ignored.
                double m = (pr_prof as Polyline).Area/100;
                Point3d c_m = acad_lib.Centr_mass(pr_prof as Polyline);
               Circle c = new Circle(c_m, Vector3d.ZAxis, Math.Sqrt(m/Math.PI));
                c.ColorIndex = 1;
                acad_Func.add_Ent(c);
            }
        }

        [CommandMethod("PSM_PL_GET_COORD")]
        public void get_list_coords() //получение координат полилинии в список координат
        {
            string result_text = "";
            bool b = false;
            int i = 1;
            
            // Repeats until a pick fails or a non-polyline is picked. Each polyline gets the next
            // number i in its array name.
            while (true)
            {
                Entity _ent = null;
                acad_Func.get_ent("get poly", out b, out _ent);
                if (!b) return;
                if (!(_ent is Polyline)) return;



                string var_text = "";
                Polyline polyline = _ent as Polyline;
                int sfvvse = polyline.NumberOfVertices;
                for (int j = 0; j < sfvvse; j++)
                {
                    // Each vertex adds its x, y and bulge. Replacing commas with dots keeps
                    // decimal-comma cultures from breaking the literals. A vertex at (10, 2.5)
                    // with bulge 0.5 gives the line "10,2.5,0.5,", and the trailing comma is valid
                    // in a C# array initializer.
                    var_text = var_text + polyline.GetPoint2dAt(j).X.ToString().Replace(",",".") + "," + polyline.GetPoint2dAt(j).Y.ToString().Replace(",", ".") + "," + polyline.GetBulgeAt(j).ToString().Replace(",", ".") + ",\r\n";
                }
                result_text = result_text + "double[] arr" + i.ToString() + " = {" + var_text + "};\r\n";
                // The clipboard gets the whole accumulated text after every pick, so it holds all
                // arrays collected so far.
                Clipboard.SetText(result_text);
                i++;
            }

            
        }

        [CommandMethod("IXVADEX_TRS_LOT")]
        public static void create_lot_trassa()
        {
            // The same message is shown when no routes exist and when none passes the TypeComm
            // filter below.
            if (psm_Vars.PrTrasses == null)
            {
                MessageBox.Show("Нет подходящих сетей");
                return;
            }
            List<Trassa> trassses = new List<Trassa>();
            trassses.AddRange((psm_Vars.PrTrasses as Trasses).ToList());
            trassses = trassses.FindAll(delegate (Trassa x) { return x.TypeComm == "Дождевая канализация"; });
            if (trassses.Count == 0)
            {
                MessageBox.Show("Нет подходящих сетей");
                return;
            }

            List<Entity> blrefs = new List<Entity>();
            // The assembly is built once and then cloned for each position.
            BlockReference b = psm_Lotok_resh.craete_vds_lotok_sborka_450();
            foreach (Trassa trasses1 in trassses)
            {
                Entity current_axes = null;
                Document doc = acad.DocumentManager.MdiActiveDocument;
                acad_Func.get_obj_ByHandle(trasses1.AXE.ID, doc, ref current_axes);
                if (current_axes != null)
                {
                    // The assembly is 1.5 long, so starting at 0.75 and stepping by 1.5 centres
                    // each copy against the previous one. Steps that find no piket are simply left
                    // empty.
                    double distance = 0.75;
                    Polyline line = current_axes as Polyline;
                    while (distance < line.Length)
                    {
                        piket curr_piket = null;
                        double angle = 0;
                        foreach (Communic trubs in trasses1.Trubs)
                        {
                            // Only pipes whose upper-cased, trimmed material contains the given
                            // substring are checked. A pipe also counts only while distance lies
                            // strictly between its axis start x and its base x.
                            if (trubs.Mater.ToUpper().Trim().IndexOf("ЛОТОК") == -1) continue;
                            if (distance > trubs.AXE.x && distance < trubs.AXE.GetBase().x)
                            {
                                piket trsses2 = trubs.AXE.PlanSegment;
                                // The angle is the direction from the plan segment's start point
                                // to its base point. The search ends at the first pipe for which
                                // pGetCurrentH returns a piket.
                                if (trsses2 != null) angle = Math.Atan2(trsses2.GetBase().y - trsses2.y, trsses2.GetBase().x - trsses2.x);
                                curr_piket = trubs.AXE.pGetCurrentH(distance, false);
                                if (curr_piket != null)
                                {
                                    break;
                                }
                            }
                        }
                        if (curr_piket != null)
                        {
                            // X and Y come from the axis polyline at the same distance. Z is the
                            // H1.H height of the found piket.
                            Point3d point = (line as Curve).GetPointAtDist(distance);
                            double x = point.X;
                            double y = point.Y;
                            double z = curr_piket.H1.H;

                            Entity bs = b.Clone() as Entity;
                            (bs as BlockReference).Rotation = angle + Math.PI / 2;
                            Point3d point2 = new Point3d(x, y, z); 
                           (bs as BlockReference).Position = point2;
                            blrefs.Add(bs);
                        }
                        distance += 1.5;
                    }
                }
            }

            // All blocks are added in one call, and only if at least one position was found.
            if(blrefs.Count>0) acad_Func.add_Ents(blrefs, false);
        }


        [CommandMethod("IXVADEX_LOT")]
        public static void create_lot()
        {
            BlockReference vds_lot = psm_Lotok_resh.craete_vds_lotok_sborka_450();
            acad_Func.add_Ent(vds_lot);
        }

        [CommandMethod("IXVADEX_LOT_RESH")]
        public static void create_lot_resh()
        {

            // The cover alone, at scale 1, with the full-size dimensions from create.
            BlockReference vds_lot = psm_Lotok_resh.create(1);
            acad_Func.add_Ent(vds_lot);
        }

    }


}
