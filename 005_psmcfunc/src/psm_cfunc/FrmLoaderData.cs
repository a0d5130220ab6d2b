/*
 * Shows load statistics from two sources, the active DWG and a local server, in read-only boxes,
 * and lets the user publish a terrain surface to disk. Both surface buttons go through
 * PublucSurface_Click. That handler uses the button's Tag to pick the project or the existing data
 * set from psm_Global.psm_Vars. It then asks Correct_forderName for the output folder and saves
 * through psm_surface_model. The autoload checkbox writes straight into the same shared psm_Vars
 * state, so nothing else on the form needs to be called first.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using obmevel.psm_knl;
using psm_Global = obmevel.psm_knl.psm_Global;

namespace psm_cfunc {
    public class FrmLoaderData : Form {
        private Label label1;
        private Label label2;
        private Label label3;
        private Label label4;
        private Label txtProServ;
        private Label txtSouServ;
        private Panel panel1;
        private Splitter splitter1;
        private Panel panel2;
        /// <summary>
        /// The progress bars and count/time boxes are public, so code outside the form can update
        /// them; the designer makes each box read-only and starts it at "0".
        /// </summary>
        public ProgressBar progrServer;
        public TextBox File_NetWork_Proj;
        public TextBox Obj_NetWork_Proj;
        public TextBox Time_NetWork_Proj;
        public TextBox File_NetWork_Ex;
        public TextBox Obj_NetWork_Ex;
        public TextBox Time_NetWork_Ex;
        public TextBox File_Surf_Red;
        public TextBox Obj_Surf_Red;
        public TextBox Time_Surf_Red;
        public TextBox File_Surf_Blk;
        public TextBox Obj_Surf_Blk;
        public CheckBox ALC;
        public TextBox Time_Surf_Blk;
        private Label txtProсLocal;
        private Label txtSouLocalDWG;
        public ProgressBar ProgLocal;
        public TextBox valPovProj;
        public TextBox valPovEx;
        public TextBox valPikProj;
        public TextBox valPikEx;
        private Label txtNetWorkProj;
        private Label txtNetWorkEx;
        private Label txtPovProj;
        private Label txtpovEx;
        private Label txtPiketProj;
        private Label txtPiketEx;
        public TextBox txtvalPov;
        public TextBox txtAllTime;
        public TextBox txtAllElem;
        private Label label7;
        public TextBox txtTimePov;
        private Label label6;
        public TextBox tmPrComms;
        public TextBox valPrComms;
        public TextBox tmExComms;
        public TextBox valExComms;
        public TextBox AllElems;
        private Label label5;
        public TextBox TmScan;
        public TextBox tTrg_02;
        public TextBox tTrg_01;
        public TextBox tPik_02;
        public TextBox tPik_01;
        public TextBox File_All;
        public TextBox Obj_All;
        public TextBox Time_Srv_All;
        private Label label8;
        private Label label9;
        private Button button1;
        private Label label10;
        private Label label11;
        private Button Public_TRG_BLK;
        private Button Public_OBJ_POV;
        private Button Public_COMM_EXIST;
        private Button Public_TRG_RED;
        private System.ComponentModel.IContainer components = null;

        public FrmLoaderData() {
            this.InitializeComponent();
        }

        private void ALC_CheckedChanged(object sender, System.EventArgs e) {
            // Copies the checkbox into shared global state on every toggle, so code reading
            // AutoloadClosed gets the current choice without a reference to this form.
            psm_Global.psm_Vars.AutoloadClosed = ALC.Checked;
        }

        private void PublucSurface_Click(object sender, System.EventArgs e) {
            // The shared list source_data.ExistTrg is replaced with a new empty list at the start
            // of every publish, whichever button was pressed.
            source_data.ExistTrg = new List<psm_surface_model>();
            psm_surface_model psm_MD = new psm_surface_model("Поверхность", psm_Loader.GET_GUID_FILE_PLAN());
            // Tag "2" on Public_TRG_RED selects the project pikets, triangles and ".rsur"; any
            // other tag, such as "1" on Public_TRG_BLK, selects the existing data and ".tsur".
            var isProject = (sender as Button).Tag.ToString() == "2";
            obmevel.psm_knl.psm_Kernel.arrPikets pikets = isProject ? psm_Global.psm_Vars.RedPiketsAll : psm_Global.psm_Vars.mggtPiketsAll;
            obmevel.psm_knl.psm_Kernel.arrPikets tries = isProject ? psm_Global.psm_Vars.RedTreangles : psm_Global.psm_Vars.Treangles;
            var fExt = isProject ? ".rsur" : ".tsur";

            var fName = isProject ? "Пов_план_" : "Пов_сущ__";
            // Example: a project click saves "<surface folder>\Пов_план_" + this timestamp +
            // ".rsur".
            var seriaSurface = psm_function_system.CURR_TIME_FOR_FILENAME();

            var path = Correct_forderName();
            // An empty path means no order is selected or a folder could not be created, so
            // nothing is saved.
            if (path != "")
                psm_MD.save(path + "\\" + fName + seriaSurface + fExt, tries, pikets, isProject);
        }

        private void Public_COMM_EXIST_Click(object sender, System.EventArgs e) {

        }

        private void Public_OBJ_POV_Click(object sender, System.EventArgs e) {
        }

        /// <summary>
        /// Returns the surface output folder, creating it and the order root as needed, or "" on
        /// any failure; callers test for "" rather than catching exceptions.
        /// </summary>
        public string Correct_forderName() {
            string path = psm_function_system.GET_ZAKAZ_ROOT();
            // The order root text itself carries the "not selected" marker, and ToUpper makes the
            // match case-insensitive.
            if (path.ToUpper().IndexOf("НЕ ВЫБРАН") != -1) {
                System.Windows.Forms.MessageBox.Show("Не могу опубликовать данные. Заказ не выбран", "ПС Профиль", System.Windows.Forms.MessageBoxButtons.OK);
                return "";
            }
            if (!System.IO.Directory.Exists(path)) {
                // Any exception while creating the root is swallowed and reported only as "".
                try { System.IO.Directory.CreateDirectory(path); } catch { return ""; }
            }
            // The folder name is appended with no separator, so it becomes a subfolder only if the
            // root already ends in one.
            string pathSrf = path + "Поверхности";
            string pathComms = path + "Сущ_Сети";
            if (!System.IO.Directory.Exists(pathSrf))
                return System.IO.Directory.CreateDirectory(pathSrf).Exists ? pathSrf : "";
            return pathSrf;
        }


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmLoaderData));
            this.panel1 = new System.Windows.Forms.Panel();
            this.Public_OBJ_POV = new System.Windows.Forms.Button();
            this.Public_COMM_EXIST = new System.Windows.Forms.Button();
            this.Public_TRG_RED = new System.Windows.Forms.Button();
            this.Public_TRG_BLK = new System.Windows.Forms.Button();
            this.txtAllTime = new System.Windows.Forms.TextBox();
            this.txtAllElem = new System.Windows.Forms.TextBox();
            this.label7 = new System.Windows.Forms.Label();
            this.txtTimePov = new System.Windows.Forms.TextBox();
            this.txtvalPov = new System.Windows.Forms.TextBox();
            this.label6 = new System.Windows.Forms.Label();
            this.tmPrComms = new System.Windows.Forms.TextBox();
            this.valPrComms = new System.Windows.Forms.TextBox();
            this.tmExComms = new System.Windows.Forms.TextBox();
            this.valExComms = new System.Windows.Forms.TextBox();
            this.AllElems = new System.Windows.Forms.TextBox();
            this.label5 = new System.Windows.Forms.Label();
            this.TmScan = new System.Windows.Forms.TextBox();
            this.tTrg_02 = new System.Windows.Forms.TextBox();
            this.tTrg_01 = new System.Windows.Forms.TextBox();
            this.tPik_02 = new System.Windows.Forms.TextBox();
            this.tPik_01 = new System.Windows.Forms.TextBox();
            this.valPovProj = new System.Windows.Forms.TextBox();
            this.valPovEx = new System.Windows.Forms.TextBox();
            this.valPikProj = new System.Windows.Forms.TextBox();
            this.valPikEx = new System.Windows.Forms.TextBox();
            this.txtNetWorkProj = new System.Windows.Forms.Label();
            this.txtNetWorkEx = new System.Windows.Forms.Label();
            this.txtPovProj = new System.Windows.Forms.Label();
            this.txtpovEx = new System.Windows.Forms.Label();
            this.txtPiketProj = new System.Windows.Forms.Label();
            this.txtPiketEx = new System.Windows.Forms.Label();
            this.ProgLocal = new System.Windows.Forms.ProgressBar();
            this.txtProсLocal = new System.Windows.Forms.Label();
            this.txtSouLocalDWG = new System.Windows.Forms.Label();
            this.splitter1 = new System.Windows.Forms.Splitter();
            this.panel2 = new System.Windows.Forms.Panel();
            this.label11 = new System.Windows.Forms.Label();
            this.label10 = new System.Windows.Forms.Label();
            this.button1 = new System.Windows.Forms.Button();
            this.label9 = new System.Windows.Forms.Label();
            this.File_All = new System.Windows.Forms.TextBox();
            this.Obj_All = new System.Windows.Forms.TextBox();
            this.Time_Srv_All = new System.Windows.Forms.TextBox();
            this.label8 = new System.Windows.Forms.Label();
            this.File_NetWork_Proj = new System.Windows.Forms.TextBox();
            this.Obj_NetWork_Proj = new System.Windows.Forms.TextBox();
            this.Time_NetWork_Proj = new System.Windows.Forms.TextBox();
            this.File_NetWork_Ex = new System.Windows.Forms.TextBox();
            this.Obj_NetWork_Ex = new System.Windows.Forms.TextBox();
            this.Time_NetWork_Ex = new System.Windows.Forms.TextBox();
            this.File_Surf_Red = new System.Windows.Forms.TextBox();
            this.Obj_Surf_Red = new System.Windows.Forms.TextBox();
            this.Time_Surf_Red = new System.Windows.Forms.TextBox();
            this.File_Surf_Blk = new System.Windows.Forms.TextBox();
            this.Obj_Surf_Blk = new System.Windows.Forms.TextBox();
            this.ALC = new System.Windows.Forms.CheckBox();
            this.Time_Surf_Blk = new System.Windows.Forms.TextBox();
            this.progrServer = new System.Windows.Forms.ProgressBar();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.txtProServ = new System.Windows.Forms.Label();
            this.txtSouServ = new System.Windows.Forms.Label();
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.Public_OBJ_POV);
            this.panel1.Controls.Add(this.Public_COMM_EXIST);
            this.panel1.Controls.Add(this.Public_TRG_RED);
            this.panel1.Controls.Add(this.Public_TRG_BLK);
            this.panel1.Controls.Add(this.txtAllTime);
            this.panel1.Controls.Add(this.txtAllElem);
            this.panel1.Controls.Add(this.label7);
            this.panel1.Controls.Add(this.txtTimePov);
            this.panel1.Controls.Add(this.txtvalPov);
            this.panel1.Controls.Add(this.label6);
            this.panel1.Controls.Add(this.tmPrComms);
            this.panel1.Controls.Add(this.valPrComms);
            this.panel1.Controls.Add(this.tmExComms);
            this.panel1.Controls.Add(this.valExComms);
            this.panel1.Controls.Add(this.AllElems);
            this.panel1.Controls.Add(this.label5);
            this.panel1.Controls.Add(this.TmScan);
            this.panel1.Controls.Add(this.tTrg_02);
            this.panel1.Controls.Add(this.tTrg_01);
            this.panel1.Controls.Add(this.tPik_02);
            this.panel1.Controls.Add(this.tPik_01);
            this.panel1.Controls.Add(this.valPovProj);
            this.panel1.Controls.Add(this.valPovEx);
            this.panel1.Controls.Add(this.valPikProj);
            this.panel1.Controls.Add(this.valPikEx);
            this.panel1.Controls.Add(this.txtNetWorkProj);
            this.panel1.Controls.Add(this.txtNetWorkEx);
            this.panel1.Controls.Add(this.txtPovProj);
            this.panel1.Controls.Add(this.txtpovEx);
            this.panel1.Controls.Add(this.txtPiketProj);
            this.panel1.Controls.Add(this.txtPiketEx);
            this.panel1.Controls.Add(this.ProgLocal);
            this.panel1.Controls.Add(this.txtProсLocal);
            this.panel1.Controls.Add(this.txtSouLocalDWG);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Margin = new System.Windows.Forms.Padding(2);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(391, 247);
            this.panel1.TabIndex = 0;
            // 
            // Public_OBJ_POV
            // 
            this.Public_OBJ_POV.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Public_OBJ_POV.Image = ((System.Drawing.Image)(resources.GetObject("Public_OBJ_POV.Image")));
            this.Public_OBJ_POV.Location = new System.Drawing.Point(188, 200);
            this.Public_OBJ_POV.Margin = new System.Windows.Forms.Padding(2);
            this.Public_OBJ_POV.Name = "Public_OBJ_POV";
            this.Public_OBJ_POV.Size = new System.Drawing.Size(29, 17);
            this.Public_OBJ_POV.TabIndex = 17;
            this.Public_OBJ_POV.UseVisualStyleBackColor = true;
            this.Public_OBJ_POV.Click += Public_OBJ_POV_Click;
            // 
            // Public_COMM_EXIST
            // 
            this.Public_COMM_EXIST.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Public_COMM_EXIST.Image = ((System.Drawing.Image)(resources.GetObject("Public_COMM_EXIST.Image")));
            this.Public_COMM_EXIST.Location = new System.Drawing.Point(188, 158);
            this.Public_COMM_EXIST.Margin = new System.Windows.Forms.Padding(2);
            this.Public_COMM_EXIST.Name = "Public_COMM_EXIST";
            this.Public_COMM_EXIST.Size = new System.Drawing.Size(29, 17);
            this.Public_COMM_EXIST.TabIndex = 12;
            this.Public_COMM_EXIST.UseVisualStyleBackColor = true;
            this.Public_COMM_EXIST.Click += Public_COMM_EXIST_Click;
            // 
            // Public_TRG_RED
            // 
            this.Public_TRG_RED.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Public_TRG_RED.Image = ((System.Drawing.Image)(resources.GetObject("Public_TRG_RED.Image")));
            this.Public_TRG_RED.Location = new System.Drawing.Point(188, 137);
            this.Public_TRG_RED.Margin = new System.Windows.Forms.Padding(2);
            this.Public_TRG_RED.Name = "Public_TRG_RED";
            this.Public_TRG_RED.Size = new System.Drawing.Size(29, 17);
            this.Public_TRG_RED.TabIndex = 9;
            this.Public_TRG_RED.Tag = "2";
            this.Public_TRG_RED.UseVisualStyleBackColor = true;
            this.Public_TRG_RED.Click += PublucSurface_Click;
            // 
            // Public_TRG_BLK
            // 
            this.Public_TRG_BLK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Public_TRG_BLK.Image = ((System.Drawing.Image)(resources.GetObject("Public_TRG_BLK.Image")));
            this.Public_TRG_BLK.Location = new System.Drawing.Point(188, 114);
            this.Public_TRG_BLK.Margin = new System.Windows.Forms.Padding(2);
            this.Public_TRG_BLK.Name = "Public_TRG_BLK";
            this.Public_TRG_BLK.Size = new System.Drawing.Size(29, 17);
            this.Public_TRG_BLK.TabIndex = 6;
            this.Public_TRG_BLK.Tag = "1";
            this.Public_TRG_BLK.UseVisualStyleBackColor = true;
            this.Public_TRG_BLK.Click += PublucSurface_Click;
            // 
            // txtAllTime
            // 
            this.txtAllTime.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.txtAllTime.BackColor = System.Drawing.Color.FromArgb(128, 255, 128);
            this.txtAllTime.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtAllTime.Location = new System.Drawing.Point(305, 222);
            this.txtAllTime.Margin = new System.Windows.Forms.Padding(2);
            this.txtAllTime.Name = "txtAllTime";
            this.txtAllTime.ReadOnly = true;
            this.txtAllTime.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.txtAllTime.Size = new System.Drawing.Size(78, 20);
            this.txtAllTime.TabIndex = 21;
            this.txtAllTime.Text = "0";
            this.txtAllTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // txtAllElem
            // 
            this.txtAllElem.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.txtAllElem.BackColor = System.Drawing.Color.Silver;
            this.txtAllElem.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtAllElem.Location = new System.Drawing.Point(226, 222);
            this.txtAllElem.Margin = new System.Windows.Forms.Padding(2);
            this.txtAllElem.Name = "txtAllElem";
            this.txtAllElem.ReadOnly = true;
            this.txtAllElem.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.txtAllElem.Size = new System.Drawing.Size(68, 20);
            this.txtAllElem.TabIndex = 20;
            this.txtAllElem.Text = "0";
            this.txtAllElem.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(13, 224);
            this.label7.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(40, 13);
            this.label7.TabIndex = 30;
            this.label7.Text = "Всего:";
            // 
            // txtTimePov
            // 
            this.txtTimePov.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.txtTimePov.BackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.txtTimePov.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtTimePov.Location = new System.Drawing.Point(305, 200);
            this.txtTimePov.Margin = new System.Windows.Forms.Padding(2);
            this.txtTimePov.Name = "txtTimePov";
            this.txtTimePov.ReadOnly = true;
            this.txtTimePov.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.txtTimePov.Size = new System.Drawing.Size(78, 20);
            this.txtTimePov.TabIndex = 19;
            this.txtTimePov.Text = "0";
            this.txtTimePov.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // txtvalPov
            // 
            this.txtvalPov.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.txtvalPov.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtvalPov.Location = new System.Drawing.Point(226, 200);
            this.txtvalPov.Margin = new System.Windows.Forms.Padding(2);
            this.txtvalPov.Name = "txtvalPov";
            this.txtvalPov.ReadOnly = true;
            this.txtvalPov.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.txtvalPov.Size = new System.Drawing.Size(68, 20);
            this.txtvalPov.TabIndex = 18;
            this.txtvalPov.Text = "0";
            this.txtvalPov.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(13, 202);
            this.label6.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(144, 13);
            this.label6.TabIndex = 27;
            this.label6.Text = "Элементы на поверхности:";
            // 
            // tmPrComms
            // 
            this.tmPrComms.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.tmPrComms.BackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.tmPrComms.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.tmPrComms.Location = new System.Drawing.Point(305, 178);
            this.tmPrComms.Margin = new System.Windows.Forms.Padding(2);
            this.tmPrComms.Name = "tmPrComms";
            this.tmPrComms.ReadOnly = true;
            this.tmPrComms.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.tmPrComms.Size = new System.Drawing.Size(78, 20);
            this.tmPrComms.TabIndex = 16;
            this.tmPrComms.Text = "0";
            this.tmPrComms.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // valPrComms
            // 
            this.valPrComms.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.valPrComms.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.valPrComms.Location = new System.Drawing.Point(226, 178);
            this.valPrComms.Margin = new System.Windows.Forms.Padding(2);
            this.valPrComms.Name = "valPrComms";
            this.valPrComms.ReadOnly = true;
            this.valPrComms.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.valPrComms.Size = new System.Drawing.Size(68, 20);
            this.valPrComms.TabIndex = 15;
            this.valPrComms.Text = "0";
            this.valPrComms.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // tmExComms
            // 
            this.tmExComms.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.tmExComms.BackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.tmExComms.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.tmExComms.Location = new System.Drawing.Point(305, 156);
            this.tmExComms.Margin = new System.Windows.Forms.Padding(2);
            this.tmExComms.Name = "tmExComms";
            this.tmExComms.ReadOnly = true;
            this.tmExComms.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.tmExComms.Size = new System.Drawing.Size(78, 20);
            this.tmExComms.TabIndex = 14;
            this.tmExComms.Text = "0";
            this.tmExComms.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // valExComms
            // 
            this.valExComms.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.valExComms.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.valExComms.Location = new System.Drawing.Point(226, 156);
            this.valExComms.Margin = new System.Windows.Forms.Padding(2);
            this.valExComms.Name = "valExComms";
            this.valExComms.ReadOnly = true;
            this.valExComms.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.valExComms.Size = new System.Drawing.Size(68, 20);
            this.valExComms.TabIndex = 13;
            this.valExComms.Text = "0";
            this.valExComms.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // AllElems
            // 
            this.AllElems.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.AllElems.BackColor = System.Drawing.Color.FromArgb(0, 192, 192);
            this.AllElems.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.AllElems.Location = new System.Drawing.Point(226, 46);
            this.AllElems.Margin = new System.Windows.Forms.Padding(2);
            this.AllElems.Name = "AllElems";
            this.AllElems.ReadOnly = true;
            this.AllElems.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.AllElems.Size = new System.Drawing.Size(68, 20);
            this.AllElems.TabIndex = 0;
            this.AllElems.Text = "0";
            this.AllElems.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(13, 48);
            this.label5.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(164, 13);
            this.label5.TabIndex = 21;
            this.label5.Text = "Всего элементов в базе DWG:";
            // 
            // TmScan
            // 
            this.TmScan.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.TmScan.BackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.TmScan.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.TmScan.Location = new System.Drawing.Point(305, 46);
            this.TmScan.Margin = new System.Windows.Forms.Padding(2);
            this.TmScan.Name = "TmScan";
            this.TmScan.ReadOnly = true;
            this.TmScan.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.TmScan.Size = new System.Drawing.Size(78, 20);
            this.TmScan.TabIndex = 1;
            this.TmScan.Text = "0";
            this.TmScan.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // tTrg_02
            // 
            this.tTrg_02.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.tTrg_02.BackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.tTrg_02.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.tTrg_02.Location = new System.Drawing.Point(305, 134);
            this.tTrg_02.Margin = new System.Windows.Forms.Padding(2);
            this.tTrg_02.Name = "tTrg_02";
            this.tTrg_02.ReadOnly = true;
            this.tTrg_02.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.tTrg_02.Size = new System.Drawing.Size(78, 20);
            this.tTrg_02.TabIndex = 11;
            this.tTrg_02.Text = "0";
            this.tTrg_02.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // tTrg_01
            // 
            this.tTrg_01.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.tTrg_01.BackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.tTrg_01.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.tTrg_01.Location = new System.Drawing.Point(305, 112);
            this.tTrg_01.Margin = new System.Windows.Forms.Padding(2);
            this.tTrg_01.Name = "tTrg_01";
            this.tTrg_01.ReadOnly = true;
            this.tTrg_01.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.tTrg_01.Size = new System.Drawing.Size(78, 20);
            this.tTrg_01.TabIndex = 8;
            this.tTrg_01.Text = "0";
            this.tTrg_01.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // tPik_02
            // 
            this.tPik_02.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.tPik_02.BackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.tPik_02.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.tPik_02.Location = new System.Drawing.Point(305, 90);
            this.tPik_02.Margin = new System.Windows.Forms.Padding(2);
            this.tPik_02.Name = "tPik_02";
            this.tPik_02.ReadOnly = true;
            this.tPik_02.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.tPik_02.Size = new System.Drawing.Size(78, 20);
            this.tPik_02.TabIndex = 5;
            this.tPik_02.Text = "0";
            this.tPik_02.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // tPik_01
            // 
            this.tPik_01.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.tPik_01.BackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.tPik_01.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.tPik_01.Location = new System.Drawing.Point(305, 68);
            this.tPik_01.Margin = new System.Windows.Forms.Padding(2);
            this.tPik_01.Name = "tPik_01";
            this.tPik_01.ReadOnly = true;
            this.tPik_01.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.tPik_01.Size = new System.Drawing.Size(78, 20);
            this.tPik_01.TabIndex = 3;
            this.tPik_01.Text = "0";
            this.tPik_01.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // valPovProj
            // 
            this.valPovProj.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.valPovProj.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.valPovProj.Location = new System.Drawing.Point(226, 134);
            this.valPovProj.Margin = new System.Windows.Forms.Padding(2);
            this.valPovProj.Name = "valPovProj";
            this.valPovProj.ReadOnly = true;
            this.valPovProj.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.valPovProj.Size = new System.Drawing.Size(68, 20);
            this.valPovProj.TabIndex = 10;
            this.valPovProj.Text = "0";
            this.valPovProj.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // valPovEx
            // 
            this.valPovEx.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.valPovEx.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.valPovEx.Location = new System.Drawing.Point(226, 112);
            this.valPovEx.Margin = new System.Windows.Forms.Padding(2);
            this.valPovEx.Name = "valPovEx";
            this.valPovEx.ReadOnly = true;
            this.valPovEx.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.valPovEx.Size = new System.Drawing.Size(68, 20);
            this.valPovEx.TabIndex = 7;
            this.valPovEx.Text = "0";
            this.valPovEx.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // valPikProj
            // 
            this.valPikProj.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.valPikProj.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.valPikProj.Location = new System.Drawing.Point(226, 90);
            this.valPikProj.Margin = new System.Windows.Forms.Padding(2);
            this.valPikProj.Name = "valPikProj";
            this.valPikProj.ReadOnly = true;
            this.valPikProj.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.valPikProj.Size = new System.Drawing.Size(68, 20);
            this.valPikProj.TabIndex = 4;
            this.valPikProj.Text = "0";
            this.valPikProj.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // valPikEx
            // 
            this.valPikEx.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.valPikEx.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.valPikEx.Location = new System.Drawing.Point(226, 68);
            this.valPikEx.Margin = new System.Windows.Forms.Padding(2);
            this.valPikEx.Name = "valPikEx";
            this.valPikEx.ReadOnly = true;
            this.valPikEx.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.valPikEx.Size = new System.Drawing.Size(68, 20);
            this.valPikEx.TabIndex = 2;
            this.valPikEx.Text = "0";
            this.valPikEx.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // txtNetWorkProj
            // 
            this.txtNetWorkProj.AutoSize = true;
            this.txtNetWorkProj.Location = new System.Drawing.Point(13, 180);
            this.txtNetWorkProj.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txtNetWorkProj.Name = "txtNetWorkProj";
            this.txtNetWorkProj.Size = new System.Drawing.Size(72, 13);
            this.txtNetWorkProj.TabIndex = 9;
            this.txtNetWorkProj.Text = "Сети проект.";
            // 
            // txtNetWorkEx
            // 
            this.txtNetWorkEx.AutoSize = true;
            this.txtNetWorkEx.Location = new System.Drawing.Point(13, 158);
            this.txtNetWorkEx.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txtNetWorkEx.Name = "txtNetWorkEx";
            this.txtNetWorkEx.Size = new System.Drawing.Size(57, 13);
            this.txtNetWorkEx.TabIndex = 8;
            this.txtNetWorkEx.Text = "Сети сущ.";
            // 
            // txtPovProj
            // 
            this.txtPovProj.AutoSize = true;
            this.txtPovProj.Location = new System.Drawing.Point(13, 136);
            this.txtPovProj.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txtPovProj.Name = "txtPovProj";
            this.txtPovProj.Size = new System.Drawing.Size(114, 13);
            this.txtPovProj.TabIndex = 7;
            this.txtPovProj.Text = "Поверхность проект.";
            // 
            // txtpovEx
            // 
            this.txtpovEx.AutoSize = true;
            this.txtpovEx.Location = new System.Drawing.Point(13, 114);
            this.txtpovEx.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txtpovEx.Name = "txtpovEx";
            this.txtpovEx.Size = new System.Drawing.Size(99, 13);
            this.txtpovEx.TabIndex = 6;
            this.txtpovEx.Text = "Поверхность сущ.";
            // 
            // txtPiketProj
            // 
            this.txtPiketProj.AutoSize = true;
            this.txtPiketProj.Location = new System.Drawing.Point(13, 92);
            this.txtPiketProj.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txtPiketProj.Name = "txtPiketProj";
            this.txtPiketProj.Size = new System.Drawing.Size(92, 13);
            this.txtPiketProj.TabIndex = 5;
            this.txtPiketProj.Text = "Отметки проект.";
            // 
            // txtPiketEx
            // 
            this.txtPiketEx.AutoSize = true;
            this.txtPiketEx.Location = new System.Drawing.Point(13, 70);
            this.txtPiketEx.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txtPiketEx.Name = "txtPiketEx";
            this.txtPiketEx.Size = new System.Drawing.Size(77, 13);
            this.txtPiketEx.TabIndex = 4;
            this.txtPiketEx.Text = "Отметки сущ.";
            // 
            // ProgLocal
            // 
            this.ProgLocal.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.ProgLocal.Location = new System.Drawing.Point(91, 32);
            this.ProgLocal.Margin = new System.Windows.Forms.Padding(2);
            this.ProgLocal.Name = "ProgLocal";
            this.ProgLocal.Size = new System.Drawing.Size(291, 6);
            this.ProgLocal.TabIndex = 3;
            // 
            // txtProсLocal
            // 
            this.txtProсLocal.AutoSize = true;
            this.txtProсLocal.Location = new System.Drawing.Point(7, 27);
            this.txtProсLocal.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txtProсLocal.Name = "txtProсLocal";
            this.txtProсLocal.Size = new System.Drawing.Size(75, 13);
            this.txtProсLocal.TabIndex = 2;
            this.txtProсLocal.Text = "Ход загрузки";
            // 
            // txtSouLocalDWG
            // 
            this.txtSouLocalDWG.AutoSize = true;
            this.txtSouLocalDWG.ForeColor = System.Drawing.Color.Blue;
            this.txtSouLocalDWG.Location = new System.Drawing.Point(7, 7);
            this.txtSouLocalDWG.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txtSouLocalDWG.Name = "txtSouLocalDWG";
            this.txtSouLocalDWG.Size = new System.Drawing.Size(163, 13);
            this.txtSouLocalDWG.TabIndex = 0;
            this.txtSouLocalDWG.Text = "Источник: Активный файл dwg";
            // 
            // splitter1
            // 
            this.splitter1.Dock = System.Windows.Forms.DockStyle.Top;
            this.splitter1.Location = new System.Drawing.Point(0, 247);
            this.splitter1.Margin = new System.Windows.Forms.Padding(2);
            this.splitter1.Name = "splitter1";
            this.splitter1.Size = new System.Drawing.Size(391, 2);
            this.splitter1.TabIndex = 1;
            this.splitter1.TabStop = false;
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.label11);
            this.panel2.Controls.Add(this.label10);
            this.panel2.Controls.Add(this.button1);
            this.panel2.Controls.Add(this.label9);
            this.panel2.Controls.Add(this.File_All);
            this.panel2.Controls.Add(this.Obj_All);
            this.panel2.Controls.Add(this.Time_Srv_All);
            this.panel2.Controls.Add(this.label8);
            this.panel2.Controls.Add(this.File_NetWork_Proj);
            this.panel2.Controls.Add(this.Obj_NetWork_Proj);
            this.panel2.Controls.Add(this.Time_NetWork_Proj);
            this.panel2.Controls.Add(this.File_NetWork_Ex);
            this.panel2.Controls.Add(this.Obj_NetWork_Ex);
            this.panel2.Controls.Add(this.Time_NetWork_Ex);
            this.panel2.Controls.Add(this.File_Surf_Red);
            this.panel2.Controls.Add(this.Obj_Surf_Red);
            this.panel2.Controls.Add(this.Time_Surf_Red);
            this.panel2.Controls.Add(this.File_Surf_Blk);
            this.panel2.Controls.Add(this.Obj_Surf_Blk);
            this.panel2.Controls.Add(this.ALC);
            this.panel2.Controls.Add(this.Time_Surf_Blk);
            this.panel2.Controls.Add(this.progrServer);
            this.panel2.Controls.Add(this.label1);
            this.panel2.Controls.Add(this.label2);
            this.panel2.Controls.Add(this.label3);
            this.panel2.Controls.Add(this.label4);
            this.panel2.Controls.Add(this.txtProServ);
            this.panel2.Controls.Add(this.txtSouServ);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel2.Location = new System.Drawing.Point(0, 249);
            this.panel2.Margin = new System.Windows.Forms.Padding(2);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(391, 213);
            this.panel2.TabIndex = 2;
            // 
            // label11
            // 
            this.label11.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(302, 56);
            this.label11.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(40, 13);
            this.label11.TabIndex = 52;
            this.label11.Text = "Время";
            // 
            // label10
            // 
            this.label10.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(224, 56);
            this.label10.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(59, 13);
            this.label10.TabIndex = 51;
            this.label10.Text = "Элементы";
            // 
            // button1
            // 
            this.button1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.button1.Location = new System.Drawing.Point(188, 53);
            this.button1.Margin = new System.Windows.Forms.Padding(2);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(29, 19);
            this.button1.TabIndex = 22;
            this.button1.Text = "...";
            this.button1.UseVisualStyleBackColor = true;
            // 
            // label9
            // 
            this.label9.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(140, 56);
            this.label9.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(44, 13);
            this.label9.TabIndex = 49;
            this.label9.Text = "Файлы";
            // 
            // File_All
            // 
            this.File_All.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.File_All.BackColor = System.Drawing.Color.FromArgb(255, 192, 128);
            this.File_All.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.File_All.Location = new System.Drawing.Point(143, 165);
            this.File_All.Margin = new System.Windows.Forms.Padding(2);
            this.File_All.Name = "File_All";
            this.File_All.ReadOnly = true;
            this.File_All.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.File_All.Size = new System.Drawing.Size(71, 20);
            this.File_All.TabIndex = 35;
            this.File_All.Text = "0";
            this.File_All.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // Obj_All
            // 
            this.Obj_All.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.Obj_All.BackColor = System.Drawing.Color.Silver;
            this.Obj_All.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Obj_All.Location = new System.Drawing.Point(226, 165);
            this.Obj_All.Margin = new System.Windows.Forms.Padding(2);
            this.Obj_All.Name = "Obj_All";
            this.Obj_All.ReadOnly = true;
            this.Obj_All.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.Obj_All.Size = new System.Drawing.Size(68, 20);
            this.Obj_All.TabIndex = 36;
            this.Obj_All.Text = "0";
            this.Obj_All.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // Time_Srv_All
            // 
            this.Time_Srv_All.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Time_Srv_All.BackColor = System.Drawing.Color.FromArgb(128, 255, 128);
            this.Time_Srv_All.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Time_Srv_All.Location = new System.Drawing.Point(305, 165);
            this.Time_Srv_All.Margin = new System.Windows.Forms.Padding(2);
            this.Time_Srv_All.Name = "Time_Srv_All";
            this.Time_Srv_All.ReadOnly = true;
            this.Time_Srv_All.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.Time_Srv_All.Size = new System.Drawing.Size(78, 20);
            this.Time_Srv_All.TabIndex = 37;
            this.Time_Srv_All.Text = "0";
            this.Time_Srv_All.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(11, 167);
            this.label8.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(40, 13);
            this.label8.TabIndex = 45;
            this.label8.Text = "Всего:";
            // 
            // File_NetWork_Proj
            // 
            this.File_NetWork_Proj.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.File_NetWork_Proj.BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            this.File_NetWork_Proj.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.File_NetWork_Proj.Location = new System.Drawing.Point(143, 143);
            this.File_NetWork_Proj.Margin = new System.Windows.Forms.Padding(2);
            this.File_NetWork_Proj.Name = "File_NetWork_Proj";
            this.File_NetWork_Proj.ReadOnly = true;
            this.File_NetWork_Proj.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.File_NetWork_Proj.Size = new System.Drawing.Size(71, 20);
            this.File_NetWork_Proj.TabIndex = 32;
            this.File_NetWork_Proj.Text = "0";
            this.File_NetWork_Proj.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // Obj_NetWork_Proj
            // 
            this.Obj_NetWork_Proj.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.Obj_NetWork_Proj.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Obj_NetWork_Proj.Location = new System.Drawing.Point(226, 143);
            this.Obj_NetWork_Proj.Margin = new System.Windows.Forms.Padding(2);
            this.Obj_NetWork_Proj.Name = "Obj_NetWork_Proj";
            this.Obj_NetWork_Proj.ReadOnly = true;
            this.Obj_NetWork_Proj.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.Obj_NetWork_Proj.Size = new System.Drawing.Size(68, 20);
            this.Obj_NetWork_Proj.TabIndex = 33;
            this.Obj_NetWork_Proj.Text = "0";
            this.Obj_NetWork_Proj.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // Time_NetWork_Proj
            // 
            this.Time_NetWork_Proj.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Time_NetWork_Proj.BackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.Time_NetWork_Proj.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Time_NetWork_Proj.Location = new System.Drawing.Point(305, 143);
            this.Time_NetWork_Proj.Margin = new System.Windows.Forms.Padding(2);
            this.Time_NetWork_Proj.Name = "Time_NetWork_Proj";
            this.Time_NetWork_Proj.ReadOnly = true;
            this.Time_NetWork_Proj.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.Time_NetWork_Proj.Size = new System.Drawing.Size(78, 20);
            this.Time_NetWork_Proj.TabIndex = 34;
            this.Time_NetWork_Proj.Text = "0";
            this.Time_NetWork_Proj.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // File_NetWork_Ex
            // 
            this.File_NetWork_Ex.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.File_NetWork_Ex.BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            this.File_NetWork_Ex.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.File_NetWork_Ex.Location = new System.Drawing.Point(143, 121);
            this.File_NetWork_Ex.Margin = new System.Windows.Forms.Padding(2);
            this.File_NetWork_Ex.Name = "File_NewWork_Ex";
            this.File_NetWork_Ex.ReadOnly = true;
            this.File_NetWork_Ex.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.File_NetWork_Ex.Size = new System.Drawing.Size(71, 20);
            this.File_NetWork_Ex.TabIndex = 29;
            this.File_NetWork_Ex.Text = "0";
            this.File_NetWork_Ex.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // Obj_NetWork_Ex
            // 
            this.Obj_NetWork_Ex.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.Obj_NetWork_Ex.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Obj_NetWork_Ex.Location = new System.Drawing.Point(226, 121);
            this.Obj_NetWork_Ex.Margin = new System.Windows.Forms.Padding(2);
            this.Obj_NetWork_Ex.Name = "Obj_NetWork_Ex";
            this.Obj_NetWork_Ex.ReadOnly = true;
            this.Obj_NetWork_Ex.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.Obj_NetWork_Ex.Size = new System.Drawing.Size(68, 20);
            this.Obj_NetWork_Ex.TabIndex = 30;
            this.Obj_NetWork_Ex.Text = "0";
            this.Obj_NetWork_Ex.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // Time_NetWork_Ex
            // 
            this.Time_NetWork_Ex.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Time_NetWork_Ex.BackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.Time_NetWork_Ex.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Time_NetWork_Ex.Location = new System.Drawing.Point(305, 121);
            this.Time_NetWork_Ex.Margin = new System.Windows.Forms.Padding(2);
            this.Time_NetWork_Ex.Name = "Time_NetWork_Ex";
            this.Time_NetWork_Ex.ReadOnly = true;
            this.Time_NetWork_Ex.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.Time_NetWork_Ex.Size = new System.Drawing.Size(78, 20);
            this.Time_NetWork_Ex.TabIndex = 31;
            this.Time_NetWork_Ex.Text = "0";
            this.Time_NetWork_Ex.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // File_Surf_Red
            // 
            this.File_Surf_Red.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.File_Surf_Red.BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            this.File_Surf_Red.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.File_Surf_Red.Location = new System.Drawing.Point(143, 99);
            this.File_Surf_Red.Margin = new System.Windows.Forms.Padding(2);
            this.File_Surf_Red.Name = "File_Surf_Red";
            this.File_Surf_Red.ReadOnly = true;
            this.File_Surf_Red.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.File_Surf_Red.Size = new System.Drawing.Size(71, 20);
            this.File_Surf_Red.TabIndex = 26;
            this.File_Surf_Red.Text = "0";
            this.File_Surf_Red.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // Obj_Surf_Red
            // 
            this.Obj_Surf_Red.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.Obj_Surf_Red.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Obj_Surf_Red.Location = new System.Drawing.Point(226, 99);
            this.Obj_Surf_Red.Margin = new System.Windows.Forms.Padding(2);
            this.Obj_Surf_Red.Name = "Obj_Surf_Red";
            this.Obj_Surf_Red.ReadOnly = true;
            this.Obj_Surf_Red.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.Obj_Surf_Red.Size = new System.Drawing.Size(68, 20);
            this.Obj_Surf_Red.TabIndex = 27;
            this.Obj_Surf_Red.Text = "0";
            this.Obj_Surf_Red.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // Time_Surf_Red
            // 
            this.Time_Surf_Red.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Time_Surf_Red.BackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.Time_Surf_Red.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Time_Surf_Red.Location = new System.Drawing.Point(305, 99);
            this.Time_Surf_Red.Margin = new System.Windows.Forms.Padding(2);
            this.Time_Surf_Red.Name = "Time_Surf_Red";
            this.Time_Surf_Red.ReadOnly = true;
            this.Time_Surf_Red.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.Time_Surf_Red.Size = new System.Drawing.Size(78, 20);
            this.Time_Surf_Red.TabIndex = 28;
            this.Time_Surf_Red.Text = "0";
            this.Time_Surf_Red.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // File_Surf_Blk
            // 
            this.File_Surf_Blk.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.File_Surf_Blk.BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            this.File_Surf_Blk.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.File_Surf_Blk.Location = new System.Drawing.Point(143, 77);
            this.File_Surf_Blk.Margin = new System.Windows.Forms.Padding(2);
            this.File_Surf_Blk.Name = "File_Surf_Blk";
            this.File_Surf_Blk.ReadOnly = true;
            this.File_Surf_Blk.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.File_Surf_Blk.Size = new System.Drawing.Size(71, 20);
            this.File_Surf_Blk.TabIndex = 23;
            this.File_Surf_Blk.Text = "0";
            this.File_Surf_Blk.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // Obj_Surf_Blk
            // 
            this.Obj_Surf_Blk.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.Obj_Surf_Blk.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Obj_Surf_Blk.Location = new System.Drawing.Point(226, 77);
            this.Obj_Surf_Blk.Margin = new System.Windows.Forms.Padding(2);
            this.Obj_Surf_Blk.Name = "Obj_Surf_Blk";
            this.Obj_Surf_Blk.ReadOnly = true;
            this.Obj_Surf_Blk.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.Obj_Surf_Blk.Size = new System.Drawing.Size(68, 20);
            this.Obj_Surf_Blk.TabIndex = 24;
            this.Obj_Surf_Blk.Text = "0";
            this.Obj_Surf_Blk.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // ALC
            // 
            this.ALC.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.ALC.AutoSize = true;
            this.ALC.Location = new System.Drawing.Point(191, 190);
            this.ALC.Margin = new System.Windows.Forms.Padding(2);
            this.ALC.Name = "ALC";
            this.ALC.Size = new System.Drawing.Size(191, 17);
            this.ALC.TabIndex = 38;
            this.ALC.Text = "Закрывать окно после загрузки";
            this.ALC.UseVisualStyleBackColor = true;
            this.ALC.CheckedChanged += ALC_CheckedChanged;
            // 
            // Time_Surf_Blk
            // 
            this.Time_Surf_Blk.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Time_Surf_Blk.BackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.Time_Surf_Blk.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Time_Surf_Blk.Location = new System.Drawing.Point(305, 77);
            this.Time_Surf_Blk.Margin = new System.Windows.Forms.Padding(2);
            this.Time_Surf_Blk.Name = "Time_Surf_Blk";
            this.Time_Surf_Blk.ReadOnly = true;
            this.Time_Surf_Blk.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.Time_Surf_Blk.Size = new System.Drawing.Size(78, 20);
            this.Time_Surf_Blk.TabIndex = 25;
            this.Time_Surf_Blk.Text = "0";
            this.Time_Surf_Blk.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // progrServer
            // 
            this.progrServer.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.progrServer.Location = new System.Drawing.Point(91, 41);
            this.progrServer.Margin = new System.Windows.Forms.Padding(2);
            this.progrServer.Name = "progrServer";
            this.progrServer.Size = new System.Drawing.Size(291, 6);
            this.progrServer.TabIndex = 15;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(11, 145);
            this.label1.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(72, 13);
            this.label1.TabIndex = 14;
            this.label1.Text = "Сети проект.";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(11, 123);
            this.label2.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(57, 13);
            this.label2.TabIndex = 13;
            this.label2.Text = "Сети сущ.";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(11, 101);
            this.label3.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(114, 13);
            this.label3.TabIndex = 12;
            this.label3.Text = "Поверхность проект.";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(11, 79);
            this.label4.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(99, 13);
            this.label4.TabIndex = 11;
            this.label4.Text = "Поверхность сущ.";
            // 
            // txtProServ
            // 
            this.txtProServ.AutoSize = true;
            this.txtProServ.Location = new System.Drawing.Point(9, 37);
            this.txtProServ.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txtProServ.Name = "txtProServ";
            this.txtProServ.Size = new System.Drawing.Size(75, 13);
            this.txtProServ.TabIndex = 3;
            this.txtProServ.Text = "Ход загрузки";
            // 
            // txtSouServ
            // 
            this.txtSouServ.AutoSize = true;
            this.txtSouServ.ForeColor = System.Drawing.Color.Blue;
            this.txtSouServ.Location = new System.Drawing.Point(7, 11);
            this.txtSouServ.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txtSouServ.Name = "txtSouServ";
            this.txtSouServ.Size = new System.Drawing.Size(228, 13);
            this.txtSouServ.TabIndex = 1;
            this.txtSouServ.Text = "Источник: Локальный сервер \"ПРОФИЛЬ\"";
            // 
            // FrmLoaderData
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(391, 462);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.splitter1);
            this.Controls.Add(this.panel1);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(2);
            this.Name = "FrmLoaderData";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Профиль. Загрузчик данных";
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.ResumeLayout(false);

        }
    }
}
