using System.Collections.Generic;

namespace psm_cfunc
{
    /// <summary>
    /// Standard element of a pre-insulated (PPU) pipeline, named as in PPU_VARS.STD_PPU_NAME, with
    /// the elements that can follow it in a route.
    /// </summary>
    public class ppu_any
    {
        public string Name;
        public ppu_any(string name)
        {
            Name = name;
        }
        /// <summary>
        /// List 1: what joins this element — any fitting after a pipe, a pipe after a fitting (an
        /// end cap closes the route, so only a pipe is offered to start anew). List 2: every
        /// standard element.
        /// </summary>
        public List<string> SelectConnect(int list)
        {
            List<string> res = new List<string>();
            string pipe = PPU_VARS.STD_PPU_NAME[0];
            if (list == 2 || Name == pipe)
            {
                foreach (string s in PPU_VARS.STD_PPU_NAME)
                    if (list == 2 || s != pipe) res.Add(s);
            }
            else res.Add(pipe);
            return res;
        }
    }
}
