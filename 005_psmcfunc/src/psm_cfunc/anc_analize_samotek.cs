/*
 * Places a gravity pipe (trb) in height, working in three stages. First it picks a slope from a
 * coefficient divided by the inner diameter, or from a PraviloUklonov rule, and drops the far end
 * by slope times plan length. Next it deepens that end when its depth below the BLK_RED_ZEM height
 * falls short of ControlGlubina. Finally it lowers the whole line in 0.0025 steps until its
 * vertical band clears every crossing piket. Execute slopes down from AXE.x to the base x,
 * ExecuteInvert runs the same steps with the ends swapped, and ControlTruba only tests the current
 * axis against the crossings.
 */
using System.Windows.Forms;
using System.Collections.Generic;

using obmevel.psm_knl.psm_Kernel;
using psm_knl = obmevel.psm_knl;
namespace psm_cfunc
{
    #region анскриптов Самотека 
    public class anc_analize_samotek
    {
        public Communic trb;
        /// <summary>
        /// Start height of the pipe. Execute and ExecuteInvert overwrite it when the depth
        /// correction fires, keeping start minus end equal to S, so a later call starts from the
        /// corrected height.
        /// </summary>
        public double optimaH;
        public double MaxdH;
        public double SetUklon;
        /// <summary>
        /// k1, k2 and k3 are numerators divided by trb.innerDia: k1 gives the minimum slope, k2 the
        /// normal optimum, and k3 the optimum once the project diameter reaches DBig.
        /// </summary>
        public double k1 = 0;
        public double k2 = 0;
        public double k3 = 0;
        public double DBig;
        /// <summary>
        /// par must hold at least four values, read in order as k1, k2, k3 and DBig; a shorter
        /// array throws IndexOutOfRangeException.
        /// </summary>
        public anc_analize_samotek(Communic Trb, double StartH, double[] par)
        {
            optimaH = StartH;
            trb = Trb;
            k1 = par[0];
            k2 = par[1];
            k3 = par[2];
            DBig = par[3];
        }
        public bool isMaxD()
        {
            // The comparison is inclusive, so a project diameter exactly equal to DBig already
            // selects k3.
            return trb.GetProjectDia(false) >= DBig;
        }
        public double minUkl()
        {


            return k1 / trb.innerDia;
        }
        public double OptimaUkl()
        {
            // Example: innerDia 200 with k2 = 1 gives a slope of 0.005.
            double k = isMaxD() ? k3 : k2;
            return k / trb.innerDia;
        }
        public bool inInterval(piket ab,piket AB)
        {
            // Each end of one H1..H2 range is tested against the other range through
            // InIntervalH_0, in both directions, so the check also catches one range lying wholly
            // inside the other.
            if (ab.InIntervalH_0(AB.H1.H) || ab.InIntervalH_0(AB.H2.H)) return true;
            if (AB.InIntervalH_0(ab.H1.H) || AB.InIntervalH_0(ab.H2.H)) return true;
            return false;
        }
        /// <summary>
        /// Returns false as soon as any crossing's H1..H2 range overlaps the pipe band at that
        /// crossing's x. Returns true when none overlaps, or when pers is null or empty.
        /// </summary>
        public bool ControlTruba( psm_knl.psm_Kernel.piket[] pers, psm_knl.psm_Kernel.Communic trb)
        {

            if (pers == null) return true;
            if (pers.Length == 0) return true;

            double SW = trb.GetProjectDia(false) / 1000.0;
            // Axis from AXE.x to the base x, lifted by the project diameter scaled by 1/1000, so
            // its heights mark the upper edge of the band tested below.
            piket axe = new piket(trb.AXE.x, 0f, new descrH(trb.AXE.H1.H + SW, "не определен"), null, null, null, "", false);
            axe.Add(new piket(trb.AXE.GetBase().x, 0f, new descrH(trb.AXE.GetBase().H1.H + SW, "не определен"), null, null, null, "", false));


            double SW1 = trb.GetProjectDia(false) / 1000.0;
            // With a prFut section the band height becomes GetDF()/1000, and both ends shift by
            // the half-difference to keep the centre, then by LY at the start and RY at the base.
            // Example: diameter 500 and GetDF 700 give DD 0.25 and DDR 0.35, so the ends rise by
            // 0.1 plus the offsets.
            if (trb.IsFDia())
            {
                double DD ;
                double DDR;
                DD = SW1 / 2.0;
                SW1 = trb.prFut.GetDF()/1000.0;
                DDR = SW1 / 2.0;
                axe.H1.H = axe.H1.H - (DD - DDR)+trb.prFut.LY/1000.0;
                axe.GetBase().H1.H = axe.GetBase().H1.H - (DD - DDR)+trb.prFut.RY / 1000.0;
            }

            // Reads SW1 as left by the prFut step, so when both apply the casing is centred on the
            // prFut band; ObSize().y is used without the 1/1000 scaling.
            if(trb.IsHOboyma())
            {
                double DD;
                double DDR;
                DD = SW1 / 2.0;
                SW1 = trb.prOboyma.ObSize().y;
                DDR = SW1 / 2.0;
                axe.H1.H = axe.H1.H - (DD - DDR) + trb.prOboyma.LY / 1000.0;
                axe.GetBase().H1.H = axe.GetBase().H1.H - (DD - DDR) + trb.prOboyma.RY / 1000.0;
            }

            List<psm_knl.psm_Kernel.piket> plist = new List<psm_knl.psm_Kernel.piket>();
            // Interpolates the adjusted axis at each crossing's x, so plist[i] pairs with pers[i]
            // by index.
            foreach (var V in pers)  plist.Add(axe.pGetCurrentH(V.x, false));
            for(int i = 0; i < plist.Count; i++)
            {
                double hA = pers[i].H1.H, hB = pers[i].H2.H;
                double hb0 = plist[i].H1.H;
                // The band runs from hb up to hb0, a height of SW1 below the axis top.
                double hb = hb0 - SW1;
                psm_knl.psm_Kernel.piket ab = new piket(0, 0, new descrH(hb, "не определен"), new descrH(hb0, "не определен"), null, null, "", false);
                psm_knl.psm_Kernel.piket ab1 = new piket(0, 0, new descrH(hA, "не определен"), new descrH(hB, "не определен"), null, null, "", false);
                if (inInterval(ab,ab1)) return false;
            }
            return true;


         }
        /// <summary>
        /// modeUkl 2 uses minUkl and any other value uses OptimaUkl; 3 also lets pu replace the
        /// slope by diameter, and asFirst overrides every mode with FirstUkl. The returned piket
        /// carries the start height in H1 and the end height in H2.
        /// </summary>
        public  psm_knl.psm_Kernel.piket Execute(psm_knl.psm_Kernel.piket[] pers,
            int modeUkl, double FirstUkl, bool asFirst,double ControlGlubina,PraviloUklonov pu)
        {


            // Plan length of the pipe; multiplied by the slope it gives the drop S between start
            // and end.
            double drb = trb.AXE.GetBase().x - trb.AXE.x;
            descrH h = new descrH(optimaH, "не определен");

            double ukl = (modeUkl == 2 ? minUkl() : OptimaUkl());


            if (modeUkl == 3)
                if (pu != null)
                    pu.SelectUklon(trb.GetProjectDia(false), ref ukl);
            if (asFirst)
                ukl = FirstUkl;
                

            double S = drb * ukl;
            descrH h1 = new descrH(optimaH - S, "не определен");


            psm_knl.psm_Kernel.piket toR,rtd;
            
            // Ground height at the base end: H2 wins over H1 when both exist, and the HErrVAl()
            // value means neither was found, which skips the depth check.
            psm_knl.psm_Kernel.piket BLK_RED = trb.BLK_RED_ZEM.GetBase();
            double ERR = psm_knl.psm_function_system.HErrVAl(), Hreb = ERR;

            if (BLK_RED != null)
            {
                if (BLK_RED.H1 != null) Hreb = BLK_RED.H1.H;
                if (BLK_RED.H2 != null) Hreb = BLK_RED.H2.H;
            }

            if (Hreb != ERR)
            {
                // Depth of the end plus sw/1000. When it does not exceed ControlGlubina, the end
                // is lowered by the shortfall and optimaH follows, so S is unchanged. Example:
                // Hreb 101, h1 99.8 and sw 250 give DF 1.45; with ControlGlubina 1.6, h1 becomes
                // 99.65 and optimaH moves down by 0.15.
                double DF = Hreb - h1.H + trb.sw / 1000.0;
                if (DF <= ControlGlubina)
                {
                    double df = ControlGlubina - DF;
                    h1.H = h1.H - df;
                    optimaH = h1.H + S;
                    h.H = optimaH;

                }
            }
            
                
            toR = new piket(0, 0, h, h1, null, null, "", false);
            // Without crossings, the depth-checked heights are returned as they stand.
            if (pers == null) return toR;
           if (pers.Length == 0) return toR;

            // Unlike ControlTruba, this axis is lifted by trb.sw rather than the project diameter,
            // and starts from the corrected heights h and h1.
            rtd = new piket(trb.AXE.x, 0f, new descrH(h.H + trb.sw / 1000.0, "не определен"), null, null, null, "", false);
            rtd.Add(new piket(trb.AXE.GetBase().x, 0f, new descrH(h1.H + trb.sw / 1000.0, "не определен"), null, null, null, "", false));


            double SW1 = trb.GetProjectDia(false) / 1000.0;
            if (trb.IsFDia())
            {
                double DD;
                double DDR;
                DD = SW1 / 2.0;
                SW1 = trb.prFut.GetDF() / 1000.0;
                DDR = SW1 / 2.0;
                rtd.H1.H = rtd.H1.H - (DD - DDR) + trb.prFut.LY / 1000.0;
                rtd.GetBase().H1.H = rtd.GetBase().H1.H - (DD - DDR) + trb.prFut.RY / 1000.0;
            }

            if (trb.IsHOboyma())
            {
                double DD;
                double DDR;
                DD = SW1 / 2.0;
                SW1 = trb.prOboyma.ObSize().y;
                DDR = SW1 / 2.0;
                rtd.H1.H = rtd.H1.H - (DD - DDR) + trb.prOboyma.LY / 1000.0;
                rtd.GetBase().H1.H = rtd.GetBase().H1.H - (DD - DDR) + trb.prOboyma.RY / 1000.0;
            }

            List<psm_knl.psm_Kernel.piket> plist = new List<psm_knl.psm_Kernel.piket>();
            foreach (var V in pers) plist.Add(rtd.pGetCurrentH(V.x,false));

            // Lowers both ends together by dh, which grows by 0.0025 per pass (0, 0.0025, 0.005,
            // ...) until no crossing overlaps; the loop exits only through the return.
            double steP = 0.0025;
            double dh = 0;
              
              while(true)
            {
               bool isBreak = false;
              for(int i = 0; i < plist.Count; i++)
              {
                   double hA = pers[i].H1.H, hB = pers[i].H2.H;
                   double hb = plist[i].H1.H - dh;
                        double hb0 = hb - SW1;
                        psm_knl.psm_Kernel.piket ab = new piket(0, 0, new descrH(hb0, "не определен"), new descrH(hb, "не определен"), null, null, "", false);
                        psm_knl.psm_Kernel.piket ab1 = new piket(0, 0, new descrH(hA, "не определен"), new descrH(hB, "не определен"), null, null, "", false);
                        if (inInterval(ab, ab1))
                        {
                            isBreak = true;
                            break;
                        }
              }
               
                // Both heights drop by the accumulated dh in the result, but optimaH itself keeps
                // no share of dh.
                if (isBreak==false) return new piket(0, 0,new descrH(optimaH-dh,"не определен"), new descrH(optimaH - dh-S, "не определен"), null, null, "", false);
                
                  dh = dh + steP;  
            } 
        }

        /// <summary>
        /// Same steps as Execute with the slope reversed, so the lower height h1 sits at AXE.x and
        /// h at the base x. The ground height comes from BLK_RED_ZEM itself rather than its base,
        /// and the depth correction fires only when DF is strictly below ControlGlubina.
        /// </summary>
        public psm_knl.psm_Kernel.piket ExecuteInvert(psm_knl.psm_Kernel.piket[] pers,
            int modeUkl, double FirstUkl, bool asFirst, double ControlGlubina, PraviloUklonov pu)
        {


            double drb = trb.AXE.GetBase().x - trb.AXE.x;
            descrH h = new descrH(optimaH, "не определен");

            double ukl = (modeUkl == 2 ? minUkl() : OptimaUkl());

            if (modeUkl == 3)
                if (pu != null)
                    pu.SelectUklon(trb.GetProjectDia(false), ref ukl);
            if (asFirst)
                ukl = FirstUkl;

            double S = drb * ukl;
            descrH h1 = new descrH(optimaH - S, "не определен");

            


           psm_knl.psm_Kernel.piket BLK_RED = trb.BLK_RED_ZEM;
            double ERR = psm_knl.psm_function_system.HErrVAl(), Hreb = ERR;

            if (BLK_RED != null)
            {
                if (BLK_RED.H1 != null) Hreb = BLK_RED.H1.H;
                if (BLK_RED.H2 != null) Hreb = BLK_RED.H2.H;
            }

            if (Hreb != ERR)
            {
                double DF = Hreb - h1.H + trb.sw / 1000.0;
                if (DF < ControlGlubina)
                {
                    double df = ControlGlubina - DF;
                    h1.H = h1.H - df;
                    optimaH = h1.H + S;
                    h.H = optimaH;

                }
            }

            // H1 holds the lower start height and H2 the higher end height, the reverse of
            // Execute.
            psm_knl.psm_Kernel.piket toR = new piket(0, 0, h1, h, null, null, "", false);
            if (pers == null) return toR;
            if (pers.Length == 0) return toR;

            psm_knl.psm_Kernel.piket rtd = new piket(trb.AXE.x, 0f, new descrH(h1.H+ trb.sw / 1000.0, "не определен"), null, null, null, "", false);
            rtd.Add(new piket(trb.AXE.GetBase().x, 0f, new descrH(h.H+ trb.sw / 1000.0, "не определен"), null, null, null, "", false));


            double SW1 = trb.GetProjectDia(false) / 1000.0;
            if (trb.IsFDia())
            {
                double DD;
                double DDR;
                DD = SW1 / 2.0;
                SW1 = trb.prFut.GetDF() / 1000.0;
                DDR = SW1 / 2.0;
                rtd.H1.H = rtd.H1.H - (DD - DDR) + trb.prFut.LY / 1000.0;
                rtd.GetBase().H1.H = rtd.GetBase().H1.H - (DD - DDR) + trb.prFut.RY / 1000.0;
            }

            if (trb.IsHOboyma())
            {
                double DD;
                double DDR;
                DD = SW1 / 2.0;
                SW1 = trb.prOboyma.ObSize().y;
                DDR = SW1 / 2.0;
                rtd.H1.H = rtd.H1.H - (DD - DDR) + trb.prOboyma.LY / 1000.0;
                rtd.GetBase().H1.H = rtd.GetBase().H1.H - (DD - DDR) + trb.prOboyma.RY / 1000.0;
            }

            List<psm_knl.psm_Kernel.piket> plist = new List<psm_knl.psm_Kernel.piket>();
            foreach (var V in pers) plist.Add(rtd.pGetCurrentH(V.x,false));

            double steP = 0.0025;
            double dh = 0;

            while (true)
            {
                bool isBreak = false;
                for (int i = 0; i < plist.Count; i++)
                {
                    double hA = pers[i].H1.H, hB = pers[i].H2.H;
                    double hb = plist[i].H1.H - dh;
                    double hb0 = hb - SW1;
                    psm_knl.psm_Kernel.piket ab = new piket(0, 0, new descrH(hb0, "не определен"), new descrH(hb, "не определен"), null, null, "", false);
                    psm_knl.psm_Kernel.piket ab1 = new piket(0, 0, new descrH(hA, "не определен"), new descrH(hB, "не определен"), null, null, "", false);
                    if (inInterval(ab, ab1))
                    {
                        isBreak = true;
                        break;
                    }
                }

                // Start is optimaH - dh - S and end is optimaH - dh, matching the reversed rtd
                // line.
                if (isBreak == false) return new piket(0, 0, new descrH(optimaH - dh -S, "не определен"), new descrH(optimaH - dh, "не определен"), null, null, "", false);

                dh = dh + steP;
            }
        }
    }
    #endregion анскриптов Самотека
}
