/*
 * Builds an AutoCAD block named PSM_DU_2 from rounded outlines and solids and returns its
 * reference. Create uses CreateRecPolyline to make two lists of closed rectangle profiles. The
 * first list is swept against a larger outline and the second against the base outline, both
 * through IxvaDex_body.Solid_Sweep_02. Ten positioned wedges and one solid built from a drawn path
 * polyline are added. Every collected Solid3d then goes to acad_lib.CREATE_BLOCK_ELEMENTS with ms.
 * Before that, the entities of the second list and the path are handed to acad_lib removal
 * helpers.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace ixvadex
{
    internal class DU2
    {
        /// <summary>
        /// All positions are in the block plane, around the origin. plin spans x -407.5 to 407.5
        /// and y -197.5 to 197.5. plin_big is centred at (0, 45), so it spans x ±490 and y -205 to
        /// 295.
        /// </summary>
        public static BlockReference Create(double ms)
        {
            Point2d pt1 = new Point2d(0, 0); //первая точка
            double x1 = 815, y1 = 395;
            double rad1 = 30;
            double[] rad1_arr = { rad1, rad1, rad1, rad1 };

            Entity plin = CreateRecPolyline(pt1, x1, y1, rad1_arr);
            Point2d pt2 = new Point2d(0, 45); //вторая точка
            double x2 = 980, y2 = 500;
            double rad2 = 50;
            double[] rad2_arr = { rad2, rad2, 0, 0 };

            Entity plin_big = CreateRecPolyline(pt2, x2, y2, rad2_arr);

            // Each 185 x 40 rectangle centred at y = 236 spans y 216 to 256. That is above plin's
            // top edge (197.5) but inside plin_big (up to 295), so these sit in the band between
            // the two outlines.
            double[] dx_to_placemant = { -255, 0, 255 };
            double[] dy_to_placemant = { 236, 236, 236 };
            double rad_fasad = 8;

            List<Entity> list_to_sweep = new List<Entity>();
            list_to_sweep.Add(plin);

            for (int ii = 0; ii < dx_to_placemant.Length; ii++)
            {
                double[] fasad_rad = { rad_fasad, rad_fasad, rad_fasad, rad_fasad };
                Point2d pt_fasad = new Point2d(dx_to_placemant[ii], dy_to_placemant[ii]);
                list_to_sweep.Add(CreateRecPolyline(pt_fasad, 185, 40, fasad_rad));
            }

            // Each 45 x 120 rectangle at x = ±450 spans 427.5 to 472.5 on its side. That is
            // outside plin (±407.5) but within plin_big (±490).
            double[] mx = { -450, 450, -450, 450 };
            double[] my = { 65, -108.5, -108.5, 65 };

            //4 поручня
            for (int i = 0; i < mx.Length; i++)
            {
                double[] por_rad = { rad_fasad, rad_fasad, rad_fasad, rad_fasad };
                Point2d pt_por = new Point2d(mx[i], my[i]);
                list_to_sweep.Add(CreateRecPolyline(pt_por, 45, 120, por_rad));
            }      
            
            //13 поручней
            double[] mx_por7 =
            {
                -260, 0, -260,
                0, 260, 0, 0,
                0, -260, 
                0, 260,
                0, 260,
            };
            double[] my_por7 =
            {
                150, 150, 90,
                90, 90, 30, -30,
                -90, -90,
                -90, -90,
                -150, -150,
            };

            // Profiles for the second sweep, against plin. Unlike list_to_sweep, every entity
            // added here is passed to acad_lib.Remove2 once that sweep is done.
            List<Entity> list_to_sweep_dysha = new List<Entity>();

            // The loop bound comes from mx_por7 alone, so my_por7 must keep the same 13 entries.
            // Each pair is the centre of a 230 x 39 rectangle.
            for (int ij = 0; ij < mx_por7.Length; ij++)
            {
                double[] por_rad = { rad_fasad, rad_fasad, rad_fasad, rad_fasad };
                Point2d pt_por = new Point2d(mx_por7[ij], my_por7[ij]);
                list_to_sweep_dysha.Add(CreateRecPolyline(pt_por, 230, 39, por_rad));
            }

            //2 поручни качельные
            double[] por_x = { 234, -234 };
            double[] por_y = { 150, -150 };
            for (int ij = 0; ij < por_x.Length; ij++)
            {
                double[] por_rad = { rad_fasad, rad_fasad, rad_fasad, rad_fasad };
                Point2d pt_por = new Point2d(por_x[ij], por_y[ij]);
                list_to_sweep_dysha.Add(CreateRecPolyline(pt_por, 178, 37, por_rad));
            }

            //2 поручня слева центровые
            double[] por_x_left = { -255, -255 };
            double[] por_y_left = { 30, -30 };
            for (int ij = 0; ij < por_x_left.Length; ij++)
            {
                double[] por_rad = { rad_fasad, rad_fasad, rad_fasad, rad_fasad };
                Point2d pt_por = new Point2d(por_x_left[ij], por_y_left[ij]);
                // The rectangle at y = 30 uses quarter 1, which insets its bottom-left corner. The
                // one at y = -30 uses quarter 2, which insets its top-left corner. Either way the
                // inset corner is on the outer side, facing the x axis.
                int quarterRectangle = ij == 0 ? 1 : 2;
                list_to_sweep_dysha.Add(CreateRecPolyline(pt_por, 220, 39, por_rad, quarterRectangle));
            }

            //2 поручня справа центровые
            double[] por_x_right = { 255, 255 };
            double[] por_y_right = { 30, -30 };
            for (int ij = 0; ij < por_x_right.Length; ij++)
            {
                double[] por_rad = { rad_fasad, rad_fasad, rad_fasad, rad_fasad };
                Point2d pt_por = new Point2d(por_x_right[ij], por_y_right[ij]);
                // Mirrors the left pair: quarter 3 insets the bottom-right corner of the upper
                // rectangle, and quarter 4 insets the top-right corner of the lower one.
                int quarterRectangle = ij == 0 ? 3 : 4;
                list_to_sweep_dysha.Add(CreateRecPolyline(pt_por, 220, 39, por_rad, quarterRectangle));
            }

            List<Solid3d> listres = new List<Solid3d>();

            //10 клиньев
            double[] mx_wedje =
            {
                423 + 33, 423 + 33, 423 + 33,
                382.5 + 33, 127.5 + 33, 127.5 - 33, 382.5 - 33,
                423 - 33, 423 - 33, 423 - 33
            };
            double[] my_wedje =
            {
                200, 29, 156,
                205, 205.0, 205.0, 205.0,
                156, 29, 200 };


            double wedjeDepth = 66;
            double wedjeangle = Math.PI / 2;

            double[] angle_rad =
            {
                0, 0, 0,
                wedjeangle, wedjeangle, wedjeangle, wedjeangle, wedjeangle * 2, wedjeangle * 2, wedjeangle * 2
            };


            // All five wedge arrays hold ten entries to match the fixed loop bound. The magnitudes
            // in mx_wedje and my_wedje are stored unsigned, and their signs come from vecX and
            // vecY.
            double[] vecX = { 1, 1, 1, 1, 1, -1, -1, -1, -1, -1 };
            double[] vecY = { -1, -1, 1, 1, 1, 1, 1, 1, -1, -1 };
            double move_wedje_Z = wedjeDepth / 2 + 5;


            for (int ij = 0; ij < 10; ij++)
            {
                Solid3d sol = new Solid3d();
                sol.CreateWedge(wedjeDepth, 10, wedjeDepth);
                // The rotation axis runs parallel to Z through (-33, 0, -33), not through the
                // wedge origin, so a rotated wedge also shifts in XY before the move. A zero angle
                // skips the transform.
                if (angle_rad[ij] != 0)
                    sol.TransformBy(Matrix3d.Rotation(angle_rad[ij], Vector3d.ZAxis, new Point3d(-wedjeDepth / 2, 0, -wedjeDepth / 2)));

                // Wedge 0 lands at x = 423 + 33 = 456, y = -200, unrotated. Wedge 5 lands at x =
                // -1 * (127.5 - 33) = -94.5, y = 205, rotated by π/2. All wedges are lifted to z =
                // 66 / 2 + 5 = 38.
                double x_pos = vecX[ij] * mx_wedje[ij];
                double y_pos = vecY[ij] * my_wedje[ij];

                IxvaDex_body.Move(sol, x_pos, y_pos, move_wedje_Z);
                listres.Add(sol);
            }

            //Объект второй набор полилиний для вычитания
            Point2d pt_vichitat_left = new Point2d(-407.5, 46);
            // Each triangle has its base on a side edge of plin (x = ±407.5), from y = -46 to 46.
            // Its apex is 47.5 inward at x = ±360, y = 0.
            Point2d pt_vichitat_left_left = new Point2d(-407.5, -46);
            Point2d pt_vichitat_mid_left = new Point2d(-360, 0);
            Point2d[] mmm_plLeft = { pt_vichitat_left, pt_vichitat_left_left, pt_vichitat_mid_left };
            Point2d pt_vichitat_right = new Point2d(407.5, 46);
            Point2d pt_vichitat_right_right = new Point2d(407.5, -46);
            Point2d pt_vichitat_mid_right = new Point2d(360, 0);
            Point2d[] mmm_plRight = { pt_vichitat_right, pt_vichitat_right_right, pt_vichitat_mid_right };
            list_to_sweep_dysha.Add(acad_lib.DrawPlineEntity(mmm_plLeft));
            list_to_sweep_dysha.Add(acad_lib.DrawPlineEntity(mmm_plRight));

            Point3d[] centers = {
                        new Point3d(350, 145, 0), new Point3d(350, 145, 0),
                        new Point3d(-350, -145, 0), new Point3d(-350, -145, 0)
                    };

            double[] gridPath = { 8, 16, 8, 16 };

            //выполняем операцию и создаем тело
            Solid3d solsweep = IxvaDex_body.Solid_Sweep_02(plin_big, list_to_sweep, 5);
            listres.Add(solsweep);

            Point2d pt0 = new Point2d(0, 0);
            double x0 = 834, y0 = 406;
            double rad0 = 35;
            double[] rad0_arr = { 0, 0, rad0, rad0 };

            // plin0 is 834 x 406 around the origin, a little larger than plin's 815 x 395. It is
            // reversed by poly_invert, set to elevation 60 and colour index 6, and only its last
            // two radius entries are nonzero.
            Entity plin0 = CreateRecPolyline(pt0, x0, y0, rad0_arr, 6, invert: true, elev: 60);
            Point2d pt_start0 = new Point2d(-7.5, -60);
            Point2d pt_end0 = new Point2d(-2.5, 60);
            Point2d pt00 = new Point2d(2.5, 60);
            Point2d pt01 = new Point2d(2.5, 15);
            Point2d pt02 = new Point2d(7.5, 15);
            Point2d pt03 = new Point2d(7.5, -30);
            Point2d pt04 = new Point2d(0, -30);
            Point2d pt05 = new Point2d(0, -60);
            // Eight-vertex section spanning x -7.5 to 7.5 and y -60 to 60. Its top, y = 60, equals
            // plin0's elevation.
            Point2d[] plin_path0 = { pt_start0, pt_end0, pt00, pt01, pt02, pt03, pt04, pt05 };

            // The path is drawn to obtain the ObjectId that Make_3d_Ent takes. It is then read
            // back so that it is used only if it is a Polyline.
            ObjectId id_pl = acad_lib.DrawPline(plin_path0);
            Entity ent_pl = acad_lib.get_obj_ByID(id_pl);
            try
            {
                Polyline pline_path0 = ent_pl as Polyline;
                if (pline_path0 != null)
                {
                    // A null result or an exception leaves this solid out of listres. An exception
                    // is shown in a message box, and the block is still built from the other
                    // solids.
                    Solid3d pl = IxvaDex_body.Make_3d_Ent(id_pl, plin0);
                    if (pl != null)
                        listres.Add(pl);
                }
            }
            catch (System.Exception e)
            {
                MessageBox.Show("Err pl = " + e.Message);
            }

            // Uses the values 45 and 75. This must run before the loop below hands the same
            // entities to Remove2.
            Solid3d solsweep_dysha = IxvaDex_body.Solid_Sweep_02(plin, list_to_sweep_dysha, 45, 75);
            listres.Add(solsweep_dysha);

            foreach (Entity ss in list_to_sweep_dysha)
                acad_lib.Remove2(ss);

            // This call is outside the try block, so the path is removed even after a caught
            // failure.
            acad_lib.Remove(id_pl);

            //Создание блока
            string name = "PSM_DU_2";
            // listres holds ten wedges, both sweeps and, if it was made, the path solid. ms is
            // passed through unchanged.
            BlockReference acadBlockReference =
                acad_lib.CREATE_BLOCK_ELEMENTS(listres.ToArray(), name, Point3d.Origin, ms);

            return acadBlockReference;
        }

        /// <summary>
        /// Each of the four vertices is centerPoint plus a unit-square corner scaled by the
        /// half-sizes X / 2 and Y / 2. quarterRectangle 1 to 4 pulls one corner in to 0.85 of the
        /// half-sizes (bottom-left, top-left, bottom-right, top-right in turn). Any other value
        /// gives a plain rectangle. rad goes unchanged to acad_lib.FilletPolylineCorners once the
        /// polyline is closed. A col of -1 leaves the colour as it is.
        /// </summary>
        public static Entity CreateRecPolyline(Point2d centerPoint, double X, double Y, double[] rad, int quarterRectangle = 0, int col = -1, bool invert = false, double elev = 0)
        {
            //Прямоугольник с центром в точке centerPoint и размерами X, Y 
            double width = X / 2;
            double height = Y / 2;

            Polyline acPoly = new Polyline();

            // Задаем локальные координаты закругленной полилинии
            double[,] pPoints;
            
            // Описываем полилинию, закругленную с указанного угла
            if (quarterRectangle == 1)
            {
                // Example: centre (-255, 30), size 220 x 39. The inset vertex is (-255 - 0.85 *
                // 110, 30 - 0.85 * 19.5) = (-348.5, 13.425) instead of the corner (-365, 10.5).
                pPoints = new double[,] {
                    {-1, 1},  // Левый верх (полный угол)
                    { 1, 1}, // Правый верх (полный угол)
                    { 1, -1}, // Правый низ (полный угол)
                    {-0.85, -0.85} // Левый низ (закругленный угол)
                };
            }
            else if (quarterRectangle == 2)
            {
                // Quarters 2 and 4 start at the bottom and run counter-clockwise, whereas the
                // other cases start at the top-left and run clockwise.
                pPoints = new double[,] {
                    {-1, -1},  // Левый VНИЗ (полный угол)
                    { 1, -1}, // Правый НИЗ (полный угол)
                    { 1, 1}, // Правый ВЕРХ (полный угол)
                    {-0.85, 0.85} // Левый ВЕРХ (закругленный угол)
                };
            }
            else if (quarterRectangle == 3)
            {
                pPoints = new double[,] {
                    {-1, 1},    // Левый верх (полный угол)
                    { 1, 1},    // Правый верх (полный угол)
                    { 0.85, -0.85},   // Правый низ (закругленный угол)
                    {-1, -1}    // Левый низ (полный угол)
                };
            }
            else if (quarterRectangle == 4)
            {
                pPoints = new double[,] {
                    {-1, -1},    // Левый ВНИЗ (полный угол)
                    { 1, -1},    // Правый ВНИЗ (полный угол)
                    { 0.85, 0.85},   // Правый ВВЕРХ (закругленный угол)
                    {-1, 1}    // Левый верх (полный угол)
                };
            }
            else
            {
                pPoints = new double[,] {
                    {-1, 1},  // Левый верх
                    { 1, 1},  // Правый верх
                    { 1, -1}, // Правый низ
                    {-1, -1}  // Левый низ
                };
            }

            // Column 0 scales the half-width and column 1 the half-height. Vertex i is inserted at
            // index i, so the polyline keeps the row order of the table.
            for (int i = 0; i < pPoints.GetLength(0); i ++)
            {
                //Height & Width Vertex
                double HeightOffset = (centerPoint.Y + (pPoints[i,1] * height));
                double WidthOffset = (centerPoint.X + (pPoints[i, 0] * width));
                Point2d acPt2d = new Point2d(WidthOffset, HeightOffset);

                // Добавляем вершину 
                acPoly.AddVertexAt(i, acPt2d, 0, 0, 0);
            }
            if (invert)
            {
                // Elevation, closing, filleting and colour below all act on the polyline that
                // poly_invert returns.
                acPoly = acad_lib.poly_invert(acPoly);
            }
            acPoly.Elevation = elev;
            acPoly.Closed = true;
            acad_lib.FilletPolylineCorners(acPoly, rad);

            if(col != -1)
            {
                acPoly.ColorIndex = col;
            }
            
            return acPoly;
        }


    }
}
