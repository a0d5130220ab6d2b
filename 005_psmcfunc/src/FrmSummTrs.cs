/*
 * Looks up one well by the number typed. The project routes in psm_Vars.PrTrasses are copied into
 * a list without null entries, and ProjModel.Get_Connects finds the node. The result is written as
 * plain text: the well's number and diameter first, then one block per connection.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using obmevel.psm_knl.psm_Kernel;
using obmevel.psm_knl.psm_Global;

namespace psm_cfunc
{
    /// <summary>
    /// Connections of the project routes at a well: for the well number typed, the well's data and
    /// every pipe meeting it (ProjModel.Get_Connects over the loaded project routes).
    /// </summary>
    public class FrmSummTrs : Form
    {
        private Label label1;
        private TextBox txtNum;
        private Button btnFind;
        private TextBox txtRes;
        private Panel panel1;

        public FrmSummTrs()
        {
            InitializeComponent();
        }

        private void btnFind_Click(object sender, EventArgs e)
        {
            Trasses trs = psm_Vars.PrTrasses as Trasses;
            // Nothing happens while no project routes are loaded or the number is blank.
            if (trs == null || txtNum.Text.Trim() == "") return;
            List<Trassa> lst = new List<Trassa>();
            foreach (Trassa t in trs) if (t != null) lst.Add(t);
            psmNodeData pd = ProjModel.Get_Connects(txtNum.Text, lst);
            // A null dataCol is treated as a well that was not found.
            if (pd.dataCol == null)
            {
                txtRes.Text = "Колодец " + txtNum.Text.Trim() + " не найден";
                return;
            }
            string str = "Данные узла: \r\nНом. колодца = " + pd.dataCol.Col_Number + "\r\nД кол. = " + pd.dataCol.cDia.ToString() + "\r\n\r\n" + "Подключения к узлу:\r\n";
            foreach (ConnectInfo c in pd.connects)
            {
                // A pipe without prFut shows "0" as its footing diameter.
                string dd = c.pipe.prFut != null ? c.pipe.prFut.DF : "0";
                str += "Д нар. = " + c.pipe.Dia_project.ToString() + "\r\nД вн. = " + c.pipe.innerDia.ToString() + "\r\nОтм. = " + c.otmetka.H.ToString() +
                    "\r\nТип отм. = " + c.otmetka.type + "\r\nМатериал = " + c.pipe.Mater + "\r\nД Фут. = " + dd + "\r\n\r\n";
            }
            txtRes.Text = str;
        }

        private void InitializeComponent()
        {
            this.label1 = new Label();
            this.txtNum = new TextBox();
            this.btnFind = new Button();
            this.txtRes = new TextBox();
            this.panel1 = new Panel();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // label1
            this.label1.Text = "№ колодца";
            this.label1.SetBounds(8, 10, 80, 20);
            // txtNum
            this.txtNum.SetBounds(92, 8, 120, 22);
            // btnFind
            this.btnFind.Text = "Найти";
            this.btnFind.SetBounds(220, 6, 90, 26);
            this.btnFind.Click += new EventHandler(this.btnFind_Click);
            // panel1
            this.panel1.Dock = DockStyle.Top;
            this.panel1.Height = 38;
            this.panel1.Controls.Add(this.label1);
            this.panel1.Controls.Add(this.txtNum);
            this.panel1.Controls.Add(this.btnFind);
            // txtRes
            this.txtRes.Dock = DockStyle.Fill;
            this.txtRes.Multiline = true;
            this.txtRes.ReadOnly = true;
            this.txtRes.ScrollBars = ScrollBars.Vertical;
            // FrmSummTrs
            this.AcceptButton = this.btnFind;
            this.ClientSize = new System.Drawing.Size(380, 420);
            this.Controls.Add(this.txtRes);
            this.Controls.Add(this.panel1);
            this.Text = "Сводная информация по трассам";
            this.ShowInTaskbar = false;
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
