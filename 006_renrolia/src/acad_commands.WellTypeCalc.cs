/*
 * Classifies each well of a Civil 3D pipe network by type and reports the results. COMM_CALC_TYPE
 * may ask for a cover template or a cover set. It then asks for a TIN surface and, optionally,
 * label texts. For every structure from get_vallevos it takes the lowest invert from Get_Min_lotok
 * and ground levels from the surface or a cover block, then picks a type from the pipe count,
 * label letters and SelectTypeCol_2. It draws a circle for each typed well, writes position rows
 * to a file in the work folder and puts a tab-separated report on the clipboard; the shared us and
 * csv are reset on each run. The remaining methods are small helpers for pipe cloning, contour
 * extraction, a text dialog and profile lookup.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Autodesk.AutoCAD.Runtime;
using AcRx = Autodesk.AutoCAD.Runtime;
using Acad = Autodesk.AutoCAD.ApplicationServices.Application;
using AcWin = Autodesk.AutoCAD.Windows;
using AcGe = Autodesk.AutoCAD.Geometry;
using AcDb = Autodesk.AutoCAD.DatabaseServices;
using AcEd = Autodesk.AutoCAD.EditorInput;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Application;
using CivDBSurf = Autodesk.Civil.DatabaseServices.Surface; //Необходимо для того, чтобы однозначно определить имя по ссылке, иначе возникает неразбериха компилятора между определениями Surface из AutoCAD и CIVIL3D. 
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Autodesk.Civil.DatabaseServices;

namespace renrolia
{
   
    partial class acad_commands
    {

        /// <summary>
        /// The flags steer the run. WithLabel skips wells that have no matching label text. typeK1
        /// lets unlabelled single-pipe wells be sized by depth and maps the 20 types to 15 types.
        /// isLook is passed negated to Get_Min_lotok. vds2 turns on cover handling and selects the
        /// second output file.
        /// </summary>
        public void COMM_CALC_TYPE(bool WithLabel, bool typeK1,bool isLook,bool vds2)
        {
            // Filled only when vds2 is set and the user declines to pick a cover; FindMyCover
            // later searches this list for each well's cover block.
            List<AcDb.Entity> cols_criteria = new List<AcDb.Entity>();
            // Set only when the picked entity is a block reference; it is then cloned onto each
            // typed well instead of searching for existing covers.
            AcDb.BlockReference TypeColovec = null;
            //КРЫШКА
            if (vds2)
            {
                bool isAccepted = false;
                AcDb.Entity ent = null;
                acad_Func.get_ent("Укажите элемент образа крышки колодца", out isAccepted, out ent);
                if (isAccepted == true)
                {
                    if (ent is AcDb.BlockReference)
                    {
                        TypeColovec = ent as AcDb.BlockReference;
                    }
                }
                else
                {

                    // Declining the pick collects the drawing's cover entities by this criteria
                    // name into cols_criteria.
                    acad_Func.get_Ents_criteria("_psm_vallevo_vds_type_02", ref cols_criteria, false);
                }

            }

            bool xxx = false;

            bool issel = false;
            AcDb.Entity ent_tin;

            // No pick, or a pick that is not a Civil surface, ends the command before any output
            // is made.
            AcDb.ObjectId id = get_ent("Укажите поверхность-tin", out issel, out ent_tin);

            if (ent_tin == null) return;
            if (!(ent_tin is Autodesk.Civil.DatabaseServices.Surface)) return;
            Autodesk.Civil.DatabaseServices.Surface myTIN = (Autodesk.Civil.DatabaseServices.Surface)ent_tin;

            List<AcDb.Entity> cols = new List<AcDb.Entity>();

            // Every structure in this list is visited once, in list order; output rows are sorted
            // later, so that order does not show in the report.
            List<Structure> col_str = get_vallevos();


            List<string> mes_label_txt = null;
            if (WithLabel)
            {
                mes_label_txt = get_List_Text("Укажите текст метки", true, true, false);
                // A null list means the prompt was abandoned, so nothing is computed or written.
                if (mes_label_txt == null) return;
            }



            // Totals for the final block. count_15 counts both VG types and count_20 both KL
            // types, although they print as ВГ-20 and КЛ-20.
            int count_081 = 0;
            int count_15 = 0;
            int count_20 = 0;

            int count_ind = 0;

            // us holds per-network totals that Add_UCH grows during the loop, so it must be
            // emptied before the first well.
            us.Clear();
            string res = sHeader();

            string cols_no_result = "";
            string cols_numbers = "";
            // A header row of 46 column indices, 0 to 45, separated by tabs, helps match the data
            // columns that follow.
            for (int i = 0; i < 46; i++)
                cols_numbers += i.ToString() + (char)9;
            res += cols_numbers + (char)10;//index

            // One report row per processed well, sorted before being appended to res.
            List<string> syr_list = new List<string>();

            // Rows only for wells whose type is not individual; these go to the positions file.
            List<string> list_cols_krim_krim = new List<string>();
            foreach (Structure cl in col_str)
            {
                AcDb.BlockReference i_have_tion = null;
                int i_have_ok = 0;
                string colID = NormTxt(cl.Name, '-');
                // After NormTxt, any "(1)" is removed and the ends trimmed. This ID is used both
                // for label matching and for output.
                colID = colID.Replace("(1)", "").Trim();



                //label 
                string label = "";
                bool ok_lab = false;
                if (WithLabel)
                {
                    foreach (string dd in mes_label_txt)
                    {
                        // This is a substring test and the first match wins, so ID "К-1" also
                        // matches a label containing "К-12" if that line comes first.
                        if (dd.IndexOf(colID) != -1)
                        {
                            label = dd;
                            break;
                        }
                    }
                    ok_lab = label != "";
                }
                else
                {
                    ok_lab = true;
                }



                if (ok_lab == false)
                {
                    // Wells without a label are only listed under the unprocessed heading at the
                    // end of the report; they get no row, circle or count.
                    cols_no_result += cl.Name + (char)10;
                }
                else
                {
                    // Only one or two connected pipes can give a computed type; any other count
                    // leaves the well individual.
                    int count = cl.ConnectedPipesCount;

                    List<string> output = new List<string>();

                    // Two blank tab-separated cells that fill one missing pipe slot.
                    string pust = " " + (char)9 + " " + (char)9;
                    int max_dn_index = 0;
                    // Returns the lowest invert in metres. It also fills output with per-pipe
                    // cells and sets max_dn_index for the depth and top-level calculations below.
                    double min_level = Get_Min_lotok(cl, ref output, ref max_dn_index, !isLook);

                    // The cast truncates toward zero, so 151.8507 m becomes 151850 mm.
                    int min_level_mm = (int)(min_level * 1000);

                    // Pads to four pipe slots, so a single-pipe well gets three fillers. With more
                    // than four pipes the loop does not run.
                    for (int i = 0; i < 4 - count; i++) output.Add(pust);


                    string jurn = "";
                    foreach (string tk in output) jurn += tk;


                    int koll_krish = 0;
                    int koll_glub = 0;
                    double high_over_colol = 9999;

                    // Covers are gathered only for vds2 (no template picked); the sewer types
                    // gather none and take the ground level from the surface below.
                    if (TypeColovec == null && vds2)
                    {
                        i_have_tion = FindMyCover(cl, cols_criteria);
                        // The block rotation is stored in radians and reported in degrees. The
                        // 9999 placeholder remains when no cover block is used.
                        if (i_have_tion != null) high_over_colol = i_have_tion.Rotation * 180 / Math.PI; else
                        {
                            // A well with no cover found is skipped entirely: it gets no row and
                            // no total, and it is not listed as unprocessed.
                            continue;
                        }
                    }

                    AcGe.Point3d point1 = new AcGe.Point3d();
                    AcGe.Point3d point2 = new AcGe.Point3d();

                    if (vds2 && i_have_tion != null)
                    {
                        // Both ground points come from the cover block sampled on the TIN.
                        getpointZem12(i_have_tion, ref point1, ref point2, myTIN);
                    }
                    else
                    {
                        // vds2 is the method parameter, so clearing it here holds for all later
                        // wells and makes the file name at the end positions_test_01.txt.
                        vds2 = false;
                        double h = 0;
                        getH_formSurface(out h, myTIN, cl.Position.X, cl.Position.Y);
                        point1 = point2 = new AcGe.Point3d(cl.Position.X, cl.Position.Y, h);
                    }
                    koll_krish = (int)(point1.Z * 1000);
                    koll_glub = (int)(point2.Z * 1000);


                    // Depth in millimetres from the first ground point to the invert, for example
                    // 154200 − 151850 = 2350.
                    int Glubin_kolodca_dd = koll_krish - min_level_mm;
                    // The same below the second ground point; without a cover both ground points are
                    // the surface at the well.
                    int Glubin_kolodcaStoc_dd = koll_glub - min_level_mm;




                    int typ_v_dwg_deferense_00_00 = 0;
                    int typ_v_dwg_deferense_0_0 = 0;
                    int typ_v_dwg_deferense_1_2 = 0;
                    // Mode 1 by default. Mode 2, set by vds2 or by "ДК" in the label, later
                    // switches the north, south, right and left flags all to "1", selects
                    // P10_15Plus and merges the two neck strings.
                    int typ_v_dwg_deferense_00_0 = 1;
                    if (vds2) typ_v_dwg_deferense_00_0 = 2;


                    // SelectTypeCol_2 fills these; only their first entries are used, as sr1 and
                    // sr2.
                    List<string> gr_1 = new List<string>();
                    List<string> gr_2 = new List<string>();

                    if (label != "")
                    {
                        if (label.IndexOf("ДК") != -1) typ_v_dwg_deferense_00_0 = 2;
                    }

                    string TYPE = TYPE_INDIV;
                    int helper_int = 0;
                    double Ang_R_sep_800 = 0;
                    int speek_all_dia = 388;
                    int speek_all_dia_O = 481;
                    int MAX_DIAM = 3030;
                    if (label != "" || typeK1)
                    {
                        if (count == 1)
                        {
                            // With typeK1 and no label, label is empty and IndexOf returns −1, so
                            // this branch is not taken.
                            if (label.IndexOf("Р") != -1)
                            {
                                TYPE = TYPE_VD_08;
                            }
                            else
                            {
                                AcDb.Entity tb_ = acad_Func.get_entByID(cl.get_ConnectedPipe(0));
                                // A single-pipe well passes its one pipe as both arguments to get
                                // its angle.
                                Ang_R_sep_800 = CalcAngel(cl, tb_ as Pipe, tb_ as Pipe);

                                int addh = 300;
                                // A larger allowance of 450 instead of 300 when the first ground
                                // point is above the second.
                                if (point1.Z > point2.Z) addh = 450;

                                TYPE = SelectTypeCol_2(Glubin_kolodca_dd, speek_all_dia, max_dn_index, MAX_DIAM, ref gr_1, ref typ_v_dwg_deferense_00_00, ref helper_int, ref i_have_ok, addh);
                                // The second call's result overwrites TYPE, so the type follows
                                // the second depth. Both calls share helper_int and i_have_ok by
                                // ref and fill separate neck lists.
                                TYPE = SelectTypeCol_2(Glubin_kolodcaStoc_dd, speek_all_dia_O, max_dn_index, MAX_DIAM, ref gr_2, ref typ_v_dwg_deferense_0_0, ref helper_int, ref i_have_ok, 100);

                            }

                        }
                    }
                    else
                    {
                        // Reached only with WithLabel and typeK1 both off, since labelled runs
                        // skip wells with empty labels; a single-pipe well is then KL_20 without
                        // any depth check.
                        if (count == 1) TYPE = TYPE_KL_20;

                    }

                    if (count == 2)
                    {
                        bool indivor = false;
                        AcDb.Entity tb_0 = acad_Func.get_entByID(cl.get_ConnectedPipe(0));
                        AcDb.Entity tb_1 = acad_Func.get_entByID(cl.get_ConnectedPipe(1));
                        string ss1235 = "";

                        // When ColsIndivid returns true, the well keeps the type it already has;
                        // otherwise it is sized by both depths as above.
                        if (!ColsIndivid(tb_0 as Pipe, tb_1 as Pipe, cl, ref indivor, ref typ_v_dwg_deferense_1_2, ref ss1235))
                        {
                            if (TYPE != TYPE_VD_08)
                            {
                                int addh = 300;
                                if (point1.Z > point2.Z) addh = 450;
                                Ang_R_sep_800 = CalcAngel(cl, tb_0 as Pipe, tb_1 as Pipe);
                                TYPE = SelectTypeCol_2(Glubin_kolodca_dd, speek_all_dia, max_dn_index, MAX_DIAM, ref gr_1, ref typ_v_dwg_deferense_00_00, ref helper_int, ref i_have_ok, addh);
                                TYPE = SelectTypeCol_2(Glubin_kolodcaStoc_dd, speek_all_dia_O, max_dn_index, MAX_DIAM, ref gr_2, ref typ_v_dwg_deferense_0_0, ref helper_int, ref i_have_ok, 100);
                            }
                        }
                    }

                    if (TYPE != TYPE_INDIV)
                    {
                        if (TypeColovec != null)
                        {
                            // Each typed well gets its own clone of the template, placed at the
                            // well.
                            i_have_tion = (AcDb.BlockReference)TypeColovec.Clone();
                            i_have_tion.Position = cl.Position;
                            // The block is turned to the pipe angle plus 180 degrees: 35.0 gives
                            // 215 degrees, about 3.752 radians. This value is also reported as the
                            // cover angle.
                            high_over_colol = Ang_R_sep_800 + 180;
                            double ppq3 = (double)((high_over_colol) * Math.PI / 180);
                            acadnet_Primitive_Rotate_blk(ref i_have_tion, ppq3, cl.Position);//повернуть блок
                            acad_Func.add_Ent(i_have_tion);
                        }
                        else
                        {
                        }
                    }
                    if (typeK1)
                    {
                        // The mapping comes after the cover placement but before counting, layers
                        // and output, so all of those show the 15 types.
                        if (TYPE == TYPE_KL_20) TYPE = TYPE_KL_15;
                        if (TYPE == TYPE_VG_20) TYPE = TYPE_VG_15;
                    }


                    int koll_krish_ef_d = 0;
                    int Issledovatelskij_dia = 400;
                    string Northon = "-";
                    string Southon = "-";

                    string Asphaltor_northon = "-";
                    string Asphaltor_southon = "-";

                    if (TYPE != TYPE_VD_08)
                    {

                        if (label == "")
                        {
                            Southon = "1";
                            Asphaltor_northon = "-";
                        }
                        else
                        {
                            // A label containing "green" swaps the two surface flags; the
                            // positions row then reads "green" instead of "asfalt".
                            if (label.IndexOf("green") != -1)
                            {
                                Southon = "-";
                                Asphaltor_northon = "1";
                            }
                            else
                            {
                                Southon = "1";
                                Asphaltor_northon = "-";
                            }
                        }

                    }


                    string helper_n5 = "-";
                    string helper_lod_handber = "0";
                    string helper_kvad_hactb = "0";
                    // Each type sets fixed table values and bumps one counter; an unknown type
                    // keeps the defaults declared above.
                    if (TYPE == TYPE_VD_08)
                    {
                        helper_kvad_hactb = "0";
                        Issledovatelskij_dia = 140;
                        koll_krish_ef_d = 1650;
                        helper_n5 = "1000";
                        Asphaltor_southon = "1";
                        count_081++;
                    }
                    if (TYPE == TYPE_KL_20)
                    {
                        helper_kvad_hactb = "1,04";
                        helper_lod_handber = "1,8";
                        koll_krish_ef_d = 3260;
                        Issledovatelskij_dia = 810;
                        helper_n5 = "2200";
                        count_20++;
                    }
                    if (TYPE == TYPE_VG_20)
                    {
                        helper_kvad_hactb = "0,92";
                        helper_lod_handber = "1,8";
                        Issledovatelskij_dia = 360;
                        koll_krish_ef_d = 2130;
                        helper_n5 = "2200";
                        count_15++;
                    }
                    if (TYPE == TYPE_KL_15)
                    {

                        helper_kvad_hactb = "1,04";
                        helper_lod_handber = "1,8";
                        koll_krish_ef_d = 3260;
                        Issledovatelskij_dia = 810;
                        helper_n5 = "1600";
                        count_20++;
                    }
                    if (TYPE == TYPE_VG_15)
                    {
                        helper_kvad_hactb = "0,92";
                        helper_lod_handber = "1,8";
                        Issledovatelskij_dia = 360;
                        koll_krish_ef_d = 2130;
                        helper_n5 = "1600";
                        count_15++;
                    }
                    if (TYPE == TYPE_INDIV) count_ind++;



                    // Depth plus the type's value set above; with KL_20 at 2350 mm this is 2350 +
                    // 810 = 3160.
                    int odersit = Glubin_kolodca_dd + Issledovatelskij_dia;

                    // For the 20 types this replaces the SelectTypeCol_2 value: 3160 − 3260 =
                    // −100, clamped to 0 on the next line. The clamp applies to every type.
                    if (TYPE == TYPE_KL_20) typ_v_dwg_deferense_00_00 = odersit - koll_krish_ef_d;
                    if (TYPE == TYPE_VG_20) typ_v_dwg_deferense_00_00 = odersit - koll_krish_ef_d;
                    if (typ_v_dwg_deferense_00_00 < 0) typ_v_dwg_deferense_00_00 = 0;
                    //kamer
                    if (TYPE == TYPE_KL_20)
                    {
                        // This must come after the lines above, which used the unadjusted odersit.
                        // KL_20 then reports depth minus max_dn_index plus 810.
                        int rep = Glubin_kolodca_dd - max_dn_index;
                        odersit = rep + Issledovatelskij_dia;
                    }





                    string sr1 = "";
                    string sr2 = "";
                    try
                    {
                        // An empty neck list leaves sr1 or sr2 empty instead of failing the well.
                        sr1 = gr_1[0];
                    }
                    catch
                    {

                    }
                    try
                    {
                        sr2 = gr_2[0];
                    }
                    catch
                    {

                    }



                    if (typ_v_dwg_deferense_00_0 == 2)
                    {
                        Northon = "1";
                        Southon = "1";
                    }

                    string Right_rast = "-";
                    string Left_rast = "-";
                    if (TYPE == TYPE_VD_08)
                    {
                        Right_rast = "1";
                    }
                    else
                    {
                        Left_rast = "1";
                    }

                    if (typ_v_dwg_deferense_00_0 == 2)
                    {
                        Right_rast = "1";
                        Left_rast = "1";
                    }



                    // Depth less 350 mm shown in metres with two decimals in the current culture:
                    // 2350 becomes 2.00, or 2,00 under a comma culture.
                    double gggsss = Glubin_kolodca_dd - 350;



                    string deuuuuh_5 = string.Format("{0:#0.00}", (double)(gggsss / 1000.0));

                    string Io_standart_6 = "-";
                    string Ii_standart_7 = "-";
                    if (TYPE == TYPE_KL_20) Io_standart_6 = "1";
                    if (TYPE == TYPE_VG_20) Ii_standart_7 = "1";


                    string P5_15plus = "-";
                    string P10_15Plus = "-";
                    if (typ_v_dwg_deferense_00_0 == 2) P10_15Plus = "1"; else P5_15plus = "1";


                    // Any "+" in the neck strings becomes "," before STD_GORLOVINA formats them.
                    string P5_15plus_2010f = STD_GORLOVINA(sr1.Replace("+", ","));
                    string P10_15Plus_2010f = STD_GORLOVINA(sr2.Replace("+", ","));

                    string rose_perest = "";
                    if (typ_v_dwg_deferense_00_0 == 2)
                    {
                        // Each merge may fail on its own; a failure keeps the earlier value of its
                        // target string.
                        try { rose_perest = GorlUnion_Str(P5_15plus_2010f, P10_15Plus_2010f); } catch { }
                        try { P5_15plus_2010f = GorlUnion(P5_15plus_2010f, P10_15Plus_2010f); } catch { }
                    }

                    if (TYPE != TYPE_INDIV)
                    {
                        string pk_t = "ПК-20";
                        double poziiya_do_verha = min_level;
                        double help_double = 0.54;
                        // KL types report invert − 0.54 m + max_dn_index in metres; for example
                        // 151.85 − 0.54 + 0.4 = 151.71, written as 151710.
                        if (TYPE == TYPE_KL_20) poziiya_do_verha = min_level - help_double + (max_dn_index / 1000.0);
                        if (TYPE == TYPE_KL_15) poziiya_do_verha = min_level - help_double + (max_dn_index / 1000.0);
                        if (TYPE == TYPE_KL_15) pk_t = "ПК-15";
                        if (TYPE == TYPE_VG_15) pk_t = "ПК-15";
                        if (TYPE == TYPE_VG_15) poziiya_do_verha = min_level - 0.4;

                        // Zeroed so the subtraction from the top level in the row below has no
                        // effect.
                        helper_int = 0;
                        // A tab-separated positions row. rose_perest is joined to the depth text
                        // with no tab between them. deuuuuh_5 is already a string, so its
                        // "{0:00.0}" format leaves it unchanged and only the comma replace
                        // applies. Coordinates and levels are written in millimetres, rounded to
                        // whole numbers.
                        list_cols_krim_krim.Add(cl.NetworkName + (char)9 + colID + (char)9 + TYPE + (char)9 + pk_t + (char)9 + rose_perest + string.Format("{0:00.0}", deuuuuh_5).Replace(".", ",") + (char)9 + string.Format("{0:00000}", cl.Position.Y * 1000) + (char)9 + string.Format("{0:00000}", cl.Position.X * 1000) + (char)9 + string.Format("{0:00000}", min_level * 1000) + (char)9 +
                            string.Format("{0:00.0}", Ang_R_sep_800).Replace(".", ",") + (char)9 + string.Format("{0:00000}", (poziiya_do_verha) * 1000 - helper_int) + (char)9 +
                            string.Format("{0:00000}", i_have_ok) + (char)9 + string.Format("{0:00000}", point1.Z * 1000) + (char)9 + string.Format("{0:00.0}", high_over_colol).Replace(".", ",") + (char)9 + (Asphaltor_northon == "1" ? "green" : "asfalt") + (char)9 +
                            string.Format("{0:00000}", point2.Z * 1000));
                    }




                    // The report row's columns follow the order of the 46-index header. No tab is
                    // added after P5_15plus_2010f, so the contents of that string decide how the
                    // later columns line up.
                    string jurn_import = cl.NetworkName + (char)9 +
                           colID + (char)9 +
                    "||" + (char)9 +
                    TYPE + (char)9 +
                    odersit + (char)9 +
                    helper_n5 + (char)9 +
                    Glubin_kolodca_dd + (char)9 +
                    koll_krish_ef_d + (char)9 +
                    typ_v_dwg_deferense_00_00 + (char)9 +
                    helper_lod_handber + (char)9 +
                    helper_kvad_hactb + (char)9 +
                    Io_standart_6 + (char)9 +
                    Ii_standart_7 + (char)9 +
                    P5_15plus + (char)9 +
                    P10_15Plus + (char)9 +
                    P5_15plus_2010f +
                    Northon + (char)9 +
                    Southon + (char)9 +
                    Asphaltor_northon + (char)9 +
                    Asphaltor_southon + (char)9 +
                    Right_rast + (char)9 +
                    Left_rast + (char)9 +
                    deuuuuh_5;


                    if (xxx == false)
                    {
                        // Appends the four pipe slots, the ColsIndivid value, the pipe count,
                        // levels in metres, coordinates in metres and millimetres, the angle and
                        // i_have_ok.
                        jurn_import = jurn_import + (char)9 +
                            jurn + typ_v_dwg_deferense_1_2.ToString() + (char)9 + count.ToString() + (char)9 +
                            string.Format("{0:000.00}", min_level) + (char)9 +
                            string.Format("{0:000.00}", point1.Z) + (char)9 +
                            string.Format("{0:000.#}", cl.Position.X) + (char)9 +
                            string.Format("{0:000.#}", cl.Position.Y) + (char)9 +
                            string.Format("{0:00000}", cl.Position.Y * 1000) + (char)9 +
                            string.Format("{0:00000}", cl.Position.X * 1000) + (char)9 +
                            string.Format("{0:00.0}", Ang_R_sep_800) + (char)9 +
                            string.Format("{0:00000}", i_have_ok);
                    }

                    syr_list.Add(jurn_import);

                    // Adds this well's type to the per-network totals in us that are printed
                    // later.
                    Add_UCH(cl.NetworkName, TYPE);
                    //графика
                    double unit = 1;
                    if (TYPE == TYPE_VD_08) unit = 0.5;
                    if (TYPE != TYPE_INDIV)
                    {
                        // Individual wells get no circle; typed wells get radius 1, or 0.5 for
                        // VD_08, drawn at zero elevation on a layer named after the network and
                        // type.
                        AcDb.Circle ss = new AcDb.Circle() { Radius = unit, Center = new AcGe.Point3d(cl.Position.X, cl.Position.Y, 0) };
                        ss.Layer = acad_Func.acadnet_Add_laeyer(cl.NetworkName + '_' + TYPE);
                        ss.ColorIndex = 40;
                        acad_Func.add_Ent(ss);
                    }

                }

            }
            string fileName = obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true) + @"\positions_test_01.txt";

            // Depends on vds2 after the loop; clearing it during the loop leads to the first file
            // instead.
            if (vds2) fileName = obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true) + @"\positions_test_02.txt";

            // csv is shared state reset here; each sorted row is passed to v, and whatever v
            // leaves in csv is written in the Windows Cyrillic code page.
            csv = new StringBuilder();
            list_cols_krim_krim.Sort();
            list_cols_krim_krim.ForEach(v);
            File.WriteAllText(fileName, csv.ToString(), Encoding.GetEncoding(1251));



            syr_list.Sort();
            foreach (string bg in syr_list) res += bg + (char)10;

            res += (char)10;
            //Итоги по участкам
            foreach (UCH_SUMM ii in us) res += ii.Name + (char)9 + (char)10 +
                TYPE_INDIV + (char)9 + ii.indv.ToString() + (char)10 +
                TYPE_KL_20 + (char)9 + ii.kl20.ToString() + (char)10 +
                TYPE_VG_20 + (char)9 + ii.vg20.ToString() + (char)10 +
                TYPE_VD_08 + (char)9 + ii.vd08.ToString() + (char)10;

            res += (char)10;

            res += "_______________________________________" + (char)10 + "индивид." + (char)9 + count_ind.ToString() + (char)10 +
                         "ВД-8" + (char)9 + count_081.ToString() + (char)10 +
                         "ВГ-20" + (char)9 + count_15.ToString() + (char)10 +
                         "КЛ-20" + (char)9 + count_20.ToString() + (char)10;

            res += "Колодцы не были обработаны программой: " + (char)9 + (cols_no_result == "" ? " таковых нет" : cols_no_result);




            // The message box is modal, so the clipboard is filled only after the user closes it.
            System.Windows.Forms.MessageBox.Show("Расчет завершен. Результат в буфере обмена Вашего компьютера.");
            System.Windows.Forms.Clipboard.SetText(res);



        }

        /// <summary>
        /// Maps a diameter to a template slot and returns a clone; 1220 and 1020 reuse the 1200 and
        /// 1000 slots, so 738 gives tt[4]. Any other value, or a too-short or null array whose
        /// failure is caught, returns null.
        /// </summary>
        Autodesk.Civil.DatabaseServices.Pipe SelectT(int d, Pipe[] tt)
        {

            try
            {
                if (d == 80) return (Autodesk.Civil.DatabaseServices.Pipe)tt[0].Clone();
                if (d == 400) return (Autodesk.Civil.DatabaseServices.Pipe)tt[1].Clone();
                if (d == 500) return (Autodesk.Civil.DatabaseServices.Pipe)tt[2].Clone();
                if (d == 630) return (Autodesk.Civil.DatabaseServices.Pipe)tt[3].Clone();
                if (d == 738) return (Autodesk.Civil.DatabaseServices.Pipe)tt[4].Clone();
                if (d == 800) return (Autodesk.Civil.DatabaseServices.Pipe)tt[5].Clone();
                if (d == 1000) return (Autodesk.Civil.DatabaseServices.Pipe)tt[6].Clone();
                if (d == 1200) return (Autodesk.Civil.DatabaseServices.Pipe)tt[7].Clone();
                if (d == 1400) return (Autodesk.Civil.DatabaseServices.Pipe)tt[8].Clone();
                if (d == 1220) return (Autodesk.Civil.DatabaseServices.Pipe)tt[7].Clone();
                if (d == 1020) return (Autodesk.Civil.DatabaseServices.Pipe)tt[6].Clone();
            }
            catch
            {
            }
            return null;
        }

        public void ClonePipe(Pipe t, ref Pipe res)
        {

            // Only an empty target is filled, so the first pipe cloned into res is kept. A null
            // source or a failed clone leaves res unchanged.
            if (res != null) return;
            try
            {
                if (t != null)
                {
                    Autodesk.Civil.DatabaseServices.Pipe g_c = (Autodesk.Civil.DatabaseServices.Pipe)t.Clone();
                    if (g_c != null)
                    {
                        res = g_c;
                        return;
                    }
                }
            }
            catch
            {

            }

        }
        //команда построения горизонтали

        [CommandMethod("PSM_CIVIL_HORIZONTALI")]
        public static void PSM_COMM_CIVIL_HORIZONTALI()
        {

            // Prompts for a surface and extracts contours from it.
            bool get = false;
            AcDb.Entity v;
            AcDb.ObjectId id = get_ent("Укажите поверхность-tin", out get, out v);

            if (v == null) return;
            if (!(v is Autodesk.Civil.DatabaseServices.Surface)) return;
            // The check above admits any Civil surface, but this cast needs a TinSurface; any
            // other surface kind raises an InvalidCastException.
            TinSurface myTIN = (TinSurface)v;
            AcDb.ObjectIdCollection idc = new AcDb.ObjectIdCollection();


            double minorInt = 0.1;
            // Contours are extracted at an interval of 0.1 drawing units of elevation.
            idc = myTIN.ExtractContours(minorInt);

        }







        /// <summary>
        /// Builds and shows a modal one-line input dialog. value fills the box and receives its
        /// text whether the user presses OK or Cancel; callers must check the returned result.
        /// </summary>
        public static DialogResult InputBox(string title, string promptText, ref string value)
        {
            Form form = new Form();
            System.Windows.Forms.Label label = new System.Windows.Forms.Label();
            TextBox textBox = new TextBox();
            Button buttonOk = new Button();
            Button buttonCancel = new Button();

            form.Text = title;
            label.Text = promptText;
            textBox.Text = value;

            buttonOk.Text = "OK";
            buttonCancel.Text = "Отмена";
            buttonOk.DialogResult = DialogResult.OK;
            buttonCancel.DialogResult = DialogResult.Cancel;

            label.SetBounds(9, 18, 372, 13);
            textBox.SetBounds(12, 36, 372, 20);
            buttonOk.SetBounds(228, 72, 75, 23);
            buttonCancel.SetBounds(309, 72, 75, 23);

            label.AutoSize = true;
            textBox.Anchor = textBox.Anchor | AnchorStyles.Right;
            buttonOk.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            buttonCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;

            form.ClientSize = new System.Drawing.Size(396, 107);
            form.Controls.AddRange(new Control[] { label, textBox, buttonOk, buttonCancel });
            // The width grows to fit a long prompt, but is never less than 300.
            form.ClientSize = new System.Drawing.Size(Math.Max(300, label.Right + 10), form.ClientSize.Height);
            form.FormBorderStyle = FormBorderStyle.FixedDialog;
            form.StartPosition = FormStartPosition.CenterScreen;
            form.MinimizeBox = false;
            form.MaximizeBox = false;
            form.AcceptButton = buttonOk;
            form.CancelButton = buttonCancel;

            DialogResult dialogResult = form.ShowDialog();
            value = textBox.Text;
            return dialogResult;
        }


        public static AcDb.ObjectId GetViewID(Alignment trs)
        {
            // Returns the first profile view of the alignment, or a default ObjectId when there is
            // none.
            foreach (AcDb.ObjectId vId in trs.GetProfileViewIds())
            {
                return vId;
            }
            return new AcDb.ObjectId();

        }

        //УНИВЕРСАЛЬНАЯ КОМАНДА
        public static bool getProfil_fragment_Name(string fragment_Name, Alignment trs, AcDb.Transaction tr, ref AcDb.ObjectId retID, ref  Profile ProfObj)
        {
            // Finds the first profile whose name contains the fragment, in the alignment's own
            // order. The profile is opened for read in the caller's transaction, so ProfObj is
            // usable only while that transaction is open.
            foreach (AcDb.ObjectId itms in trs.GetProfileIds())
            {
                Profile oh_my_ACCRUES = (Profile)tr.GetObject(itms, AcDb.OpenMode.ForRead);
                if (oh_my_ACCRUES != null)
                    if (oh_my_ACCRUES.Name.IndexOf(fragment_Name) != -1)
                    {
                        ProfObj = oh_my_ACCRUES;
                        retID = itms;
                        return true;
                    }
            }
            return false;

        }

    }
}
