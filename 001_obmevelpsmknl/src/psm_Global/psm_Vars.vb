' Holds the program-wide shared state as Shared fields of one class, along with small helper
' functions that read it. Edition detection works by file presence. IsValid checks the marker file
' names in fn_ver against APP_PATH, each edition query calls it with its own key, and GET_VER_MODY
' returns the first key that matches for DATE_REL to show. Display helpers fall back to fixed
' defaults while psmSettings is still Nothing, and active-document helpers reach the drawing host
' through psm_acad_Global.ObjAcfNet. Shared field initialisers run once, in declaration order,
' when the type is initialised, so ObjExec's class load and the path lookups happen at that point.
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.Sec_Clsses
Imports obmevel.psm_knl.psm_pos_classes
Imports obmevel.psm_knl.userStat
Imports obmevel.psm_knl.fExternal
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports obmevel.psm_knl.psm_uni_Sec


Namespace psm_Global
''' <summary>
''' Every member is Shared or Const, so all callers read and write one single copy of each value.
''' </summary>
Public Class psm_Vars
    Public Shared IfcPathName As String
    Public Shared FndR2 As Double = 0
    Public Shared MsgStart As Boolean = True
    ''' <summary>
    ''' Custom numeric format with two fixed decimals and no forced integer digit, so 0.5 formats as
    ''' ".50" and 12.345 as "12.35".
    ''' </summary>
    Public Const F_PIK_DEF As String = "#.00"
    ''' <summary>
    ''' Returns "!" only when the settings flag Oforml_Draw_PointsName equals "Да" exactly; any
    ''' other value, or settings not loaded yet, gives "ok".
    ''' </summary>
    Public Shared Function CRIT_NAME() As String
        If psmSettings Is Nothing Then Return "ok"
        If psmSettings.Oforml_Draw_PointsName = "Да" Then Return "!" Else Return "ok"
    End Function
    ''' <summary>
    ''' Returns format_otmetka from the loaded settings, or the fallback "000.00" before settings
    ''' exist; the fallback pads to three integer digits, so 5.2 prints as "005.20".
    ''' </summary>
    Public Shared Function F_PIK_PR() As String
        If psmSettings Is Nothing Then Return "000.00"
        Return psmSettings.format_otmetka
    End Function
    ''' <summary>
    ''' Alias that returns exactly what F_PIK_PR returns.
    ''' </summary>
    Public Shared Function F_PIK_() As String
        Return F_PIK_PR()

    End Function
    'Шаблон функции для проверки наличия отгрузки       
    Public Shared Function IsValid(key As String) As Boolean
        ' l counts file names whose on-disk state matches the rule for key: a name containing key
        ' must exist in APP_PATH, and every other name must be absent. With the default six names,
        ' IsValid("srv") is True only when psm_srv.dll is present and the other five are missing;
        ' one more marker file present drops the count to 5 and the result to False.
        Dim l As Integer = 0
        ' Restores the default name list if fn_ver was set to Nothing, so the loop always has
        ' names to walk.
        If fn_ver Is Nothing Then fn_ver = {"psm_srv.dll", "psm_stb.dll", "psm_d35.dll", "psm_cld.dll", "psm_lsr.dll", "psm_opk.dll"}
        Dim arr_FILES_VER = fn_ver
        For Each ret As String In arr_FILES_VER
            ' Matching is a case-sensitive substring test, so a key is satisfied by any name that
            ' contains it anywhere.
            If ret.IndexOf(key) <> -1 Then
                If IO.File.Exists(psm_Vars.APP_PATH & "\" & ret) = True Then
                    l = l + 1
                End If
            Else
                If IO.File.Exists(psm_Vars.APP_PATH & "\" & ret) = False Then
                    l = l + 1
                End If

            End If

        Next
        ' The count is compared with the fixed number 6, not with the list length, so the result
        ' depends on fn_ver holding six names.
        Return l = 6

    End Function
    ''' <summary>
    ''' Each edition query passes its key to IsValid. Since every IsValid call needs all other
    ''' marker files absent, with the default list at most one of the stb, srv, d35, cld and opk
    ''' queries can be True at a time.
    ''' </summary>
    Public Shared Function SERVER_VER() As Boolean
        Return IsValid("srv")

    End Function
    Public Shared Function STAB_VER() As Boolean
        Return IsValid("stb")

    End Function
    Public Shared Function LOCAL_SRV() As Boolean
        Return False

    End Function
    Public Shared Function SERVER_LIC_35() As Boolean
        Return IsValid("d35")

    End Function
    Public Shared Function SERVER_CLOUDE() As Boolean
        Return IsValid("cld")

    End Function
    Public Shared Function OPEN_KEY_VER() As Boolean
        Return IsValid("opk")

    End Function
    ''' <summary>
    ''' Computed once at type initialisation; IsValid builds each checked path as APP_PATH, a
    ''' backslash, then the file name.
    ''' </summary>
    Public Shared APP_PATH As String = psm_function_system.GetAppPath()
    Public Shared Date_Update As Date = #05/16/2025#
    ''' <summary>
    ''' Same names that IsValid reinstates when this field is Nothing; the two lists must be kept in
    ''' step if the names change.
    ''' </summary>
    Public Shared fn_ver As String() = {"psm_srv.dll", "psm_stb.dll", "psm_d35.dll", "psm_cld.dll", "psm_lsr.dll", "psm_opk.dll"}
    Public Shared TestQ1 As String = ""
    Public Shared TestQ2 As String = ""
    ''' <summary>
    ''' Loaded during type initialisation from the file named by psm_acad_Global.File_psm_ac_dll. It
    ''' is declared without a type, so member calls on it are late-bound.
    ''' </summary>
    Public Shared ObjExec = psm_External_function.Load_Class(psm_acad_Global.File_psm_ac_dll, "psm_ac.acad_function_outprofil")
    Public Shared CURR_USER_NAME_LIC As String = "USER"
    Public Shared LastChePublic As Boolean = True
    ''' <summary>
    ''' Built once from _sys_GetAppPathWork(False) followed by \psm_ui.dll.
    ''' </summary>
    Public Shared FILE_USER_LIC As String = psm_function_system._sys_GetAppPathWork(False) & "\psm_ui.dll"
    Public Shared SRV_OTV As String = ""
    Public Shared SRV_STATUS As String = ""
    Public Shared PLAN_NAME As String = Nothing

    Public Shared AsCloneAcadEntity As Boolean = False
    ''' <summary>
    ''' Builds a new array on every call, so a caller may change its copy without affecting later
    ''' calls.
    ''' </summary>
    Public Shared Function GetListTypeNetWork_used_vallevo() As String()
        Return New String() {
                            "Водопровод",
                            "Дождевая канализация",
                            "Дренаж",
                            "Бытовая канализация",
                            "Напорная канализация",
                            "Телефонная канализация",
                            "Кабельная канализация"}
    End Function


    ''' <summary>
    ''' Builds the organisation form, a space, then the name in double quotes; for example opf "A"
    ''' and name "B" give A "B". Any exception, such as no current user being available, yields the
    ''' fixed demo text instead.
    ''' </summary>
    Public Shared Function getUserOrgNameByID(code As Integer) As String
        Try

            Return psm_u_data.function.CurrentUser.opf & " """ & psm_u_data.function.CurrentUser.name & """"
        Catch ex As Exception
            Return "(НЕ ОПРЕДЕЛЕН ДЕМО ВЕРСИЯ)"
        End Try


    End Function
    ''' <summary>
    ''' Returns the first item of collHred, or Nothing when the collection is empty.
    ''' </summary>
    Public Shared Function Frea_Get_HRed(LnsElem As Indexes2dObject, collHred As Microsoft.VisualBasic.Collection)
        Dim g As Collection = collHred

        ' The query is deferred. ElementAt(0) enumerates it and throws on an empty collection, and
        ' the Catch turns that into Nothing.
        Dim h = From c As Object In g

        Try
            Return h.ElementAt(0)
        Catch ex As Exception

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Light blue at alpha 50 of 255, so fills drawn with it stay mostly transparent. This is one
    ''' shared instance, and disposing it would affect every later use.
    ''' </summary>
    Public Shared BrhZal As Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(50, System.Drawing.Color.LightBlue))
    Public Shared AutoloadClosed As Boolean

    Public Shared TRS_INFO As New List(Of Trsinfo)
    Public Shared NEXT_QUERY As Date
    Public Shared OLD_OTVET As String

    Public Shared LastFixedValPiketH1orH1 As Integer = -1
    ''' <summary>
    ''' Returns the host's working document, or Nothing when ObjAcfNet is not set or the late-bound
    ''' call throws.
    ''' </summary>
    Public Shared Function __WorkDoc()
        Try
            If psm_acad_Global.ObjAcfNet Is Nothing = False Then
                Return psm_acad_Global.ObjAcfNet.acadnet_WorKDoc
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Unlike __WorkDoc there is no Try here, so an exception from the host call reaches the
    ''' caller; an empty string means there is no host object.
    ''' </summary>
    Public Shared Function __GetFullNameActiveDocument() As String
        If psm_acad_Global.ObjAcfNet Is Nothing = False Then
            Return psm_acad_Global.ObjAcfNet.acadnet_WorKDoc_GetName
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Same pattern as __GetFullNameActiveDocument, but it asks the host for the document name
    ''' alone.
    ''' </summary>
    Public Shared Function __GetOnlyNameActiveDocument() As String
        If psm_acad_Global.ObjAcfNet Is Nothing = False Then
            Return psm_acad_Global.ObjAcfNet.acadnet_WorKDoc_Get_Only_Name
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Reformats a colon-separated size text: "100:50" becomes "100х50" with both parts trimmed,
    ''' "a:b:c" returns the third part, and any other part count returns the whole value trimmed, so
    ''' " 200 " gives "200".
    ''' </summary>
    Public Shared Function SetPresentationDia(value As String)
        Dim parts As String() = value.Split(":"c)
        Dim res As String = value.Trim()
        If parts.Length = 2 Then res = parts(0).Trim() & "х" & parts(1).Trim()
        ' The three-part branch returns parts(2) untrimmed, unlike the other branches.
        If parts.Length = 3 Then res = parts(2)
        Return res
    End Function
    ''' <summary>
    ''' Checks run in a fixed order, and the first True wins. When no marker file set satisfies any
    ''' check, the result is "key". Because the stb, srv, d35, cld and opk checks are mutually
    ''' exclusive under the default list, their order only matters if fn_ver is changed.
    ''' </summary>
    Public Shared Function GET_VER_MODY() As String
        If STAB_VER() Then
            Return "stb"
        ElseIf SERVER_VER() Then
            Return "srv"
        ElseIf SERVER_LIC_35() Then
            Return "d35"
        ElseIf SERVER_CLOUDE() Then
            Return "cld"
        ElseIf OPEN_KEY_VER() Then
            Return "opk"
        ElseIf LOCAL_SRV() Then
            Return "lsr"
        Else
            Return "key"
        End If
    End Function
    ''' <summary>
    ''' Fixed build number that DATE_REL appends to its version prefix.
    ''' </summary>
    Public Shared Function End_Ver() As Integer
        Return 442
    End Function
    ''' <summary>
    ''' Takes the text before the first colon of WinPos as the left position, so "120:80" gives 120.
    ''' A missing settings object, an empty or non-numeric first part, or any other failure returns
    ''' 50.
    ''' </summary>
    Public Shared Function GetLeftSetting() As Integer
        Try
            Dim pos As String() = psmSettings.WinPos.Split(":"c)
            Dim lft As Integer = CInt(pos(0))
            Return lft
        Catch ex As Exception
            Return 50
        End Try
    End Function
    Public Shared Function DATE_REL() As String
        Return "3.0.025." & End_Ver() & " " & GET_VER_MODY() & " (" & Date_Present() & ")"
    End Function
    ''' <summary>
    ''' The month abbreviation follows the current culture. The trailing word is copied literally
    ''' because its characters are not format specifiers.
    ''' </summary>
    Public Shared Function Date_Present() As String
        Return Date_Update.ToString("dd MMM yyyy года")
    End Function
    ''' <summary>
    ''' Gives a two-digit day and month and a four-digit year, separated by spaces.
    ''' </summary>
    Public Shared Function Date_Present_01() As String
        Return Date_Update.ToString("dd MM yyyy")
    End Function
    Public Shared asExeMode As Boolean
    Public Shared LangIndex As Integer


    ''' <summary>
    ''' Declared without As, so this and the similar colour fields hold a boxed Color typed as
    ''' Object.
    ''' </summary>
    Public Shared PIC_INDICATE_COLOR = Color.SaddleBrown


    Public Shared Del_List_type As List(Of String)
    Public Shared TablMuft As List(Of String)
    Public Shared PIC_INDICATE_NOT_MATER = Color.LightPink
    Public Shared PIC_INDICATE_COPY_COLOR = Color.Blue
    Public Shared USER_PSW As String
    Public Shared USER_OPEN_ID As String
    Public Shared OrgID_FORMAT As String
    Public Shared DataBaseVallevo As List(Of DataColdec)
    Public Shared GnbDataSec() As String
    Public Shared COPY_TRS As Trassa
    Public Shared CopySecForImport As String
    Public Shared SET_RI_init_UGOR As Double
    Public Shared SET_RI_init_GLUB As Double
    Public Shared SET_RI_init_UKLN As Double
    Public Shared SET_RI_init_FLAG As Boolean

    Public Shared PrevPiketTrassa As Trassa

    Public Shared WiteProces As Boolean
    Public Shared Flag_filenProcess As Boolean = False
    Public Shared T_COLOR_RANGE As piket
    Public Shared prog_load As psm_function_system.psm_Service_Progress

    ''' <summary>
    ''' Untyped field, so any value can be stored in it and member access on it is late-bound.
    ''' </summary>
    Public Shared SelectionFace
    Public Shared DEFAULT_FONT_NAME As String


    Public Shared db_Vallevo_catalogTEL As ColodCatalog
    Public Shared db_Vallevo_catalogKKN As ColodCatalog
    Public Shared Buf_Communic_AsDelete As Boolean
    Public Shared Buf_Communic_AsDeleteLeft As Boolean
    Public Shared Buf_Communic_As_moveLeft As Boolean
    Public Shared Buf_Communic_As_moveRight As Boolean
    Public Shared Buf_Communic_As_move_LR As Boolean
    Public Shared Buf_Communic_old_Uklon_master As Double
    Public Shared Buf_Communic_old_Uklon_LF As Double
    Public Shared Buf_Communic_old_Uklon_RT As Double
    Public Shared oao_mip As Boolean
    Public Shared AutoSaveTicMinute As Integer

    Public Shared ActiveDBGlobalCatalog As psm_dbCatalog
    Public Shared GlobalDB_ As psm_DB
    Public Shared ActiveTrassa_IsRemoteVal As Boolean
    Public Shared PR_EXIST_COLOR As Color = Color.Gray
    Public Shared PR_EXIST_COLOR_LIGHT_PESOK As Color = Color.Orange


    Public Shared OutSecColl As List(Of psm_Universal_Sec)
    Public Shared Trub_copySec As psm_Universal_Sec
    Public Shared Trub_copyDia As Integer
    Public Shared Trub_copyMat As String
    Public Shared Trub_copyPresentDia As String
    Public Shared Trub_copySw As Double
    Public Shared Trub_copyTP As String
    ''' <summary>
    ''' These marker fields are untyped and start as Nothing.
    ''' </summary>
    Public Shared ExCommMarker1
    Public Shared ExCommMarker2
    Public Shared ExCommMarkerCir1
    Public Shared ExCommMarkerCir2
    Public Shared PlanDoc
    Public Shared OpenMultiDoc
    Public Shared LastOpenDoc
    Public Shared acad_MainWindow_HWND As IntPtr

    Public Shared FrmC
    Public Shared BrhSignal As Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(50, System.Drawing.Color.LightPink))
    Public Shared _CurrentRedH As piket
    Public Shared CurrentRedsH As List(Of piket)
    ''' <summary>
    ''' A two-dimensional array that stays Nothing until it is allocated with ReDim.
    ''' </summary>
    Public Shared LocalRange(,) As LocalRect
    Public Shared indexRange As piket
    Public Shared SizeRange As piket
    Public Shared GlobalRect As piket
    Public Shared P_PATH_OTM() As psm_point2d
    Public Shared OLD_VAL_PUB_UPD As String
    Public Shared INDICATE_COLOR_VINOSKA As Integer
    Public Shared LastEditComm As Communic
    Public Shared LastEditPov As ObjPoverh
    Public Shared uStat As UserStatistic
    Public Shared trbEdit As Communic
    Public Shared OutTrasses() As Trasses
    Public Shared ActiveTrassaGR As List(Of Trassa)
    Public Shared ActiveSelType As String
    Public Shared CurrPOS_uch As POS_UCHASTOK
    Public Shared RangeAllPlan As piket
    ''' <summary>
    ''' Nothing until settings are loaded. CRIT_NAME and F_PIK_PR check for that, and GetLeftSetting
    ''' relies on its Catch.
    ''' </summary>
    Public Shared psmSettings As Settings
    Public Shared psm_lib_remote As Libs
    Public Shared FL_RELOD_DATA As Boolean
    Public Shared deltrs As List(Of Trassa)
    Public Shared vPrPikets As arrPikets
    Public Shared Source_Piket_Vectors As List(Of piket)
    Public Shared TreanglesFiles As List(Of String)
    Public Shared ExCommMarkerShow As Boolean
    Public Shared INIT_LOAD As Boolean
    Public Shared Maket_planPos As piket

    Public Shared oSHT As osnStamps
    Public Shared Lastpik3d As piket = Nothing
    Public Shared PrMng As New psm_Manager.psm_Projects_Manager
    Public Shared psm_Base_Dicts As New psmDictonaries
    Public Shared Pos_pokr As New List(Of piket)
    ''' <summary>
    ''' A bound of 2 declares three slots, indices 0 to 2, each Nothing until filled.
    ''' </summary>
    Public Shared cat_cols(2) As ColodCatalog
    Public Shared Buf_data_trasses As New List(Of BufferTrassa)
    Public Shared Info_Objects As New List(Of Info_primitive)
'________________________________________________________
'программые настр
    Public Shared Fl_Remote_Trassa As Boolean = False
    Public Shared IsSelPiks_ As Boolean = False
    Public Shared IsSelPiks_RED As Boolean = False
    Public Shared IsSelList As Boolean = False
    Public Shared IsSelDorg As Boolean = False
    Public Shared IsSelBlok_ As Boolean = False
    Public Shared IsSelBlok_red As Boolean = False
    Public Shared IsSelBAtt As Boolean = False
    Public Shared IsSelcadT As Boolean = False
    Public Shared IsSelectPSL As Boolean = False
    Public Shared CURR_PLAN_ZAKAZ As String = ""
    Public Shared CURR_CUSTUMER As String = "не указан"
    Public Shared CURR_CODE_PROJ As String = "не указан"
    Public Shared CURR_STATIA As String = "не указан"
    Public Shared CURR_NAME_PROJ As String = "не указан"

    Public Shared SSelectS As String = ""
    'Флаг который разрешает расчет границ профиля до расчета растительного слоя
    Public Shared WAIT_CALC_PROFIL As Boolean = False
    Public Shared Fl_SetSec As Boolean = False
    Public Shared PrEditHistoryTrubs As New Historys
    Public Shared PrEditRedoHistory As New Historys
    Public Shared IS_DEMO_OUT As Boolean = False
    '_____________________________________________________________________________________________________________
    'Переменные оотвечающие за выполнение транзакции в функция

    Public Shared ActiveTrassa As Trassa = Nothing
    Public Shared ActiveTrassa2 As Trassa = Nothing

    Public Shared ActiveExComm As Communic = Nothing
    Public Shared ActiveExPov As ObjPoverh = Nothing
    Public Shared ActiveSHT As OsnStamp = Nothing
    Public Shared uActiveSec As psm_Universal_Sec = Nothing

    ''' <summary>
    ''' These index fields start at -1, a value outside any zero-based index.
    ''' </summary>
    Public Shared ActiveShapIndex As Integer = -1
    Public Shared ActiveSecIndex As Integer = -1
    Public Shared ActiveTrassaIndex As Integer = -1
    Public Shared OldActiveTrsIndex As Integer = -1
    Public Shared oldTreeSelect As TreeNode = Nothing
    Public Shared BRUSH_PLAN As Brush = Brushes.White
    Public Shared DrawAllTrg As Boolean = False
    Public Shared psm_lib As Libs = New Libs()
    Public Shared OldDocName As String = ""
    ''' <summary>
    ''' Both collections are built at type initialisation and differ only in the Boolean passed to
    ''' the Trasses constructor.
    ''' </summary>
    Public Shared PrTrasses As Trasses = New Trasses(False)
    Public Shared SvTrasses As Trasses = New Trasses(True)
    Public Shared psmSettingsUsers As New List(Of Settings)
    Public Shared GetMLinesNorm As New List(Of String)
    Public Shared GetMLinesUP As New List(Of String)
    Public Shared ExComms As New Communics
    Public Shared PrComms As New Communics
    Public Shared SvComms As New Communics
    Public Shared Poverhs As New ObjPoverhs
    Public Shared mggtPiketsAll As New arrPikets
    Public Shared mggtPiketsAll_H2_ As New arrPikets

    Public Shared GeologyPikes As New arrPikets
    Public Shared Source_PiketHVal_Black As New arrPikets
    Public Shared Source_PiketHVal_Red As New arrPikets

    Public Shared Treangles As New arrPikets
    Public Shared RedTreangles As arrPikets = New arrPikets
    Public Shared GEO_Treangles_ = New arrPikets
    Public Shared INJ_Treangles = New arrPikets
    Public Shared RedPiketsAll As New arrPikets
    Public Shared GeologyPiks = New arrPikets

    Public Shared Dorogs = New arrPikets
    Public Shared BlkGrany

    Public Shared RedGrany

    Public Shared CurrPrTrsColor As Integer = 0

    Public Shared FixatorSize As String = "слева"
    Public Shared FixatorAutoCalc As String = "Нет"

    '_____________________пикетаж______________________________________________________________________
    Public Shared arrPOV As String() = {
                                                   "Асфальт:Ac:A",
                                                   "Газон:Гн",
                                                   "Бетон:Бт:Б",
                                                   "Брусчатка:Бр:Б",
                                                   "Гравий:Грв:Гр",
                                                   "Газон:Гзн:Гн",
                                                   "Гранит:Грн:Гт",
                                                   "Грунт:Гр:Г",
                                                   "Дер.настил:Дер.н:Д.н",
                                                   "Цемент:Цем.:Ц",
                                                   "Цемент разб.:Цем.раз:Цр"}
    ''' <summary>
    ''' Size pairs with the smaller value first; each pair's larger value equals the previous pair's
    ''' smaller value, so 841x1189 is followed by 594x841.
    ''' </summary>
    Public Shared Std_Formats As Point() = {
                                            New Point(841, 1189),
                                            New Point(594, 841),
                                            New Point(420, 594),
                                            New Point(297, 420),
                                            New Point(210, 297)}
    ''' <summary>
    ''' Fixed layer names, all starting with _PSM_.
    ''' </summary>
    Public Shared NOT_PLOT_LAYERS As String() = {
                                                "_PSM_EXIST_COMMS",
                                                "_PSM_GORIZONTALI",
                                                "_PSM_GORIZONTALI_RED",
                                                "_PSM_OBJECTS_POVERH",
                                                "_PSM_PIKET_BORD",
                                                "_PSM_TREANGS",
                                                "_PSM_V_PIKET",
                                                "_PSM_RED_PIKET",
        "_PSM_RED_TREANG",
                                                "_PSM_TEMP",
                                                "_PSM_NUMBER_VALLEVO_LINE"}

    ''' <summary>
    ''' Each entry has three colon-separated fields. The first is a zero-padded four-digit number,
    ''' and the other two use a comma as decimal separator, so parsing them needs a culture that
    ''' reads the comma as the decimal mark, or a replacement first.
    ''' </summary>
    Public Shared DWK As String() = {
                                "0200: 09,80: 00,307",
                                "0250: 11,37: 00,558",
                                "0315: 12,85: 00,908",
                                "0300: 12,85: 00,908",
                                "0400: 15,55: 01,954",
                                "0450: 16,85: 02,680",
                                "0500: 18,06: 02,546",
                                "0600: 20,39: 05,760",
                                "0700: 22,60: 08,700",
                                "0800: 24,68: 12,410",
                                "0900: 26,72: 17,000",
                                "1000: 28,57: 22,440",
                                "1100: 30,49: 28,980",
                                "1200: 32,33: 36,560",
                                "1300: 34,08: 45,240",
                                "1400: 35,79: 55,090",
                                "1500: 37,58: 66,410",
                                "1600: 39,13: 78,650",
                                "1700: 40,41: 91,690",
                                "1800: 42,24: 107,49",
                                "1900: 44,14: 125,14",
                                "2000: 45,32: 142,37",
                                "2100: 46,50: 160,98",
                                "2200: 48,30: 183,49",
                                "2300: 49,91: 207,28",
                                "2400: 52,78: 231,30",
                                "2500: 59,20: 256,00",
                                "3500: 65,30: 418,00"}
    ''' <summary>
    ''' Untyped field holding a new List of Troinik_otvetvlenie, created at type initialisation.
    ''' </summary>
    Public Shared izSpec_TroynikOtvPPU = New List(Of Troinik_otvetvlenie)
    ''' <summary>
    ''' Three string slots, each paired with an index field that starts at -1.
    ''' </summary>
    Public Shared Buf_Communic1 As String = ""
    Public Shared Buf_Communic1_Index As Integer = -1
    Public Shared Buf_Communic2 As String = ""
    Public Shared Buf_Communic2_Index As Integer = -1
    Public Shared Buf_Communic3 As String = ""
    Public Shared Buf_Communic3_Index As Integer = -1
    Public Shared Libs_Shaps As New Shaps
    Public Shared CAT_CURR As String = "Проектные решения"
    Public Shared BufScale As Double = 1
    Public Shared CurrTypeObjLoad As String = ""
    Public Shared ProjWZ As New WorkZone
    Public Shared Xrec_read As Integer = 0
    ''' <summary>
    ''' Always prints at least one integer digit and four decimals, so 0.5 gives "0.5000" and
    ''' 0.01234 gives "0.0123".
    ''' </summary>
    Public Shared F_UKL As String = "#0.0000"
    Public Shared GetInfo = New List(Of prim_info)
    Public Shared cancel_clac_trg As Boolean = False
    Public Shared ProjectWithPen As Integer = 2
    Public Shared oformlenie_Sec_Out As Boolean = True
    Public Shared oformlenie_Sec_Mas_index As Integer = 4
    Public Shared oformlenie_Ramka_Out As Boolean = True
    Public Shared ResFormatka As New piket
    Public Shared prof_StandartFormat As Boolean = False
    Public Shared prof_AutoFormatWithList As Boolean = False
    Public Shared prof_CancelProfil_OUT As Boolean = False
    Public Shared prof_Profil_OUT_toFile As Boolean = False
    Public Shared prof_ShowFormatky As Boolean = True
    Public Shared prof_Format As String = "A1"
    Public Shared prof_UserFormat As psm_point2d = Nothing
    Public Shared DefinTypeZem As Boolean = False
    Public Shared minUG_inGrp As Double = 10000
    ''' <summary>
    ''' A shared Pen of colour White and width 1, created at type initialisation. Disposing it would
    ''' affect every later draw that uses it.
    ''' </summary>
    Public Shared global_BlackPen = New Pen(Color.White, 1)
    Public Shared callSelectSecForTruba As Boolean = False
    ''' <summary>
    ''' Counters that start at zero; nothing in this class changes them.
    ''' </summary>
    Public Shared CreatePensCount As Integer = 0
    Public Shared DeletePensCount As Integer = 0
    Public Shared ErrDeletePensCount As Integer = 0
    Public Shared CallDeletePensCount As Integer = 0
    Public Shared KillNet As Boolean = False
    Public Shared kCh As Integer = 0
    Public Shared DrawMaketSec As Boolean = False
    Public Shared OutLastLen As Double = 0
    Public Shared minUG_MultiOut As Double = 10000
    Public Shared Profil_Multy_Out As Boolean = False

    'Коллекция для новых отрезков не принадлежащих реальной трассе
    Public Shared Free_lines As New Collection
    'Коллекция для новых отметок не принадлежащих реальной трассе
    Public Shared Free_HRed As New Collection

    Public Shared EditExDiams As Boolean = False
    Public Shared NewEditValExDiams As String = "-1"
    Public Shared SizeLocal As Integer = 10
    Public Shared TikCalc As Integer = 0

    ''' <summary>
    ''' Both arrays stay Nothing until assigned elsewhere.
    ''' </summary>
    Public Shared GRPColorPlan() As GrPathColor = Nothing
    Public Shared GRPColorProfil() As GrPathColor = Nothing
    Public Shared flFisrstOperationWithAddTrg As Boolean = False
    Public Shared ForRed As Boolean = False

End Class

End Namespace
