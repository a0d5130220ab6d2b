/*
 * Sizes one sewer pipe section between two nodes. It starts from the largest upstream pipe, or
 * from the first catalog pipe for a head section, and sets the start invert. It then steps the
 * slope and inverts until the flow through the partly filled pipe exceeds the peak design flow,
 * moving up the SDR17 catalog when needed. GydroCalc drives this and writes the diameter, wall and
 * both inverts back to the Communic axis. Upstream sections must be calculated first, because the
 * start diameter, start invert, minimum velocity and design flow are all read from n1.Input.
 */
using psm_cfunc;
using obmevel.psm_knl;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Autodesk.AutoCAD.Geometry;
using obmevel.psm_knl.psm_Kernel;
using Autodesk.AutoCAD.DatabaseServices;

namespace psm_sch
{

    public class Potok
    {

        [Browsable(true), DisplayName("Номер эелемента"), Description("Номер эелемента в чертеже плана")]
        public string PrimitiveID { get; set; }

        string _mater;
        [Browsable(true), DisplayName("Материал трубы"), TypeConverter(typeof(VisualTypeConverter))]
        public string Material
        {
            get { return _mater; }
            set { _mater = value; }
        }

        double _Hstrok;
        [Browsable(true), DisplayName("Отметка лотка стока, м")]
        public double hStok
        {
            get { return _Hstrok; }
            set { _Hstrok = value; }
        }

        [Browsable(true), DisplayName("Уклон")]
        public double iShow
        {
            get
            {

                // The slope is the absolute invert difference over the axis length, so it is
                // positive whichever end is lower; a zero-length axis yields infinity or NaN.
                return Math.Round(Math.Abs((Otm2 - Otm1) / Mytrb.AXE.Len()), 5);
            }
        }

        [Browsable(true), DisplayName("Скорость мин., м/с")]
        public double VminShow
        {
            get
            {

                return Math.Round(Vmin, 5);
            }
        }

        /// <summary>
        /// Minimum permissible velocity from the last sizing pass, already raised to the upstream
        /// minimum.
        /// </summary>
        public double Vmin;

        [Browsable(true), DisplayName("Наполнение макс.")]
        public double maxHShow
        {
            get
            {
                return maxH;
            }
        }

        /// <summary>
        /// Filling ratio (depth over inner diameter) used by CalcV; sizing starts it at 0.6 and
        /// then takes it from kan_params.
        /// </summary>
        public double maxH;

        [Browsable(true), DisplayName("Скорость расч., м/с")]
        public double vshow
        {
            get
            {

                return Math.Round(v, 5);
            }
        }

        public double v;

        /// <summary>
        /// Capacity in l/s: velocity times wetted area in m² times 1000.
        /// </summary>
        public double q;




        /// <summary>
        /// Start and end invert elevations in metres; Otm1 sits at node n1 and Otm2 at n2.
        /// </summary>
        public double Otm1, Otm2;

        [Browsable(true), DisplayName("Отм. 1 (начало), м")]
        public double otm1show
        {
            get
            {

                return Math.Round(Otm1, 3);
            }
        }

        [Browsable(true), DisplayName("Отм. 2 (конец), м")]
        public double otm2show
        {
            get
            {

                return Math.Round(Otm2, 3);
            }
        }

        [Browsable(true), DisplayName("Расх. расчетный, л/с")]
        public double qshow
        {
            get
            {

                return Math.Round(q, 5);
            }
        }


        [Browsable(true), DisplayName("Коэф. трения материала")]
        public double ktshow
        {
            get
            {
                // This value is for display only; sizing passes its own fixed roughness of 0.014
                // to CalcV.
                if (_mater == eMater.Сталь.ToString()) return 0.1;
                if (_mater == eMater.Чугун.ToString()) return 0.2;
                if (_mater == eMater.Стеклопластик.ToString()) return 0.0004;
                return 0.014;
            }
        }
        [Browsable(true), DisplayName("Наруж. диаметр х толщ. стенки , мм")]
        public string DiamShow 
        {
            get
            {
                return SelectPipe.DiamOuter.ToString()+"х"+ SelectPipe.s.ToString ();
            }
        }

        public double minI(double k = 1)
        {
            // With DiamInner in millimetres and k = 1, the slope is 1/D, e.g. 200 mm gives 0.005;
            // sizing uses this as its starting slope.
            return k / SelectPipe.DiamInner;
        }



        public PipeGeometry  SelectPipe;
        public int SelectIndex;

        public bool NextPipe()
        {
            // The pre-increment moves the index even when the lookup fails. Any exception, such as
            // running past the last entry, ends the search with false.
            try
            {
                SelectPipe= psmCatalog.SDR17[++SelectIndex];
                Mytrb.Dia_project = (int)SelectPipe.DiamOuter;
                return true;
            }
            catch
            { return false; }
        }

        /// <summary>
        /// подборка для канализации
        /// </summary>
        /// <param name="zem2"></param>
        public void psm_kanaliz_podborka(double zem2, double VUchastokmin)

        {
            // The diameter must be chosen before SetStartPiket, which reads the inner diameter for
            // sections that are not head sections.
            Set_Start_Diam();
            SetStartPiket();
            // Design flow is the sum of the upstream sections' flows, so they must already be
            // calculated; a head section keeps its own flow.
            if (n1.Input.Count != 0)
                QSource = getQzad();

            maxH = 0.6;

            // Peak flow is the average flow times the peaking factor, e.g. the default 3 l/s gives
            // 3 × 6.0 = 18 l/s.
            double Qmax = QSource  * Select_knp(QSource);

            double len = Mytrb.AXE.Len();

            double _kt = 0.014;

            double i=minI(1);

            // Keeps the initial start invert so the loop can measure how far the start has moved.
            double _otm1 = Otm1;
            double _Omega = 0;


            Otm2 = Otm1 - i * len;
            // Cover depth at the end: ground minus invert minus (outer diameter minus one wall) in
            // metres.
            double hRaznost = zem2 - Otm2 -(SelectPipe.DiamOuter-SelectPipe.s)/1000;
            if (hRaznost < 1.1)
            {
                // Drops the end invert until the cover is exactly 1.1 m, then recomputes the
                // slope. For example, ground 100.0, outer 225 mm and wall 12.3 mm give 100 − 1.1 −
                // 0.225 + 0.0123 = 98.6873.
                Otm2 = zem2 -1.1 - SelectPipe.DiamOuter/1000+SelectPipe.s/1000 ;
                i = Math.Abs(Otm2 - Otm1) / len;
            }



            while (true)
            {

                v = CalcV(maxH, i, _kt, ref _Omega);


                // kan_params derives the filling ratio and the minimum velocity from this velocity
                // and the inner diameter.
                maxH = kan_params.Select_maxHD_HB_V(v, SelectPipe.DiamInner);

                Vmin = kan_params.Select_minV_By_HD(maxH, SelectPipe.DiamInner);



                Vmin =Math.Max (VUchastokmin, Vmin);

                if (v <= Vmin)
                {
                    // Too slow: steepen in 0.0005 steps, lowering only the end invert, until v
                    // reaches Vmin.
                    while (v < Vmin)
                    {
                        i += 0.0005;
                        Otm2 = Otm1 - i * len;
                        v = CalcV(maxH, i, _kt, ref _Omega);


                    }

                }
                else
                {
                    // Too fast: flatten in 0.0005 steps while v stays above Vmin, keeping the end
                    // invert fixed and lowering the start.
                    while (v > Vmin)
                    {
                        i -= 0.0005;
                        Otm1 = Otm2 + i * len;


                        // Once the start has dropped more than 0.5 m plus one inner diameter below
                        // its initial level, the target becomes 0.9 m/s, which changes when this
                        // loop stops.
                        if (_otm1 - Otm1 - SelectPipe.DiamInner/1000 > 0.5)
                        {
                            Vmin = 0.9;
                            //error h1 больше 0.5 отметка
                        }


                        v = CalcV(maxH, i, _kt, ref _Omega);





                    }

                    // One step back, so the final slope is the last one tried before v fell to
                    // Vmin or below.
                    i += 0.0005;
                    Otm1 = Otm2 + i * len;

                    v = CalcV(maxH, i, _kt, ref _Omega);
                }

                // m³/s to l/s; e.g. 1 m/s over 0.012 m² gives 12 l/s.
                q = v * _Omega * 1000;



                if (q > Qmax)
                {
                    break;
                }
                else
                {

                    double vm = SelectPipe.DiamInner;
                    if (NextPipe())
                    {
                        double hz = SelectPipe.DiamInner-vm;
                        hz = hz / 1000;

                        // Both inverts drop by the growth in inner diameter, which leaves the
                        // crown levels unchanged; e.g. going from 200 to 220 mm lowers them by
                        // 0.02 m.
                        Otm1 -= hz;
                        Otm2 -= hz;
                        i = minI(1);

                    }
                    else
                    {
                        // No larger pipe is left, so the last pipe is steepened until its capacity
                        // reaches the peak flow.
                        while (q < Qmax)
                        {
                            i += 0.0005;
                            Otm2 = Otm1 - i * len;


                            v = CalcV(maxH, i, _kt, ref _Omega);

                            q = v * _Omega * 1000;
                        }

                        break;

                    }

                }

            }

        }


        [Browsable(true), DisplayName("Коэф. неравномерности")]
        public double Kf
        {
            get
            {
                return Math.Round(Select_knp(QSource), 3);
            }
        }


        /// <summary>
        /// Piecewise-linear peaking factor by average flow in l/s: 6.0 below 5, then falling bands,
        /// and 1.52 from 5000 up. For example, Q = 30 gives 2.9 − 10 × 0.02 = 2.7, and Q = 150
        /// gives 2.0 − 50 × 0.00075 = 1.9625.
        /// </summary>
        public double Select_knp(double Q)
        {
            if (Q < 5.0)
                return 6.0;
            else
            {
                if (Q >= 5.0 && Q < 10.0)
                    return 4.6 - (Q - 5.0) * 0.22;

                else
                {
                    if (Q >= 10.0 && Q < 20.0)
                        return 3.5 - (Q - 10.0) * 0.06;

                    else
                    {
                        if (Q >= 20.0 && Q < 50.0)
                            return 2.9 - (Q - 20.0) * 0.02;

                        else
                        {
                            if (Q >= 50.0 && Q < 100.0)
                                return 2.3 - (Q - 50.0) * 0.006;

                            else
                            {
                                if (Q >= 100.0 && Q < 300.0)
                                    return 2.0 - (Q - 100.0) * 0.00075;

                                else
                                {
                                    if (Q >= 300.0 && Q < 500.0)
                                        return 1.85 - (Q - 300.0) * 0.0002;

                                    else
                                    {
                                        if (Q >= 500.0 && Q < 1000.0)
                                            return 1.81 - (Q - 500.0) * 0.00012;

                                        else
                                        {
                                            if (Q >= 1000.0 && Q < 5000.0)
                                                return 1.75 - (Q - 1000.0) * 0.0000575;
                                            else
                                                return 1.52;
                                        }
                                    }
                                }
                            }
                        }
                    }


                }


            }


        }


        /// <summary>
        /// h is the filling ratio, and r holds the full inner diameter in metres, so π·r²/4 is the
        /// pipe area and each formula below is written for a diameter.
        /// </summary>
        public double CalcV(double h, double i, double kt, ref double Omega)
        {
            // возвращает скорость и Omega (площадь поперечного сечения трубопровода + часть трубопровода до выбираемого уровня воды)
            double r = SelectPipe.DiamInner / 1000;

            // |1 − 2h| is the cosine of the half-angle beta cut off by the water surface, so the
            // same beta serves both below and above half full.
            double a = 1 - 2 * h;

            double beta;

            if (a < 0) a = -a;

            beta = Math.Acos(a);

            double sin_beta = Math.Sin(beta);

            double S1 = r / 2 * sin_beta;
            double zat = 2 * beta;
            double beta_grad = zat * 180 / Math.PI;
            // Sector area for the angle 2·beta, minus the triangle under the chord (omega), gives
            // the segment below the chord.
            double omega_all = Math.PI * r * r / 4 * beta_grad / 360;
            double omega = S1 * r * a / 2;

            double L = Math.PI * r / 2;


            // Wetted perimeter: the arc d·beta below half full, the full circumference minus that
            // arc above it, and half the circumference at exactly half.
            if (h > 0.5) L = Math.PI * r * (1 - beta / Math.PI);
            if (h < 0.5) L = Math.PI * r * (beta / Math.PI);

            Omega = omega_all - omega;

            // Above half full the area is the circle minus the dry segment. At exactly half it is
            // half the circle, e.g. d = 0.2 m gives 0.0157 m² and a hydraulic radius of 0.05 m.
            if (h > 0.5) Omega = (Math.PI * r * r / 4) - (omega_all - omega);
            if (h == 0.5) Omega = Math.PI * r * r / 8;

            double R = Omega / L;
            // Exponent y of the Pavlovsky formula for the Chezy coefficient C = R^y / n, with kt
            // as the roughness n.
            double PowToR = 2.5 * Math.Sqrt(kt) - 0.13 - 0.75 * Math.Sqrt(R) * (Math.Sqrt(kt) - 0.1);

            double Sqrt_i = 1 / kt * Math.Pow(R, PowToR);
            // Chezy velocity C·sqrt(R·i); the wetted area goes back to the caller through Omega
            // for the flow calculation.
            return Sqrt_i * Math.Sqrt(R * i);

        }

        public double getMinV()
        {
            // Head sections use 0.9 m/s; others take the highest velocity among upstream sections
            // as the lower bound for this section's minimum velocity.
            if (n1.Input.Count == 0) return 0.9;
            else
            {
                double res = n1.Input[0].v;
                foreach (Potok x in n1.Input) res = Math.Max(res, x.v);
                return res;
            }
        }

        public double getQzad()
        {
            double res = 0;
            // Sums average, not peak, flows of the upstream sections.
            foreach (Potok x in n1.Input) res += x.QSource;
            return res;
        }


        public void GydroCalc()
        {
            double minV = getMinV();
            // Ground level at the end node limits the end invert through the cover check.
            psm_kanaliz_podborka(n2.ActualZem(), minV);
            Mytrb.Dia_project = (int)SelectPipe.DiamOuter;
            Mytrb.sw = SelectPipe.s;

            // The computed inverts are written back to the drawing axis ends.
            Mytrb.AXE.H1 = new descrH(Otm1, "лот.");
            Mytrb.AXE.GetBase().H1 = new descrH(Otm2, "лот");
        }

        double _Qs = 0;


        [Bindable(true), DisplayName("01.Расход, л/с")]
        [Description("Средний секунднй расход, л/с")]
        public double QSource
        {
            // An unset or zero flow reads as 3 l/s, so QSource never reads as zero.
            get { if (_Qs == 0) return 3; else return _Qs; }
            set
            {
                _Qs = value;
                // Every assignment, including the one made during sizing, is also passed to
                // psm_console.acadnet_Potok_Xdata_Write.
                psm_console.acadnet_Potok_Xdata_Write(this,value);
            }
        }


        [Browsable(false)]
        public Communic Mytrb { get; set; }
        [Browsable(false)]
        public point2d start { get; set; }
        [Browsable(false)]
        public point2d end { get; set; }

        [Browsable(false)]
        public Node n1 { get; set; }
        [Browsable(false)]
        public Node n2 { get; set; }

        [Browsable(false)]
        public bool isCalc { get; set; }

        [Browsable(false)]
        public double Frac { get; set; }




        /// <summary>
        /// Links both end nodes directly; Load instead uses the Communic constructor and sets the
        /// nodes through psm_Shema.addPot.
        /// </summary>
        public Potok(Node _n1, Node _n2)
        {
            n1 = _n1;
            n2 = _n2;
        }


        public void Calc()
        {
            // Adds a green marker polyline to psm_console.ents, marks the section calculated, then
            // sizes it.
            _test_add_color_pl(psm_console.ents);
            isCalc = true;
            GydroCalc();


        }

        public void Set_Start_Diam()
        {


            if (n1.Input.Count == 0)
            {
                SelectPipe = psmCatalog.SDR17[0];
                SelectIndex = 0;
                Mytrb.sw = SelectPipe.s;
                Mytrb.Dia_project = (int)SelectPipe.DiamOuter;

                //start Diameter catalog
            }
            else
            {

                // Inherits the largest outer diameter among the upstream sections; on a tie, the
                // earliest one is kept.
                PipeGeometry mx = n1.Input[0].SelectPipe;
                foreach (Potok x in n1.Input)
                    if (x.SelectPipe.DiamOuter > mx.DiamOuter)
                        mx = x.SelectPipe;


                SelectPipe = mx;
                // If the pipe is not found, Array.IndexOf returns -1, and NextPipe then continues
                // from index 0.
                SelectIndex = Array.IndexOf(psmCatalog.SDR17, mx);
                Mytrb.sw = mx.s;
                Mytrb.Dia_project = (int)mx.DiamOuter;
            }

        }

        /// <summary>
        /// A section flows into n when its end node's position matches n; IsOutput checks the start
        /// node instead.
        /// </summary>
        public bool IsInput(Node n)
        {
            return n2.pos.isEqual(n.pos);
        }
        public bool IsOutput(Node n)
        {
            return n1.pos.isEqual(n.pos);
        }

        public Potok(Communic trb)
        {
            Mytrb = trb;
            PrimitiveID = trb.AXE.ID;

            piket p = null;
            try
            {
                // The plan segment is preferred for the end points; any exception while reading it
                // falls back to the axis.
                p = trb.AXE.PlanSegment;
            }
            catch { }
            if (p != null)
            {
                start = new point2d(p);
                end = new point2d(p.GetBase());
            }
            else
            {
                start = new point2d(trb.AXE);

                end = new point2d(trb.AXE.GetBase());
            }
        }

        public void SetStartPiket()
        {
            // A head section starts 1.8 m below the start node's ground; others start one inner
            // diameter below n1.CalcMinShelyga().
            if (n1.Input.Count == 0)
                Mytrb.AXE.H1 = new descrH(n1.ActualZem() - 1.8, "лот.");
            else
                Mytrb.AXE.H1 = new descrH(n1.CalcMinShelyga() - SelectPipe.DiamInner / 1000, "лот.");

            Otm1 = Mytrb.AXE.H1.H;
        }

        public void _test_add_color_pl(List<Entity> ents)
        {
            Autodesk.AutoCAD.DatabaseServices.Polyline p = new Autodesk.AutoCAD.DatabaseServices.Polyline();
            p.AddVertexAt(0, new Point2d(start.x, start.y), 0, 0, 0);
            p.AddVertexAt(1, new Point2d(end.x, end.y), 0, 0, 0);
            p.LineWeight = LineWeight.LineWeight070;
            p.ColorIndex = 3;

            ents.Add(p);
        }


        public piket Center()
        {
            point2d _start = start;
            point2d _end = end;
            // Min plus half the absolute difference gives the midpoint of each coordinate, e.g. x
            // from 10 to 4 gives 4 + 3 = 7.
            return new piket(Math.Min(_start.x, _end.x) + Math.Abs(_start.x - _end.x) / 2,
                Math.Min(_start.y, _end.y) + Math.Abs(_start.y - _end.y) / 2);
        }

    }

}
