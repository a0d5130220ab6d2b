' Describes two layers drawn on a pipeline profile section: a base of plates and a thermal
' insulation layer. Each layer is placed by a left and right offset in metres from the section's
' start and end x, and has a height in millimetres. Outside INIT_LOAD, LoadPX12 must run before
' the offsets or width are edited, because the setters clamp against PX1 and PX2 and the plate
' setters also look at neighbouring sections through the stored Communic. The offset and width
' setters keep the three values consistent, deriving the width from the offsets or the right
' offset from the width, and then refresh the property grid. The draw methods read the same fields
' to render the layer over the section's profile line.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_Global.psm_Vars
Imports obmevel.psm_knl.sys_prFilter

Namespace psm_Kernel
    ''' <summary>
    ''' Plate base under one section. Its offsets may be negative, which means the plates start
    ''' before the section start or end past its end, reaching into the neighbouring section.
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter)), Serializable()>
    Public Class Plit
        Inherits sys_filter_propertyBase
        Dim _LX As Double
        ''' <summary>
        ''' LZ and RZ read and write the raw offsets with no checks. They are hidden from the grid
        ''' but, unlike the XmlIgnore'd Edit_LX and Edit_RX, they are what XmlSerializer writes and
        ''' reads back.
        ''' </summary>
        <Browsable(False)>
        Public Property LZ() As Double
            Get
                Return _LX
            End Get
            Set(ByVal value As Double)
                _LX = value
            End Set
        End Property
        Dim _RX As Double
        <Browsable(False)>
        Public Property RZ() As Double
            Get
                Return _RX
            End Get
            Set(ByVal value As Double)
                _RX = value
            End Set
        End Property
        ''' <summary>
        ''' _H is the plate height and _W the plate width along the section, both in millimetres; a
        ''' _W of zero means the width has not been computed yet.
        ''' </summary>
        Dim _H, _W As Integer
        '///////////////////////////////////////////////////////////////////////////////////////////////
        Dim PX1, PX2 As Double
        Dim OBJ As Communic
        Sub LoadPX12(ByVal trb As Communic)
            PX1 = trb.AXE.x
            PX2 = trb.AXE.base.x
            OBJ = trb
        End Sub
        '///////////////////////////////////////////////////////////////////////////////////////////
        <System.Xml.Serialization.XmlIgnore(), DisplayName("Отступ слева, м."), System.ComponentModel.Description("Расстояние слева от характерной точки до левого края плит (в метрах).")>
        Public Property Edit_LX() As String
            Get
                Return StdVal_ToString(_LX, "##0.00")
            End Get
            Set(ByVal Value As String)
                ' hh keeps the previous offset so an edit that would push the left edge past the
                ' right edge can be rolled back.
                Dim hh As Double = _LX
                If CDbl(Value) < 0 Then LZ = -1 Else LZ = 1
                ' During INIT_LOAD the value is only parsed, with no neighbour checks, no clamping
                ' and no width update.
                If INIT_LOAD Then
                    StdVal_SetHval(Value, _LX, True, True)
                Else
                    StdVal_SetHval(Value, _LX, True, True)
                    ' A negative offset extends the plates into the previous section. It is kept
                    ' only when that section exists, has the same slope to three decimals and is
                    ' at least as long as the overhang; otherwise the offset becomes 0.
                    If _LX < 0 Then
                        Dim t As Communic = OBJ.GetPrevTrb(1)
                        If Not t Is Nothing Then
                            Dim H1 As Double = Math.Round(t.func_Uklon, 3)
                            Dim H2 As Double = Math.Round(OBJ.func_Uklon, 3)
                            If H1 <> H2 Then _LX = 0
                            If Math.Abs(_LX) > t.Dist(False) Then _LX = 0
                        Else
                            _LX = 0
                        End If
                    End If
                    ' Rollback when the left edge would pass the right edge: with PX1=0, PX2=10
                    ' and _RX=2, an offset of 9 gives 9 > 8, so the old value is restored.
                    If PX1 + _LX > PX2 - _RX Then _LX = hh
                    ' The width follows from the offsets: PX1=10, PX2=22, _LX=1 and _RX=2 give (12
                    ' - 3) * 1000 = 9000 mm, rounded to an Integer.
                    _W = (PX2 - PX1 - (_RX + _LX)) * 1000
                    RefreshDia()
                End If
            End Set
        End Property
        <System.Xml.Serialization.XmlIgnore(), DisplayName("Отступ справа, м."), System.ComponentModel.Description("Расcтояние справа от характерной точки до правого края плит (в метрах).")>
        Public Property Edit_RX() As String
            Get
                Return StdVal_ToString(_RX, "##0.00")
            End Get
            Set(ByVal Value As String)
                Dim hh As Double = _RX
                If CDbl(Value) < 0 Then RZ = -1 Else RZ = 1
                If INIT_LOAD Then
                    StdVal_SetHval(Value, _RX, True, True)
                Else
                    StdVal_SetHval(Value, _RX, True, True)
                    ' Mirror of Edit_LX: a negative right offset reaches into the next section and
                    ' is checked against that section's slope and length.
                    If _RX < 0 Then
                        Dim t As Communic = OBJ.GetNextTrb(1)
                        If Not t Is Nothing Then
                            Dim H1 As Double = Math.Round(t.func_Uklon, 3)
                            Dim H2 As Double = Math.Round(OBJ.func_Uklon, 3)
                            If H1 <> H2 Then _RX = 0
                            If Math.Abs(_RX) > t.Dist(False) Then _RX = 0
                        Else
                            _RX = 0
                        End If
                    End If
                    ' Rollback when the right edge would fall left of the left edge, with the same
                    ' arithmetic as in Edit_LX.
                    If PX2 - _RX < PX1 + _LX Then _RX = hh
                    _W = (PX2 - PX1 - (_RX + _LX)) * 1000
                    RefreshDia()
                End If
            End Set
        End Property
        <System.ComponentModel.DisplayName("Ширина, мм."),
         System.ComponentModel.Description("Ширина основания из плит, мм.")>
        Public Property WP() As Integer
            Get
                ' Lazy fill: a zero width, as left by the constructors, is derived from the
                ' current offsets on first read.
                If _W = 0 Then
                    _W = (PX2 - PX1 - (_RX + _LX)) * 1000
                End If
                Return _W
            End Get
            Set(ByVal value As Integer)
                ' Under INIT_LOAD the width is stored as given; otherwise it is converted to
                ' metres, validated, and the right offset is adjusted to fit it.
                If INIT_LOAD Then
                    _W = value
                Else
                    Dim Old_W As Integer = _W
                    Dim New_W As Double = Math.Abs(value) / 1000
                    Dim TR_LEN As Double = PX2 - PX1
                    ' Widths under 10 mm are replaced by 1 m. A width longer than the section
                    ' minus the left offset leaves the old width in place.
                    If New_W < 0.01 Then New_W = 1
                    If New_W > TR_LEN - _LX Then
                        _W = Old_W
                    Else
                        _W = New_W * 1000
                    End If
                    ' The right offset absorbs the difference: PX1=0, PX2=10, _LX=1 and 5000 mm
                    ' give _RX = |10 - 1 - 5| = 4.
                    _RX = Math.Abs(TR_LEN - _LX - _W / 1000)
                    RefreshDia()
                End If
            End Set
        End Property
        <System.ComponentModel.DisplayName("Высота, мм."),
         System.ComponentModel.Description("Высота основания из плит, мм.")>
        Public Property HP() As Integer
            Get
                Return _H
            End Get
            Set(ByVal value As Integer)
                ' Stored as a magnitude, so -200 becomes 200.
                _H = Math.Abs(value)
            End Set
        End Property

        ''' <summary>
        ''' Draws the plates below the profile line of trb in screen coordinates. OsnPos is the
        ''' origin, and m multiplies the trassa's x and y scales. The edges come from the offsets
        ''' relative to trb.AXE, not from PX1 and PX2.
        ''' </summary>
        Public Sub pltDraw(ByVal gr As Graphics, ByVal OsnPos As Point, ByVal m As Double, ByVal trb As Communic)
            Dim mx As Double = ActiveTrassa.ms.x * m
            Dim my As Double = ActiveTrassa.ms.y * m
            Dim ax As piket = trb.AXE
            '-----------------------------------------------
            Dim ZZ As Single = _H / 1000 * my
            Dim px1 As Single = OsnPos.X + (ax.x + _LX) * mx
            Dim px2 As Single = OsnPos.X + (ax.base.x - _RX) * mx
            If ZZ <= 0 Then Exit Sub
            '------------------------------------------------
            Try
                Dim l1 As piket = ax.pGetCurrentH(ax.x + _LX, False)
                Dim l2 As piket = ax.pGetCurrentH(ax.base.x - _RX, False)
                ' An edge outside this section, as with a negative offset, is looked up in the
                ' previous or next section, with the offset measured from that section's far end.
                If l1 Is Nothing Then
                    Dim ttrb As Communic = trb.GetPrevTrb(1)
                    If Not ttrb Is Nothing Then
                        l1 = ttrb.AXE.pGetCurrentH(ttrb.AXE.base.x + _LX, False)
                    End If
                End If
                If l2 Is Nothing Then
                    Dim xtrb As Communic = trb.GetNextTrb(1)
                    If Not xtrb Is Nothing Then
                        l2 = xtrb.AXE.pGetCurrentH(xtrb.AXE.x - _RX, False)
                    End If
                End If
                ' Screen y grows downward, so higher ground gives a smaller y, and the plate's
                ' bottom line lies ZZ pixels below the profile line.
                Dim py1 As Single = OsnPos.Y - (l1.H1.H) * my
                Dim py2 As Single = OsnPos.Y - (l2.H1.H) * my

                SetPen(Fore_BW_Color, 2)
                gr.DrawLine(global_BlackPen, px1, py1 + ZZ, px2, py2 + ZZ)
                gr.DrawLine(global_BlackPen, px1, py1, px1, py1 + ZZ)
                gr.DrawLine(global_BlackPen, px2, py2, px2, py2 + ZZ)
                ' Joint lines are drawn every 1.5 m from the left edge. A height lookup that fails
                ' stops the joints but keeps the outline already drawn.
                Dim ix As Single = ax.x + _LX + 1.5
                While (ix <= ax.base.x - _RX)
                    Try
                        Dim HH As Single = OsnPos.Y - (ax.pGetCurrentH(ix, False).H1.H) * my
                        Dim sx As Single = OsnPos.X + (ix) * mx
                        gr.DrawLine(global_BlackPen, sx, HH, sx, HH + ZZ)
                    Catch ex As Exception : Exit While
                    End Try
                    ix += 1.5
                End While
            Catch ex As Exception

            End Try

            '------------------------------------------------ 
            ax = Nothing
        End Sub
        ''' <summary>
        ''' The expandable grid row therefore shows no summary text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ""
        End Function
        ''' <summary>
        ''' Refreshes the main form's property grid so values recomputed by a setter appear there.
        ''' </summary>
        Private Sub RefreshDia()
            If Fmain_ IsNot Nothing Then Fmain_.PropObj.Refresh()
        End Sub
        ''' <summary>
        ''' The default height is 150 mm, and the width is 0 so that WP computes it on first read.
        ''' </summary>
        Sub New()
            _H = 150 : _W = 0
        End Sub
        ''' <summary>
        ''' Sets the section bounds directly but no section reference, so the plate setters'
        ''' neighbour lookups still need LoadPX12.
        ''' </summary>
        Sub New(ByVal x1 As Double, ByVal x2 As Double)
            _H = 150 : _W = 0 : PX1 = x1 : PX2 = x2
        End Sub
        ''' <summary>
        ''' Serializes the instance, then deserializes the text again as a round-trip check and
        ''' shows a message box if that fails. The result is Nothing in every case.
        ''' </summary>
        Public Function XmlToString() As String
            Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(Plit))
            Dim sb = New System.Text.StringBuilder()
            Dim writer = New System.IO.StringWriter(sb, Globalization.CultureInfo.InvariantCulture)
            xs.Serialize(writer, Me)
            Try
                Dim xs2 As New System.Xml.Serialization.XmlSerializer(GetType(Plit))
                Dim reader = New System.IO.StringReader(sb.ToString())
                Dim bb = xs2.Deserialize(reader)
            Catch ex As Exception
                psm_Msg_Box("Ошибка в функции XmlToString:" & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "ПС Профиль")
            End Try
            Return Nothing
        End Function
    End Class


    ''' <summary>
    ''' Thermal insulation layer on one section. Unlike Plit, its offsets are kept non-negative
    ''' outside INIT_LOAD and never reach into neighbours, and the layer can sit below the profile
    ''' line or above the pipe.
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter)), Serializable()>
    Public Class TeploIzo
        Inherits sys_filter_propertyBase
        <System.Xml.Serialization.XmlIgnore()>
        Dim _LX As Double = 0
        <System.Xml.Serialization.XmlIgnore()>
        Dim _RX As Double = 0
        <System.Xml.Serialization.XmlIgnore()>
        Dim _H As Integer = 150
        <System.Xml.Serialization.XmlIgnore()>
        Dim _W As Integer = 0
        ''' <summary>
        ''' Placement name that tIzDraw compares case-insensitively with "снизу" and "сверху"; any
        ''' other value draws nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        Dim _Pos As String = "снизу"
        <System.Xml.Serialization.XmlIgnore()>
        Public PX1, PX2 As Double
        ''' <summary>
        ''' Stores only the section bounds. No section reference is kept because these setters do no
        ''' neighbour checks.
        ''' </summary>
        Sub LoadPX12(ByVal trb As Communic)
            PX1 = trb.AXE.x
            PX2 = trb.AXE.base.x
        End Sub
        <DisplayName("Размещение"),
         Description("Указывает способ размещение теплоизоляционного слоя"),
         TypeConverter(GetType(DynamicPropertyList))>
        Public Property TypePosIzo() As String
            Get
                Return _Pos
            End Get
            Set(ByVal value As String)
                _Pos = value
            End Set
        End Property
        <DisplayName("Отступ слева, м."), Description("Расстояние слева от характерной точки до левого края изоляции (в метрах).")>
        Public Property LX() As String
            Get
                Return StdVal_ToString(_LX, "##0.00")
            End Get
            Set(ByVal Value As String)
                If INIT_LOAD Then
                    StdVal_SetHval(Value, _LX, True, True)
                Else
                    Dim hh As Double = _LX
                    ' The absolute value is taken, so -0.5 is stored as 0.5. The rollback and
                    ' width update then follow the same rules as in Plit.
                    StdVal_SetHval(Value, _LX, True, True) : _LX = Math.Abs(_LX)
                    If PX1 + _LX > PX2 - _RX Then _LX = hh
                    _W = (PX2 - PX1 - (_RX + _LX)) * 1000
                    RefreshDia()
                End If
            End Set
        End Property
        <DisplayName("Отступ справа, м."), Description("Расстояние справа от характерной точки до правого края изоляции (в метрах).")>
        Public Property RX() As String
            Get
                Return StdVal_ToString(_RX, "##0.00")
            End Get
            Set(ByVal Value As String)
                If INIT_LOAD Then
                    StdVal_SetHval(Value, _RX, True, True)
                Else
                    Dim hh As Double = _RX
                    ' Same as LX but for the right edge: the magnitude is kept, and the old value
                    ' comes back if the edges would cross.
                    StdVal_SetHval(Value, _RX, True, True) : _RX = Math.Abs(_RX)
                    If PX2 - _RX < PX1 + _LX Then _RX = hh
                    _W = (PX2 - PX1 - (_RX + _LX)) * 1000
                    RefreshDia()
                End If
            End Set
        End Property
        <System.ComponentModel.DisplayName("Ширина, мм."),
         System.ComponentModel.Description("Ширина слоя теплоизоляции, мм.")>
        Public Property WP() As Integer
            Get
                ' Same lazy width as Plit.WP: a zero width is derived from the offsets, and
                ' setting a width adjusts the right offset.
                If _W = 0 Then
                    _W = (PX2 - PX1 - (_RX + _LX)) * 1000
                End If
                Return _W
            End Get
            Set(ByVal value As Integer)
                If INIT_LOAD Then
                    _W = value
                Else
                    Dim Old_W As Integer = _W
                    Dim New_W As Double = Math.Abs(value) / 1000
                    Dim TR_LEN As Double = PX2 - PX1
                    If New_W < 0.01 Then New_W = 1
                    If New_W > TR_LEN - _LX Then
                        _W = Old_W
                    Else
                        _W = New_W * 1000
                    End If
                    _RX = Math.Abs(TR_LEN - _LX - _W / 1000)
                    RefreshDia()
                End If
            End Set
        End Property
        <System.ComponentModel.DisplayName("Высота, мм."),
         System.ComponentModel.Description("Высота слоя теплоизоляции, мм.")>
        Public Property HP() As Integer
            Get
                Return _H
            End Get
            Set(ByVal value As Integer)
                _H = Math.Abs(value)
            End Set
        End Property
        ''' <summary>
        ''' Vertical gap in millimetres between the insulation and its reference line, stored as a
        ''' magnitude.
        ''' </summary>
        Private _Hots As Integer
        <System.ComponentModel.DisplayName("Отступ, мм."),
         System.ComponentModel.Description("Отступ теплоизоляции по вертикали, мм.")>
        Public Property otsHP() As Integer
            Get
                Return _Hots
            End Get
            Set(ByVal value As Integer)
                _Hots = Math.Abs(value)
            End Set
        End Property
        ''' <summary>
        ''' Draws in model units scaled by the trassa's x and y scales, with y upward, as a hatched
        ''' and outlined four-point polygon passed to the main form's drawing helpers. Without
        ''' Fmain_ nothing is drawn.
        ''' </summary>
        Public Sub tIzDraw(ByVal gr As Graphics, ByVal trb As Communic)
            Dim mx As Double = ActiveTrassa.ms.x
            Dim my As Double = ActiveTrassa.ms.y
            Dim ax As piket = trb.AXE

            Dim ZZ As Double = _H / 1000 * my
            If ZZ <= 0 Then Exit Sub

            Dim px1 As Double = (ax.x + _LX) * mx
            Dim px2 As Double = (ax.base.x - _RX) * mx
            Dim PlitH As Double = 0
            Dim bool1 As Boolean = TypePosIzo.ToUpper = "снизу".ToUpper
            Dim bool2 As Boolean = TypePosIzo.ToUpper = "сверху".ToUpper
            ' The plate height counts only for the bottom placement, and only when the section has
            ' plates.
            If Not trb.Plita Is Nothing And bool1 Then PlitH = trb.Plita.HP * my / 1000

            ' Errors, such as an edge with no profile height, skip the drawing without a message.
            Try
                Dim py1 As Double = ax.pGetCurrentH(ax.x + _LX, False).H1.H * my
                Dim py2 As Double = ax.pGetCurrentH(ax.base.x - _RX, False).H1.H * my
                Dim dZz As Double = otsHP / 1000 * my
                ' The bottom placement stacks downward from the profile line: Podsypka, then the
                ' plate height if IsDwnTp, then the gap. With my=10, profile height 100, Podsypka
                ' 100, plate 150, IsDwnTp, gap 50 and height 150: py = 1000 - 1 - 1.5 - 0.5 = 997,
                ' and the layer spans 997 down to 995.5.
                If bool1 Then
                    If trb.Podsypka > 0 Then
                        Dim podsP = trb.Podsypka / 1000 * my
                        py1 -= podsP
                        py2 -= podsP
                    End If
                    If trb.IsDwnTp Then
                        py1 -= PlitH
                        py2 -= PlitH
                    End If
                    py1 -= dZz
                    py2 -= dZz
                    ' The corners go top-left, bottom-left, bottom-right, top-right, so the
                    ' polygon's long edges run parallel to the profile line.
                    Dim p As New piket(px1, py1, Nothing, Nothing, Nothing, Nothing, "", False) : p.Add(New piket(px1, py1 - ZZ, Nothing, Nothing, Nothing, Nothing, "", False)) : p.Add(New piket(px2, py2 - ZZ, Nothing, Nothing, Nothing, Nothing, "", False)) : p.Add(New piket(px2, py2, Nothing, Nothing, Nothing, Nothing, "", False))
                    If Fmain_ IsNot Nothing Then
                        Fmain_._DrawStrihovkaPolygon(p, System.Drawing.Drawing2D.HatchStyle.DiagonalCross, gr, 0, False, False)
                        Fmain_._DrawPolyLine(p, 0, gr)
                    End If
                End If

                ' The top placement starts at the profile line plus the gap plus the project
                ' diameter converted from millimetres, so the layer sits over the pipe and extends
                ' ZZ upward.
                If bool2 Then
                    py1 += dZz
                    py2 += dZz
                    Dim truby = trb.GetProjectDia(False) / 1000 * my
                    Dim p As New piket(px1, py1 + truby, Nothing, Nothing, Nothing, Nothing, "", False) : p.Add(New piket(px1, py1 + truby + ZZ, Nothing, Nothing, Nothing, Nothing, "", False)) : p.Add(New piket(px2, py2 + truby + ZZ, Nothing, Nothing, Nothing, Nothing, "", False)) : p.Add(New piket(px2, py2 + truby, Nothing, Nothing, Nothing, Nothing, "", False))
                    If Fmain_ IsNot Nothing Then
                        Fmain_._DrawStrihovkaPolygon(p, System.Drawing.Drawing2D.HatchStyle.DiagonalCross, gr, 0, False, False)
                        Fmain_._DrawPolyLine(p, 0, gr)
                    End If
                End If

            Catch ex As Exception

            End Try
            '------------------------------------------------ 
            ax = Nothing
        End Sub
        Public Overrides Function ToString() As String
            Return ""
        End Function
        Private Sub RefreshDia()
            If Fmain_ IsNot Nothing Then Fmain_.PropObj.Refresh()
        End Sub

        Sub New()

        End Sub
        Sub New(ByVal x1 As Double, ByVal x2 As Double)
            PX1 = x1 : PX2 = x2
        End Sub
    End Class
End Namespace
