using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;

namespace psm_cfunc
{
    /// <summary>
    /// Outline of one parcel (or parcel part) read from a cadastral extract.
    /// </summary>
    public class KadastrData
    {
        public string Name;
        public Polyline pl;
        public KadastrData(string _name, Polyline _pl)
        {
            Name = _name;
            pl = _pl;
        }
    }

    /// <summary>
    /// Parcels of the cadastral extract being read.
    /// </summary>
    public static class KadastrShema
    {
        public static List<KadastrData> fragments = new List<KadastrData>();
        public static void init()
        {
            fragments = new List<KadastrData>();
        }
        /// <summary>
        /// The outlines of all parcels read.
        /// </summary>
        public static List<Entity> ents
        {
            get
            {
                List<Entity> res = new List<Entity>();
                foreach (KadastrData d in fragments) res.Add(d.pl);
                return res;
            }
        }
    }
}
