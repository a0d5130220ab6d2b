' Adds geometry, slope and label-text helpers to the Communic partial class for one segment that
' runs between the axis point AXE and AXE.base. Dist gives the horizontal span that both slope
' functions divide by, and it can leave out half of each visible well's diameter. Tech_Len instead
' combines the horizontal and vertical differences. Specification strings take the start section
' first, then the route's default section, then the project diameter. Abbreviations pass through
' World_Lang, whose language SelectLang reads from the global code-page setting, so the output
' follows the current settings at call time.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports obmevel.psm_knl.psm_Global

Namespace psm_Kernel
Partial Public Class Communic
    Inherits sys_filter_propertyBase



    ''' <summary>
    ''' Compares the Fniz values of the end and start sections. Both getters create an empty section
    ''' when none is set, so neither side is Nothing, and any exception still yields False.
    ''' </summary>
    Public Function EqualSecStAndSecEn() As Boolean
        Try

            EqualSecStAndSecEn = False
            If prSecEn.Fniz = prSecSt.Fniz Then
                EqualSecStAndSecEn = True
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns the height of the base point minus the height of AXE, divided by the horizontal
    ''' span. For example, (10.5 - 10.0) / 50 = 0.01, so a positive value means the base end is
    ''' higher. A span of 1e-10 or less returns 0 rather than dividing by almost nothing.
    ''' </summary>
    Public Function func_Uklon() As Double
        If Dist() > 0.0000000001 Then
            Return (AXE.base.H1.H - AXE.H1.H) / Dist()
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Works like func_Uklon, but DHRight is added to the base-end height and DHLeft to the AXE-end
    ''' height before dividing. When kanalAXE is set, its two points are used in place of AXE; the
    ''' span still comes from Dist on AXE.
    ''' </summary>
    Public Function Uklon_Kanal() As Double
        Dim Dl As Double = Me.GetProjectRadius()
        If Dist() > 0.0000000001 Then

            If Me.kanalAXE Is Nothing Then

                Return (AXE.base.H1.H + DHRight - (AXE.H1.H + DHLeft)) / Dist()
            Else
                Return (Me.kanalAXE.base.H1.H + DHRight - (Me.kanalAXE.H1.H + DHLeft)) / Dist()
            End If


        Else
            Return 0
        End If

    End Function

    '==========dec 2012 - Получение расстояния между конторные точками по оси
    Public Function Dist(Optional WithCol As Boolean = False) As Double
        Dist = 0
        If WithCol = True Then
            If IsColVis(False) = True Then
                Dist = Me.dtColLeft.cDia / 2000 'половина трубы колодца
            End If
            If IsColVis(True) = True Then
                Dist = Dist + Me.GetRightCol.cDia / 2000 'половина трубы колодца
            End If
        End If


        Return Math.Abs(AXE.base.x - AXE.x) - Dist
    End Function


    ''' <summary>
    ''' Gives the straight-line length of the segment from its horizontal and vertical differences.
    ''' The sign of DX has no effect because it is squared. For example, DX 3 and DY 4 give 5. An
    ''' exception returns 0.
    ''' </summary>
    Public Function Tech_Len() As Double
        Try

            Dim DX As Double = AXE.base.x - AXE.x
            Dim DY As Double = Math.Abs(AXE.base.H1.H - AXE.H1.H)
            Return Math.Sqrt(DX * DX + DY * DY)
        Catch ex As Exception
            Return 0.0
        End Try

    End Function

    Public Function Tech_Len_byDX_DY(ByVal DX As Double, ByVal DY As Double) As Double
        Try

            Return Math.Sqrt(DX * DX + DY * DY)
        Catch ex As Exception
            Return 0.0
        End Try

    End Function



    '###############################################################
    '#             Строка спецификации объекта
    '###############################################################

    Public Function ProjectSpecif() As String
        ' Starts from the project diameter as a fallback. The backing field _prSecSt is tested
        ' rather than prSecSt, because reading the property would create an empty section and
        ' always win.
        Dim Str As String = "d=" & GetProjectDia(False).ToString
        If Me._prSecSt IsNot Nothing Then
            Str = prSecSt.Get_Sec_Specif("d=")
        ElseIf MyTrassa.prdefSec IsNot Nothing Then
            Str = MyTrassa.prdefSec.Get_Sec_Specif("d=")
        End If
        If Me.isProjectKanal = True Then
            ' For a canal, the opening size is appended. For example, GB.w 600 and GB.h 400 add "
            ' 600x400(h)".
            Str = Str & " " & GB.w & "x" & GB.h & "(h)"
        End If
        ProjectSpecif = Str
    End Function

    ''' <summary>
    ''' Uses the same fallback order as ProjectSpecif, but with a caller-chosen diameter prefix and
    ''' without the canal suffix.
    ''' </summary>
    Public Function ProjectSpecif_1(ByVal diaSimbol As String) As String
        Dim Str As String = diaSimbol & GetProjectDia(False).ToString
        If Me._prSecSt IsNot Nothing Then
            Str = prSecSt.Get_Sec_Specif(diaSimbol)
        ElseIf MyTrassa.prdefSec IsNot Nothing Then
            Str = MyTrassa.prdefSec.Get_Sec_Specif(diaSimbol)
        End If
        ProjectSpecif_1 = Str
    End Function
    <Browsable(False)>
    Public Property prSecEn As psm_uni_Sec.psm_Universal_Sec
        Get
            If _prSecEn Is Nothing Then
                ' Creates the section on first read through the setter, so from then on the getter
                ' never returns Nothing.
                prSecEn = New psm_uni_Sec.psm_Universal_Sec
            End If
            Return _prSecEn
        End Get
        Set(ByVal value As psm_uni_Sec.psm_Universal_Sec)
            _prSecEn = value
        End Set
    End Property
    <Browsable(False)>
    Public Property prSecSt As psm_uni_Sec.psm_Universal_Sec
        Get
            If _prSecSt Is Nothing Then
                prSecSt = New psm_uni_Sec.psm_Universal_Sec
            End If
            Return _prSecSt
        End Get
        Set(value As psm_uni_Sec.psm_Universal_Sec)
            _prSecSt = value

        End Set
    End Property


    '###############################################################
    '#                    Новая функциональность
    '###############################################################

    ''' <summary>
    ''' Флаг Угол в плане
    ''' </summary>
    <Browsable(False)>
    Public Property IS_ANGEL As Boolean
        Get
            Return _IS_ANG
        End Get
        Set(ByVal value As Boolean)
            _IS_ANG = value
        End Set
    End Property

    ''' <summary>
    ''' Флаг Примыкание под 90 град
    ''' </summary>
    <Browsable(False)>
    Public Property IS_ANGEL_90_PLAN As Boolean

    ''' <summary>
    ''' Holds the plan angle as text with an optional degree sign; UG_POV_F and UG_POV_F_PIKET parse
    ''' it with CDbl.
    ''' </summary>
    <Browsable(False)>
    Public Property UG_POV As String
        Get
            Return _UG_POV
        End Get
        Set(ByVal value As String)
            _UG_POV = value
        End Set
    End Property
    Public Function UG_POV_F() As String
        Dim sVal As String
        ' When the angle mode is "Внутренний", the stored angle is turned into its supplement, so
        ' "30°" becomes "150°". In any other mode the stored text is returned as it is.
        If psm_Vars.psmSettings.ModeAngPlan = "Внутренний" Then
            sVal = _UG_POV.Replace("°", "")
            Return (180 - CDbl(sVal)).ToString + "°"
        End If
        Return _UG_POV
    End Function
    ''' <summary>
    ''' Always returns the supplement, whatever the angle-mode setting is. Text that CDbl cannot
    ''' parse throws.
    ''' </summary>
    Public Function UG_POV_F_PIKET() As String
        Dim sVal As String
        sVal = _UG_POV.Replace("°", "")
        Return (180 - CDbl(sVal)).ToString + "°"

    End Function


    <Browsable(False)>
    Public Property UG_POV_NUM As Integer
        Get

            ' When point names are drawn, the number is taken from AXE.NameHar2. The first
            ' space-separated token loses its "УПГ" part and is parsed, so "УПГ12 x" gives 12. If
            ' there is no "УПГ" or parsing fails, the stored _UG_POV_NUM is returned.
            If psm_Vars.psmSettings IsNot Nothing = True Then
                If psm_Vars.psmSettings.Oforml_Draw_PointsName = "Да" Then

                    Dim NameHar As String = Me.AXE.NameHar2
                    If NameHar.IndexOf("УПГ") <> -1 Then
                        Dim Num As String = NameHar

                        Try
                            Num = Num.Split(" "c)(0)
                        Catch ex As Exception

                        End Try
                        Try
                            Return CInt(Num.Replace("УПГ", "").Trim)

                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
            Return _UG_POV_NUM
        End Get
        Set(ByVal value As Integer)
            _UG_POV_NUM = value
        End Set
    End Property

#Region "НОВЫЕ РЕЗУЛЬТАТЫ ДЛЯ КАНАЛОВ И ЛОТКОВ"

    <Browsable(False)>
    Public Property UK_KANAL As Double
        Get
            Return _UK_KANAL
        End Get
        Set(ByVal value As Double)
            _UK_KANAL = value
        End Set
    End Property

    <Browsable(False)>
    Public Property KANAL_otm_LEFT As Otmetka
        Get
            Return _KANAL_OTM_LEFT
        End Get
        Set(ByVal value As Otmetka)
            _KANAL_OTM_LEFT = value
        End Set
    End Property

    <Browsable(False)>
    Public Property KANAL_otm_RIGHT As Otmetka
        Get

            Return _KANAL_OTM_RIGHT
        End Get
        Set(ByVal value As Otmetka)
            _KANAL_OTM_RIGHT = value
        End Set
    End Property
#End Region
#Region "НОВЫЕ РЕЗУЛЬТАТЫ ДЛЯ ОТВОД УПОР"
    <Browsable(False)>
    Public Property PROJECT_PIKET_LEFT As String
        Get
            Return _PP_LEFT
        End Get
        Set(ByVal value As String)
            _PP_LEFT = value
        End Set
    End Property


    <Browsable(False)>
    Public Property PROJECT_PIKET_RIGHT As String
        Get
            Return _PP_RIGHT
        End Get
        Set(ByVal value As String)
            _PP_RIGHT = value
        End Set
    End Property
#End Region

    Public Function GET_DF() As String
        ' A project segment shows the future diameter text with ":" replaced by "x", so "100:2"
        ' becomes "d=100x2". Other segments build the text from FDia with a comma separator.
        If Me.IsProject = True Then Return "d=" & prFut.DF.Replace(":", "x")
        Return psm_function_system.Auto_default_SpecifDiametrs(FDia, ",")
    End Function

    ''' <summary>
    ''' Maps Russian label abbreviations to the target set chosen by L. An empty L, or a code with
    ''' no entry, returns the input unchanged; for example, "ЛВ" and "СО2" have no "LITVA" entry.
    ''' "ENG" maps only "Пр.".
    ''' </summary>
    Public Function World_Lang(ByVal Rus As String, Optional ByVal L As String = "")
        If L = "" Then Return Rus
        If L = "LITVA" Then
            If Rus = "Д." Then Return "Dr."
            If Rus = "Пр." Then Return "Pr."
            If Rus = "В1" Then Return "V"
            If Rus = "К1Н" Then Return "NS"
            If Rus = "К1" Then Return "NB"
            If Rus = "К2" Then Return "NL"
            If Rus = "ПК" Then Return "p"
            If Rus = "КЛ" Then Return "KL"
            If Rus = "ТС" Then Return "ST"
            If Rus = "СС" Then Return "RT"
            If Rus = "Каб.канализ." Then Return "KK"
            If Rus = "Г" Then Return "DT"
            If Rus = "Азот" Then Return "N"
            If Rus = "ГНБ" Then Return "HG"
            If Rus = "ГНБ(газ)" Then Return "HG(DT)"
            If Rus = "ГНБ(НК)" Then Return "HG(F)"
            If Rus = "ГНБ(В1)" Then Return "HG(V)"
            If Rus = "Нефтепр." Then Return "A"
            If Rus = "лот." Then Return "lat."
            If Rus = "о.тр." Then Return "v.as."
            If Rus = "н.тр." Then Return "v.a."
            If Rus = "в.тр." Then Return "v.v."
            If Rus = "н.скв." Then Return "g.a."
            If Rus = "в.скв." Then Return "g.v."
            If Rus = "Дем." Then Return "Dm"
            If Rus = "БД." Then Return "Nv"
            If Rus = "Стр." Then Return "St"
        End If
        If L = "ENG" Then
            If Rus = "Пр." Then Return "Pr"
        End If
        Return Rus
    End Function

    ''' <summary>
    ''' Puts the pipe count in front only when it is not 1, then the symbol and the diameter. For
    ''' example, 2 pipes of diameter 100 give "2∅100", and asDU with one pipe gives "ДУ100" after
    ''' upper-casing. A non-empty Presentation_Dia replaces both the symbol and the number.
    ''' </summary>
    Public Function ShowDiam(Optional ByVal asDU As Boolean = False) As String
        Dim TrbCount As Integer = GetTrbCount()
        Dim Str As String = ""
        If Me.IsProject = True Then
            Str = GetProjectDia(asDU).ToString
        Else
            Str = Me.Dia_peres.ToString
        End If
        Dim StrCount As String = IIf(TrbCount = 1, "", TrbCount.ToString)

        Dim StrSimbol = IIf(asDU = True, "Ду", "∅")
        Dim ResStr As String = ""
        If Me.Presentation_Dia <> "" Then
            ResStr = StrCount & Me.Presentation_Dia
        Else
            ResStr = StrCount & StrSimbol & Str.ToString
        End If
        Return ResStr.ToUpper.Trim
    End Function

    ''' <summary>
    ''' Overwrites Me.Name with the translated code when the route type matches one of the listed
    ''' types, and returns Name. An unmatched type leaves Name as it was.
    ''' </summary>
    Public Function CommProjNameTranslate() As String
        Dim L = Me.SelectLang
        If Me.MyTrassa.TypeComm = "Дождевая канализация" Then Me.Name = World_Lang("К2", L)
        If Me.MyTrassa.TypeComm = "Дренаж" Then Me.Name = World_Lang("Д.", L)
        If Me.MyTrassa.TypeComm = "Бытовая канализация" Then Me.Name = World_Lang("К1", L)
        If Me.MyTrassa.TypeComm = "Лотковый водосбор" Then Me.Name = World_Lang("ЛВ", L)
        If Me.MyTrassa.TypeComm = "Водопровод" Then Me.Name = World_Lang("В1", L)
        If Me.MyTrassa.TypeComm = "Газопровод" Then Me.Name = World_Lang("Г", L)
        If Me.MyTrassa.TypeComm = "Напорная канализация" Then Me.Name = World_Lang("К1Н", L)
        If Me.MyTrassa.TypeComm = "Сеть СО2" Then Me.Name = World_Lang("СО2", L)
        If Me.MyTrassa.TypeComm = "Азотопровод" Then Me.Name = World_Lang("Азот", L)
        If Me.MyTrassa.TypeComm = "Проект ГНБ (кабель)" Then Me.Name = World_Lang("ГНБ", L)
        If Me.MyTrassa.TypeComm = "Проект ГНБ (газопровод)" Then Me.Name = World_Lang("ГНБ(газ)", L)
        If Me.MyTrassa.TypeComm = "Проект ГНБ (НК)" Then Me.Name = World_Lang("ГНБ(НК)", L)
        If Me.MyTrassa.TypeComm = "Проект ГНБ (В1)" Then Me.Name = World_Lang("ГНБ(В1)", L)
        If Me.MyTrassa.TypeComm = "Нефтепровод" Then Me.Name = World_Lang("Нефтепр.", L)
        If Me.MyTrassa.TypeComm = "Теплосеть" Then Me.Name = World_Lang("ТС", L)
        Return Me.Name
    End Function

    ''' <summary>
    ''' Picks a code from the route type like CommProjNameTranslate, but returns it without touching
    ''' Name. An unmatched type returns an empty string.
    ''' </summary>
    Public Function Select_Name_For_Proj_Peres() As String
        Dim L = Me.SelectLang
        If Me.MyTrassa.TypeComm = "Дождевая канализация" Then Return World_Lang("К2", L)
        If Me.MyTrassa.TypeComm = "Дренаж" Then Return World_Lang("Д.", L)
        If Me.MyTrassa.TypeComm = "Бытовая канализация" Then Return World_Lang("К1", L)
        If Me.MyTrassa.TypeComm = "Лотковый водосбор" Then Return World_Lang("ЛВ", L)
        If Me.MyTrassa.TypeComm = "Водопровод" Then Return World_Lang("В1", L)
        If Me.MyTrassa.TypeComm = "Газопровод" Then Return World_Lang("Г", L)
        If Me.MyTrassa.TypeComm = "Напорная канализация" Then Return World_Lang("КН", L)
        If Me.MyTrassa.TypeComm = "Сеть СО2" Then Return World_Lang("СО2", L)
        If Me.MyTrassa.TypeComm = "Азотопровод" Then Return World_Lang("Азот", L)
        If Me.MyTrassa.TypeComm = "Проект ГНБ (кабель)" Then Return World_Lang("ГНБ", L)
        If Me.MyTrassa.TypeComm = "Проект ГНБ (НК)" Then Return World_Lang("ГНБ(НК)", L)
        If Me.MyTrassa.TypeComm = "Проект ГНБ (В1)" Then Return World_Lang("ГНБ(В1)", L)
        If Me.MyTrassa.TypeComm = "Проект ГНБ (газопровод)" Then Return World_Lang("ГНБ(газ)", L)
        If Me.MyTrassa.TypeComm = "Нефтепровод" Then Return World_Lang("Нефтепр.", L)
        Return ""
    End Function
    ''' <summary>
    ''' Returns "LITVA" when the CodePage setting contains "1257". It returns an empty string
    ''' otherwise, or when the settings are missing, which makes World_Lang pass labels through
    ''' unchanged.
    ''' </summary>
    Public Function SelectLang() As String
        If psm_Vars.psmSettings IsNot Nothing Then
            If psm_Vars.psmSettings.CodePage.ToUpper.IndexOf("1257") <> -1 Then
                Return "LITVA"
            End If


        End If
        Return ""
    End Function
    ''' <summary>
    ''' Turns four of the status values into translated abbreviations; any other status yields an
    ''' empty string.
    ''' </summary>
    Public Function StatusPresent() As String

        Dim L = Me.SelectLang
        If Me.CStatus = psm_constants.CStatus.Проектируемая Then
            Return World_Lang("Пр.", L)
        ElseIf Me.CStatus = psm_constants.CStatus.Демонтируемая Then
            Return World_Lang("Дем.", L)
        ElseIf Me.CStatus = psm_constants.CStatus.Бездействующая Then
            Return World_Lang("БД.", L)
        ElseIf Me.CStatus = psm_constants.CStatus.Строящаяся Then
            Return World_Lang("Стр.", L)
        End If
        Return ""
    End Function

End Class
End Namespace
