/*
 * Parses text descriptions of pipe rows in a cross-section and computes their layout, and
 * separately parses pipe diameter strings typed by a user. CreateSec splits two '+'-separated
 * strings into rows: a row gives diameters with optional count multipliers, an alignment letter
 * and a height after '/', and the matching part of the second string gives the gaps. The rows
 * become TrbString objects holding PipePos items, owned by one NetWork_Sec. NetWork_Sec.SecW and
 * SecH combine the row sizes, and TrbString.posPipe uses the section width to place each pipe
 * along an axis. DiamsParser normalises input in StdStr, tries a count-times-pipe form in CountT,
 * and otherwise reads space-separated pipes into the shared static Diams list.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
namespace psm_cfunc
{
    public static class Sec_functions
    {
        /// <summary>
        /// Every multiplier sign is folded into this one character before splitting.
        /// </summary>
        private const Char X_LAT = 'X';
        /// <summary>
        /// Upper-cases first, so a lowercase 'x' also becomes X_LAT. Latin X, Cyrillic Х and '*'
        /// all map to it, so "3х100", "3x100" and "3*100" all become "3X100".
        /// </summary>
        private static string ReplaceX(string s)
        {
            Char[] hX = new Char[] { 'X', 'Х', '*' };
            string sRet = s.ToUpper();
            foreach (Char X in hX)
                sRet = sRet.Replace(X, X_LAT);

            return sRet;
        }

        /// <summary>
        /// A plain integer token is added once. A "count X value" token adds the value count times,
        /// so "2x150" yields 150, 150. Tokens that fit neither form are dropped; a token without X
        /// makes s[1] throw, and the catch swallows it. A count of zero or less adds nothing.
        /// </summary>
        private static List<int> Get_Str(string[] data)
        {
            List<int> intVals = new List<int>();
            foreach (string s0 in data)
            {
                int c = 0;
                if (int.TryParse(s0.Trim(), out c))
                    intVals.Add(c);
                else
                {
                    try
                    {
                        string[] s = ReplaceX(s0).Split(X_LAT);
                        int cO = 0;
                        int cdia = 0;

                        if (int.TryParse(s[1], out cdia))
                            if (int.TryParse(s[0], out cO))
                            {
                                for (int i = 0; i < cO; i++)
                                    intVals.Add(cdia);
                            }
                    }
                    catch
                    {
                    }
                }
            }
            return intVals;
        }

        /// <summary>
        /// Each '+'-separated part of d1 is one row, and the part of d2 at the same index gives its
        /// gaps. Example: d1 "R2x100,150/300" with d2 "50,60" gives alignment R, height 300,
        /// diameters 100, 100, 150 and gaps 50, 60. The result is PipePos offsets 50, 60 and 0.
        /// </summary>
        public static NetWork_Sec CreateSec(string d1, string d2)
        {
            string[] s1 = d1.Split('+');
            string[] s2 = d2.Split('+');
            NetWork_Sec nSec = new NetWork_Sec();

            List<TrbString> trS = new List<TrbString>();
            for (int i = 0; i < s1.Length; i++)
            {
                // The alignment letters are removed before the diameters are parsed. L is tested
                // after R, so it wins when both appear. C is the default and is only stripped.
                string sCombRef = s1[i].ToUpper();
                string alg = "C";

                if (sCombRef.IndexOf("R") != (-1))
                {
                    alg = "R";
                    sCombRef = sCombRef.Replace("R", "");
                }
                if (sCombRef.IndexOf("L") != (-1))
                {
                    alg = "L";
                    sCombRef = sCombRef.Replace("L", "");
                }
                if (sCombRef.IndexOf("C") != (-1))
                {
                    sCombRef = sCombRef.Replace("C", "");
                }

                string sSecHData = "";
                // When d2 has fewer parts, indexing past its end throws and is caught. The gap
                // text stays empty, and Get_Str turns that into no gaps.
                try
                {
                    sSecHData = s2[i];
                }
                catch { }
                string[] trHData = sCombRef.Split('/');

                int hVal = 0;

                // The height defaults to 0 when there is no '/' (trHData[1] throws) or the text
                // after it is not an integer.
                try
                {
                    int.TryParse(trHData[1], out hVal);
                }
                catch { }
                string[] DiamData = trHData[0].Split(',');
                string[] HData = sSecHData.Split(',');

                List<int> _lD = Get_Str(DiamData);
                List<int> _lH = Get_Str(HData);

                List<PipePos> pp = new List<PipePos>();
                // Gaps are used only when there is exactly one fewer than diameters, and the last
                // pipe gets offset 0. In any other case every offset is 0.
                if ((_lD.Count - 1) == _lH.Count)
                {
                    for (int i0 = 0; i0 < _lD.Count; i0++)
                        pp.Add(new PipePos(i0 == (_lD.Count - 1) ? 0 : _lH[i0], _lD[i0], 0));
                }
                else
                {
                    for (int i2 = 0; i2 < _lD.Count; i2++)
                        pp.Add(new PipePos(0, _lD[i2], 0));
                }
                TrbString tr = new TrbString(pp, hVal, alg, nSec);
                trS.Add(tr);
            }
            nSec.RecTrubs = trS;
            return nSec;
        }
    }
    //===============================================================
    public class MaterialInfo
    {
        public string Name;
        public double massa_1m;
        public MaterialInfo()
        {
        }
    }
    //===============================================================
    public class GabaritInfo
    {
        private int diam;
        private int widht;
        private double sw;
        public GabaritInfo(int d, double _sw = 0, int w = 0)
        {
            diam = d;
            sw = _sw;
            widht = w;
        }
    }
    //===============================================================
    public class IzdelieInfo
    {
        public string Name;
        public MaterialInfo mater;
        public GabaritInfo size;
        public string MarkaName;
        public string GOST_TU;

        public IzdelieInfo(int d, double sw = 0, int w = 0)
        {
            size = new GabaritInfo(d, sw, w);
        }
    }
    //===============================================================
    public class PipeData
    {
        public IzdelieInfo pipe;
        public IzdelieInfo protect;
        public IzdelieInfo rect;

        /// <summary>
        /// rect is created only when both h and w are positive; otherwise it stays null.
        /// </summary>
        public PipeData(int d, int dfut = 0, int h = 0, int w = 0)
        {
            pipe = new IzdelieInfo(d);
            protect = new IzdelieInfo(dfut);

            if ((h > 0) & (w > 0))
                rect = new IzdelieInfo(h, 0, w);

        }
        /// <summary>
        /// Reads "pipe:protect" text. A missing part throws on the index, which is caught. A
        /// non-numeric part makes TryParse write 0. Either way that diameter ends up 0.
        /// </summary>
        public PipeData(string data)
        {
            int a = 0;
            int b = 0;
            string[] _dataD = data.Split(':');

            try
            {
                int.TryParse(_dataD[0].Trim(), out a);
            }
            catch
            {
            }

            try
            {
                int.TryParse(_dataD[1].Trim(), out b);
            }
            catch
            {
            }

            pipe = new IzdelieInfo(a);
            protect = new IzdelieInfo(b);
        }
    }
    //===============================================================
    public class PipePos
    {
        public PipeData data;
        public int offsetX;
        public int diam;
        /// <summary>
        /// Dfut only feeds data.protect. offsetX is the gap that follows this pipe in W and
        /// posPipe.
        /// </summary>
        public PipePos(int dX, int D, int Dfut)
        {
            data = new PipeData(D, Dfut);
            offsetX = dX;
            diam = D;
        }
    }
    //===============================================================
    public class TrbString
    {
        public NetWork_Sec Parent;
        public string aligment;
        public List<PipePos> trubs;
        public int h;

        public TrbString(List<PipePos> Trubs, int H, string alg, NetWork_Sec par)
        {
            trubs = Trubs;
            h = H;
            aligment = alg;
            Parent = par;
        }
        /// <summary>
        /// Returns the centre of pipe ind, with integer sizes divided by 1000. Centred rows start
        /// at axeX minus half the row width. L rows start at axeX minus half the section width. R
        /// rows end at axeX plus half the section width. The walk then steps over each earlier
        /// pipe's diameter plus gap. Example: centred diameters 100 (gap 50) and 150 give W 300;
        /// with axeX 10 the start is 9.85. Pipe 0 sits at 9.9 and pipe 1 at 10.075. An ind outside
        /// the row returns 0.
        /// </summary>
        public double posPipe(int ind, double axeX)
        {
            double offS = axeX - (W() / 2000.0);

            if (aligment == "L")
                offS = axeX - (Parent.SecW() / 2000.0);
            if (aligment == "R")
                offS = axeX + ((Parent.SecW() / 2000.0) - (W() / 1000.0));

            for (int i = 0; i <= trubs.Count - 1; i++)
            {
                if (i == ind)
                    return offS + (trubs[i].diam / 2000.0);
                offS += (trubs[i].offsetX + trubs[i].diam) / 1000.0;
            }
            return 0;
        }
        /// <summary>
        /// The result is positive when the pipe centre lies left of axeX. An out-of-range ind
        /// returns axeX itself, because posPipe gives 0.
        /// </summary>
        public double Offset_AxeX(int ind, double axeX)
        {
            return axeX - posPipe(ind, axeX);
        }
        /// <summary>
        /// Returns 0 for an empty row. SecH counts this as the row's height.
        /// </summary>
        public int MaxD()
        {
            int d = 0;
            foreach (PipePos p in trubs)
                d = Math.Max(d, p.diam);
            return d;
        }
        /// <summary>
        /// Sums every diameter and every gap, including the gap stored on the last pipe.
        /// </summary>
        public int W()
        {
            int w = 0;
            foreach (PipePos p in trubs)
                w += p.diam + p.offsetX;
            return w;
        }
    }
    //===============================================================
    public class NetWork_Sec
    {
        //===============================================
        //===============================================
        public List<TrbString> RecTrubs;

        public NetWork_Sec(List<TrbString> str)
        {
            RecTrubs = str;
        }
        public NetWork_Sec()
        {

        }
        /// <summary>
        /// The section width is the widest row, not a sum; posPipe aligns L and R rows to it.
        /// </summary>
        public int SecW()
        {
            int w = 0;
            foreach (TrbString p in RecTrubs)
                w = Math.Max(w, p.W());
            return w;
        }
        /// <summary>
        /// Rows stack: each adds its largest diameter plus its own h. Rows (max 150, h 300) and
        /// (max 100, h 0) give 550.
        /// </summary>
        public int SecH()
        {
            int h = 0;
            foreach (TrbString p in RecTrubs)
                h += p.MaxD() + p.h;
            return h;
        }
    }
    //===============================================================
    public class PipeThread
    { 
        public double Diam;
        public double sw;
        public double DaimIzol;

        public PipeThread(double Dia, double _sw, double Izo)
        {
            Diam = Dia;
            sw = _sw;
            DaimIzol = Izo;

        }
    }
    //===============================================================
    /// <summary>
    /// Парсинг диаметров трубопроводных ниток
    /// </summary>
    public static class DiamsParser
    {
        /// <summary>
        /// Each CountT call replaces this list, so the previous result is lost. It stays null until
        /// parser first runs.
        /// </summary>
        public static List<PipeThread> Diams;
        public const Char LAT_X = 'X';
        public const Char RUS_X = 'Х';
        public const Char SEP_T = ':';
        /// <summary>
        /// A count must be below this, so at most 15 identical threads.
        /// </summary>
        public const int MAX_T = 16;//максимальное количество

        
        /// <summary>
        /// Tries the count-times-pipe form first. If that finds nothing, each space-separated token
        /// is read as one pipe, so "159:4.5:250 108:4" gives two threads. Returns whether any
        /// thread was found.
        /// </summary>
        public static bool parser(string s)
        {
            string str = StdStr(s);
            int i = CountT(str, ref Diams);
            if (i == 0)
            {
                string[] sn = str.Split(' ');
                foreach (string s0 in sn)
                {
                    PipeThread hTr = GetDiams(s0);
                    if (hTr != null)
                        Diams.Add(hTr);
                }
                i = Diams.Count;
            }
            return i > 0;

        }
        /// <summary>
        /// Writes the parsed value even above 12000 but then returns false. On a parse failure
        /// getval is left unchanged. GetDiams uses only the written value.
        /// </summary>
        public static bool NumericValid(string s, ref double getval)
        {
            double d = 0;
            if (double.TryParse(s, out d))
            {
                getval = d;
                return d <= 12000;
            }
            return false;
        }
        /// <summary>
        /// Reads up to three ':'-separated numbers as diameter, wall and insulation diameter. Extra
        /// parts are ignored, and missing or unparsable ones stay 0. A pipe is returned only when
        /// the diameter is positive, so "0:5" gives null.
        /// </summary>
        public static PipeThread GetDiams(string s)
        {
            s = s.Trim();
            string[] dd = s.Split(':');
            double[] ddm = new double[3];
            for (int i = 0; i < dd.Length; i++)
                if (i <= 2) NumericValid(dd[i], ref ddm[i]);

            if (ddm[0] > 0)
                return new PipeThread(ddm[0], ddm[1], ddm[2]);
            return null;
        }

        /// <summary>
        /// Accepts "count X pipe" first and "pipe X count" second, each with the count below MAX_T.
        /// "3X108:4" and "108:4X3" both add the same PipeThread instance three times. Returns the
        /// count, or 0 when neither side qualifies or the pipe has no positive diameter.
        /// </summary>
        public static int CountT(string s, ref List<PipeThread> Dms)
        {
            string[] val = s.Split(LAT_X);
            Dms = new List<PipeThread>();

            int rs = 0;

            int d = 0;
            if (int.TryParse(val[0], out d))
                if (d < MAX_T)
                {
                    try
                    {
                        PipeThread Trd = GetDiams(val[1]);
                        if (Trd == null) return 0;

                        for (int i = 0; i < d; i++)
                            Dms.Add(Trd);

                        return d;
                    }
                    catch
                    {
                        return 0;
                    }
                }


            if (val.Length > 1)
            {
                if (int.TryParse(val[1], out d))
                    if (d < MAX_T)
                    {
                        try
                        {
                            PipeThread Trd = GetDiams(val[0]);
                            if (Trd == null) return 0;

                            for (int i = 0; i < d; i++)
                                Dms.Add(Trd);
                            return d;
                        }
                        catch
                        {
                            return 0;
                        }
                    }
            }
            return rs;
        }

        public static string StdStr(string s)
        {
            // Multiple spaces are collapsed first, so the single-space removal around ':' below
            // catches them all.
            s = s.Trim().ToUpper();

            while (s.IndexOf("  ") != (-1)) s = s.Replace("  ", " ");

            // Ю, Б and '/' become '.'. ';' and Ж become ':' with surrounding spaces removed. Ч,
            // '{', '[' and Cyrillic Х become Latin X. Then every ',' and '.' becomes the culture's
            // decimal separator so double.TryParse accepts it. Example: "2х159;6" becomes
            // "2X159:6".
            string dSep = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
            s = s.Replace("Ю", ".");
            s = s.Replace("/", ".");
            s = s.Replace("Б", ".");

            #region sep dop
            s = s.Replace(';', SEP_T);
            s = s.Replace(" " + SEP_T.ToString(), SEP_T.ToString());
            s = s.Replace(SEP_T.ToString() + " ", SEP_T.ToString());
            s = s.Replace("Ж", SEP_T.ToString());
            #endregion

            s = s.Replace("Ч", LAT_X.ToString());
            s = s.Replace("{", LAT_X.ToString()); s = s.Replace("[", LAT_X.ToString());

            s = s.Replace(",", dSep).Replace(".", dSep);

            s = s.Replace(RUS_X, LAT_X);

            ReplaceDbl(ref s);
            return s;
        }

        /// <summary>
        /// Collapses runs of X, ':', '.' or '+' to one, so "3XX108::4" becomes "3X108:4". Each
        /// while loop repeats until no pair is left, so longer runs shrink fully.
        /// </summary>
        public static void ReplaceDbl(ref string s)
        {
            Char[] doubles = { LAT_X, SEP_T, '.', '+' };
            foreach (Char h in doubles)
            {
                string dbl = h.ToString() + h.ToString();
                while (s.IndexOf(dbl) != (-1)) s = s.Replace(dbl, h.ToString());
            }
        }

        /// <summary>
        /// Lists one line per thread as diameter x wall (insulation). Returns an error text when
        /// Diams is null.
        /// </summary>
        public static string Result()
        {
            string s = "";
            if (Diams == null) return "ошибка ввода";
            foreach (PipeThread p in Diams)
                s += p.Diam.ToString() + " x " + p.sw.ToString() + " (" + p.DaimIzol.ToString() + ") \n";
            return "количетво нитей: " + Diams.Count.ToString() + "\nТрубы:\n" + s;
        }

        /// <summary>
        /// KeyPress handler that rewrites keys as they are typed, using StdStr's substitutions plus
        /// '&lt;', '&gt;' and '?' as '.'. It compares the upper-cased key, so lowercase letters
        /// match too. Unlike StdStr, it inserts a literal '.' rather than the culture's separator.
        /// </summary>
        public static void TXT_KeyPress(object sender, KeyPressEventArgs e)
        {
            char KeyChar = e.KeyChar.ToString().ToUpper().ToCharArray()[0];

            if (KeyChar == 'Ю') e.KeyChar = '.';
            if (KeyChar == '/') e.KeyChar = '.';
            if (KeyChar == 'Б') e.KeyChar = '.';
            if (KeyChar == '<') e.KeyChar = '.';
            if (KeyChar == '>') e.KeyChar = '.';
            if (KeyChar == '?') e.KeyChar = '.';

            if (KeyChar == ';') e.KeyChar = ':';
            if (KeyChar == 'Ж') e.KeyChar = ':';

            if (KeyChar == 'Ч') e.KeyChar = 'X';
            if (KeyChar == '{') e.KeyChar = 'X';
            if (KeyChar == '[') e.KeyChar = 'X';
            if (KeyChar == 'Х')
                e.KeyChar = 'X'; 
        }
    }
}
