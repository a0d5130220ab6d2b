/*
 * Holds shared helpers: mapping a communication type name to a short mark, detecting a remote
 * desktop session through user32 GetSystemMetrics, finding the right screen edge for placing a
 * window, and deriving the working folder from the assembly location. isSetDefPositionWin combines
 * the session check with the screen-edge helper. A TCP listener on a fixed port is also kept as a
 * static.
 */
using System;
using System.Net.Sockets;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using obmevel.psm_knl;
using psm_Kernel = obmevel.psm_knl.psm_Kernel;

namespace psm_cfunc
{
    public static class psm_sys
    {
        /// <summary>
        /// Passed to GetSystemMetrics; a nonzero result means the process runs in a remote desktop
        /// session.
        /// </summary>
        public const int SM_REMOTESESSION = 0x1000;

        [System.Runtime.InteropServices.DllImport("user32", EntryPoint = "GetSystemMetrics")]
        static extern int GetSystemMetrics(int sm);
        /// <summary>
        /// Маркировка типа коммуникации
        /// </summary>
        /// <param name="trs">Трасса</param>
        /// <returns>Маркировка</returns>
        public static string MarkTypeComm(psm_Kernel.Trassa trs)
        {
            // Exact, case-sensitive matches; an unknown or null type gives "(не установлен)".
            // Several types share a mark, e.g. both "Дренаж" and "Лотковый водосбор" give "Д.".
            string comm = trs.TypeComm;
            if (comm == "Водопровод") return "В1";
            else if (comm == "Бытовая канализация") return "K1";
            else if (comm == "Напорная канализация") return "КН";
            else if (comm == "Дренаж") return "Д.";
            else if (comm == "Дождевая канализация") return "K2";
            else if (comm == "Лотковый водосбор") return "Д.";
            else if (comm == "Телефонная канализация") return "СС";
            else if (comm == "Кабельная канализация") return "КК";
            else if (comm == "Теплосеть") return "ТС";
            else if (comm == "Сеть электроснабжения от 110 кВ") return "КЛ";
            else if (comm == "Газопровод") return "Г";
            else if (comm == "Проект ГНБ (кабель)") return "КЛ";
            else if (comm == "Проект ГНБ (НК)") return "НК";
            else if (comm == "Проект ГНБ (В1)") return "В1";
            else if (comm == "Коллектор") return "Колл";
            else if (comm == "Метрополитен") return "Метро";
            else if (comm == "Проект ГНБ (газопровод)") return "Г";
            else if (comm == "Азотопровод") return "Азт";

            else if (comm == "Сеть СО2") return "СО2";
            else if (comm == "Топливопровод") return "Топливо";
            else if (comm == "Нефтепровод") return "НФ";
            else return "(не установлен)";
        }
        /// <summary>
        /// Проверка удаленная сессия или нет
        /// </summary>
        public static bool IsRemotSession()
        {
            try
            {
                // Any failure of the native call is treated as a local session.
                int SSF = GetSystemMetrics(SM_REMOTESESSION);
                return SSF != 0;
            }
            catch { return false; }
        }
        /// <summary>
        /// Получить левую границу с учетом виртуального экрана
        /// </summary>
        public static int getLeftVitualScreen()
        {
            // The gap between the virtual screen's right edge and the working area's right edge,
            // e.g. 2560 and 1920 give 640; when they coincide the working area's right edge is
            // used instead.
            int L = SystemInformation.VirtualScreen.Right - SystemInformation.WorkingArea.Right;
            if (L == 0) L = SystemInformation.WorkingArea.Right;
            return L;
        }
        /// <summary>
        /// Проверка на умалчиваемую позицию "Окраска труб"
        /// </summary>
        /// <param name="L">Левый край экрана</param>
        /// <returns>true - коректирование</returns>
        /// <param name="offset">офсет от краев экрана- стандартное значение 10</param> 
        public static bool isSetDefPositionWin(int L,int offset)
        {
            // True when the left edge lies within offset of the right boundary, e.g. offset 10 and
            // a working area ending at 1920 make 1915 qualify.
            if (IsRemotSession()) return L > getLeftVitualScreen()-offset;
            else return L > SystemInformation.WorkingArea.Right-offset;
        }
            /// <summary>
            /// Функция получения рабочей папки
            /// </summary>
            /// <param name="ReplText">убрать окончание для определения вышестоящей папки</param>
            /// <returns>Рабочий путь</returns>
            public static string _sys_GetAppPathWork(bool ReplText)
        {
            
             string lPath =System.Reflection.Assembly.GetExecutingAssembly().Location;
             // Upper-casing makes the replacements below match regardless of case, and the
             // returned path is upper case whether or not they run.
             string l_path = System.IO.Path.GetDirectoryName(lPath).ToUpper();
            if (ReplText)
            {
                // Each MLOCAL or MREMOTE subfolder pair is cut wherever it occurs, so
                // "C:\App\MLOCAL\AC" becomes "C:\APP".
                l_path = l_path.Replace("\\MLOCAL\\AC", "");
                l_path = l_path.Replace("\\MREMOTE\\AC", "");
                 l_path = l_path.Replace("\\MLOCAL\\OLD", "");
                l_path = l_path.Replace("\\MREMOTE\\OLD", "");

                l_path = l_path.Replace("\\MLOCAL\\ZW", "");
                l_path = l_path.Replace("\\MREMOTE\\ZW", "");

                l_path = l_path.Replace("\\MLOCAL\\BC", "");
                l_path = l_path.Replace("\\MREMOTE\\BC", "");

                l_path = l_path.Replace("\\MLOCAL\\NC", "");
                l_path = l_path.Replace("\\MREMOTE\\NC", "");

                l_path = l_path.Replace("\\MLOCAL\\GS", "");
                l_path = l_path.Replace("\\MREMOTE\\GS", "");
            }
            return l_path;
        }



    }
    public static class PSM_TCP_SERVER
    {
        public static int port = 8009;
        /// <summary>
        /// The listener is built in the static initializer from port's value at that time, so
        /// changing port later does not move it, and it accepts nothing until Start is called.
        /// </summary>
        static public TcpListener tcpListener = new TcpListener(port);
    }
}
