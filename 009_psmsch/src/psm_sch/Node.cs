/*
 * A vertex of the sewer scheme with planned (PrZem) and existing (ExZem) ground levels and its
 * incoming and outgoing flows. Either level may hold psm_console.hErrVal, meaning it is not set,
 * and the text builders choose their label from which levels are set. The text methods read levels
 * and sizes from each flow's Mytrb pipe: incoming pipes through AXE.GetBase().H1, outgoing ones
 * through AXE.H1. The results are strings for labels on the drawing, plus a piket that carries
 * depth values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using psm_cfunc;
using obmevel.psm_knl;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;
namespace psm_sch
{
    /// <summary>
    /// Узел, вершина
    /// </summary>
    public class Node
    {
        public point2d pos { get; set; }
        /// <summary>
        /// Ручной ввод (приходит файлом)Значение ошибки -10
        /// </summary>
        public double ExZem = psm_console.hErrVal;
        public double PrZem = psm_console.hErrVal;
        public List<Potok> Input { get; set; }
        public List<Potok> Output { get; set; }
        public Node(point2d p)
        {
            pos = p;
            Input = new List<Potok>();
            Output = new List<Potok>();
        }
        /// <summary>
        /// Все входящие и исходящие обработанны
        /// </summary>
        /// <returns></returns>
        public bool isCalcInputs()
        {
            // True when no input is still uncalculated, so a node with no inputs counts as done.
            return !(Input.FindAll(x => !x.isCalc).Count != 0);
        }
        public bool isCalcOuts()
        {
            return !(Output.FindAll(x => !x.isCalc).Count != 0);
        }
        /// <summary>
        /// Возвращает минимальное начальное заглубление д.б. ниже
        /// </summary>
        /// <returns></returns>
        public double CalcMinShelyga()
        {
            // With no inputs the result stays double.MaxValue.
            double minH = double.MaxValue;
            foreach (var var in Input)
                minH = Math.Min(var.Mytrb.AXE.GetBase().H1.H + var.Mytrb.innerDia / 1000, minH);
            return minH;
        }
        public double ActualZem()
        {
            // The planned level wins unless it still holds the unset value.
            return PrZem != psm_console.hErrVal ? PrZem : ExZem;
        }
        /// <summary>
        /// Это используется для вывода отметок на схему линий.
        /// </summary>
        /// <param name="n"></param>
        /// <param name="p"></param>
        /// <param name="outPot"></param>
        /// <returns></returns>

        public static string potokGetDH(Node n, Potok p, bool outPot)
        {
            // Outgoing flows use the start level of AXE, incoming ones the base level.
            double H = outPot ? Math.Round(p.Mytrb.AXE.H1.H, 2) : Math.Round(p.Mytrb.AXE.GetBase().H1.H, 2);
            // Commas replace decimal points; e.g. PrZem 152.347 and H 150.1 give 152.35 − 150.1 =
            // "2,25".
            string y = (Math.Round(Math.Round(n.PrZem, 2) - H, 2)).ToString().Replace(".", ",");
            string u = (Math.Round(Math.Round(n.ExZem, 2) - H, 2)).ToString().Replace(".", ",");
            // When both levels are unset, no flag is true and the label stays a bare "H".
            bool f0 = n.PrZem == psm_console.hErrVal && n.ExZem > psm_console.hErrVal;
            bool f1 = n.PrZem > psm_console.hErrVal && n.ExZem == psm_console.hErrVal;
            bool f2 = n.PrZem > psm_console.hErrVal && n.ExZem > psm_console.hErrVal;
            string prefHseq = "H";
            if (f0)
                prefHseq = "Hсущ. " + u;
            if (f1)
                prefHseq = "Hпл. " + y;
            if(f2)
                prefHseq = "Hпл./сущ. " + y + "/" + u; 

                return prefHseq;
        }
        public string dataConnt()
        {
            string uu = "";
            foreach (var var in Input)
            {
                obmevel.psm_knl.psm_Kernel.Communic m = var.Mytrb;
                // One line per pipe: level type, formatted level, diameter, rounded sw, then the
                // depth label from potokGetDH, ended by CRLF.
                uu += m.AXE.GetBase().H1.type + m.AXE.GetBase().H1.FH(true, "#.00") + "; d" +  m.Dia_project.ToString()+ "х" + Math.Round(m.sw, 2).ToString() + ";"+
                    potokGetDH(this,var,false) + "\r\n";
            }
            foreach (var var in Output)
            {
                obmevel.psm_knl.psm_Kernel.Communic m = var.Mytrb;
                uu += m.AXE.H1.type + m.AXE.H1.FH(true, "#.00") + "; d" + m.Dia_project.ToString() + "х" + Math.Round(m.sw, 2).ToString() + ";" +
                   potokGetDH(this, var, true) + "\r\n";
            }
            return uu;
        }
        public string dataQ()
        {
            string uu = "";
            foreach (var var in Output)
                uu += "Qср = " + Math.Round(var.QSource, 3).ToString() + "л/с;\nQмакс = " +
                    Math.Round(var.QSource * var.Select_knp(var.QSource), 3).ToString() + "л/с;\nq = " + Math.Round(var.q, 3).ToString() + "л/с (при макс. наполн." + var.maxH.ToString()+")\n";
            return uu;
        }
        public string dataV_I()
        {
            string uu = "";
            foreach (var var in Output)
                uu += "Vрасч. = " + Math.Round(var.v, 3).ToString() + "м/с;\nVмин. = " + Math.Round(var.Vmin, 3).ToString() + "м/с;\ni = " 
                    + var.iShow.ToString();
            return uu;
        }
        public psm_Kernel.piket nodeGetDH(Node n, out string Report)

        {
            // The branch depends on this node's Output, while levels are read from n. With no
            // outputs, H is the highest base level of n's inputs; otherwise it is the highest
            // start level of n's outputs. If the list read is empty, H stays double.MinValue.
            double H = double.MinValue;
            if (this.Output.Count == 0)
            {
                foreach (var var in n.Input)
                    H = Math.Max(H, var.Mytrb.AXE.GetBase().H1.H);
            }
            else
            {
                foreach (var var in n.Output)
                    H = Math.Max(H, var.Mytrb.AXE.H1.H);
            }
            // The "#.00" format drops a leading zero, so a depth of 0.5 prints as ".50".
            string y =string.Format ("{0:#.00}",(Math.Round(n.PrZem, 2) - Math.Round(H, 2)));
            string u =string.Format ("{0:#.00}",(Math.Round(n.ExZem, 2) - Math.Round(H, 2)));
            bool f0 = n.PrZem == psm_console.hErrVal && n.ExZem == psm_console.hErrVal;
            bool f1 = n.PrZem == psm_console.hErrVal && n.ExZem > psm_console.hErrVal;
            bool f2 = n.PrZem > psm_console.hErrVal && n.ExZem == psm_console.hErrVal;
            bool f3 = n.PrZem > psm_console.hErrVal && n.ExZem > psm_console.hErrVal;
            string prefHseq = "";
            if (f0)
                prefHseq = "H";
            if (f1)
                prefHseq = "Hсущ. " + u;
            if (f2)
                prefHseq = "Hпл. " + y;
            if (f3)
                prefHseq = "Hпл./сущ. " + y + "/" + u;

            Report = prefHseq;
            // The piket has zero coordinates and carries the existing depth first, then the
            // planned one.
            return new psm_Kernel.piket(0, 0,
                new psm_Kernel.descrH(Math.Round(n.ExZem, 2) - Math.Round(H, 2), "не определен"), 
                new psm_Kernel.descrH(Math.Round(n.PrZem, 2) - Math.Round(H, 2), "не определен"), null, null, "", false);
        }
    }
}
