/*
 * Holds process-wide application state and general string, number and file helpers. At startup,
 * SET_INIT_NEW locates the executing assembly's folder and asks psm_u_data for the current user.
 * It then records status, organisation id and date in static fields through PSM_APP_INIT, and
 * IsCorrectUser later reads OrgID from there. SaveToLIcFile and ReadHash write and read text as
 * encoded 32-bit integers, one per character. The numeric helpers share one rule: ',' and '.' both
 * count as the current culture's decimal separator.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.IO;
using System.Reflection;

using psm_u_data;
using System.Globalization;

public class psm_sys
{
    /// <summary>
    /// 
    /// Инициализация при старте программы ПСМ
    /// 
    /// </summary>

    //режим работы приложения
    // имя вычислительного компьютера

    [DllImport("Kernel32.dll")]
    public extern static bool GetComputerName(string lpBuffer, ref int lpnSize);

    public const string TC_VDP = "Водопровод";
    public const string TC_GNB_V1 = "Проект ГНБ (В1)";

    public const string TC_KSM = "Бытовая канализация";
    public const string TC_KNP = "Напорная канализация";

    public const string TC_GNB_NK = "Проект ГНБ (НК)";
    public const string TC_GNB_NK_NEW = "Напорная канализация(Проект ГНБ)";

    public const string TC_VDS_1 = "Дождевая канализация";
    public const string TC_VDS_D = "Дренаж";
    public const string TC_LOT = "Лотковый водосбор";

    public const string TC_TPS = "Теплосеть";

    public const string TC_TEL_ = "Телефонная канализация";
    public const string TC_KKN = "Кабельная канализация";
    public const string TC_GNB_SS = "Сеть связи (Проект ГНБ)";

    public const string TC_ELE_NEW = "Электрическая сеть";
    public const string TC_GNB_ = "Проект ГНБ (кабель)";

    public const string TC_ELE = "Сеть электроснабжения от 110 кВ";
    public const string TC_GNB_OLD = "Проект ГНБ";
   
    public const string TC_GAZ = "Газопровод";
    public const string TC_AZT = "Азотопровод";
    public const string TC_CO2 = "Сеть СО2";
    public const string TC_TTP = "Топливопровод";

    public const string TC_GNG = "Проект ГНБ (газопровод)";
    public const string TC_NFT = "Нефтепровод";
    public const string TC_TRP = "Топливопровод";
    public const string TC_KLL = "Коллектор";
    public const string TC_MET = "Метрополитен";
    public const string TC_POS = "Решение ПОС";
    public const string TC_NONE = "(не установлен)";

    public static string DATA_MAKE;

    /// <summary>
    /// Status codes for PSM_APP_INIT; SET_INIT_NEW passes APP_STAT_WORK.
    /// </summary>
    public static int APP_STAT_WORK = 0;
    public static int APP_STAT_TIME = 1;
    public static int APP_STAT_DEMO = 2;

    public static int Psm_Status;
    public static int OrgID; 


    /// <summary>
    /// Stores its arguments in the shared static fields; a later call overwrites them.
    /// </summary>
    public static void PSM_APP_INIT(int AppStatus, int CodeOrganisation, bool acLT_mode,
                                    string AppDate)
    {
        DATA_MAKE = AppDate;
        Psm_Status = AppStatus;
        OrgID = CodeOrganisation;
    }
    //Путь к местам сохранения настроек таблиц
    private static string sys_lorradex_GetAppPathWork(bool ReplText)
    {
        // Steps back from the end of the assembly path to the last backslash and keeps the part
        // before it, upper-cased, with no trailing slash. Upper-casing first lets the upper-case
        // patterns below match any case. With ReplText, each listed two-level suffix such as
        // \MLOCAL\AC is removed wherever it occurs.
        string st = Assembly.GetExecutingAssembly().Location;
        int i = (st.Length - 1);
        while (st.Substring(i, 1) != @"\") i--;
        st = st.Substring(0, i).ToUpper();
        if (ReplText)
        {
            st = st.Replace(@"\MLOCAL\AC", "");
            st = st.Replace(@"\MREMOTE\AC", "");

            st = st.Replace(@"\MLOCAL\OLD", "");
            st = st.Replace(@"\MREMOTE\OLD", "");

            st = st.Replace(@"\MLOCAL\ZW", "");
            st = st.Replace(@"\MREMOTE\ZW", "");

            st = st.Replace(@"\MLOCAL\BC", "");
            st = st.Replace(@"\MREMOTE\BC", "");

            st = st.Replace(@"\MLOCAL\NC", "");
            st = st.Replace(@"\MREMOTE\NC", "");

            st = st.Replace(@"\MLOCAL\GS", "");
            st = st.Replace(@"\MREMOTE\GS", "");
        }
        return st;
    }

    public static void SET_INIT_NEW(bool for_ac2007_2007, string dateApp)
    {
        // Any exception is swallowed before PSM_APP_INIT runs. The static fields then keep their
        // earlier values, and OrgID stays 0 if it was never set.
        try
        {
            string PathLink = sys_lorradex_GetAppPathWork(false) + @"\psm_ui.dll";
            psm_u_data.function.GET_CURRENT_USER(PathLink);
            int id = psm_u_data.function.LOAD_USER_ID();
            PSM_APP_INIT(APP_STAT_WORK, id, false, dateApp);
        }
        catch
        {
        }
    }

    public static string Functional_ver()
    {
        return "stb";
    }

    //****************************************************************
    public static void SaveToLIcFile(string ot, string fn)
    {
        // Writes one Int32 per character, replacing any existing file.
        char[] ch = ot.ToCharArray();
        List<int> lT = new List<int>();
        foreach (char c in ch)
            lT.Add((int)c);

        int[] d = lT.ToArray();

        // ReadHash computes m with the same expression, so both sides agree on the factor.
        int m = Convert.ToInt32(Math.Log10(897977));

        using (BinaryWriter w = new BinaryWriter(File.Open(fn, FileMode.Create)))
        {
            foreach (int n in d)
            {
                // Character code n is stored as 0x3FFFFFFF plus (m - 1) times n.
                int os = (0x40000000 - 1) + m * n - n;
                w.Write(os);
            }
        }
    }
    //****************************************************************
    public static string ReadHash(string fn)
    {
        // Returns "" for a missing file. It reads Int32 values until a read throws at end of
        // stream; trailing bytes short of four are also dropped. Each value is decoded by
        // subtracting 0x3FFFFFFF and dividing by m - 1. A failure to open the file returns "NOT
        // HESH".
        if (!File.Exists(fn)) return "";
        try
        {
            int m = Convert.ToInt32(Math.Log10(897977));

            using (BinaryReader w = new BinaryReader(File.Open(fn, FileMode.Open)))
            {
                string s = "";
                while (true)
                {
                    int i = 0;
                    int n = 0;
                    try
                    {
                        i = w.ReadInt32();
                        n = (i - ((0x40000000 - 1))) / (m - 1);
                        s += ((char)n).ToString();
                    }
                    catch
                    {
                        break;
                    }
                }
                return s;
            }
        }
        catch
        {
            return "NOT HESH";
        }
    }

    //*****************************************************************
    public static int IsCorrectUser()
    {
        // Returns 0 when no check applies or the check passes, and 1 otherwise. It shows a message
        // box before returning 1. For OrgID 1, the result is 1 when a fixed network folder does
        // not exist or the check throws; other ids return 0.
        int rt = 0;

        string _uName_ = "";
        if ((OrgID == 1) | (OrgID == 111) | (OrgID == 77))
        {
            try
            {
                rt = 0;
                if (OrgID == 1)
                {
                    _uName_ = @"АО ""Заказчик Один"""; ;
                    string dirnet = @"\\fileserver.example\common\Сотрудник\PR_SERVER";
                    bool t = System.IO.Directory.Exists(dirnet);//on server
                    if (!t) rt = 1;
                }
                else
                {
                    if (OrgID == -77)
                    {
                        _uName_ = @"ООО ""Заказчик Два""";
                        string dirnet = @"I:\_СЕРВЕР_ПРОФИЛЬ";
                        bool t = System.IO.Directory.Exists(dirnet);//on server
                        if (!t) rt = 1;
                    }
                }
            }
            catch
            {
                rt = 1;
            }
        }
        if (rt != 0) System.Windows.Forms.MessageBox.Show("Ошибка: 33. Сервер " + _uName_ + "\n не доступен или не найден.", "ПС Профиль");
        return rt;
    }
    //*****************************************************************

    public static bool lorradex_Str_FindSubStr(string Str, string SubStr, bool modeUp = true, int modeFnd = 0)
    {
        // modeFnd picks the test: 0 contains (removing SubStr shortens Str), 1 starts with, 2 ends
        // with, 3 equals, 4 equals after trimming Str only. Any other mode returns false. An empty
        // SubStr makes Replace throw in mode 0. A SubStr longer than Str makes Substring throw in
        // modes 1 and 2. Both throws are caught and return false.
        if ((Str == null) || (SubStr == null)) return false;
        if (modeUp)
        {
            Str = Str.ToUpper();
            SubStr = SubStr.ToUpper();
        }

        try
        {
            if (modeFnd == 0)
                return Str.Length > Str.Replace(SubStr, "").Length;

            if (modeFnd == 1)
                return Str.Substring(0, SubStr.Length) == SubStr;

            if (modeFnd == 2)
                return Str.Substring((Str.Length - SubStr.Length), (SubStr.Length)) == SubStr;

            if (modeFnd == 3)
                return Str == SubStr;

            if (modeFnd == 4)
                return Str.Trim() == SubStr;

        }
        catch
        {
        }
        return false;
    }
    //*****************************************************************************************************************------------
    public static bool str_FindAnyStringFromList(string sList, string fndStr, int filterCode, char delim = ';')
    {
        // Returns true at the first non-blank entry that matches fndStr, with filterCode as the
        // mode. Entries are not trimmed, so in "abc; de" the entry " de" fails to match "xxDExx"
        // in mode 0.
        try
        {
            string[] Cf = sList.Split(delim);
            for (int i = 0; i <= Cf.Length - 1; i++)
            {
                if (Cf[i] != null)
                {
                    if (Cf[i].Trim() != "")
                    {
                        if (psm_sys.lorradex_Str_FindSubStr(fndStr, Cf[i], true, filterCode)) return true;
                    }
                }
            }
        }
        catch
        {
        }
        return false;
    }
    //****************************************************************
    public static bool IsNumeric(string str, out double v)
    {
        // Both "1.5" and "1,5" parse as 1.5, because each mark becomes the culture's separator
        // first.
        if (str == "")
        {
            v = 0;
            return false;
        }
        string dSep = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
        string str0 = str.Replace(",", ".");
        str0 = str0.Replace(".", dSep);

        if (double.TryParse(str0, out v)) return true;

        return false;
    }
    //****************************************************************
    public static bool IsNumeric(string str)
    {
        if (str == "") return false;

        string dSep = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
        string str0 = str.Replace(",", ".");
        str0 = str0.Replace(".", dSep);

        double v = 0;

        if (double.TryParse(str0, out v)) return true;
        return false;
    }

    /// <summary>
    /// When the whole trimmed string is not a number, returns the first run of characters that each
    /// parse as a digit. So "d=159mm" gives 159. A lone '.' does not parse, so "d 4.5" gives 4.
    /// Empty text or text with no digits gives 0.
    /// </summary>
    public static double str_GetN(string str)
    {
        if (str == "") return 0;


        str = str.Trim();


        double v = 0;

        if (IsNumeric(str, out v)) return v;


        string strOUT = "";

        double NN = 0;
        for (int i = 0; i <= str.Length - 1; i++)
        {
            try
            {
                bool s = IsNumeric(str[i].ToString(), out NN);

                if (!s)
                {
                    if (strOUT != "")
                        return lorradex_CDBL(strOUT);
                }
                else
                    strOUT += str[i];
            }
            catch
            {
            }
        }
        return lorradex_CDBL(strOUT);
    }

    //_________________________________________________________________
    private static double lorradex_CDBL(string val)
    {
        string dSep = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
        if (val == "") return 0;
        string str0 = val.Replace(",", ".");
        str0 = str0.Replace(".", dSep);
        double v = 0;
            if (double.TryParse(str0, out v)) return v;
        return 0;

    }
    //---------------------------------------------------------------
    public static bool isFileType(string s, string val)
    {
        try
        {
            // Compares the extension including its dot and ignoring case, so val must look like
            // ".txt". A path that GetExtension rejects makes it throw, and the catch returns
            // false.
            return System.IO.Path.GetExtension(s).ToUpper() == val.ToUpper();

        }
        catch
        {
            return false;
        }
    }
    //================================================================
    public static bool[] Sys_Str_GetFlagsFromString(string str)
    {
        try
        {
            // Each character other than '0' becomes true, so "1020" gives true, false, true,
            // false. Null input throws and returns null.
            bool[] bb = new bool[(str.Length - 1) + 1];
            for (int i = 0; i <= str.Length - 1; i++)
                bb[i] = str[i] != '0';
            return bb;
        }
        catch
        {
            return null;
        }
    }
    //================================================================
    public static string Sys_Str_SetFlagsFromString(bool[] b)
    {
        // Reverses Sys_Str_GetFlagsFromString with '1' for true and '0' for false. A null array
        // throws and returns null.
        string str = "";
        try
        {
            for (int i = 0; i <= (b.Length - 1); i++)
            {
                string hh = b[i] ? "1" : "0";
                str += hh;
            }
            return str;
        }
        catch
        {
            return null;
        }
    }
    //================================================================
}
