/*
 * Turns tab-separated well rows into drawing objects. The text comes from a file or the clipboard
 * and is shown in txtData, which the user can edit. Import then splits it into rows and cells. For
 * each row with numeric X and Y it adds a circle carrying the well record, name and connection
 * records as xdata, plus a text with the well number. The regapp must be registered before any
 * xdata is written.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using psm_cfunc;
using psm_data_panshet;

namespace ReadXLS
{
    /// <summary>
    /// Importer of an existing network table (a sheet saved as tab-separated text, or copied to
    /// the clipboard). Each row is a well: number, bottom level, cover level, X, Y, name, then per
    /// connection three cells: diameter, level, level type. Each well becomes a circle with its
    /// number, and the circle carries the tablet data (dp_func.APP_NAME_PLANSHET: the well record
    /// and one record per connection) that COMM_EXIST_COMMS_SET reads back. Rows whose X or Y is
    /// no number (headers) are skipped.
    /// </summary>
    public class FSpb_Convert : Form
    {
        private TextBox txtData;
        private Button btnOpen;
        private Button btnPaste;
        private Button btnImport;
        private Panel panel1;

        public FSpb_Convert()
        {
            InitializeComponent();
        }

        static bool ToD(string s, out double v)
        {
            // Commas and dots are both replaced with the current culture's decimal separator
            // before parsing, so "12,5" and "12.5" both give 12.5 on any system.
            string ds = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
            return double.TryParse(s.Trim().Replace(",", ds).Replace(".", ds), out v);
        }

        /// <summary>
        /// Connection records of one row, one per line: number, diameter, two empty cells, level
        /// and level type, as read_Exist_Net_GetXdata reads them.
        /// </summary>
        public static string LinesRecord(string[] c)
        {
            string res = "";
            int n = 1;
            // Connection cells start at index 6 in groups of three; a group needs at least its
            // diameter and level cells, and a missing type cell counts as empty. Example: cells
            // 6-8 are "200", "11.2", "л" and cells 9-11 are empty; this gives the single record
            // "1\t200\t\t\t11.2\tл".
            for (int i = 6; i + 1 < c.Length; i += 3)
            {
                // A group with both diameter and level empty is skipped without using up a number,
                // so the numbering stays continuous.
                if (c[i].Trim() == "" && c[i + 1].Trim() == "") continue;
                string tp = i + 2 < c.Length ? c[i + 2].Trim() : "";
                if (res != "") res += "\n";
                res += n.ToString() + "\t" + c[i].Trim() + "\t\t\t" + c[i + 1].Trim() + "\t" + tp;
                n++;
            }
            return res;
        }

        public int Import(string text)
        {
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (doc == null) return 0;
            Database db = doc.Database;
            // The regapp table is changed under a document lock. The xdata at 619 names this app
            // and needs it registered first.
            using (doc.LockDocument())
                dwg_loader.acadnet_Table_AddRegAppRec(dp_func.APP_NAME_PLANSHET, db);
            int k = 0;
            // Removing \r first lets both CRLF and LF text split into the same rows.
            foreach (string row in text.Replace("\r", "").Split('\n'))
            {
                string[] c = row.Split('\t');
                if (c.Length < 6) continue;
                double x, y;
                // Header rows and other rows whose X or Y is not a number are skipped here.
                if (!ToD(c[3], out x) || !ToD(c[4], out y)) continue;
                // The first six cells, joined back with tabs, are stored as the well record.
                string node = string.Join("\t", c, 0, 6);
                Circle cir = new Circle(new Point3d(x, y, 0), Vector3d.ZAxis, 0.5);
                ResultBuffer rb = new ResultBuffer();
                // Code 1001 opens this app's xdata block; the three 1000 strings follow in the
                // order the reader expects: well record, name, connection records.
                rb.Add(new TypedValue(1001, dp_func.APP_NAME_PLANSHET));
                rb.Add(new TypedValue(1000, node));
                rb.Add(new TypedValue(1000, c[5].Trim()));
                rb.Add(new TypedValue(1000, LinesRecord(c)));
                cir.XData = rb;
                milevo.acad_Func.add_Ent(cir);
                DBText t = new DBText();
                // The well number is placed 0.6 up and right of the centre, just outside the 0.5
                // radius circle.
                t.Position = new Point3d(x + 0.6, y + 0.6, 0);
                t.Height = 1;
                t.TextString = c[0].Trim();
                milevo.acad_Func.add_Ent(t);
                k++;
            }
            return k;
        }

        private void btnOpen_Click(object sender, EventArgs e)
        {
            OpenFileDialog ofd = new OpenFileDialog();
            ofd.Filter = "Текст с табуляцией (*.txt;*.tsv)|*.txt;*.tsv|Все файлы (*.*)|*.*";
            if (ofd.ShowDialog() != DialogResult.OK) return;
            // The multiline TextBox breaks lines only on CRLF, so every line ending is first
            // reduced to LF and then turned into CRLF.
            txtData.Text = File.ReadAllText(ofd.FileName, System.Text.Encoding.Default).Replace("\r\n", "\n").Replace("\n", "\r\n");
        }

        private void btnPaste_Click(object sender, EventArgs e)
        {
            txtData.Text = Clipboard.GetText().Replace("\r\n", "\n").Replace("\n", "\r\n");
        }

        private void btnImport_Click(object sender, EventArgs e)
        {
            int k = Import(txtData.Text);
            MessageBox.Show("Импортировано колодцев: " + k.ToString());
        }

        private void InitializeComponent()
        {
            this.txtData = new TextBox();
            this.btnOpen = new Button();
            this.btnPaste = new Button();
            this.btnImport = new Button();
            this.panel1 = new Panel();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // txtData
            this.txtData.Dock = DockStyle.Fill;
            this.txtData.Multiline = true;
            this.txtData.ScrollBars = ScrollBars.Both;
            this.txtData.WordWrap = false;
            this.txtData.AcceptsTab = true;
            // buttons
            this.btnOpen.Text = "Открыть...";
            this.btnOpen.SetBounds(8, 6, 100, 26);
            this.btnOpen.Click += new EventHandler(this.btnOpen_Click);
            this.btnPaste.Text = "Из буфера";
            this.btnPaste.SetBounds(114, 6, 100, 26);
            this.btnPaste.Click += new EventHandler(this.btnPaste_Click);
            this.btnImport.Text = "Импорт";
            this.btnImport.SetBounds(220, 6, 100, 26);
            this.btnImport.Click += new EventHandler(this.btnImport_Click);
            // panel1
            this.panel1.Dock = DockStyle.Bottom;
            this.panel1.Height = 38;
            this.panel1.Controls.Add(this.btnOpen);
            this.panel1.Controls.Add(this.btnPaste);
            this.panel1.Controls.Add(this.btnImport);
            // FSpb_Convert
            this.ClientSize = new System.Drawing.Size(600, 400);
            this.Controls.Add(this.txtData);
            this.Controls.Add(this.panel1);
            this.Text = "Импорт сетей (таблица колодцев)";
            this.ShowInTaskbar = false;
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
