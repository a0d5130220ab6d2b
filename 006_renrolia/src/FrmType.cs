using System;
using System.Drawing;
using System.Windows.Forms;

namespace psm_civil
{
    /// <summary>
    /// Small window showing the length of the last leg measured by PSM_CIVIL_LENS.
    /// </summary>
    public class FrmType : Form
    {
        Label lbl = new Label();
        double ln;

        public FrmType()
        {
            Text = "Длина";
            ClientSize = new Size(220, 40);
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            TopMost = true;
            lbl.Dock = DockStyle.Fill;
            lbl.TextAlign = ContentAlignment.MiddleCenter;
            lbl.Font = new Font(lbl.Font.FontFamily, 14);
            Controls.Add(lbl);
        }

        /// <summary>
        /// The length shown, in drawing units with two decimals.
        /// </summary>
        public double LN
        {
            get { return ln; }
            set { ln = value; lbl.Text = string.Format("{0:0.00}", value); }
        }
    }
}
