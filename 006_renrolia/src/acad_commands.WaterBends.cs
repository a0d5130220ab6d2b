/*
 * Places ductile-iron elbow and thrust-block blocks at the joints of connected Civil 3D pipes that
 * lie inside a chosen well contour, then reports how many pieces of each angle were used. The
 * command checks each ordered pair of pipes for a shared joint and measures the turning angle
 * there. It picks a standard elbow code for that angle and rotates the elbow block so its axis
 * follows the bend. It then trims both pipes back from the joint by the elbow's arm lengths and
 * moves and rotates the block onto the new pipe ends. The helper methods supply point-along-pipe,
 * direction-angle, bisector and midpoint geometry, and some of them draw marker lines and circles
 * into the drawing as they run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using obmevel;
using obmevel.psm_knl;
using Autodesk.Civil.DatabaseServices;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.LayerManager;

using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using piket = obmevel.psm_knl.psm_Kernel.piket;
using static obmevel.psm_knl.psm_User.functions;

namespace renrolia
{
    internal partial class acad_commands
    {
        /// <summary>
        /// Registers the AutoCAD command PSM_CIVIL_VODA_OTVOD; it runs against the active document
        /// and returns quietly if nothing is picked or no document is open.
        /// </summary>
        [Autodesk.AutoCAD.Runtime.CommandMethod("PSM_CIVIL_VODA_OTVOD")]
        public void COMM_CIVIL_VODA_OTV()
        {
            bool sel; Entity ent;
            acad_Func.get_ent("Укажите контур колодца", out sel, out ent);
            if (sel != true) return;
            List<Entity> polys = new List<Entity>();
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (doc == null) return;
            Database db = doc.Database;
            // Collects the PSM_PLY entities on the picked contour's layer; each of them is later
            // cast to Polyline, so a joint counts only if it lies inside every one of them.
            acadnet_select(db, ent.Layer, PSM_PLY, "", ref polys);

            List<Pipe> pipes = get_pipes(false);
            int cnt_otvod = 0;
            int cnt_upor = 0;
            List<Point3d> pntlist = new List<Point3d>();
            // k_otvod and p_otvod are parallel arrays: k_otvod[j] counts elbow pieces of
            // p_otvod[j] degrees, in the same order as the counters that add_std_otvod fills.
            int[] k_otvod = { 0, 0, 0, 0, 0 };
            string[] p_otvod = { "10", "15", "30", "45", "90" };
            foreach (Pipe pipe1 in pipes)
            {
                foreach (Pipe pipe2 in pipes)
                {
                    // Each connected pair is visited twice, as (pipe1, pipe2) and as (pipe2,
                    // pipe1). An elbow placed on the first visit cuts both pipes back from the
                    // joint, so the second visit no longer meets it; where none is placed, the
                    // angle label is added on both visits.
                    if (!pipe1.Equals(pipe2))
                    {
                        Point3d pt = new Point3d(0, 0, 0);
                        // IsConnect writes the shared joint into pt when the two pipes touch.
                        if (IsConnect(pipe1, pipe2, ref pt))
                        {
                            bool ok = true;
                            foreach (Entity pl in polys)
                            {
                                // A result of 0 from point_InPolygone rejects the joint, so a
                                // single contour it falls outside is enough to skip it.
                                if (point_InPolygone(pt, (Polyline)pl) == 0)
                                {
                                    ok = false; break;
                                }
                            }
                            if (ok)
                            {
                                bool ok1 = true;
                                // pntlist holds joints that already received an elbow; the match
                                // is exact Point3d equality, with no tolerance.
                                if (pntlist.Count > 0)
                                {
                                    foreach (Point3d pc in pntlist)
                                    {
                                        if (pc.Equals(pt)) { ok1 = false; break; }
                                    }
                                }

                                // num1 and num2 name the pipe end that sits at the joint, 0 for
                                // the start and 1 for the end, using a 0.01 tolerance. pk1 and pk3
                                // are the far ends, so pk1-pk2-pk3 runs along the bend, and the
                                // num values are what clac_pnt_kromka_point expects.
                                int num1 = 1;
                                int num2 = 0;
                                piket pk1 = new piket(pipe1.StartPoint.X, pipe1.StartPoint.Y);
                                if (isEqalPnt2d(pipe1.StartPoint, pt, 0.01)) { num1 = 0; pk1 = new piket(pipe1.EndPoint.X, pipe1.EndPoint.Y); }
                                piket pk2 = new piket(pt.X, pt.Y);
                                piket pk3 = new piket(pipe2.EndPoint.X, pipe2.EndPoint.Y);
                                if (isEqalPnt2d(pipe2.EndPoint, pt, 0.01)) { num2 = 1; pk3 = new piket(pipe2.StartPoint.X, pipe2.StartPoint.Y); }

                                piket ln1 = MakeLine(pk1, pk2);
                                piket ln2 = MakeLine(pk2, pk3);

                                double mAng = PSM_COMM_GET_ANGEL(ln1, ln2);
                                // Radians to degrees, rounded to 2 places: an mAng of π/4 gives
                                // 45.
                                double angGrad = Math.Round(mAng / (Math.PI) * 180, 2);

                                // The larger pipe's diameter in metres, whichever pipe the joint is
                                // met with first: 0.3 gives the "_Д_300" part of the block names below.
                                double deepPipe = Math.Max(pipe1.InnerDiameterOrWidth, pipe2.InnerDiameterOrWidth);
                                DBText dt = new DBText();
                                dt.Position = pt;
                                dt.Height = 2;
                                // The label reads, for example, "45.00%%d", where %%d is AutoCAD's
                                // control code for the degree sign.
                                dt.TextString = String.Format("{0:00.00}", angGrad) + "%%d";
                                dt.ColorIndex = 5;
                                // Angles of 92 or more, or below 2, are coloured red (index 1)
                                // instead of blue (index 5), since no elbow is placed for them or
                                // they exceed the 90-degree piece.
                                if (angGrad >= 92 || angGrad < 2) dt.ColorIndex = 1;
                                acad_Func.add_Ent(dt);

                                // The angle label above is drawn even when this joint already has
                                // an elbow; only the elbow and stop are limited to one per joint.
                                if (ok1)
// ------------------------ отводы --------------------------
                                {
                                    try
                                    {
                                        if (angGrad >= 2)
                                        {
                                            bool yOtvod = true;
                                            if (angGrad >= 2 && angGrad <= 5)
                                            {
                                                // Pipes up to 300 mm take bends from 2 to 5
                                                // degrees without an elbow.
                                                if (deepPipe <= 0.30001) yOtvod = false;
                                            }

                                            if (yOtvod)
                                            {

                                                // Passing 2 as the lower bound matches the angGrad
                                                // >= 2 test above.
                                                string stdOtvod = select_std_otvod(angGrad, 2);


                                                ObjectId CodeID = new ObjectId();

                                                // The diameter in millimetres is truncated toward
                                                // zero, so it fits the "_Д_" part of both block
                                                // names.
                                                string dn = ((int)(deepPipe * 1000)).ToString();
                                                string codeBlock = "_ИКП_отвод_" + stdOtvod + "_Д_" + dn + "_ВЧШГ";
                                                acadnet_Blocks_AddByName_(codeBlock, ref CodeID, true);


                                                string aStdOtvod = stdOtvod;
                                                // The stop block name always needs two angle parts:
                                                // "45" becomes "45+00", while "10+45" is used as it
                                                // is.
                                                if (stdOtvod.IndexOf("+") == -1)
                                                {
                                                    aStdOtvod += "+00";
                                                }

// добавим упоры на трубу
                                                ObjectId CodeID1 = new ObjectId();
                                                string codeBlockUpor = "_ИКП__УПОР_ГОРИЗ_ВЧШГ__Д_" + dn + "_УГОЛ_" + aStdOtvod + "_ГЛУБИНА_2";
                                                acadnet_Blocks_AddByName_(codeBlockUpor, ref CodeID1, false);

// The elbow is first inserted at the joint. The steps below turn it, then shift it, then swing it
// about a pipe end so that its end points sit on the trimmed pipes.
BlockReference br1 = acadnet_Create_BlockReference(CodeID, pt, 0.001);
if (br1 != null)
{
    // get3pnt gives the elbow's end, middle and end points. The middle point is replaced by the
    // joint so that both bisector calculations share the same vertex.
    Point2d[] p22 = get3pnt(br1);
    p22[1] = PiketToPnt2d(pk2);

    Point2d point22a = new Point2d(0, 0);
    Point2d[] point12b = {PiketToPnt2d(pk1),PiketToPnt2d(pk2),PiketToPnt2d(pk3)}; 
    Point2d point12b1 = new Point2d(0, 0);

    // Both calls return a point on the inner bisector of their bend. The difference between the
    // two bearings from the joint is the turn that lines the elbow's bisector up with the pipes'
    // bisector.
    if (calc_Base_angel(p22, ref point22a) && calc_Base_angel(point12b, ref point12b1))
    {
    double ang1 = MyAng(new Point2d(pk2.x, pk2.y), point22a);
    double ang2 = MyAng(new Point2d(pk2.x, pk2.y), point12b1);
    double ang3 = ang2 - ang1;

    // This sets the rotation outright instead of adding to it, so it relies on the block having
    // been inserted with zero rotation.
    br1.Rotation = ang3;
 
    Point2d[] p332 = get3pnt(br1);
    p332[1] = PiketToPnt2d(pk2);

    double dx1 = p332[0].X - pk2.x;
    double dy1 = p332[0].Y - pk2.y;
    double dx2 = p332[2].X - pk2.x;
    double dy2 = p332[2].Y - pk2.y;
    // dist1 and dist2 are the elbow's arm lengths from the joint to each of its end points. They
    // become the distances each pipe is cut back.
    double dist1 = Math.Sqrt(dx1 * dx1 + dy1 * dy1);
    double dist2 = Math.Sqrt(dx2 * dx2 + dy2 * dy2);

    Line pipe1b = new Line(new Point3d(pk1.x, pk1.y, 0), new Point3d(p332[0].X, p332[0].Y, 0));
    Line pipe2b = new Line(new Point3d(p332[2].X, p332[2].Y, 0), new Point3d(pk3.x, pk3.y, 0));
    
    // If the line from pk1 to elbow point 0 crosses the line from elbow point 2 to pk3, the
    // elbow's ends face the wrong pipes. The arm lengths are then swapped when the pipes are
    // trimmed.
    bool cross1 = acad_Func.cross_ent(pipe1b, pipe2b);


    double dx = 0;
    double dy = 0;

    Point3d sPt = new Point3d(0, 0, 0);
    Point3d sPt1 = new Point3d(0, 0, 0);
    int texid = 0;

    if (cross1)
    {
        // Swapped case: pipe1 is cut back by dist2 and pipe2 by dist1, and the block is shifted so
        // that elbow point 0 lands on pipe2's new end.
        if (clac_pnt_kromka_point(pipe1, num1, dist2, ref sPt)) acadnet_pipe_edit_point(pipe1, num1, new Autodesk.AutoCAD.Geometry.Point2d(sPt.X, sPt.Y), false);
        if (clac_pnt_kromka_point(pipe2, num2, dist1, ref sPt1)) acadnet_pipe_edit_point(pipe2, num2, new Autodesk.AutoCAD.Geometry.Point2d(sPt1.X, sPt1.Y), false);
        dx = sPt1.X - p332[0].X;
        dy = sPt1.Y - p332[0].Y;
        texid = 3;
    }
    else
    {
        // Normal case: each pipe is cut back by its own arm length, and the block is shifted so
        // that elbow point 2 lands on pipe2's new end.
        if (clac_pnt_kromka_point(pipe1, num1, dist1, ref sPt)) acadnet_pipe_edit_point(pipe1, num1, new Autodesk.AutoCAD.Geometry.Point2d(sPt.X, sPt.Y), false);
        if (clac_pnt_kromka_point(pipe2, num2, dist2, ref sPt1)) acadnet_pipe_edit_point(pipe2, num2, new Autodesk.AutoCAD.Geometry.Point2d(sPt1.X, sPt1.Y), false);
        dx = sPt1.X - p332[2].X;
        dy = sPt1.Y - p332[2].Y;
        texid = 0;
    }

    Entity br1a = br1;
    acad_Func.move_ent(ref br1a, dx, dy, 0);
    br1 = br1a as BlockReference;
    Point2d[] p333 = get3pnt(br1);

    // The red line runs from pipe1's new end to the joint, marking the cut axis that the elbow's
    // other end must reach.
    Line lnEdge = new Line(new Point3d(sPt.X, sPt.Y, 0), new Point3d(pk2.x, pk2.y, 0));
    lnEdge.ColorIndex = 1;
    acad_Func.add_Ent(lnEdge);

    piket p1 = new piket(p333[texid].X, p333[texid].Y);
    // The circle around pipe2's new end passes through the elbow point chosen by texid. Where it
    // meets the red line is where that point must end up after the block turns about sPt1.
    double rad = acad_Func.get_Dist2d(sPt1, new Point3d(p333[texid].X, p333[texid].Y, 0));

    Circle cirp1 = new Circle();
    cirp1.Radius = rad;
    cirp1.Center = Pnt2dToPnt3d(Pnt3dToPnt2d(sPt1));
    acad_Func.add_Ent(cirp1);

    Point3d sPt2 = new Point3d(0, 0, 0);
    if (acad_Func.cross_ent_pnt(lnEdge, cirp1, ref sPt2))
    {

        Circle cp2 = new Circle();
        cp2.Center = Pnt2dToPnt3d(Pnt3dToPnt2d(sPt2));
        cp2.ColorIndex = 40;
        cp2.Radius = 0.01;

        Circle cp3 = new Circle();
        cp3.Center = new Point3d(p1.x,p1.y,0);
        cp3.ColorIndex = 40;
        cp3.Radius = 0.01;

        piket p34 = new piket(sPt1.X, sPt1.Y);
        Circle cp4 = new Circle();
        cp4.Center = new Point3d(p34.x, p34.y, 0);
        cp4.ColorIndex = 6;
        cp4.Radius = 0.01;

    acad_Func.add_Ent(cp2);
    acad_Func.add_Ent(cp3);
    acad_Func.add_Ent(cp4);

    piket ll1 = MakeLine(new piket(sPt2.X,sPt2.Y), p34);
    piket ll2 = MakeLine(p1, p34);
    piket ll3 = MakeLine(p34, new piket(p34.x+10,p34.y));
  
    Point2d pc1 = new Point2d(p34.x, p34.y);
    double angProf1 = MyAng(pc1, Pnt3dToPnt2d(sPt2));
    double angProf2 = MyAng(pc1, new Point2d(p1.x, p1.y));
    // The signed angle at pipe2's new end, from the elbow point's current position to the
    // intersection on pipe1's axis; MyAng bearings are in radians.
    double profAngel = angProf1 - angProf2;

    // Turning the block by profAngel about sPt1 keeps its joint with pipe2 fixed and swings the
    // other end onto pipe1's line.
    acadnet_Primitive_Rotate_blk(ref br1, profAngel, sPt1);
    }
}
}

                                                // Only a placed elbow records the joint and raises
                                                // the counters. One elbow code can add two pieces,
                                                // so cnt_otvod counts bends while k_otvod counts
                                                // pieces.
                                                if (br1 != null)
                                                {
                                                    acad_Func.add_Ent(br1);
                                                    pntlist.Add(pt);
                                                    cnt_otvod++;
                                                    add_std_otvod(stdOtvod, ref k_otvod);
                                                    try
                                                    {
                                                        // The thrust stop is inserted at the final elbow
                                                        // position and takes on its rotation. Errors here
                                                        // are swallowed so that the elbow already added
                                                        // stays in place.
                                                        BlockReference br1new = acadnet_Create_BlockReference(CodeID1, br1.Position, 0.001);
                                                        if (br1new != null)
                                                        {
                                                            br1new.Position = br1.Position;
                                                            br1new.Rotation = br1.Rotation;
                                                            acad_Func.add_Ent(br1new);
                                                            cnt_upor++;
                                                        }
                                                        else
                                                        {
                                                            MessageBox.Show("нет ссылки на вставку блока");
                                                        }
                                                    }
                                                    catch { }
                                                }
                                            }
                                        }
                                    }
                                    catch (System.Exception ex)
                                    {
                                        // Any failure while placing this elbow is reported, and
                                        // the loop goes on with the next pair.
                                        MessageBox.Show(ex.Message);
                                    }
                                }
                            }
                        }
                    }
                }
            }

            string infotxt = "";
            int snCnt = 0;

            // One report line per standard angle, with snCnt summing all the pieces.
            for (int j = 0; j < k_otvod.Length; j++)
            {
                infotxt += "Отвод " + p_otvod[j].ToString() + " градусов " + k_otvod[j].ToString() + " шт." + '\n';
                snCnt += k_otvod[j];
            }

            infotxt += "Всего:" + '\n' + "Отводов: " + snCnt.ToString() + '\n' + "Поворотов:" + cnt_otvod.ToString() + '\n' + "Уопров: " + cnt_upor.ToString();
            // The same report is put on the clipboard and shown in a message box.
            System.Windows.Forms.Clipboard.SetText(infotxt);
                                    MessageBox.Show(infotxt);
        }


/// <summary>
/// Finds the point dist along the pipe's plan projection, measured from the joint end (num 0 =
/// start, 1 = end), and returns false when dist is not shorter than the pipe or the lookup throws.
/// For example, on a 10-unit pipe with num 1 and dist 0.4, the result lies 0.4 in from EndPoint.
/// </summary>
public static bool clac_pnt_kromka_point(Pipe t, int num, double dist, ref Point3d ret)
{
    Point3d sp = t.StartPoint;
    Point3d ss = new Point3d(t.StartPoint.X, t.StartPoint.Y, 0);
    Point3d ee = new Point3d(t.EndPoint.X, t.EndPoint.Y, 0);
    Line lnt = new Line(ss, ee);
    if (num == 1)
    {
        lnt = new Line(ee, ss);
        sp = t.EndPoint;
    }

    try
    {
        // Rejecting dist >= length stops a cut that would remove the whole pipe or go past its far
        // end.
        if (dist < lnt.Length)
        {
        ret = lnt.GetPointAtDist(dist);
        return true;
        }
        else
        {
            return false;
        }
    }
    catch (System.Exception)
    {
        return false;
    }
}


        /// <summary>
        /// Bearing of p2 as seen from p1, in radians from -π to π, measured counter-clockwise from
        /// the +X axis: (0,0) to (0,1) gives π/2.
        /// </summary>
        public static double MyAng(Point2d p1, Point2d p2) {
            double q1 = p2.X - p1.X;
            double w1 = p2.Y - p1.Y;
            return Math.Atan2(w1, q1);
        }

        /// <summary>
        /// Takes three points with the vertex at index 1, draws magenta lines from the vertex to
        /// each outer point, and takes the point 0.05 along each line. Their midpoint lies on the
        /// bisector of the angle at the vertex, because both points are the same distance from it.
        /// The midpoint is returned through ret, marked with a small circle, and the method returns
        /// true only when both points are found.
        /// </summary>
        public static bool calc_Base_angel(Point2d[] pnt3, ref Point2d ret)
        {
            if (pnt3 != null)
            {
                Point3d pnt1 = new Point3d(0, 0, 0);
                Point3d pnt2 = new Point3d(0, 0, 0);

                Line Line1 = new Line(Pnt2dToPnt3d(pnt3[1]), Pnt2dToPnt3d(pnt3[0]));
                Line1.ColorIndex = 6;
                Line Line2 = new Line(Pnt2dToPnt3d(pnt3[1]), Pnt2dToPnt3d(pnt3[2]));
                Line2.ColorIndex = 6;
                acad_Func.add_Ent(Line1);
                acad_Func.add_Ent(Line2);

                // GetPointAtDist throws when a line is shorter than 0.05, and getPntInline then
                // reports false.
                bool res1 = getPntInline(Line1, 0.05, ref pnt1);
                bool res2 = getPntInline(Line2, 0.05, ref pnt2);

                if (res1 && res2)
                {
                    Point2d point3 = getcntLine(new Line(pnt1, pnt2));
                    ret = point3;
                    Circle cp3 = new Circle();
                    cp3.Center = new Point3d(point3.X, point3.Y, 0);
                    cp3.Radius = 0.02;
                    cp3.ColorIndex = 6;
                    acad_Func.add_Ent(cp3);
                    return true;
                }
            }
            return false;
        }


        /// <summary>
        /// Plain conversions between Point2d, Point3d and piket; the Z value is dropped or set to
        /// 0.
        /// </summary>
        public static Point3d Pnt2dToPnt3d(Point2d p) {
      return new Point3d(p.X, p.Y, 0);
    }

    public static Point2d Pnt3dToPnt2d(Point3d p) {
      return new Point2d(p.X, p.Y);
    }

    public static Point2d PiketToPnt2d(piket p) {
      return new Point2d(p.x, p.y);
    }



public void add_std_otvod(string str, ref int[] k)
{
    // Each part of a combined code counts, so "10+45" adds one to both the 10 and the 45 counters
    // and "10+10" two to the 10 counter. The counters are then numbers of elbow pieces, not of bends.
    foreach (string part in str.Split('+'))
    {
        if (part.IndexOf("10") != -1) k[0]++;
        if (part.IndexOf("15") != -1) k[1]++;
        if (part.IndexOf("30") != -1) k[2]++;
        if (part.IndexOf("45") != -1) k[3]++;
        if (part.IndexOf("90") != -1) k[4]++;
    }
}

        /// <summary>
        /// Maps a bend angle in degrees to a standard elbow code made of 10, 15, 30, 45 and 90
        /// pieces. For example, 24 gives "10+15", 60 gives "15+45", and 82.5 or more gives "90". An
        /// angle below anglow also ends in "90", but the caller here passes only angles of at least
        /// 2.
        /// </summary>
        public string select_std_otvod(double ang, double anglow) {
      if (ang >= anglow && ang <= 12.5) return "10";
      else if (ang > 12.5 && ang < 17.5) return "15";
      else if (ang >= 17.5 && ang <= 22.5) return "10+10";
      else if (ang > 22.5 && ang < 27.5) return "10+15";
      else if (ang >= 27.5 && ang <= 35.0) return "30";
      else if (ang > 35.0 && ang < 42.5) return "10+30";
      else if (ang >= 42.5 && ang <= 50) return "45";
      else if (ang > 50 && ang < 57.5) return "10+45";
      else if (ang >= 57.5 && ang <= 67.5) return "15+45";
      else if (ang > 67.5 && ang < 82.5) return "30+45";
      else return "90";
    }

    /// <summary>
    /// Returns the point dist along the line from its start, or false if the line cannot give one.
    /// </summary>
    public static bool getPntInline(Line ln, double dist, ref Point3d ret) {
      try {
        ret = ln.GetPointAtDist(dist);
        return true;
      } catch {
        return false;
      }
    }


/// <summary>
/// Taking min and max per axis and going halfway yields the midpoint of the segment: (0,2) to (4,0)
/// gives (2,1).
/// </summary>
public static Point2d getcntLine(Line ln)
{
    double minx = Math.Min(ln.StartPoint.X, ln.EndPoint.X);
    double miny = Math.Min(ln.StartPoint.Y, ln.EndPoint.Y);

    double maxx = Math.Max(ln.StartPoint.X, ln.EndPoint.X);
    double maxy = Math.Max(ln.StartPoint.Y, ln.EndPoint.Y);

    double cx = minx + ((maxx - minx) / 2);
    double cy = miny + ((maxy - miny) / 2);
    return new Point2d(cx, cy);
}


/// <summary>
/// Explodes the block into a new collection and returns a clone of the first Polyline found, with
/// its elevation set to 0. It returns null if the block holds no polyline.
/// </summary>
public Polyline getAxeOtvod(BlockReference bref)
{
    DBObjectCollection dbc = new DBObjectCollection();
    bref.Explode(dbc);
    if(dbc != null)
    {
        foreach(Entity en in dbc)
        {
            if (en is Polyline)
            {
                    Polyline pl = en.Clone() as Polyline;
                    pl.Elevation = 0;
                return pl;
                    
            }
        }
    }
    return null;
}
    }
}
