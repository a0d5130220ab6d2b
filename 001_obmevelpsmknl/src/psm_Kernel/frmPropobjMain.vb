' Two property-grid adapters sit over a Communic object and convert between what the user types
' and what the object stores. Kanal_Geometric shows the channel's floor elevations, slope and
' depths as strings. Each is worked out from DHLeft/DHRight, which are offsets from an active axis
' that is either the pipe axis or a channel axis captured when the channel is frozen. Every
' elevation formula also subtracts the project radius and Fniz()/1000 from the section object.
' SetInitDataCommunic collects the starting parameters of a network: material and diameter are
' written straight through to Communic, and the connection settings for each end are kept in its
' own fields.
Option Strict Off
Option Explicit On
Imports System.ComponentModel
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.sys_prFilter
Imports obmevel.psm_knl.psm_uni_Sec
Imports System.Windows.Forms
Namespace psm_Kernel
''' <summary>
''' Expandable grid node for one Communic's channel. All getters recompute from EditObj on each
''' read, and setters write only EditObj fields, so the node holds no geometry of its own.
''' </summary>
<Serializable(), TypeConverter(GetType(ExpandableObjectConverter))> Public Class Kanal_Geometric
    Inherits sys_filter_propertyBase
    Private EditObj As Communic
    Private _Ukilon As String
    Private _Otm_Pol_Left As String
    Sub New(ByVal Obj As Communic)
        EditObj = Obj
    End Sub

    <DisplayName("Закрепить")> _
    <Description("Способ закрепления канала: " & ChrW(13) & ChrW(10) & _
               "1) не закреплять" & ChrW(13) & ChrW(10) & _
               "2) полностью запретить менять данные канала " & ChrW(13) & ChrW(10) & _
               "3) запретить менять данные канала при изменении данных сети")> _
    <TypeConverter(GetType(sys_prFilter.DynamicPropertyList))> _
    Public Property eFreeze() As String
        Get
            If EditObj.K_FREEZE_ = 1 Then Return "Канал не зависит от трубы"
            If EditObj.K_FREEZE_ = 2 Then Return "Заморозить канал"
            Return "Привязать канал к трубе"
        End Get
        Set(ByVal value As String)
            If value = "Канал не зависит от трубы" Then EditObj.K_FREEZE_ = 1
            If value = "Заморозить канал" Then EditObj.K_FREEZE_ = 2
            If value = "Привязать канал к трубе" Then EditObj.K_FREEZE_ = 0
            ' With Option Strict Off the integer is tested as a Boolean, so modes 1 and 2 both
            ' re-capture kanalAXE. It becomes a two-point copy of the current pipe axis ends (x
            ' and H1.H at start and Base). Setting mode 0 leaves the old kanalAXE in place, but
            ' GetActualAXE then ignores it.
            If EditObj.K_FREEZE_ Then
                EditObj.kanalAXE = New piket(EditObj.AXE.x, 0, New descrH(EditObj.AXE.H1.H, "не определен"))
                EditObj.kanalAXE.Add(New piket(EditObj.AXE.Base.x, 0, New descrH(EditObj.AXE.Base.H1.H, "не определен")))
            End If
        End Set
    End Property
    ''' <summary>
    ''' This is the member named in the DynamicPropertyFilter attributes on the slope, floor and
    ''' depth properties below, compared against "False".
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property IsFreezeFull() As Boolean
        Get
            Return eFreeze = "Заморозить канал"
        End Get
    End Property
    ''' <summary>
    ''' Bound mode follows the live pipe axis, so channel elevations move with the pipe. Modes 1 and
    ''' 2 use the snapshot taken in eFreeze.
    ''' </summary>
    Public Function GetActualAXE() As piket
        If eFreeze = "Привязать канал к трубе" Then
            Return EditObj.AXE
        End If
        Return EditObj.kanalAXE
    End Function
    <DisplayName("Уклон канала"), Description("Уклон канала")>
    <DynamicPropertyFilter("IsFreezeFull", "False")>
    Public Property Uklon() As String
        Get
            Return StdVal_ToString(EditObj.Uklon_Kanal, F_UKL)
        End Get
        Set(ByVal value As String)
            ' The setter never writes Uklon_Kanal. It keeps one end's floor elevation and
            ' recomputes the other end's offset. Example for the left end with axis H 100, magR
            ' 0.5, Fniz 0.2, DHLeft 0: z1 is 99.3. A slope of 0.01 over Dist 50 gives z2 = 99.8.
            ' With right axis H 100.4, DHRight becomes 99.8 − 100.4 + 0.5 + 0.2 = 0.1.
            Dim dbl As Double
            StdVal_SetHval(value, dbl)
            Dim magR As Double = EditObj.GetProjectRadius()
            Dim Fniz As Double = 0
            Dim s As psm_uni_Sec.psm_Universal_Sec = EditObj.GetSecObj()
            If s IsNot Nothing Then Fniz = s.Fniz() / 1000
            ' FixatorSize chooses which end is held. For "слева" the left end is held and DHRight
            ' is recalculated; any other value holds the right end and recalculates DHLeft.
            If FixatorSize = "слева" Then
                Dim z1 As Double = GetActualAXE.H1.H - magR - Fniz + EditObj.DHLeft
                Dim z2 As Double = z1 + dbl * EditObj.Dist
                EditObj.DHRight = z2 - GetActualAXE.Base.H1.H + magR + Fniz
            Else
                Dim z2 As Double = GetActualAXE.Base.H1.H - magR - Fniz + EditObj.DHRight
                Dim z1 As Double = z2 - dbl * EditObj.Dist
                EditObj.DHLeft = z1 - GetActualAXE.H1.H + magR + Fniz
            End If
            ' Reassigning SelectedObjects makes the grid read the floor and depth values again,
            ' since they depend on the offsets just changed.
            If psm_acad_Global.Fmain_ IsNot Nothing Then
                psm_acad_Global.Fmain_.PropObj.SelectedObjects = psm_acad_Global.Fmain_.EditorObjs
            End If
        End Set
    End Property
    <DisplayName("Слева отметка пола"), Description("Отметка пола канала слева, м.")>
    <DynamicPropertyFilter("IsFreezeFull", "False")>
    Public Property POL_LEFT() As String
        Get
            ' Floor elevation = axis start elevation − Fniz − project radius + DHLeft. POL_RIGHT
            ' uses the same formula at the Base end.
            Dim magR As Double = EditObj.GetProjectRadius()
            Dim secObj As psm_Universal_Sec = EditObj.GetSecObj()
            Dim Fniz As Double = 0
            If secObj IsNot Nothing Then Fniz = secObj.Fniz() / 1000
            Dim z As Double = GetActualAXE.H1.H - Fniz - magR + EditObj.DHLeft
            Return StdVal_ToString(z, psm_Vars.F_PIK_PR)
        End Get
        Set(ByVal value As String)
            ' Input is ignored while EditObj.K_FREEZE_FULL is set, regardless of whether the grid
            ' shows the row.
            If EditObj.K_FREEZE_FULL Then Return
            Dim magR As Double = EditObj.GetProjectRadius()
            Dim dbl As Double
            StdVal_SetHval(value, dbl)
            Dim secObj As psm_Universal_Sec = EditObj.GetSecObj()
            Dim Fniz As Double = 0
            If secObj IsNot Nothing Then Fniz = secObj.Fniz() / 1000
            ' This inverts the getter formula, so the value round-trips. Entering 99.5 with H 100,
            ' magR 0.5 and Fniz 0.2 stores DHLeft 0.2, and the getter then returns 100 − 0.2 − 0.5
            ' + 0.2 = 99.5.
            EditObj.DHLeft = dbl - GetActualAXE.H1.H + Fniz + magR
        End Set
    End Property
    <DisplayName("Справа отметка пола"), Description("Отметка пола канала справа, м.")>
    <DynamicPropertyFilter("IsFreezeFull", "False")>
    Public Property POL_RIGHT() As String
        Get
            ' Mirrors POL_LEFT using AXE.Base and DHRight for the right end.
            Dim magR As Double = EditObj.GetProjectRadius()
            Dim secObj As psm_Universal_Sec = EditObj.GetSecObj()
            Dim Fniz As Double = 0
            If secObj IsNot Nothing Then Fniz = secObj.Fniz() / 1000
            Dim z As Double = GetActualAXE.Base.H1.H - Fniz - magR + EditObj.DHRight
            Return StdVal_ToString(z, psm_Vars.F_PIK_PR)
        End Get
        Set(ByVal value As String)
            If EditObj.K_FREEZE_FULL Then Return
            Dim magR As Double = EditObj.GetProjectRadius()
            Dim dbl As Double
            StdVal_SetHval(value, dbl)
            Dim secObj As psm_Universal_Sec = EditObj.GetSecObj()
            Dim Fniz As Double = 0
            If secObj IsNot Nothing Then Fniz = secObj.Fniz() / 1000
            EditObj.DHRight = dbl - GetActualAXE.Base.H1.H + Fniz + magR
        End Set
    End Property
    <DisplayName("Слева заложение"), Description("Глубина заложения канала слева, м.")>
    <DynamicPropertyFilter("IsFreezeFull", "False")>
    Public Property ZAL_LEFT() As String
        Get
            ' Depth is the ground elevation at the start of BLK_RED_ZEM minus the result of
            ' psm_GetVerhSeti for the left end (False). It is formatted to two decimals.
            Dim fullH As Double = EditObj.BLK_RED_ZEM.H1.H
            Dim Depth As Double = psm_User.functions.psm_GetVerhSeti(EditObj, False)
            Return StdVal_ToString(fullH - Depth, "#0.00")
        End Get
        Set(ByVal value As String)
            If EditObj.K_FREEZE_FULL Then Return
            Dim fullH As Double = EditObj.BLK_RED_ZEM.H1.H
            Dim Depth As Double = psm_User.functions.psm_GetVerhSeti(EditObj, False)
            Dim original_H1 As Double = fullH - Depth
            ' Unlike the other setters, this one parses with CDbl, so a non-numeric string throws
            ' here. The depth change is subtracted from DHLeft: asking for 0.3 m more depth lowers
            ' DHLeft by 0.3.
            Dim ddd As Double = CDbl(value) - original_H1
            EditObj.DHLeft -= ddd
        End Set
    End Property
    <DisplayName("Справа заложение"), Description("Глубина заложения канала справа, м.")>
    <DynamicPropertyFilter("IsFreezeFull", "False")>
    Public Property ZAL_RIGHT() As String
        Get
            ' Right-end counterpart of ZAL_LEFT. It uses the Base of BLK_RED_ZEM and passes True
            ' to psm_GetVerhSeti.
            Dim fullH As Double = EditObj.BLK_RED_ZEM.Base.H1.H
            Dim Depth As Double = psm_User.functions.psm_GetVerhSeti(EditObj, True)
            Return StdVal_ToString(fullH - Depth, "#0.00")
        End Get
        Set(ByVal value As String)
            If EditObj.K_FREEZE_FULL Then Return
            Dim fullH As Double = EditObj.BLK_RED_ZEM.Base.H1.H
            Dim Depth As Double = psm_User.functions.psm_GetVerhSeti(EditObj, True)
            Dim original_H1 As Double = fullH - Depth
            Dim ddd As Double = CDbl(value) - original_H1
            EditObj.DHRight -= ddd
        End Set
    End Property
    ''' <summary>
    ''' The collapsed row of this expandable node in the grid shows this fixed text instead of a
    ''' value.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "..."
    End Function
End Class
''' <summary>
''' Grid object for entering a network's initial data. Mater and Dia pass through to EditObj; the
''' other values live only in this object's fields, with the defaults set below.
''' </summary>
Public Class SetInitDataCommunic
    Inherits sys_filter_propertyBase
    Public EditObj As Communic

    Private _typeComm As String
    ''' <summary>
    ''' Hidden from the grid and created empty in the constructor, so it is never Nothing after
    ''' construction.
    ''' </summary>
    <Browsable(False)>
    Public Property Trss As List(Of Trassa)
    <DisplayName("01.Тип сети")> _
    <Description("Тип сети")> _
    <Category(" Общие")> _
    Public ReadOnly Property TypeTrs() As String
        Get
            ' Fixed by the constructor; the grid cannot change it.
            Return _typeComm
        End Get
    End Property
    Public Sub New(ByVal Edit As Communic, ByVal typeComm As String)
        EditObj = Edit
        _typeComm = typeComm
        Trss = New List(Of Trassa)()
    End Sub
    <DisplayName("02.Материал")> _
    <Description("Материал из которого изготавливается труба (Имя каталога труб из базы данных).")> _
    <TypeConverter(GetType(sys_prFilter.DynamicPropertyList))> _
    <Category("1) Общие")> _
   Public Property Mater() As String
        Get
            Return EditObj.Mater
        End Get
        Set(ByVal Value As String)
            EditObj.Mater = Value
        End Set
    End Property
    <DisplayName("03.Диаметр")> _
    <Description("Диаметр трубы, мм.")> _
    <Category("1) Общие")> _
<TypeConverter(GetType(sys_prFilter.DynamicPropertyList))> _
    Public Property Dia() As String
        Get
            ' The text format is "Dia_project:sw", plus ":Presentation_Dia" when that is
            ' non-empty, for example "100:4" or "100:4:x". The setter parses the same layout.
            If EditObj.Presentation_Dia <> "" Then
                Return CStr(EditObj.Dia_project) + ":" + CStr(EditObj.sw) + ":" & EditObj.Presentation_Dia
            Else
                Return CStr(EditObj.Dia_project) + ":" + CStr(EditObj.sw)
            End If

        End Get
        Set(ByVal Value As String)
            ' Split on ':'. Part 0 is the integer diameter and part 1 is sw. For a heating network
            ' the presentation text is cleared. For other networks the full string goes to
            ' SetPresentationDia, and to Correction_Lotok first when the route is both IsSamotek
            ' and isNVK.
            Try
                Dim ar() As String = Value.Split(New Char() {":"c})
                EditObj.Dia_project = CInt(ar(0).Trim())

                If EditObj.MyTrassa IsNot Nothing Then
                    If EditObj.MyTrassa.TypeComm = "Теплосеть" Then
                        EditObj.Presentation_Dia = ""
                    Else
                        Dim g As Boolean = EditObj.MyTrassa.IsSamotek And EditObj.MyTrassa.isNVK
                        If g Then EditObj.Correction_Lotok(Value)
                        EditObj.Presentation_Dia = SetPresentationDia(Value)
                    End If
                Else
                    EditObj.Presentation_Dia = SetPresentationDia(Value)
                End If

                EditObj.sw = _CDBL(ar(1))

            Catch ex As Exception
                ' Reached for a string such as "150": there is no ar(1), so indexing throws after
                ' Dia_project has already been set. This path re-applies the diameter, clears
                ' Presentation_Dia and leaves sw as it was.
                If IsNumeric(Value.Trim()) Then EditObj.Dia_project = CInt(Value)
                EditObj.Presentation_Dia = ""
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Default of 100 mm.
    ''' </summary>
    Private _HPesok As Integer = 100
    <DisplayName("04.Песок")> _
<Category("1) Общие")> _
<Description("Высота песчаного основания под трассу, в мм (не более 5000 мм)")> _
    Public Property HPesok() As Integer
        Get
            Return _HPesok
        End Get
        Set(ByVal value As Integer)
            ' Values outside 1–4999 are dropped silently, including 5000 itself, and the previous
            ' value stays.
            If value > 0 And value < 5000 Then _HPesok = value
        End Set
    End Property
    ''' <summary>
    ''' Until the user picks something, this placeholder text is the value; the setter accepts any
    ''' string.
    ''' </summary>
    Private _TrsIndex As String = "(не выбрано)"
    <DisplayName("05.Индекc")> _
<Category("1) Общие")> _
<Description("Индекс пикета трассы)")> _
    Public Property TrsIndex() As String
        Get
            Return _TrsIndex
        End Get
        Set(ByVal value As String)
            _TrsIndex = value
        End Set
    End Property
    ''' <summary>
    ''' Start depth defaults to 0 m, while the end depth defaults to 1 m. Neither setter validates
    ''' its input.
    ''' </summary>
    Private _StartZal As Double = 0
    <DisplayName("01.Заложение")> _
<Category("2) Подключения в начале")> _
<Description("Глубина заложения трассы в метрах.")> _
    Public Property Zal1() As Double
        Get
            Return _StartZal
        End Get
        Set(ByVal value As Double)
            _StartZal = value
        End Set
    End Property
    ''' <summary>
    ''' The choice list comes from DynamicPropertyList. The field starts as Nothing until the user
    ''' picks a value.
    ''' </summary>
    Private _StartElement As String
    <DisplayName("02.Тип подкл.")> _
<Category("2) Подключения в начале")> _
<Description("Тип подключения или концевого элемента")> _
<TypeConverter(GetType(sys_prFilter.DynamicPropertyList))> _
    Public Property TypeConnect1() As String
        Get
            Return _StartElement
        End Get
        Set(ByVal value As String)
            _StartElement = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to "Да". FndConnect2 holds the matching flag for the end of the route.
    ''' </summary>
    Private _FndConnect1 As String = "Да"
    <DisplayName("03.Подкл.")> _
<Category("2) Подключения в начале")> _
<Description("Устанавливает, следует ли искать отметку подключения и приравнивать ее к другой")> _
<TypeConverter(GetType(sys_prFilter.DynamicPropertyList))> _
    Public Property FndConnect1() As String
        Get
            Return _FndConnect1
        End Get
        Set(ByVal value As String)
            _FndConnect1 = value
        End Set
    End Property
    ''' <summary>
    ''' Stored in millimetres as entered, with no range check; the sign carries the direction.
    ''' </summary>
    Private _OffY1 As Double = 0
    <DisplayName("04.Смещ.отм.")> _
<Category("2) Подключения в начале")> _
<Description("Смещение отметки от оси в мм (Для теплосети расстояние между изоляциями:" & vbNewLine &
          " > 0 - ответвление вверх" & vbNewLine &
          " < 0 - ответвление вниз")>
    Public Property Start_OffY() As Double
        Get
            Return _OffY1
        End Get
        Set(ByVal value As Double)
            _OffY1 = value
        End Set
    End Property
    Private _EndZal As Double = 1
    <DisplayName("01.Заложение")> _
<Category("3) Подключения в конце")> _
<Description("Глубина заложения трассы в метрах.")> _
    Public Property Zal2() As Double
        Get
            Return _EndZal
        End Get
        Set(ByVal value As Double)
            _EndZal = value
        End Set
    End Property
    Private _EndElement As String
    <DisplayName("02.Тип подкл.")> _
<Category("3) Подключения в конце")> _
<Description("Тип подключения или концевого элемента")> _
<TypeConverter(GetType(sys_prFilter.DynamicPropertyList))>
    Public Property TypeConnect2() As String
        Get
            Return _EndElement
        End Get
        Set(ByVal value As String)
            _EndElement = value
        End Set
    End Property
    Private _FndConnect2 As String = "Да"
    <DisplayName("03.Подкл.")> _
<Category("3) Подключения в конце")> _
<Description("Устанавливает, следует ли искать отметку подключения и приравнивать ее к другой")> _
 <TypeConverter(GetType(sys_prFilter.DynamicPropertyList))>
    Public Property FndConnect2() As String
        Get
            Return _FndConnect2
        End Get
        Set(ByVal value As String)
            _FndConnect2 = value
        End Set
    End Property
    ''' <summary>
    ''' End-of-route counterpart of Start_OffY, stored separately with the same 0 default.
    ''' </summary>
    Private _OffY2 As Double = 0
    <DisplayName("04.Смещ.отм.")> _
<Category("3) Подключения в конце")> _
<Description("Смещение отметки от оси в мм (Для теплосети расстояние между изоляциями:" & vbNewLine &
          " > 0 - ответвление вверх" & vbNewLine &
          " < 0 - ответвление вниз")>
    Public Property OffY2() As Double
        Get
            Return _OffY2
        End Get
        Set(ByVal value As Double)
            _OffY2 = value
        End Set
    End Property
End Class
End Namespace
