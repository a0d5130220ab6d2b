using System;
using System.Collections.Generic;
using obmevel.psm_knl.psm_Kernel;
using midavan;

namespace melrevio
{
    /// <summary>
    /// Text format of a table cell: colour index, vertical text and text height.
    /// </summary>
    [Serializable]
    public class Formating
    {
        public short color = 7;
        public bool isVertical;
        public double htxt = 2.5;
        public Formating() { }
        public Formating(short _color, bool _isVertical, double _htxt)
        {
            color = _color;
            isVertical = _isVertical;
            htxt = _htxt;
        }
    }

    /// <summary>
    /// Data field of a table column: which value of a well it shows (Name), how it is rounded
    /// (Rnd) and what is shown when there is no value (defval). Names are the keys below; a
    /// column of a part mark (MARKA) counts the parts of that mark in the well, a connection
    /// column (CONN) shows connection Index of the well.
    /// </summary>
    [Serializable]
    public class FieldData
    {
        public const string COL_NUMBER = "Col_Number";
        public const string C_VERH = "cVerh";
        public const string C_DNO = "cDno";
        public const string GLUBINA = "Glubina";
        public const string C_DIA = "cDia";
        public const string TYPE_COL = "typeCol_";
        public const string CONN = "CONN";
        public const string MARKA = "MARKA";

        public string Name;
        public int Rnd = 2;
        public string defval = "-";
        /// <summary>
        /// Part mark counted by a MARKA column.
        /// </summary>
        public string Marka = "";
        /// <summary>
        /// Connection number (from 0) shown by a CONN column.
        /// </summary>
        public int Index;
        [NonSerialized, System.Xml.Serialization.XmlIgnore]
        public TabHeader Header;

        public FieldData() { }
        public FieldData(string _name, int _rnd = 2, string _defval = "-")
        {
            Name = _name;
            Rnd = _rnd;
            defval = _defval;
        }
        public void SetHeader(TabHeader h)
        {
            Header = h;
        }
        /// <summary>
        /// The value of this field for one well; null when the well has none, which the cell
        /// shows as defval.
        /// </summary>
        public object getData_Info(DataColdec col)
        {
            if (col == null) return null;
            try
            {
                switch (Name)
                {
                    case COL_NUMBER: return col.Col_Number;
                    case C_VERH: return col.cVerh;
                    case C_DNO: return col.cDno;
                    case GLUBINA: return col.cVerh - col.cDno;
                    case C_DIA: return col.cDia;
                    case TYPE_COL: return col.typeCol_;
                    case MARKA:
                        if (col.Materials == null) return null;
                        return col.Materials.FindAll(x => x.Marka == Marka).Count;
                    case CONN:
                        List<InfoConn> info = new List<InfoConn>();
                        psm_connector_nodes.GetDiaConnAll(col, ref info, 3);
                        if (Index >= info.Count) return null;
                        return "d" + info[Index].dia.ToString() + " " + info[Index].Preset(info[Index].otm, Rnd);
                }
            }
            catch { }
            return null;
        }
    }
}
