/*
 * Models one node of a hierarchical table header, holding its caption cell, optional child headers
 * and the data cells of the column beneath it. The constructor gives each node a fresh GUID and
 * registers it in the owning TabShapka's cells list, and Add then links children. A node spans one
 * column if it has no children, otherwise the number of leaves below it. Left uses these spans to
 * find the node's starting column, and FillData writes the data into an AutoCAD Table column.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using melrevio;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Colors;
using GL = System.Globalization.CultureInfo;

namespace midavan
{
    [Serializable]
    public class TabHeader
    {
        public bool IsVertical;
        /// <summary>
        /// Only the summed value, the parent reference and the sibling position are excluded from
        /// XML serialization, so ID and parentID are the persisted record of the hierarchy.
        /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        public double Summ;
        public CellData Hdata;//текст заголовка 
        public List<CellData> data;//Список ячеек с данными
        [System.Xml.Serialization.XmlIgnore]
        public TabHeader parent;
        public List<TabHeader> GrpSubLevel;
        [System.Xml.Serialization.XmlIgnore]
        public int LeftIndex;
        public short color;
        public Formating frm;
        public string ID;
        public string parentID;

        public TabHeader() { }
        public bool isCellField() { return Hdata.Field!=null; }
        public string newID() { return Guid.NewGuid().ToString(); }
        public TabHeader(string Name, int orn, TabShapka tabl,string parent_id="-1", FieldData f = null, Formating frmt=null)//Конструктор
        {
            ID = newID(); 
            LeftIndex = 0;
          Hdata = new CellData(f, Name, null);          
            Hdata.frm = frmt;
            // Any nonzero orientation code marks the header as vertical.
            IsVertical = orn!=0;
            parentID = parent_id; 
            Hdata.Field = f;
            frm = frmt == null ? new Formating() : frmt;
            // Registration happens on construction, so every header created lands in the table's
            // cell list even before it is linked to a parent.
            tabl.cells.Add(this);
        }
        /*Вставить информацию о иерархии колонок*/
        public void Add(ref TabHeader t)//Добавить подзаголовок в следующий уровень иерархии
        {
            if (this.GrpSubLevel == null)
                GrpSubLevel = new List<TabHeader>();
            t.parent = this;
            t.parentID = this.ID;
            // The child's position among its siblings, which Left uses to count how many earlier
            // siblings sit to its left.
            t.LeftIndex = GrpSubLevel.Count;
            GrpSubLevel.Add(t);
        }
        /*Внести данные в ячейку*/
        public void AddData(object val, Formating frmd = null)
        {
            try
            {
                if (data == null)
                    data = new List<CellData>();
                // When the header has no field, this throws; the catch shows the message and no
                // cell is added.
                Hdata.Field.SetHeader(this);
                data.Add(new CellData(Hdata.Field, val, frmd));
            }
            catch (Exception e) { System.Windows.Forms.MessageBox.Show(e.Message); }
        }

        /*Заполнить ячейки для заголовка таблицы*/
        public void FillData(Table tab, int StartInd, int column)
        {
            int i = StartInd;
            double cw = 0, ch = 0;
            foreach (CellData c in data)
            {
                Cell cech = null;
                cech=tab.Cells[i, column];
                // Null cells are skipped but still advance the row index; cw accumulates across
                // all cells and becomes the column width.
                if (cech!=(CellRange)null) c.SetFormatData(cech, ref cw, ref ch);
                i++;
            }
            tab.Columns[column].Width=cw;
        }
        /*Левый отступ*/
        public int Left()
        {
            int s = 0; TabHeader cp = this;
            // At each ancestor, the leaf columns of siblings before the current node are added.
            // For example, under a root with children A (two leaves) and B, B.Left() is 2.
            for (TabHeader p = this.parent; p != null; p = p.parent)
            {
                for (int i = 0; i < cp.LeftIndex; i++) s += p.GrpSubLevel[i].MaxColumn();
                cp = p;
            }
            return s;
        }
        /*Счетчик уровня*/
        public int Level()
        {
            int n = 1;
            // A root header is level 1.
            for (TabHeader p = parent; p != null; p = p.parent) n++;
            return n;
        }
        /*Счетчик столбцов*/
        public int MaxColumn()
        {
            // A header without children occupies exactly one column.
            if (GrpSubLevel == null) return 1;
            int r = 0;
            foreach (TabHeader c in GrpSubLevel) c.CountColumn(ref r);
            return r;
        }
        /*Счетчик столбцов*/
        public void CountColumn(ref int Wmax)
        {
            if (GrpSubLevel != null)
            {
                foreach (TabHeader c in GrpSubLevel) c.CountColumn(ref Wmax);
            }
            else Wmax = Wmax + 1;
        }
        public string StdNum(string s)
        {
            var ds = GL.CurrentCulture.NumberFormat.NumberDecimalSeparator;
            // Both comma and dot become the culture's separator. With a comma culture, " 3.5 "
            // becomes "3,5" and parses as 3.5.
            return s.Trim().Replace(",", ds).Replace(".", ds);
        }
        public double SetDouble(string s) //Получить число из текста
        {
             double f=0;
            // Text that fails to parse counts as 0 instead of throwing.
            if (double.TryParse(StdNum(s.Trim()), out f)) return f;
            else return 0d;
        }
        /*Просуммировать столбец*/
        public double summ() { double f=0;
            foreach (CellData c in data) f += SetDouble(c.Data());
            return f;
        }
        public double ColW()
        {
            double f = 0;
            // The estimated width is 0.3 per character of the longest value, so ten characters
            // give 3.
            foreach (CellData c in data) f = Math.Max(f, c.Data().Length * 0.3);
            return f;
        }
    }
}
