using System.Collections.Generic;

namespace psm_cfunc
{
    /// <summary>
    /// Узел сети: точка, где сходятся входящие потоки и откуда уходит один исходящий.
    /// input holds the indexes of the incoming flows in this node's own list, so its items run
    /// 0, 1, 2 ... and serve both as positions and as arguments of Get_Input. output is 0 when
    /// the node has an outgoing flow and -1 when it is an outfall.
    /// </summary>
    public class Node
    {
        public point2d pos { get; set; }
        /// <summary>
        /// Planned and existing ground levels; the error value marks a level not found.
        /// </summary>
        public double PrZem = obmevel.psm_knl.psm_function_system.HErrVAl();
        public double ExZem = obmevel.psm_knl.psm_function_system.HErrVAl();
        public List<int> input { get; set; }
        public int output { get; set; }

        List<Potok> inPots = new List<Potok>();
        Potok outPot;

        public Node(point2d p)
        {
            pos = p;
            input = new List<int>();
            output = -1;
        }
        public Potok Get_Input(int index)
        {
            return inPots[index];
        }
        /// <summary>
        /// Null for an outfall node.
        /// </summary>
        public Potok Get_Output()
        {
            return outPot;
        }
        public void AddInput(Potok p)
        {
            if (inPots.Contains(p)) return;
            input.Add(inPots.Count);
            inPots.Add(p);
        }
        /// <summary>
        /// A node has one outgoing flow; a second one replaces the first.
        /// </summary>
        public void SetOutput(Potok p)
        {
            outPot = p;
            output = 0;
        }
    }
}
