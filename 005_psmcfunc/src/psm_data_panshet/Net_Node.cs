using System.Collections.Generic;
using psm_cfunc;

namespace psm_data_panshet
{
    #region  class
    /// <summary>
    /// One connection of an existing network node read from the tablet data: sec.x holds the
    /// diameter, h1 the connection level.
    /// </summary>
    public class Net_Line
    {
        public string gid;
        public point2d sec;
        public string dir;
        public p_descrH h1;
        public p_descrH h2;
        public Net_Line(string _gid, point2d _sec, string _dir, p_descrH _h1, p_descrH _h2)
        {
            gid = _gid;
            sec = _sec;
            dir = _dir;
            h1 = _h1;
            h2 = _h2;
        }
    }

    /// <summary>
    /// Existing network node (well) with its bottom and cover levels and its connections in the
    /// order they were read, so connts[num - 1] is connection number num.
    /// </summary>
    public class Net_Node
    {
        public string number;
        public point2d pos;
        public string name;
        public p_descrH hDno;
        public p_descrH hKK;
        public string comment;
        public List<Net_Line> connts;
        public Net_Node(string _number, point2d _pos, string _name, p_descrH _hDno, p_descrH _hKK, string _comment)
        {
            number = _number;
            pos = _pos;
            name = _name;
            hDno = _hDno;
            hKK = _hKK;
            comment = _comment;
            connts = new List<Net_Line>();
        }
        public void cAdd(Net_Line l)
        {
            connts.Add(l);
        }
    }
    #endregion class
}
