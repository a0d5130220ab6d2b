/*
 * Turns one tab-separated text record into a Net_Line; p_descrH carries a height with its type
 * label.
 */
using System;
using psm_cfunc;


namespace psm_data_panshet
{
    #region dp_func

    public static class dp_func
    {
        public const string APP_NAME_PLANSHET = "ДАННЫЕ ПО ПЛАНШЕТУ";
        
     
        /// <summary>
        /// Needs at least 11 tab fields: field 7 is the id, 8 the text, 9 the integer x and 10 the
        /// height. A bad height, too few fields or any other exception yields null.
        /// </summary>
        public static Net_Line CreateLine(string rec)
        {
            try
            {
                string[] stW2 = rec.Split('\t');
                string gidNET = stW2[7].Trim();
                double dab = -999;
                string decS = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
                // Both comma and point are swapped for the current culture's decimal separator, so
                // "12.5" and "12,5" parse alike.
                if (!double.TryParse(stW2[10].Trim().Replace(",",decS).Replace(".",decS), out dab)) return null;
               int x = 0;
               int y = 0;
                // A failed parse leaves x at 0, which includes any value with a fraction since
                // int.TryParse rejects separators; y always stays 0.
                int.TryParse(stW2[9].Trim().Replace(",", decS).Replace(".", decS), out x);
                Net_Line ln = new Net_Line(gidNET, new point2d(x, y), stW2[8].Trim(), new p_descrH(dab, "не задан"), new p_descrH(0, "не задан")); return ln;

            }

            catch { return null; }

        }

       

    }


    #endregion dp_func

    #region  class
    public class p_descrH
    {
        public double H;
        public string type;
        public p_descrH(double h, string _t)
        {
            H = h;
            type = _t;
        }
        
    }

    #endregion class

}
