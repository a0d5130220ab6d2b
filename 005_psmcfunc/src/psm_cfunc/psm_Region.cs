using System.Collections.Generic;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;

namespace psm_cfunc
{
    /// <summary>
    /// One grid cell of the point search (psm_Regions.rSize wide): the points and height labels
    /// that fall in it, existing and planned (Red) kept apart.
    /// </summary>
    public class psm_Region
    {
        public index2d pos;
        public List<psm_Kernel.piket> objsTxt = new List<psm_Kernel.piket>();
        public List<psm_Kernel.piket> objsTxtRed = new List<psm_Kernel.piket>();
        public List<psm_Kernel.piket> objsPikFnd = new List<psm_Kernel.piket>();
        public List<psm_Kernel.piket> objsPikFndRed = new List<psm_Kernel.piket>();
        public List<psm_Kernel.piket> objsPikAll = new List<psm_Kernel.piket>();
        public List<psm_Kernel.piket> objsPikAllRed = new List<psm_Kernel.piket>();
        public psm_Region(index2d p)
        {
            pos = p;
        }
    }

    /// <summary>
    /// Block of psm_Regions.сSize x сSize cells with the cells it holds; vts keeps the triangle
    /// vertices last searched in this block.
    /// </summary>
    public class psm_Claster
    {
        public index2d pos;
        public List<psm_Region> rects = new List<psm_Region>();
        public psm_Kernel.piket[] vts = new psm_Kernel.piket[3];
        public psm_Claster(index2d p)
        {
            pos = p;
        }
    }
}
