using System.Collections.Generic;

namespace psm_cfunc
{
    /// <summary>
    /// Graph of a gravity network: the sections (pts) and the nodes (nds) they join. Nodes at
    /// the same plan point are kept once.
    /// </summary>
    public class psm_Shema_Kanaliz
    {
        public List<Potok> pts = new List<Potok>();
        public List<Node> nds = new List<Node>();

        public Node GetNode(Node n)
        {
            Node f = nds.Find(x => x.pos.isEqual(n.pos));
            if (f != null)
            {
                // A node found again keeps the ground levels it has unless they were not found.
                double err = obmevel.psm_knl.psm_function_system.HErrVAl();
                if (f.PrZem == err) f.PrZem = n.PrZem;
                if (f.ExZem == err) f.ExZem = n.ExZem;
                return f;
            }
            nds.Add(n);
            return n;
        }
        /// <summary>
        /// Adds section p running from n1 to n2; p becomes the output of n1 and an input of n2.
        /// </summary>
        public void addPot(Potok p, Node n1, Node n2)
        {
            p.n1 = GetNode(n1);
            p.n2 = GetNode(n2);
            p.n1.SetOutput(p);
            p.n2.AddInput(p);
            pts.Add(p);
        }
    }
}
