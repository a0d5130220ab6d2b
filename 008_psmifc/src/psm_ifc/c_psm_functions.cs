using obmevel.psm_knl.psm_Kernel;

namespace psm_cfunc
{
    public static class c_psm_functions
    {
        /// <summary>
        /// Plan point p moved square to the segment (segment to segment.base) by d; a positive d
        /// goes to the right of the segment's direction. A segment of no length leaves p where it is.
        /// </summary>
        public static piket offsetXY(piket p, piket segment, double d)
        {
            piket e = segment.GetBase();
            double dx = e.x - segment.x;
            double dy = e.y - segment.y;
            double len = System.Math.Sqrt(dx * dx + dy * dy);
            if (len == 0) return new piket(p.x, p.y);
            return new piket(p.x + dy / len * d, p.y - dx / len * d);
        }
    }
}
