' Holds the editable settings of a control pipe and valve assembly attached to a Communic object,
' and draws them on a profile drawing through Fmain_ using the owner's axis, trassa x scale and
' casing data. ControlTruba reaches its owner only through _MyObj, which is excluded from XML and
' must be set by the constructor, SetMyObj or Ctrb_Draw before offset syncing, height calculation
' or drawing can do anything. The left and right offsets are kept complementary against the
' owner's axis length whenever either one is read or written. DrawAsKran and Ctrb_Draw swallow
' every exception, and GetLenH returns 0.0, so a missing owner or failed lookup gives no drawing
' rather than an error. Info_V, Privazka and DataMareialLotok are small data holders; the
' structure sums rounded material quantities.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Math
Imports System.ComponentModel
Imports obmevel.psm_knl.sys_prFilter
Imports System.Xml.Serialization

Namespace psm_Kernel

    ''' <summary>
    ''' ExpandableObjectConverter lets a property grid show this object as a nested, expandable node
    ''' under its owner.
    ''' </summary>
    <Serializable(),
  TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    Public Class ControlTruba

        Inherits sys_filter_propertyBase

        ''' <summary>
        ''' Offsets in mm from the left and right ends of the owner's axis; SetValue2 keeps their
        ''' sum equal to the axis length whenever a value falls within it.
        ''' </summary>
        Private _posX1 As Integer
        Private _posX2 As Integer

        ''' <summary>
        ''' ссылка на объект 
        ''' </summary>
        ''' <remarks></remarks>
        <XmlIgnore()>
        Public _MyObj As Communic
        
        ''' <summary>
        ''' диаметр трубы
        ''' </summary>
        ''' <remarks></remarks>
        Private _cntDia As Integer = 57

        ''' <summary>
        ''' Both start as Nothing; their getters replace Nothing or empty with a default and store
        ''' it, so the first read also changes the field.
        ''' </summary>
        Private _Show As String
        Private _KranMode As String
        ''' <summary>
        ''' Defaults are one valve, 200 mm of pipe before it, 400 mm after it and no shift; the
        ''' setters below reject out-of-range values silently, keeping these.
        ''' </summary>
        Private _KranCount As Integer = 1
        Private _KranTrbLen As Integer = 200
        Private _KranTrbLen2 As Integer = 400
        Private _KranSdvig As Integer = 0


        ''' <summary>
        ''' XmlSerializer requires a public parameterless constructor; an instance made this way has
        ''' no owner until SetMyObj is called, so offsets are not synced and nothing is drawn.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Конструктор
        ''' </summary>
        ''' <param name="MyObj">ссылка на объект</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal MyObj As Communic)
            _MyObj = MyObj
        End Sub

        ''' <summary>
        ''' устанавливаем ссылку на объект
        ''' </summary>
        ''' <param name="Obj"></param>
        ''' <remarks></remarks>
        Public Sub SetMyObj(ByVal Obj As Communic)
            ' Later offset reads recompute the partner offset against the new owner's axis length.
            _MyObj = Obj
        End Sub

        <DisplayName("Диаметр, мм"),
        Description("Диаметр трубы, мм.")> Public Property DIA() As Integer
            Get
                Return _cntDia
            End Get
            Set(ByVal Value As Integer)
                ' Stored in mm with no range check; Ctrb_Draw passes it unchanged to
                ' draw_gnb_control_trubka.
                _cntDia = Value
            End Set
        End Property

        <DisplayName("отступ слева"),
        Description("Отступ слева от края участка, мм.")> Public Property posX1() As Integer
            Get
                ' Reading also rewrites _posX2 as axis length minus _posX1, so the pair stays
                ' complementary even after the axis length changes.
                SetValue2(_posX1, _posX2)
                Return _posX1
            End Get
            Set(ByVal Value As Integer)
                _posX1 = Value
                ' The value is stored even when it exceeds the axis length; only the partner is
                ' then left unchanged. Example: an axis length of 12.5 gives ml = 12500, and posX1
                ' = 3000 sets _posX2 = 9500.
                SetValue2(Value, _posX2)
            End Set
        End Property

        <DisplayName("отступ справа"),
         Description("Отступ справа от края участка, мм.")> Public Property posX2() As Integer
            Get
                ' Mirror of posX1: reading recomputes _posX1 from _posX2, so whichever offset is
                ' read last decides the pair when both are stale.
                SetValue2(_posX2, _posX1)
                Return _posX2
            End Get
            Set(ByVal Value As Integer)
                _posX2 = Value
                SetValue2(Value, _posX1)
            End Set
        End Property

        <DisplayName("Показать"),
       Description("Показывать объект на чертеже профиля"),
       TypeConverter(GetType(DynamicPropertyList))>
        Public Property ShowObj() As String
            Get
                ' Nothing or empty falls back to the default option and is written back to the
                ' field.
                If _Show Is Nothing Then _Show = "Нет"
                If _Show = "" Then _Show = "Нет"
                Return _Show
            End Get
            Set(ByVal Value As String)
                _Show = Value
            End Set
        End Property
      
        <DisplayName("Разместить"),
       Description("Способ размещения объекта"),
       TypeConverter(GetType(DynamicPropertyList))>
        Public Property KranMode() As String
            Get
                If _KranMode Is Nothing Then _KranMode = "снизу"
                If _KranMode = "" Then _KranMode = "снизу"
                Return _KranMode
            End Get
            Set(ByVal Value As String)
                _KranMode = Value
            End Set
        End Property

        <DisplayName("Количество"),
       Description("Количество объектов")> Public Property KranCount() As Integer
            Get
                Return _KranCount
            End Get
            Set(ByVal Value As Integer)
                ' Accepts -3 to 3 including 0; in DrawAsKran the sign sets the side on which extra
                ' valves are placed and the magnitude sets their number. Any other value is
                ' ignored without error.
                If Value >= -3 And Value <= 3 Then _KranCount = Value
            End Set
        End Property

        <DisplayName("Длина 1"),
       Description("Длина трубы до крана, мм.")> Public Property KranTrbLen() As Integer
            Get
                Return _KranTrbLen
            End Get
            Set(ByVal Value As Integer)
                ' Zero or negative lengths are ignored, keeping the previous value.
                If Value > 0 Then _KranTrbLen = Value
            End Set
        End Property

        <DisplayName("Длина 2"),
       Description("Длина трубы после крана, мм.")> Public Property KranTrbLen2() As Integer
            Get
                Return _KranTrbLen2
            End Get
            Set(ByVal Value As Integer)
                If Value > 0 Then _KranTrbLen2 = Value
            End Set
        End Property

        <DisplayName("Смещение"),
       Description("Смещение трубы от места врезки, мм.")> Public Property KranSdvig() As Integer
            Get
                Return _KranSdvig
            End Get
            Set(ByVal Value As Integer)
                ' Read by DrawAsKran only in the "сверху вниз" mode, where the riser is shifted
                ' sideways by KranSdvig/1000 times the trassa x scale.
                _KranSdvig = Value
            End Set
        End Property


        ''' <summary>
        ''' Sets setval to the axis length in mm minus val, but only when an owner exists and val
        ''' lies in 0..ml. AXE.Len is multiplied by 1000 and converted with CInt, which rounds, so
        ''' 12.3456 gives 12346.
        ''' </summary>
        Private Sub SetValue2(ByVal val As Integer, ByRef setval As Integer)
            If _MyObj IsNot Nothing Then
                Dim ml As Integer = CInt(CDbl(_MyObj.AXE.Len(Nothing)) * 1000)
                If val >= 0 And val <= ml Then setval = ml - val
            End If
        End Sub

        ''' <summary>
        ''' Returns the absolute vertical gap between ground and the top of the casing (axis height
        ''' plus half of GetDF()/1000) at posX1, or 0.0 when anything fails, including an unset
        ''' _MyObj.
        ''' </summary>
        Public Function GetLenH() As Double
            ' получаем длинну клапана
            Try
                Dim h0 = 0.0
                Dim h1 = 0.0
                Dim ddH = 0.0

                With _MyObj
                    Dim Kp_x = .MyTrassa.ms.x
                    Dim DH = 0
                    ' DH shifts the point by prFut.LX, or by -prFut.RX when the base height is
                    ' above the axis height; if prFut cannot be read, DH keeps its value so far
                    ' and the calculation goes on.
                    Try
                        DH = .prFut.LX
                        If .AXE.base.H1.H > .AXE.H1.H Then DH = -.prFut.RX
                    Catch ex As Exception

                    End Try

                    ' Offsets are in mm and divided by 1000 to reach axis units, e.g. AXE.x = 100,
                    ' posX1 = 2500 and DH = 500 give myPk = 103.
                    Dim myPk = _MyObj.AXE.x + (_posX1 + DH) / 1000
                    h0 = _MyObj.MyTrassa.GetRedZem(myPk)
                    ' GetRedZem signals missing ground data by returning HErrVAl(); the first
                    ' relief line is then queried instead, at myPk multiplied by the trassa x
                    ' scale.
                    If h0 = HErrVAl() Then
                        h0 = _MyObj.MyTrassa.RelefLines(0).pGetCurrentH(myPk * Kp_x, False).H1.H
                    End If
                    h1 = _MyObj.AXE.pGetCurrentH(myPk, False).H1.H + _MyObj.prFut.GetDF() / 2000
                    Dim rad As Integer = 0
                    Dim XS = {(myPk - rad / 2000) * Kp_x, (myPk + rad / 2000) * Kp_x}
                    ddH = Abs(h0 - h1)
                End With
                Return ddH

            Catch ex As Exception
                Return 0.0
            End Try
        End Function


        ''' <summary>
        ''' Draws one valve symbol centred at ox with half-width wk: horizontal lines at r+Ht and
        ''' r+Ht+Hk from H plus the two diagonals between them, forming a bow-tie. km of 1 or -1
        ''' sets whether it extends above or below H; nothing is drawn when Fmain_ is Nothing.
        ''' </summary>
        Public Sub OneKran(gr As Graphics, ByVal ox As Double, ByVal wk As Double, ByVal km As Double, ByVal r As Double, ByVal H As Double, ByVal Ht As Double, ByVal Hk As Double)
            If Fmain_ IsNot Nothing Then
                Fmain_._DrawLine(ox - wk, H + km * (r + Ht), ox + wk, H + km * (r + Ht), 0, gr)
                Fmain_._DrawLine(ox - wk, H + km * (r + Ht + Hk), ox + wk, H + km * (r + Ht + Hk), 0, gr)
                Fmain_._DrawLine(ox - wk, H + km * (r + Ht), ox + wk, H + km * (r + Ht + Hk), 0, gr)
                Fmain_._DrawLine(ox - wk, H + km * (r + Ht + Hk), ox + wk, H + km * (r + Ht), 0, gr)
            End If
        End Sub
        ''' <summary>
        ''' Рисуем кран-крестовину
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub DrawAsKran(gr As Graphics, isTPS As Boolean)
            Try
                Dim Kx = _MyObj.MyTrassa.ms.x
                Dim rObj = _MyObj
                ' Half the project diameter divided by 1000, so a value of 530 gives R = 0.265.
                Dim R = rObj.GetProjectDia(False) / 2000

                Dim start_p = rObj.AXE.x + _posX1 / 1000
                If isTPS Then
                    ' участок сверху вниз
                    Dim leftline As Double = IIf(KranMode = "сверху вниз", _KranSdvig / 1000 * Kx, 0)

                    ' Symbol sizes are fixed fractions of hGab: H1 = 0.25 is the valve body
                    ' height, Hk = 0.2 the arrowhead length, Ht = 0.04 its half-width and ht2 =
                    ' 0.1 the valve half-width.
                    Dim hGab = 0.5 '  габаритная высота крестовины
                    Dim H1 = 0.5 * hGab ' растояние до начала основной высоты крестовины
                    Dim H2 = KranTrbLen / 1000 ' далина верхней трубы
                    Dim H22 = KranTrbLen2 / 1000 ' длина нижней трубы
                    Dim Hk = 0.4 * hGab ' "высота" крестовины
                    Dim Ht = 0.08 * hGab ' "Ширина" крестовины 
                    Dim ht2 = 0.2 * hGab ' "Ширина" крестовины 

                    ' Only "сверху" draws upward with km = 1; "снизу" and "сверху вниз" both give
                    ' km = -1, mirroring every vertical offset below H.
                    Dim km As Integer = IIf(KranMode = "сверху", 1, -1)

                    Dim H = rObj.AXE.pGetCurrentH(start_p, False).H1.H

                    ' Scaled by Kx only after H is read, because pGetCurrentH is queried with the
                    ' unscaled position.
                    start_p = start_p * Kx
                    ' With a shift, draws a jog: a horizontal run 0.2 beyond the pipe surface from
                    ' the insertion point to the shifted point, a vertical at the shifted point
                    ' and a short stub at the insertion point; the riser then starts from the
                    ' shifted point.
                    If leftline <> 0 Then
                        If Fmain_ IsNot Nothing Then
                            Fmain_._DrawLine(start_p, H - km * (R + 0.2), start_p + leftline, H - km * (R + 0.2), 0, gr)
                            Fmain_._DrawLine(start_p + leftline, H + km * R, start_p + leftline, H - km * (R + 0.2), 0, gr)
                            Fmain_._DrawLine(start_p, H - km * R, start_p, H - km * (R + 0.2), 0, gr)
                        End If
                    End If
                    start_p = start_p + leftline
                    ' Riser from the pipe surface at R out to the first valve, KranTrbLen/1000
                    ' long.
                    If Fmain_ IsNot Nothing Then
                        Fmain_._DrawLine(start_p, H + km * R, start_p, H + km * (R + H2), 0, gr)
                    End If


                    ' Sign of KranCount as ±1, or 0 when it is zero. Example: KranCount = -3 gives Wk = -0.25 and nLast
                    ' = 2, so valves sit at start_p, start_p-0.25 and start_p-0.5.
                    Dim Kr As Integer = Sign(KranCount)
                    ' Valves are spaced 0.25 apart along x, each body spanning R+H2 to R+H2+H1.
                    ' With KranCount = 0, nLast is -1 and no valve is drawn, yet the stub and
                    ' outlet pipe below are still drawn.
                    Dim Wk = Kr * 0.25
                    Dim wt = 0.1
                    Dim nLast As Integer = Abs(KranCount) - 1
                    For i = 0 To nLast
                        OneKran(gr, start_p + i * Wk, ht2, km, R, H, H2, H1)
                        ' Each extra valve is tied back to the riser by a horizontal bar wt below
                        ' its body, with short stubs below and above the body.
                        If i > 0 Then
                            If Fmain_ IsNot Nothing Then
                                Fmain_._DrawLine(start_p, H + km * (R + H2 - wt), start_p + i * Wk, H + km * (R + H2 - wt), 0, gr)
                                Fmain_._DrawLine(start_p + i * Wk, H + km * (R + H2), start_p + i * Wk, H + km * (R + H2 - wt), 0, gr)
                                Fmain_._DrawLine(start_p + i * Wk, H + km * (R + H2 + H1), start_p + i * Wk, H + km * (R + H2 + H1 + wt), 0, gr)
                            End If
                        End If
                    Next
                    If Fmain_ IsNot Nothing Then
                        Fmain_._DrawLine(start_p, H + km * (R + H2 + H1), start_p, H + km * (R + H2 + H1 + wt), 0, gr)
                    End If

                    ' In "сверху вниз" mode the line at the stub tops is carried on to AXE.base.x,
                    ' or to AXE.x when KranCount is negative, both scaled by Kx.
                    If KranMode = "сверху вниз" Then
                        Dim lx0 = rObj.AXE.base.x * Kx
                        If KranCount < 0 Then lx0 = rObj.AXE.x * Kx
                        If Fmain_ IsNot Nothing Then
                            Fmain_._DrawLine(start_p, H + km * (R + H2 + H1 + wt), lx0, H + km * (R + H2 + H1 + wt), 0, gr)
                        End If
                    End If

                    ' The outlet pipe starts at the last valve, runs KranTrbLen2/1000 further and
                    ' ends in an arrowhead whose two strokes meet at its far end.
                    start_p = start_p + nLast * Wk
                    If Fmain_ IsNot Nothing Then
                        Fmain_._DrawLine(start_p, H + km * (R + H2 + H1), start_p, H + km * (R + H2 + H1 + H22), 0, gr)
                        Fmain_._DrawLine(start_p - Ht, H + km * (R + H2 + H1 + H22 - Hk), start_p, H + km * (R + H2 + H1 + H22), 0, gr)
                        Fmain_._DrawLine(start_p + Ht, H + km * (R + H2 + H1 + H22 - Hk), start_p, H + km * (R + H2 + H1 + H22), 0, gr)
                    End If

                Else
                    ' участок снизу вверх
                    Dim hz1 = 0.0
                    Dim hz2 = 0.0
                    ' This branch draws the valve across the pipe itself: a 2R-wide shape centred
                    ' on start_p, with R divided by Kx to convert back to axis units.
                    Dim p1 = (start_p - R / Kx)
                    Dim p2 = (start_p + R / Kx)
                    ' At posX1 = 0 the point p1 lies left of AXE.x, so its height is extrapolated
                    ' from the slope toward start_p + R/Kx; e.g. hz1 = 10 and hz2 = 10.2 give hz1
                    ' = 9.8.
                    If _posX1 = 0 Then
                        hz1 = _MyObj.AXE.pGetCurrentH(start_p, False).H1.H
                        hz2 = _MyObj.AXE.pGetCurrentH(start_p + R / Kx, False).H1.H
                        hz1 = hz1 - (hz2 - hz1)
                    Else
                        hz1 = _MyObj.AXE.pGetCurrentH(p1, False).H1.H
                        hz2 = _MyObj.AXE.pGetCurrentH(p2, False).H1.H
                    End If
                    ' Corners run p1 top, p1 bottom, p2 top, p2 bottom, so the segments between
                    ' the two verticals cross as diagonals, the same bow-tie as OneKran.
                    Dim pts = {New piket(p1 * Kx, hz1 + R, Nothing, Nothing, Nothing, Nothing, "", False),
                               New piket(p1 * Kx, hz1 - R, Nothing, Nothing, Nothing, Nothing, "", False),
                               New piket(p2 * Kx, hz2 - R, Nothing, Nothing, Nothing, Nothing, "", False),
                               New piket(p2 * Kx, hz2 + R, Nothing, Nothing, Nothing, Nothing, "", False)}
                    ' pts(0) serves as the polyline head, and the other corners are added to it in
                    ' the order 1, 3, 2.
                    Dim pol As piket = pts(0)
                    pol.Add(pts(1))
                    pol.Add(pts(3))
                    pol.Add(pts(2))

                    If Fmain_ IsNot Nothing Then
                        Fmain_._DrawPolyLine(pol, 0, gr, True)
                    End If
                End If


            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Рисуем контрольную трубку: от верха футляра в точке posX1 (со сдвигом LX/RX, как в
        ''' GetLenH) до земли.
        ''' </summary>
        Public Sub Ctrb_Draw(gr As Graphics, trb As Communic)
            Try
                ' Rebinds _MyObj to trb, so later offset syncing, GetLenH and DrawAsKran also use
                ' this owner.
                _MyObj = trb
                Dim DH = 0
                Try
                    DH = trb.prFut.LX
                    If trb.AXE.base.H1.H > trb.AXE.H1.H Then DH = -trb.prFut.RX
                Catch ex As Exception
                End Try
                Dim myPk = trb.AXE.x + (_posX1 + DH) / 1000
                Dim h1 = trb.AXE.pGetCurrentH(myPk, False).H1.H + trb.prFut.GetDF() / 2000
                ' The casing-top point is passed at the unscaled picket myPk, together with
                ' _cntDia as given.
                Trassa.draw_gnb_control_trubka(trb.MyTrassa, New piket(myPk, h1, Nothing, Nothing, Nothing, Nothing, "", False), gr, _cntDia)
            Catch ex As Exception
            End Try
        End Sub


        ''' <summary>
        ''' ExpandableObjectConverter shows ToString as the collapsed node's text, so the node shows
        ''' no summary text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ""
        End Function
    End Class


    ''' <summary>
    ''' Carries one label: an anchor point, two text lines and flags for side, direction and text
    ''' placement, all public and filled by the constructor.
    ''' </summary>
    Public Class Info_V
        Public pos As piket
        Public Left As Boolean
        Public Uptxt As Boolean
        Public Up As Boolean
        Public txt1 As String
        Public txt2 As String

        Public Sub New(ByVal p As piket, ByVal left As Boolean, ByVal up As Boolean, ByVal t1$, ByVal t2$, ByVal _uptxt As Boolean)
            Me.Left = left
            Me.Up = up
            pos = p
            txt1 = t1
            txt2 = t2
            Uptxt = _uptxt
        End Sub
    End Class


    ''' <summary>
    ''' Holds a position and height pair; both are private and have no accessors in this class.
    ''' </summary>
    Public Class Privazka
        Private posX As Double
        Private H As Double
        Public Sub New(ByVal x As Double, ByVal _h As Double)
            posX = x
            H = _h
        End Sub
    End Class

    ''' <summary>
    ''' Totals of material quantities; being a structure, Add changes only the instance it is called
    ''' on, so calling it on a copy taken from a collection or property leaves the original
    ''' unchanged.
    ''' </summary>
    Public Structure DataMareialLotok
        Public v_beton As Double
        Public s_bimtum As Double
        Public v_suhsms As Double
        Public v_sheben As Double
        Public v_shebenPU As Double
        Public v_betonPU As Double
        Public Function MASSA_BUTUM() As Double
            ' Multiplies the area by 2.2 and rounds to two decimals, e.g. 3.456 gives 7.6032,
            ' which rounds to 7.6.
            Return Math.Round(s_bimtum * 2.2, 2)
        End Function
        Public Function BETON_ALL() As Double
            Return v_beton + v_betonPU
        End Function

        Public Function SHEBEN_ALL() As Double
            Return v_sheben + v_shebenPU
        End Function

        Public Sub Add(ByVal Data As DataMareialLotok)
            ' Each incoming value is rounded to two decimals before it is added, so totals are
            ' sums of rounded parts: adding 1.234 twice to zero gives 2.46, not 2.47.
            s_bimtum += Math.Round(Data.s_bimtum, 2)
            v_beton += Math.Round(Data.v_beton, 2)
            v_betonPU += Math.Round(Data.v_betonPU, 2)
            v_sheben += Math.Round(Data.v_sheben, 2)
            v_shebenPU += Math.Round(Data.v_shebenPU, 2)
            v_suhsms += Math.Round(Data.v_suhsms, 2)
        End Sub

    End Structure


End Namespace
