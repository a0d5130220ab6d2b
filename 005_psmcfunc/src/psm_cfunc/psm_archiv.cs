/*
 * Holds groups of file-backed named polygon sets, and chooses a standard beam from two heights
 * while placing five axis points along a route. It also reads and writes a construction database
 * as XML through a shared global, deep-copies a route, and buckets triangles into a grid of square
 * cells. Calculate_Beam builds the axis array and delegates the beam choice to CreateBeam, which
 * builds each Beam through the height constructor. psm_db_Manager.open must run before anything
 * reads Global.PS_DB_CS, and save writes back whatever that global then holds. The triangle index
 * writes into the shared psm_Vars.LocalRange grid, and the cells it creates persist between calls.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Diagnostics;
using System.Text;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.IO;
using System.Xml;
using System.Text.RegularExpressions;

using obmevel.psm_knl;
using Process = System.Diagnostics.Process;
using Color = System.Drawing.Color;
using Rectangle = System.Drawing.Rectangle;
using Pen = System.Drawing.Pen;
using Group = Autodesk.AutoCAD.DatabaseServices.Group;
using Database = Autodesk.AutoCAD.DatabaseServices.Database;
using Circle = Autodesk.AutoCAD.DatabaseServices.Circle;
using Autodesk.AutoCAD.Geometry;
using milevo;
using obmevel.psm_knl.psm_Kernel;
using obmevel.psm_knl.psm_Global;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;

namespace psm_cfunc
{
    //-------------------------------------------------------------------------
    //-------------------------------------------------------------------------
    public class Groupe_Povs
    {
        /// <summary>
        /// Kind of the group; nothing here reads it.
        /// </summary>
        public int Type;
        public List<Data_LandXML> Sources;

        public Groupe_Povs(int type)
        {
            Type = type;
            Sources = new List<Data_LandXML>();
        }

        /// <summary>
        /// Clears Active on every polygon of every source, so callers can mark a fresh selection
        /// afterwards.
        /// </summary>
        public void ResetActive()
        {
            foreach (Data_LandXML item in Sources)
            {
                foreach (psm_local_povs pov in item.Povs)
                {
                    pov.Active = false;
                }
            }
        }

        ~Groupe_Povs()
        {
            Sources.Clear();
            Sources = null;
        }
    }
    public class Data_LandXML
    {
        public int User_Select_Count;
        public string FileName;
        public List<psm_local_povs> Povs;

        public Data_LandXML(string File)
        {
            FileName = File;
            Povs = new List<psm_local_povs>();
        }

        ~Data_LandXML()
        {
            Povs.Clear();
            Povs = null;
        }
    }

    //-------------------------------------------------------------------------
    public class psm_local_povs
    {
        /// <summary>
        /// Per-polygon selection flag, separate from Active, which ResetActive clears.
        /// </summary>
        public bool user_Select;
        public string Name;
        public GraphicsPath Path;
        public GraphicsPath Path_HOR;
        public piket Range;
        /// <summary>
        /// Both lists are created empty by the constructor and filled elsewhere.
        /// </summary>
        public arrPikets piks;
        public arrPikets trgs;
        public Data_LandXML parentLandXML;
        public bool Active = false;
        public Pen penActive = new Pen(Color.Magenta);
        public Pen penIclPro = new Pen(Color.Orange);

        public psm_local_povs(String name, Data_LandXML parent)
        {
            trgs = new arrPikets();
            piks = new arrPikets();
            Name = name;
        }
        ~psm_local_povs()
        {
            trgs.Clear();
            piks.Clear();
            trgs = null;
            piks = null;
        }
    }
    //-------------------------------------------------------------------------
    //-------------------------------------------------------------------------
    public class Beam
    {
        public int Num { get; set; }
        public int Len { get; set; }
        public int H { get; set; }
        public int W { get; set; }
        public int fbs { get; set; }
        public double dob { get; set; }

        private char del = ':';
        /// <summary>
        /// Captured once per instance, so a Beam parses and prints with the culture in effect when
        /// it was created.
        /// </summary>
        private string dsep = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;

        /// <summary>
        /// Derives the filler count from the total height. Example: ht = 2.5, hb = 200 gives p =
        /// 2.5 - 0.2 - 0.15 = 2.15, fbs = trunc(2.15 / 0.6) = 3, dob = 2.15 - 1.8 = 0.35. Width
        /// defaults to 500.
        /// </summary>
        public Beam(int n, int L, int hb, double ht, int w = 500)
        {
            Num = n;
            Len = L;
            H = hb;
            W = w;
            double p = ht - hb / 1000.0 - 0.15;
            fbs = (int)Math.Truncate(p / 0.6);
            dob = p - fbs * 0.6;
        }

        /// <summary>
        /// Parses the six colon-separated fields in the order ToString writes them, so the two
        /// round-trip.
        /// </summary>
        public Beam(string s)
        {
            try
            {
                string[] ss = s.Split(del);
                Num = Convert.ToInt32(ss[0]);
                Len = Convert.ToInt32(ss[1]);
                H = Convert.ToInt32(ss[2]);
                W = Convert.ToInt32(ss[3]);
                fbs = Convert.ToInt32(ss[4]);
                // Commas become dots and dots become the culture separator, so either separator in
                // the text parses under any culture.
                dob = Convert.ToDouble(ss[5].Replace(",", ".").Replace(".", dsep));
            }
            catch
            {
                // Any parse failure, including fewer than six fields, leaves H at 0 as a failure
                // marker; fields parsed before the failing one keep their values.
                H = 0;
            }
        }

        public override string ToString()
        {
            return Num.ToString() + del.ToString() + Len.ToString() + del.ToString() + H.ToString() + del.ToString() + W.ToString() + del.ToString() + fbs.ToString() + del.ToString() + dob.ToString().Replace(",", ".").Replace(".", dsep);
        }
    }
    //-------------------------------------------------------------------------
    public static class psm_contructions_elements
    {
        /// <summary>
        /// Returns null without touching axes when auto calculation is not "Да", the project
        /// diameter exceeds 350 or the column is hidden. Otherwise axes is replaced by a new
        /// five-point array.
        /// </summary>
        public static Beam Calculate_Beam(Communic t, ref piket[] axes)
        {
            // рассчет перемычки для теплого объекта
            if (t.AutoCalcBeam != "Да") return null;

            if (t.GetProjectDia() > 350) return null;
            if (!t.IsColVis()) return null;
            DataColdec c = t.GetRightCol();
            double zem = c.TopZem();
            // Diameter is halved and divided by 1000, the same scale the beam length gets below.
            double cDia = c.cDia / 2000.0;
            double x0 = t.AXE.GetBase().x; // положение центра правой колодцы на трассе

            piket[] prevAxes = axes;
            axes = new piket[5];
            // The left column's half diameter is added only when that column is visible.
            double tmp_offset = t.IsColVis(false) ? t.dtColLeft.cDia / 2000.0 : 0;
            axes[4] = t.AXE.pGetCurrentH(t.AXE.x + tmp_offset); // для стыковки линейки
            axes[1] = t.AXE.pGetCurrentH(x0 - cDia); // центр колодца правая сторона

            // fDia ends as the larger of the future and project half diameters. Example: future
            // 500 and project 300 give fDia = 0.25, pDia = 0.15 and delta 0.1. A smaller future
            // diameter gives a negative delta, which raises the points instead.
            double fDia = 0;
            if (t.prFut != null) fDia = t.prFut.GetDF() / 2000.0;
            double pDia = t.GetProjectDia() / 2000.0;
            double pDiaFutDelta = fDia > 0 ? fDia - pDia : 0;
            fDia = Math.Max(pDia, fDia);

            // axes[1] must be computed before this line, because its height is the ground
            // reference for both CreateBeam inputs.
            double zemH = axes[1].H1.H;
            double bcHeigh = axes[1].H1.H + 2 * fDia;
            double hd = zemH - c.cDno;
            double htz = zem - bcHeigh;
            // CreateBeam can return null when the height falls outside every range; the caller's
            // array is then restored and null is returned.
            Beam temp_beam = CreateBeam(hd, htz);// for absolute height
            if (temp_beam == null) { axes = prevAxes; return null; }
            // axes[0] and axes[3] depend on the chosen beam length, so they are placed only after
            // CreateBeam succeeds.
            axes[0] = t.AXE.pGetCurrentH(x0 - cDia - (temp_beam.Len / 1000.0)); //не срезка и не подборка

            // Example: a 200 beam height gives dl = 0.15 + 0.2 = 0.35 past the beam end.
            double dl = 0.15 + temp_beam.H / 1000.0;
            axes[3] = t.AXE.pGetCurrentH(x0 - cDia - (temp_beam.Len / 1000.0) - dl); //линейка за колодцем

            axes[2] = t.AXE.pGetCurrentH(x0 - cDia - 0.3); // ось перемычки

            // Shifts all five heights by the diameter difference, so the points follow the larger
            // future pipe.
            if (pDiaFutDelta != 0)
            {
                for (int i = 0; i < axes.Length; i++) axes[i].H1.H -= pDiaFutDelta;
            }

            return temp_beam;
        }
        /// <summary>
        /// With htr up to 2.0, ht alone picks one of five bands, and any ht at or below 1.95, even
        /// a negative one, gives beam 5. Above 2.0, each htr band accepts one matching ht band.
        /// Example: htr = 1.5, ht = 2.5 falls in (1.95, 2.95] and gives Beam(4, 3500, 200, 2.5).
        /// </summary>
        public static Beam CreateBeam(double ht, double htr)
        {
            // ht - высота доступа к колодцу
            // htr - высота трассы
            if (htr <= 2.0)
            {
                if (ht <= 0.2 + 1.75)   return new Beam(5, 2500, 200, ht);
                if (ht > 0.2 + 1.75 && ht <= 0.2 + 2.75)    return new Beam(4, 3500, 200, ht);
                if (ht > 0.2 + 2.75 && ht <= 0.2 + 3.85)    return new Beam(3, 5000, 300, ht);
                if (ht > 0.2 + 3.85 && ht <= 0.2 + 4.95)    return new Beam(2, 6000, 400, ht);
                if (ht > 0.2 + 4.95 && ht <= 0.2 + 6.45)    return new Beam(1, 7500, 400, ht);
                // ht above 6.65 has no beam.
                return null;
            }
            else
            {
                if (htr > 2.0 && htr <= 3.0 && ht >= 1.15 && ht <= 2.05)   return new Beam(9, 2500, 300, ht);
                if (htr > 3.0 && htr <= 4.0 && ht > 2.05 && ht <= 3.10)   return new Beam(6, 4000, 350, ht);
                if (htr > 4.0 && htr <= 5.0 && ht > 3.10 && ht <= 4.10)   return new Beam(6, 5500, 350, ht);
                if (htr > 5.0 && htr <= 6.0 && ht >= 4.10 && ht <= 5.15)   return new Beam(6, 6500, 400, ht);
               // A mismatched htr/ht pair, or htr above 6.0, returns null, and Calculate_Beam then
               // restores the caller's axes.
               return null;
            }
        }
    }
    internal class psm_data_connect
    {
        public psm_data_connect()
        {
        }
    }
    public static class psm_db_Manager
    {
        public static String fileName()
        {
            // The database lives in RESOURCES under the application's work path.
            string app_patch = psm_function_system._sys_GetAppPathWork() + "\\RESOURCES\\";
            return app_patch + "psm_constr.xml";
        }

        /// <summary>
        /// FileMode.Create truncates an existing file before writing Global.PS_DB_CS in code page
        /// 1251.
        /// </summary>
        public static void save()
        {
            System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(typeof(psm_DataBase_contruction));
            using (var fs = new System.IO.FileStream(fileName(), System.IO.FileMode.Create))
            {
                System.Xml.XmlTextWriter x = new XmlTextWriter(fs, Encoding.GetEncoding(1251));
                serializer.Serialize(x, Global.PS_DB_CS);
            }
        }

        /// <summary>
        /// OpenOrCreate makes an empty file when none exists; deserializing it throws and lands in
        /// the catch. The catch shows the message, guarantees a non-null global and still returns
        /// true. False comes back only when deserialization yields null without an exception.
        /// </summary>
        public static bool open()
        {
            bool tmp = false;
            try
            {
                System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(typeof(psm_DataBase_contruction));
                using (var fs = new System.IO.FileStream(fileName(), System.IO.FileMode.OpenOrCreate))
                {
                    System.Xml.XmlTextReader x = new System.Xml.XmlTextReader(fs);
                    // DTD processing is prohibited and no resolver is set, so the reader does not
                    // load external entities.
                    x.DtdProcessing = DtdProcessing.Prohibit;
                    x.XmlResolver = null;
                    Global.PS_DB_CS = (psm_DataBase_contruction)serializer.Deserialize(x);
                    tmp = Global.PS_DB_CS != null;
                }
            }
            catch (Exception e)
            {
                MessageBox.Show ("Ошибка 778 "+e.Message);
                if(Global.PS_DB_CS == null) Global.PS_DB_CS = new psm_DataBase_contruction();
               tmp = true;
           }
            return tmp;
        }
    }
    [Serializable()]
    public class psm_DataBase_contruction
    {
        public List<psm_SolGroupe> Groups { get; set; }

        public psm_DataBase_contruction()
        {
            // XmlSerializer calls this parameterless constructor before filling properties, so
            // Groups is never null after loading.
            if (Groups == null) Groups = new List<psm_SolGroupe>();
        }
    }
    [Serializable()]
    public class psm_SolGroupe
    {
        /// <summary>
        /// Exact set lookup with the default case-sensitive comparer. NetWorkName must be non-null,
        /// and the parameterless constructor used by deserialization leaves it null until the set
        /// is read.
        /// </summary>
        public bool isUsedForSolution(string typeComm)
        {
            return NetWorkName.Contains(typeComm);
        }

        public HashSet<String> NetWorkName { get; set; }
        public String GName { get; set; }
        public List<Psm_User_Contructor> solutions { get; set; }
        public psm_SolGroupe() { }

        public psm_SolGroupe(String Name, String NetType)
        {
            NetWorkName = new HashSet<String>();
            NetWorkName.Add(NetType);
            GName = Name;
        }
        /// <summary>
        /// solutions must be assigned before Add or Remove, since neither constructor creates the
        /// list.
        /// </summary>
        public void Add(Psm_User_Contructor sol)
        {
            solutions.Add(sol);
        }
        public void Remove(Psm_User_Contructor sol)
        {
            solutions.Remove(sol);
        }
    }
    [Serializable()]
    public class Psm_User_Contructor
    {
        public List<Vallevo_Izdelie> maters { get; set; }
        public String SName { get; set; }
        public Psm_User_Contructor()
        {
        }
        public Psm_User_Contructor(String Name, List<Vallevo_Izdelie> _maters)
        {
            SName = Name;
            // Keeps the caller's list itself, so later changes to that list show up here.
            maters = _maters;
        }
    }
    public static class psm_funct
    {
        /// <summary>
        /// Deep copy by a binary round trip through memory; every object reachable from trs must be
        /// serializable. The ref parameter is never reassigned.
        /// </summary>
        public static Trassa copyObj(ref Trassa trs)
        {
            using (System.IO.MemoryStream ms = new System.IO.MemoryStream())
            {
                System.Runtime.Serialization.Formatters.Binary.BinaryFormatter bf = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
                bf.Serialize(ms, trs);
                // Rewinds the stream so Deserialize reads from the start of what was just written.
                ms.Position = 0L;
                return (Trassa)bf.Deserialize(ms);
            }
        }
    }
    public static class psm_piket_function
    {
        /// <summary>
        /// For each triangle, takes its rectangle from ClientRect(1) and turns both corners into
        /// cell numbers by flooring coordinate / s. It shifts them by indexRange to grid indices,
        /// then tests every cell in that inclusive range and adds the triangle to the list chosen
        /// by typeZem (0 to 3). Any other typeZem adds nothing. Example: s = 10, x = 25 gives cell
        /// 2; with indexRange.x = 1 that is ix = 1, whose cell origin is (1 + 1) * 10 = 20.
        /// </summary>
        public static void index_Add_Treang_LocalSpace(ref arrPikets trgs, int typeZem, bool testshow)
        {
            int s = psm_Vars.SizeLocal;
            foreach (piket o in trgs)
            {
                piket o2 = o.ClientRect(1);
                piket rnow = new piket(Math.Floor(o2.x / s), Math.Floor(o2.y / s), null, null);
                piket rbase = new piket(Math.Floor(o2.GetBase().x / s), Math.Floor(o2.GetBase().y / s), null, null);
                piket db = new piket(rbase.x - psm_Vars.indexRange.x, rbase.y - psm_Vars.indexRange.y, null, null);
                // dr carries the low cell as its coordinates and the high cell, db, as its base;
                // the loops below run between the two.
                piket dr = new piket(rnow.x - psm_Vars.indexRange.x, rnow.y - psm_Vars.indexRange.y, null, null, db);

                // цикл внутри локального пространства колодцев
                for (int ix = (int)dr.x; ix <= (int)dr.GetBase().x; ix++)
                {
                    for (int iy = (int)dr.y; iy <= (int)dr.GetBase().y; iy++)
                    {

                        // Cells are created lazily at their world origin. Only the list for the
                        // current typeZem is cleared, so the other lists of an existing cell keep
                        // earlier contents.
                        if (psm_Vars.LocalRange[ix, iy] == null)
                        {
                            piket ofstTmp = new piket((psm_Vars.indexRange.x + ix) * s, (psm_Vars.indexRange.y + iy) * s, null, null);
                            psm_Vars.LocalRange[ix, iy] = new LocalRect(ofstTmp);
                            // если локальный квадрат не существует то здесь его создать 
                            if (typeZem == 0) (psm_Vars.LocalRange[ix, iy].eTrg as arrPikets).Clear();
                            if (typeZem == 1) (psm_Vars.LocalRange[ix, iy].pTrg as arrPikets).Clear();
                            if (typeZem == 2) (psm_Vars.LocalRange[ix, iy].gTrg as arrPikets).Clear();
                            if (typeZem == 3) (psm_Vars.LocalRange[ix, iy].iTrg as arrPikets).Clear();
                        }
                        // Builds the cell square from its origin to origin + s, so the exact
                        // triangle/square test can skip cells that only the bounding rectangle
                        // touches.
                        piket tmp = new piket(psm_Vars.LocalRange[ix, iy].pos.x, psm_Vars.LocalRange[ix, iy].pos.y, null, null);
                        tmp.Add(new piket(tmp.x + s, tmp.y + s, null, null));
                        if (o.UnionRectAndTrg(tmp, s))
                        {
                            if (typeZem == 0) (psm_Vars.LocalRange[ix, iy].eTrg as arrPikets).Add(o);
                            if (typeZem == 1) (psm_Vars.LocalRange[ix, iy].pTrg as arrPikets).Add(o);
                            if (typeZem == 2) (psm_Vars.LocalRange[ix, iy].gTrg as arrPikets).Add(o);
                            if (typeZem == 3) (psm_Vars.LocalRange[ix, iy].iTrg as arrPikets).Add(o);
                        }
                    }
                }
            }
            // Check mode always reports eTrg, whatever typeZem was indexed. It draws a diagonal
            // and a count label for each non-empty cell and shows the grand total.
            if (testshow)
            {
                // проверочная процедура
                String vr = "";
                int itog = 0;
                int itog2 = 0;
                List<Entity> tmpShow = new List<Entity>();
                for (int ix = 0; ix < psm_Vars.LocalRange.GetLength(0); ix++)
                {
                    for (int iy = 0; iy < psm_Vars.LocalRange.GetLength(1); iy++)
                    {
                        LocalRect tmpLocRect = psm_Vars.LocalRange[ix, iy];
                        if (tmpLocRect != null)
                        {
                            String nv = "";
                            // itog2 starts at 0, so a line break follows the 1st, 51st, 101st and
                            // later entries.
                            if (itog2 % 50 == 0)
                            {
                                nv = "\n";
                                itog2 = 0;
                            }
                            itog += (tmpLocRect.eTrg as arrPikets).Count;
                            vr += (tmpLocRect.eTrg as arrPikets).Count.ToString() + ":" + nv;
                            itog2++;

                            if ((tmpLocRect.eTrg as arrPikets).Count > 0)
                            {
                                DBText ct = new DBText();
                                ct.Position = new Point3d(tmpLocRect.pos.x, tmpLocRect.pos.y, 0);
                                ct.TextString = (tmpLocRect.eTrg as arrPikets).Count.ToString() + "[" + ix.ToString() + " ; " + iy.ToString() + "]";
                                ct.Height = 5.0;
                                ct.ColorIndex = 1;
                                Line ln = new Line(new Point3d(tmpLocRect.pos.x, tmpLocRect.pos.y, 0), new Point3d(tmpLocRect.pos.x + s, tmpLocRect.pos.y + s, 0));
                                tmpShow.Add(ln);
                                tmpShow.Add(ct);
                            }
                        }
                    }
                }
                acad_Func.add_Ents(tmpShow);
                MessageBox.Show("всего = " + itog.ToString() + "  " + vr);
            }
        }
    }
}
