using System.Windows.Forms;
using System.Linq;

using Autodesk.AutoCAD.Runtime;
using ide = System.Drawing.Point;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Trassa = obmevel.psm_knl.psm_Kernel.Trassa;
using Trasses = obmevel.psm_knl.psm_Kernel.Trasses;
using piket = obmevel.psm_knl.psm_Kernel.piket;
using psm_acad_Global = obmevel.psm_knl.psm_acad_Global;
using System.Collections.Generic;

namespace psm_ifc
{
    /// <summary>
    /// AutoCAD command class that exports the project routes into one combined model file under the
    /// kernel's IFC folder.
    /// </summary>
    public class psm_commands_test_ifc
    {
        [CommandMethod("PSM_TEST_IFC")]
        public void test()
        {
            // The folder is the kernel's IfcPathName, or the work folder when that is not set; the
            // trailing backslash is required because the file name is appended by plain
            // concatenation, not Path.Combine.
            string dir = (string.IsNullOrEmpty(obmevel.psm_knl.psm_Global.psm_Vars.IfcPathName) ? obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(true) : obmevel.psm_knl.psm_Global.psm_Vars.IfcPathName) + @"\";
            // The output path is set through a static field before CreateToms and Convert run, so
            // it must be assigned first.
            Psln2Icf.outputFile = dir + "Сводный файл модели.IFC";
            LoadWellContours();
            // The route collection is read before the try block, so an exception thrown here
            // reaches AutoCAD and is not swallowed.
            var TOMS = Psln2Icf.CreateToms(obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses);

            try
            {

                // The same route collection goes in twice, once already turned into the array of
                // models and once as the source routes.
                Psln2Icf.Convert(TOMS.ToArray(), obmevel.psm_knl.psm_Global.psm_Vars.PrTrasses);

            }
            catch (System.Exception)
            {
            }

        }

        /// <summary>
        /// Fills the kernel's well contour lists from the drawing, by the layers psm_acad_Global
        /// names for them: telephone well outlines and their covers (PSM_CONTUR_COL_SS,
        /// PSM_CONTUR_CVR_SS), and the bottom, wall, make-up beam, slab and cover of a water well
        /// on layers starting with ROOT_VD and DNO_, WALL, DBAL, PLIT, LUCK (what follows on the
        /// layer name is the part's name, e.g. the slab mark). Outlines come as polyline vertices
        /// (a closed one ends on its first vertex again), covers as the centre of the entity;
        /// H1 and H2 are the values the entity carries as point data.
        /// </summary>
        public static void LoadWellContours()
        {
            var lists = new Dictionary<string, List<piket>>
            {
                { psm_acad_Global.PSM_CONTUR_COL_SS, psm_acad_Global.Conturs_ss_Vallevo = new List<piket>() },
                { psm_acad_Global.PSM_CONTUR_CVR_SS, psm_acad_Global.Covers_ss_Vallevo = new List<piket>() },
                { psm_acad_Global.ROOT_VD + psm_acad_Global.DNO_, psm_acad_Global.Objs_vd_Dno = new List<piket>() },
                { psm_acad_Global.ROOT_VD + psm_acad_Global.WALL, psm_acad_Global.Objs_vd_Wall = new List<piket>() },
                { psm_acad_Global.ROOT_VD + psm_acad_Global.DBAL, psm_acad_Global.Objs_vd_DobBalk = new List<piket>() },
                { psm_acad_Global.ROOT_VD + psm_acad_Global.PLIT, psm_acad_Global.Objs_vd_Plits = new List<piket>() },
                { psm_acad_Global.ROOT_VD + psm_acad_Global.LUCK, psm_acad_Global.Objs_vd_Luck = new List<piket>() },
            };
            Database db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                BlockTableRecord ms = (BlockTableRecord)tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead);
                foreach (ObjectId id in ms)
                {
                    Entity ent = (Entity)tr.GetObject(id, OpenMode.ForRead);
                    string key = lists.Keys.FirstOrDefault(k => ent.Layer == k || k.StartsWith(psm_acad_Global.ROOT_VD) && ent.Layer.StartsWith(k));
                    if (key == null) continue;
                    bool cover = key == psm_acad_Global.PSM_CONTUR_CVR_SS || key == psm_acad_Global.ROOT_VD + psm_acad_Global.LUCK;
                    Polyline pl = ent as Polyline;
                    piket p = cover ? psm_cfunc.dwg_loader.acadnet_Entity_Center2d(ref ent) : pl != null ? psm_cfunc.dwg_loader.acadnet_Primitive_Load_CoordPolyLine2D_FOR_TRASSA(pl) : null;
                    if (p == null) continue;
                    if (!cover && pl.Closed) p.Add(new piket(p.x, p.y));
                    p.Name = ent.Layer.Substring(key.Length);
                    psm_cfunc.dwg_loader.acadnet_Piket_GetXdata(ref p, ent);
                    lists[key].Add(p);
                }
                tr.Commit();
            }
        }

    }
    /// <summary>
    /// Shared constants and lookups for the export: rebar, concrete and material labels,
    /// classification codes and unit tags.
    /// </summary>
    class Utils
    {
        /// <summary>
        /// Класс арматуры А240 (А-I)
        /// </summary>
        public const string ARMT_CLASS_A_I = "А240";
        /// <summary>
        /// Класс арматуры А300 (А-II)
        /// </summary>
        public const string ARMT_CLASS_A_II = "А300";
        /// <summary>
        /// Класс арматуры А400 (А-III)
        /// </summary>
        public const string ARMT_CLASS_A_III = "А400";
        /// <summary>
        /// Класс арматуры А600 (А-IV)
        /// </summary>
        public const string ARMT_CLASS_A_IV = "А600";
        /// <summary>
        /// Класс арматуры А800 (А-V)
        /// </summary>
        public const string ARMT_CLASS_A_V = "А800";
        /// <summary>
        /// Класс арматуры А1000 (А-VI)
        /// </summary>
        public const string ARMT_CLASS_A_VI = "А1000";
        /// <summary>
        /// Класс бетона B7,5
        /// </summary>
        public const string BETON_75 = "B7,5";
        /// <summary>
        /// Класс бетона B15
        /// </summary>
        public const string BETON_15 = "B15";
        /// <summary>
        /// Класс бетона B25
        /// </summary>
        public const string BETON_25 = "B25";

        /// <summary>
        /// Код ММСК-900-5.0 для бетона
        /// </summary>
        public const string CODE_MMSK_5_0_BETON = "СТ 00 10";
        /// <summary>
        /// Код ММСК-900-5.0 для железобетона
        /// </summary>
        public const string CODE_MMSK_5_0_BETON_FER = "СТ 00 15";
        /// <summary>
        /// Материал бетон
        /// </summary>
        public const string MATER_BETON = "Бетон";
        /// <summary>
        /// Материал железобетон
        /// </summary>
        public const string MATER_BETON_FER = "Железобетон";
        /// <summary>
        /// Материал чугун
        /// </summary>
        public const string MATER_CAST_IRON = "Чугун";
        /// <summary>
        /// Код ММСК-900-5.0 для бетона сборного
        /// </summary>
        public const string CODE_MMSK_5_0_BETON_SBR = "СТ 00 10 01";
        /// <summary>
        /// Код ММСК-900-5.0 для бетона монолитного
        /// </summary>
        public const string CODE_MMSK_5_0_BETON_MON = "СТ 00 10 02";
        /// <summary>
        /// Код ММСК-900-5.0 для железобетона сборного
        /// </summary>
        public const string CODE_MMSK_5_0_BETON_SBR_FER = "СТ 00 15 01";
        /// <summary>
        /// Код ММСК-900-5.0 для железобетона монолитного
        /// </summary>
        public const string CODE_MMSK_5_0_BETON_MON_FER = "СТ 00 15 02";
        /// <summary>
        /// Наименование бетона сборного
        /// </summary>
        public const string BETON_SBR = "Бетон сборный";
        /// <summary>
        /// Наименование бетона монолитного
        /// </summary>
        public const string BETON_MON = "Бетон монолитный";
        /// <summary>
        /// Наименование железбетона сборного
        /// </summary>
        public const string BETON_SBR_FER = "Железобетон сборный";
        /// <summary>
        /// Наименование железобетона монолитного
        /// </summary>
        public const string BETON_MON_FER = "Железобетон монилитный";
        /// <summary>
        /// Уровень ответственности КС-1
        /// </summary>
        public const string LEVEL_RESP_CONST_001 = "КС-1";
        /// <summary>
        /// Уровень ответственности КС-2
        /// </summary>
        public const string LEVEL_RESP_CONST_002 = "КС-2";
        /// <summary>
        /// Уровень ответственности КС-3
        /// </summary>
        public const string LEVEL_RESP_CONST_003 = "КС-3";


        #region Единица измерения
        /// <summary>
        /// Единица измерения мм
        /// </summary>
        public const string psm_mm = "{мм}";
        /// <summary>
        /// Единица измерения м
        /// </summary>
        public const string psm_m = "{м}";
        /// <summary>
        /// Единица измерения км
        /// </summary>
        public const string psm_km = "{км}";
        /// <summary>
        /// Без единицы измерения
        /// </summary>
        public const string psm_none = "{none}";
        /// <summary>
        /// Куб. м
        /// </summary>
        public const string psm_m3 = "{куб.м}";
        /// <summary>
        /// Кило Ньютонов (кН)
        /// </summary>
        public const string psm_kilo = "{кило}";
        /// <summary>
        /// Мега Ньютонов (мН)
        /// </summary>
        public const string psm_mega = "{мега}";
        #endregion


        /// <summary>
        /// Вычисление длинны отрезка в трёх мерном пространстве по трём координатам
        /// </summary>
        /// <param name="x0">Старт X</param>
        /// <param name="y0">Старт Y</param>
        /// <param name="z0">Старт Z</param>
        /// <param name="x1">Финиш X</param>
        /// <param name="y1">Финиш Y</param>
        /// <param name="z1">Финиш Z</param>
        /// <returns>Длина отрезка</returns>
        public static double Module(double x0, double y0, double z0, double x1, double y1, double z1)
        {
            // Example: from (0,0,0) to (3,4,12) the result is sqrt(9+16+144) = 13.
            return System.Math.Sqrt(System.Math.Pow(x1 - x0, 2) + System.Math.Pow(y1 - y0, 2) + System.Math.Pow(z1 - z0, 2));
        }
        /// <summary>
        /// Получение объекта класса
        /// </summary>
        /// <param name="t">Трасса</param>
        /// <returns>Класс объекта</returns>
        public static string MGE_Get_ObjectName(Trassa t)
        {
            // Matching is exact and case-sensitive on the network type text, so any other spelling
            // falls through to the generic name.
            if (t.TypeComm == "Водопровод") return "Наружные сети водоснабжения";
            if (t.TypeComm == "Дождевая канализация") return "Наружные сети дождевой канализации";
            if (t.TypeComm == "Теплосеть") return "Наружные сети теплоснабжения";
            if (t.TypeComm == "Телефонная канализация") return "Наружные сети связи";
            if (t.TypeComm == "Кабельная канализация") return "Наружные сети кабельной канализации";
            if (t.TypeComm == "Сеть электроснабжения от 110 кВ") return "Наружные кадельнын сети";
            // Any unlisted network type, including an empty one, gets this generic name rather
            // than null.
            return "Наружные сети";
        }

        /// <summary>
        /// Получение кода ММСК-900-5.0
        /// </summary>
        /// <param name="t">Трасса</param>
        /// <param name="forBuild">Флаг принадлежности ко сборке или нет</param>
        /// <returns>Код ММСК-900-5.0</returns>
        public static string GetCode_MMSK_T(Trassa t, bool forBuild = false)
        {
            // A null route yields an empty code instead of throwing.
            if (t != default(Trassa))
            {
                // Each network type maps to one code per branch. Types not listed in the chosen
                // branch return an empty string.
                var comm = t.TypeComm;
                //Трубопроводы для соответствующих сборок
                if (forBuild)
                {
                    // With forBuild set, only these four types have a code. Every other type
                    // returns empty, even those the pipeline branch knows.
                    if (comm == "Водопровод") return "ВН ЛО 10 50 10";
                    if (comm == "Дождевая канализация") return "ВН ЛО 10 50 20";
                    if (comm == "Теплосеть") return "ВН ЛО 10 50 30";
                    if (comm == "Телефонная канализация") return "ВН ЛО 20 20 20";
                }
                else
                {
                    //Трубопроводы
                    if (comm == "Водопровод") return "СС 40 25";
                    // Checks run top to bottom and the first match returns, so an earlier line
                    // decides the result for a repeated type.
                    if (comm == "Телефонная канализация") return "СС 40 45";
                    if (comm == "Теплосеть") return "СС 40 20";
                    // These two heat-network lines are never reached, because the line before
                    // already returns for the same type.
                    if (comm == "Теплосеть") return "СС 30 20 10 10";
                    if (comm == "Теплосеть") return "СС 30 20 10 20";
                    if (comm == "Дождевая канализация") return "СС 40 30 10";
                    if (comm == "Дренаж") return "СС 40 35";
                    // Domestic sewer returns here, so its second mention in the next condition
                    // never matches.
                    if (comm == "Напорная канализация" || comm == "Бытовая канализация") return "СС 30 40 10 10";
                    if (comm == "Газопровод" || comm == "Бытовая канализация") return "СС 40 40";
                }
            }
            // The empty string is the "no code" result for both a null route and an unknown type.
            // Callers must treat it as absent.
            return "";
        }

        /// <summary>
        /// Получение кода ММСК-900-5.0
        /// </summary>
        /// <param name="_obj">Объект</param>
        /// <returns>Код ММСК-900-5.0</returns>
        public static string GetCode_MMSK(object _obj)
        {
            // Only a Communic gives a code, taken from its route with forBuild off. Any other
            // object, or a Communic whose route is not a Trassa, gives an empty code.
            if (_obj is obmevel.psm_knl.psm_Kernel.Communic)
                return GetCode_MMSK_T((_obj as obmevel.psm_knl.psm_Kernel.Communic).MyTrassa as Trassa, false);
            else
                return "";
        }

    }

}
