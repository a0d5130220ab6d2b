Imports System.ComponentModel
Imports System.Drawing
Imports System.Xml.Serialization
Imports obmevel.psm_knl.sys_prFilter

Namespace psm_Kernel
    ''' <summary>
    ''' User settings, kept in SETTINGS\psm_stt.xml (code page 1251) and read by
    ''' sys_Load_Settings. XmlSerializer writes the public read/write properties, so a property
    ''' missing from the file keeps the default given here. String choices are the texts of the
    ''' DynamicPropertyList lists, matched by property name.
    ''' </summary>
    <Serializable()>
    Public Class Settings

        ''' <summary>
        ''' Path of the file the settings came from; set by the loaders, not stored in the file.
        ''' </summary>
        <XmlIgnore()> Public _FileSttName As String = ""

        ''' <summary>
        ''' XmlIgnore and Browsable(False) keep FileSttName out of both the file and the property
        ''' grid. The loaders write the public field _FileSttName directly, because this property
        ''' has no setter.
        ''' </summary>
        <XmlIgnore(), Browsable(False)>
        Public ReadOnly Property FileSttName As String
            Get
                ' Returns the empty string until a loader assigns the field, so settings built by
                ' FromXmlString or by New report no source file.
                Return _FileSttName
            End Get
        End Property

        '-- числа
        Public Property BAD_VAL As Double = -999.0
        ''' <summary>
        ''' XmlSerializer writes Double values with the invariant culture, so the file always uses a
        ''' dot as the decimal separator, whatever the user's regional settings are.
        ''' </summary>
        Public Property BAD_VAL_UP As Double = 500.0
        Public Property NormaLen As Double = 0.27
        Public Property ANGEL_DOPUSK As Double = 5
        Public Property Hprof As Double = 1.0
        ''' <summary>
        ''' Integer properties must hold whole numbers in the file. A value such as 500.5 makes
        ''' Deserialize throw, and FromXmlString then rejects the whole document, not just this
        ''' entry.
        ''' </summary>
        Public Property DIAM_FOR_OTVOD As Integer = 500
        Public Property def_H_GOLOV As Integer = 500
        Public Property podgotovka_beton_default As Integer = 100
        Public Property podgotovka_gravel_default As Integer = 100
        Public Property podgotovka_pesok_default As Integer = 100
        Public Property psmTest As Integer = 0
        Public Property DopuskPlanLen As Double = 0.5
        Public Property StepNumCol As Integer = 1
        ''' <summary>
        ''' The file holds MagnitZ as "true" or "false". XmlSerializer also accepts "1" and "0" when
        ''' reading.
        ''' </summary>
        Public Property MagnitZ As Boolean = False

        ''' <summary>
        ''' Background of the profile pictures; stored in the file as FoneBackColorArgb.
        ''' </summary>
        <XmlIgnore()>
        Public Property FoneBackColor As Color = Color.White

        ''' <summary>
        ''' Color has no public members that XmlSerializer can write back, so this Integer carries
        ''' the colour through the file. Browsable(False) keeps it off the grid, where FoneBackColor
        ''' is edited instead.
        ''' </summary>
        <Browsable(False)>
        Public Property FoneBackColorArgb As Integer
            Get
                ' ToArgb packs alpha, red, green and blue into one Int32. The default opaque white
                ' is 0xFFFFFFFF, which is stored as -1.
                Return FoneBackColor.ToArgb
            End Get
            Set(value As Integer)
                ' FromArgb restores all four channels, alpha included. The result is an unnamed
                ' colour, so comparing it with Color.White by Equals gives False even though the
                ' channels match.
                FoneBackColor = Color.FromArgb(value)
            End Set
        End Property

        ''' <summary>
        ''' Horizontal scales offered besides the standard ones (1:100 ... 1:10000).
        ''' </summary>
        Public Property LIST_MX As New List(Of Integer)

        ''' <summary>
        ''' Network names by layer, "layer:name" per entry (see Set_comm_Name_ByLaeyr).
        ''' </summary>
        Public Property CNames As New obmevel.Dicts

        '-- пути и строки
        Public Property ROOT_PUBLIC_SERVER As String = ""
        ''' <summary>
        ''' A blank or whitespace-only value makes GET_PATH_CURRENT_USER_FOR_STAT fall back to the
        ''' work folder. Any other text is used as the root of per-user folders.
        ''' </summary>
        Public Property ROOT_PROFIL_SERVER As String = ""
        Public Property WinPos As String = "50:50"
        ''' <summary>
        ''' 13 flags "0"/"1" for SelectSimilar.
        ''' </summary>
        Public Property ParamsSimilar As String = "1111111111111"
        Public Property wsTreangles As String = ""
        Public Property wsBlkNames As String = ""
        Public Property wsBlkATT As String = ""
        Public Property AttColNumColBlk As String = ""

        '-- выбор из списков (DynamicPropertyList)
        <TypeConverter(GetType(DynamicPropertyList))> Public Property CodePage As String = psm_User.functions.LOC_RUS
        ''' <summary>
        ''' TypeConverter only affects the property grid's drop-down. XmlSerializer ignores it and
        ''' stores the plain text, so a text that matches no list entry still loads without error.
        ''' </summary>
        <TypeConverter(GetType(DynamicPropertyList))> Public Property LangName As String = "Русский"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Mash_X As String = "500"
        ''' <summary>
        ''' These defaults use .NET custom numeric format syntax, where 0 forces a digit and # shows
        ''' one only if needed. For example, 5.3 gives "005.30" with "000.00" and "5.30" with
        ''' "#0.00".
        ''' </summary>
        <TypeConverter(GetType(DynamicPropertyList))> Public Property format_otmetka As String = "000.00"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property format_posV As String = "#0.00"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property format_uklon As String = "#0.000"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Def_ShapkaName As String = "(не выбрано)"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property DefTypeComm As String = "(не установлен)"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property DemUklon As String = "Промилле"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ModeLoadPik As String = "файл AutoCAD"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ModeLoadTrg As String = "внешний источник (файлы: *.tpsm)"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ModeLoadPik_red As String = "файл AutoCAD"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ModeLoadTrg_red As String = "внешний источник (файлы: *.rpsm)"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ModeLoadExComm As String = "файл AutoCAD"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property modeLoadTrgActiveTrs As String = "Нет"
        ''' <summary>
        ''' Yes/no choices are stored as the exact texts "Да" and "Нет". A hand-edited "да" loads
        ''' without error but is a different string from "Да".
        ''' </summary>
        <TypeConverter(GetType(DynamicPropertyList))> Public Property TRG_LOAD_MODE As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property CanLoadMakeTrg As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property CanLoadMakeTrgP As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ModeSetName As String = "Задано пользователем и помещается в слой"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ModeAngPlan As String = "Внутренний"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ModeLenFut As String = "По осям колодцев"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property modeControlLen As String = "По осям колодцев"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ModeSelMtext As String = "Нет"
        ''' <summary>
        ''' The angle brackets in this default are escaped as entities when written, and restored to
        ''' the same text when read.
        ''' </summary>
        <TypeConverter(GetType(DynamicPropertyList))> Public Property FILTER_NAME_PIKET As String = "содержит <Ключевое имя блока>"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Get_At_Z As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property IS_UPD_SETI As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property OutOtm As String = "Вывод отметки без линии"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property OutPerOtm As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property OutPerPiket As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property OutPerPiket_txt As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Out_PrPeres_CAD_SYSTEM As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property POS_Tabl_Out As String = "Да"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Piket_peres_Show As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ShowZemPeres As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ShowCmd As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ShowKomment As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ShowMaketSec As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ShowMaterNum As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ShowPerepad As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property TxtDupDel As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property QualtyVis As String = "высокое"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Kanal_Hatch As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property LoadAutoPeres As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property isProfilCalc As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property isCalcProjectPeres As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property ForTets As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Find_Hval As String = "Нет"
        ''' <summary>
        ''' The doubled quotes in the VB literal stand for one quote character each. The stored text
        ''' therefore contains plain quotes around the nested phrase.
        ''' </summary>
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Draw_Connect_PIKET As String = "В профиле и в графе ""развернутый план"""
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Draw_Gorlovina As String = "Да"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property MID_OUT As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property FrmMainTopMost As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Source_Data_solution As String = "Локальный сервер решений"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property AutoGNB As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Gnb_Ordinate As String = "Везде"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Auto_podborka_golrovina As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property HorGridLine As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property grid_out As String = "Да"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property OnLineToBlackZem As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property QueryNetMode As String = "http"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property QueryNetType As String = "Новый формат запроса"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property NamaGroupe As String = ""
        ''' <summary>
        ''' This default ends with a space. The space is part of the stored text, so any comparison
        ''' with list entries must include it.
        ''' </summary>
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Q_VDS_mode As String = "1. Q - Расчетный расход "
        <TypeConverter(GetType(DynamicPropertyList))> Public Property OformlDataOnlyCol As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_BLK_MODE As String = "Только в характерных точках"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_RND As String = "до 0.1 м."
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_SecDarwMode As String = "под углом 90 гр."
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_ControlMode As String = "по конструкции"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_DiaMaket As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_Dia_Acad As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_Draw_PointsName As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_NumGNB As String = "###.00в.скв."
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_NumUgol As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_OUT_UGOL As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_OUT_PEREPAD As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_OUT_PIKET_VALLEVO As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_OUT_ZAL_TYPE As String = "По низу трубы"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_Out_Glubina_mode As String = "От существующей и планируемой земли"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_Out_Len As String = "По плану"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_Out_pik_mode As String = "Только отметка трубы"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_Piket_otmOut As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_RedAsBlackOutPiket As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_STYLE_PERES As String = "По ГОСТ 21.704-2011"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_Vert_Line_red_Zem As String = "Нет"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml__FormatAngel As String = "Целое число в градусах"
        <TypeConverter(GetType(DynamicPropertyList))> Public Property Oforml_piket_index As String = "Надстрочный"

        ''' <summary>
        ''' Code page of the texts the kernel writes: 1257 when CodePage names it (see
        ''' isLangLitva), 1251 otherwise.
        ''' </summary>
        Public Function GetCodePage() As Integer
            ' Only the substring "1257" is checked, anywhere in the text. For example,
            ' "windows-1257" gives 1257, while Nothing, an empty string or any text without those
            ' digits gives 1251.
            If CodePage IsNot Nothing AndAlso CodePage.IndexOf("1257") <> -1 Then Return 1257
            Return 1251
        End Function

        ''' <summary>
        ''' Folder of the current user's statistics, version file and remote section library:
        ''' ROOT_PROFIL_SERVER\user when a profile server is set, the work folder otherwise.
        ''' </summary>
        Public Function GET_PATH_CURRENT_USER_FOR_STAT() As String
            ' VB's Trim turns Nothing into an empty string, so an unset server and a blank one
            ' both take the work-folder path.
            If Trim(ROOT_PROFIL_SERVER) = "" Then Return _sys_GetAppPathWork(True)
            Dim AppPath As String = ROOT_PROFIL_SERVER & "\" & psm_User.functions.sys_GetUser()
            Try
                ' CreateDirectory also creates any missing parent folders. Any failure here, such
                ' as missing rights or an unreachable server, is swallowed.
                If Not IO.Directory.Exists(AppPath) Then IO.Directory.CreateDirectory(AppPath)
            Catch ex As Exception
            End Try
            ' The path is returned even when the folder could not be created, so callers may get a
            ' folder that does not exist.
            Return AppPath
        End Function

        ''' <summary>
        ''' Parses a whole settings document held in a string. The result is not linked to any file,
        ''' and _FileSttName stays empty.
        ''' </summary>
        Public Shared Function FromXmlString(ByVal xmlStr As String) As Settings
            Try
                ' The XmlSerializer(Type) constructor reuses its generated serializer across
                ' calls, so calling FromXmlString repeatedly does not build a new serializer each
                ' time.
                Dim xmlSerializer As New XmlSerializer(GetType(Settings))
                Dim tReader As IO.StringReader = New IO.StringReader(xmlStr)
                ' Deserialize first creates a Settings object with all the initializers above,
                ' then overwrites only the elements present in the text. Missing elements keep
                ' their defaults, and unknown elements are skipped. Items listed under LIST_MX are
                ' appended to the initially empty list.
                Dim stt As Settings = CType(xmlSerializer.Deserialize(tReader), Settings)
                ' Close only runs on success. StringReader wraps the in-memory string and holds no
                ' file handle.
                tReader.Close()
                Return stt
            Catch ex As Exception
                ' Any parse failure returns Nothing, so callers must check the result.
                Return Nothing
            End Try
        End Function

    End Class
End Namespace
