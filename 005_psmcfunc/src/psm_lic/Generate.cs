/*
 * Derives a machine key from the processor ID that WMI reports and keeps it in a license file. The
 * key is the first 12 characters of that ID, reversed, then passed character by character through
 * the ChToAlpha substitution. save stores a key as Base64 text gzipped into the file, open
 * reverses those steps, and licAudit rebuilds the key and compares it with the stored one.
 * GET_OPEN_KEY yields the same key for display, and Presenter groups it into blocks of four.
 */
using System;
using System.Linq;
using System.Text;
using System.Management;
using System.IO;
using System.Windows.Forms;
using psm_knl = obmevel.psm_knl;

namespace psm_lic
{
    #region license

    public static class GENERATE
    {
        public static string file_Lic()
        {
            // Path of the license file in the RESOURCES folder under the working application path
            // from _sys_GetAppPathWork(true).
            return psm_knl.psm_function_system._sys_GetAppPathWork(true) + @"\RESOURCES\psm_key.lic";
        }
        public static string GET_OPEN_KEY()
        {
            string pr = GET_PROC_ID();
            // Substring runs outside the try, so a processor ID shorter than 12 characters throws
            // out of this method; only a failure inside ToCode returns the message text.
            pr=pr.Substring(0, 12);
            pr = ReverseString(pr);
            try
            {
                pr = ToCode(pr);
                return pr;
            }
            catch
            {
                return "ключ запроса не получен.";
            }
        }
        public static string Presenter(string s)
        {
            // Needs at least 12 characters: a 12-character key becomes three hyphen-joined groups
            // of four, and characters past the twelfth are dropped.
            return s.Substring(0, 4) + "-" + s.Substring(4, 4) + "-" + s.Substring(8, 4);
        }

        /// <summary>
        /// Maps each of the 16 uppercase hexadecimal digits to its own letter; every other
        /// character, lowercase digits included, becomes 'X', the same letter that '0' maps to.
        /// </summary>
        static char ChToAlpha(char ch)
        {
            if (ch.ToString() == "0") return 'X';
            else if (ch.ToString() == "1") return 'Y';
            else if (ch.ToString() == "2") return 'P';
            else if (ch.ToString() == "3") return 'A';
            else if (ch.ToString() == "4") return 'B';
            else if (ch.ToString() == "5") return 'C';
            else if (ch.ToString() == "6") return 'K';
            else if (ch.ToString() == "7") return 'M';
            else if (ch.ToString() == "8") return 'N';
            else if (ch.ToString() == "9") return 'O';
            else if (ch.ToString() == "A") return 'T';
            else if (ch.ToString() == "B") return 'V';
            else if (ch.ToString() == "C") return 'S';
            else if (ch.ToString() == "D") return 'W';
            else if (ch.ToString() == "E") return 'U';
            else if (ch.ToString() == "F") return 'G';
            else return 'X';
        }
        /// <summary>
        /// Inverse of ChToAlpha for its 16 letters; any other character becomes the string "X".
        /// </summary>
        static string AlphaToCh(char ch)
        {
            if (ch == 'X') return "0";
            else if (ch == 'Y') return "1";
            else if (ch == 'P') return "2";
            else if (ch == 'A') return "3";
            else if (ch == 'B') return "4";
            else if (ch == 'C') return "5";
            else if (ch == 'K') return "6";
            else if (ch == 'M') return "7";
            else if (ch == 'N') return "8";
            else if (ch == 'O') return "9";
            else if (ch == 'T') return "A";
            else if (ch == 'V') return "B";
            else if (ch == 'S') return "C";
            else if (ch == 'W') return "D";
            else if (ch == 'U') return "E";
            else if (ch == 'G') return "F";
            else return "X";
        }

        static string ToCode(string s)
        {
            string ss = "";
            char[] S = s.ToCharArray();
            foreach (char ch in S)
            {
                ss = ss + ChToAlpha(ch).ToString();
            }
            return ss;
        }

         static string DeCode(string s)
        {
            string ss = "";
            char[] S = s.ToCharArray();
            foreach (char ch in S)
            {
                ss = ss + AlphaToCh(ch);
            }
            return ss;
        }



        public static string GET_PROC_ID()
        {
            // Queries Win32_Processor in root\CIMV2 and keeps the ProcessorId of the last object
            // returned, so with several processors the final one wins. No object leaves the result
            // empty.
            string wmi_Class = "Win32_Processor";
            string wml_Property = "ProcessorId";
            string ret = "";
            ManagementObjectSearcher objSearcher = new ManagementObjectSearcher("root\\CIMV2", "SELECT * FROM " + wmi_Class);
            foreach (ManagementObject wmi_Object in objSearcher.Get())
            {
                ret = Convert.ToString(wmi_Object[wml_Property]);
            }
            return ret;
        }

        public static bool licAudit()
        {
            // A missing or unreadable license file makes open return an empty string, which counts
            // as unlicensed. The key is then rebuilt exactly as in GET_OPEN_KEY and compared by
            // exact string equality, and any exception returns false.
            string ss = open();
            if (ss == "") return false;
            try
            {
                string pr = GET_PROC_ID();
                pr = pr.Substring(0, 12);
                pr = ReverseString(pr);
                pr = ToCode(pr);
                return pr == ss;
            }
            catch
            {
                return false;
            }
        }

        public static string ReverseString(string str)
        {
            char[] charArray = str.ToCharArray();
            Array.Reverse(charArray);
            return new string(charArray);
        }

        public static void save(string openKey)
        {
            string src = file_Lic();

            // The key becomes UTF-8 bytes and then Base64 text, and jobzip gzips that text into
            // the license file, replacing any existing one.
            byte[] b = System.Text.Encoding.UTF8.GetBytes(openKey);
            string str = Convert.ToBase64String(b);
            jobzip(ref str, src, true);
        }

        public static string open()
        {
            string src = file_Lic();
            // A missing file returns an empty string; a read, decompression or Base64 failure
            // shows the exception message in a message box and also returns an empty string.
            if (!File.Exists(src))
            {
                return "";
            }
            try
            {
                string ret = "";
                jobzip(ref ret, src, false);
                byte[] bt = Convert.FromBase64String(ret);
                string str = System.Text.Encoding.UTF8.GetString(bt);
                return str;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                return "";
            }
        }

        public static void jobzip(ref string str, string path, bool Pack)
        {

            // Pack true writes str as gzipped UTF-8 to path and shows a confirmation. Pack false
            // reads the whole file, decompresses it through GZipCompress in Decompress mode and
            // hands the text back through str.
            if (Pack)
            {
                byte[] buf = System.Text.Encoding.UTF8.GetBytes(str);
                // Nested using blocks dispose the gzip stream before the file stream, so the
                // compressed tail is written before the existence check and message.
                using (FileStream fs = System.IO.File.Create(path))
                using (System.IO.Compression.GZipStream gzip =
                    new System.IO.Compression.GZipStream(fs,
                    System.IO.Compression.CompressionMode.Compress, false))
                    gzip.Write(buf, 0, buf.Length);

                if (File.Exists(path)) MessageBox.Show("Файл " + path + " успешно записан.");

                return;
            }
            else
            {
                byte[] zipBytes = System.IO.File.ReadAllBytes(path);
                byte[] unzipBytes = psm_u_data.StringExtension.GZipCompress(zipBytes, System.IO.Compression.CompressionMode.Decompress);
                str = System.Text.Encoding.UTF8.GetString(unzipBytes);
            }

        }
    }
    #endregion
}
