/*
 * Keeps the license-server settings and a journal of workstations that currently hold a license.
 * lmGlobalData loads the shared settings object sett from Settings.pstt. It also reads the
 * organisation id and name through function's user file. LmSettings is the
 * BinaryFormatter-serialized settings object, and it also exposes the license count and owner for
 * a property grid. Lcm reads the allowed license count from psm_lmt.pstt, keeps Worker entries in
 * memory and writes the whole list to data.plmt after each change; sett must be loaded before
 * RemoveByTime or save run, which the Lcm constructor arranges when sett is null.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization.Formatters.Binary;
using System.Text;
namespace psm_u_data
{
    /// <summary>
    /// Глобальные функции и структуры
    /// </summary>
    public static class lmGlobalData
    {
        /// <summary>
        /// Shared settings read by Lcm.RemoveByTime and Lcm.save; stays null until loadSettings
        /// runs.
        /// </summary>
        public static LmSettings sett;
        public static string LM_FILE_USER_LIC()
        {
            return AppPath() + "\\psm_ui.dll";
        }
        /// <summary>
        /// Reloads the user file on every call, so the id follows the file's current content. When
        /// no user record is loaded, LOAD_USER_ID gives -1, and the cast turns that into
        /// 4294967295.
        /// </summary>
        public static UInt32 GET_ID_ORG()
        {
            function.GET_CURRENT_USER(LM_FILE_USER_LIC());

            int org = function.LOAD_USER_ID();
            return (uint)org;
        }
        public static string GET_NAME_ORG()
        {
            // Name comes from CurrentUser; if this read fails, CurrentUser keeps whatever an
            // earlier successful read put there.
            function.GET_CURRENT_USER(LM_FILE_USER_LIC());
            return function.CurrentUser.name;
        }

        public static string AppPath()
        {
            return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        }
        public static string lmSettFileName(string PathSrv) { return PathSrv + "\\Settings.pstt"; }
        public static string LicFileName(string PathSrv) { return PathSrv + "\\psm_lmt.pstt"; }

        /// <summary>
        /// загружает настройку PSM-сервера
        /// </summary>
        /// <param name="err">описание ошибки</param>
        public static bool loadSettings(ref string err, string PathSrv)
        {
            string xfilename = lmSettFileName(PathSrv);
            try
            {
                // FileMode.OpenOrCreate creates an empty file when none exists. Deserializing that
                // file throws, and the catch installs defaults (the assembly directory and 1
                // minute). The method still returns true because the file now exists.
                using (FileStream fs = new FileStream(xfilename, FileMode.OpenOrCreate))
                {
                    sett = (LmSettings)(new BinaryFormatter()).Deserialize(fs);
                }
            }
            catch (Exception ecx)
            {
                err = ecx.Message;
                sett = new LmSettings(AppPath(), 1);
            }
            // sett is never null at this point, so the result is false only when the file is still
            // absent after the attempt; err then holds the exception message.
            bool res = File.Exists(xfilename) && sett != null;
            return res;
        }
    }

    //---------------------------------------------------------------------------------------------------------------
    /// <summary>
    /// Настройки
    /// </summary>
    [Serializable]
    public class LmSettings
    {
        /// <summary>
        /// Shown instead of a number when the license file yields no positive count.
        /// </summary>
        private const string ErrCountLic = "(нет значения)";

        private string _PathSerever;
        /// <summary>
        /// Stored in seconds; the TimeWork property converts to and from minutes.
        /// </summary>
        private int _TimeWork;
        public LmSettings(string defPath, int defTimeMinutes)
        {
            TimeWork = defTimeMinutes;
            PathServer = defPath;
        }
        /// <summary>
        /// сохраняет настройку PSM-сервера
        /// </summary>
        /// <param name="PathSrv">Путь к серверу</param>
        public bool save(string PathSrv)
        {
            string xfilename = lmGlobalData.lmSettFileName(PathSrv);
            // Any I/O or serialization error becomes false rather than an exception.
            try
            {
                using (FileStream fs = new FileStream(xfilename, FileMode.OpenOrCreate))
                {
                    (new BinaryFormatter()).Serialize(fs, this);
                }
                return File.Exists(xfilename);
            }
            catch
            {
                return false;
            }
        }
        public string GetLicCount(string PathSrv)
        {
            // Constructing Lcm can itself load sett if it is still null, and LicCount then reads
            // the license file again.
            Lcm lm = new Lcm(PathSrv);
            int LCount = lm.LicCount(PathSrv);
            if (LCount <= 0) return ErrCountLic;
            return LCount.ToString();
        }

        //--------- поля отображаемые в PropertyGrid   -----------------

        [System.ComponentModel.DisplayName("1.Путь к серверу")]
        [System.ComponentModel.Description("Путь размещения файлов сервера лицензий")]
        public string PathServer
        {
            get { return _PathSerever; }
            set { _PathSerever = value; }
        }

        [System.ComponentModel.DisplayName("2.Время простоя")]
        [System.ComponentModel.Description("Время простоя в работе лицензии по истечении которого лицензия высвобождается (Задается в диапазоне от 1 до 120 минут)")]
        public int TimeWork {
            // Example: setting 5 stores 300, and reading gives 5 back.
            get { return _TimeWork / 60; }
            // Values outside 1 to 119 are ignored and the previous value stays. A constructor
            // argument out of that range therefore leaves the stored value at 0.
            set { if (value >= 1 && value < 120) _TimeWork = value * 60; }
        }

        [System.ComponentModel.DisplayName("3.Лицений")]
        [System.ComponentModel.Description("Максимально допустимое число одновременно работающих лицензий")]
        public string LCount
        {
            // Computed on every read from the license file, so each property grid refresh touches
            // the disk.
            get { return GetLicCount(PathServer); }
        }

        [System.ComponentModel.DisplayName("4.Пользователь")]
        [System.ComponentModel.Description("Имя обладателя лицензии (пользователя)")]
        public string UserOrgNamne
        {
            // Each read reloads the user file through function.GET_CURRENT_USER.
            get { return lmGlobalData.GET_NAME_ORG(); }
        }

        [System.ComponentModel.DisplayName("5.Номер")]
        [System.ComponentModel.Description("Номер обладателя лицензии (пользователя)")]
        public UInt32 IDOrgName
        {
            get { return lmGlobalData.GET_ID_ORG(); }
        }
    }

    /// <summary>
    /// Рабочий - запись журнала. Данные по использующимуся в данный момент компьютеру для использованию модуля.
    /// </summary>
    [Serializable]
    public class Worker
    {
        /// <summary>
        /// Key used by Lcm.find; the constructor sets it equal to UserName.
        /// </summary>
        public string id;
        public DateTime LastUse;
        public string UserName;
        public Worker(string _UserName)
        {
            UserName = _UserName;
            LastUse = DateTime.Now;
            id = _UserName;
        }
        /// <summary>
        /// Возвращает количество прошедших секунд с момента последнего сообщения.
        /// </summary>
        public long LenTime()
        {
            TimeSpan x = DateTime.Now - LastUse;
            // Counts whole seconds only; for example 1 day 2 h 3 min 4 s gives 86400 + 7200 + 180
            // + 4 = 93784.
            long s = x.Days * 86400L + x.Hours * 3600 + x.Minutes * 60 + x.Seconds;
            // A LastUse in the future gives a negative span. Anything below -1 is reported as
            // nearly long.MaxValue, so RemoveByTime treats that entry as expired.
            if (s < -1) return long.MaxValue - 1;
            return s;
        }
    }
    /// <summary>
    /// Журнал рабочих мест с использующимся модулем.
    /// </summary>
    public class Lcm
    {
        /// <summary>
        /// Allowed number of simultaneous workers, refreshed by LicCount. It is 0 when the license
        /// file is missing, unreadable or belongs to another organisation.
        /// </summary>
        private int _LicCount;
        public List<Worker> works;
        /// <summary>
        /// Path of data.plmt where the worker list is persisted; assigned only when the constructor
        /// runs to its end.
        /// </summary>
        private string ServerName;

        /// <summary>
        /// For each of the four bytes of OrgID and cnt, the byte is replaced by buff at the index
        /// held in key or keycnt, unless buff at that same position is 255, in which case the
        /// incoming byte is kept. The bytes are then reassembled in the machine's byte order. buff
        /// needs at least four bytes, otherwise the indexing throws.
        /// </summary>
        private void GetFromBuffer(byte[] buff, ref uint OrgID, ref uint cnt)
        {
            Int32[] key = { 0, 0, 0, 0 };
            Int32[] keycnt = { 0, 0, 0, 0 };
            byte[] tmpID = BitConverter.GetBytes(OrgID);
            byte[] tmpcnt = BitConverter.GetBytes(cnt);
            if (!(buff[0] == 255)) tmpID[0] = buff[key[0]];
            if (!(buff[1] == 255)) tmpID[1] = buff[key[1]];
            if (!(buff[2] == 255)) tmpID[2] = buff[key[2]];
            if (!(buff[3] == 255)) tmpID[3] = buff[key[3]];

            if (!(buff[0] == 255)) tmpcnt[0] = buff[keycnt[0]];
            if (!(buff[1] == 255)) tmpcnt[1] = buff[keycnt[1]];
            if (!(buff[2] == 255)) tmpcnt[2] = buff[keycnt[2]];
            if (!(buff[3] == 255)) tmpcnt[3] = buff[keycnt[3]];


            OrgID = BitConverter.ToUInt32(tmpID, 0);
            cnt = BitConverter.ToUInt32(tmpcnt, 0);
        }
        /// <summary>
        /// Получить информацию из бинарного файла
        /// </summary>
        private bool getFileLic(uint OrgID, ref uint cnt, string PathSrv)
        {
            string fn = lmGlobalData.LicFileName(PathSrv);
            // ReadBytes returns up to 5120 bytes, so a shorter file gives a shorter array. Fewer
            // than four bytes makes GetFromBuffer throw outside this try, and LicCount's catch
            // absorbs it.
            byte[] data = new byte[5120];
            try
            {
                using (FileStream fs = new FileStream(fn, FileMode.Open))
                {
                    using (BinaryReader bw = new BinaryReader(fs, Encoding.Default))
                    {
                        data = bw.ReadBytes(5120);
                    }
                }
            }
            catch
            {
                return false;
            }
            uint orgidTemp = 0;
            uint cntTemp = 0;
            GetFromBuffer(data, ref orgidTemp, ref cntTemp);

            // The file counts only when it names the same organisation. A count of 0 is treated as
            // no license and leaves cnt unchanged.
            if (OrgID != orgidTemp) return false;
            if (cntTemp != 0) cnt = cntTemp;
            return cntTemp != 0;
        }

        /// <summary>
        /// Возвращает количество лицензий из файла
        /// </summary>
        public int LicCount(string PathSrv)
        {
            // Reset first so that any failure, including an exception from GET_ID_ORG or a short
            // file, yields 0.
            _LicCount = 0;
            try
            {
                uint MOrgID = lmGlobalData.GET_ID_ORG();
                uint MLCount = 0;
                if (getFileLic(MOrgID, ref MLCount, PathSrv)) _LicCount = (int)MLCount;
            }
            catch
            {
            }
            return _LicCount;
        }
        public Lcm(string PathSrv)
        {
            string err="";
            // Settings are loaded once per process, and later instances reuse sett.
            if (lmGlobalData.sett == null)
                if (!lmGlobalData.loadSettings(ref err, PathSrv))
                    {
                    System.Windows.Forms.MessageBox.Show("Не могу загрузить или инициализировать настройки.\n" + err);
                    // Returning here leaves works and ServerName null.
                    return; 
                    }
           
            _LicCount = LicCount(PathSrv);
            ServerName = PathSrv + "\\data.plmt";
            // Starts empty; the journal file is read only when load is called.
            works = new List<Worker>();
        }
        /// <summary>
        /// Отправить сообщение из процесса работающего с данными. Операция вызывается по таймеру. 
        /// Получив сообщение сервер лицензий обновляет информацию о последнем использовании лицензии.
        /// </summary>
        public bool SendMessageUse(string id)
        {
            if (id is null) return false;

            // Only a known id is refreshed and saved; an unknown id returns false and nothing is
            // written.
            Worker w = find(id);
            if (w != null)
            {
                w.LastUse = DateTime.Now;
                save();
            }

            return w != null;
        }
        /// <summary>
        /// Найти рабочего по id
        /// </summary>
        public Worker find(string id)
        {
            // Returns the first match or null; throws if works is null.
            return works.Find(delegate (Worker x) { return x.id.ToString() == id; });
        }
        /// <summary>
        /// Запрос на взятие лицензии. Процесс запрашиевает лицензию на использование. Очищает журнал от старых записей.
        /// </summary>
        public bool QueryWork(uint OrgId, Worker w, string PathSrv)
        {
            uint cnt = 0;
            // The license file is re-read on each request, but the capacity check below uses
            // _LicCount from the last LicCount call, not cnt.
            if (!getFileLic(OrgId, ref cnt, PathSrv)) return false;
            RemoveByTime();
            // A worker already in the journal is accepted again without taking another slot.
            if (find(w.id.ToString()) != null)
            {
                w.LastUse = DateTime.Now;
                return save();
            }
            // Equality test: once the journal holds exactly _LicCount entries, new workers are
            // refused.
            if (works.Count == _LicCount) return false;
            return add(w);
        }
        /// <summary>
        /// Удаляет объекты из журнала, которые не выводили сообщения о своей работе длительное время.
        /// </summary>
        public bool RemoveByTime()
        {
            // TimeWork is in minutes, so with 5 minutes an entry idle for more than 300 s
            // qualifies.
            List<Worker> listWTime = works.FindAll(delegate (Worker x) { return x.LenTime() > lmGlobalData.sett.TimeWork * 60; });
            if (!(listWTime is null))
            {
                foreach (Worker w in listWTime)
                {
                    // Expired entries are removed only while the journal is at or above capacity.
                    // The method returns after the first successful removal, so each call frees at
                    // most one slot.
                    if (works.Count >= _LicCount)
                    {
                        if (works.Remove(w)) return save();
                    }
                }
            }
            // False means no entry was removed.
            return false;
        }
        public bool RemoveWork(string id)
        {
            if (id is null) return false;
            int LLen = works.Count;
            Worker w = find(id);
            if (w != null) works.Remove(w);
            // Saves only when the list actually shrank.
            if (LLen > works.Count) return save();
            return false;
        }
        public bool add(Worker w)
        {
            // Covers instances whose constructor returned early.
            if (works is null) works = new List<Worker>();
            works.Add(w);
            return save();
        }
        public bool load()
        {
            try
            {
                // As in loadSettings, a missing file is created empty and deserialization then
                // throws. The message is shown and the current list is written back through save.
                using (FileStream fs = new FileStream(ServerName, FileMode.OpenOrCreate))
                {
                    works = (List<Worker>)(new BinaryFormatter()).Deserialize(fs);
                }
                return File.Exists(ServerName) && works != null;
            }
            catch (System.Exception ecx)
            {
                System.Windows.Forms.MessageBox.Show(ecx.Message);
                return save();
            }
        }
        public bool save()
        {
            // The directory created is sett.PathServer, while ServerName comes from the path given
            // to the constructor, so the two can differ.
            if (!Directory.Exists(lmGlobalData.sett.PathServer)) Directory.CreateDirectory(lmGlobalData.sett.PathServer);
            try
            {
                using (FileStream fs = new FileStream(ServerName, FileMode.OpenOrCreate))
                {
                    (new BinaryFormatter()).Serialize(fs, works);
                }
                return File.Exists(ServerName);
            }
            catch
            {
                return false;
            }
        }
    }
}
