/*
 * Runs a rainwater flow calculation over a tree of Potok streams and sizes their pipes. Head
 * streams are found by walking upstream from max's N2 node, and SelectPotok gathers each head and
 * its downstream chain into pots. EXECUTE_SHEMA then numbers levels backwards from max,
 * accumulates basin areas and runs the per-stream hydraulic check, both starting at level 0, the
 * farthest upstream. pots and max are shared by every stage, so the head search and SelectPotok
 * must run before EXECUTE_SHEMA.
 */
using Autodesk.AutoCAD.DatabaseServices;
using obmevel.psm_knl;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using System.Windows.Forms;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;
using psm_Global = obmevel.psm_knl.psm_Global;

namespace psm_cfunc
{
    public class Shema_VDS
    {
        public double Ht;//высота водобойного колодца
        public static string TRep;
        /// <summary>
        /// VDS_Q reads it to build labels: 2 adds the pipe capacity, values below 5 add velocity
        /// and area, and 5 replaces the label with the full parameter dump.
        /// </summary>
        public int mode;//1- время добе - 300 мин
                        //2- время добе - 900 мин

        public List<Potok> pots;//потоки

        /// <summary>
        /// Filled by GetFreePotok with streams whose Stop() is true; SelectPotok seeds pots from it
        /// and RemotePotok picks among it.
        /// </summary>
        public List<Potok> variants;//варианты головных потоков
        public string Name;
        public Potok max;//самый больший поток
        /// <summary>
        /// Получить список трасс со связи ветвей
        /// </summary>
        /// <returns>Трассы</returns>
        public HashSet<psm_Kernel.Trassa> GetTrasses()
        {
            // The set keeps a trace once even when several streams lie on it; streams without a
            // trace are skipped.
            HashSet<psm_Kernel.Trassa> trs = new HashSet<psm_Kernel.Trassa>();
            foreach (Potok pot in pots)
                if (pot.Mytrb.MyTrassa != null) trs.Add(pot.Mytrb.MyTrassa);
            return trs;
        }
        public Shema_VDS(string n, Potok maxP)
        {
            Name = n;
            max = maxP;
            variants = new List<Potok>();
            pots = new List<Potok>();
        }
        /// <summary>
        /// Получить список узлов
        /// </summary>
        public List<Potok> GetNodes()
        {
            return pots.FindAll(x => x.IsNode());
        }
        /// <summary>
        /// логика выбора потоков
        /// </summary>
        public void SelectPotok()
        {
            // A head is appended without a check, while downstream streams reached through
            // getN2().Get_Output() are added only when no isEqual match is listed yet, so a trunk
            // shared by two heads appears once.
            foreach (Potok v in variants)
            {
                pots.Add(v);
                for (Potok next = v.getN2().Get_Output(); next != null; next = next.getN2().Get_Output())
                {
                    Potok f = pots.Find(x => x.isEqual(next));
                    if (f == null) pots.Add(next);
                }
            }
        }
        /// <summary>
        /// Вычисление суммарных площадей
        /// </summary>
        public void Calc_S(int MAXL)
        {
            // Each stream adds its area to its output, so upstream totals arrive before a
            // downstream stream passes its own on; e.g. for A(0)→B(1)→C(2), A adds into B, then B,
            // now holding A, adds into C.
            int L = 0;
            while (L <= MAXL)
            {
                List<Potok> lst = pots.FindAll(x => x.Level == L);
                foreach (Potok pot in lst) pot.OutPotok_plus_S();
                L++;
            }
        }
        /// <summary>
        /// //Самый удаленый узел
        /// </summary>
        public Potok RemotePotok()
        {
            // Rebuilds variants, then keeps the head with the largest maxLen(); on a tie the first
            // stays, and null comes back when no length exceeds 0 or any step throws.
            try
            {
                GetStartPotoks();
                double maxlen = 0;
                Potok ret = null;
                foreach (Potok var in variants)
                {
                    double l = var.maxLen() ;
                    if (l > maxlen)
                    {
                        maxlen = l;
                        ret = var;
                    }
                }
                return ret;
            }
            catch { return null; }
        }
        /// <summary>
        /// выбор стартовых головных потоков
        /// </summary>
        public void GetStartPotoks()
        {//выбор по всем входящим потокам на узла
            // GetFreePotok only appends, so without clearing, a repeated search would list heads
            // twice.
            variants.Clear();
            GetFreePotok(max.getN2());
        }
        /// <summary>
        /// вычисление свободных головных потоков
        /// </summary>
        public void GetFreePotok(Node StartNode)
        {
            // A stream that reports Stop() becomes a head; any other stream is followed upstream
            // to its N1 node.
            for (int L = 0; L < StartNode.input.Count; L++)
            {
                Potok pot = StartNode.Get_Input(L);
                if (pot.Stop()) variants.Add(pot);
                else GetFreePotok(pot.getN1());
            }
        }
        /// <summary>
        /// Назначить значение потоку
        /// </summary>
        public bool SetDefTime(double def = 5)
        {
            // The time goes onto the head RemotePotok finds farthest; VDS_Q_POTOK starts its time
            // sum from _tStart().
            Potok pot = RemotePotok();
            if (pot != null)
            {
                pot.tStart = def;
                return true;
            }
            else return false;
        }
        /// <summary>
        /// выполнение алгоритма по созадннм узлам
        /// </summary>
        public void EXECUTE_SHEMA(ref string Report)
        {
            try
            {

                int MaxL = 0;
                // SetMaxLevel must come first, since Set_Level_minus only rewrites streams
                // upstream of max; max and unreached streams keep MaxL. Example: max whose two
                // inputs have no inputs gives MaxL 1, max level 1, inputs level 0.
                MaxLevel(max, ref MaxL); SetMaxLevel(MaxL); Set_Level_minus(ref max);
                Calc_S(MaxL);//вычисление суммарных площадей

                if (psm_Global.psm_Vars.psmSettings.ForTets == "Да")
                    foreach (Potok pot in pots) milevo.acad_Func.Add_Text(pot.Center(), pot.Level.ToString(), 3, "0");

                // Runs after Calc_S because the design flow uses the accumulated Bassein_Area.
                Calc_Q(MaxL);
                Report = test_Report();
            }
            catch (System.Exception ex) { MessageBox.Show(ex.Message); }
        }
        /// <summary>
        /// Вычисление потоков
        /// </summary>
        /// <param name="maxL">Максимальный уровень</param>
        public void Calc_Q(int maxL)
        {
            string strRec = "";
            int L = 0;
            while (L <= maxL)
            {
                List<Potok> pots_level = pots.FindAll(x => x.Level == L);
                if (pots_level != null)
                    foreach (Potok pot in pots_level)
                        VDS_Q_POTOK(pot, ref strRec);
                L++;
            }
        }
        /// <summary>
        /// тест -отчет
        /// </summary>
        public string test_Report()
        {

            List<Potok> lst = pots.OrderBy(Potok => Potok.Level).ToList();
            string strAll = "";
            foreach (Potok pot in lst)
            {
                strAll = strAll + "L: " + pot.Level.ToString() + " S = " + System.Math.Round(pot.Mytrb.Bassein_Area, 4).ToString()
                    + " (x=" + System.Math.Round(pot.start.x, 2).ToString() + "y=" + System.Math.Round(pot.start.y, 2).ToString() + ")" + "\n";
            }
            return strAll;
        }
        /// <summary>
        /// Вычисление максимального уровня
        /// </summary>
        public void MaxLevel(Potok p, ref int MaxL)
        {
            // MaxL grows by one for every stream whose N1 node has inputs, summed over the whole
            // recursion rather than per depth, so it is at least the tree depth.
            if (p != null)
                if (p.getN1().input.Count > 0)
                {
                    MaxL = MaxL + 1;
                    foreach (int L in p.getN1().input)
                    {
                        Potok pot = p.getN1().Get_Input(L);
                        MaxLevel(pot, ref MaxL);
                    }
                }
        }
        /// <summary>
        /// установить максимальный уровень
        /// </summary>
        public void SetMaxLevel(int max)
        {
            foreach (Potok pot in pots) pot.Level = max;
        }
        /// <summary>
        /// Установить минус на меньшее значение
        /// </summary>
        public void Set_Level_minus(ref Potok p)
        {
            // Each step upstream lowers the level by one: max at 3 gives its inputs 2 and theirs
            // 1.
            if (p != null)
            {
                for (int L = 0; L < p.getN1().input.Count; L++)
                {
                    Potok pot = p.getN1().Get_Input(L);
                    pot.Level = p.Level - 1;
                    Set_Level_minus(ref pot);
                }
            }
        }
        /// <summary>
        /// Выбрать Уклон
        /// </summary>
        public double SelectUklon(int d)
        {
            // Listed sizes give negative slopes, e.g. 500 gives -0.002; any other size gives
            // +0.001.
            if (d == 315) return -0.003;
            else if (d == 400) return -0.0025;
            else if (d == 500) return -0.002;
            else if (d == 600) return -0.0017;
            else if (d == 630) return -0.0017;
            else if (d == 800) return -0.0013;
            else if (d == 1000) return -0.001;
            else if (d == 1200) return -0.001;
            else return 0.001;
        }
        /// <summary>
        /// Вычисление потока
        /// </summary>
        public void VDS_Q_POTOK(Potok pot, ref string tRec)
        {
            // tq, plusD and Nbas carry across repeated passes until VDS_Q reports done. With P =
            // 1, log10(P) is 0, so A reduces to q20·20^0.71, about 671.
            double tq = pot._tStart(); bool plusD = false; int Nbas = 1;
            double P = 1; double N = 1; double n1 = 0.71; double y = 1.54; double q20 = 80; double my = 150;
            while (!VDS_Q(ref pot, ref tq, ref plusD, ref Nbas, P, N, n1, y, q20, my)) ;

            //Сохранение данных если менялся диаметр
            if (plusD) if (pot.Mytrb.MyTrassa != null) pot.Mytrb.MyTrassa.SaveLocal_Data_Segments(false, false, false);
        }
        /// <summary>
        /// вычисление сборов и диаметров
        /// </summary>
        public bool VDS_Q(ref Potok pot, ref double tq, ref bool plusD, ref int Nbas, double P = 1, double N = 1, double n1 = 0.71, double y = 1.54, double q20 = 80, double my = 150)
        {

            // One pass derives flow area, velocity and travel time from the pipe's slope, inner
            // diameter, x-length and roughness, adds the time to tq and compares design flow Qp
            // with capacity Qn; a too small pipe gets the next diameter and false is returned so
            // the caller repeats.
            bool end = true;
            //Уклон:
            double l = System.Math.Abs(pot.Mytrb.func_Uklon());
            //Диаметр
            double d = pot.Mytrb.innerDia;
            //Длина
            double L = ((psm_Kernel.psm_point2d)pot.Mytrb.AXE.GetBase()).x - ((psm_Kernel.psm_point2d)pot.Mytrb.AXE).x;
            //Вычисление полноты наполнения:
            double cosa = 0;
            // Only N above or below 0.5 sets cosa; at exactly 0.5 it stays 0, a is π/2, and xi and
            // FK keep their half-pipe starting values.
            if (N > 0.5) cosa = 2 * N - 1; if (N < 0.5) cosa = 1 - 2 * N;
            //
            double a = System.Math.Acos(cosa);//в радианах
            double a2 = (a * 180) / System.Math.PI;
            //Высота недонаполненности:
            double hneDon = d / 1000 / 2 * System.Math.Sin(a);
            //(xi) коэффициент
            double xi = System.Math.PI * (d / 1000) / 2;
            //если 0.51<N<1
            if (N > 0.5) xi = System.Math.PI * d / 1000 * (1 - a2 / 180);
            //если 0<N<0.49
            if (N < 0.5) xi = System.Math.PI * d / 1000 * (a2 / 180);
            //Буферные переменные:
            double a_15 = hneDon * d / 1000 * cosa / 2;
            //Площадь сектора:
            double FS = System.Math.PI * System.Math.Pow(d / 1000, 2) / 8 * a2 / 360;
            //Площадь круга:
            double FK = System.Math.PI * System.Math.Pow((d / 1000), 2) / 8;
            //если 0.51<N<1
            if (N > 0.5) FK = System.Math.PI * (System.Math.Pow(d / 1000, 2) / 4) - (FS - a_15);
            //если 0<N<0.49
            if (N < 0.5) FK = FS - a_15;
            //Дифферинцированные гидравлические радиусы
            double Sherhov = pot.Mytrb.Sherhov;
            // With the full filling N = 1 the caller passes, cosa is 1, a and FS are 0, xi is the
            // whole perimeter and FK the whole area, so R = d/4000 m, e.g. 0.125 for d = 500; tp =
            // L/v/60 is then in minutes.
            double R = FK / xi;
            //Дополнительное значение
            double y1 = 2.5 * System.Math.Sqrt(Sherhov) - 0.13 - 0.75 * (System.Math.Sqrt(R) * (System.Math.Sqrt(Sherhov) - 0.1));
            //Коэффициент шерхаватости
            double C = 1 / Sherhov * System.Math.Pow(R, y1);
            //Скорость на участке:
            double v = C * System.Math.Sqrt(R * l);
            //Время протекания участка расчетного водотока:
            double tp = (1 / 60.0) * L / v;
            //Время протекания расчетного водотока от расчетного створа до рассчетно участка:
            tq += tp;
            //вычисление аргументов
            double P1_3 = System.Math.Log10(P) / System.Math.Log10(my);
            //расчет приближенной числовой формулы: I-4.1:
            double A = q20 * System.Math.Pow(20, n1) * System.Math.Pow(1 + P1_3, y);
            //Расчетный расход:
            double Qp = (0.27) * System.Math.Pow(A, 1.2) * System.Math.Round(pot.Mytrb.Bassein_Area, 4) / System.Math.Pow(tq, 1.2 * n1 - 0.1);
            //Пропускная способность
            double Qn = FK * v * 1000;
            //Проверка диаметра


            if (Qp > Qn)
            {
                // The project diameter is read before and after Select_And_SetNextDia so that only
                // a real increase sets plusD and a new slope.
                int d1 = pot.Mytrb.GetProjectDia(false);
                string diaUp = pot.Mytrb.Select_And_SetNextDia();
                //есть выше
                bool grew = d1 < pot.Mytrb.GetProjectDia(false);
                if (grew)
                {
                    plusD = true;
                    double uklon = SelectUklon(pot.Mytrb.GetProjectDia(false));
                    pot.Mytrb.SET_UKLON(uklon, false);
                }

                // Empty means no larger size: the pass ends with Qp still above Qn. Otherwise this
                // pass's tp is taken back out of tq so the repeat adds the time for the new
                // diameter and slope, read again from Mytrb.
                if (diaUp == "") end = true; else end = false;//Есть выше
                //Если есть ближайший - то  перерасчет потока
                if (!end) tq = tq - tp;


            }
            //Установка данных
            pot.tEnd = tq;


            // Subtracting the previous pipe's area lets the row show both the area added on this
            // section and the running total.
            double prevBas = 0;
            psm_Kernel.Communic prevTr = pot.Mytrb.GetPrevTrb(1);
            if (prevTr != null) prevBas = prevTr.Bassein_Area;
            // Report_TB is overwritten on every pass, and Nbas grows after each write, so the kept
            // row shows the number of passes made for this stream.
            pot.Report_TB = pot.Mytrb.GET_VALLEVO_OR_POINT_NAME(false) + "-" + pot.Mytrb.GET_VALLEVO_OR_POINT_NAME(true)
                + "\t" + Nbas.ToString() + "\t" + System.Math.Round(pot.Mytrb.Bassein_Area - prevBas, 3).ToString()
                + "\t" + System.Math.Round(pot.Mytrb.Bassein_Area, 3).ToString() + "\t" + "0,65"
                + "\t" + System.Math.Round(((psm_Kernel.psm_point2d)pot.Mytrb.AXE.GetBase()).x - ((psm_Kernel.psm_point2d)pot.Mytrb.AXE).x, 2).ToString()
                + "\t" + "ПП" + "\t" + d + "\t" + System.Math.Round(l, 4).ToString()
                + "\t" + System.Math.Round(v, 2).ToString() + "\t" + System.Math.Round(tp, 2).ToString()
                + "\t" + System.Math.Round(tq, 2).ToString() + "\t" + System.Math.Round(Sherhov, 2).ToString()
                + "\t" + System.Math.Round(A, 2).ToString() + "\t" + System.Math.Round(Qp, 2).ToString()
                + "\t" + System.Math.Round(Qn, 2).ToString() + "\r\n";
            Nbas += 1;
            string d20 = "i=" + System.Math.Round(l, 4).ToString() + "\nd=" + d + "\nL=" + System.Math.Round(L, 2).ToString()
                + "\nCOSA=" + System.Math.Round(cosa, 4).ToString() + "\nN=" + N + "\nStrg=" + System.Math.Round(a_15, 2).ToString()
                + "\nSsec=" + System.Math.Round(FS, 2).ToString() + "\nw=" + System.Math.Round(FK, 2).ToString() + "\nR=" + System.Math.Round(R, 3).ToString()
                + "\nX=" + System.Math.Round(xi, 4).ToString() + "\ny1=" + System.Math.Round(y1, 4).ToString() + "\nC=" + System.Math.Round(C, 4).ToString()
                + "\nv=" + System.Math.Round(v, 2).ToString() + "\ntp=" + System.Math.Round(tp, 2).ToString() + "\ntq=" + System.Math.Round(tq, 2).ToString()
                + "\nA=" + System.Math.Round(A, 4).ToString() + "\nQp=" + System.Math.Round(Qp, 2).ToString() + "\nQn=" + System.Math.Round(Qn, 2).ToString()
                + "\nS=" + System.Math.Round(pot.Mytrb.Bassein_Area, 3).ToString() + "га" + "\r\n";
            // Decimal points become commas; mode values from 6 up leave only the flow.
            string mk = "Q=" + System.Math.Round(Qp, 2).ToString().Replace(".", ",") + "л/с";
            if (mode == 2) mk = mk + "\nQтр=" + System.Math.Round(Qn, 2).ToString().Replace(".", ",") + "л/с";
            if (mode < 5) mk = mk + "\nv=" + System.Math.Round(v, 2).ToString().Replace(".", ",") + "м/с";
            if (mode < 5) mk = mk + "\nS=" + System.Math.Round(pot.Mytrb.Bassein_Area, 3).ToString().Replace(".", ",") + "га";
            if (mode == 5) mk = d20;
            pot.Report_ML = mk;
            return end;
        }
    }
}
