/*
 * Lists the files of one folder whose extension matches a given one, compared case-insensitively.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace psm_cfunc
{
    public static class WorkString
    {
        public static bool FindExtentionFile(string s, string extention)
        {
            int n = s.Length - 1;
            while (n >= 0 && s[n] != '.') n--;
            if (n < 0) return false;
            // Exactly three characters after the last dot are compared, so "a.dwgx" matches "DWG",
            // while a shorter extension throws and gives false.
            try { if (s.Substring(n + 1, 3).ToUpper() == extention.ToUpper()) return true; } catch { }
            return false;
        }
    }
    public static class WorkFile
    {
        public static List<string> LoadListFile(string RootPath, string ext)
        {
            List<string> lstf = null;
            if (Directory.Exists(RootPath))
            {
                string[] fl = Directory.GetFiles(RootPath);
                foreach (string s in fl)
                    if (WorkString.FindExtentionFile(s, ext))
                    {
                        if (lstf == null)
                        {
                            lstf = new List<string>();
                        }
                        lstf.Add(s);
                    }

            }
            // Null, not an empty list, when the folder is missing or nothing matches.
            return lstf;
        }

    }
}
