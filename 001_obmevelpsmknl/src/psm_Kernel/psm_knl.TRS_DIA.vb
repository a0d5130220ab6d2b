' Builds the summary object a property grid shows for a set of network routes. The constructor
' stores an element count, a file extension, a visibility flag and an optional source path. The
' attributes choose which properties appear and under which category. Lengths and segment counts
' are not stored here: each getter reads the shared psm_Vars.PrTrasses and psm_Vars.SvTrasses
' collections when the grid reads it, so the figures reflect those globals at refresh time. The
' per-type rows put both collections side by side as "PrTrasses value / SvTrasses value".
Imports System.Drawing.Design
Imports obmevel.psm_knl.sys_prFilter
Imports obmevel.psm_knl.psm_Global

Imports System.ComponentModel

Namespace psm_Kernel
Public Class CustomCollection
    Inherits sys_filter_propertyBase
    Private _c As Integer
    Private _Sourse As String = ""
    Private _vis As Boolean

    Private _BinaryTypeFile As String
    ''' <summary>
    ''' c becomes Count. BinType is the extension SoureceFile appends when no source path is known.
    ''' visibleDialogDataSouurce feeds Vis, which decides whether SoureceFile is listed. A non-empty
    ''' Source is returned as the file name unchanged. Pikets.dialogInfo, for example, passes
    ''' (Count, "opsm", True, "").
    ''' </summary>
    Public Sub New(c As Integer, BinType As String, Optional visibleDialogDataSouurce As Boolean = False, Optional Source As String = "")
        _BinaryTypeFile = BinType
        _vis = visibleDialogDataSouurce
        _c = c

        _Sourse = Source

    End Sub
    ''' <summary>
    ''' A property grid sorts categories alphabetically, so the leading space in " Общие" places
    ''' this group ahead of "Суммы длин по типам сетей".
    ''' </summary>
    <Browsable(True),
     DisplayName("Количество"),
     Category(" Общие"),
     Description("Показывает количество элементов набора")>
    Public Property Count As Integer
        Get
            Return _c
        End Get
        Set(value As Integer)
            _c = value
        End Set
    End Property
    ''' <summary>
    ''' The property grid hides Vis itself; DynamicPropertyFilter("Vis", "True") on SoureceFile
    ''' reads it to decide whether the source-file row is listed.
    ''' </summary>
    <Browsable(False)>
    Public Property Vis As Boolean
        Get
            Return _vis
        End Get
        Set(value As Boolean)
            _vis = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns True, so every property filtered on IsTRS = "True" (the three length rows
    ''' and the segment count) stays visible.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property IsTRS As Boolean
        Get
            Try
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    <DisplayName("Загружено из"),
         Category(" Общие"),
         Description("Имя файла источника данных"),
         DynamicPropertyFilter("Vis", "True")>
    Public ReadOnly Property SoureceFile As String
        Get
            ' An explicit source path always wins; the two fallbacks below run only when the
            ' constructor received an empty Source.
            If (_Sourse <> "") Then
                Return _Sourse
            ElseIf ((psm_function_system.Str_FindSubStr(psm_Vars.psmSettings.ModeLoadTrg, "autocad", True, 0)) Or (psm_function_system.Str_FindSubStr(psm_Vars.psmSettings.ModeLoadTrg_red, "autocad", True, 0))) Then
                Return psm_Vars.__GetFullNameActiveDocument()
            Else
                ' Otherwise the last four characters of the active document name are assumed to be
                ' a dot plus a three-letter extension and are replaced: "C:\p\plan.dwg" with
                ' BinType "opsm" becomes "C:\p\plan.opsm". A name shorter than four characters
                ' makes the length negative and Mid fails.
                Dim lasTRS As String = psm_Vars.__GetFullNameActiveDocument()
                Return Mid(lasTRS, 1, lasTRS.Length - 4) & "." & _BinaryTypeFile
            End If
        End Get
    End Property
    ''' <summary>
    ''' Вычисляет количество участков трасс
    ''' </summary>
    ''' <param name="trss"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CALC_TRB(ByVal trss As Trasses) As Integer
        ' Adds Trubs.Count over every route. For two routes with 3 and 2 segments the result is 5.
        ' A Nothing collection gives 0, and an exception during the loop returns whatever had been
        ' summed before it.
        Dim liKRUB As Integer = 0
        If Not (trss Is Nothing) Then
            Try
                For Each TTTT As Trassa In trss
                    liKRUB = liKRUB + TTTT.Trubs.Count
                Next
            Catch
            End Try
        End If
        Return liKRUB
    End Function
    <DisplayName("1.Длина моих, м."),
     Description("Протяженность моих проектируемых сетей по плану-dwg, м."),
     Category(" Общие"),
     DynamicPropertyFilter("IsTRS", "True")>
    Public ReadOnly Property PrDwgLenTrs As String
        Get
            Try
                ' "##0.00" always shows at least one integer digit and two decimals: 1234.5 gives
                ' "1234.50" and 0 gives "0.00". Any failure in the global collection shows the
                ' text "Ошибка" instead of breaking the grid.
                Return Format(psm_Vars.PrTrasses.Get_LenAll(""), "##0.00")
            Catch ex As Exception
                Return "Ошибка"
            End Try

        End Get
    End Property
    <DisplayName("2.Длина других, м."),
         Description("Протяженность сетей других участников проекта, м."),
         Category(" Общие"),
     DynamicPropertyFilter("IsTRS", "True")>
    Public ReadOnly Property SrvenTrs As String
        Get
            Try
                Return Format(psm_Vars.SvTrasses.Get_LenAll(""), "##0.00")
            Catch ex As Exception
                Return "Ошибка"
            End Try

        End Get
    End Property
    <DisplayName("3.Длина всех сетей, м."),
         Description("Протяженность всех проектируемых сетей, м."),
         Category(" Общие"),
         DynamicPropertyFilter("IsTRS", "True")>
    Public ReadOnly Property AllLenTrs As String
        Get
            Try
                ' Each total is first rounded to two decimals as text, then parsed back and added,
                ' and the sum is printed without a fixed format. For example, 12.345 and 3.1
                ' become "12.35" and "3.10", and the result is "15.45". Format and CDbl both use
                ' the current culture, so the separator survives the round trip.
                Return (CDbl((Format(psm_Vars.PrTrasses.Get_LenAll(""), "#.00"))) + CDbl(Format(psm_Vars.SvTrasses.Get_LenAll(""), "#.00"))).ToString

            Catch
                Return "Ошибка"
            End Try
        End Get
    End Property
    Private LEN_001 As Double
    Private LEN_002 As Double
    Private TRB_001 As Integer
    Private TRB_002 As Integer
    <DisplayName("4.Участков:"),
        Description("Количество участков: текущего плана/всего по проекту"),
        Category(" Общие"),
        DynamicPropertyFilter("IsTRS", "True")>
    Public ReadOnly Property CountTrb As String
        Get
            ' The result is the PrTrasses count, then the SvTrasses count, for example "5 / 12". A
            ' missing collection counts as 0 instead of raising an error.
            Return CALC_TRB(psm_Vars.PrTrasses).ToString & " / " & CALC_TRB(psm_Vars.SvTrasses).ToString
        End Get
    End Property

    <DisplayName("Сеть электроснабжения от 110 кВ, м."),
        Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_ELE As String
        Get
            ' Unlike the rows above, these type rows have no Try, so an exception from Get_LenAll
            ' or a Nothing collection reaches the grid. The type text must match the name
            ' Get_LenAll filters on exactly, in both calls.
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Сеть электроснабжения от 110 кВ"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Сеть электроснабжения от 110 кВ"), "##0.00")
        End Get
    End Property
    <DisplayName("Газопровод, м."),
         Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_GAZ As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Газопровод"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Газопровод"), "##0.00")
        End Get
    End Property
    <DisplayName("Бытовая канализация, м."),
         Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_KSM As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Бытовая канализация"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Бытовая канализация"), "##0.00")
        End Get
    End Property
    <DisplayName("Телефонная канализация, м."),
         Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_TEL As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Телефонная канализация"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Телефонная канализация"), "##0.00")
        End Get
    End Property
    <DisplayName("Теплосеть, м."),
     Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_TPS As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Теплосеть"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Теплосеть"), "##0.00")
        End Get
    End Property
    <DisplayName("Водопровод, м."),
 Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_VDP As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Водопровод"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Водопровод"), "##0.00")
        End Get
    End Property
    <DisplayName("Дождевая канализация, м."),
Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_VDS As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Дождевая канализация"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Дождевая канализация"), "##0.00")
        End Get
    End Property
    <DisplayName("Дренаж, м."),
Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_VDS_D As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Дренаж"), "##0.00") &
            "/" &
            Format(psm_Vars.SvTrasses.Get_LenAll("Дренаж"), "##0.00")
        End Get
    End Property
    <DisplayName("Напорная канализация, м."),
Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_KNP As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Напорная канализация"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Напорная канализация"), "##0.00")
        End Get
    End Property
    <DisplayName("Проект ГНБ (кабель), м."),
Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_GNB_KAB As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Проект ГНБ (кабель)"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Проект ГНБ (кабель)"), "##0.00")
        End Get
    End Property
    <DisplayName("Проект ГНБ (НК), м."),
Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_GNB_NK As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Проект ГНБ (НК)"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Проект ГНБ (НК)"), "##0.00")
        End Get
    End Property
    <DisplayName("Проект ГНБ (В1), м."),
Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_GNB_V1 As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Проект ГНБ (В1)"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Проект ГНБ (В1)"), "##0.00")
        End Get
    End Property
    <DisplayName("Проект ГНБ (газопровод), м."),
Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_GNB_GAZ As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Проект ГНБ (газопровод)"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Проект ГНБ (газопровод)"), "##0.00")
        End Get
    End Property
    <DisplayName("Кабельная канализация, м."),
Category("Суммы длин по типам сетей")>
    Public ReadOnly Property LENS_TC_KKN As String
        Get
            Return Format(psm_Vars.PrTrasses.Get_LenAll("Кабельная канализация"), "##0.00") &
            " / " &
            Format(psm_Vars.SvTrasses.Get_LenAll("Кабельная канализация"), "##0.00")
        End Get
    End Property
End Class

End Namespace
