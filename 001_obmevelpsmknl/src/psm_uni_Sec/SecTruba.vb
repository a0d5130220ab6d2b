' Models one pipe of a section of up to six pipes (SecTruba) and its clearance sets (DISTANTIONS),
' edited in a property grid and stored as XML. Each pipe keeps clearances from its insulation edge
' (DIST) and from its axis (DIST_AXE). Editing one set recalculates the other by adding or
' subtracting the pipe's own insulation radius and the radii of visible neighbours, then copies
' the shared gap into the adjacent pipes. Neighbours are the section's Truba1–Truba6 slots, linked
' by Num, with slot n+1 as PrevTrb and slot n-1 as NextTrb. Setting the diameter of the pipe whose
' Num equals MainNumberTrub spreads catalog and diameter to pipes marked "Да", and picks support,
' pad and FBS sizes from diameter tables according to the laying type.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports obmevel.psm_knl.Sec_Clsses
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.sys_prFilter
Namespace psm_uni_Sec
''' <summary>
''' XmlIgnore keeps the section and gCentr out of the XML; the private neighbour cache is not
''' written either, while public read-write properties such as Num are.
''' </summary>
<Serializable(), TypeConverterAttribute(GetType(ExpandableObjectConverter))>
Public Class SecTruba
    Inherits sys_filter_propertyBase
    '-----------------------------------------------
    'КЛАСС, ИНКАПСУЛИРУЮЩИЙ СВОЙСТВА И МЕТОДЫ ТРУБЫ
    '-----------------------------------------------

    '---------------------------------------------------------------------------------
    '------------------Переменные _-----принадлежат классу-------------_______________
    '---------------------------------------------------------------------------------
    <XmlIgnore()>
    Public MySec As psm_Universal_Sec 'переменная объекта Sec_Universal
    ''' <summary>
    ''' Slot number, 1 to 6; PrevTrb, NextTrb and UpdateSosedTrubs map it onto the Truba slots, and
    ''' any other value resolves no neighbour.
    ''' </summary>
    Private _Num As Integer = 0
    <XmlIgnore()>
    Public gCentr As piket 'переменная точки перехода трубопровода изопрокладки, и проектируемого трубопровода.. ТЕСТ
    ''' <summary>
    ''' Neighbour cache, filled lazily from MySec by the getters and kept once it is not Nothing.
    ''' </summary>
    Private _PrevTrb As SecTruba
    Private _NextTrb As SecTruba
    Private _CATALOG As String = ""
    Private _Dia As String
    Private _AsMain As String = "Да"
    Private _Spec1 As String
    Private _DIST As DISTANTIONS
    Private _DIST_AXE As DISTANTIONS
    Private _Spec2 As String
    Private _Fut_Dia As Integer
    Private _Dy_Fut As Integer
    ''' <summary>
    ''' Initialised before any constructor body runs, so every pipe, including one made by the
    ''' parameterless constructor during deserialization, starts with a zero-size support bound to
    ''' itself.
    ''' </summary>
    Private _Opora As Object = New TrbOpora(0, 0, 0, Me)
    '----------------------------------------------
    '------------Функции и Процедуры ---принадлежат классу
    '-------------------------------------------------------------------------------

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Both distance objects must exist and know their owner before SelectDefKatalogTrub, because
    ''' the diameter setter it calls writes into them. Num is assigned last, so while the default
    ''' catalog is applied Num is 0 and PrevTrb and NextTrb return Nothing.
    ''' </summary>
    Public Sub New(_Num As Integer, _MySec As psm_Universal_Sec)
        MySec = _MySec
        _DIST = New DISTANTIONS
        _DIST_AXE = New DISTANTIONS
        _DIST.SET_PARAM(Me, "dst", _MySec)
        _DIST_AXE.SET_PARAM(Me, "axe", _MySec)
        SelectDefKatalogTrub(MySec)
        Me.Num = _Num
    End Sub
    <Browsable(False)>
    Public Property Num() As Integer
        Get
            Return _Num
        End Get
        Set(ByVal value As Integer)
            _Num = value
        End Set
    End Property
    <XmlIgnore(), Browsable(False)>
    Public Property PrevTrb() As SecTruba
        Get
            ' Slot n's previous pipe is slot n+1; slot 6 has none, so the cache stays Nothing and
            ' is looked up again on every call.
            If _PrevTrb Is Nothing Then
                With MySec
                    If Num = 1 Then _PrevTrb = .Truba2
                    If Num = 2 Then _PrevTrb = .Truba3
                    If Num = 3 Then _PrevTrb = .Truba4
                    If Num = 4 Then _PrevTrb = .Truba5
                    If Num = 5 Then _PrevTrb = .Truba6
                End With
            End If
            Return _PrevTrb
        End Get
        Set(ByVal value As SecTruba)
            _PrevTrb = value
        End Set
    End Property
    <XmlIgnore(), Browsable(False)>
    Public Property NextTrb() As SecTruba
        Get
            ' Mirror of PrevTrb: slot n's next pipe is slot n-1, and slot 1 has none.
            If _NextTrb Is Nothing Then
                With MySec
                    If Num = 2 Then _NextTrb = .Truba1
                    If Num = 3 Then _NextTrb = .Truba2
                    If Num = 4 Then _NextTrb = .Truba3
                    If Num = 5 Then _NextTrb = .Truba4
                    If Num = 6 Then _NextTrb = .Truba5
                End With
            End If
            Return _NextTrb
        End Get
        Set(ByVal value As SecTruba)
            _NextTrb = value
        End Set
    End Property
    <DisplayName("1 Каталог"), TypeConverterAttribute(GetType(DynamicPropertyList))>
    Public Property CATALOG() As String
        Get
            Return _CATALOG
        End Get
        Set(ByVal value As String)
            _CATALOG = value
            ' Only the main pipe (Num equal to MainNumberTrub) pushes its catalog and current
            ' diameter to other pipes whose AsMain is "Да". A follower's own setter does not
            ' spread further because its Num differs. Any failure, such as MySec being Nothing
            ' during deserialization, is ignored after the value is stored.
            Try
                Dim Zad As Integer = MySec.MainNumberTrub
                If Num.ToString = Zad Then
                    Dim Trubs() As SecTruba = MySec.GetArrayTrub
                    For i = 0 To Trubs.Length - 1
                        If Not Trubs(i).Num = Zad And Trubs(i).AsMain = "Да" Then
                            Trubs(i).CATALOG = CATALOG
                            Trubs(i).EDIT_DIAMETR = Me.EDIT_DIAMETR
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try
            'V0.1.5325 
        End Set
    End Property

    <DisplayName("2 Диаметр")>
    <Description("Диаметр трубы:изоляции слева, мм."), TypeConverterAttribute(GetType(DynamicPropertyList))>
    Public Property EDIT_DIAMETR As String
        Get
            Return _Dia
        End Get
        Set(ByVal value As String)
            _Dia = value
            Dim _Mu = Me.MySec
            ' A pipe from the parameterless constructor has no section and no distance objects, so
            ' the value is only stored.
            If _Mu Is Nothing Then Exit Property
            ' Radii come from trbD(1), the insulation or casing diameter. For example, "159:250"
            ' gives 125, and a visible previous pipe with "219:300" adds 150. A hidden neighbour
            ' contributes 0.
            Dim ldhRadIzoL As Integer = trbD(1) / 2
            Dim lDSPrev As Integer = 0
            Dim lDSnext As Integer = 0
            If _Mu.GetVisiblePrev(Me) Then lDSPrev = PrevTrb.trbD(1) / 2
            If _Mu.GetVisibleNext(Me) Then lDSnext = NextTrb.trbD(1) / 2

            ' Followers are updated before this pipe's own sizes are recalculated, so this pipe's
            ' SetSize calls and its UpdateSosedTrubs run after theirs.
            Dim Zad As Integer = _Mu.MainNumberTrub
            If Num.ToString = Zad Then
                Dim Trubs() As SecTruba = _Mu.GetArrayTrub
                For i = 0 To Trubs.Length - 1
                    If Not Trubs(i).Num = Zad And Trubs(i).AsMain = "Да" Then
                        Trubs(i).CATALOG = CATALOG
                        Trubs(i).EDIT_DIAMETR = Me.EDIT_DIAMETR
                    End If
                Next
            End If
            ' Surface laying on FBS blocks takes the block size from the diameter table.
            If _Mu.Log_Pov Then _Mu.BlockFBS = SelectSizeBlockFBS()
            ' For channel-on-supports or surface laying the support is rebuilt. SelectOpora
            ' returns metres, which are scaled back by 1000 and passed y first, then x. For
            ' example, diameter 219 gives (0.16, 0.1), so the support gets 100 and 160 with a pad
            ' width of 300.
            If _Mu.Log_KanOp Or _Mu.Log_Pov Then
                Dim refOpora As psm_point2d = Me.SelectOpora
                Dim WopPod As Integer = Me.SelectWOpPodushka
                Me.OPORA = New TrbOpora(refOpora.y * 1000, refOpora.x * 1000, WopPod, Me)

                ' Axis left and right add this pipe's radius and the visible neighbours' radii to
                ' the edge distances. The axis bottom is the support's oH plus pH plus the radius,
                ' and the top is kept.
                _DIST_AXE.SetSize(lDSPrev + _DIST.Left + ldhRadIzoL, _DIST_AXE.Top,
                                 ldhRadIzoL + _DIST.Right + lDSnext, OPORA.oH + OPORA.pH + ldhRadIzoL)
                If _Mu.Log_Pov Then
                    ' On the surface the edge bottom is oH minus half the difference of the two
                    ' diameters. "159:250" gives 125 - 79.5 = 45.5, stored as 46 because the
                    ' Integer conversion rounds half to even.
                    Dim dxNSPR As Integer = ldhRadIzoL - trbD(0) / 2
                    _DIST.SetSize(_DIST.Left, _DIST.Top, _DIST.Right, OPORA.oH - dxNSPR)
                Else
                    _DIST.SetSize(_DIST.Left, _DIST.Top, _DIST.Right, OPORA.oH + OPORA.pH)
                End If
            Else
                ' Without a support the axis bottom is kept and the edge bottom is reset to 0.
                _DIST_AXE.SetSize(lDSPrev + _DIST.Left + ldhRadIzoL, _DIST_AXE.Top,
                                 ldhRadIzoL + _DIST.Right + lDSnext, _DIST_AXE.Bottom)
                _DIST.SetSize(_DIST.Left, _DIST.Top, _DIST.Right, 0)
            End If
            ' Pushes the new shared gaps into both neighbours and writes the resolved neighbours
            ' back into the section slots.
            UpdateSosedTrubs()
            'V0.1.5325
        End Set
    End Property
    ''' <summary>
    ''' Followers compare against the literal "Да"; any other value keeps the pipe's own diameter
    ''' when the main pipe changes.
    ''' </summary>
    <DisplayName("3 Диаметр как у задающей нити")>
    <Description("Устанавливает, будет ли диаметр, автоматически устанавливаться, при изменении диаметра задающей нити."), TypeConverterAttribute(GetType(DynamicPropertyList))>
    Public Property AsMain As String
        Get
            Return _AsMain
        End Get
        Set(ByVal value As String)
            _AsMain = value
        End Set
    End Property
    <DisplayName("4 Материал")>
    Public Property Specif1() As String
        Get
            Return _Spec1
        End Get
        Set(ByVal value As String)
            _Spec1 = value
        End Set
    End Property
    ''' <summary>
    ''' Recomputes DIST_AXE from DIST, the direction used when an edge distance is edited. With
    ''' DIST.Left 100, own insulation 250 and visible previous insulation 300, the axis left is 100
    ''' + 125 + 150 = 375. Top and bottom add only the own radius.
    ''' </summary>
    Public Sub UpdateAxeDist()
        Dim ldhRadIzoL As Integer = trbD(1) / 2
        Dim lDSPrev As Integer = 0
        Dim lDSnext As Integer = 0
        If MySec.GetVisiblePrev(Me) Then lDSPrev = PrevTrb.trbD(1) / 2
        If MySec.GetVisibleNext(Me) Then lDSnext = NextTrb.trbD(1) / 2
        _DIST_AXE.SetSize(_DIST.Left + ldhRadIzoL + lDSPrev, _DIST.Top + ldhRadIzoL, _DIST.Right + ldhRadIzoL + lDSnext, _DIST.Bottom + ldhRadIzoL)
        ' The support's oH is set to the axis bottom minus half the bare pipe diameter: axis
        ' bottom 500 with pipe 159 gives 500 - 80 = 420.
        If MySec.Log_Pov Then
            Dim _oH As Integer = trbD(0) / 2
            Me.OPORA.SetoH(_DIST_AXE.Bottom - _oH)
        End If
        UpdateSosedTrubs()
        'V0.1.5324

    End Sub
    ''' <summary>
    ''' Inverse of UpdateAxeDist, used when an axis distance is edited. It subtracts the same radii,
    ''' so an axis left of 375 with the radii above gives back 100.
    ''' </summary>
    Public Sub UpdateDist(Optional SetDefDist As Boolean = False)
        Dim ldhRadIzoL As Integer = trbD(1) / 2
        Dim lDSPrev As Integer = 0
        Dim lDSnext As Integer = 0
        If MySec.GetVisiblePrev(Me) Then lDSPrev = PrevTrb.trbD(1) / 2
        If MySec.GetVisibleNext(Me) Then lDSnext = NextTrb.trbD(1) / 2
        _DIST.SetSize(_DIST_AXE.Left - ldhRadIzoL - lDSPrev, _DIST_AXE.Top - ldhRadIzoL, _DIST_AXE.Right - ldhRadIzoL - lDSnext, _DIST_AXE.Bottom - ldhRadIzoL)
        If MySec.Log_Pov Then
            Dim _oH As Integer = trbD(0) / 2
            Me.OPORA.SetoH(_DIST_AXE.Bottom - _oH)
        End If
        UpdateSosedTrubs()
        'V0.1.5324
    End Sub
    ''' <summary>
    ''' Adjacent pipes share the gap between them: the previous pipe's right equals this pipe's
    ''' left, and the next pipe's left equals this pipe's right, in both distance sets. SetSize
    ''' writes fields directly, so the neighbours' setters are not triggered and no cascade starts.
    ''' </summary>
    Public Sub UpdateSosedTrubs()
        If Not PrevTrb Is Nothing Then
            With PrevTrb._DIST_AXE
                .SetSize(.Left, .Top, _DIST_AXE.Left, .Bottom)
            End With
            With PrevTrb._DIST
                .SetSize(.Left, .Top, _DIST.Left, .Bottom)
            End With
        End If
        If Not NextTrb Is Nothing Then
            With NextTrb._DIST_AXE
                .SetSize(_DIST_AXE.Right, .Top, .Right, .Bottom)
            End With
            With NextTrb._DIST
                .SetSize(_DIST.Right, .Top, .Right, .Bottom)
            End With
        End If
        Try
            ' Writes the neighbours back with the same n+1 / n-1 mapping as the getters; errors
            ' such as a missing section are ignored.
            With Me.MySec
                If Me.Num = 1 Then .Truba2 = Me.PrevTrb
                If Me.Num = 2 Then .Truba3 = Me.PrevTrb : .Truba1 = Me.NextTrb
                If Me.Num = 3 Then .Truba4 = Me.PrevTrb : .Truba2 = Me.NextTrb
                If Me.Num = 4 Then .Truba5 = Me.PrevTrb : .Truba3 = Me.NextTrb
                If Me.Num = 5 Then .Truba6 = Me.PrevTrb : .Truba4 = Me.NextTrb
                If Me.Num = 6 Then .Truba5 = Me.NextTrb
            End With
        Catch ex As Exception

        End Try

    End Sub
    <DisplayName("5 Расстояния от края")>
    <Description("Расстояния от края трубы по изоляции трубы, мм.")>
    Public Property DIST() As DISTANTIONS
        Get
            Return _DIST
        End Get
        Set(ByVal value As DISTANTIONS)
            _DIST = value
        End Set
    End Property
    <DisplayName("6 Расстояния от оси")>
    <Description("Расстояния от центров труб, мм.")>
    Public Property DIST_AXE() As DISTANTIONS
        Get
            Return _DIST_AXE
        End Get
        Set(ByVal value As DISTANTIONS)
            _DIST_AXE = value
        End Set
    End Property
    <DisplayName("7 Специфика прокладки")>
    Public Property Specif2() As String
        Get
            Return _Spec2
        End Get
        Set(ByVal value As String)
            _Spec2 = value
        End Set
    End Property
    ''' <summary>
    ''' Shown only for buried laying (VGRUNTE). A positive value replaces the insulation diameter in
    ''' trbD(1), and so in every radius used for spacing.
    ''' </summary>
    <DisplayName("8 Футляр")>
    <Description("Диаметр футляра, мм."), sys_prFilter.DynamicPropertyFilter("VGRUNTE", "True")>
    Public Property FUT_DIAMETR() As Integer
        Get
            Return _Fut_Dia
        End Get
        Set(ByVal value As Integer)
            _Fut_Dia = value
        End Set
    End Property
    ''' <summary>
    ''' Values outside -2000 to 2000 are dropped and the previous offset stays.
    ''' </summary>
    <DisplayName("9 Смещение")>
    <Description("Смещение футляря по вертикали, мм. [-2000; 2000]"), sys_prFilter.DynamicPropertyFilter("VGRUNTE", "True")>
    Public Property dhFut() As Integer
        Get
            Return _Dy_Fut
        End Get
        Set(ByVal value As Integer)
            Try
                If value >= -2000 And value <= 2000 Then
                    _Dy_Fut = value
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property
    ''' <summary>
    ''' Shown only for channel-on-supports or FBS surface laying.
    ''' </summary>
    <DisplayName("Опора")>
    <Description("Опорная конcтрукция под трубу"), sys_prFilter.DynamicPropertyFilter("TBLKFBS_OR_KAN_OP", "True")>
    Public Property OPORA() As TrbOpora
        Get
            Return _Opora
        End Get
        Set(ByVal value As TrbOpora)
            _Opora = value
        End Set
    End Property
    ''' <summary>
    ''' Returns empty text, so the collapsed row in the property grid shows no summary beside the
    ''' expandable fields.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ""
    End Function

    ''' <summary>
    ''' These flags compare SecType with fixed strings, and DynamicPropertyFilter reads VGRUNTE and
    ''' TBLKFBS_OR_KAN_OP by name to show or hide properties. An exception gives False; in VGRUNTE
    ''' this is the default Boolean returned after leaving the Try.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property TPKAN_OP() As Boolean
        Get
            Try
                Return MySec.SecType = "в канале на опорах."
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    <Browsable(False)>
    Public ReadOnly Property TBLKFBS_OR_KAN_OP() As Boolean
        Get
            Try
                Return MySec.SecType = "в канале на опорах." Or MySec.SecType = "на поверхности на ФБС."
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    <Browsable(False)>
    Public ReadOnly Property VGRUNTE() As Boolean
        Get
            Try
                Return MySec.SecType = "в грунте."
            Catch ex As Exception

            End Try

        End Get
    End Property
    ''' <summary>
    ''' Applies the first catalog of the global database and its first diameter entry. A failure
    ''' stops at that step and is ignored, and nothing happens without a section.
    ''' </summary>
    Public Sub SelectDefKatalogTrub(ByVal sec As psm_Universal_Sec)
        If Not sec Is Nothing Then
            Try
                Dim _kat = psm_Vars.GlobalDB_.TrbCatalogs(0)
                CATALOG = _kat.Name
                EDIT_DIAMETR = _kat.Dias(0)

            Catch ex As Exception
                'ok
            End Try
        End If
    End Sub
    Private Function _CreateArray(ByVal ParamArray a() As Integer) As Integer()
        Return a
    End Function
    ''' <summary>
    ''' The diameter string holds the pipe diameter and the insulation diameter separated by a
    ''' colon, and Izo picks the part. With Izo 1, a positive casing diameter wins unless NotFular
    ''' is True. A missing string, missing part or non-numeric text returns Nothing, which as an
    ''' Integer is 0, so radii derived from it become 0.
    ''' </summary>
    Public Function trbD(Optional ByVal Izo As Integer = 0, Optional NotFular As Boolean = False) As Integer 'Данная функция возвращает диаметр трубы, если Nothing, то диаметр трубопровода,или футляра,если 0 то изоляции слева, если 1 то изоляции справа.
        Try
            If Izo = 1 And FUT_DIAMETR > 0 And Not NotFular Then Return FUT_DIAMETR
            Return EDIT_DIAMETR.Split(Chr(58))(Izo)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Support size in millimetres by exact pipe diameter, returned in metres; unlisted diameters
    ''' keep the 126 by 67 default.
    ''' </summary>
    Private Function SelectOpora() As psm_point2d
        Dim OporaSize As psm_point2d = New psm_point2d(126, 67)
        Dim dTrb As Double = trbD(0)
        If dTrb = 76 Then OporaSize = New psm_point2d(141, 67)
        If dTrb = 89 Then OporaSize = New psm_point2d(141, 67)
        If dTrb = 108 Then OporaSize = New psm_point2d(80, 100)
        If dTrb = 133 Then OporaSize = New psm_point2d(120, 100)
        If dTrb = 159 Then OporaSize = New psm_point2d(130, 100)
        If dTrb = 219 Then OporaSize = New psm_point2d(160, 100)
        If dTrb = 273 Then OporaSize = New psm_point2d(180, 150)
        If dTrb = 325 Then OporaSize = New psm_point2d(280, 150)
        If dTrb = 426 Then OporaSize = New psm_point2d(280, 150)
        If dTrb = 530 Then OporaSize = New psm_point2d(380, 150)
        If dTrb = 630 Then OporaSize = New psm_point2d(380, 150)
        If dTrb = 720 Then OporaSize = New psm_point2d(500, 150)
        If dTrb = 820 Then OporaSize = New psm_point2d(500, 150)
        If dTrb = 920 Then OporaSize = New psm_point2d(500, 150)
        If dTrb = 1020 Then OporaSize = New psm_point2d(700, 150)
        If dTrb = 1220 Then OporaSize = New psm_point2d(700, 150)
        If dTrb = 1420 Then OporaSize = New psm_point2d(700, 150)
        Return New psm_point2d(OporaSize.x / 1000, OporaSize.y / 1000)
    End Function
    ''' <summary>
    ''' Pad width by pipe diameter; unlisted diameters, including all below 219, give 200.
    ''' </summary>
    Private Function SelectWOpPodushka() As Integer
        Dim _dTrb As Integer = trbD(0)
        If _dTrb = 219 Then Return 300
        If _dTrb = 273 Then Return 300
        If _dTrb = 325 Then Return 400
        If _dTrb = 426 Then Return 500
        If _dTrb = 530 Then Return 650
        If _dTrb = 630 Then Return 750
        If _dTrb = 720 Then Return 900
        If _dTrb = 820 Then Return 900
        If _dTrb = 920 Then Return 1200
        If _dTrb = 1020 Then Return 1200
        If _dTrb = 1220 Then Return 1500
        If _dTrb = 1420 Then Return 1500
        Return 200
    End Function
    ''' <summary>
    ''' Spacing by pipe diameter, with 440 both for 159 and for unlisted diameters.
    ''' </summary>
    Private Function SelectDistTrb() As Integer
        Dim _dTrb As Integer = trbD(0)
        If _dTrb = 159 Then Return 440
        If _dTrb = 219 Then Return 500
        If _dTrb = 273 Then Return 600
        If _dTrb = 325 Then Return 700
        If _dTrb = 426 Then Return 800
        If _dTrb = 530 Then Return 900
        If _dTrb = 630 Then Return 1000
        If _dTrb = 720 Then Return 1100
        If _dTrb = 820 Then Return 1250
        Return 440
    End Function
    ''' <summary>
    ''' FBS parameters by pipe diameter. The first value is 1180 up to 273 and 2380 from 325 to 820;
    ''' unlisted diameters get the 159/219 set.
    ''' </summary>
    Private Function SelectSizeBlockFBS() As FBS
        Dim _dTrb As Integer = trbD(0)
        If _dTrb = 159 Then Return New FBS(1180, 210, 390)
        If _dTrb = 219 Then Return New FBS(1180, 210, 390)
        If _dTrb = 273 Then Return New FBS(1180, 213, 387)
        If _dTrb = 325 Then Return New FBS(2380, 217, 383)
        If _dTrb = 426 Then Return New FBS(2380, 210, 390)
        If _dTrb = 530 Then Return New FBS(2380, 220, 380)
        If _dTrb = 630 Then Return New FBS(2380, 225, 375)
        If _dTrb = 720 Then Return New FBS(2380, 220, 380)
        If _dTrb = 820 Then Return New FBS(2380, 220, 380)
        Return New FBS(1180, 210, 390)
    End Function

    ''' <summary>
    ''' Point chosen by pipe diameter, with x rising from 0.3 to 0.65 and y 0.01 in every case.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property mPlast() As psm_point2d
        Get
            Dim _dTrb As Integer = trbD(0)
            If _dTrb = 159 Then Return New psm_point2d(0.3, 0.01)
            If _dTrb = 219 Then Return New psm_point2d(0.3, 0.01)
            If _dTrb = 273 Then Return New psm_point2d(0.4, 0.01)
            If _dTrb = 325 Then Return New psm_point2d(0.4, 0.01)
            If _dTrb = 426 Then Return New psm_point2d(0.4, 0.01)
            If _dTrb = 530 Then Return New psm_point2d(0.5, 0.01)
            If _dTrb = 630 Then Return New psm_point2d(0.5, 0.01)
            If _dTrb = 720 Then Return New psm_point2d(0.65, 0.01)
            If _dTrb = 820 Then Return New psm_point2d(0.65, 0.01)
            Return New psm_point2d(0.3, 0.01)
        End Get
    End Property
End Class
''' <summary>
''' Four clearances in millimetres around a pipe, tagged "dst" for the edge set or "axe" for the
''' axis set. Property setters store the value and ask the owning pipe to rebuild the other set.
''' SetSize stores all four with no recalculation, which is what the pipe itself uses.
''' </summary>
<Serializable(), TypeConverterAttribute(GetType(ExpandableObjectConverter))>
Public Class DISTANTIONS
    Inherits sys_filter_propertyBase
    Private _left As Integer = 0
    Private _right As Integer = 0
    Private _top As Integer = 0
    Private _bottom As Integer = 0
    ''' <summary>
    ''' Not serialized; when missing it is rebuilt from the active section by SetAllMyObj.
    ''' </summary>
    <XmlIgnore()>
    Private __myObj As SecTruba 'Это объект принадлежащий классу, к которому принадлежу я сам сам
    <XmlIgnore()>
    Public MySec As psm_Universal_Sec
    ''' <summary>
    ''' Also not serialized, so a deserialized instance holds "" until SET_PARAM runs, and
    ''' _UpdateParentSize then does nothing.
    ''' </summary>
    <XmlIgnore()>
    Public TypeSize As String = ""
    Public Sub SET_PARAM(ByVal MyrefObj As SecTruba,
                          ByVal TpSize As String, ByVal _Mysec As psm_Universal_Sec)
        __myObj = MyrefObj
        TypeSize = TpSize
        MySec = _Mysec
    End Sub
    ''' <summary>
    ''' Rebinds all twelve distance objects of the active section to their pipes. If a slot is
    ''' Nothing, the remaining assignments are skipped and the error is ignored.
    ''' </summary>
    Private Sub SetAllMyObj()
        Try
            uActiveSec.Truba1.DIST.__myObj = uActiveSec.Truba1
            uActiveSec.Truba1.DIST_AXE.__myObj = uActiveSec.Truba1
            uActiveSec.Truba2.DIST.__myObj = uActiveSec.Truba2
            uActiveSec.Truba2.DIST_AXE.__myObj = uActiveSec.Truba2
            uActiveSec.Truba3.DIST.__myObj = uActiveSec.Truba3
            uActiveSec.Truba3.DIST_AXE.__myObj = uActiveSec.Truba3
            uActiveSec.Truba4.DIST.__myObj = uActiveSec.Truba4
            uActiveSec.Truba4.DIST_AXE.__myObj = uActiveSec.Truba4
            uActiveSec.Truba5.DIST.__myObj = uActiveSec.Truba5
            uActiveSec.Truba5.DIST_AXE.__myObj = uActiveSec.Truba5
            uActiveSec.Truba6.DIST.__myObj = uActiveSec.Truba6
            uActiveSec.Truba6.DIST_AXE.__myObj = uActiveSec.Truba6
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' When no owner is set, rebinding goes through the active section only, so an object outside
    ''' it can still return Nothing.
    ''' </summary>
    Private Function f_myObj() As SecTruba
        If __myObj Is Nothing Then SetAllMyObj()
        Return __myObj
    End Function
    Public Sub SetSize(left As Integer, top As Integer, right As Integer, bottom As Integer)
        _left = left
        _right = right
        _top = top
        _bottom = bottom
    End Sub
    ''' <summary>
    ''' An "axe" edit recomputes the edge distances and a "dst" edit recomputes the axis distances;
    ''' both also push the gaps to the neighbours.
    ''' </summary>
    Private Sub _UpdateParentSize()
        Try
            If TypeSize = "axe" Then f_myObj().UpdateDist(False)
            If TypeSize = "dst" Then f_myObj().UpdateAxeDist()
        Catch ex As Exception

        End Try
    End Sub
    <DisplayName(" Слева")>
    <Description("Расстояние слева, мм.")>
    Public Property Left() As Integer
        Get
            Return _left
        End Get
        Set(ByVal value As Integer)
            _left = value
            Dim ref_SecTr = f_myObj()
            If Not ref_SecTr Is Nothing Then
                If Not ref_SecTr.MySec Is Nothing Then

                    ' With a symmetric layout, the left clearance of the pipe whose Num equals the
                    ' array length is mirrored to the right of the last array entry. The axis set
                    ' also gets half that entry's insulation diameter: value 200 with insulation
                    ' 250 gives 200 and 325. Private fields are written directly, so the mirror
                    ' does not re-enter the setters.
                    If ref_SecTr.MySec.Simetric = "Да" Then
                        Dim Tm = ref_SecTr.MySec.GetArrayTrub
                        If ref_SecTr.Num = Tm.Length Then
                            Tm(Tm.Length - 1).DIST._right = value
                            Tm(Tm.Length - 1).DIST_AXE._right = value + Tm(Tm.Length - 1).trbD(1) / 2
                        End If

                    End If
                End If
            End If

            ' After the owner is updated, the channel's inner size is recalculated from the
            ' section; failures are ignored.
            _UpdateParentSize()
            Try
                MySec.GKanal.GET_INNER_SIZE_KANAL(MySec)
            Catch ex As Exception

            End Try
            'V0.1.6538
        End Set
    End Property
    <DisplayName(" Справа")>
    <Description("Расстояние справа, мм.")>
    Public Property Right() As Integer
        Get
            Return _right
        End Get
        Set(ByVal value As Integer)
            _right = value
            If Not f_myObj() Is Nothing Then
                If Not f_myObj().MySec Is Nothing Then
                    ' Mirror of Left: the right clearance of pipe 1 is copied to the left of the
                    ' first array entry.
                    If f_myObj().MySec.Simetric = "Да" Then
                        Dim Tm = f_myObj().MySec.GetArrayTrub
                        If f_myObj().Num = 1 Then
                            Tm(0).DIST._left = value
                            Tm(0).DIST_AXE._left = value + Tm(0).trbD(1) / 2
                        End If
                    End If
                End If
            End If
            'V0.1.6538
            _UpdateParentSize()
            Try
                MySec.GKanal.GET_INNER_SIZE_KANAL(MySec)
            Catch ex As Exception

            End Try
        End Set
    End Property
    ''' <summary>
    ''' Read by the filter on Bottom, which is shown only while Log_KanZapOrGrunt is False. Without
    ''' a section, the object selected in the main form's property grid is used, and anything that
    ''' cannot be cast to a section gives False.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property VisUpDwn() As Boolean
        Get
            Try
                If MySec Is Nothing Then
                    If Not psm_acad_Global.Fmain_ Is Nothing Then
                        Return Not DirectCast(psm_acad_Global.Fmain_.PropObj.SelectedObject, psm_Universal_Sec).Log_KanZapOrGrunt
                    Else
                        Return False
                    End If
                End If
                Return Not MySec.Log_KanZapOrGrunt
            Catch ex As Exception
                Return False
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Hidden from the grid, but setting it still recalculates the owner.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("Сверху")>
    <Description("Расcтояние сверху, мм.")>
    Public Property Top() As Integer
        Get
            Return _top
        End Get
        Set(ByVal value As Integer)
            _top = value
            _UpdateParentSize()
        End Set
    End Property
    <DisplayName("Снизу")>
    <Description("Расcтояние снизу, мм."), DynamicPropertyFilter("VisUpDwn", "True")>
    Public Property Bottom() As Integer
        Get
            Return _bottom
        End Get
        Set(ByVal value As Integer)
            _bottom = value
            _UpdateParentSize()
        End Set
    End Property
    Public Overrides Function ToString() As String
        Return ""
    End Function
    ''' <summary>
    ''' Semicolon list of left, right and bottom, without top: 100, 120 and 0 give "100;120;0".
    ''' </summary>
    Public Function DATA_STR() As String
        Return _left.ToString & ";" & _right.ToString & ";" & _bottom.ToString
    End Function
End Class
End Namespace
