''' <summary>
''' Defines the program's shared fixed vocabulary: enumerations, option and menu texts, drawing
''' layer names, XData and dictionary names, image file names, number format patterns, integer
''' command codes and four small functions. Nearly every member is a Const that is compared by
''' value, so constants with identical text, such as TOP_ZDANIE, OBJ_ZDANIE and
''' TYPE_ELEM_CONNECT_HOME, cannot be told apart once stored. The List and array fields LGL, TKRP_,
''' TC_MP_, TC_TU_LIST, TC_TP_LIST and SH_KEY, together with BUF_NAME, are mutable module state that
''' every caller shares, unlike the constants. TypePiket_LIT_TO_RUS and TypePiket_RUS_TO_LIT convert
''' between the two families of elevation-label suffixes declared here, SetTypeGaz picks a pressure
''' class using thresholds that end at USER_PLAN_P, and LOAD_METERS builds a fresh list of the six
''' MAT_ names.
''' </summary>
Public Module psm_constants
    ''' <summary>
    ''' Members get implicit Integer values from 0 in declaration order, PPU_KRAN = 0 through
    ''' PPU_STYK_SVARNOY = 9, so inserting or reordering a member renumbers every member after it.
    ''' </summary>
    Public Enum PPU_ELEMENT
        PPU_KRAN
        PPU_VOZ_KRAN
        PPU_KRAN_VOZ
        PPU_VOZ
        PPU_TROYNIK_STD
        PPU_TROYNIK_OTV
        PPU_TROYNIK_OTV_PAR
        PPU_OTVOD
        PPU_OTVOD_VERT
        PPU_STYK_SVARNOY
    End Enum
    ''' <summary>
    ''' Implicit values run A4 = 0, A3 = 1, A2 = 2, A1 = 3 and A0 = 4, so a larger value means a
    ''' larger sheet; for example, a test such as value &gt; FORMATS.A3 selects A2, A1 and A0.
    ''' </summary>
    Public Enum FORMATS
        A4
        A3
        A2
        A1
        A0
    End Enum
    ''' <summary>
    ''' KNIGA is 0 and ALBOM is 1, so an ORIENT variable that has never been assigned holds KNIGA,
    ''' the default value of an enum.
    ''' </summary>
    Public Enum ORIENT
        KNIGA
        ALBOM
    End Enum
    ''' <summary>
    ''' The identifiers are Cyrillic words, which Visual Basic allows. ToString on a member returns
    ''' that word, and the members take the values 0 to 4 in the order shown.
    ''' </summary>
    Public Enum CStatus
        Проектируемая
        Действующая
        Бездействующая
        Демонтируемая
        Строящаяся
    End Enum
    ''' <summary>
    ''' A mutable shared list whose five entries equal LG_RUS, LG_ENG, LG_UKR, LG_LIT and LG_DEU, in
    ''' that order. Because it is a field and not a constant, adding or removing items changes it
    ''' for every reader for the rest of the run.
    ''' </summary>
    Public LGL As New List(Of String) From {
        "Русский",
        "English",
        "Український",
        "lietuvių",
        "Deutsch"
    }
    ''' <summary>
    ''' Purpose labels that are matched as whole strings, so spelling, case and spacing must agree
    ''' exactly with these values.
    ''' </summary>
    Public Const PURP_NET_LIV As String = "Ливневый сток"
    Public Const PURP_NET_VTS As String = "Водовыпуск теплосети"
    Public Const PURP_NET_VNK As String = "Выпуск с напорной канализации"
    ''' <summary>
    ''' A Public variable, not a Const, so it can be reassigned at run time, and every later reader
    ''' sees the new buffer name.
    ''' </summary>
    Public BUF_NAME As String = "psm_profil_buffer"
    ''' <summary>
    ''' These are the nine Russian elevation-label suffixes. Each one pairs with the L_ constant
    ''' that has the same tail (VTR with L_VTR, NSK with L_NSK and so on), and the two TypePiket_
    ''' functions map along these pairs. All nine values are distinct, so each maps back to exactly
    ''' one partner.
    ''' </summary>
    Public Const VTR As String = "в.тр."
    Public Const ATR As String = "о.тр."
    Public Const LTR As String = "лот."
    Public Const NTR As String = "н.тр."
    Public Const NSK As String = "н.скв."
    Public Const VSK As String = "в.скв."
    Public Const NKN As String = "н.к."
    Public Const VKN As String = "в.к."
    Public Const PKN As String = "п.к."
    ''' <summary>
    ''' These are the counterparts of the Russian suffixes above, and all nine are distinct. A new
    ''' suffix needs a constant in both families and a branch in both TypePiket_ functions;
    ''' otherwise it passes through both functions unchanged.
    ''' </summary>
    Public Const L_VTR As String = "v.v."
    Public Const L_ATR As String = "v.as."
    Public Const L_LTR As String = "lat."
    Public Const L_NTR As String = "v.a."
    Public Const L_NSK As String = "g.a."
    Public Const L_VSK As String = "g.v."
    Public Const L_NKN As String = "k.a."
    Public Const L_VKN As String = "k.v."
    Public Const L_PKN As String = "k.p."
    ''' <summary>
    ''' These are the results of SetTypeGaz: LOW below 0.005, MID from 0.005 up to but not including
    ''' 0.3, HI2 from 0.3 up to but not including USER_PLAN_P, and HI1 at or above USER_PLAN_P.
    ''' </summary>
    Public Const TYPE_GAZ_HI1 As String = "Высокого давления I категории"
    Public Const TYPE_GAZ_HI2 As String = "Высокого давления II категории"
    Public Const TYPE_GAZ_MID As String = "Среднего давления"
    Public Const TYPE_GAZ_LOW As String = "Низкого давления"
    ''' <summary>
    ''' Each string holds five space-padded columns separated by "|": the language's name in
    ''' Russian, English, Lithuanian, Ukrainian and German. Splitting on "|" gives fields that still
    ''' carry their padding, so they must be trimmed before any comparison; for example, the second
    ''' field of L_DEU trims to "German".
    ''' </summary>
    Public Const L_RUS As String = "Русский    | Russian    | rusų         | Російська мова | Russisch   "
    Public Const L_ENG As String = "Английский | English    | Anglų        | Англійська     | Englisch   "
    Public Const L_LIT As String = "Литовский  | Lithuanian | lietuvių     | Литовський     | litauisch  "
    Public Const L_UKR As String = "Украинский | Ukrainian  | Ukrainiečių  | Український    | ukrainisch "
    Public Const L_DEU As String = "Немецкий   | German     | Vokiškas     | Німецький      | Deutsch    "
    ''' <summary>
    ''' Each value equals, after trimming, the column of the matching L_ string that is written in
    ''' that language itself: LG_RUS is field 1 of L_RUS, LG_ENG is field 2 of L_ENG, LG_LIT is
    ''' field 3 of L_LIT, LG_UKR is field 4 of L_UKR and LG_DEU is field 5 of L_DEU.
    ''' </summary>
    Public Const LG_ENG As String = "English"
    Public Const LG_RUS As String = "Русский"
    Public Const LG_UKR As String = "Український"
    Public Const LG_LIT As String = "lietuvių"
    Public Const LG_DEU As String = "Deutsch"
    ''' <summary>
    ''' Two display choices for angle precision: whole degrees, or precision to one minute of arc.
    ''' </summary>
    Public Const FORMAT_ANG_DRGERSS As String = "Целое число в градусах"
    Public Const FORMAT_ANG_MINUTE As String = "Точность до уголовой минуты"

    ''' <summary>
    ''' A mutable list holding three of the six TKRP_ values, namely TKRP_NONE, TKRP_SHPT and
    ''' TKRP_STNG, in that order, so index 0 is the no-support entry.
    ''' </summary>
    Public TKRP_ As New List(Of String)({
        "без крепления", 'ничего не вводится
        "шпунт",
        "стена в грунте"
    })

    ''' <summary>
    ''' Each of these lines declares one of a pair of alternatives, for the angle side and for
    ''' length measured along well axes or along well walls.
    ''' </summary>
    Public Const ANGEL_INNER As String = "Внутренний"
    Public Const ANGEL_OUTER As String = "Внешний"
    Public Const LEN_AXIS As String = "По осям колодцев"
    Public Const LEN_WALL As String = "По стенкам колодцев"
    ''' <summary>
    ''' These are the six material names that LOAD_METERS returns, in this order. MAT_STE has the
    ''' same text as MATER_STD_STEEL, so the two are equal in any comparison.
    ''' </summary>
    Public Const MAT_STE As String = "Сталь"
    Public Const MAT_CHU As String = "Чугун"
    Public Const MAT_PET As String = "Полиэтилен"
    Public Const MAT_PVH As String = "Поливинилхлорид"
    Public Const MAT_BET As String = "Железобетон"
    Public Const MAT_STP As String = "Стеклопластик"

    ''' <summary>
    ''' Each option starts with its ordinal "1." to "5.", so an ordinal sort keeps them in menu
    ''' order. QM_MODE_OUT_Q alone ends with a trailing space, which is part of its value for exact
    ''' comparisons.
    ''' </summary>
    Public Const QM_MODE_OUT_Q As String = "1. Q - Расчетный расход "
    Public Const QM_MODE_OUT_QV As String = "2. Q + V-скорость"
    Public Const QM_MODE_OUT_QQV As String = "3. Q + V + QN-пропускн. способность трубы"
    Public Const QM_MODE_OUT_QVS As String = "4. Q + V + S-площадь сбора воды, га"
    Public Const QM_MODE_OUT_PAR As String = "5. Все расчетные параметры"

    ''' <summary>
    ''' Two choices for the surface from which depth is drawn: planned ground first, or both
    ''' existing and planned ground.
    ''' </summary>
    Public Const MODE_DRAW_GLUBINA_PRIOR_RED As String = "В приоритете от планируемой земли"
    Public Const MODE_DRAW_GLUBINA_ALL_ZEM As String = "От существующей и планируемой земли"

    ''' <summary>
    ''' Three mutually exclusive choices for which elevation is labelled: the structure's, the
    ''' pipe's with the structure's in brackets, or only the pipe's.
    ''' </summary>
    Public Const MODE_DRAW_PIKET_SOOR_ONLY As String = "Отметка сооружения в приоритете"
    Public Const MODE_DRAW_PIKET_SOOR_PIPE As String = "Отметка трубы (отм. сооружения)"
    Public Const MODE_DRAW_PIKET_PIPE_ONLY As String = "Только отметка трубы"


    Public Const G_KOL_K7 As String = "К-7"
    Public Const G_KOL_K8 As String = "К-8"

    ''' <summary>
    ''' TYPE_ELEM_CONNECT_NONE is a parenthesised placeholder, so a test for "no connection" must
    ''' compare against this constant. TYPE_ELEM_CONNECT_HOME has the same text as TOP_ZDANIE and
    ''' OBJ_ZDANIE.
    ''' </summary>
    Public Const TYPE_ELEM_CONNECT_NONE As String = "(ничего)"
    Public Const TYPE_ELEM_CONNECT_STAB As String = "Заглушка"
    Public Const TYPE_ELEM_CONNECT_VVOD As String = "Цокольный ввод"
    Public Const TYPE_ELEM_CONNECT_DKCL As String = "Дождеприемный колодец"
    Public Const TYPE_ELEM_CONNECT_COLD As String = "Магистральный колодец"
    Public Const TYPE_ELEM_CONNECT_PULV As String = "Пескоуловитель"
    Public Const TYPE_ELEM_CONNECT_JRUV As String = "Жироуловитель"
    Public Const TYPE_ELEM_CONNECT_SKNS As String = "КНС"
    Public Const TYPE_ELEM_CONNECT_SLOC As String = "ЛОС"
    Public Const TYPE_ELEM_CONNECT_KAMR As String = "Камера"
    Public Const TYPE_ELEM_CONNECT_HOME As String = "Здание"
    Public Const TYPE_ELEM_CONNECT_TR90 As String = "Тройник параллельный"
    Public Const TYPE_ELEM_CONNECT_TR45 As String = "Тройник с выводом 45°"
    ''' <summary>
    ''' A fixed message that carries its own error number 8 in the text. It is a separate literal,
    ''' so changing PRODUCT_NAME does not change the product name written inside it.
    ''' </summary>
    Public Const PSM_ERROR_0008 As String = "Ошибка 8: Проектируемые трассы не загружены в ПС Профиль"
    ''' <summary>
    ''' All three wrap a two-decimal number pattern "###.00" around the VSK suffix text.
    ''' FORMAT_SKV_001 adds a number-sign prefix, and FORMAT_SKV_002 puts the whole label in
    ''' parentheses after a number sign.
    ''' </summary>
    Public Const FORMAT_SKV_000 As String = "###.00в.скв."
    Public Const FORMAT_SKV_001 As String = "т.№ ###.00в.скв."
    Public Const FORMAT_SKV_002 As String = "№-(###.00в.скв.)"

    ''' <summary>
    ''' Three choices for where ground points are taken: everywhere, every 3 metres, or only at
    ''' characteristic points of the network plan.
    ''' </summary>
    Public Const ZEM_GNB_ALL As String = "Везде"
    Public Const ZEM_GNB_300 As String = "Через каждые 3 метра"
    Public Const ZEM_GNB_PLN As String = "В характерных точках плана сети"
    Public Const H_RASTV As Integer = 10
    ''' <summary>
    ''' TOP_ZDANIE has the same text as OBJ_ZDANIE and TYPE_ELEM_CONNECT_HOME. TOP_KOTLOV has the
    ''' same text as TK_KOTLOV and OBJ_KOTLOVAN, so values from these groups compare equal.
    ''' </summary>
    Public Const TOP_ZDANIE As String = "Здание"
    Public Const TOP_KOTLOV As String = "Котлован"
    Public Const TOP_SH_GAZ As String = "ШРП"
    Public Const stdMater_VCHSHG As String = "Чугун серый"
    Public Const Prefix_IKP As String = "_ИКП_"
    Public Const ZAL_TYPE_TRB As String = "По низу трубы"
    Public Const ZAL_TYPE_TRN As String = "По низу траншеи"
    ''' <summary>
    ''' Two labels for the source of ready-made solutions, a local server or a cloud server.
    ''' </summary>
    Public Const LOAD_SOLUTION_SERVER_LOCAL As String = "Локальный сервер решений"
    Public Const LOAD_SOLUTION_SERVER_CLOUD As String = "Облачный сервер решений"
    ''' <summary>
    ''' Because "https" begins with "http", a StartsWith test against Q_HTTP accepts both schemes;
    ''' test Q_HTTPS first when the two must be told apart.
    ''' </summary>
    Public Const Q_HTTP As String = "http"
    Public Const Q_HTTPS As String = "https"

    ''' <summary>
    ''' NAME_OTM_EXIST has the same text as NAME_GROUPE_PIKETS, declared further down.
    ''' </summary>
    Public Const NAME_OTM_EXIST As String = "Существующие отметки"
    Public Const NAME_TRG_EXIST As String = "Существующие треугольники"
    Public Const NAME_TRG_PLANR As String = "Планируемые треугольники"
    Public Const NAME_NET_EXIST As String = "Существующие сети"
    ''' <summary>
    ''' CD_RAZMER has the same text as CD_DIMEN, so the two category names are equal in any
    ''' comparison.
    ''' </summary>
    Public Const CD_VPOS As String = "Объемы"
    Public Const CAT_POS_V As String = "Объемы сущ. земли"
    Public Const CD_KONSTR As String = "Конструкция крепления"
    Public Const CD_RAZMER As String = "Размеры"
    ''' <summary>
    ''' Four support-type labels. TK_KOTLOV has the same text as TOP_KOTLOV and OBJ_KOTLOVAN.
    ''' </summary>
    Public Const TK_DEREVO As String = "Деревянное"
    Public Const TK_STRUBY As String = "Стальные трубы"
    Public Const TK_RAMNOE As String = "Рамное"
    Public Const TK_KOTLOV As String = "Котлован"
    ''' <summary>
    ''' This value is in metres, as the 15 cm note shows. PODSYPKA_DEFAUTL below uses 100 for 10 cm,
    ''' which means millimetres, so the two groups differ in unit by a factor of 1000.
    ''' </summary>
    Public Const T_PRIBAVKA As Double = 0.15   '15 см
    Public Const T_OBREZKA As Double = 0.15    '15 см


    ''' <summary>
    ''' All four layer names share the prefix "_PSM_POS_", as does SL_POS_POKR, so a prefix test on
    ''' that text selects all five.
    ''' </summary>
    Public Const _SLOY_DOSKA As String = "_PSM_POS_DOSKA_50"
    Public Const _SLOY_TRUBA As String = "_PSM_POS_TRUBA"
    Public Const _SLOY_POJAS As String = "_PSM_POS_POJAS"
    Public Const _SLOY_DTAVR As String = "_PSM_POS_DVUTAVR"
    '----------------------------------------------------
    Public Const OFORM_PIKET_UP As String = "Надстрочный"
    Public Const OFORM_PIKET_DWN As String = "Подстрочный"
    Public Const OFORM_PIKET_MNOZHETEL As String = "Перед выражением ПК"


    ''' <summary>
    ''' The text "(не выбрана)" differs from NO_SET "(не выбрано)" only in its last letter, so an
    ''' exact comparison must use the constant that the value came from.
    ''' </summary>
    Public Const _NOT_SLELCT As String = "(не выбрана)"
    Public Const _BIM_VALLEVO_PLAN_BLOCKNAME As String = "_PSM_VALLEVO_PROJECT"
    Public Const FOLDERTYPE_USER_NAME As String = "По имени пользователя"
    Public Const FOLDERTYPE_COMP_NAME As String = "По имени компьютера"
    ''' <summary>
    ''' The application's display name. The same name appears separately inside PSM_ERROR_0008.
    ''' </summary>
    Public Const PRODUCT_NAME As String = "ПС Профиль"
    Public Const DEMO_MESSAGE As String = "В демо-версии нет функции вывода профиля в dwg-файл."
    '==============PSM ATM==================

    Public Const _3D_SLOY_AXIS As String = "_IXVADEX_MODEL_AXIS"
    ''' <summary>
    ''' Every 3D model layer name here and below shares the prefix "_IXVADEX_MODEL_", so a prefix
    ''' test on that text selects all of them and none of the "_PSM_" layers.
    ''' </summary>
    Public Const _3D_SLOY_TEMP As String = "_IXVADEX_MODEL_TEMP"
    Public Const _3D_SLOY_KANAL_POV As String = "_IXVADEX_MODEL_KANAL_POVOROT"
    Public Const _3D_SLOY_KANAL As String = "_IXVADEX_MODEL_KANAL"
    Public Const _3D_SLOY_COLOD As String = "_IXVADEX_MODEL_COLOD"
    Public Const _3D_SLOY_COLOD_COVER As String = "_IXVADEX_MODEL_COLOD_COVER"
    Public Const _3D_SLOY_COLOD_DNO As String = "_IXVADEX_MODEL_COLOD_DNO"
    Public Const _3D_SLOY_COLOD_GORLO As String = "_IXVADEX_MODEL_COLOD_GORLOVINA"
    Public Const _3D_SLOY_PLITA_PER As String = "_IXVADEX_MODEL_PLITA_PER"
    Public Const _3D_SLOY_PLITA_COL As String = "_IXVADEX_MODEL_PLITA_VALLEVO"
    Public Const _3D_SLOY_FBS As String = "_IXVADEX_MODEL_BLOCK_FBS"
    Public Const _3D_SLOY_KAMERA As String = "_IXVADEX_MODEL_KAMERА"
    Public Const _3D_SLOY_KABEL_SILAV As String = "_IXVADEX_MODEL_KABEL_SILA"
    Public Const _3D_SLOY_KABEL_SSVZI As String = "_IXVADEX_MODEL_KABEL_SS"
    Public Const _3D_SLOY_KABEL_TPIZO As String = "_IXVADEX_MODEL_KABEL_TEPLO_IZOL"
    Public Const _3D_SLOY_KABEL_LOTOK As String = "_IXVADEX_MODEL_KABEL_LOTOK"
    Public Const _3D_SLOY_TRUBA_ANY As String = "_IXVADEX_MODEL_TRUBA"
    Public Const _3D_SLOY_TRUBA_KRAN As String = "_IXVADEX_MODEL_TRUBA_KRAN"
    Public Const _3D_SLOY_TRUBA_FUTLR As String = "_IXVADEX_MODEL_TRUBA_FUTLAR"
    Public Const _3D_SLOY_TRUBA_CNT As String = "_IXVADEX_MODEL_TRUBA_COLNTROL"
    Public Const _3D_SLOY_TRUBA_PEREHOD As String = "_IXVADEX_MODEL_TRUBA_PEREHOD"
    Public Const _3D_SLOY_TRUBA_ZAGLUJZKA As String = "_IXVADEX_MODEL_TRUBA_ZAGLUZHKA"
    Public Const _3D_SLOY_TRUBA_NER_SOED As String = "_IXVADEX_MODEL_TRUBA_NER_SOED"
    Public Const _3D_SLOY_TRUBA_TROYNIK As String = "_IXVADEX_MODEL_TRUBA_TROYNIK"
    Public Const _3D_SLOY_TRUBA_OTVOD As String = "_IXVADEX_MODEL_TRUBA_OTVOD"
    Public Const _3D_SLOY_SHTOK As String = "_IXVADEX_MODEL_SHTOK"
    Public Const _3D_SLOY_LESN As String = "_IXVADEX_MODEL_LESN"
    Public Const _3D_SLOY_OP_SKOLZ As String = "_IXVADEX_MODEL_OPORA_SK"
    Public Const _3D_SLOY_OP_NEPODV As String = "_IXVADEX_MODEL_OPORA_NEPODV"
    Public Const _3D_SLOY_OP_VYSOK As String = "_IXVADEX_MODEL_OPORA_VYSOKАYA"
    Public Const _3D_SLOY_KOLLEKTOR As String = "_IXVADEX_MODEL_KOLLEKTOR"
    Public Const _3D_SLOY_METRO As String = "_IXVADEX_MODEL_METRO"

    ''' <summary>
    ''' These three layer names use the same "_IXVADEX_MODEL_" prefix as the block above.
    ''' </summary>
    Public Const _3D_SLOY_OBOYMA As String = "_IXVADEX_MODEL_OBOYMA"
    Public Const _3D_SLOY_SHIT As String = "_IXVADEX_MODEL_SHIT"
    Public Const _3D_SLOY_MTONNEL As String = "_IXVADEX_MODEL_MICRO_TONNEL"


    Public Const ANGEL_DOPUSK_1 As Integer = 1
    Public Const ANGEL_DOPUSK2 As Integer = 4
    ''' <summary>
    ''' MATER_STD_STEEL equals MAT_STE. MATER_STD_STEEL_MINI begins with the same word, so a
    ''' StartsWith test on MATER_STD_STEEL also matches it.
    ''' </summary>
    Public Const MATER_STD_STEEL As String = "Сталь"
    Public Const MATER_STD_STEEL_MINI As String = "Сталь ГОСТ 10704-91"
    Public Const MATER_STD_PND As String = "ПНД"
    Public Const MATER_STD_JBI As String = "Ж/б"
    ''' <summary>
    ''' A single comma delimiter. Text that itself contains commas, such as DEF_TEXT_ST_LINE, would
    ''' produce extra fields if it were split on this character.
    ''' </summary>
    Public Const DelimDF As String = ","
    Public Const STANDRD_SLOY_PR_SETI_TC As String = "_ТС_ОСЬ"

    Public Const SL_PROF_TRASSA_PESOK As String = "_PSM_TRASSA_LINE_PEROK"


    Public Const SL_PIK_LOCAL As String = "_PSM_PIKET_LOCAL"


    ''' <summary>
    ''' Two action labels: add a cross-section to the project or to the templates.
    ''' </summary>
    Public Const MSG_ADD_SEC_TOPROJECT As String = "Внести в проект"
    Public Const MSG_ADD_SEC_TO_TEMPL As String = "Внести в шаблоны"

    ''' <summary>
    ''' This dictionary name is distinct from NAME_GROUPE_SETT_LOCAL "LOCAL_SEC", although both
    ''' refer to local sections.
    ''' </summary>
    Public Const XDIC_LOCAL_SECS As String = "PSM_LOCAL_SECS"
    Public Const SKV_01 As String = "Скважина №1"
    Public Const SKV_02 As String = "Скважина №2"

    Public Const MODE_OUT_NUMBER As String = "Номера точек и колодцев"
    Public Const MODE_OUT_PIKET As String = "Пикеты"

    ''' <summary>
    ''' These values are the same text that ToString returns for the FORMATS members A1, A2, A3 and
    ''' A4, so strings taken from either source compare equal.
    ''' </summary>
    Public Const ASF1 As String = "A1"
    Public Const ASF2 As String = "A2"
    Public Const ASF3 As String = "A3"
    Public Const GAZON As String = "A4"
    Public Const SL_POS_POKR As String = "_PSM_POS_POKR"

    'Этот ресурс обязательно должен быть создан в проекте и обпубликован
    Public Const FOLDER_RES As String = "\RESOURCES\"
    ''' <summary>
    ''' Being a Const, its value is fixed at compile time: any branch that tests it always takes the
    ''' same path, and changing the value requires a rebuild.
    ''' </summary>
    Public Const PesokOut As Boolean = False

    ''' <summary>
    ''' This value is in millimetres, unlike T_PRIBAVKA and T_OBREZKA, which are in metres: 100 here
    ''' is 0.1 m.
    ''' </summary>
    Public Const PODSYPKA_DEFAUTL As Integer = 100 '10 см.


    Public Const SL_PROF_TXT_TRASSA_NIZ_PESOK As String = "_PSM_TABL_TXT_TRASSA_NIZ_PESOK"
    Public Const SL_PROF_TXT_TRASSA_ZAL_PESOK As String = "_PSM_TABL_TXT_TRASSA_ZAL_PESOK"


    ''' <summary>
    ''' The doubled quotes in the literal produce single quotation-mark characters in the value. The
    ''' third option combines the first two.
    ''' </summary>
    Public Const PSM_CONNECT_DRAW_ONLY_RAZPLAN As String = "В графе ""развернутый план"""
    Public Const PSM_CONNECT_DRAW_ONLY_PROFIL As String = "В профиле"
    Public Const PSM_CONNECT_DRAW_RAZPLAN_PROFIL As String = "В профиле и в графе ""развернутый план"""

    ''' <summary>
    ''' Two ways of showing a connection: as a valve or as a branch pipe.
    ''' </summary>
    Public Const PSM_CONNECT_TYPE_VENT As String = "Как вентиль"
    Public Const PSM_CONNECT_TYPE_PATR As String = "Как патрубок"

    ''' <summary>
    ''' ZAGL_12 covers both ends, so it is the union of ZAGL_1 and ZAGL_2, not a separate position.
    ''' </summary>
    Public Const ZAGL_1 As String = "В начале трассы"
    Public Const ZAGL_2 As String = "В конце трассы"
    Public Const ZAGL_12 As String = "В начале и в конце трассы"
    Public Const DC_LEN_LOCAL As String = "Суммы длин по типам сетей"

    ''' <summary>
    ''' These are indices into the AutoCAD Color Index palette, so each must stay within 1 to 255.
    ''' </summary>
    Public Const C_Bruschatka As Integer = 253 'Золотистый
    Public Const C_Asfalt As Integer = 252 'Серо-фиолетовый
    Public Const C_Bord As Integer = 254 'Белый
    Public Const C_Gazon As Integer = 3 'Зеленый
    Public Const C_Voda As Integer = 4 'Голубой
    Public Const C_Listia As Integer = 92 'Шоколадный
    Public Const C_Siniy As Integer = 5 'Синий



    ''' <summary>
    ''' The trailing space is part of the value and is kept when the text is concatenated or
    ''' compared.
    ''' </summary>
    Public Const NOT_DATA_FIO As String = "автор без имени "
    Public Const ADD_NEW_VAL_MATER As String = "(Добавить новый...)"
    Public Const AttrName1 As String = "H1"
    Public Const AttrName2 As String = "H2"

    Public Const SOU_2 As String = "2 источника"
    ''' <summary>
    ''' Sub-catalogue names used as plain text keys; their case and wording must match exactly for
    ''' lookups by value.
    ''' </summary>
    Public Const DB_CAT_SUB_PPU_NAME_TrOtv_90_45 As String = "Тройниковые ответвления (90-45)"
    Public Const DB_CAT_SUB_PPU_NAME_TrOtv_Parall As String = "Тройниковые ответвления параллельные"
    Public Const DB_CAT_SUB_PPU_NAME_Otvody_standart As String = "ОТВОДЫ"
    Public Const DB_CAT_SUB_PPU_TRB As String = "Ст.тр.ППУ"
    Public Const DB_CAT_SUB_TELEPHONE_VALLEVO As String = "Колодцы для сетей связи"
    Public Const DB_CAT_SUB_VOD_VALLEVO As String = "Колодцы водопроводные"
    Public Const DB_CAT_SUB_KAN_VALLEVO As String = "Колодцы канализационные"
    Public Const DB_CAT_SUB_VDS_VALLEVO As String = "Колодцы водосточные"
    Public Const DB_CAT_SUB_BLK_KANAL_VALLEVO As String = "Колодцы кабельной канализации"
    ''' <summary>
    ''' Four branch directions: down, up, parallel to the left and parallel to the right.
    ''' </summary>
    Public Const RUS_DOWN As String = "Отвод вниз"
    Public Const RUS_UP As String = "Отвод вверх"
    Public Const RUS_LEFT_PARAL As String = "Отвод параллельно влево"
    Public Const RUS_RIGHT_PARAL As String = "Отвод параллельно вправо"
    Public Const SL_PPU_TROINIK_OTV As String = "_PSM_PPU_TROINIK_OTVETVLENIE"
    Public Const NUM_CAT_PPU_ELE As Integer = 2
    Public Const NUM_CAT_TRB_IZO As Integer = 1
    Public Const NUM_CAT_SEC_NAME As Integer = 5
    ''' <summary>
    ''' NAME_BLOCK_VINOSKA_TPS is the first word of NAME_BLOCK_VINOSKA_VOD, so a StartsWith test on
    ''' the first also matches the second block name.
    ''' </summary>
    Public Const NAME_BLOCK_VINOSKA_TPS As String = "выноска"
    Public Const NAME_BLOCK_VINOSKA_VOD As String = "выноска вода"

    ''' <summary>
    ''' Two ways of measuring: by the whole construction or by the pipe only.
    ''' </summary>
    Public Const CM_GABARIT As String = "по конструкции"
    Public Const CM_TRUBA As String = "по трубе"
    '--------------------------------------------------
    'Имена основных каталогов базы знаний
    Public Const DB_CAT_TRB As String = "КАТАЛОГИ ТРУБ"
    ''' <summary>
    ''' The top-level catalogue names are all written in capitals. DB_CAT_TRB "КАТАЛОГИ ТРУБ" is the
    ''' start of DB_CAT_IZT, so a StartsWith test on DB_CAT_TRB matches both.
    ''' </summary>
    Public Const DB_CAT_IZT As String = "КАТАЛОГИ ТРУБ В ИЗОЛЯЦИИ"
    Public Const DB_CAT_IZE As String = "КАТАЛОГИ ЭЛЕМЕНТОВ ПРЕДИЗОЛИРОВАННЫХ ТРУБОПРОВОДОВ"
    Public Const DB_CAT_SEC As String = "КАТАЛОГИ ПОПЕРЕЧНИКОВ"
    Public Const DB_CAT_MAT As String = "КАТАЛОГИ МАТЕРИАЛОВ"
    Public Const DB_CAT_POK As String = "ТИПЫ ПОКРЫТИЙ"
    Public Const DB_CAT_TPR As String = "ТИПЫ ПРОКЛАДКИ СЕТЕЙ"
    Public Const DB_CAT_OSN As String = "ТИПЫ ОСНОВАНИЙ"
    Public Const DB_CAT_PER As String = "ПЛИТЫ ПЕРЕКРЫТИЙ"
    Public Const DB_CAT_COL As String = "ЭЛЕМЕНТЫ ДЛЯ КОЛОДЦЕВ"
    Public Const DB_CAT_KAN As String = "КАНАЛЫ"
    Public Const DB_CAT_ARM As String = "АРМАТУРА ЗАПОРНАЯ"
    Public Const DB_CAT_RES As String = "РЕЗЕРВУАРЫ"

    ''' <summary>
    ''' type_otm_None is a parenthesised placeholder for an undefined elevation type, separate from
    ''' the four real types above it.
    ''' </summary>
    Public Const type_otm_Ver As String = "верх"
    Public Const type_otm_Axe As String = "ось"
    Public Const type_otm_Lot As String = "лоток"
    Public Const type_otm_Niz As String = "низ"
    Public Const type_otm_None As String = "(не определён)"
    Public Const OFORML_BLAK_ALL As String = "Во всех местах изменения рельефа"
    Public Const OFORML_BLAK_ONLY_PNT As String = "Только в характерных точках"
    ''' <summary>
    ''' Rounding-step labels for 0.1, 0.5 and 0.01 m. They are declared out of size order, so their
    ''' order here is not a ranking.
    ''' </summary>
    Public Const RND_010 As String = "до 0.1 м."
    Public Const RND_050 As String = "до 0.5 м."
    Public Const RND_001 As String = "до 0.01 м."

    ''' <summary>
    ''' Two choices for the angle at which cross-sections are drawn: a fixed 90 degrees or the real
    ''' angle.
    ''' </summary>
    Public Const OFORML_SEC_90 As String = "под углом 90 гр."
    Public Const OFORML_SEC_REAL As String = "под реальным углом"

    Public Const SL_PLAN_VINOSKA_PIKET As String = "_PSM_VINOSKA"
    Public Const SL_PLAN_NUMCOL_TEXT As String = "_PSM_NUMBER_VALLEVO_TEXT"
    Public Const SL_PLAN_NUMCOL_LINE As String = "_PSM_NUMBER_VALLEVO_LINE"

    Public Const SL_PROFIL_VINOSKA_TXT As String = "_PSM_VINOSKA_TEXT" 'Выноска в профиле
    Public Const SL_PROFIL_VINOSKA_LINE As String = "_PSM_VINOSKA_LINE" 'Выноска в профиле

    Public Const SL_PLAN_OPORA As String = "_PSM_OBJECTS_POVERH_OPORA"
    Public Const SL_PLAN_FUTLAR As String = "_PSM_PR_FUTLARS"
    Public Const EXCOMM_ZAL_BLK As String = "от существующей земли"
    Public Const EXCOMM_ZAL_RED As String = "от планируемой земли"

    ''' <summary>
    ''' FIX_ALL is the combination of FIX_WDT and FIX_HIG, and FIX_NOT excludes both.
    ''' </summary>
    Public Const FIX_NOT As String = "не привязывать"
    Public Const FIX_ALL As String = "привязать по ширине и высоте"
    Public Const FIX_WDT As String = "привязать по ширине"
    Public Const FIX_HIG As String = "привязать по высоте"

    Public Const TPO_PESOK As String = "песок"
    Public Const TPO_GRAVI As String = "гравий"
    Public Const TPO_BETON As String = "бетон"

    ''' <summary>
    ''' Each value holds colon-separated forms of one surface name, from the longest to the
    ''' shortest. Splitting on ":" gives three parts for every value except POV_GZN, which has two,
    ''' so code that reads a third part must handle that case. POV_GZN and POV_GAZ share the same
    ''' first part.
    ''' </summary>
    Public Const POV_ASF As String = "Асфальт:Ac:A"
    Public Const POV_GZN As String = "Газон:Гн"
    Public Const POV_BET As String = "Бетон:Бт:Б"
    Public Const POV_BRS As String = "Брусчатка:Бр:Б"
    Public Const POV_GRV As String = "Гравий:Грв:Гр"
    Public Const POV_GAZ As String = "Газон:Гзн:Гн"
    Public Const POV_GRT As String = "Гранит:Грн:Гт"
    Public Const POV_GRN As String = "Грунт:Гр:Г"
    Public Const POV_DER As String = "Дер.настил:Дер.н:Д.н"
    Public Const POV_CEM As String = "Цемент:Цем.:Ц"
    Public Const POV_CMR As String = "Цемент разб.:Цем.раз:Цр"

    ''' <summary>
    ''' Three placements of a network relative to ground level: on the ground, above ground and
    ''' below ground.
    ''' </summary>
    Public Const TC_TLOC_NA_ZEM As String = "Наземная"
    Public Const TC_TLOC_ND_ZEM As String = "Надземная"
    Public Const TC_TLOC_UN_ZEM As String = "Подземная"

    Public Const TC_TP_OPN As String = "Открытая"
    Public Const TC_TP_CLS As String = "Закрытая"
    Public Const TC_TP_NON As String = "Не определено"
    ''' <summary>
    ''' TC_MP_TRN is TC_MP_TRN_OLD plus one trailing space, so the two are different values in any
    ''' exact comparison. The TC_MP_ list below holds the spaced form.
    ''' </summary>
    Public Const TC_MP_OPN As String = "методом разрущения"
    Public Const TC_MP_TRN_OLD As String = "методом бурошнекового бурения (бурошнек)"
    Public Const TC_MP_TRN As String = "методом бурошнекового бурения (бурошнек) "
    Public Const TC_MP_MKT As String = "методом микротоннелирования"
    Public Const TC_MP_GNB As String = "методом управляемого прокола (прокол)"
    Public Const TC_MP_PIP As String = "методом протяжки в существующей требе"
    Public Const TC_MP_PRD As String = "методом продавливания"

    ''' <summary>
    ''' A mutable list: index 0 is "не выбран" (the same text as NO_ZAK_SEL and NO_VAL_SEL), and
    ''' indexes 1 to 5 equal TC_MP_OPN, TC_MP_TRN (with its trailing space), TC_MP_MKT, TC_MP_GNB
    ''' and TC_MP_PRD.
    ''' </summary>
    Public TC_MP_ As New List(Of String)({
        "не выбран",
        "методом разрущения",
        "методом бурошнекового бурения (бурошнек) ",
        "методом микротоннелирования",
        "методом управляемого прокола (прокол)",
        "методом продавливания"
    })

    ''' <summary>
    ''' These are the laying-condition labels. Each one matches an entry of TC_TU_LIST below.
    ''' </summary>
    Public Const TC_TU_BSK As String = "бесканальный"
    Public Const TC_TU_FUT As String = "в футляре"
    Public Const TC_TU_KAN As String = "в канале"
    Public Const TC_TU_NPK As String = "в непроходном канале"
    Public Const TC_TU_PPK As String = "в полупроходном канале"
    Public Const TC_TU_PRK As String = "в проходном канале"
    Public Const TC_TU_KOL As String = "в колодце"
    Public Const TC_TU_LOT As String = "в лотке"
    Public Const TC_TU_KAM As String = "в камере"
    Public Const TC_TU_POM As String = "в помещении"
    Public Const TC_TU_KLL As String = "в коллекторе"

    Public Const TC_TU_OBM As String = "в ж/б обойме"


    ''' <summary>
    ''' TKRP_SHPT "шпунт" is the first word of TKRP_SHPL, so a StartsWith test on it matches both
    ''' kinds of sheet piling.
    ''' </summary>
    Public Const TKRP_NONE As String = "без крепления"
    Public Const TKRP_SHPT As String = "шпунт"
    Public Const TKRP_SHPL As String = "шпунт Ларсона"
    Public Const TKRP_STNG As String = "стена в грунте"
    Public Const TKRP_TABL As String = "крепления деревянными досками"
    Public Const TKRP_PIPE As String = "забуривание труб с досками"
    ''' <summary>
    ''' Twelve entries equal to TC_TU_BSK through TC_TU_KLL in declaration order, followed by
    ''' TC_TU_OBM, so index 0 is TC_TU_BSK and index 11 is TC_TU_OBM. The list is mutable module
    ''' state.
    ''' </summary>
    Public TC_TU_LIST As New List(Of String)({
        "бесканальный",
        "в футляре",
        "в канале",
        "в непроходном канале",
        "в полупроходном канале",
        "в проходном канале",
        "в колодце",
        "в лотке",
        "в камере",
        "в помещении",
        "в коллекторе",
        "в ж/б обойме"
    })
    ''' <summary>
    ''' Three scopes: the whole network, only at turns of the network, or manually from a given
    ''' point.
    ''' </summary>
    Public Const opMode_All As String = "По всей сети"
    Public Const opMode_Node As String = "Только в местах поворотов сети"
    Public Const opMode_Manual As String = "Вручную, от заданной точки"
    ''' <summary>
    ''' A mutable list of three entries equal to TC_TP_OPN, TC_TP_CLS and TC_TP_NON, so index 2 is
    ''' the undefined case.
    ''' </summary>
    Public TC_TP_LIST As New List(Of String)({
        "Открытая",
        "Закрытая",
        "Не определено"
    })
    ''' <summary>
    ''' A zero-based array of 59 distinct key strings: index 0 is "PIK_NUM" and index 58 is
    ''' "PLAN_Y". Array elements can be reassigned at run time even though the array holds fixed
    ''' text, and inserting a key in the middle shifts the index of every key after it.
    ''' </summary>
    Public SH_KEY() As String = {
        "PIK_NUM",
        "PIK_RED",
        "PIK_BLK",
        "PIK_LEN",
        "POK_BLK",
        "POK_RED",
        "PIK_VER",
        "PIK_AXE",
        "PIK_NIZ",
        "LEN_UKL",
        "KAN_LOT",
        "TRN_NIZ",
        "TRN_ZAL",
        "TRN_ZALR",
        "ABRIS",
        "TYP_OSN",
        "PLN_RAZ",
        "TYP_PRK",
        "TRB_RMG",
        "PIK_LEN_KOL",
        "PIK_DNO",
        "KOL_OTV",
        "TRB_TYP",
        "OPR_LEN",
        "PIK_VOP",
        "NUM_SEC",
        "PIK_LEN_K",
        "PIK_PRO",
        "PIK_PRO_2",
        "ZAL_FBS",
        "LEN_ZEM",
        "AXE_ZAL",
        "PIK_CDN",
        "PIK_POL_KANAL",
        "LEN_UKL_KANAL",
        "PIK_SLIV_LOTOK",
        "LEN_UKL_SLIV",
        "LEN_SLIV",
        "ZAL_SLIV",
        "TRB_RMG_SLIV",
        "ZAL_VER",
        "NUM_COL",
        "PIK_DX",
        "MAR_COL",
        "PSM_QV",
        "PIK_GEO",
        "GNB_NUM",
        "GNB_PIK",
        "TRS_LEN",
        "PIK_NIZ_VER",
        "POK_LEN_POK",
        "PRO_WORK",
        "PIK_ZAL",
        "PIK_NUM(COL)",
        "PIK_NAME",
        "PNT_LEN",
        "PIK_CVR",
        "PLAN_X",
        "PLAN_Y"
    }


    ''' <summary>
    ''' Maps one of the nine L_ suffixes to its Russian partner by testing equality one branch at a
    ''' time. With no As clause, the function's declared return type is Object, so callers receive
    ''' the String as an Object. Example: "k.p." returns "п.к.".
    ''' </summary>
    Public Function TypePiket_LIT_TO_RUS(LitOtm As String)
        ' The branch order does not matter, because the nine L_ values are distinct and at most
        ' one test can succeed.
        If LitOtm = L_LTR Then
            Return LTR
        ElseIf LitOtm = L_VTR Then
            Return VTR
        ElseIf LitOtm = L_ATR Then
            Return ATR
        ElseIf LitOtm = L_NTR Then
            Return NTR
        ElseIf LitOtm = L_VSK Then
            Return VSK
        ElseIf LitOtm = L_NSK Then
            Return NSK
        ElseIf LitOtm = L_NKN Then
            Return NKN
        ElseIf LitOtm = L_VKN Then
            Return VKN
        ElseIf LitOtm = L_PKN Then
            Return PKN
        Else
            ' Any other input, including Nothing or a suffix already in Russian, comes back
            ' unchanged. Calling the function on VTR therefore returns VTR, so applying it twice
            ' gives the same result as applying it once.
            Return LitOtm
        End If
    End Function

    ''' <summary>
    ''' The inverse of TypePiket_LIT_TO_RUS, also returning Object. For the nine Russian suffixes,
    ''' and for any string outside both families, converting here and then back with
    ''' TypePiket_LIT_TO_RUS returns the original input; for example, "лот." becomes "lat." and then
    ''' "лот." again.
    ''' </summary>
    Public Function TypePiket_RUS_TO_LIT(RusOtm As String)
        If RusOtm = LTR Then
            Return L_LTR
        ElseIf RusOtm = VTR Then
            Return L_VTR
        ElseIf RusOtm = ATR Then
            Return L_ATR
        ElseIf RusOtm = NTR Then
            Return L_NTR
        ElseIf RusOtm = VSK Then
            Return L_VSK
        ElseIf RusOtm = NSK Then
            Return L_NSK
        ElseIf RusOtm = NKN Then
            Return L_NKN
        ElseIf RusOtm = VKN Then
            Return L_VKN
        ElseIf RusOtm = PKN Then
            Return L_PKN
        Else
            ' Anything that is not one of the nine Russian suffixes, including an L_ suffix, is
            ' returned as given.
            Return RusOtm
        End If
    End Function


    ''' <summary>
    ''' Classifies a pressure value into one of four TYPE_GAZ_ labels using half-open ranges that
    ''' are closed at the bottom. For example, 0.004 gives LOW, 0.005 gives MID, 0.3 gives HI2, and
    ''' 0.6 gives HI1, because the HI2 band stops below USER_PLAN_P.
    ''' </summary>
    Public Function SetTypeGaz(purpMP As Double) As String
        ' A zero or negative value also lands here and is reported as low pressure.
        If purpMP < 0.005 Then
            Return TYPE_GAZ_LOW
        ElseIf purpMP >= 0.005 And purpMP < 0.3 Then
            Return TYPE_GAZ_MID
        ElseIf purpMP >= 0.3 And purpMP < USER_PLAN_P Then
            Return TYPE_GAZ_HI2
        Else
            ' Every value at or above USER_PLAN_P ends here, and so does NaN, because every
            ' comparison with NaN is False.
            Return TYPE_GAZ_HI1
        End If
    End Function

    ''' <summary>
    ''' Builds a new list on each call, so a caller may add or remove items without affecting the
    ''' MAT_ constants or the result of later calls. The order is steel, cast iron, polyethylene,
    ''' PVC, reinforced concrete and fibreglass.
    ''' </summary>
    Public Function LOAD_METERS() As List(Of String)
        Return New List(Of String) From {MAT_STE, MAT_CHU, MAT_PET, MAT_PVH, MAT_BET, MAT_STP}
    End Function

    Public Const POV_K As Double = 0.31
    Public Const SL_PROF_TXT_SEC_NUM As String = "_PSM_TRASSA_TEXT_NUM_SEC"
    Public Const SL_PROF_TXT_TYP_PRO As String = "_PSM_TRASSA_TEXT_TYPE_PROKLADKI"
    Public Const OBJ_OPORA As String = "Опора" 'Слой опоры
    Public Const OBJ_ZDANIE As String = "Здание" 'Слой здания
    Public Const OBJ_KOTLOVAN As String = "Котлован" 'Слой котлована
    Public Const COMM_TXT_POINT_OPORA As String = "Укажите точку (x,y) размещения опоры"
    Public Const COMM_TXT_POINT_FUTLAR As String = "Укажите точку (x,y) размещения футляра"
    Public Const ACLW_40 As Integer = 40

    ''' <summary>
    ''' SLOY_RAZV_PLAN is the start of the four names after it, so a StartsWith test on it matches
    ''' all five layers. Unlike most layer names here, these contain spaces.
    ''' </summary>
    Public Const SLOY_RAZV_PLAN As String = "Развернутый план"
    Public Const SLOY_RAZV_PLAN_KANAL As String = "Развернутый план канал"
    Public Const SLOY_RAZV_PLAN_FUT As String = "Развернутый план футляр"
    Public Const SLOY_RAZV_PLAN_CTRL As String = "Развернутый план контрольная трубка"
    Public Const SLOY_RAZV_PLAN_OPORA As String = "Развернутый план опора"

    Public Const OFRM_OTM_LINE_YES As String = "Вывод отметки с линией"
    Public Const OFRM_OTM_LINE_NO As String = "Вывод отметки без линии"

    ''' <summary>
    ''' EU_PROCENT alone is written in capitals, so under a case-sensitive comparison it equals
    ''' input only in that exact case.
    ''' </summary>
    Public Const EU_NOSIZE As String = "Безразмерно"
    Public Const EU_PROMILLE As String = "Промилле"
    Public Const EU_PROCENT As String = "ПРОЦЕНТ"

    Public Const acad_sGradus As String = "%%D" 'AutoCAD форматирование символа Градус
    Public Const acad_sDiam As String = "%%C" 'AutoCAD форматирование символа Диаметр
    ''' <summary>
    ''' These are the plain Unicode symbols that correspond to the control codes acad_sGradus and
    ''' acad_sDiam. Replacing "%%D" with psm_sGradus turns "45%%D" into "45°".
    ''' </summary>
    Public Const psm_sGradus As String = "°"
    Public Const psm_sDiams As String = "∅"
    Public Const psm_sDU As String = "Ду"
    ''' <summary>
    ''' These layer names share the prefix "_PSM_". PSM_SLOY_PIKET is the start of
    ''' PSM_SLOY_PIKET_RED.
    ''' </summary>
    Public Const PSM_SLOY_PIKET As String = "_PSM_GORIZONTALI"
    Public Const PSM_SLOY_PIKET_RED As String = "_PSM_GORIZONTALI_RED"
    Public Const PSM_PIKET_SLOY_BORD As String = "_PSM_PIKET_BORD"
    ''' <summary>
    ''' Category names shown to the user. CAT_SHP has the same text as NAME_GROUPE_SHAPKY.
    ''' </summary>
    Public Const CAT_SOL As String = "Проектные решения"
    Public Const CAT_SEC As String = "Конструкции поперечников"
    Public Const CAT_PLN As String = "Планы сетей"
    Public Const CAT_STT As String = "Настройки"
    Public Const CAT_SOU As String = "Исходные данные"
    Public Const CAT_DBM As String = "База данных материалов"
    Public Const CAT_SHP As String = "Шапки профильных таблиц"
    Public Const CAT_SHT As String = "Основные штампы"

    ''' <summary>
    ''' The triangle block layer and the two layers for triangle edges, which are split into
    ''' existing ground and planned ground.
    ''' </summary>
    Public Const SLOY_BLK_TRG As String = "_PSM_TREANGS"
    Public Const RED_TRG_GRANI_XD_NAME As String = "ГРАНЬ ПЛ.З"
    Public Const BLK_TRG_GRANI_XD_NAME As String = "ГРАНЬ НТ.З"
    Public Const SLOY_BLK_GRANI_TRG As String = "_PSM_TRG_GRANI_BLK"
    Public Const SLOY_RED_GRANI_TRG As String = "_PSM_TRG_GRANI_RED"

    ''' <summary>
    ''' These three application states are the distinct integers 0, 1 and 2, so a state can be
    ''' stored as an integer and compared directly.
    ''' </summary>
    Public Const APP_STAT_WORK As Integer = 0
    Public Const APP_STAT_TIME As Integer = 1
    Public Const APP_STAT_DEMO As Integer = 2
    ''' <summary>
    ''' An Integer sentinel. When it is compared with a Double it widens exactly, so a Double that
    ''' holds -9999.0 equals it.
    ''' </summary>
    Public Const ZErrVAl As Integer = -9999

    Public Const TEL_ZALIVKA As String = "_PSM_TEL_ZALIVKA"
    Public Const PR_EXIST_ALPHA As Integer = 180
    Public Const COL_STAT_PR As String = "Проектируемый"
    Public Const COL_STAT_EX As String = "Существующий"
    Public Const GR_POV As String = "Граница поверхностей"
    Public Const WORK_ONE As String = "ONE"
    Public Const YES_RUS As String = "Да"
    Public Const NO_RUS As String = "Нет"
    Public Const LEN_PLAN As String = "По плану"
    Public Const LEN_PIPE As String = "По трубе"

    Public Const QUERY_OLD As String = "Старый формат запроса"
    Public Const QUERY_NEW As String = "Новый формат запроса"

    Public Const ST_GOST_21_704_2011 As String = "По ГОСТ 21.704-2011"
    Public Const ST_IDEA_SOFT As String = "Нестандартный стиль"
#Region "КОНСТАНТЫ ВВОДА ДАННЫХ"
    ''' <summary>
    ''' NO_ZAK_SEL and NO_VAL_SEL have identical text, which is also entry 0 of TC_MP_. NO_SET
    ''' differs from _NOT_SLELCT only in its final letter.
    ''' </summary>
    Public Const NO_SET As String = "(не выбрано)"
    Public Const NO_DATA As String = "нет данных"
    Public Const NO_ZAK_SEL As String = "не выбран"
    Public Const NO_VAL_SEL As String = "не выбран"
    Public Const NO_VAL_SET As String = "не установлен"
    Public Const NO_VAL As String = "нет значения"
    Public Const NO_APP As String = "не применимо"
    Public Const NO_USD As String = "не используется"
#End Region
    ''' <summary>
    ''' Three mutually exclusive ways a channel follows its pipe: tied to it, independent of it, or
    ''' frozen.
    ''' </summary>
    Public Const FREEZE_NONE As String = "Привязать канал к трубе"
    Public Const FREEZE_FREE As String = "Канал не зависит от трубы"
    Public Const FREEZE_FULL As String = "Заморозить канал"
    Public Const POS_NIZ As String = "снизу"
    Public Const POS_VER As String = "сверху"
    Public Const POS_VNZ As String = "сверху вниз"
    ''' <summary>
    ''' Three refresh modes: automatic on every network change, on a command from the panel, or
    ''' never.
    ''' </summary>
    Public Const UPD_AUTO_ As String = "Обновлять автоматически (при каждом изменении сети)"
    Public Const UPD_MANUAL As String = "Обновлять по команде с панели"
    Public Const UPD_NO As String = "Не обновлять"
    Public Const brang As Double = 0.025 'Отступ от конца поперечника на выноску электросети
    ''' <summary>
    ''' Two lines joined by vbCrLf in linetype-definition form: a "*name,description" header, then
    ''' an "A" pattern line. The pattern is a dash of 0.3175, a gap of 0.0635, a dash of 0.0635 and
    ''' a gap of 0.0635, so one repeat is 0.508 units long.
    ''' </summary>
    Public Const DEF_TEXT_ST_LINE As String = "*psmaxe,Psmaxe____ _ ____ _ ____ _ ____ _ ____ _ ____" & vbCrLf & "A, .3175, -.0635, .0635, -.0635"
    Public Const SL_PROF_TRASSA_FUTLAR As String = "_PSM_TRASSA_FUTLAR"
    Public Const SL_PROF_TRASSA_OBOYMA As String = "_PSM_TRASSA_OBOYMA"
    Public Const SL_PROF_TRASSA_VERH As String = "_PSM_TRASSA_TRUBA_VERH"
    Public Const SL_PROF_TRASSA_OBECH As String = "_PSM_TRASSA_TRUBA_OBECH"
    Public Const SL_PROF_TRASSA_LOTOK As String = "_PSM_TRASSA_TRUBA_LOTOK"
    Public Const SL_PROF_TRASSA_NIZ As String = "_PSM_TRASSA_TRUBA_NIZ"
    Public Const SL_PROF_TRASSA_AXE As String = "_PSM_TRASSA_TRUBA_AXIS"
    Public Const SL_PROF_TRASSA_KANAL_NIZ_LINE As String = "_PSM_TRASSA_KANAL_NIZ_LINE"
    Public Const SL_PROF_TRASSA_KANAL_VER_LINE As String = "_PSM_TRASSA_KANAL_VERH_LINE"
    Public Const SL_PROF_TRASSA_KAMERA As String = "_PSM_TRASSA_KAMERA"
    Public Const SL_PROF_TRASSA_KAMERA_BETON As String = "_PSM_TRASSA_KAMERA_BETON"
    Public Const SL_PROF_TRASSA_KAMERA_PESOK As String = "_PSM_TRASSA_KAMERA_PESOK"
    Public Const SL_PROF_TABL_OTMETKA_SETI As String = "_PSM_TABL_TXT_OMETKA_SETI"

    ''' <summary>
    ''' These and the following layer names for crossings all share the prefix "_PSM_PERES_", as do
    ''' the ellipse and arc layers below.
    ''' </summary>
    Public Const SL_PROF_TRASSA_VALLEVO As String = "_PSM_TRASSA_VALLEVO"
    Public Const SL_PROF_PERES_TXT As String = "_PSM_PERES_TXT"
    Public Const SL_PROF_PR_PERES_TXT As String = "_PSM_PR_PERES_TXT"
    Public Const SL_PROF_PERES_LINE As String = "_PSM_PERES_LINE"
    Public Const SL_PROF_CROSS_PERES_LINE As String = "_PSM_PERES_CROSS_LINE"
    Public Const SL_PROF_PERES_LINE_CONNECT As String = "_PSM_PERES_LINE_CONNECT"
    Public Const SL_PROF_PERES_KAB_LINE As String = "_PSM_PERES_KAB_LINE"
    Public Const SL_PROF_GRAN_POVERHN As String = "_PSM_GRAN_POVERHN"

    Public Const SL_PERES_ACR_PIKET As String = "_PSM_PERES_OVAL_ARC_PIKET"
    Public Const SL_PERES_ARC As String = "_PSM_PERES_OVAL_ARC"
    Public Const SL_PERES_ARC_200 As String = "_PSM_PERES_OVAL_ARC_200"
    Public Const SL_PERES_ELPS As String = "_PSM_PERES_ELLIPSE"
    Public Const SL_PERES_ELPS_FUT As String = "_PSM_PERES_ELLIPSE_FUTLAR"
    Public Const SL_PROF_PERES_PROJ_ELLIPSE As String = "_PSM_PERES_ELLIPSE_PROJECT"
    Public Const SL_PROF_PERES_PROJ_ELLIPSE_IN As String = "_PSM_PERES_ELLIPSE_PROJECT_IN"
    Public Const SL_PROF_PERES_PROJ_ELLIPSE_FUT As String = "_PSM_PERES_ELLIPSE_PROJECT_FUTLAR"



    ''' <summary>
    ''' Ground-line layers for the profile, split into existing, planned, geological and engineering
    ''' surfaces, plus vertical-line variants.
    ''' </summary>
    Public Const SL_PROF_GEO_ZEM_BLACK As String = "_PSM_GEO_ZEM_BLACK"
    Public Const SL_PROF_GEO_ZEM_RED As String = "_PSM_GEO_ZEM_RED"
    Public Const SL_PROF_GEO_ZEM_GEO As String = "_PSM_GEO_ZEM_GEO"
    Public Const SL_PROF_GEO_ZEM_ING As String = "_PSM_GEO_ZEM_ING"
    Public Const SL_PROF_GEO_ZEM_BLK_VERT_LINE_ As String = "_PSM_GEO_ZEM_BLACK_VERT_LINE"
    Public Const SL_PROF_GEO_ZEM_BLK_VERT_LINE_MINI As String = "_PSM_GEO_ZEM_BLACK_VERT_TABL"
    Public Const SL_PROF_GEO_ZEM_RED_VERT_LINE As String = "_PSM_GEO_ZEM_RED_VERT_LINE"

    Public Const SL_PROF_GEO_ZABOR As String = "_PSM_GEO_ZABOR"
    Public Const SL_PROF_GEO_RELSA As String = "_PSM_GEO_RELSA"
    Public Const SL_PROF_GEO_ZDANIE As String = "_PSM_GEO_ZDANIE"

    Public Const SL_PROF_GEO_OPORA As String = "_PSM_TRASSA_OPORA"
    Public Const SL_PROF_FBS_OPORA As String = "_PSM_TRASSA_FBS_OPORA"
    Public Const SL_PROF_VYS_OPORA As String = "_PSM_TRASSA_VYSOKAYA_OPORA"
    ''' <summary>
    ''' SL_PROF_TABL is the start of SL_PROF_TABL_LINE and of many "_PSM_TABL_" names below, so a
    ''' prefix test on it matches all of them.
    ''' </summary>
    Public Const SL_PROF_TABL As String = "_PSM_TABL"
    Public Const SL_PROF_TABL_LINE As String = "_PSM_TABL_LINE"
    Public Const SL_PROF_TABL_LINE_TXT As String = "_PSM_TABL_TXT"
    Public Const SL_PROF_TRASSA_NUMCOL As String = "_PSM_TABL_TXT_TRASSA_NUMCOL"
    Public Const SL_PROF_ROTATE_TXT_ As String = "_PSM_TABL_TXT_UGOL"
    Public Const SL_PROF_ROTATE_IMG As String = "_PSM_TABL_IMG_UGOL"
    Public Const SL_PROF_RAZPLAN_MAGISTRAL As String = "_PSM_TABL_LINE_MAGISTRAL"
    Public Const SL_PROF_VER_UGOL_POV As String = "_PSM_TABL_LINE_VERT_UGOL_POV"
    Public Const SL_PROF_TXT_BLACK_ZEM As String = "_PSM_TABL_TXT_BLACK_ZEM"
    Public Const SL_PROF_TXT_RED_ZEM As String = "_PSM_TABL_TXT_RED_ZEM"
    Public Const SL_PROF_TXT_GEO_ZEM As String = "_PSM_TABL_TXT_GEO_ZEM"
    Public Const SL_PROF_TXT_TRASSA_ANY As String = "_PSM_TABL_TXT_TRASSA"
    Public Const SL_PROF_TXT_TRASSA_VERH_ As String = "_PSM_TABL_TXT_TRASSA_VERH"
    Public Const SL_PROF_TXT_TRASSA_NIZ As String = "_PSM_TABL_TXT_TRASSA_NIZ"
    Public Const SL_PROF_TXT_TRASSA_NIZ_KANAL_LOTOK As String = "_PSM_TABL_TXT_TRASSA_КАNAL_LOTOK"
    Public Const SL_PROF_TXT_TRASSA_NIZ_TRN_ As String = "_PSM_TABL_TXT_TRASSA_NIZ_TRANSH"
    Public Const SL_PROF_TXT_TRASSA_ZAL_ As String = "_PSM_TABL_TXT_TRASSA_ZAL"
    Public Const SL_PROF_TXT_TRASSA_ZAL_KAM As String = "_PSM_TABL_TXT_TRASSA_ZAL_KAMERA"
    Public Const SL_PROF_TXT_TRASSA_ZAL_VERH As String = "_PSM_TABL_TXT_TRASSA_ZAL_VERH"
    Public Const SL_PROF_TXT_TRASSA_ZAL_AXE As String = "_PSM_TABL_TXT_TRASSA_ZAL_AXE"
    Public Const SL_PROF_TXT_TRASSA_UKLON As String = "_PSM_TABL_TXT_TRASSA_UKLON"
    Public Const SL_PROF_TXT_TRASSA_DIST As String = "_PSM_TABL_TXT_TRASSA_DIST"
    Public Const SL_PROF_TXT_TRASSA_DIST_A As String = "_PSM_TABL_TXT_TRASSA_DIST_PNT"
    Public Const SL_PROF_TXT_TRASSA_NUMPIKET As String = "_PSM_TABL_TXT_TRASSA_NUMPIKET"
    Public Const SL_PROF_TXT_TRASSA_NUMPIKET_UG_100 As String = "_PSM_USL_GOR_PIKET_100"
    Public Const SL_PROF_TXT_VALLEVO_TYPE As String = "_PSM_PFOFIL_TXT_VALLEVO_TYPE"
    Public Const SL_PROF_TXT_VALLEVO_OTMETKA As String = "_PSM_PFOFIL_TXT_VALLEVO_OTMETKA"
    Public Const SL_PROF_PER_KAN As String = "_PSM_KANALIZACIA"
    Public Const SL_PROF_PER_TPS As String = "_PSM_TEPLO"
    Public Const SL_PROF_PER_VDP As String = "_PSM_VODA"
    Public Const SL_PROF_PER_VDS As String = "_PSM_D_KAN"
    Public Const SL_PROF_PER_KAB As String = "_PSM_KABELI"
    Public Const SL_PROF_ARM As String = "_PSM_ARM"
    Public Const SL_PROF_KAM As String = "_PSM_KAMERA"
    Public Const SL_PROF_EX_SOP As String = "_PSM_EX_LINE"
    ''' <summary>
    ''' Unlike the other SL_PROF_ names, these two have no leading underscore, so a prefix test on
    ''' "_PSM_" does not select them.
    ''' </summary>
    Public Const SL_PROF_TXT_TABL_SOOR_NIZ As String = "PSM_TABL_TXT_TABL_SOOR_NIZ"
    Public Const SL_PROF_TXT_TABL_SOOR_VER As String = "PSM_TABL_TXT_TABL_SOOR_VER"
    Public Const MODE_SET_NAME_BY_LAER As String = "Задано именем слоя оси сети"
    Public Const MODE_SET_NAME_USER_LAYER As String = "Задано пользователем и помещается в слой"
    Public Const MODE_SET_NAME_BY_ONLY_USER As String = "Задано пользователем (не зависит от имени слоя оси сети)"
    Public Const MODE_VIS_QUALTY_HI As String = "высокое"
    Public Const MODE_VIS_QUALTY_LOW As String = "низкое"
    Public Const WGIZO As Double = 0.03


    Public Const USER_PLAN_W As Double = 0.3 'Управляемая ширина участка ПЭ (размер зоны захвата)
    ''' <summary>
    ''' SetTypeGaz uses this value as the exclusive upper bound of the HI2 pressure band.
    ''' </summary>
    Public Const USER_PLAN_P As Double = 0.6 'Управляемое давление на участке ПЭ

    ''' <summary>
    ''' DEF_NAME_PIKET_RED differs from RED_PIKET_LAEYR only by the leading underscore of the layer
    ''' name.
    ''' </summary>
    Public Const DEF_NAME_PIKET As String = "PSM_PIKET"
    Public Const DEF_NAME_PIKET_RED As String = "PSM_RED_PIKET"

    ''' <summary>
    ''' Group display names are paired with the TREE_KEY_ constants that follow them. The keys are
    ''' short Latin strings, separate from the Cyrillic display text, so renaming a group does not
    ''' change its key.
    ''' </summary>
    Public Const NAME_GROUPE_SETTINGS As String = "Общие"
    Public Const NAME_GROUPE_SETT_LOCAL As String = "LOCAL_SEC"
    Public Const TREE_KEY_SETTING As String = "SYS_SETTINGS"

    Public Const NAME_GROUPE_DATA_TRASSES As String = "Профили проектируемых сетей"
    Public Const NAME_GROUPE_DATA_SERVERS As String = "Профили других пользователей"
    Public Const TREE_KEY_PRTRASSES As String = "PR_TRS"
    Public Const TREE_KEY_SVTRASSES As String = "SV_TRS"

    Public Const NAME_GROUPE_COMMUNICS As String = "Участки имеющихся сетей"
    Public Const TREE_KEY_EXCOMM As String = "EX_COMMS"

    Public Const NAME_GROUPE_TREANGLES As String = "Элементы сущ. поверхности"
    Public Const TREE_KEY_TREANGLES As String = "EX_TREANGS"
    Public Const TREE_KEY_TREANGLES_GEO As String = "GEO_TREANGS"

    ''' <summary>
    ''' NAME_GROUPE_PIKETS has the same text as NAME_OTM_EXIST.
    ''' </summary>
    Public Const NAME_GROUPE_PIKETS As String = "Существующие отметки"
    Public Const NAME_GROUPE_GEO_POV As String = "Геологические поверхности"
    Public Const NAME_GROUPE_INJ_POV As String = "Поверхности инженерной подготовки"

    Public Const TREE_KEY_PIKETS As String = "EX_PIKET"
    Public Const NAME_GROUPE_GEOLOGY As String = "Геологические скважины"
    Public Const TREE_KEY_GEOLOGY As String = "PIK_GEO"

    Public Const TREE_KEY_GEO_TRG As String = "TRG_GEO"
    Public Const TREE_KEY_INJ_TRG As String = "TRG_INJ"

    Public Const NAME_GROUPE_TREANGLES_RED As String = "Элементы план. поверхности"
    Public Const NAME_GROUPE_PIKETS_RED As String = "Планируемые отметки"
    Public Const TREE_KEY_PIKETS_RED As String = "RED_PIKET"
    Public Const TREE_KEY_TREANGLES_RED As String = "RED_TREANGS"

    Public Const NAME_GROUPE_POV As String = "Элементы на поверхности земли"
    Public Const TREE_KEY_POV As String = "POV"

    Public Const NAME_GROUPE_SHAPKY As String = "Шапки профильных таблиц"
    Public Const TREE_KEY_SHAPKY As String = "SHAPKY_KEY"
    Public Const NAME_GROUPE_SEC_PROJECT As String = "Поперечники проекта"
    Public Const NAME_GROUPE_SEC_BASE As String = "Шаблоны поперечников"
    Public Const NAME_GROUPE_SHT As String = "Данные основного штампа"
    Public Const NAME_GROUPE_DB As String = "База данных"
    Public Const NAME_GROUPE_PLANS_MY As String = "Проекты с моим участием"
    Public Const TREE_KEY_PLAN_MY As String = "PLAN_MY"
    Public Const NAME_GROUPE_PLANS_OTHER As String = "Другие проекты"
    Public Const TREE_KEY_PLAN_OTHER As String = "PLAN_OTHER"

    Public Const TREE_KEY_SEC As String = "SEC_KEY"
    Public Const TREE_KEY_SEC_REMOTE As String = "SEC_KEY_REMOTE"

    ''' <summary>
    ''' CD_SEC, CD_PRIM and CD_TECH begin with a space, which is part of their value; in an ordinal
    ''' sort this places them before names that begin with a letter or digit, such as CD_PRIM1.
    ''' </summary>
    Public Const CD_PROFIL As String = "Для профиля"
    Public Const CD_PLAN As String = "Для плана"
    Public Const CD_SEC As String = " Сечение"
    Public Const CD_PRIM As String = " Общие"
    Public Const CD_PROK As String = "Прокладка и крепления"
    Public Const CD_TECH As String = " Технологические"
    Public Const CD_GIDR As String = "Гидравлика"
    Public Const CD_PRIM1 As String = "1) Общие"
    Public Const CD_CONNS1 As String = "2) Подключения в начале"
    Public Const CD_CONNS2 As String = "3) Подключения в конце"
    Public Const CD_PUB As String = "Публикация"
    Public Const CD_GEO As String = "Геометрия"
    Public Const CD_SERVICE As String = "Оформление"
    Public Const CD_DIMEN As String = "Размеры"
    Public Const CD_POL As String = "Размещение"
    Public Const CD_DIMEN_ALL As String = "Размеры общие"
    Public Const CD_DIMEN_IND As String = "Размеры для труб"
    Public Const CD_DIMEN_KAN As String = "Канал"
    Public Const CD_ADD_OBJ As String = "Дополнительные объекты"
    Public Const CD_ADD_COLS As String = "Колодцы участка"
    Public Const CD_POS As String = "Для ПОС"
    Public Const CD_LOAD As String = "Управление загрузкой данных"
    Public Const CD_GEOLOGY As String = "Геология"
    Public Const CD_NET As String = "Сетевые установки"
    Public Const CD_GNB As String = "Для ГНБ"
    Public Const CD_PR_SERV As String = "Сервер проектов"
    Public Const CD_SHOW As String = "Вид окон"
    Public Const CD_OMT As String = "Отметки"

    ''' <summary>
    ''' The three SEL_SEC_EDIT values also begin with a space, so an exact comparison must include
    ''' it.
    ''' </summary>
    Public Const SEL_SEC_EXIST As String = "Указать сечение участку"
    Public Const SEL_PIK_EXIST As String = "Выбрать отметки с плана"
    Public Const SEL_SEC_RESET As String = "Сбросить сечение с участка в общее"
    Public Const SEL_SEC_DEFAULT As String = "Указать общее сечение всей сети"
    Public Const SEL_SEC_EDIT As String = " Редактировать сечение участка сети"
    Public Const SEL_SEC_EDIT_L As String = " Редактировать сечение участка сети слева"
    Public Const SEL_SEC_EDIT_R As String = " Редактировать сечение участка сети справа"
    Public Const AS_KAMERA As String = "Показать участок как камеру"
    Public Const DEL_STOAK_L As String = "Удалить вертикальный участок слева"
    Public Const DEL_STOAK_R As String = "Удалить вертикальный участок справа"

    Public Const COL_LEFT As String = "Показать колодец слева"
    Public Const COL_RIGHT As String = "Показать колодец справа"

    Public Const ADD_STOAK_L_ As String = "Вставить вертикальный участок слева"
    Public Const ADD_STOAK_R As String = "Вставить вертикальный участок справа"
    Public Const OBXOD_90_TXT As String = "Обход под углом в 90 гр"
    Public Const OBXOD_45_TXT As String = "Обход под углом в 45 гр"


    ''' <summary>
    ''' The trailing ellipsis in these menu texts is part of the value.
    ''' </summary>
    Public Const MENU_SET_DIA As String = "Диаметр трубы..."
    Public Const MENU_SET_DIA_F As String = "Диаметр футляра..."
    Public Const MENU_SET_RSV As String = "Резервуары..."

    Public Const MENU_SET_VERH_LEFT As String = "Приравнять верх слева"
    Public Const MENU_SET_LOTOK_LEFT As String = "Приравнять лоток слева"
    Public Const MENU_SET_VERH_RIGHT As String = "Приравнять верх справа"
    Public Const MENU_SET_LOTOK_RIGHT As String = "Приравнять лоток справа"

    Public Const MENU_ADD_MUFTA As String = "Вставить соединительную муфту"
    Public Const MENU_ADD_PLITA As String = "Вставить блок плит"
    Public Const MENU_ADD_TPIZO As String = "Вставить блок теплоизоляции"


    Public Const MENU_ADD_RENAME_PNT As String = "Назначить номер точке"
    Public Const MENU_DEL_POINT_L As String = "Удалить характерную точку слева"
    Public Const MENU_DEL_POINT_R As String = "Удалить характерную точку справа"
    ''' <summary>
    ''' The shortcut appears here only as part of the label text.
    ''' </summary>
    Public Const MENU_ADD_SEL_ALL As String = "Выбрать все участки сети CTRL + A"

    Public Const MENU_RAZREZ_TRS As String = "Разрезать профиль"

    Public Const MENU_SELECT_SIMILAR As String = "Выбрать подобные"
    Public Const MENU_SELECT_SIMILAR_SETT As String = "Параметры подобия"

    Public Const MENU_SELECT_SPEC As String = "Специальный выбор"
    Public Const MENU_SELECT_SPEC_D_MAX As String = "Диаметром больше"
    Public Const MENU_SELECT_SPEC_D_MIN As String = "Диаметром меньше"
    Public Const MENU_SELECT_SPEC_PIK_H As String = "Отметкой выше"
    Public Const MENU_SELECT_SPEC_PIK_L As String = "Отметкой ниже"
    Public Const MENU_SELECT_SPEC_ZAL_H As String = "Заложением мельче"
    Public Const MENU_SELECT_SPEC_ZAL_L As String = "Заложением глубже"
    Public Const MENU_SELECT_SPEC_LEN_L As String = "Короче"
    Public Const MENU_SELECT_SPEC_LEN_H As String = "Длиннее"
    Public Const MENU_SELECT_SPEC_COL_D As String = "Диаметром колодца"
    Public Const MENU_SELECT_SPEC_FUT_A As String = "Все с футлярами"
    Public Const MENU_SELECT_SPEC_OBO_A As String = "Все с ж/б обоймами"
    Public Const MENU_POL_LEFT As String = "Приравнять пол канала слева"
    Public Const MENU_POL_RIGHT As String = "Приравнять пол канала справа"

    Public Const SIZEBAR As Integer = 60
    ''' <summary>
    ''' Image file names, including some with spaces and parentheses. IMGNUM_PLANS and IMGNUM_PLAN
    ''' name the same file.
    ''' </summary>
    Public Const IMGNUM_DELOBJ As String = "del_obj.bmp"
    Public Const IMGNUM_SETTINGS As String = "sett.bmp"
    Public Const IMGNUM_SETTINGS_LOCAL As String = "Settings.bmp"
    Public Const IMGNUM_TREANGS As String = "trgs_m.bmp"
    Public Const IMGNUM_ING_TRG As String = "ing_trg.bmp"
    Public Const IMGNUM_TREANGS_RED As String = "Redtreangs.bmp"
    Public Const IMGNUM_TRASSA As String = "trs.bmp"
    Public Const IMGNUM_TRASSES_S As String = "trs (2).bmp"
    Public Const IMGNUM_PLANS As String = "plans.bmp"
    Public Const IMGNUM_PLAN As String = "plans.bmp"
    Public Const IMGNUM_SEC As String = "sec.bmp"
    Public Const IMGNUM_EXCOMMS As String = "Ex_comms.bmp"
    Public Const IMGNUM_EX_KAB As String = "comm_line.bmp"
    Public Const IMGNUM_EX_TELPH As String = "comm_tel.bmp"
    Public Const IMGNUM_EX_TRB As String = "comm_Elps.bmp"
    Public Const IMGNUM_EX_KAN As String = "comm_rect.bmp"
    Public Const IMGNUM_PIKETS As String = "pikets.bmp"
    Public Const IMGNUM_PIKETS_RED As String = "Redpikets.bmp"
    Public Const IMGNUM_PLIT_CNTR As String = "Plita_Centr.bmp"
    Public Const IMGNUM_PLIT_SMECH As String = "Plita_Shmech.bmp"
    Public Const IMGNUM_PLIT_RECT As String = "Plita_Rect.bmp"
    Public Const IMGNUM_POV_ALL As String = "pov.bmp"
    Public Const IMGNUM_ZAB As String = "pov_Zabor.bmp"
    Public Const IMGNUM_POV As String = "pov_dor.bmp"
    Public Const IMGNUM_HOM As String = "pov_home.bmp"
    Public Const IMGNUM_KOTL As String = "pov_kotlovan.bmp"

    Public Const IMGNUM_RLS As String = "pov_relsa.bmp"
    Public Const IMGNUM_TRS_LOCK As String = "Trs_close.bmp"
    Public Const IMGNUM_SHAP As String = "shap.bmp"
    Public Const IMGNUM_SHAPKY As String = "shaps.bmp"
    Public Const IMGNUM_OPORA As String = "Opora.bmp"
    Public Const IMGNUM_SHT As String = "Shtamp.bmp"

    'Xdata of profil_______________________________________________________________________________
    Public Const XDATA_POS_POK As String = "ПОКРЫТИЕ"
    ''' <summary>
    ''' XData application names written as plain strings. They identify data only when they match
    ''' exactly, so changing a value here changes which stored data is recognised.
    ''' </summary>
    Public Const XDATA_POS_REG As String = "ПОС.КОНТУР"
    Public Const XDATA_PIKET As String = "ОТМЕТКА v 3.0"
    Public Const XDATA_PIKET_H_TXT_1 As String = "ВЫСОТА ОТМЕТКИ 1"
    Public Const XDATA_PIKET_H_TXT_2 As String = "ВЫСОТА ОТМЕТКИ 2"
    Public Const XDATA_EXCOMM As String = "ИМЕЮЩ. СЕТЬ"
    Public Const XDATA_PRTRS As String = "ПР.СЕТЬ"
    Public Const XDATA_PRTRS2 As String = "ПР.СЕТЬ2"
    Public Const XDATA_BIM_ZEM_BLAK As String = "СУЩ.ЗЕМЛЯ"
    Public Const XDATA_CNUM As String = "НОМ.КОЛ"
    Public Const XDATA_TRASSA_PR_PIKET As String = "ПР. ПИКЕТ"
    Public Const XDATA_TRASSA_POS As String = "ПР. СЕТЬ ДЛЯ ПОС"
    Public Const RED_PIKET_XD_NAME As String = "ОТМ.ПЛ v3.0"
    Public Const XDATA_TROINIK_PPU_OTV As String = "ТРОЙНИК.ОТВ.ППУ.v3.0"
    Public Const XDATA_PLAN_PIKET_VINOSKA As String = "ВЫНОСКА ПИКЕТА В ПЛАНЕ.v3.0"
    Public Const XDATA_NUMCOL_LINE As String = "PSM_NUM_COL_LINE"
    Public Const XDATA_NUMCOL_TEXT As String = "PSM_NUM_COL_TEXT"
    Public Const XDATA_PRKONTUR As String = "ПР.КОНТУР"
    Public Const XDATA_TREANG As String = "ЭЛ.ПОВ."
    Public Const XDATA_PROBJS As String = "ПР.ОБЪЕКТЫ"
    Public Const XDATA_POV_OBJ As String = "ПОВ. ОБ."
    Public Const XDATA_FUT_OBJ As String = "ПР.ФУТЛЯР"


    Public Const DEFAULT_PROFIL_FONT_STYLE As String = "psm_profil"
    ''' <summary>
    ''' VINOSKA_TXT_NAME further down is this font's file name without the ".shx" extension.
    ''' </summary>
    Public Const ACAD_STD_FONT_NAME As String = "wwcade.shx"
    Public Const DEFAULT_PROFIL_FONT_COMPRES As Double = 0.8
    Public Const CNUM_SLOY As String = "_PSM_C_NUM"

    'Переменные для хранения постоянных данных
    Public Const VINOSKA_TXTH As Double = 2.5
    Public Const VINOSKA_TXT_NAME As String = "wwcade"
    Public Const VINOSKA_TXT_SCALE As Integer = 1
    Public Const VINOSKA_RADIUS As Integer = 4
    Public Const VNAME As String = "VYNOSKA_"
    ''' <summary>
    ''' RED_PIKET_RADIUS has the same value, 0.2, as RADIUS_PIKET below.
    ''' </summary>
    Public Const RED_PIKET_LAEYR As String = "_PSM_RED_PIKET"
    Public Const RED_PIKET_COLOR As Integer = 40
    Public Const RED_PIKET_RADIUS As Double = 0.2

    Public Const RED_TREANG_LAYER As String = "_PSM_RED_TREANG"
    Public Const RED_TREANG_XD_NAME As String = "ЭЛ.ПОВ.ПЛ."

    Public Const RADIUS_PIKET As Double = 0.2
    Public Const WORK_COLOR As Integer = 6
    Public Const WORK_COLOR_H2 As Integer = 5
    Public Const PERES_SIZE_KAB As Double = 0.2
    Public Const PERES_SIZE_HI_KAB As Double = 0.05

    'Данные для XData
    Public Const XD_APP As Integer = 1001
    ''' <summary>
    ''' These are DXF XData group codes: 1001 for the application name, 1070 for a 16-bit integer,
    ''' 1040 for a real number and 1000 for a string. An XData list starts with a 1001 entry naming
    ''' the application, followed by typed entries.
    ''' </summary>
    Public Const XD_16B As Integer = 1070
    Public Const XD_DBL As Integer = 1040
    Public Const XD_STR As Integer = 1000
    ''' <summary>
    ''' A standard hatch pattern name, paired with the scale factor on the next line.
    ''' </summary>
    Public Const ACAD_STRIH_FOR_BETON As String = "ANSI35"
    Public Const ACAD_STRIH_MAS As Double = 0.5
    '-------------------------------------------------
    Public Const STEP_SIZE As Integer = 1
    Public Const COMM_SEPARATOR As String = "________________________________"
    ''' <summary>
    ''' These are .NET custom numeric formats. "#0.00" and "##0.00" both render 1.5 as "1.50" and
    ''' 0.456 as "0.46"; leading "#" places only matter when there are digits to fill them.
    ''' </summary>
    Public Const F_ZAL As String = "#0.00"
    Public Const F_LEN As String = "##0.00"
    ''' <summary>
    ''' "##0.0#" always shows one decimal and shows a second only if it is not zero: 2 gives "2.0",
    ''' 2.5 gives "2.5" and 2.456 gives "2.46".
    ''' </summary>
    Public Const F_LEN_S As String = "##0.0#"
    ''' <summary>
    ''' "##0" rounds to a whole number, so 3.6 gives "4" and 0 gives "0".
    ''' </summary>
    Public Const F_INT As String = "##0"
    '------------------------
    Public Const MIN_LOAD_LEN As Double = 0.01 'Переменная для проверки типа протяженности сети при загрузке (1 см.)
    Public Const WPLITA As Double = 1.5 'Ширина плиты перекрытия м.
    Public Const TRB_DIST As Double = 0.3 'Отсутп между трубами теплотрассы в блоке
    '----------------------------------



    Public Const MSG_SET_XY_PIKET_1 As String = "Укажите положение(x;y) 1 точки"
    Public Const MSG_SET_XY_PIKET_2 As String = "Укажите положение(x;y) 2 точки"
    Public Const MSG_SET_HT_PIKET_1 As String = "Укажите высоту отметки трубы для 1 точки"
    Public Const MSG_SET_HT_PIKET_2 As String = "Укажите высоту отметки трубы для 2 точки"

    Public Const MSG_SET_HK_PIKET_1 As String = "Укажите высоту отметки канала для 1 точки"
    Public Const MSG_SET_HK_PIKET_2 As String = "Укажите высоту отметки канала для 2 точки"

    ''' <summary>
    ''' The doubled quotes in each literal produce single quotation marks around the word Text in
    ''' the prompt.
    ''' </summary>
    Public Const MSG_SET_TXT_TRUBA As String = "Укажите примитив ""Текст"", описывающий специфику сечения сети"
    Public Const MSG_SET_TXT_KANAL As String = "Укажите примитив ""Текст"", описывающий габариты канала"
    Public Const XDIC_PR_TRS_AXE As String = "PSM_TRASSES" 'Здесь хранятся xrecord с осью трассы
    Public Const XREC_PR_TRS_AXE As String = "PSM_TRS_AXE" 'Здесь хранится ось трассы
    Public Const XDIC_PR_TRS_OBJECTS As String = "PSM_DIC_OBJ" 'Здесь хранятся объекты проекта для контроля загрузки
    Public Const XDIC_OFORM_PER_OFFS As String = "PSM_DIC_OFFS"
    Public Const XDIC_MAIN_DATA As String = "PSM_DIC_PLAN_DATA"
    ''' <summary>
    ''' Dictionary and record names come in XDIC_/XREC_ pairs: the XDIC_ name selects the dictionary
    ''' and the XREC_ name selects the record inside it.
    ''' </summary>
    Public Const XDIC_PR_TRS_DEF_SEC As String = "PSM_DIC_DEF_SEC"
    Public Const XREC_PR_TRS_DEF_SEC As String = "PSM_TRS_DEF_SEC"


    Public Const TYPE_KAB_U1 As String = "Низкого напряжения (до 110 kB)"
    Public Const TYPE_KAB_U2 As String = "Высокого напряжения"
    Public Const USL_W As Double = 1

    ''' <summary>
    ''' vbCrLf splits the message into two lines when it is shown.
    ''' </summary>
    Public Const ERR_MSG_INPUT_NOT_FULL_DATA As String = "Не все данные введены. " & vbCrLf & "Выполнение команды прервано."
    Public Const SH_OTSTUP As Integer = 2
    Public Const TYPE_STRING As Integer = 1

    ''' <summary>
    ''' TP_GRUNT through TP_POV_OP end with a period, while the later TP_ values do not, so the
    ''' period must be kept in any comparison.
    ''' </summary>
    Public Const TP_GRUNT As String = "в грунте."
    Public Const TP_KAN_ZP As String = "в канале засыпном."
    Public Const TP_KAN_OP As String = "в канале на опорах."
    Public Const TP_POV_OP As String = "на поверхности на ФБС."
    Public Const TP_OBOYMA As String = "В обойме"
    Public Const TP_KOL_CIR As String = "Коллектор Круг.сеч."
    Public Const TP_KOL_REC As String = "Коллектор Прям.сеч."
    Public Const TP_KAB_LINE As String = "Кабельная линия"


    ''' <summary>
    ''' The STAT_ and PSTAT_ codes share one number space: every integer from 0 to 62 is used
    ''' exactly once, so the next free code is 63.
    ''' </summary>
    Public Const STAT_RELOAD_ALL As Integer = 0 'Обновить все отметки для трасс на плане из файла или ИТП


    Public Const STAT_SAVE_PIK As Integer = 1 'Сохранить массив отметкок в XDIC
    Public Const STAT_SET_PRAXE As Integer = 2 'Рассчитать прямую в горизонте воды(по прозрачности)
    Public Const STAT_TRG_PROGNOZE As Integer = 3 'Запуск прогнозирования планируемой поверхности по существующей
    Public Const STAT_TRG_ADD As Integer = 4 'Добавить проектный треугольник в геометрию Xdata
    Public Const STAT_TRG_DEL_ALLAUTO As Integer = 5 'Удалить все проектные треугольнике из полилинии

    Public Const STAT_COMM_ADD_KABEL As Integer = 6 'Контроль загрузки: Кабельная линия
    Public Const STAT_COMM_ADD_TELE As Integer = 7 'Контроль загрузки: Кабельная линия Связь 
    Public Const STAT_COMM_ADD_TRUBA As Integer = 8 'Контроль загрузки: Труба
    Public Const STAT_COMM_ADD_KANAL As Integer = 9 'Контроль загрузки: Канал
    Public Const STAT_COMM_ADD_TRUBA_EDIT As Integer = 10 'Контроль загрузки: Редактор конффигурации трубы
    Public Const STAT_COMM_ADD_KANAL_EDIT As Integer = 11 'Контроль загрузки: Редактор конффигурации канала
    Public Const STAT_POV_ADD_ZABOR As Integer = 12 'Заборы
    Public Const STAT_POV_ADD_DORGA As Integer = 13 'Дороги
    Public Const STAT_POV_ADD_RELSA As Integer = 14 'Рельсы
    Public Const STAT_POV_ADD_HOME As Integer = 15 'Здания
    Public Const STAT_PIK_SET_H1 As Integer = 16 'Задать высоту 1 точке конструкции
    Public Const STAT_PIK_SET_H2 As Integer = 17 'Задать высоту 2 точке конструкции
    Public Const STAT_PIK_NEW As Integer = 18 'Вставить новую отметку
    Public Const STAT_PIK_DOP As Integer = 19 'Дополнительные отметки скважин
    Public Const STAT_TRG_DOP As Integer = 20 'Обрезка треугольников в геометрии
    Public Const STAT_SEC_ADD As Integer = 21 'Назначитьгеометрический контроль в осевой линии трубы
    Public Const STAT_TEXT_CORRECT As Integer = 22 'Корректировать размер текста в профильной таблице
    Public Const STAT_SHAP_LOAD As Integer = 23
    Public Const STAT_FILEPLAN_MAKE As Integer = 24 'Создать файл DWG профиля инженерной сети
    Public Const STAT_RED_LINE As Integer = 25 'Загрузка геометрии проектируемой поверхности грунта
    Public Const STAT_RED_ADD_PIK As Integer = 26 'Добавить проектный пикет
    Public Const STAT_RED_ADD_TRG As Integer = 27 'Добавить проектный треугольник
    ''' <summary>
    ''' These are numbered 40 and 41 although they are declared before 28 to 39, so the declaration
    ''' order does not follow the codes.
    ''' </summary>
    Public Const STAT_SHOW_ABOUT As Integer = 40 'Показать окно - О программе...
    Public Const STAT_SHOW_HELP As Integer = 41 'Показать окно - Помощь...

    ''' <summary>
    ''' These PSTAT_ codes continue the STAT_ numbering from 28 and must not reuse any STAT_ value.
    ''' </summary>
    Public Const PSTAT_UKL_ALL As Integer = 28 'Обновить значения уклонов от любого номера трубы
    Public Const PSTAT_UKL_LOC As Integer = 29 'Обновить значения уклонов только для трубы сети
    Public Const PSTAT_TRS_UP_DWN As Integer = 30 'Изменить положение опорной точки трубы в профиле (Верх/низ)
    Public Const PSTAT_TRS_ZAL As Integer = 31 'Изменить тип заложения сети в разбивку (от низа трубы или от низа канала)
    Public Const PSTAT_TRS_REFRESH As Integer = 32 'Обносить художественной отрисовкой
    Public Const PSTAT_MODE_SELECT As Integer = 33
    Public Const PSTAT_MODE_VERT As Integer = 34 'Переключать состояние трубы или вертикалею
    Public Const PSTAT_ADD_PLAN_PIKETPOINT As Integer = 35 'Добавление точки на геометрию пикета плана
    Public Const PSTAT_PROFIL_SENDTOACAD As Integer = 36 'Добавление участка профиля на чертеж
    Public Const PSTAT_PROFIL_SENDTOSERVER As Integer = 37 'Добавление участка на сервер проектов
    Public Const PSTAT_SHOW_MAKET_PLAN As Integer = 38 'Показать объекты концепции планировки
    ''' <summary>
    ''' Declared with 43 ahead of PSTAT_TRS_SAVE, which is 39, so the numeric order again differs
    ''' from the declaration order.
    ''' </summary>
    Public Const PSTAT_PROFIL_INS_PNT As Integer = 43 'Вставка новой точки участка
    Public Const PSTAT_TRS_SAVE As Integer = 39 'Сохранить изменения
    Public Const STAT_SETTINGS_SAVE As Integer = 42 'Сохранить настроки
    Public Const STAT_OUT_PLAN_KONTUR As Integer = 44 ' Сохранить контур проектируемых объектов в DWG
    Public Const STAT_EDIT_PLAN_PRAXE As Integer = 45 ' Назначить проектный пикет для точки в плане (раньше psm_point_proj_set_to_plan)
    Public Const STAT_SET_HIDE_SLOY As Integer = 46 ' Включение/выключение слоев видимости
    Public Const STAT_CALL_LINEYKA As Integer = 47 ' Вызов окна базы знаний - главный класс  databaseKnl.linke.depysk_linija()
    Public Const STAT_COPY_PROJECT_AXE As Integer = 48
    Public Const STAT_SEC_COPY As Integer = 49 ' Копирование объекта в поперечниках
    Public Const STAT_SEC_SAVE As Integer = 50 ' Сохранение поперечника в библиотеку
    Public Const STAT_SETTINGS_LOCAL_SAVE As Integer = 51 ' Сохранение ЛОКАЛЬНЫХ настроек во вкладке ЛОКАЛЬНЫЕ ПОПЕРЕЧНИКИ
    Public Const STAT_ADD_3_PIKET_1_TRG As Integer = 52 ' Добавление к треугольнику 3-й пикет
    Public Const STAT_ADD_4_PIKET_2_TRG As Integer = 53 ' Добавление 4 пикета ко второму треугольнику
    Public Const STAT_RAZREZ_PROJECT_AXE As Integer = 54 ' РАЗРЕЗКА ПРОФИЛЯ
    Public Const STAT_TRASSA_ADD_FROM_FILE As Integer = 55
    Public Const STAT_EXCOMMS_DELETE As Integer = 56
    Public Const STAT_PROFIL_MULTY_SENDTOACAD As Integer = 57 ' Добавляем на чертеж выбранные участки
    Public Const STAT_PLAN_OPORA_ADD As Integer = 58
    Public Const STAT_PROFIL_COPY_DATA As Integer = 59
    Public Const STAT_PROFIL_SET_AXE_POS As Integer = 60
    Public Const STAT_COMM_ADD_RECT As Integer = 61
    Public Const STAT_POV_ADD_KOTLOVAN As Integer = 62

    '--------------------

    Public Const SLOY_PLAN_SOLID As String = "_PSM_PLAN_SOLID"
    ''' <summary>
    ''' Plan layers for solids and contours. Both share the prefix "_PSM_PLAN_".
    ''' </summary>
    Public Const SLOY_PLAN_KONTUR As String = "_PSM_PLAN_KONTUR"

    '-------------------------------------------------

End Module
