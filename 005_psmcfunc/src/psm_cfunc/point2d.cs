using obmevel.psm_knl.psm_Kernel;

namespace psm_cfunc
{
    /// <summary>
    /// Plan point of the network schemes (nodes and flow ends); also used by psm_sch. Two points
    /// are equal only when x and y match exactly, as piket.PntEqual2D does without tolerance.
    /// </summary>
    public class point2d : psm_point2d
    {
        public point2d(double _x, double _y) : base(_x, _y)
        {
        }
        /// <summary>
        /// Takes the plan position of a piket; its heights and base are not kept.
        /// </summary>
        public point2d(piket p) : base(p.x, p.y)
        {
        }
        public bool isEqual(point2d p)
        {
            if (p == null) return false;
            return x == p.x && y == p.y;
        }
    }
}
