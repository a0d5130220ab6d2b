' Classifies the network by its TypeComm and Purpose text, and exposes the settings for the
' profile and for horizontal directional drilling (GNB) as property-grid properties. Many GNB
' properties hide or show through DynamicPropertyFilter on IsGNB. The same class keeps dated XML
' archive snapshots under the work folder. It also converts between control points and pipe
' segments (Trubs). GNB_CALC_FROM_PROTOCOL and MET_CALC build ControlSPnt, then
' GNB_SET_TRUBS_FROM_CONTROLPNTS derives Trubs from it, and the segment data is saved afterwards.
Imports System.ComponentModel
Imports obmevel.psm_knl.psm_Global.psm_Vars
Imports obmevel.psm_knl.sys_prFilter
Imports obmevel.psm_knl.psm_User.functions

Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase

    '//****************************************РАЗДЕЛ ОБЩИЕ****************************************


    '***************ОПОРНАЯ ТОЧКА (Для пересчета координат чертежей)
    '*****************************
    Public Function IsElectrical() As Boolean
        ' Uses exact, whole-string equality, so a type that only contains one of these names does
        ' not count as electrical.
        Return TypeComm = "Сеть электроснабжения от 110 кВ" Or TypeComm = "Проект ГНБ (кабель)"
    End Function

    ''' <summary>
    ''' When OnlyNVK is True, the telephone and cable duct types are left out of the match, leaving
    ''' only the sewer, drainage and tray types.
    ''' </summary>
    Public Function IsSamotek(Optional OnlyNVK As Boolean = False) As Boolean
        If OnlyNVK Then
            ' VB's Or does not short-circuit, so every Str_FindSubStr call runs even after an
            ' earlier one has matched.
            Return Str_FindSubStr(TypeComm, "Бытовая канализация", True, 0) Or Str_FindSubStr(TypeComm, "Дождевая канализация", True, 0) Or Str_FindSubStr(TypeComm, "Дренаж", True, 0) Or Str_FindSubStr(TypeComm, "Лотковый водосбор", True, 0)
        End If
        Return Str_FindSubStr(TypeComm, "Бытовая канализация", True, 0) Or Str_FindSubStr(TypeComm, "Дождевая канализация", True, 0) Or Str_FindSubStr(TypeComm, "Дренаж", True, 0) Or Str_FindSubStr(TypeComm, "Телефонная канализация", True, 0) Or Str_FindSubStr(TypeComm, "Кабельная канализация", True, 0) Or Str_FindSubStr(TypeComm, "Лотковый водосбор", True, 0)
    End Function
    Public Function isCanVallevo_OLD(Optional OnlyNVK As Boolean = False) As Boolean

        ' Matches the same types as the full IsSamotek list plus water supply; the OnlyNVK
        ' argument is not read.
        Return Str_FindSubStr(TypeComm, "Бытовая канализация", True, 0) Or Str_FindSubStr(TypeComm, "Дождевая канализация", True, 0) Or Str_FindSubStr(TypeComm, "Дренаж", True, 0) Or Str_FindSubStr(TypeComm, "Телефонная канализация", True, 0) Or Str_FindSubStr(TypeComm, "Кабельная канализация", True, 0) Or Str_FindSubStr(TypeComm, "Лотковый водосбор", True, 0) Or Str_FindSubStr(TypeComm, "Водопровод", True, 0)
    End Function

    Public Function IsNapor() As Boolean
        ' Exact equality against four pressure network types, whereas IsSamotek matches through
        ' Str_FindSubStr.
        Return TypeComm = "Водопровод" Or TypeComm = "Теплосеть" Or TypeComm = "Газопровод" Or TypeComm = "Напорная канализация"
    End Function
    Public Function IsNapor_WithOut_TS() As Boolean
        ' Same as IsNapor but with the heating network type left out.
        Return TypeComm = "Водопровод" Or TypeComm = "Газопровод" Or TypeComm = "Напорная канализация"
    End Function
    <System.ComponentModel.TypeConverter(GetType(sys_prFilter.DynamicPropertyList)),
        Browsable(True),
        DisplayName("13 Назначение"),
        Category(" Общие"),
        Description("Назначение сети.")>
    Public Property Purpose As String
        Get
            Return _purp
        End Get
        Set(ByVal value As String)
            _purp = value
        End Set
    End Property


    Public Function isVodovypusk_TS() As Boolean
        ' Any exception raised while comparing Purpose is turned into False, so callers always get
        ' a Boolean.
        Try
            Return Purpose = "Водовыпуск теплосети"
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function isVodovypusk_KN() As Boolean
        Try
            Return Purpose = "Выпуск с напорной канализации"
        Catch ex As Exception
            Return False
        End Try
    End Function
    '<--МЕТРО
    <System.ComponentModel.TypeConverter(GetType(DynamicPropertyList)),
    Browsable(True),
    DisplayName("03 Тип сети"),
    Category(" Общие"),
    Description("Тип проектируемой сети.")>
    Public Property TypeComm As String
        Get
            Return _TypeComm
        End Get
        Set(ByVal value As String)
            ' The outgoing value is kept in OldTypeComm before it is overwritten, so code running
            ' after the change can compare the old type with the new one.
            OldTypeComm = _TypeComm
            _TypeComm = value
        End Set
    End Property
    Public Sub SetUgor(ByVal val As Double)
        ' Writes the raw number straight to _UGor, bypassing the clamping that the Ugor setter
        ' applies to text input.
        _UGor = val
    End Sub

    <Browsable(True),
DisplayName("Условный горизонт"),
Category("Оформление"),
Description("Уровень определяющий высоту чертежа профиля, в метрах)")>
    Public Property Ugor() As String
        Get
            Return StdVal_ToString(_UGor, psm_Global.psm_Vars.F_PIK_)
        End Get
        Set(ByVal value As String)
            Try
                ' Clamps the horizon so it is not above the lower of the two ground heights of
                ' RangeBlackGround. For example, with H1=120.5, H2=118.2 and an input of 119, the
                ' value becomes 118.2 minus psmSettings.Hprof.
                Dim p = RangeBlackGround
                Dim mm As Double = Math.Min(p.H1.H, p.H2.H)
                If CDbl(value) > mm Then value = CStr(mm - psmSettings.Hprof)
            Catch ex As Exception
            End Try

            ' If the text is not numeric or RangeBlackGround fails, the empty Catch lets the
            ' unchanged text reach StdVal_SetHval.
            StdVal_SetHval(value, _UGor, True, True)
        End Set
    End Property
    '-->
    ' ПОЛЯ ДЛЯ РАБОТЫ С ГНБ и т.д.

    <Browsable(False)>
    Public Property ZakName() As String
        Get
            Return _ZakName
        End Get
        Set(ByVal value As String)
            _ZakName = value
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property IsKLL() As Boolean
        Get
            Return TypeComm = "Коллектор"
        End Get
    End Property


    <Browsable(False)>
    Public ReadOnly Property IsGNB() As Boolean
        Get
            ' Equality against the five GNB project types; this flag drives every
            ' DynamicPropertyFilter("IsGNB", "True") below.
            Return TypeComm = "Проект ГНБ (кабель)" Or TypeComm = "Проект ГНБ (газопровод)" Or TypeComm = "Проект ГНБ" Or TypeComm = "Проект ГНБ (НК)" Or TypeComm = "Проект ГНБ (В1)"
        End Get
    End Property

    <Browsable(False)>
    Public Property gnbPiket() As piket
        Get
            Return gnbPik
        End Get
        Set(ByVal value As piket)
            gnbPik = value
        End Set
    End Property


    <DynamicPropertyFilter("IsGNB", "True"),
    Browsable(False),
    DisplayName("Диаметр, мм."),
    Category("Для ГНБ"),
    Description("Диаметр (в миллиметрах) по всей длине сети")>
    Public Property gnbGlobalDia() As Int32
        Get
            Return _gnbGlobalDia
        End Get
        Set(ByVal value As Int32)
            _gnbGlobalDia = value
        End Set
    End Property
    <DynamicPropertyFilter("IsGNB", "True"),
    Browsable(False),
    DisplayName("Отметка низа"),
    Category("Для ГНБ"),
    Description("Отметка прохождения трассы")>
    Public Property GNB_PIK() As String
        Get
            Try
                ' Reads the bore elevation from gnbPik.H1. If that throws, for example because H1
                ' is Nothing, it falls back to TrassaPiket.x.
                Return gnbPik.H1.H
            Catch ex As Exception
                Return TrassaPiket.x
            End Try

        End Get
        Set(ByVal value As String)
            ' Creates the elevation holder on first write, seeded from TrassaPiket.x, so
            ' StdVal_SetHval has a target.
            If gnbPik.H1 Is Nothing Then
                gnbPik.H1 = New descrH(TrassaPiket.x, "не определен")
            End If
            StdVal_SetHval(value, gnbPik.H1.H, True, True)

        End Set
    End Property
    <Browsable(True),
    DynamicPropertyFilter("IsGNB", "True"),
     DisplayName("1.Нач. уклон, %"),
    Category("Для ГНБ"),
    Description("Начальный уклон, %")>
    Public Property GNBStartUklon() As Double
        Get
            Return _GNBStartUklon
        End Get
        Set(ByVal value As Double)
            _GNBStartUklon = value
            ' A zero start slope is replaced by 20, so the stored value is never 0 after a set.
            If _GNBStartUklon = 0 Then _GNBStartUklon = 20
        End Set
    End Property
    <Browsable(True),
    DynamicPropertyFilter("IsGNB", "True"),
    DisplayName("2.Шаг уклона,%"),
    Category("Для ГНБ"),
    Description("Шаг изменения уклона при редактировании участков линни ГНБ, %")>
    Public Property GNBHag() As String
        Get
            Try
                ' Converts both comma and dot to the current culture's decimal separator. For
                ' example, "1.5" shows as "1,5" where the separator is a comma.
                Dim SDP As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
                Return _GNBHag.ToString.Replace(",", SDP).Replace(".", SDP)
            Catch ex As Exception
                ' Falls back to "1" if formatting throws.
                Return "1"
            End Try

        End Get
        Set(ByVal value As String)
            StdVal_SetHval(value, _GNBHag, True, True)
        End Set
    End Property
    <Browsable(True),
     DisplayName("3.Уклон пр.прох."),
     Category("Для ГНБ"),
     DynamicPropertyFilter("IsGNB", "True"),
     Description("Уклон прямого прохода трассы (для газа рекомендован 0.02)")>
    Public Property gnbUklon() As Double
        Get
            Return _gnbUkl
        End Get
        Set(ByVal value As Double)
            _gnbUkl = value
        End Set
    End Property

    <Browsable(True),
    DynamicPropertyFilter("IsGNB", "True"),
    DisplayName("4. Разн. уклонов, %"),
    Category("Для ГНБ"),
    Description("Граничная величина разницы уклонов между штангами, %")>
    Public Property GNB_USTAVKA() As Double
        Get
            ' A zero or negative threshold is corrected on read and persisted to 10.001, so
            ' readers never see a non-positive value.
            If _GNB_USTAVKA <= 0 Then _GNB_USTAVKA = 10.001
            Return _GNB_USTAVKA
        End Get
        Set(ByVal value As Double)
            _GNB_USTAVKA = value
        End Set
    End Property

    <Browsable(True),
DynamicPropertyFilter("IsGNB", "True"),
    DisplayName("5.Сечение"),
    Category("Для ГНБ"),
    Description("Данные конструктора поперечного сечения бурового канала"),
    Editor(GetType(myClassEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property GNB_SecData As String
        Get
            ' The grid text is derived from gnbGlobalDia, e.g. 530 gives "Дскв.530мм"; the setter
            ' ignores input, so the editor attribute is the only way to edit it.
            Return "Дскв." & gnbGlobalDia.ToString & "мм"
        End Get
        Set(ByVal value As String)

        End Set
    End Property
    <Browsable(True),
    DisplayName("6.Отступ слева"),
    Category("Для ГНБ"),
    DynamicPropertyFilter("IsGNB", "True"),
     Description("Отступить слева от начала профиля, м.")>
    Public Property DXgnb1() As Double
        Get
            ' The left offset is stored in gnbPik.x, so gnbPik serves as an offset holder here.
            ' GNB_CALC_FROM_PROTOCOL reads this value as the start distance.
            Return gnbPik.x
        End Get
        Set(ByVal value As Double)
            gnbPik.x = value
        End Set
    End Property
    <Browsable(True),
    DynamicPropertyFilter("IsGNB", "True"),
    DisplayName("7.Отступ справа"),
    Category("Для ГНБ"),
    Description("Отступить справа от конца профиля, м.")>
    Public Property DXgnb2() As Double
        Get
            ' The right offset shares gnbPik, stored in its y coordinate.
            Return gnbPik.y
        End Get
        Set(ByVal value As Double)
            gnbPik.y = value
        End Set
    End Property

    <Browsable(True),
    DynamicPropertyFilter("IsGNB", "True"),
    DisplayName("8. Длина штанги, м."),
   Category("Для ГНБ"),
    Description("Длина штанги, м.")>
    Public Property WorkR() As Double
        Get
            ' Rod length; GNB_CALC_FROM_PROTOCOL uses it as the length of every protocol step.
            Return _WorkR
        End Get
        Set(ByVal value As Double)
            _WorkR = value
        End Set
    End Property


    <Browsable(True),
    DynamicPropertyFilter("IsGNB", "True"),
    DisplayName("9.Обрезать штангу"),
    TypeConverter(GetType(DynamicPropertyList)),
    Category("Для ГНБ"),
    Description("Указывает, следует ли обрезать штангу в конце профиля")>
    Public Property gnbObrez() As String

    <Browsable(True),
     DynamicPropertyFilter("IsGNB", "True"),
    DisplayName("10.Протокол бур."),
    Category("Для ГНБ"),
    editor(GetType(myClassEditor), GetType(System.Drawing.Design.UITypeEditor)),
    Description("Загрузка данных протокола бурения скважины")>
    Public Property gnbDatas() As String
        Get
            Return "(...)"
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    <Browsable(False),
    DynamicPropertyFilter("IsGNB", "True"),
    DisplayName("Труб в сечении"),
    Category("Для ГНБ"),
    Description("Количество труб в сечении, м.")>
    Public Property gnbtCount() As Int32
        Get
            Return _gnbtCount
        End Get
        Set(ByVal value As Int32)
            ' Only counts from 1 to 254 are accepted; any other value is silently ignored and the
            ' previous count stays.
            If value > 0 And value < 255 Then _gnbtCount = value
        End Set
    End Property

    '--->#End GNB------------------------------------------------------

    ' ПОЛЯ ДЛЯ ИМПОРТА 

    <Browsable(False)>
    Public Property GNB_DPackTrb() As Int32

    <Browsable(False)>
    Public Property gnbTrbMater() As String
    <Browsable(False)>
    Public Property gnbOneTrbDia() As Int32
    <Browsable(False)>
    Public Property gnbFutMater() As String
    <Browsable(False)>
    Public Property gnbStenkaFutl() As String
    <Browsable(False)>
    Public Property gnbStenkaTrb() As String

    ' ОПЕРАЦИИ *************************************************
    <Browsable(False),
    DynamicPropertyFilter("IsGNB", "True"),
    DisplayName("Футляр, мм"),
    Category("Для ГНБ"),
    Description("Диаметр футляра, мм.")>
    Public Property GNB_DFut As Int32
        Get
            ' The backing field is converted with CInt on every read.
            Return CInt(_GNB_DFut)
        End Get
        Set(ByVal value As Int32)
            _GNB_DFut = value
        End Set
    End Property
    'Диаметр футляра

    <Browsable(True),
        DisplayName("05 Индекс"),
        Category(" Общие"),
        Description("Индекс сети для простановки пикетов")>
    Public Property INDEX_PIK As String
        Get
            ' "-1" marks the index as not yet set. It is then derived lazily from the third
            ' underscore-separated part of SolutionName, e.g. "A_B_007" gives "7". The result is
            ' cached in the field.
            If _INDEX_PIK = "-1" Then
                Try
                    Dim sp() As String = SolutionName.Split("_")
                    ' A SolutionName with fewer than three parts throws here; the exception is
                    ' swallowed and the index stays "-1".
                    Dim s2 As String = sp(2)

                    If IsNumeric(s2) Then
                        _INDEX_PIK = CInt(s2).ToString
                    End If

                Catch ex As Exception
                End Try
            End If
            Return _INDEX_PIK
        End Get
        Set(ByVal value As String)
            _INDEX_PIK = value
        End Set
    End Property

#Region "ARCHIVES"
    ' *******************************************************************
    ' 13.11.2014 Работа с Архивными данными 
    ' с сохранением последнего состояния
    ' *******************************************************************
    Public Function Arch_count() As Integer
        Try
            ' Arch_Get_List returns Nothing when the folder is missing. The Count call then
            ' throws, and the Catch reports that case as 0.
            Dim m1 = Arch_Get_List()
            Return m1.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function Arch_Get_List() As ObjectModel.ReadOnlyCollection(Of String)
        Dim myPathFolder2 = Arch_GetPath()
        ' Lists every file in today's archive folder, not only .xml files. It returns Nothing when
        ' the folder does not exist or cannot be read.
        If FileIO.FileSystem.DirectoryExists(myPathFolder2) Then
            Dim SLfile As ObjectModel.ReadOnlyCollection(Of String)
            Try
                SLfile = FileIO.FileSystem.GetFiles(myPathFolder2)
            Catch ex As Exception

                Return Nothing
            End Try
            Return SLfile

        Else

            Return Nothing
        End If
    End Function

    Public Function Arch_GetPath() As String
        Dim _dt As Date = Now
        Dim sM As String = Format(_dt.Month, "00")
        Dim sD As String = Format(_dt.Day, "00")
        Dim sY As String = Format(_dt.Year, "0000")

        ' The folder depends on the current date: work folder\ARCHIVES\yyyy\MM\dd\SolutionName. A
        ' new folder therefore starts each day, and Arch_count only sees that day's snapshots.
        Dim aa As String = sY & "\" & sM & "\" & sD & "\" & SolutionName
        Return _sys_GetAppPathWork(True) & "\ARCHIVES\" & aa
    End Function

    Public Function Arch_NewFileName() As String
        Dim _dt As Date = Now
        Dim sM As String = Format(_dt.Month, "00")
        Dim sD As String = Format(_dt.Day, "00")
        Dim sY As String = Format(_dt.Year, "0000")
        Dim sH As String = Format(_dt.Hour, "00")
        Dim sMm As String = Format(_dt.Minute, "00")
        Dim sS As String = Format(_dt.Second, "00")
        Dim sMs As String = Format(_dt.Millisecond, "000")
        ' The name is a timestamp down to milliseconds (yyyy_MM_dd_HH_mm_ss_fff.xml). The zero
        ' padding makes names sort in time order, and two saves within the same millisecond would
        ' get the same name.
        Dim aa As String = sY & "_" & sM & "_" & sD & "_" & sH & "_" & sMm & "_" & sS & "_" & sMs & ".xml"
        Return aa
    End Function

    Public Sub Arch_Save()
        Dim myPathFolder2 As String = Arch_GetPath()
        Dim myFileName As String = myPathFolder2 & "\" & Arch_NewFileName()

        '***************Make if Not exists
        If FileIO.FileSystem.DirectoryExists(myPathFolder2) = False Then

            ' If the folder cannot be created, the user is told and the DirectoryExists check
            ' below skips the save entirely.
            Try : PSM_CREATE_DIRECTORY(myPathFolder2)
            Catch ex As Exception
                psm_Msg_Box("Ошибка создания папки " & vbCrLf & myPathFolder2, MsgBoxStyle.OkOnly, "ПС Профиль")
            End Try
        End If
        '********************************************************
        '5- Обрезка файлов

        If FileIO.FileSystem.DirectoryExists(myPathFolder2) Then
            Dim myAr() As String = System.IO.Directory.GetFiles(myPathFolder2, "*.xml", IO.SearchOption.TopDirectoryOnly)
            Try
                ' At most one file is deleted per save, the first path GetFiles returns, once more
                ' than four .xml files exist. A folder that already holds five therefore still
                ' holds five after the new snapshot.
                If myAr.Length > 4 Then
                    IO.File.Delete(myAr(0))
                End If
            Catch ex As Exception
            End Try

            ' The shared last-save time and solution name are set before SaveXML, so they belong
            ' to this snapshot.
            PublicLastDateTime = Now.ToString
            PublicSolutionName = SolutionName
            SaveXML(myFileName, True)
        End If
    End Sub
#End Region

#Region "ТРУБЫ ГНБ"
    Public Sub GNB_SET_TRUBS_FROM_CONTROLPNTS()
        Dim TRUBZ = Trubs
        With TRUBZ
            .Clear()
            ' Rebuilds Trubs from scratch with one pipe per consecutive pair of control points: N
            ' points give N-1 pipes. With fewer than two points the loop does not run and Trubs is
            ' left empty.
            For i = 0 To ControlSPnt.Count - 2
                'Создаем фиктивную линию
                Dim p1 As New piket(ControlSPnt(i).x, 0, New descrH(ControlSPnt(i).y, "о.тр."), Nothing, Nothing, Nothing, "", False)
                ' Each profile segment runs from point i to point i+1, and the point's y is used
                ' as the pipe elevation.
                p1.Add(New piket(ControlSPnt(i + 1).x, 0, New descrH(ControlSPnt(i + 1).y, "о.тр."), Nothing, Nothing, Nothing, "", False))

                Dim R As New Communic
                R.AXE = p1
                ' The plan segment is first set to a copy of the route axis so ProfilToPlan can
                ' map the segment's profile distances onto plan points. It is then replaced by a
                ' straight line between those two mapped points.
                R.AXE.PlanSegment = AXE.Copy(False)

                Dim X1 = R.AXE.x
                Dim x2 = R.AXE.base.x

                Dim pk As piket = AXE.ProfilToPlan(R.AXE, X1)
                Dim pb As piket = AXE.ProfilToPlan(R.AXE, x2)
                R.AXE.PlanSegment = MakeLine(pk, pb)
                R.Dia_project = gnbGlobalDia
                R.MyTrassa = Me
                'Определяем нужен ли радиус. Если вставили Пикет нужно сделать новый сгиб
                ControlSPnt(i).R_GNB = -1
                ' Points that have two points after them get a bend radius from three consecutive
                ' points through Calc_R_by_2Chords. Points without two followers, and any result
                ' of -1, keep R_GNB = -1.
                If i < (ControlSPnt.Count - 2) Then
                    Dim pn1 As New piket(ControlSPnt(i).x, ControlSPnt(i).y, Nothing, Nothing, Nothing, Nothing, "", False)
                    Dim pn2 As New piket(ControlSPnt(i + 1).x, ControlSPnt(i + 1).y, Nothing, Nothing, Nothing, Nothing, "", False)
                    Dim pn3 As New piket(ControlSPnt(i + 2).x, ControlSPnt(i + 2).y, Nothing, Nothing, Nothing, Nothing, "", False)
                    Dim R1 As Double = Calc_R_by_2Chords(pn1, pn2, pn3)
                    If R1 <> -1 Then
                        ControlSPnt(i).R_GNB = R1
                    End If
                End If
                .Add(R)
            Next
        End With
    End Sub
    Public Sub GNB_SET_CONTROLPNTS_FROM_TRUBS(ByVal forMetro As Boolean)
        Dim TRUBZ = Trubs
        If forMetro Then
            ' The metro variant discards all pipes and leaves exactly one control point at (0,0);
            ' the loop runs once.
            ControlSPnt.Clear()
            Trubs.Clear()
            For i = 0 To 0
                ControlSPnt.Add(New piket(0, 0, Nothing, Nothing, Nothing, Nothing, "", False))
            Next
        Else

            ' Appends, without clearing ControlSPnt, each pipe's start distance and elevation,
            ' plus the end of the last pipe. N pipes give N+1 new points.
            Dim kk = TRUBZ.Count - 1
            Dim L1 = Get_Len_Full()
            For i = 0 To kk
                Dim rr As Communic = TRUBZ(i).Copy
                ControlSPnt.Add(New piket(rr.AXE.x, rr.AXE.H1.H, Nothing, Nothing, Nothing, Nothing, "", False))
                If i = kk Then
                    ControlSPnt.Add(New piket(rr.AXE.base.x, rr.AXE.base.H1.H, Nothing, Nothing, Nothing, Nothing, "", False))
                End If
            Next
        End If


    End Sub

    Public Sub MET_CALC(ByVal index As Int32)
        If Not Fmain_ Is Nothing Then
            Fmain_.L_Spec.Visible = True
            Fmain_.L_Spec.Text = "Подождите, расчет участков линии МЕТРО"
        End If
        ' An index of -1 with existing pipes resets to the single metro control point. Any other
        ' call rebuilds one straight span.
        If Trubs.Count > 0 And index = -1 Then
            GNB_SET_CONTROLPNTS_FROM_TRUBS(True)
            If Not Fmain_ Is Nothing Then
                Fmain_.L_Spec.Visible = False
            End If
        Else

            Dim ss As New arrPikets
            Dim pk1 As New piket(0, 0, Nothing, Nothing, Nothing, Nothing, "", False)
            ' The span ends at the full route length unless the first pipe has an end point; in
            ' that case that end point is reused.
            Dim pk2 As New piket(Get_Len_Full(), 0, Nothing, Nothing, Nothing, Nothing, "", False)
            If Not Trubs(0) Is Nothing Then
                If Not Trubs(0).AXE Is Nothing Then
                    If Not Trubs(0).AXE.base Is Nothing Then
                        pk2 = Trubs(0).AXE.base
                    End If
                End If
            End If
            ss.Add(pk1)
            ss.Add(pk2)
            ControlSPnt = ss

            ' Two control points produce exactly one pipe, which is then saved with the segment
            ' data.
            GNB_SET_TRUBS_FROM_CONTROLPNTS()
            SaveLocal_Data_Segments(True, True, False)
            If Not Fmain_ Is Nothing Then
                Fmain_.L_Spec.Visible = False
            End If
        End If

    End Sub
    Public Sub GNB_CALC_FROM_PROTOCOL()
        Dim ss As New arrPikets
        Dim nx As Double = gnbPik.x
        ' The start point uses the left offset gnbPik.x as its distance and TrassaPiket.x as its
        ' elevation, the same value GNB_PIK falls back to.
        Dim pnStart As New piket(nx, TrassaPiket.x, Nothing, Nothing, Nothing, Nothing, "", False)

        ss.Add(pnStart)
        Try
            Dim GNB1 As GNB_Data = gnb_Datas(0)
            For ii = 0 To GNB1.Data.Count - 1
                Dim Ukl As Double = GNB1.Data(ii)
                ' Each protocol slope advances one rod length. The vertical step is multiplied by
                ' the slope's sign: -1 for a negative slope, +1 otherwise.
                Dim ispl As Int32 = IIf(Ukl < 0, -1, 1)
                Dim wkl As piket = GetDxDyByProcentUklon(Ukl, WorkR)

                Dim ppre As piket = ss(ss.Count - 1)
                Dim pUr As piket = Get_PlanPnt_by_Len(ppre.x)
                If Not pUr Is Nothing Then
                    ' -9999 marks a reading with no ground value. Otherwise the ground level is
                    ' the previous point's elevation plus the reading divided by 100, e.g. 150.00
                    ' + 320/100 = 153.20, placed at the plan point of the previous distance.
                    If GNB1.DataZem(ii) <> -9999 Then
                        Dim PZem As Double = ppre.y + GNB1.DataZem(ii) / 100
                        'Создаем уровень земли
                        ObjAcCmdPanel.COMM_ADD_SPECIAL_ONE_TRG_BY_PNT(pUr, PZem)
                    End If
                End If

                Dim pnew As New piket(ppre.x + wkl.x, ppre.y + ispl * wkl.y, Nothing, Nothing, Nothing, Nothing, "", False)
                ss.Add(pnew)

            Next
            ' ControlSPnt is replaced only if the whole protocol loop succeeds. Any exception,
            ' such as a missing protocol entry, leaves the old control points in place.
            ControlSPnt = ss
        Catch ex As Exception

        End Try


        ' The order matters: old segment data is cleared, pipes are rebuilt from the control
        ' points, the point count is recorded, and then the main data and the segments are saved.
        Clear_Data_Segments()
        GNB_SET_TRUBS_FROM_CONTROLPNTS()
        GNB_CCount = ControlSPnt.Count
        SaveLocal_MainData()
        SaveLocal_Data_Segments(True, True, False)
    End Sub
#End Region

End Class

End Namespace
