using System.Collections.Generic;
using obmevel.psm_knl.psm_Kernel;

namespace psm_cfunc
{
    /// <summary>
    /// Storm-water calculation data: the routes taken, the network graph built from their pipes
    /// and one runoff scheme per outfall.
    /// </summary>
    public static class ManagerData_VDS
    {
        public static List<Trassa> trss;
        public static List<Shema_VDS> shems;
        public static psm_Shema_Kanaliz net;

        public static void init_data()
        {
            trss = null;
            shems = null;
            net = null;
        }
        /// <summary>
        /// Builds the graph from every pipe of trss, makes a scheme for each outfall node (a node
        /// with inflow and no outflow), starts the flow time at its remotest head section and
        /// runs the scheme. Report gets the reports of all schemes; mode is the label mode of
        /// the schemes.
        /// </summary>
        public static void Сalc(ref string Report, int mode)
        {
            shems = new List<Shema_VDS>();
            net = new psm_Shema_Kanaliz();
            if (trss == null) return;
            foreach (Trassa t in trss)
                foreach (Communic c in t.Trubs)
                {
                    Potok p = new Potok(c);
                    net.addPot(p, new Node(p.start), new Node(p.end));
                }
            int n = 1;
            foreach (Node nd in net.nds)
            {
                if (nd.output != -1 || nd.input.Count == 0) continue;
                // The scheme's main section is the incoming one with the largest inner diameter.
                Potok max = nd.Get_Input(0);
                foreach (int i in nd.input)
                    if (nd.Get_Input(i).Mytrb.innerDia > max.Mytrb.innerDia) max = nd.Get_Input(i);
                string name = "Выпуск " + n.ToString();
                if (max.Mytrb.MyTrassa != null) name += " (" + max.Mytrb.MyTrassa.SolutionName + ")";
                Shema_VDS sh = new Shema_VDS(name, max);
                sh.mode = mode;
                sh.SetDefTime();
                sh.SelectPotok();
                string rep = "";
                sh.EXECUTE_SHEMA(ref rep);
                Report += name + "\n" + rep;
                shems.Add(sh);
                n++;
            }
        }
    }
}
