/*
 * Turns a collection of pipeline routes into an IFC model through IcfWriter. Convert first walks
 * every route and each of its pipes, writing a pipe element with its properties and, where the
 * pipe has a casing, a second gray pipe. It then fills a global list of well records, splits it by
 * whether a record has a right-hand pipe, and writes a building and a well for each record. The
 * static outputFile must be set before Convert runs, since Init reads it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using obmevel.psm_cfunc;
using obmevel.psm_knl;
using Xbim.Common.Step21;
using Xbim.Ifc;
using Xbim.Ifc4.Interfaces;
using Psm_Trassa = obmevel.psm_knl.psm_Kernel.Trassa;
using Psm_Communic = obmevel.psm_knl.psm_Kernel.Communic;
using Psm_descrH = obmevel.psm_knl.psm_Kernel.descrH;
using Psm_piket = obmevel.psm_knl.psm_Kernel.piket;
using Psm_CollecTrb = obmevel.psm_knl.psm_Kernel.Trasses;
using Psm_DataColdec = obmevel.psm_knl.psm_Kernel.DataColdec;
using Psm_Global = obmevel.psm_knl.psm_Global;
using Xbim.Ifc4.ProductExtension;
using Xbim.Ifc4.HvacDomain;
using System.Windows.Forms;

namespace DataConverter
{
    /// <summary>
    /// Holder for six descriptive project strings, each set by the constructor and writable
    /// afterwards.
    /// </summary>
    public class CardProject
    {
        public string ProjOrg { get; set; }
        public string ProjCust { get; set; }
        public string ObjName { get; set; }
        public string ProjName { get; set; }
        public string ProjCode { get; set; }
        public string ProjCycle { get; set; }

        public CardProject(string Org, string Cust, string oName, string pName, string pCode, string pCycle)
        {
            ProjOrg = Org;
            ProjCust = Cust;
            ObjName = oName;
            ProjName = pName;
            ProjCode = pCode;
            ProjCycle = pCycle;
        }
    }

    public class Psln2Icf
    {
        /// <summary>
        /// Shared static state passed to IcfWriter.Init, so every Convert call writes to the path
        /// set last.
        /// </summary>
        public static string outputFile;

        public static Psm_piket WellPos(Psm_DataColdec col, bool AsLast) {
            
            Psm_piket p = null;

            if (AsLast) {
                if (col._RightTrb == null) {
                    if (col._LeftTrb != null) {
                        Psm_piket pl = col._LeftTrb.AXE.PlanSegment;
                        p = new Psm_piket(pl.@base.x, pl.@base.y, new Psm_descrH(col.cDno, "дно"));
                    }
                }
            } else {
                if (col._RightTrb != null) {
                    Psm_piket pl = col._RightTrb.AXE.PlanSegment;
                    p = new Psm_piket(pl.x, pl.y, new Psm_descrH(col.cDno, "дно"));
                }
            }

            return p;
        }


        public static void Convert(Psm_CollecTrb traces)
        {
            
            IcfWriter icfW = new IcfWriter();

            icfW.Init(outputFile, "Default project", "Default Building");

            string ssDevOrgName = "";
            foreach (Psm_Trassa t in traces) {
                // Overwritten on each route, so the last route's value is used for every building;
                // it stays empty if traces is empty.
                ssDevOrgName = t.DeveloperOrg;
                Color trb_Color = psm_function_system.acad_convert_color(t.color);
                string oTypeComm = t.TypeComm;
                foreach (Psm_Communic trb in t.Trubs) {
                    Psm_piket tAx = trb.AXE.PlanSegment;
                    Psm_piket pkt_ot = trb.Present_Otmetka_Axis_Value(false);
                    // Start and end elevations, matching the segment's start (x, y) and end
                    // (@base) points.
                    double z0 = pkt_ot.H1.H;
                    double z1 = pkt_ot.H2.H;
                    // Halved and divided by 1000, so a project diameter of 500 gives 0.25, and the
                    // same holds for the inner value.
                    double dD = trb.GetProjectDia(false) / 2.0 / 1000.0;
                    double dD_вн = trb.innerDia / 2.0 / 1000.0;
                    string strMat = trb.Mater;
                    var trbPipe = icfW.CreatePipe(
                        tAx.x, tAx.y, z0,
                        tAx.@base.x, tAx.@base.y, z1,
                        dD_вн, dD, strMat, trb_Color, "Труба");
                    icfW.CreatePipeProperties(trb, trbPipe, strMat, dD_вн, dD, trb.TrbTypeProkl, oTypeComm, false);
                    if (trb.prFut != null) {
                        // Dividing by 2000 halves and scales in one step. For example, GetDF 800
                        // with a wall of 10 gives an outer value of 0.4 and an inner value of
                        // 0.39.
                        double dFut = trb.prFut.GetDF() / 2000.0;
                        double dD_вн_fut = dFut - trb.prFut.FutStenka() / 1000.0;
                        string mat = trb.prFut.futMater;
                        // Reusing z0 and z1 is only possible because the main pipe has already
                        // been written with the original elevations.
                        z0 = z0 + trb.prFut.LY / 1000.0;
                        z1 = z1 + trb.prFut.RY / 1000.0;
                        var futPipe = icfW.CreatePipe(
                            tAx.x, tAx.y, z0,
                            tAx.@base.x, tAx.@base.y, z1,
                            dD_вн_fut, dFut, mat, Color.Gray, "Футляр");
                        icfW.CreatePipeProperties(trb, futPipe, mat, dD_вн_fut, dFut, trb.TrbTypeProkl, oTypeComm, true);
                    }
                }
            }

            try {
                
                // Must run before the FindAll calls, because it fills the global DataBaseVallevo
                // list they read.
                traces.GET_DATABASE_VALLEVO_ALL();

                List<Psm_DataColdec> lstColsW_R, lstColsW_L;
                
                // The two predicates are complementary, so each record lands in exactly one list.
                lstColsW_R = Psm_Global.psm_Vars.DataBaseVallevo.FindAll(x => x._RightTrb == null);
                lstColsW_L = Psm_Global.psm_Vars.DataBaseVallevo.FindAll(x => x._RightTrb != null);

                foreach (Psm_DataColdec dc in lstColsW_R) {
                    if (dc != null) {
                        IfcBuilding icfBldg = icfW.CraeteBuilding(dc, ssDevOrgName);
                        Psm_piket p = WellPos(dc, true);
                        // The building is created even when no well position is found.
                        if (p != null) icfW.CraeteWell(icfBldg, dc, p);
                    }
                }

                foreach (Psm_DataColdec dc in lstColsW_L) {
                    if (dc != null) {
                        IfcBuilding icfBldg = icfW.CraeteBuilding(dc, ssDevOrgName);
                        Psm_piket p = WellPos(dc, false);
                        if (p != null) icfW.CraeteWell(icfBldg, dc, p);
                    }
                }

            } catch (Exception exn) {
                // Failures in the well phase only show a message, and Finish below still runs, so
                // the pipes are written anyway.
                MessageBox.Show("Ошибка 1701:" + exn.Message);
            }

            icfW.Finish();
        }


    }

    class Utils
    {
        /// <summary>
        /// Euclidean distance between two 3D points; for example, (0,0,0) to (1,2,2) gives 3.
        /// </summary>
        public static double Module (  double x0, double y0, double z0,
               double x1, double y1, double z1) {
                   return Math.Sqrt (
                          Math.Pow (x1 - x0, 2) +
                          Math.Pow (y1 - y0, 2) +
                          Math.Pow (z1 - z0, 2) );
        }
    }

}
