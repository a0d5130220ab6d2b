/*
 * Computes heights at both ends of a communication's plan segment. CalcZem takes the segment from
 * trb.AXE.PlanSegment, SelectTrgInComm picks triangles from the red or the ordinary global set
 * whose client rectangles overlap the segment's, and each endpoint takes its height from the first
 * such triangle containing it. ActualZem separately picks between two pikets' heights.
 */
using obmevel.psm_knl.psm_Global;
using obmevel.psm_knl.psm_Kernel;
using System;
using System.Collections.Generic;
using System.Drawing;
using static obmevel.psm_knl.psm_Global.psm_Vars;
using static obmevel.psm_knl.psm_Kernel.psm_point2d;
using System.Windows.Forms;

namespace psm_ifc
{
    public static class psm_calc
    {
        /// <summary>
        /// Each rectangle starts at the piket's own point and uses base minus point as its size.
        /// </summary>
        public static bool IntersectRect(piket R1, piket R2)
        {
            RectangleF RR1 = new RectangleF(new PointF((float)R1.x, (float)R1.y),
                            new SizeF((float)(R1.GetBase().x - R1.x),
                                      (float)(R1.GetBase().y - R1.y)));
            RectangleF RR2 = new RectangleF(new PointF((float)R2.x, (float)R2.y),
                            new SizeF((float)(R2.GetBase().x - R2.x),
                                      (float)(R2.GetBase().y - R2.y)));
            return RR1.IntersectsWith(RR2);
        }

        public static List<piket> SelectTrgInComm(Communic trbProf,bool AsRed)
        {
            // AsRed picks the red triangle set instead of the ordinary one; either is then read as
            // arrPikets.
            object triangles = AsRed ? (object)psm_Vars.RedTreangles : (object)psm_Vars.Treangles;
            piket plan = trbProf.AXE.PlanSegment;
            // This is only a bounding-box test, so the returned triangles are candidates that may
            // not touch the segment itself.
            return (triangles as arrPikets).FindAll(x => IntersectRect(x.ClientRect(1), 
                                                                       plan.ClientRect(1)).Equals(true));
        }

        public static double ActualZem(piket PrZem,piket ExZem)
        {
            double ExH = ExZem.H1 != null ? ExZem.H1.H : psm_Vars.psmSettings.BAD_VAL;

            // PrZem's height wins unless it is missing or equals BAD_VAL; for example, PrZem.H =
            // BAD_VAL and ExZem.H = 12.5 gives 12.5.
            if (PrZem.H1 != null)
               return PrZem.H1.H != psm_Vars.psmSettings.BAD_VAL ? PrZem.H1.H : ExH;

            return ExH;
        }

        public static piket[] CalcZem(Communic trb, bool AsRed)
        {
            List<piket> trgInComm = SelectTrgInComm(trb, AsRed);

            piket plan = trb.AXE.PlanSegment;

            piket retP1 = new piket(plan.x, plan.y, null, null);
            piket retP2 = new piket(plan.GetBase().x, plan.GetBase().y, null, null);
            // Endpoints start at BAD_VAL, so an end lying in no candidate triangle keeps that
            // marker.
            retP1.H1 = new descrH(psm_Vars.psmSettings.BAD_VAL,"не определен");
            retP2.H1 = new descrH(psm_Vars.psmSettings.BAD_VAL,"не определен");

            if (trgInComm != null)
            {
                if (trgInComm.Count > 0)
                {
                    // The first containing triangle wins, and tGeth's result replaces the endpoint
                    // piket.
                    piket t1 = trgInComm.Find(x => x.InTreang(retP1).Equals(true));
                    if (t1 != null) retP1 = t1.tGeth(retP1);

                    piket t2 = trgInComm.Find(x => x.InTreang(retP2).Equals(true));
                    if (t2 != null) retP2 = t2.tGeth(retP2);
                }
            }

            // The start point comes first, then the base point.
            return new piket[] { retP1, retP2 };
        }
    }
}
