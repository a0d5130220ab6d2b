/*
 * Holds the licensed user record, reads and writes it in a custom binary layout, and provides GZip
 * helpers. psm_user_lic.save writes the int lic, then opf, name, typelic and each typecomm entry,
 * each as a length-prefixed string with one Int32 per character. function.open reads the same
 * layout back and treats the first empty string, or the end of the stream, as the end of the
 * typecomm list. function.GET_CURRENT_USER loads the record into the shared CurrentUser, which
 * LOAD_USER_ID and LOAD_TYPECOMM then read.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO.Compression;
using System.Text;
using psm_u_data;

namespace psm_u_data
{
    /// <summary>
    /// Пользователь.
    /// </summary>
    [Serializable]
    public class psm_user_lic
    {
        private int _lic;
        public string typelic;
        public string opf;
        public string name;
        public List<string> typecomm; //Типы объектов ТС, на которых будет производиться загрузка ТС.
        /// <summary>
        /// Ignored by the custom writer; marked NonSerialized so BinaryFormatter skips them too.
        /// </summary>
        [NonSerialized] public bool isSaved;
        [NonSerialized()] public string fileName;

        public int lic
        {
            get { return _lic; }
            set { _lic = value; }
        }

        public psm_user_lic() { typecomm = new List<string>(); }
        public psm_user_lic(int lic, string opf, string name, string typelic)
        {
            this.name = name;
            this.opf = opf;
            this.typelic = typelic;
            this.lic = lic;
            typecomm = new List<string>();
        }

        /// <summary>
        /// Сохранить данные в файл
        /// </summary>
        /// <param name="filename"></param>
        public void save(string filename = "")
        {
            // An empty argument falls back to the fileName field.
            string fn = (filename == "") ? fileName : filename;


            // FileMode.Create truncates an existing file before writing.
            using (BinaryWriter bw = new BinaryWriter(File.Open(fn, FileMode.Create)))
            {
                bw.Write(_lic);
                WriteStr(opf, bw);
                WriteStr(name, bw);
                WriteStr(typelic, bw);
                // No count is written, and the reader stops at the first empty string, so an empty
                // entry here would end the list when read back.
                foreach (string s in typecomm) WriteStr(s, bw);
            }
        }
        public void WriteStr(string str, BinaryWriter bw)
        {
            // Example: "ab" is written as length 2 followed by two Int32 character codes, 12 bytes
            // in all.
            bw.Write(str.Length);
            foreach (char s in str)
                bw.Write(Convert.ToInt32(s));
        }
    }

    /// <summary>
    /// Функции сжатия данных
    /// </summary>
    public static class StringExtension
    {
        public static byte[] GZipCompress(byte[] buffer, CompressionMode mode)
        {
            // Any mode other than Compress is handled as decompression.
            if (mode == CompressionMode.Compress)
            {               // cжатие
                using (MemoryStream outputStream = new MemoryStream())
                {
                    // The GZipStream is disposed before ToArray so that its final block and footer
                    // are flushed into outputStream.
                    using (GZipStream decompressionStream = new GZipStream(outputStream, System.IO.Compression.CompressionMode.Compress))
                    {
                        using (MemoryStream inputStream = new MemoryStream(buffer))
                            inputStream.CopyTo(decompressionStream);
                    }
                    return outputStream.ToArray();
                }
            }
            else        // декомпрессия.
            {
                using (MemoryStream outputStream = new MemoryStream())
                {
                    using (MemoryStream inputStream = new MemoryStream(buffer))
                        using (GZipStream decompressionStream = new GZipStream(inputStream, mode))
                            decompressionStream.CopyTo(outputStream);
                    return outputStream.ToArray();
                }
            }
        }
        /// <summary>
        /// Text version of the byte overload. Compressed output is returned as Base64 so it
        /// survives as a string, and decompression expects Base64 input written with the same
        /// encoding.
        /// </summary>
        public static string GZipCompress(this string s, CompressionMode mode, Encoding encoding)
        {
            if (mode == CompressionMode.Compress)
            {

                using (MemoryStream outputStream = new MemoryStream())
                {
                    using (GZipStream decompressionStream = new GZipStream(outputStream, System.IO.Compression.CompressionMode.Compress))
                    {
                        using (MemoryStream inputStream = new MemoryStream(encoding.GetBytes(s)))
                            inputStream.CopyTo(decompressionStream);
                    }
                    return Convert.ToBase64String(outputStream.ToArray());
                }
            }
            else
            {
                using (MemoryStream outputStream = new MemoryStream())
                {
                    using (MemoryStream inputStream = new MemoryStream(Convert.FromBase64String(s)))
                        using (GZipStream decompressionStream = new GZipStream(inputStream, mode))
                            decompressionStream.CopyTo(outputStream);
                    return encoding.GetString(outputStream.ToArray());
                }
            }
        }
    }

    /// <summary>
    /// Функции для работы с настройками
    /// </summary>
    public static class function
    {
        public static psm_user_lic CurrentUser;

        /// <summary>
        /// Считываем строку
        /// </summary>
        /// <param name="br">поток чтения</param>
        public static string Readstr(BinaryReader br)
        {
            string str = "";
            int chrarray = 0;
            try
            {
                // A missing or unreadable length returns an empty string, which open uses as its
                // end-of-list marker.
                chrarray = br.ReadInt32();
            }
            catch
            {
                return "";
            }
            for (int j = 0; j < chrarray; j++)
            {
                // A stream that ends inside the characters throws here, and so does a code outside
                // the char range; open catches either and reports failure.
                int chr = br.ReadInt32();
                str += Convert.ToChar(chr).ToString();
            }
            return str;
        }
        /// <summary>
        /// Открывает данные пользователя из файла
        /// </summary>
        public static bool open(string fileName, ref psm_user_lic use)
        {
            bool isok = false;
            try
            {
                using (BinaryReader br = new BinaryReader(File.Open(fileName, FileMode.Open)))
                {
                    int lic = br.ReadInt32();
                    string opf = Readstr(br);
                    string name = Readstr(br);
                    string typelic = Readstr(br);
                    // use is replaced only after the three header strings are read, so a failure
                    // before this line leaves the caller's object unchanged.
                    use = new psm_user_lic(lic, opf, name, typelic);
                    use.typecomm = new List<string>();
                    while (true)
                    {
                        string line2 = Readstr(br);
                        // Entries are trimmed as they are loaded.
                        if (line2 != "") use.typecomm.Add(line2.Trim());
                        else break;
                    }
                    isok = true;
                }
            }
            catch
            {
                isok = false;
            }
            return isok;
        }
        /// <summary>
        /// Полное имя каталога
        /// </summary>
        /// <param name="ReplText"></param>
        public static string _sys_GetAppPathWork(bool ReplText)
        {
            string s = System.Reflection.Assembly.GetExecutingAssembly().Location;
            string p = Path.GetDirectoryName(s);
            // The directory is upper-cased even when no replacement is asked for.
            string r = p.ToUpper();
            if (ReplText)
            {
                // Each listed MLOCAL or MREMOTE subfolder segment is removed; for example
                // C:\App\MLOCAL\AC becomes C:\APP.
                r = r.Replace("\\MLOCAL\\AC", "");
                r = r.Replace("\\MREMOTE\\AC", "");
                r = r.Replace("\\MLOCAL\\OLD", "");
                r = r.Replace("\\MREMOTE\\OLD", "");
                r = r.Replace("\\MLOCAL\\ZW", "");
                r = r.Replace("\\MREMOTE\\ZW", "");
                r = r.Replace("\\MLOCAL\\BC", "");
                r = r.Replace("\\MREMOTE\\BC", "");
                r = r.Replace("\\MLOCAL\\NC", "");
                r = r.Replace("\\MREMOTE\\NC", "");
                r = r.Replace("\\MLOCAL\\GS", "");
                r = r.Replace("\\MREMOTE\\GS", "");
            }
            return r;
        }
        public static void GET_CURRENT_USER(string fn)
        {
            // Prefers psm_ui.dll beside the executing assembly and falls back to fn only when that
            // file is missing. A failed read leaves CurrentUser as it was.
            string fn2 = _sys_GetAppPathWork(false) + "\\psm_ui.dll";
            if (File.Exists(fn2))
                open(fn2, ref CurrentUser);
            else
                open(fn, ref CurrentUser);
        }
        public static void LOAD_TYPECOMM(ref List<string> str, bool withResetDefault)
        {
            // The list is appended to, not cleared; the placeholder comes first when requested.
            if (withResetDefault) str.Add("(не установлен)");
            if (function.CurrentUser == null)
                return;
            foreach (string s in function.CurrentUser.typecomm) str.Add(s);
        }
        public static int LOAD_USER_ID()
        {
            // -1 signals that no user record has been loaded.
            if (CurrentUser == null)
                return -1;
            return CurrentUser.lic;
        }
    }

}
