/*
 * Registers a test command that loads routes from the active drawing's file and looks up one fixed
 * manhole among routes of the storm-sewer type. It shows the manhole's number and diameter,
 * followed by each connection's diameters, elevation, material and other pipe data, in a message
 * box.
 */
using Autodesk.AutoCAD.Runtime;
using obmevel.psm_knl.psm_Kernel;
using System.Windows.Forms;

namespace psm_cfunc
{
    public class panel_commands
    {

        [CommandMethod("PSM_TRS_TEST_LOAD")]
        public void test_load() 
        {
            ProjModel.load(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name);
            string Name_Col = "K1.3";
            var collist = ProjModel.Trasses.FindAll(t => t.TypeComm == "Дождевая канализация");
            psmNodeData pd = ProjModel.Get_Connects(Name_Col, collist);
            // No matching manhole ends the command without any message.
            if (pd.dataCol == null) { return; }
            string str = "Данные узла: \r\nНом. колодца = " + pd.dataCol.Col_Number + "\r\nД кол. = " + pd.dataCol.cDia.ToString() + "\r\n\r\n" + "Подключения к узлу:\r\n";
            foreach (ConnectInfo c in pd.connects)
            {
                // Shows "0" when the pipe has no prFut data.
                string dd = c.pipe.prFut != null ? c.pipe.prFut.DF : "0";
                str += "Д нар. = " + c.pipe.Dia_project.ToString() + "\r\nД вн. = " + c.pipe.innerDia.ToString() + "\r\nОтм. = " + c.otmetka.H.ToString() +
                    "\r\nТип отм. = " + c.otmetka.type + "\r\nМатериал = " + c.pipe.Mater + "\r\nД Фут. = " + dd + "\r\n\r\n";
            }
            MessageBox.Show(str);
        }



    }
}
