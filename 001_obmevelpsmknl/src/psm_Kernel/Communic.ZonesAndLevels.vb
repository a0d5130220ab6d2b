' Gives a communication line its vertical and plan geometry along its trassa. The shared state is
' the axis segment AXE (start point plus its `base` end point) and its H1/H2 elevations, together
' with MyTrassa, the start/end sections and the cached GETSEC section. prHZone turns a trassa
' position into a lower/upper elevation pair, and MAX_GLUB builds a depth text that getParamGLUB
' parses back into a piket. The editable elevation getters write their values into AXE when read,
' so anything reading AXE afterwards sees them. The section helpers supply widths to the
' plan-rectangle builders.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports obmevel.psm_knl.sys_prFilter
Namespace psm_Kernel
Partial Public Class Communic
    Inherits sys_filter_propertyBase
#Region "Горизонтальные габариты и привязка коммуникации к трассе"

    Public Function prHZone(ByVal X As Double, ByVal MaxMode As Boolean) As piket
        If MyTrassa IsNot Nothing Then
            ' Positions arrive in trassa units, so X is divided by the trassa scale ms.x to match
            ' AXE coordinates. Without an own trassa, the active trassa's scale is tried, and any
            ' failure leaves X unscaled.
            X /= MyTrassa.ms.x
        Else
            Try
                X /= psm_Global.psm_Vars.ActiveTrassa.ms.x
            Catch ex As Exception

            End Try
        End If
        If MaxMode Then
            ' With both start and end sections set, the zone comes from the sections: pr3 is read
            ' at the segment start, pr4 at its end, and a line is built between them for each
            ' bound and read at X.
            If _prSecEn IsNot Nothing And _prSecSt IsNot Nothing Then
                Dim pr1, pr2, pr3, pr4, res, res2 As piket
                pr1 = Nothing : pr2 = Nothing
                pr3 = prSecSt.Hzone(AXE.x, Me)
                pr4 = prSecEn.Hzone(AXE.base.x, Me)
                ' If either section gives no zone, the result is Nothing; there is no fallback to
                ' the diameter-based calculation.
                If pr3 Is Nothing Or pr4 Is Nothing Then Return Nothing
                If pr3.H1 IsNot Nothing Or pr4.H1 IsNot Nothing Then
                    res = psm_User.functions.MakeLine(New piket(AXE.X, 0, pr3.H1, Nothing, Nothing, Nothing, "", False), New piket(AXE.base.X, 0, pr4.H1, Nothing, Nothing, Nothing, "", False))
                    pr1 = res.pGetCurrentH(X, False)
                End If
                If pr3.H2 IsNot Nothing Or pr4.H2 IsNot Nothing Then
                    res2 = psm_User.functions.MakeLine(New piket(AXE.X, 0, pr3.H2, Nothing, Nothing, Nothing, "", False), New piket(AXE.base.X, 0, pr4.H2, Nothing, Nothing, Nothing, "", False))
                    pr2 = res2.pGetCurrentH(X, False)
                End If
                ' A result is returned only when both bounds were found. Otherwise control falls
                ' to the default section or to the diameter-based zone below.
                If pr1 IsNot Nothing And pr2 IsNot Nothing Then Return New piket(pr1.X, 0, pr1.H1, pr2.H1, Nothing, Nothing, "", False)
            End If
            If MyTrassa.prdefSec IsNot Nothing Then
                Return MyTrassa.prdefSec.Hzone(X, Me)
            End If
        End If
        ' cDia and EDia both start as the pipe radius in metres (project diameter in mm / 2000;
        ' 500 mm gives 0.25). cDia may later grow to a case size, while EDia keeps the bare pipe
        ' radius for offsets.
        Dim pr_kanaliz As Boolean = MyTrassa.isBlockKabKanaliz()
        Dim cDia As Double = Me.GetProjectDia(False) / 2000
        Dim EDia As Double = Me.GetProjectDia(False) / 2000

        Dim rx As Double = X - AXE.X
        ' cL and cR are Integers, so half a column diameter is rounded on assignment (325 / 2 =
        ' 162.5 becomes 162 under banker's rounding).
        Dim cL, cR As Integer
        cL = 0 : cR = 0
        If LColVis Then
            If dtColLeft IsNot Nothing Then cL = dtColLeft.cDia / 2
        End If
        If RColVis Then
            If dtColRight IsNot Nothing Then cR = GetRightCol.cDia / 2
        End If
        Dim ob As Double
        ob = 0
        ' In MaxMode, cDia is widened to the half size of prFut or prOboyma when X lies within
        ' that element's extent and it is larger. This never happens inside a cable-canalization
        ' block.
        If MaxMode Then
            If prFut IsNot Nothing Then
                Dim ddc As Double = prFut.GetDF / 2000
                Dim flag As Boolean = prFut.is_DF_ByX(rx, Dist(False), cL, cR)
                If flag And ddc > cDia And Not pr_kanaliz Then cDia = ddc
            End If
            If prOboyma IsNot Nothing Then
                Dim ddc As Double = prOboyma.ObSize.y / 2
                Dim flag As Boolean = prOboyma.is_DF_ByX(rx, Dist(False), cL, cR)
                If flag And ddc > cDia And Not pr_kanaliz Then cDia = ddc
            End If
            ' check psm databeam
            If psmDataBeam <> "" Then
                ' The third colon-separated field of psmDataBeam is read as an integer in mm.
                ' "a:b:300" gives 0.3, so ob = 0.45; if parsing fails, ob is 0.15. ob only lowers
                ' the bottom bound of the gravity, non-canalization result.
                Dim DataBeamUp As Double = 0
                Try
                    DataBeamUp = CInt(psmDataBeam.Split(":")(2)) / 1000
                Catch ex As Exception
                End Try
                ob = 0.15 + DataBeamUp
            End If
        End If
        ' p is the axis elevation at X; a position outside the axis yields Nothing.
        Dim res1 As piket = AXE.pGetCurrentH(X, False)
        If res1 Is Nothing Then Return Nothing
        Dim p As Double = res1.H1.H
        ' flag_fut is set when X falls inside a case or oboyma extent of positive size; only then
        ' is p shifted below.
        Dim flag_fut As Boolean = False
        If MaxMode Then
            If prFut IsNot Nothing Then
                Dim flag As Boolean = prFut.is_DF_ByX(rx, Dist(False), cL, cR)
                If flag Then flag_fut = prFut.GetDF > 0
            End If
            If prOboyma IsNot Nothing Then
                Dim flag As Boolean = prOboyma.is_DF_ByX(rx, Dist(False), cL, cR)
                If flag Then flag_fut = flag_fut Or prOboyma.ObSize.y > 0
            End If
        End If

        Dim R As Double = 0
        If flag_fut Then
            Dim DF As Double = 0
            ' For gravity lines, DF is the gap between the case half size and the pipe radius, and
            ' a positive oboyma size overrides prFut. Example: GetDF 800 and a 500 mm pipe give DF
            ' = 0.4 - 0.25 = 0.15.
            If MyTrassa.IsSamotek(False) Then
                If prFut IsNot Nothing Then DF = prFut.GetDF / 2000 - EDia
                If prOboyma IsNot Nothing Then
                    If prOboyma.ObSize.y > 0 Then
                        DF = prOboyma.ObSize.y / 2 - EDia
                    End If
                End If
            End If
            Dim ly As Double = 0
            If prFut IsNot Nothing AndAlso prFut.LY <> 0 Then
                If prFut.GetDF > 0 Then
                    ly = prFut.LY / 1000
                End If
            End If
            ' prOboyma's LY (halved) replaces prFut's LY when non-zero. prFut's LY counts only
            ' when its GetDF is positive.
            If prOboyma IsNot Nothing Then If prOboyma.LY <> 0 Then ly = prOboyma.LY / 2000
            If pr_kanaliz = False Then
                If MyTrassa.TypeComm = "Сеть электроснабжения от 110 кВ" Then
                    If prFut IsNot Nothing Then DF = prFut.GetDF / 2000 - EDia
                    ' For 110 kV, ly is ignored and DF comes from prFut when it is present.
                    p = res1.H1.H - DF
                Else
                    ' Example: H = 100, ly = 0.2, DF = 0.15 gives p = 100.05.
                    p = res1.H1.H + ly - DF
                End If
            End If
        End If
        ' Where p sits depends on the case. For gravity canalization p is the top ([p-2cDia, p]).
        ' For other gravity lines and 110 kV lines p is the bottom, and gravity lines also drop
        ' the bottom by ob. Otherwise p is the centre: with p = 100 and cDia = 0.25 the zone is
        ' 99.75 to 100.25.
        If MyTrassa.IsSamotek(False) Then
            If pr_kanaliz Then
                Return New piket(X, 0, New descrH(p - 2 * cDia + R, "не определен"), New descrH(p + R, "не определен"), Nothing, Nothing, "", False)
            Else
                Return New piket(X, 0, New descrH(p + R - ob, "не определен"), New descrH(p + 2 * cDia + R, "не определен"), Nothing, Nothing, "", False)
            End If
        Else
            If MyTrassa.TypeComm = "Сеть электроснабжения от 110 кВ" Then
                If flag_fut Then
                    Return New piket(X, 0, New descrH(p + R, "не определен"), New descrH(p + 2 * cDia + R, "не определен"), Nothing, Nothing, "", False)
                Else
                    Return New piket(X, 0, New descrH(p + R, "не определен"), New descrH(p + 2 * cDia + R, "не определен"), Nothing, Nothing, "", False)
                End If
            Else
                Return New piket(X, 0, New descrH(p - cDia + R, "не определен"), New descrH(p + cDia + R, "не определен"), Nothing, Nothing, "", False)
            End If
        End If

    End Function
    ''' <summary>
    ''' getH1/getH2 wrap the start and end H1 elevations with flag Not isKanal. getHt1/getHt2 wrap
    ''' the H2 elevations with True. Any exception, such as a missing AXE or elevation, yields
    ''' Nothing.
    ''' </summary>
    Private Function getH1() As Otmetka
        Try
            Return New Otmetka(Me.AXE.H1.H, Me.AXE.H1.type, Me.AXE.H1, Not isKanal)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Function getH2() As Otmetka
        Try
            Return New Otmetka(Me.AXE.base.H1.H, Me.AXE.base.H1.type, Me.AXE.base.H1, Not isKanal)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Function getHt1() As Otmetka
        Try
            Return New Otmetka(Me.AXE.H2.H, Me.AXE.H2.type, Me.AXE.H2, True)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Function getHt2() As Otmetka
        Try
            Return New Otmetka(Me.AXE.base.H2.H, Me.AXE.base.H2.type, Me.AXE.base.H2, True)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts the axis elevation to the trassa's elevation type: "низ" subtracts the project
    ''' radius and "верх" adds it, so H 50 with radius 0.3 gives 49.7 or 50.3. Any other type
    ''' returns the axis value, and right selects the segment end. On an exception the plain axis
    ''' value is returned.
    ''' </summary>
    Public Function GetVal_OtmetkaByType(ByVal right As Boolean) As Double
        Try
            With Me.MyTrassa
                Dim val As Double = Me.GetProjectRadius
                If .Type_Otm = "низ" Then
                    If right Then Return Me.AXE.base.H1.H - val Else Return Me.AXE.H1.H - val
                ElseIf .Type_Otm = "верх" Then
                    If right Then Return Me.AXE.base.H1.H + val Else Return Me.AXE.H1.H + val
                Else
                    If right Then Return Me.AXE.base.H1.H Else Return Me.AXE.H1.H
                End If
            End With
        Catch ex As Exception
            If right Then Return Me.AXE.base.H1.H Else Return Me.AXE.H1.H
        End Try
    End Function
    Public Function MidZal() As Double
        Return (Me.ZAL_L + Me.ZAL_R) / 2
    End Function

    ''' <summary>
    ''' Returns the greatest depth as text, "гл. &lt;depth minus diameter&gt; м R|B; &lt;x&gt; м;
    ''' &lt;axis elevation&gt;". DFc is the full diameter in metres. For example, a difference of
    ''' 2.0 with a 500 mm pipe prints 1.5.
    ''' </summary>
    Public Function MAX_GLUB() As String
        Dim p_xr, p_lr As Double
        Dim max_R_h As Double
        Dim max_h As Double
        Dim max_R_h_goriz As Double
        Dim c As Double = Me.MyTrassa.ms.x
        Dim DFc As Double = GetProjectDia(False) / 1000
        Dim max_pr_x As Double = -1
        max_h = 0 : max_R_h = 0 : max_R_h_goriz = 0
        ' First pass: at both ends of each red-profile segment, the profile elevation is compared
        ' with the axis elevation at that scaled x. Only positive differences can win, because
        ' max_h starts at 0. The winning x (scaled) and the axis elevation there are kept.
        For Each prRed As piket In AXE.RedProfLines
            Dim _x As Double = prRed.x
            Dim _xb As Double = prRed.base.x
            Dim H1, H2 As piket
            H1 = AXE.pGetCurrentH(_x / c, False)
            H2 = AXE.pGetCurrentH(_xb / c, False)
            p_xr = 0 : p_lr = 0
            If H1 IsNot Nothing Then p_xr = prRed.H1.H - H1.H1.H
            If H2 IsNot Nothing Then p_lr = prRed.base.H1.H - H2.H1.H
            Dim max As Double = System.Math.Max(p_xr, p_lr)
            If max > max_h Then
                max_R_h = max
                If H1 IsNot Nothing Then max_R_h_goriz = H1.H1.H
                Dim max_x As Double = _x
                If p_lr > p_xr Then
                    max_x = _xb
                    max_R_h_goriz = H2.H1.H
                End If
                max_pr_x = max_x / c
            End If
            ' max_h keeps the largest segment value so far, so the next segment is compared with it.
            max_h = System.Math.Max(max_h, max)
        Next
        Dim ax As New GLUBstclass
        ax.cleft = AXE.X
        Dim max_h_koef As Double = 0 : Dim max_koef As Double = 0 : Dim max_koef_goriz As Double = 0
        Dim RL_AXE As piket = Me.MyTrassa.RelefLines(0)
        ' Second pass: points of the first relief line whose scaled x lies between the axis start
        ' and end are collected. The enumeration stops at the first point past the end, and the
        ' last base point is added only when it ends exactly at the axis end.
        RL_AXE.Reset()
        Dim prL As New List(Of piket)
        Dim td As Double
        Do While RL_AXE.MoveNext
            td = RL_AXE.Current.x / c
            If td > AXE.base.x Then Exit Do
            If td >= AXE.X Then
                prL.Add(RL_AXE.Current)
            End If
        Loop
        If RL_AXE.Lastbase.x / c = AXE.base.x Then prL.Add(RL_AXE.Lastbase)
        For Each prRedKoef As piket In prL
            Dim p_max_r As Double = 0
            Dim H3 As piket
            H3 = AXE.pGetCurrentH(prRedKoef.x / c, False)
            ' Same comparison as the first pass. The winning scaled x is stored in ax.cleft, which
            ' the find predicate used below sees.
            If H3 IsNot Nothing Then p_max_r = prRedKoef.H1.H - H3.H1.H
            If p_max_r > max_h_koef Then
                max_koef = p_max_r
                max_koef_goriz = H3.H1.H
                ax.cleft = prRedKoef.x / c
            End If
            ' As in the red-profile loop, max_h_koef holds the running maximum.
            max_h_koef = System.Math.Max(max_h_koef, p_max_r)
        Next
        ' The red-profile result ("R") is used when some red-profile line matches ax.find, or when
        ' its maximum exceeds the relief maximum. Otherwise the relief result ("B") is returned.
        ' The two R formats differ only in spacing, which getParamGLUB strips.
        If max_pr_x <> -1 Then
            Dim Lred As List(Of piket) = AXE.RedProfLines.FindAll(AddressOf ax.find)
            Dim flagred As Boolean = Lred.Count > 0
            If flagred = False Then
                If max_R_h > max_koef Then
                    Return "гл. " & System.Math.Round(max_R_h - DFc, 2).ToString & " м R; " & max_pr_x.ToString & " м ;" & max_R_h_goriz.ToString
                End If
            Else
                Return "гл. " & System.Math.Round(max_R_h - DFc, 2).ToString & " м R; " & max_pr_x.ToString & " м; " & max_R_h_goriz.ToString
            End If
        End If
        Return "гл. " & System.Math.Round(max_koef - DFc, 2) & " м B; " & System.Math.Round(ax.cleft, 2) & " м; " & max_koef_goriz
    End Function
    ''' <summary>
    ''' Parses MaxGL in MAX_GLUB's format. "гл. 1.5 м R; 12 м; 100" becomes "1.5;12;100", giving
    ''' depth 1.5, x 12, h 100, type "R", and y = 100 + 1.5/2 = 100.75.
    ''' </summary>
    Public Function getParamGLUB() As piket
        Dim slc As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim st As String = MaxGL
        st = st.Replace("гл.", "")
        ' This removes every "м" character, not only the unit words, so the type letter and the
        ' numbers are what remain.
        st = st.Replace("м", "")
        Dim tp As String = IIf(st.IndexOf("R") <> -1, "R", "B")
        st = st.Replace(tp, "")
        st = st.Replace(" ", "")
        Dim values() As String = st.Split(";"c)
        For i As Integer = 0 To values.Length - 1
            values(i).Replace(".", ",").Replace(",", slc)
        Next
        Dim depth, f_val, h As Double
        ' CType converts with the current culture, so the text must use its decimal separator or
        ' the conversion throws.
        depth = CType(values(0), Double)
        f_val = CType(values(1), Double)
        h = CType(values(2), Double)
        Dim hy As Double = h + (depth / 2)
        Dim pr As New piket(f_val, hy, New descrH(h, "не определен"), New descrH(depth, "не определен"), Nothing, Nothing, "", False)
        pr.Name = tp
        Return pr
    End Function


#End Region
#Region "Редактируемые отметки"
    ''' <summary>
    ''' Минимальная отметка начала коммуникации в активной трассе
    ''' </summary>
    <DisplayName("Отметка 1")>
    <Description("Значение высоты отметки, в метрах и ее тип.")>
    <DynamicPropertyFilter("VisibleEH", "True")>
    <Category("Отметки")>
    Public Property EH1() As Otmetka
        Get
            ' Reading EH1 has a side effect. When a stored elevation is present, its Val is run
            ' through StdVal_SetHval and written into AXE.H1 with its type. The setter only stores
            ' the value, so AXE changes on the next read.
            If _EH1 IsNot Nothing Then
                If _EH1.medescrH IsNot Nothing Then
                    Dim val As Double = 0
                    Call StdVal_SetHval(_EH1.Val, val, True, True) : Me.AXE.H1 = New descrH(val, _EH1.oType)
                End If
            End If
            Return _EH1
        End Get
        Set(ByVal value As Otmetka)
            _EH1 = value
        End Set
    End Property
    ''' <summary>
    ''' Минимальная отметка шелыги в начале коммуникации в активной трассе
    ''' </summary>
    <DisplayName("Отм.тр. 1")>
    <Description("Значение высоты отметки, в метрах и ее тип.")>
    <DynamicPropertyFilter("VisibleEHt", "True")>
    <Category("Отметки")>
    Public Property EHt1() As Otmetka
        Get
            If _EHt1 IsNot Nothing Then
                If _EHt1.medescrH IsNot Nothing Then
                    Dim val As Double = 0
                    ' Same pattern as EH1, but the value goes to the axis start's second
                    ' elevation, AXE.H2.
                    Call StdVal_SetHval(_EHt1.Val, val, True, True) : Me.AXE.H2 = New descrH(val, _EHt1.oType)
                End If
            End If
            Return _EHt1
        End Get
        Set(ByVal value As Otmetka)
            _EHt1 = value
        End Set
    End Property
    ''' <summary>
    ''' Максимальная отметка начала коммуникации в активной трассе
    ''' </summary>
    <DisplayName("Отметка 2")>
    <Description("Значение высоты отметки, в метрах и ее тип.")>
    <DynamicPropertyFilter("VisibleEH", "True")>
    <Category("Отметки")>
    Public Property EH2() As Otmetka
        Get
            If _EH2 IsNot Nothing Then
                If _EH2.medescrH IsNot Nothing Then
                    Dim val As Double = 0
                    ' Same pattern as EH1, but the value goes to the axis end, AXE.base.H1.
                    Call StdVal_SetHval(_EH2.Val, val, True, True) : Me.AXE.base.H1 = New descrH(val, _EH2.oType)
                End If
            End If
            Return _EH2
        End Get
        Set(ByVal value As Otmetka)
            _EH2 = value
        End Set
    End Property
    ''' <summary>
    ''' Максимальная отметка шелыги в начале коммуникации в активной трассе
    ''' </summary>
    <DisplayName("Отм.тр. 2")>
    <Description("Значение высоты отметки, в метрах и ее тип.")>
    <Category("Отметки")>
    <DynamicPropertyFilter("VisibleEHt", "True")>
    Public Property EHt2() As Otmetka
        Get
            If _EHt2 IsNot Nothing Then
                If _EHt2.medescrH IsNot Nothing Then
                    Dim val As Double = 0
                    ' Same pattern as EH1, but the value goes to AXE.base.H2.
                    Call StdVal_SetHval(_EHt2.Val, val, True, True) : Me.AXE.base.H2 = New descrH(val, _EHt2.oType)
                End If
            End If
            Return _EHt2
        End Get
        Set(ByVal value As Otmetka)
            _EHt2 = value
        End Set
    End Property
#End Region
#Region "Отметки из AutoCAD"
    <DisplayName("Отметка 1")>
    <Description("Значение высоты отметки, в метрах и ее тип, взятые с чертежа.")>
    <DynamicPropertyFilter("VisibleH", "True")>
    <Category("Отметки")>
    Public ReadOnly Property H1() As String
        Get
            Try
                ' Shows the start elevation formatted "#.00" plus its type. Any failure, such as a
                ' missing AXE or elevation, shows "нет значения".
                Return AXE.H1.FH(True, "#.00") & " " & AXE.H1.type
            Catch ex As Exception
                Return "нет значения"
            End Try
        End Get
    End Property
    <DisplayName("Отметка 2")>
    <Description("Значение высоты отметки, в метрах и ее тип, взятые с чертежа.")>
    <DynamicPropertyFilter("VisibleH", "True")>
    <Category("Отметки")>
    Public ReadOnly Property H2() As String
        Get
            Try
                Return AXE.base.H1.FH(True, "#.00") & " " & AXE.base.H1.type
            Catch ex As Exception
                Return "нет значения"
            End Try
        End Get
    End Property
    <DisplayName("Отм.тр. 1")>
    <Description("Значение высоты отметки, в метрах и ее тип выбранные с чертежа.")>
    <DynamicPropertyFilter("VisibleHt", "True")>
    <Category("Отметки")>
    Public ReadOnly Property H1t() As String
        Get
            Try
                Return AXE.H2.FH(True, "#.00") & " " & AXE.H2.type
            Catch ex As Exception
                Return "нет значения"
            End Try
        End Get
    End Property

    <DisplayName("Отм.тр. 2")>
    <Description("Значение высоты отметки, в метрах и ее тип выбранные с чертежа.")>
    <DynamicPropertyFilter("VisibleHt", "True")>
    <Category("Отметки")>
    Public ReadOnly Property H2t() As String
        Get
            Try
                Return AXE.base.H2.FH(True, "#.00") & " " & AXE.base.H2.type
            Catch ex As Exception
                Return "нет значения"
            End Try
        End Get
    End Property
#End Region


#Region "Проверка на принадлежность к плите или теплоизоляции"

    ''' <summary>
    ''' True when both a plate and insulation exist and either insulation edge lies within a plate
    ''' span [edge, edge + WP/1000), or both insulation edges lie left of the plate edges. Example:
    ''' LXP = 2 and WP = 500 give the span 2 to 2.5, so lx = 2.3 returns True.
    ''' </summary>
    Public Function IsDwnTp() As Boolean
        If Me.Plita IsNot Nothing And Me.TpIzo IsNot Nothing Then
            Dim lx, rx, LXP, RXP As Double
            StdVal_SetHval(Me.TpIzo.LX, lx, False, True)
            StdVal_SetHval(Me.TpIzo.RX, rx, False, True)
            StdVal_SetHval(Me.Plita.Edit_LX, LXP, False, True)
            StdVal_SetHval(Me.Plita.Edit_RX, RXP, False, True)
            If (lx >= LXP And lx < LXP + Me.Plita.WP / 1000) Or (rx >= RXP And rx < RXP + Me.Plita.WP / 1000) = True Or (rx < RXP And lx < LXP) Then
                Return True
            End If
        End If
        Return False
    End Function

#End Region

#Region "Секция круглого сечения"

    ''' <summary>
    ''' Cached section object, filled by GetSecObj.
    ''' </summary>
    <Browsable(False)>
    Public Property GETSEC As psm_uni_Sec.psm_Universal_Sec

    Public Function GetSecNum(ByVal secs As List(Of psm_knl.psm_uni_Sec.psm_Universal_Sec)) As String
        ' GetSecObj may create and cache a section as a side effect of this call.
        Dim tsec As psm_knl.psm_uni_Sec.psm_Universal_Sec = Me.GetSecObj
        If tsec IsNot Nothing And secs IsNot Nothing Then
            Dim ind As Integer = secs.FindIndex(Function(x) x.Equals(tsec))
            ' The 1-based position is returned twice, so a match at index 2 gives "3-3". No match
            ' or no list gives "0-0".
            If ind <> -1 Then Return (ind + 1).ToString & "-" & (ind + 1).ToString
        End If
        Return "0-0"
    End Function

    ''' <summary>
    ''' если секция не создана то будет создана
    ''' </summary>
    Public Function GetSecObj() As psm_uni_Sec.psm_Universal_Sec
        ' For lines other than heating networks ("Теплосеть"), the cached section is reused, or a
        ' new one is built. That new section has one pipe whose EDIT_DIAMETR is
        ' "diameter:SelectSWmetrs", and it is cached. For heating networks the cache is ignored
        ' and reset on every call to the start section, or failing that to the trassa's default
        ' section.
        If Me.GETSEC IsNot Nothing And Me.MyTrassa.TypeComm <> "Теплосеть" Then
            Return Me.GETSEC
        Else
            If Me.MyTrassa.TypeComm <> "Теплосеть" Then
                Dim pr As New psm_uni_Sec.psm_Universal_Sec
                If pr.Truba1 Is Nothing Then pr.Truba1 = New psm_uni_Sec.SecTruba()
                pr.Truba1.EDIT_DIAMETR = Me.Dia_project.ToString & ":" & Me.SelectSWmetrs
                Me.GETSEC = pr
                Return pr
            Else
                If Me._prSecSt IsNot Nothing Then
                    Me.GETSEC = Me.prSecSt
                    Return Me.prSecSt
                Else
                    Me.GETSEC = Me.MyTrassa.prdefSec
                    Return Me.MyTrassa.prdefSec
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Plan width in metres from the start section, else from the default section, else 0.
    ''' GetPlanRegion uses half of it as its default half-width.
    ''' </summary>
    Public Function trnW() As Double
        If Me._prSecSt IsNot Nothing Then
            Return Me.prsecSt.PLAN_W(False) / 1000
        Else
            With Me.MyTrassa
                If .prdefSec IsNot Nothing Then Return .prdefSec.PLAN_W(False) / 1000
            End With
        End If
        Return 0
    End Function

    Public Function GabaritW() As Integer
        With Me.MyTrassa
            If .TypeComm = "Теплосеть" Then
                If Me._prSecSt IsNot Nothing Then
                    ' Heating networks return the section plan width in its own units (mm), not
                    ' metres as trnW does.
                    Return Me.prsecSt.PLAN_W(False)
                Else
                    If .prdefSec IsNot Nothing Then Return .prdefSec.PLAN_W(False)
                End If
                Return 0
            Else
                ' Other lines add pipes side by side: one diameter plus, for each gap, the gap and
                ' another diameter. d = 200 with gaps {100, 150} gives 200 + 300 + 350 = 850.
                Dim d As Integer, k As Double
                d = Me.GetProjectDia(False)
                If Me.dists IsNot Nothing Then
                    k = d
                    For Each idist As Integer In Me.dists
                        k += idist + d
                    Next
                    Return CInt(k)
                End If
                Return d
            End If
        End With
    End Function
#End Region
#Region "Расчет расстояния до оси"
    Public Function Get_Dist_AXE(NumRightTrb As Integer) As Integer
        Dim sec As psm_uni_Sec.psm_Universal_Sec = GetSecObj()
        If sec IsNot Nothing Then
            Dim RTrb As psm_uni_Sec.SecTruba() = sec.GetArrayTrub
            ' NumRightTrb indexes the section's pipe array from 0. With no section, Nothing
            ' becomes 0 for this Integer result.
            Return RTrb(NumRightTrb).DIST_AXE.Left
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Отмечаем что это продолжение активной трассы по точкам
    ''' </summary>
    ''' <param name="n">длина продолжения активной трассы</param>
    Public Function LenLine(ByVal p1 As piket, ByVal p2 As piket, ByVal n As Integer) As piket
        ' Extends segment p1–p2 by n at both ends along its direction. The result is a two-point
        ' chain, with the start point pushed back and the end point pushed forward.
        Dim fi As Double = 0
        Try
            fi = Math.Atan2(p2.y - p1.y, p2.x - p1.x)
        Catch
        End Try
        Dim l As New piket(p1.x - n * Math.Cos(fi), p1.y - n * Math.Sin(fi), Nothing, Nothing, Nothing, Nothing, "", False)
        l.Add(New piket(p2.x + n * Math.Cos(fi), p2.y + n * Math.Sin(fi), Nothing, Nothing, Nothing, Nothing, "", False))
        Return l
    End Function


    Public Function GetPlanRegionW(ByVal W As Double) As piket
        ' Builds a closed five-point rectangle around the axis plan segment, lengthened by W at
        ' each end and W wide on each side. The direction is whatever angle psm_User.functions.a
        ' currently holds, not the segment's own bearing, so that angle must already be set by the
        ' caller's context.
        Dim ax As piket = Me.AXE.PlanSegment
        If ax Is Nothing Then Return Nothing
        With ax
            Dim p1 As New piket(.x - W * Math.Cos(psm_User.functions.a), .y - W * Math.Sin(psm_User.functions.a), Nothing, Nothing, Nothing, Nothing, "", False)
            Dim p2 As New piket(.base.x + W * Math.Cos(psm_User.functions.a), .base.y + W * Math.Sin(psm_User.functions.a), Nothing, Nothing, Nothing, Nothing, "", False)
            Dim pr As New piket(p1.x + W * Math.Cos(psm_User.functions.a + Math.PI / 2), p1.y + W * Math.Sin(psm_User.functions.a + Math.PI / 2), Nothing, Nothing, Nothing, Nothing, "", False)
            pr.Add(New piket(p1.x + W * Math.Cos(psm_User.functions.a - Math.PI / 2), p1.y + W * Math.Sin(psm_User.functions.a - Math.PI / 2), Nothing, Nothing, Nothing, Nothing, "", False))
            pr.Add(New piket(p2.x + W * Math.Cos(psm_User.functions.a - Math.PI / 2), p2.y + W * Math.Sin(psm_User.functions.a - Math.PI / 2), Nothing, Nothing, Nothing, Nothing, "", False))
            pr.Add(New piket(p2.x + W * Math.Cos(psm_User.functions.a + Math.PI / 2), p2.y + W * Math.Sin(psm_User.functions.a + Math.PI / 2), Nothing, Nothing, Nothing, Nothing, "", False))
            pr.Add(New piket(pr.X, pr.Y, Nothing, Nothing, Nothing, Nothing, "", False))
            Return pr
        End With
    End Function

    Public Function GetPlanRegionW_by_LN(ByVal LN As piket, ByVal W As Double) As piket
        ' Same rectangle as GetPlanRegionW, but around the given LN segment; it also relies on
        ' psm_User.functions.a for the direction.
        With LN
            Dim p1 As New piket(.x - W * Math.Cos(psm_User.functions.a), .y - W * Math.Sin(psm_User.functions.a), Nothing, Nothing, Nothing, Nothing, "", False)
            Dim p2 As New piket(.base.x + W * Math.Cos(psm_User.functions.a), .base.y + W * Math.Sin(psm_User.functions.a), Nothing, Nothing, Nothing, Nothing, "", False)
            Dim pr As New piket(p1.x + W * Math.Cos(psm_User.functions.a + Math.PI / 2), p1.y + W * Math.Sin(psm_User.functions.a + Math.PI / 2), Nothing, Nothing, Nothing, Nothing, "", False)
            pr.Add(New piket(p1.x + W * Math.Cos(psm_User.functions.a - Math.PI / 2), p1.y + W * Math.Sin(psm_User.functions.a - Math.PI / 2), Nothing, Nothing, Nothing, Nothing, "", False))
            pr.Add(New piket(p2.x + W * Math.Cos(psm_User.functions.a - Math.PI / 2), p2.y + W * Math.Sin(psm_User.functions.a - Math.PI / 2), Nothing, Nothing, Nothing, Nothing, "", False))
            pr.Add(New piket(p2.x + W * Math.Cos(psm_User.functions.a + Math.PI / 2), p2.y + W * Math.Sin(psm_User.functions.a + Math.PI / 2), Nothing, Nothing, Nothing, Nothing, "", False))
            pr.Add(New piket(pr.X, pr.Y, Nothing, Nothing, Nothing, Nothing, "", False))
            Return pr
        End With
    End Function


    ''' <summary>
    ''' The angle comes from the segment itself, and w defaults to half of trnW. When ml &gt; 0, the
    ''' ends are pushed out by ml first. Example: segment (0,0)-(10,0), w = 0.5, ml = 0 gives
    ''' (0,0.5), (0,-0.5), (10,-0.5), (10,0.5), back to (0,0.5).
    ''' </summary>
    Public Function GetPlanRegion(ByVal p As piket, ByVal ml As Integer, Optional ByVal w As Double = 0) As piket
        Dim a, d As Double
        Dim ax As piket = Me.AXE.PlanSegment
        If ax Is Nothing Then Return Nothing
        a = 0
        If w = 0 Then
            w = Me.trnW / 2
        End If
        d = Math.PI / 2
        With ax
            Try
                a = Math.Atan2(.base.y - .y, .base.x - .x)
            Catch ex As Exception
            End Try
            If ml > 0 Then
                Dim v As New piket(.X - ml * Math.Cos(a), .Y - ml * Math.Sin(a), Nothing, Nothing, Nothing, Nothing, "", False)
                Dim pmatrix As New piket(.base.X + ml * Math.Cos(a), .base.Y + ml * Math.Sin(a), Nothing, Nothing, Nothing, Nothing, "", False)
                Dim res As New piket(v.X + w * Math.Cos(a + d), v.Y + w * Math.Sin(a + d), Nothing, Nothing, Nothing, Nothing, "", False)
                res.Add(New piket(v.X + w * Math.Cos(a - d), v.Y + w * Math.Sin(a - d), Nothing, Nothing, Nothing, Nothing, "", False))
                res.Add(New piket(pmatrix.X + w * Math.Cos(a - d), pmatrix.Y + w * Math.Sin(a - d), Nothing, Nothing, Nothing, Nothing, "", False))
                res.Add(New piket(pmatrix.X + w * Math.Cos(a + d), pmatrix.Y + w * Math.Sin(a + d), Nothing, Nothing, Nothing, Nothing, "", False))
                res.Add(New piket(res.X, res.Y, Nothing, Nothing, Nothing, Nothing, "", False))
                Return res
            Else
                Dim res As New piket(.X + w * Math.Cos(a + d), .Y + w * Math.Sin(a + d), Nothing, Nothing, Nothing, Nothing, "", False)
                res.Add(New piket(.X + w * Math.Cos(a - d), .Y + w * Math.Sin(a - d), Nothing, Nothing, Nothing, Nothing, "", False))
                res.Add(New piket(.base.X + w * Math.Cos(a - d), .base.Y + w * Math.Sin(a - d), Nothing, Nothing, Nothing, Nothing, "", False))
                res.Add(New piket(.base.X + w * Math.Cos(a + d), .base.Y + w * Math.Sin(a + d), Nothing, Nothing, Nothing, Nothing, "", False))
                res.Add(New piket(res.X, res.Y, Nothing, Nothing, Nothing, Nothing, "", False))
                Return res
            End If
        End With
    End Function


#End Region


End Class
End Namespace
