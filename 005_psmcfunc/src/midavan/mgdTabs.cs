using System.Collections.Generic;
using obmevel.psm_knl.psm_Kernel;
using melrevio;

namespace midavan
{
    /// <summary>
    /// Tables shared between commands and the table dialog.
    /// </summary>
    public static class StaticBase
    {
        public static mgdTabs mt;
    }

    /// <summary>
    /// Well tables: the list of table headers and the builders of the standard ones.
    /// </summary>
    public class mgdTabs
    {
        public List<TabShapka> Tabs;

        /// <summary>
        /// Starts with the standard tables as empty templates.
        /// </summary>
        public mgdTabs()
        {
            Tabs = new List<TabShapka>();
            Tabs.Add(MOSVODOSTOK(null, 0));
        }

        /// <summary>
        /// Storm-drain well table: number, levels, depth, diameter and type of the well, its
        /// connections (max_count + 1 columns) and the count of each part mark of the chambers,
        /// neck rings and slabs found in cols.
        /// </summary>
        public TabShapka MOSVODOSTOK(List<DataColdec> cols, int max_count)
        {
            TabShapka tab = new TabShapka("Ведомость колодцев водостока");
            Formating fv = new Formating(7, true, 2.5);
            Formating fh = new Formating(7, false, 2.5);
            AddField(tab, tab.root, "№ колодца", new FieldData(FieldData.COL_NUMBER, 0), fh);
            AddField(tab, tab.root, "Отметка люка, м", new FieldData(FieldData.C_VERH, 2), fv);
            AddField(tab, tab.root, "Отметка лотка, м", new FieldData(FieldData.C_DNO, 2), fv);
            AddField(tab, tab.root, "Глубина, м", new FieldData(FieldData.GLUBINA, 2), fv);
            AddField(tab, tab.root, "Диаметр, мм", new FieldData(FieldData.C_DIA, 0), fv);
            AddField(tab, tab.root, "Тип колодца", new FieldData(FieldData.TYPE_COL, 0), fv);

            TabHeader conn = AddField(tab, tab.root, "Присоединения", null, fh);
            for (int i = 0; i <= max_count; i++)
                AddField(tab, conn, (i + 1).ToString(), new FieldData(FieldData.CONN, 2) { Index = i }, fh);

            TabHeader mat = AddField(tab, tab.root, "Элементы колодца, шт.", null, fh);
            string[] grups = { "Рабочая камера", "Кольца горловины", "Плиты" };
            for (int g = 0; g < grups.Length; g++)
            {
                TabHeader grp = AddField(tab, mat, grups[g], null, fh);
                tab.EditDynamicCell(cols, new FieldData(FieldData.MARKA, 0), g + 1, grp, fv);
                // Each mark column counts its own mark, so it gets a field of its own.
                if (grp.GrpSubLevel != null)
                    foreach (TabHeader h in grp.GrpSubLevel)
                        h.Hdata.Field = new FieldData(FieldData.MARKA, 0) { Marka = h.Hdata.Data() };
            }
            tab.SetSize();
            return tab;
        }

        static TabHeader AddField(TabShapka tab, TabHeader parent, string name, FieldData f, Formating frm)
        {
            TabHeader h = new TabHeader(name, frm.isVertical ? 1 : 0, tab, parent.ID, f, frm);
            parent.Add(ref h);
            return h;
        }
    }
}
