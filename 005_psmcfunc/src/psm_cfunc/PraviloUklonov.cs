using System.Collections.Generic;

namespace psm_cfunc
{
    /// <summary>
    /// Slope rule of gravity pipes: the slope set for each project diameter (mm). A diameter with
    /// no rule leaves the slope as it is.
    /// </summary>
    public class PraviloUklonov
    {
        public Dictionary<int, double> Uklons = new Dictionary<int, double>();
        public void SelectUklon(int dia, ref double ukl)
        {
            double u;
            if (Uklons.TryGetValue(dia, out u)) ukl = u;
        }
    }
}
