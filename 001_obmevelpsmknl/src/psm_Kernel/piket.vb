' Models a survey point with optional height marks H1 and H2 that is also the head of a singly
' linked polyline: each node points to the next through base, Add appends copies at the tail held
' in Lastbase, and Reset, MoveNext and Current walk the chain one segment at a time. Segment
' methods work on Me and Me.base (intersection, perpendicular foot, distance, height
' interpolation), and a three-node chain is treated as a triangle for plane heights, containment
' and contour lines. PlanToProfil and ProfilToPlan map positions along a plan chain to x values on
' a profile chain, whose heights come from GetHByXpos and pGetCurrentH. The walk cursor is the
' mCurrent field of the node the walk is called on, so the walking methods start with Reset, and
' two walks over the same head node at the same time disturb each other. XmlSerializer writes and
' reads instances, nesting the base chain and skipping XmlIgnore members.
Imports System.ComponentModel
Imports obmevel.psm_knl.psm_User
Namespace psm_Kernel

    ''' <summary>
    ''' Coordinates x and y come from psm_point2d; this class adds the height marks, the base link,
    ''' the walk cursor and many display and bookkeeping fields.
    ''' </summary>
    <Serializable()> Public Class piket
        Inherits psm_point2d
        <Xml.Serialization.XmlIgnore> Public GroupeColor As Integer
        <Xml.Serialization.XmlIgnore> Public is100 As Boolean
        <Xml.Serialization.XmlIgnore> Public NeedFindH As Boolean
        <Xml.Serialization.XmlIgnore> Public AcadObj As Object
        <Xml.Serialization.XmlIgnore> Public aPIK As Double
        ''' <summary>
        ''' Starts at -1; GetLines copies the triangle's value onto every line it builds from that
        ''' triangle.
        ''' </summary>
        <Xml.Serialization.XmlIgnore> Public MyTrgBlock As Integer = -1
        Private StLen As Integer = 0
        <Xml.Serialization.XmlIgnore> Public R_GNB As Double
        <Xml.Serialization.XmlIgnore, Browsable(False)> Public DrawColor As Integer = 0
        <Xml.Serialization.XmlIgnore> Public selected As Boolean = False

        ''' <summary>
        ''' Walks every node, including the last one, and turns each into a separate point whose y
        ''' (and height) is either its plan y or its H1 height, so a chain can be flattened into an
        ''' arrPikets list. A single-node chain yields a one-element list.
        ''' </summary>
        Public Function Get_arrPikets(ByVal modeH As Boolean) As arrPikets
            Dim rez As arrPikets = Nothing
            Dim k As Integer = 1
            Reset()
            While True
                MoveNext()
                ' base is read before the new point is added so that the point for the last node
                ' is added before the loop stops; MoveNext's False result on that node is ignored
                ' on purpose.
                Dim nextP As piket = Current.base
                Dim px As Double = Current.x
                Dim py As Double = 0
                If modeH Then
                    ' With modeH set, every node must have H1, otherwise the loop throws. k is
                    ' fixed at 1 and only scales the value.
                    py = Current.H1.H * k
                Else
                    py = Current.y * k
                End If
                ' The chosen value is stored both as y and as the H1 height of the new point.
                Dim p As piket = New piket(px, py, New descrH(py))
                If rez Is Nothing Then rez = New arrPikets
                rez.Add(p)
                If nextP Is Nothing Then Exit While
            End While
            Return rez
        End Function

        ''' <summary>
        ''' Heights that are not strictly above the HErrVAl value count as invalid; a missing mark
        ''' is invalid too.
        ''' </summary>
        Public Function IsValid_H1() As Boolean
            If H1 Is Nothing Then Return False
            Return H1.H > psm_function_system.HErrVAl()
        End Function

        Public Function IsValid_H2() As Boolean
            If H2 Is Nothing Then Return False
            Return H2.H > psm_function_system.HErrVAl()
        End Function

        ''' <summary>
        ''' A missing mark counts as not OK. With OnlyH1 the H2 mark is ignored; otherwise both
        ''' marks must exist and pass IsOKLevel(False).
        ''' </summary>
        Public Function Is_OK_H1_H2(ByVal OnlyH1 As Boolean) As Boolean
            Dim ok1 As Boolean = False
            If H1 IsNot Nothing Then ok1 = H1.IsOKLevel(False)
            If OnlyH1 Then
                Return ok1
            Else
                Dim ok2 As Boolean = True
                If H2 IsNot Nothing Then
                    ok2 = H2.IsOKLevel(False)
                Else
                    ok2 = False
                End If
                Return ok1 And ok2
            End If
        End Function

        ''' <summary>
        ''' Midpoint of the segment from p to p.base; p.base must be set or the call throws.
        ''' </summary>
        Public Shared Function Center(ByVal p As piket) As piket
            Return New piket(p.x + (p.base.x - p.x) / 2, p.y + (p.base.y - p.y) / 2)
        End Function

        Public Shared Function Center(ByVal p1 As piket, ByVal p2 As piket) As piket
            Return New piket(p1.x + (p2.x - p1.x) / 2, p1.y + (p2.y - p1.y) / 2)
        End Function

        ''' <summary>
        ''' Builds an axis-aligned rectangle whose opposite corners are Me and base, as an open
        ''' four-node chain (x,y), (x,base.y), (base.x,base.y), (base.x,y). For Me (0,0) with base
        ''' (4,2) the corners are (0,0), (0,2), (4,2), (4,0). Returns Nothing when there is no base.
        ''' </summary>
        Public Function ToRect() As piket
            If base Is Nothing Then Return Nothing
            Dim rect As piket = New piket(x, y)
            rect.Add(New piket(rect.x, base.y))
            rect.Add(New piket(base.x, base.y))
            rect.Add(New piket(base.x, rect.y))
            Return rect
        End Function

        ''' <summary>
        ''' Unlike the other overload, extends Me itself and returns it, adding a square of side
        ''' size whose lower-left corner is Me's own x and y. The three corners go in through Add,
        ''' so they follow Lastbase; if Lastbase is empty the first corner replaces whatever base
        ''' held.
        ''' </summary>
        Public Function ToRect(ByVal size As Double) As piket
            Dim rect As piket = Me
            rect.Add(New piket(rect.x, rect.y + size))
            rect.Add(New piket(rect.x + size, rect.y + size))
            rect.Add(New piket(rect.x + size, rect.y))
            Return rect
        End Function

        ''' <summary>
        ''' The Double value is kept in the Integer field StLen, so it comes back as a whole number;
        ''' for example 2.6 is read back as 3.
        ''' </summary>
        <Browsable(False)>
        Public Property StartLen() As Double
            Set(ByVal value As Double)
                StLen = value
            End Set
            Get
                Return StLen
            End Get
        End Property
        ''' <summary>
        ''' MoveNext returns False on the last point, so that point is moved after the walk, through
        ''' Current.
        ''' </summary>
        Sub piketDY(ByVal DY As Double)
            ' Reset puts the cursor before Me, so the first MoveNext visits Me.
            Me.Reset()
            Dim PrevP As piket
            While Me.MoveNext
                PrevP = Me.Current
                PrevP.y += DY
            End While
            If Me.Current IsNot Nothing Then
                PrevP = Me.Current
                PrevP.y += DY
            End If
        End Sub
        Public Property Tag As String
        Public Property intID As Integer
        ''' <summary>
        ''' Returns a new chain with every node rotated by ang radians about cntrPnt, after which
        ''' only the x coordinate is multiplied by kx. A single-node chain returns Nothing because
        ''' MoveNext is False at once.
        ''' </summary>
        Public Function Pik_Povorot(ByVal ang As Double, ByVal cntrPnt As piket, ByVal kx As Double) As piket
            Dim rez As piket = Nothing
            Dim cosn As Double = System.Math.Cos(ang)
            Dim sinx As Double = System.Math.Sin(ang)
            Dim ff As Boolean = True
            Me.Reset()
            While Me.MoveNext
                Dim p As piket
                If ff Then
                    p = Me.Current
                    ' Standard 2D rotation about cntrPnt: the offset from the centre is rotated,
                    ' then added back. Rotating (1,0) by pi/2 about (0,0) gives (0,1).
                    Dim Nx As Double = cntrPnt.x + (p.x - cntrPnt.x) * cosn - (p.y - cntrPnt.y) * sinx
                    Dim NY As Double = cntrPnt.y + (p.x - cntrPnt.x) * sinx + (p.y - cntrPnt.y) * cosn
                    rez = New piket(Nx * kx,
                            NY)
                    ff = False
                End If
                ' Each pass rotates the next node, so together with the first pass every node
                ' appears exactly once in rez.
                p = Me.Current.base
                If p IsNot Nothing Then
                    Dim Nx As Double = cntrPnt.x + (p.x - cntrPnt.x) * cosn - (p.y - cntrPnt.y) * sinx
                    Dim NY As Double = cntrPnt.y + (p.x - cntrPnt.x) * sinx + (p.y - cntrPnt.y) * cosn
                    rez.Add(New piket(Nx * kx, NY))
                Else
                    Exit While
                End If
            End While

            Return rez
        End Function

        ''' <summary>
        ''' Returns a new two-node line with the same direction, scaled by Scale_val about the point
        ''' that psm_Get_Center_Line gives for Me. A node without base is returned unchanged.
        ''' </summary>
        Public Function ScaleLine(ByVal Scale_val As Double) As piket
            If base Is Nothing Then Return Me
            Dim centr As piket = functions.psm_Get_Center_Line(Me)
            ' dx and dy are half the segment's extents times the factor; for (0,0)-(4,0) and
            ' Scale_val 2, dx is 4, so a centre at (2,0) gives (-2,0)-(6,0).
            Dim dx As Double = (base.x - x) / 2 * Scale_val
            Dim dy As Double = (base.y - y) / 2 * Scale_val

            Dim pnt As piket = New piket(centr.x - dx, centr.y - dy)
            pnt.Add(New piket(centr.x + dx, centr.y + dy))

            Return pnt
        End Function

        ''' <summary>
        ''' Tells on which side pLine2 lies, seen from Me toward pLine1: 1 when the turn is
        ''' counterclockwise, -1 when clockwise, and 0 (the Long default) when the three points are
        ''' collinear.
        ''' </summary>
        Function PntStatus(ByVal pLine1 As piket, ByVal pLine2 As piket) As Long
            Dim p As piket = Me
            Dim l1 As New psm_point2d(pLine1.x - p.x, pLine1.y - p.y)
            Dim l2 As New psm_point2d(pLine2.x - p.x, pLine2.y - p.y)

            ' Cross product of the two offsets from Me; for Me (0,0), pLine1 (1,0), pLine2 (0,1)
            ' it is 1*1 - 0*0 = 1, so the result is 1.
            Dim v As Double = l1.x * l2.y - l2.x * l1.y
            If v > 0 Then Return 1
            If v < 0 Then Return -1
        End Function
        <Xml.Serialization.XmlIgnore> Private _EditRed As EditorManualRedPiket
        <Xml.Serialization.XmlIgnore> Public Property EditRed As EditorManualRedPiket
            Get
                Return _EditRed
            End Get
            Set(ByVal value As EditorManualRedPiket)
                _EditRed = value
            End Set
        End Property
        <NonSerialized> Private _sesionID As Long
        <Browsable(False), Xml.Serialization.XmlIgnore> Public Property SesionID_ As Long
            Get
                Return _sesionID
            End Get
            Set(ByVal value As Long)
                _sesionID = value
            End Set
        End Property
        <NonSerialized> Private _rot As Double
        Public Property Rotate As Double
            Get
                Return _rot
            End Get
            Set(ByVal value As Double)
                _rot = value
            End Set
        End Property
        <NonSerialized>
        Private _Name As String
        <Browsable(False)>
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property
        Private _NameHar As String
        <Browsable(False)>
        Public Property NameHar() As String
            Get
                Return _NameHar
            End Get
            Set(ByVal Value As String)
                _NameHar = Value
            End Set
        End Property
        ''' <summary>
        ''' The text before the first tab; throws when NameHar was never set.
        ''' </summary>
        Public Function NameHar1() As String
            Return _NameHar.Split(vbTab)(0)
        End Function
        ''' <summary>
        ''' The text after the first tab, or "!" when there is no tab or NameHar is Nothing, since
        ''' both raise an exception on the index or Split.
        ''' </summary>
        Public Function NameHar2() As String
            Dim r As String
            Try
                r = _NameHar.Split(vbTab)(1)
            Catch ex As Exception
                r = "!"
            End Try
            Return r
        End Function


        Private _manualadd As Boolean

        ''' <summary>
        ''' Declared without a type, so the property is Object and accepts any value.
        ''' </summary>
        <Xml.Serialization.XmlIgnore> Public Property ManualAdd
            Get
                Return _manualadd
            End Get
            Set(ByVal value)
                _manualadd = value
            End Set
        End Property

        Private _MasterH As Short = 0
        <Xml.Serialization.XmlIgnore> Public Property MasterH As Short
            Get
                Return _MasterH
            End Get
            Set(ByVal value As Short)
                _MasterH = value
            End Set
        End Property

        ''' <summary>
        ''' The walk cursor for the chain that starts at this node; Nothing means "before Me". Walks
        ''' called on different nodes keep separate cursors.
        ''' </summary>
        <NonSerialized> Private mCurrent As piket
        Public ReadOnly Property Current() As piket
            Get
                Return mCurrent
            End Get

        End Property
        <NonSerialized> Private mflRemove As Boolean
        <Xml.Serialization.XmlIgnore> Public Property FlRemove() As Boolean
            Get
                Return mflRemove
            End Get
            Set(ByVal Value As Boolean)
                mflRemove = Value
            End Set
        End Property
        Private _ID As String
        Public Property ID As String
            Get
                Return _ID
            End Get
            Set(ByVal value As String)
                _ID = value
            End Set
        End Property
        Private _trgID As String
        Public Property ID_trg As String
            Get
                Return _trgID
            End Get
            Set(ByVal value As String)
                _trgID = value
            End Set
        End Property
        Private _vector1_ID As String
        Public Property ID_vector1 As String
            Get
                Return _vector1_ID
            End Get
            Set(ByVal value As String)
                _vector1_ID = value
            End Set
        End Property
        Private _vector2_ID As String
        Public Property ID_vector2 As String
            Get
                Return _vector2_ID
            End Get
            Set(ByVal value As String)
                _vector2_ID = value
            End Set
        End Property
        Private _text1_ID As String
        Public Property IDtext1 As String
            Get
                Return _text1_ID
            End Get
            Set(ByVal value As String)
                _text1_ID = value
            End Set
        End Property
        Private _text2_ID As String
        Public Property IDtext2 As String
            Get
                Return _text2_ID
            End Get
            Set(ByVal value As String)
                _text2_ID = value
            End Set
        End Property

        Private pH1 As descrH
        Public Property H1() As descrH
            Get
                Return pH1
            End Get
            Set(ByVal Value As descrH)
                pH1 = Value
            End Set
        End Property
        ''' <summary>
        ''' Height of the first mark, H1.H.
        ''' </summary>
        <Browsable(False), Xml.Serialization.XmlIgnore> Public ReadOnly Property H As Double
            Get
                ' Throws when H1 has not been set.
                Return pH1.H
            End Get
        End Property

        Private pH2 As descrH
        Public Property H2() As descrH
            Get
                Return pH2
            End Get
            Set(ByVal Value As descrH)
                pH2 = Value
            End Set
        End Property
        <Xml.Serialization.XmlIgnore> Public GеtH1 As Boolean
        <Xml.Serialization.XmlIgnore> Public GеtH2 As Boolean

        Private pbase As piket


        ''' <summary>
        ''' Same as reading base.
        ''' </summary>
        Function GetBase() As piket
            Return base
        End Function

        Public Property base As piket
            Get
                Try : Return pbase : Catch : Return Nothing : End Try
            End Get
            Set(ByVal Value As piket)
                pbase = Value
            End Set
        End Property

        Private pLastBase As piket
        ''' <summary>
        ''' Tail pointer used by Add. It is not serialized and neither the constructor nor Copy sets
        ''' it, so a chain built through newbase or loaded from XML has an empty Lastbase, and Add
        ''' on it replaces base instead of appending.
        ''' </summary>
        <Xml.Serialization.XmlIgnore> Public Property Lastbase() As piket
            Get
                Return pLastBase
            End Get
            Set(ByVal Value As piket)
                pLastBase = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns a line built by MakeLine from the second-to-last node to the last node, or
        ''' Nothing for a one-node chain.
        ''' </summary>
        <Xml.Serialization.XmlIgnore> Public ReadOnly Property LastSigment As piket
            Get
                Reset()
                While MoveNext()
                    ' Current.base.base being Nothing means Current is the second-to-last node.
                    If Me.Current.base.base Is Nothing Then
                        If Me.Current IsNot Nothing And Me.Current.base IsNot Nothing Then _
                           Return psm_User.functions.MakeLine(Me.Current, Me.Current.base)
                    End If
                End While
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Counts segments, which is one less than the number of nodes: a four-node chain gives 3,
        ''' a single node gives 0. The trailing Reset leaves the cursor before Me.
        ''' </summary>
        Public Function CountSegments() As Integer
            Dim n As Integer
            Reset()
            While MoveNext()
                n = n + 1
            End While
            Reset()
            Return n
        End Function
        ''' <summary>
        ''' Direction of the first segment in radians, from -pi to pi; Me (0,0) with base (0,1)
        ''' gives pi/2.
        ''' </summary>
        Public Function planUgol() As Double
            Return System.Math.Atan2(Me.base.y - Me.y,
                                     Me.base.x - Me.x)
        End Function
        ''' <summary>
        ''' Centre of the bounding box of the whole chain.
        ''' </summary>
        Public Function PntCenter() As piket
            Dim p As piket = ClientRect()
            Return New piket(p.x + (p.base.x - p.x) / 2, p.y + (p.base.y - p.y) / 2)
        End Function
        <NonSerialized> Private pClientRect As piket

        ''' <summary>
        ''' Bounding box of every node, returned as a piket whose x and y are the minima and whose
        ''' base holds the maxima. A factor m other than 1 widens each side by the box's width or
        ''' height times m.
        ''' </summary>
        Public Function ClientRect(Optional ByVal m As Double = 1) As piket
            Dim t As piket
            Dim pTl As piket = Copy()
            Dim pBr As piket = Copy()
            t = base
            While t IsNot Nothing
                pTl.x = System.Math.Min(pTl.x, t.x)
                pTl.y = System.Math.Min(pTl.y, t.y)

                pBr.x = System.Math.Max(pBr.x, t.x)
                pBr.y = System.Math.Max(pBr.y, t.y)
                t = t.base
            End While

            If m <> 1 Then
                ' For a box from x 0 to 10 with m 0.1, dx is 1 and the returned box runs from -1
                ' to 11. An m of 0 also takes this branch but adds nothing.
                Dim dx As Double = System.Math.Abs(pBr.x - pTl.x) * m
                Dim dy As Double = System.Math.Abs(pBr.y - pTl.y) * m
                Return New piket(pTl.x - dx, pTl.y - dy, Nothing, Nothing, New piket(pBr.x + dx, pBr.y + dy))
            Else
                ' The named argument skips the height parameters and sets the maxima as base.
                Return New piket(pTl.x, pTl.y, newbase:=pBr)
            End If


        End Function
        <NonSerialized> Private pCount As Long = 1
        ''' <summary>
        ''' Only the ID is taken from ptempl; Copy relies on this and sets its other carried fields
        ''' afterwards.
        ''' </summary>
        Public Sub New(ByVal Newx As Double, Optional ByVal Newy As Double = 0, Optional ByVal newH1 As descrH = Nothing, Optional ByVal newH2 As descrH = Nothing, Optional ByVal newbase As piket = Nothing, Optional ByVal ptempl As piket = Nothing, Optional ByVal MyName As String = "", Optional _is100 As Boolean = False)
            Me.is100 = _is100
            x = Newx
            y = Newy
            pH1 = newH1
            pH2 = newH2
            pbase = newbase
            _Name = MyName
            If ptempl IsNot Nothing Then _ID = ptempl.ID
        End Sub
        ''' <summary>
        ''' XmlSerializer needs a parameterless constructor to rebuild instances in FromXmlString.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Height difference H2 minus H1, or 0 when either mark is missing.
        ''' </summary>
        Function DH() As Double
            Dim r As Double
            Try
                r = pH2.H - pH1.H
            Catch
                r = 0
            End Try
            Return r
        End Function
        ''' <summary>
        ''' Each height is rounded to two decimals before subtracting, so 12.006 and 10.004 give
        ''' 12.01 - 10.00 = 2.01, formatted by descrH.FH with "#.00"; "0" is returned when either
        ''' mark is missing.
        ''' </summary>
        Function sDH() As String
            Dim r As String
            Try
                r = (New descrH(System.Math.Round(pH2.H, 2) - System.Math.Round(pH1.H, 2))).FH(False, "#.00")
            Catch
                r = "0"
            End Try
            Return r
        End Function
        ''' <summary>
        ''' Plan point on the segment where the linear height along it equals hz.
        ''' </summary>
        Function GetPnt_XT_ByZ(ByVal hz As Double) As piket
            Dim dZ As Double = Me.base.H1.H - Me.H1.H
            ' pt is the fraction of the height change; with H1 10 at (0,0) and base H1 20 at
            ' (10,0), hz 15 gives pt 0.5 and the point (5,0).
            Dim pt As Double = ((hz - Me.H1.H) / dZ)
            Return New piket(pt * (Me.base.x - Me.x) + Me.x,
                             pt * (Me.base.y - Me.y) + Me.y)
        End Function
        ''' <summary>
        ''' Height at plan point p on the segment, interpolated linearly between H1 of Me and H1 of
        ''' base. A zero-length segment instead returns Me's position with both heights and the base
        ''' attached.
        ''' </summary>
        Function pGeth(ByVal p As piket) As piket
            If EqualBase() Then Return New piket(Me.x, Me.y, pH1, pbase.H1, pbase)
            Dim d_y As Double = System.Math.Abs(base.y - y)
            Dim h As Double = psm_function_system.HErrVAl()
            Dim d As Double = 0.001
            ' The y extent is used unless it is under 0.001, in which case the x extent is used;
            ' when both are that small, h keeps the HErrVAl value, which IsValid_H1 later reports
            ' as invalid.
            If d_y < d Then
                Dim d_x As Double = System.Math.Abs(base.x - x)
                If d_x > d Then _
                         h = H1.H + (p.x - x) * (base.H1.H - H1.H) / (base.x - x)
            Else
                h = H1.H + (p.y - y) * (base.H1.H - H1.H) / (base.y - y)
            End If
            ' The result has only H1; H2 and base stay Nothing.
            Return New piket(p.x, p.y, New descrH(h))
        End Function
        ''' <summary>
        ''' Profile height at p.x on a segment whose x is distance and whose H1 is height. Segments
        ''' narrower than 1e-6 in x return the lower of the two heights.
        ''' </summary>
        Function pGethProfil(ByVal p As piket) As piket
            Dim dx As Double = System.Math.Abs(Me.base.x - Me.x)
            If dx < 10 ^ -6 Then
                Return New piket(p.x, p.y, New descrH(System.Math.Min(H1.H, base.H1.H)))
            End If
            ' p.base is overwritten to point at the lower end, so the caller's p is changed.
            If pbase.H1.H < pH1.H Then
                p.base = Me.base
            Else
                p.base = Me
            End If

            ' Interpolates upward from the lower end: Me at x 0, H 20 with base at x 10, H 10
            ' makes base the lower end, and p.x 4 gives 10 + 10 * 6 / 10 = 16.
            Return New piket(p.x, 0, New descrH(MinH() + System.Math.Abs(pH1.H - pbase.H1.H) * System.Math.Abs(p.x - p.base.x) / dx))

        End Function

        ''' <summary>
        ''' Same as pGethProfil but returns Nothing when p.x lies outside Me.x to base.x, which
        ''' assumes base.x is not less than Me.x.
        ''' </summary>
        Function pGethProfil_X12(ByVal p As piket) As piket
            If p.x < Me.x Or p.x > Me.base.x Then Return Nothing
            Dim dx As Double = System.Math.Abs(Me.base.x - Me.x)
            If dx < 10 ^ -6 Then
                Return New piket(p.x, p.y, New descrH(System.Math.Min(H1.H, base.H1.H)))
            End If
            If pbase.H1.H < pH1.H Then
                p.base = Me.base
            Else
                p.base = Me
            End If

            Return New piket(p.x, 0, New descrH(MinH() + System.Math.Abs(pH1.H - pbase.H1.H) * System.Math.Abs(p.x - p.base.x) / dx))

        End Function
        ''' <summary>
        ''' Exact coordinate equality of Me and base; mode3d also requires equal H1 heights. Throws
        ''' when base or a needed H1 is missing.
        ''' </summary>
        Function EqualBase(Optional ByVal mode3d As Boolean = False) As Boolean
            EqualBase = pbase.x = x And pbase.y = y
            If mode3d Then EqualBase = EqualBase And pbase.H1.H = pH1.H
        End Function
        ''' <summary>
        ''' Three modes, chosen in this order: rnd above 0 compares coordinates rounded to rnd
        ''' decimals, a non-zero Dist allows up to Dist difference on each axis, otherwise
        ''' coordinates must match exactly.
        ''' </summary>
        Function PntEqual2D(ByVal p As piket, Optional ByVal rnd As Integer = 0, Optional ByVal Dist As Double = 0) As Boolean
            If rnd > 0 Then
                ' With rnd 2, x values 1.004 and 1.001 both round to 1.00 and count as equal.
                Return (System.Math.Round(x, rnd) = System.Math.Round(p.x, rnd)) And (System.Math.Round(y, rnd) = System.Math.Round(p.y, rnd))
            ElseIf Dist <> 0 Then
                Dim dx As Double = System.Math.Abs(x - p.x)
                Dim dy As Double = System.Math.Abs(y - p.y)
                If dx <= Dist And dy <= Dist Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return (x = p.x) And (y = p.y)
            End If
        End Function
        ''' <summary>
        ''' True when p lies within Dop of Me on each axis separately (a square, not a circle).
        ''' </summary>
        Function Pnt_Dopusk_2D(ByVal p As piket, ByVal Dop As Double, Optional ByVal msg As Boolean = False) As Boolean
            Dim dx As Double = System.Math.Abs(x - p.x)
            Dim dy As Double = System.Math.Abs(y - p.y)

            Dim rr As Boolean = dx <= Dop And dy <= Dop
            Return rr
        End Function

        ''' <summary>
        ''' The lower of the two end heights of the segment; PlanToProfil's height helpers build on
        ''' it.
        ''' </summary>
        Function MinH() As Double
            Return System.Math.Min(pbase.H1.H, pH1.H)
        End Function
        ''' <summary>
        ''' Foot of the perpendicular from pnt onto the infinite line through Me and base. Returns
        ''' Nothing when base is missing.
        ''' </summary>
        Function Pnt_Perpendicular(ByVal pnt As piket) As piket
            Try
                Dim x0 As Double = Me.x
                Dim y0 As Double = Me.y
                Dim x1 As Double = Me.base.x
                Dim y1 As Double = Me.base.y
                ' Vertical and horizontal lines are handled first, because their slope k would be
                ' infinite or make -1/k infinite.
                If x0 = x1 Then Return New piket(x0, pnt.y)
                If y0 = y1 Then Return New piket(pnt.x, y0)
                Dim k As Double = (y1 - y0) / (x1 - x0)
                Dim b As Double = y0 - k * x0
                Dim y2 As Double = pnt.y
                Dim x2 As Double = pnt.x
                ' k2 is the slope of the perpendicular; for the line (0,0)-(2,2) and pnt (2,0): k
                ' 1, b 0, k2 -1, b2 2, so x3 = 2/2 = 1 and the foot is (1,1).
                Dim k2 As Double = -1.0# / k
                Dim b2 As Double = y2 - k2 * x2
                Dim x3 As Double = (b2 - b) / (k - k2)
                Dim y3 As Double = k * x3 + b
                Return New piket(x3, y3)
            Catch : Return Nothing : End Try
        End Function
        ''' <summary>
        ''' Same foot as Pnt_Perpendicular, but returned as a line from pnt to the foot.
        ''' </summary>
        Function Pnt_Perpendicular2Pnt(ByVal pnt As piket) As piket
            Try
                Dim x0 As Double = Me.x
                Dim y0 As Double = Me.y
                Dim x1 As Double = Me.base.x
                Dim y1 As Double = Me.base.y
                If x0 = x1 Then Return New piket(x0, pnt.y)
                If y0 = y1 Then Return New piket(pnt.x, y0)
                Dim k As Double = (y1 - y0) / (x1 - x0)
                Dim b As Double = y0 - k * x0
                Dim y2 As Double = pnt.y
                Dim x2 As Double = pnt.x
                Dim k2 As Double = -1.0# / k
                Dim b2 As Double = y2 - k2 * x2
                Dim x3 As Double = (b2 - b) / (k - k2)
                Dim y3 As Double = k * x3 + b
                ' rp is the caller's pnt object, so Add appends the foot to pnt's own chain.
                Dim rp As piket = pnt
                rp.Add(New piket(x3, y3))
                Return rp
            Catch : Return Nothing : End Try
        End Function
        Function pnt_Perpendicular_ByLen()
            Dim y0 As Double = Me.y
            Dim x0 As Double = Me.x
            Dim y1 As Double = Me.base.y
            Dim x1 As Double = Me.base.x
            Try
                Dim divdir As Double = (y1 - y0) * (x1 - x0)
                Dim k As Double = 1 / divdir
                Dim b As Double = y1 - k * x1

                Return New piket(x1 + k * b, y1 + k * b)
            Catch : Return Nothing : End Try
        End Function
        <Xml.Serialization.XmlIgnore, Browsable(False)> Public ArcData As Object
        <Xml.Serialization.XmlIgnore, Browsable(False)> Public ArcLen2 As Double = 0
        <Xml.Serialization.XmlIgnore, Browsable(False)> Public isArcPiket As Boolean
        <NonSerialized> Public PlanSegment As piket
        <Xml.Serialization.XmlIgnore> Public PlanSegment_R As piket
        <Xml.Serialization.XmlIgnore> Public PlanSegment_L As piket

        <Xml.Serialization.XmlIgnore> Public PlanStart_R As piket
        <Xml.Serialization.XmlIgnore> Public PlanEnd_R As piket
        <Xml.Serialization.XmlIgnore> Public PlanStart_L As piket
        <Xml.Serialization.XmlIgnore> Public PlanEnd_L As piket

        <Xml.Serialization.XmlIgnore> Public ProfLines As arrPikets
        <Xml.Serialization.XmlIgnore> Public RedProfLines As arrPikets
        <Xml.Serialization.XmlIgnore> Public GeoProfLines As arrPikets
        <Xml.Serialization.XmlIgnore> Public ingProfLines As arrPikets
        <NonSerialized> Public ProfilComment As String

        ''' <summary>
        ''' Segment length, or the distance to the given point; a positive ArcLen2 takes priority in
        ''' both cases. A node without base has length 0.
        ''' </summary>
        Function Len(Optional ByVal base As piket = Nothing) As Double
            ' Arc pikets report their arc length, so chain lengths summed in PlanToProfil and
            ' ProfilToPlan follow the curve.
            If ArcLen2 > 0 Then Return ArcLen2
            If base IsNot Nothing Then
                Return System.Math.Sqrt((base.x - Me.x) * (base.x - Me.x) + (base.y - Me.y) * (base.y - Me.y))
            Else
                If pbase Is Nothing Then Return 0
                Return System.Math.Sqrt((pbase.x - Me.x) * (pbase.x - Me.x) + (pbase.y - Me.y) * (pbase.y - Me.y))
            End If
        End Function
        ''' <summary>
        ''' Squared distance without the square root, and without the ArcLen2 override; FindTrg
        ''' compares these sums.
        ''' </summary>
        Function Len2(Optional ByVal base As piket = Nothing) As Double
            If base IsNot Nothing Then
                Return (base.x - Me.x) * (base.x - Me.x) + (base.y - Me.y) * (base.y - Me.y)
            Else
                If pbase Is Nothing Then Return 0
                Return (pbase.x - Me.x) * (pbase.x - Me.x) + (pbase.y - Me.y) * (pbase.y - Me.y)
            End If
        End Function
        ''' <summary>
        ''' Whether x lies between Me.x and base.x, inclusive when mode is set and strict otherwise;
        ''' assumes base.x is the larger value.
        ''' </summary>
        Function InIntervalX(ByVal x As Double, Optional ByVal mode As Boolean = False) As Boolean
            If mode Then
                Return (x >= Me.x And x <= base.x)
            Else
                Return (x > Me.x And x < base.x)
            End If

        End Function
        ''' <summary>
        ''' Whether h lies between the two height marks of this node, inclusive; InIntervalH_0 is
        ''' the strict form. Both throw when a mark is missing.
        ''' </summary>
        Function InIntervalH(ByVal h As Double) As Boolean
            Return (h >= System.Math.Min(H1.H, H2.H) And h <= System.Math.Max(H1.H, H2.H))
        End Function
        Function InIntervalH_0(ByVal h As Double) As Boolean
            Return (h > System.Math.Min(H1.H, H2.H) And h < System.Math.Max(H1.H, H2.H))
        End Function
        ''' <summary>
        ''' Inclusive x range test that works whichever end has the larger x.
        ''' </summary>
        Function PntInDist(ByVal x As Double) As Boolean
            Return (x >= System.Math.Min(Me.x, base.x) And x <= System.Math.Max(Me.x, base.x))
        End Function
        ''' <summary>
        ''' Returns the length computed by ObjAcfNet.LenArc; PlanToProfil takes a positive value as
        ''' p lying on the arc.
        ''' </summary>
        Function InArc(ByVal basePnt As piket, ByVal p As piket, ByVal dopusk As Double) As Double
            Return psm_acad_Global.ObjAcfNet.LenArc(basePnt, p, dopusk)
        End Function
        ''' <summary>
        ''' Point-on-segment test: p is on Me–base when its distances to the two ends add up to the
        ''' segment length.
        ''' </summary>
        Function InLine(ByVal p As piket, Optional ByVal setbase As piket = Nothing, Optional ByVal dopusk As Double = 0) As Boolean
            If p Is Nothing Then Return False
            ' A setbase given here replaces base permanently, not only for this test.
            If setbase IsNot Nothing Then Me.pbase = setbase
            Dim dBP As Double = p.Len(Me.pbase)
            Dim dPb As Double = p.Len(Me)
            Dim dBb As Double = Len()
            ' Without dopusk the difference is rounded to two decimals: on (0,0)-(10,0), p (4,0.1)
            ' gives sums 10.0021, difference rounds to 0 (on the line), while p (4,0.3) gives
            ' 10.0187, rounds to -0.02 (off the line).
            Dim rot As Double = System.Math.Round(Len() - (dBP + dPb), 2)
            If dopusk <> 0 Then
                Return System.Math.Abs(Len() - (dBP + dPb)) <= dopusk
            Else
                Return rot = 0
            End If

        End Function
        ''' <summary>
        ''' Appends a base-less copy of newP at the tail and returns that copy, so later changes to
        ''' newP do not reach the chain. Adding A then B to a lone node N gives N→A→B, with Lastbase
        ''' at B.
        ''' </summary>
        Public Function Add(ByVal newP As piket) As piket
            If Lastbase Is Nothing Then
                pbase = newP.Copy(True)
                pLastBase = pbase
            Else
                pLastBase.base = newP.Copy(True)
                pLastBase = Lastbase.base
            End If
            Return pLastBase
        End Function
        ''' <summary>
        ''' Collects the nodes from position index onward (0 is Me) up to and including the last
        ''' node. A chain with exactly two segments returns Nothing.
        ''' </summary>
        Public Function GetNextNodes(ByVal index As Integer) As arrPikets
            If CountSegments() = 2 Then Return Nothing
            Dim cnt As Integer = 0
            Dim rpg As arrPikets = New arrPikets
            Dim s As Boolean = False
            Me.Reset()
            While True
                Me.MoveNext()
                If cnt >= index Then

                    If Current IsNot Nothing Then
                        rpg.Add(Current)
                    Else
                        Return rpg
                    End If
                End If
                cnt = cnt + 1
            End While

        End Function
        ''' <summary>
        ''' Puts the cursor before Me; must precede a walk, or MoveNext continues from where the
        ''' last walk stopped.
        ''' </summary>
        Public Sub Reset()
            mCurrent = Nothing
        End Sub
        ''' <summary>
        ''' First call moves to Me, later calls to the next node. The result is True only when the
        ''' new Current has a next node, so While MoveNext visits each segment start, and when it
        ''' ends Current holds the last node.
        ''' </summary>
        Public Function MoveNext() As Boolean
            If mCurrent Is Nothing Then
                mCurrent = Me
            Else
                mCurrent = mCurrent.base
            End If
            If mCurrent Is Nothing Then Return False
            If mCurrent.base Is Nothing Then Return False
            Return True
        End Function
        ''' <summary>
        ''' A fresh two-node line copying the current node and its next one; Nothing when the cursor
        ''' is not on a segment.
        ''' </summary>
        Public Function GetCurrentSegment() As piket

            Try
                Dim segm As piket = mCurrent.Copy(True)
                segm.Add(mCurrent.base.Copy(True))
                Return segm
            Catch
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' The copy shares the same H1 and H2 objects and gets at most a one-node copy of base, so
        ''' the rest of the chain is dropped. Name, Lastbase and the cursor are not carried over.
        ''' </summary>
        Public Function Copy(Optional ByVal WithoutBase As Boolean = False) As piket

            If base Is Nothing Or WithoutBase Then
                Return New piket(Me.x, Me.y, H1, H2, Nothing, Me) With {.ID = Me.ID, .MasterH = Me.MasterH, .isArcPiket = Me.isArcPiket, .ArcData = Me.ArcData, .ArcLen2 = Me.ArcLen2, .Tag = Me.Tag}
            Else
                Return New piket(Me.x, Me.y, H1, H2, New piket(base.x, base.y, base.H1, base.H2), Me) With {.ID = Me.ID, .MasterH = Me.MasterH, .isArcPiket = Me.isArcPiket, .ArcData = Me.ArcData, .ArcLen2 = Me.ArcLen2, .Tag = Me.Tag}
            End If
        End Function
        ''' <summary>
        ''' With a base-less p, NewP simply becomes p's base; otherwise p itself is replaced by NewP
        ''' and the old base is kept as NewP's base. Starting from a dummy D, calls with A then B
        ''' give D→A and then B→A, so two calls build a line and the dummy drops out.
        ''' </summary>
        Sub SetPiketORBase(ByRef p As piket, ByVal NewP As piket)
            If NewP Is Nothing Then Exit Sub
            If p.base Is Nothing Then
                p.base = NewP
            Else
                ' The old base is copied before p is replaced, because p.base is read through the
                ' old p.
                Dim bs As piket = p.base.Copy(True)
                p = NewP
                p.base = bs.Copy(True)
            End If
        End Sub
        ''' <summary>
        ''' True when all three triangle nodes have an H1 mark; throws when the chain is shorter
        ''' than three nodes.
        ''' </summary>
        Public Function IsTrgHDefinishen() As Boolean
            Return (Me.H1 IsNot Nothing) And (Me.base.H1 IsNot Nothing) And (Me.base.base.H1 IsNot Nothing)
        End Function
        ''' <summary>
        ''' Clips segment Me against each triangle in trgs that has heights, returning the part
        ''' inside each as a line with heights from the triangle's plane. Each result carries the
        ''' triangle's MyTrgBlock.
        ''' </summary>
        Public Function GetLines(ByVal trgs As arrPikets) As arrPikets
            If trgs Is Nothing Then Return Nothing
            Dim newPlines As New arrPikets
            For i = 0 To trgs.Count - 1
                If trgs(i).IsTrgHDefinishen Then
                    Dim p As New piket(0, 0)
                    Dim trg As piket = trgs(i)
                    Dim IDTrgBlock As Integer = trg.MyTrgBlock
                    ' When IsParallelAnySegmentTrg finds the segment along a triangle side, that
                    ' result is used and the other tests are skipped.
                    If IsParallelAnySegmentTrg(trg, p) Then
                        p.MyTrgBlock = IDTrgBlock
                        newPlines.Add(p)  'Вставка для случая когда сегмент лежит на стороне треугольника
                    Else
                        Dim c As Integer = 0
                        ' c counts the points found so far; an endpoint inside the triangle gets
                        ' its height from tGeth and goes into p through SetPiketORBase.
                        If trg.InTreang(Me.pbase) Then
                            c = c + 1
                            p.SetPiketORBase(p, trg.tGeth(Me.pbase))
                        End If
                        If trg.InTreang(Me) Then
                            c = c + 1
                            p.SetPiketORBase(p, trg.tGeth(Me))
                        End If
                        ' With fewer than two points, the crossings with the triangle's three
                        ' edges are added until c reaches 2.
                        If c < 2 Then
                            Dim op1 As piket = Nothing
                            Dim op2 As piket = Nothing
                            Dim op3 As piket = Nothing
                            trg.Set3Pnt(op1, op2, op3, True)
                            Me.GetPiketInLine(op1, p, c)
                            Me.GetPiketInLine(op2, p, c)
                            Me.GetPiketInLine(op3, p, c)
                        End If
                        ' With two points p is a full line. With one, p is still the dummy (0,0)
                        ' with the point as its base, so the point is read from p.base.
                        If c = 2 Then
                            p.MyTrgBlock = IDTrgBlock
                            newPlines.Add(p)
                        ElseIf c = 1 Then
                            ' A point with two different heights becomes a zero-length line from
                            ' H1 to H2; one with only H1 becomes a zero-length line at that
                            ' height; equal H1 and H2 add nothing.
                            If p.base.H1 IsNot Nothing And p.base.H2 IsNot Nothing Then
                                If p.base.H1.H = p.base.H2.H Then
                                Else
                                    p =
                                        New piket(p.base.x, p.base.y, p.base.H1, Nothing,
                                                    New piket(p.base.x, p.base.y, p.base.H2))
                                    p.MyTrgBlock = IDTrgBlock
                                    newPlines.Add(p)
                                End If
                            ElseIf p.base.H1 IsNot Nothing Then
                                p = New piket(p.base.x, p.base.y, p.base.H1, Nothing,
                                              New piket(p.base.x, p.base.y, p.base.H1))
                                p.MyTrgBlock = IDTrgBlock
                                newPlines.Add(p)
                            End If
                        End If
                    End If
                End If
            Next
            Return newPlines
        End Function
        ''' <summary>
        ''' Counts triangle edges for which CrossLine reports code 2 and Set2Pnt then finds a shared
        ''' stretch; returns True only at exactly two, with ret holding the last stretch found.
        ''' </summary>
        Public Function IsParallelAnySegmentTrg(ByVal trg As piket, ByRef ret As piket) As Boolean
            Dim op1 As piket = Nothing
            Dim op2 As piket = Nothing
            Dim op3 As piket = Nothing
            Dim CountP As Long = 0
            ' WithBase turns the three vertex copies into three separate edges p1→p3, p2→p1 and
            ' p3→p2.
            trg.Set3Pnt(op1, op2, op3, True)
            Dim rPnt(1) As piket
            If CrossLine(op1, op1.base, rPnt) = 2 Then CountP = CountP + Me.Set2Pnt(op1, ret)
            If CrossLine(op2, op2.base, rPnt) = 2 Then CountP = CountP + Me.Set2Pnt(op2, ret)
            If CrossLine(op3, op3.base, rPnt) = 2 Then CountP = CountP + Me.Set2Pnt(op3, ret)
            Return CountP = 2
        End Function

        ''' <summary>
        ''' Finds where Me crosses edge p and gives that point the height interpolated along the
        ''' edge, raising c and feeding setp through SetPiketORBase. Returns Nothing once c is
        ''' already 2 or when there is no proper crossing.
        ''' </summary>
        Function GetPiketInLine(ByVal p As piket, Optional ByRef setp As piket = Nothing, Optional ByRef c As Integer = 0) As piket
            If c = 2 Then Return Nothing
            Dim rPnt(1) As piket
            Dim prpiket As piket = Nothing
            ' ln keeps only the two edge ends with their H1, so pGeth interpolates along this edge
            ' alone.
            Dim ln As piket = New piket(p.x, p.y, p.H1, , New piket(p.base.x, p.base.y, p.base.H1))
            Dim rc As Integer = Me.CrossLine(p, p.base, rPnt)
            ' Only code 0 (a real crossing within both segments) is accepted.
            If rc <> 0 Then Return Nothing
            If rPnt IsNot Nothing Then
                prpiket = New piket(rPnt(0).x, rPnt(0).y, ln.pGeth(rPnt(0)).H1)
                c += 1
            End If
            If setp IsNot Nothing Then Me.SetPiketORBase(setp, prpiket)
            Return prpiket
        End Function
        Function pCrossLine() As Integer
            Return 1
        End Function
        ''' <summary>
        ''' Cross product of the two direction vectors; below 1e-8 the lines count as parallel.
        ''' Directions (1,0) and (2,0) give 0, so they are parallel.
        ''' </summary>
        Function isParallelLine(ByVal b1 As piket, ByVal b2 As piket, ByVal isMsg As Boolean) As Boolean
            If b1 Is Nothing Or b2 Is Nothing Then Return False
            Dim p1 As piket = Me.base
            Dim p2 As piket = Me
            Dim xd As Double = (p1.x - p2.x) * (b2.y - b1.y) - (p1.y - p2.y) * (b2.x - b1.x)
            If isMsg Then psm_function_system.psm_Msg_Box("(i=3)" & System.Math.Abs(xd), MsgBoxStyle.OkOnly, "ПС Профиль")
            Return System.Math.Abs(xd) < 10 ^ -8
        End Function
        ''' <summary>
        ''' When p lies on Ln within 0.01, retP receives a copy of p and r is set to 0; otherwise r
        ''' is left as it was.
        ''' </summary>
        Function Set2Pnt2d_For_ParallerLine(ByVal Ln As piket, ByVal p As piket, ByRef retP As piket, ByRef r As Integer) As Integer
            If Not Ln.InLine(p, dopusk:=0.01) Then Return r
            retP = New piket(p.x, p.y)
            r = 0
            Return r
        End Function
        Function CrossLine(ByVal b1 As piket, ByVal b2 As piket, ByRef ret2da() As piket, Optional ByVal Dopusk As Double = 0, Optional ByVal lineinline As Boolean = True) As Integer
            'Ret2da(0,1) only segments
            Dim retPnt As piket = Nothing
            Dim RetV As Integer = 1
            Dim DopValue As Boolean = False
            If b1 Is Nothing Or b2 Is Nothing Then Return -1
            Dim d As Integer = 5
            Dim p1 As piket = Me.base
            Dim p2 As piket = Me
            ' xd is the cross product of both directions; it is the denominator of both line
            ' parameters below.
            Dim xd As Double = (p1.x - p2.x) * (b2.y - b1.y) - (p1.y - p2.y) * (b2.x - b1.x)
            Dim y As Double
            ' For parallel lines no single point exists; with lineinline each end is checked
            ' against the other segment, and later matches overwrite ret2da entries set by earlier
            ' ones.
            If System.Math.Abs(xd) < 10 ^ -8 Then
                RetV = 2
                If lineinline Then
                    Set2Pnt2d_For_ParallerLine(Me, b1, ret2da(0), RetV)
                    Set2Pnt2d_For_ParallerLine(Me, b2, ret2da(1), RetV)
                    Dim p As piket = New piket(b1.x, b1.y, , , New piket(b2.x, b2.y))
                    Set2Pnt2d_For_ParallerLine(p, Me, ret2da(0), RetV)
                    Set2Pnt2d_For_ParallerLine(p, Me.base, ret2da(1), RetV)
                End If
                Return RetV
            Else
                ' r is the position along Me measured from base (r 0) to Me (r 1); rounding to
                ' five decimals lets crossings at an end count as inside.
                Dim r As Double = System.Math.Round(((p1.x - b1.x) * (b2.y - b1.y) - (p1.y - b1.y) * (b2.x - b1.x)) /
                        xd, d)
                If r < 0 Or r > 1 Then
                    If Dopusk = 0 Then Return 1

                    DopValue = True
                End If
                ' y is the matching position along b1–b2; both must be in 0..1 for a crossing
                ' within both segments.
                y = System.Math.Round(((p1.x - p2.x) * (p1.y - b1.y) - (p1.y - p2.y) * (p1.x - b1.x)) / xd, d)
                If y < 0 Or y > 1 Then
                    If Dopusk = 0 Then Return 1

                    DopValue = True
                End If
                ' When a parameter is out of range and Dopusk is set, the crossing still counts if
                ' an end of one segment is within Dopusk of the other line, and ret2da(0) gets the
                ' perpendicular foot. Otherwise code 1 is returned, with the infinite-line
                ' crossing in ret2da(0).
                If DopValue And Dopusk > 0 Then
                    Dim fdop As Boolean = False
                    Dim l As piket = functions.MakeLine(b1, b2)
                    Dim pant2d() As piket = {Me, Me, l, l}
                    Dim bpik() As piket = {b1, b2, Me, Me.base}
                    For i = 0 To pant2d.Length - 1
                        If Me.IsDopusk(pant2d(i), bpik(i), Dopusk, ret2da(0)) Then
                            fdop = True
                            Exit For
                        End If
                    Next
                    If fdop Then Return 0
                Else
                    RetV = 0
                End If
                ' Example: Me (0,0) with base (2,0) against (1,-1)-(1,1): xd 4, r 0.5, y 0.5, so
                ' the code is 0 and the point is (2 + 0.5 * (0 - 2), 0) = (1,0).
                retPnt = New piket(p1.x + r * (p2.x - p1.x), p1.y + r * (p2.y - p1.y))
                ret2da(0) = retPnt

                Return RetV
            End If
        End Function
        ''' <summary>
        ''' True when p is within dopusk of its perpendicular foot on Ln's infinite line; the foot
        ''' is then put in retP.
        ''' </summary>
        Function IsDopusk(ByVal Ln As piket, ByVal p As piket, ByVal dopusk As Double, ByRef retP As piket) As Boolean
            Dim pPerp As piket = Ln.Pnt_Perpendicular(p)
            If pPerp Is Nothing Then Return False
            If pPerp.Len(p) <= dopusk Then
                retP = pPerp
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Treats rect as an axis box (corners x,y and base) and Me as a segment; True when
        ''' CrossLine reports code 0 against any of the four sides, otherwise False by default.
        ''' </summary>
        Function IntersectRect(ByVal rect As piket) As Boolean
            Dim ret(1) As piket
            If CrossLine(New piket(rect.x, rect.y), New piket(rect.base.x, rect.y), ret, 0, True) = 0 Then Return True
            If CrossLine(New piket(rect.x, rect.y), New piket(rect.x, rect.base.y), ret, 0, True) = 0 Then Return True
            If CrossLine(New piket(rect.base.x, rect.base.y), New piket(rect.base.x, rect.y), ret, 0, True) = 0 Then Return True
            If CrossLine(New piket(rect.base.x, rect.base.y), New piket(rect.x, rect.base.y), ret, 0, True) = 0 Then Return True
        End Function
        ''' <summary>
        ''' Inclusive test against the box from Me (minimum corner) to base (maximum corner); an
        ''' exception, such as a missing p, gives False.
        ''' </summary>
        Function InRect(ByVal p As piket) As Boolean
            Try
                Return (p.x >= Me.x And p.x <= Me.base.x) And (p.y >= Me.y And p.y <= Me.base.y)
            Catch : End Try
        End Function


        ''' <summary>
        ''' Box overlap in single precision through RectangleF.IntersectsWith; widths come from base
        ''' minus Me, so base must be the larger corner. Boxes that only touch at an edge do not
        ''' count.
        ''' </summary>
        Function Intersect_Rect(ByVal rect As piket) As Boolean
            Dim rect1 As Drawing.RectangleF = New Drawing.RectangleF(CSng(Me.x), CSng(Me.y), CSng(Me.base.x - Me.x), CSng(Me.base.y - Me.y))
            Dim rect2 As Drawing.RectangleF = New Drawing.RectangleF(CSng(rect.x), CSng(rect.y), CSng(rect.base.x - rect.x), CSng(rect.base.y - rect.y))
            Intersect_Rect = rect1.IntersectsWith(rect2)
        End Function
        ''' <summary>
        ''' Segment Ln meets box Me when an end lies in the box or it crosses a side; otherwise
        ''' False by default.
        ''' </summary>
        Function Rect_UnionLine(ByVal Ln As piket) As Boolean
            If InRect(Ln) Then Return True
            If InRect(Ln.base) Then Return True
            If Ln.IntersectRect(Me) Then Return True
        End Function

        ''' <summary>
        ''' Point at distance Len from Me toward base; a segment shorter than 1e-7 returns a
        ''' base-less copy of Me. For (0,0)-(3,4), Len 2.5 gives (1.5,2). The divisor comes from
        ''' Len(), so an arc piket divides by its arc length.
        ''' </summary>
        Function PiketByLen(ByVal Len As Double) As piket
            Dim ll As Double = Me.Len()
            If ll < 10 ^ -7 Then Return Copy(True)
            Return New piket(x + Len * ((Me.base.x - Me.x) / ll), y + Len * ((Me.base.y - Me.y) / ll))
        End Function
        ''' <summary>
        ''' True when the two lines share an exactly equal end point.
        ''' </summary>
        Function ShodLine(ByVal a1 As piket, ByVal a2 As piket) As Boolean
            Return a1.PntEqual2D(Me) Or a1.PntEqual2D(Me.base) Or a2.PntEqual2D(Me) Or a2.PntEqual2D(Me.base)
        End Function
        ''' <summary>
        ''' Height at plan point p from the plane through the three triangle nodes' H1 marks; the
        ''' result has an H2 of 0 and keeps H1 when no height is found.
        ''' </summary>
        Function tGeth(ByVal p As piket) As piket
            Dim p1 As piket = Nothing
            Dim p2 As piket = Nothing
            Dim p3 As piket = Nothing
            Me.Set3Pnt(p1, p2, p3, True)
            Dim retP As piket = New piket(p.x, p.y, New descrH(0), New descrH(0))
            Dim a As Double = (p2.x - p1.x) * (p3.y - p1.y) - (p3.x - p1.x) * (p2.y - p1.y)
            ' A zero area a means the three nodes are collinear; heights then come from the edges
            ' that contain p, through pGeth and GetH2from3.
            If a = 0 Then
                Dim hp1 As piket = Nothing
                Dim hp2 As piket = Nothing
                Dim hp3 As piket = Nothing
                If p1.InLine(p) Then hp1 = p1.pGeth(p.Copy(True))
                If p2.InLine(p) Then hp2 = p2.pGeth(p.Copy(True))
                If p3.InLine(p) Then hp3 = p3.pGeth(p.Copy(True))
                Me.GetH2from3(hp1, hp2, hp3, retP)
            Else
                ' Plane interpolation by area ratios: p1 (0,0,H0), p2 (1,0,H10), p3 (0,1,H20) and
                ' p (0.5,0.5) give a 1, zb 5, yc 10, xb and xc 0, so H is 15, which matches the
                ' plane H = 10x + 20y.
                Dim xb As Double = (p.x - p1.x) * (p2.y - p1.y) * (p3.H1.H - p1.H1.H)
                Dim xc As Double = (p3.x - p1.x) * (p.y - p1.y) * (p2.H1.H - p1.H1.H)
                Dim zb As Double = (p.x - p1.x) * (p3.y - p1.y) * (p2.H1.H - p1.H1.H)
                Dim yc As Double = (p2.x - p1.x) * (p.y - p1.y) * (p3.H1.H - p1.H1.H)

                retP.H1.H = p1.H1.H + (zb + yc - xb - xc) / a
            End If
            Return retP
        End Function

        ''' <summary>
        ''' Copies the three triangle nodes without bases; WithBase links them into edges p1→p3,
        ''' p2→p1, p3→p2 made of further copies. Missing nodes are left as Nothing by On Error
        ''' Resume Next.
        ''' </summary>
        Private Sub Set3Pnt(ByRef p1 As piket, ByRef p2 As piket, ByRef p3 As piket, Optional ByVal WithBase As Boolean = False)
            On Error Resume Next
            p1 = Copy(True)
            p2 = base.Copy(True)
            p3 = base.base.Copy(True)
            If WithBase Then
                p1.base = p3.Copy(True)
                p2.base = p1.Copy(True)
                p3.base = p2.Copy(True)
            End If
        End Sub

        ''' <summary>
        ''' Point-in-triangle test by the sign of three cross products, one per edge; a degenerate
        ''' triangle instead asks whether p lies on both edges p1→p3 and p2→p1.
        ''' </summary>
        Function InTreang(ByVal p As piket) As Boolean
            Dim p1 As piket = Nothing
            Dim p2 As piket = Nothing
            Dim p3 As piket = Nothing
            Me.Set3Pnt(p1, p2, p3, True)
            If Not Me.isLine Then
                ' The tests are strict, so a point exactly on an edge counts as inside only when
                ' interior points give negative products; the result depends on the node order.
                Dim p12Check As Boolean = ((p.x - p1.x) * (p2.y - p1.y) - (p.y - p1.y) * (p2.x - p1.x) > 0)
                Dim p23Check As Boolean = ((p.x - p2.x) * (p3.y - p2.y) - (p.y - p2.y) * (p3.x - p2.x) > 0)
                Dim p31Check As Boolean = ((p.x - p3.x) * (p1.y - p3.y) - (p.y - p3.y) * (p1.x - p3.x) > 0)
                Dim V As Double = ((p.x - p3.x) * (p1.y - p3.y) - (p.y - p3.y) * (p1.x - p3.x))
                Return p12Check = p23Check And p23Check = p31Check
            Else
                Return p1.InLine(p) And p2.InLine(p)
            End If
        End Function
        Function IsTrgAnyH1orH2ref() As Boolean

        End Function
        ''' <summary>
        ''' An H2 height of exactly -1 counts as not actual; a missing H2 returns False.
        ''' </summary>
        Function isH2ValueActual() As Boolean
            If H2 IsNot Nothing Then
                Return Not (H2.H = -1)
            End If
        End Function

        ''' <summary>
        ''' Base-less copies of every node except the last, since MoveNext is False there; for a
        ''' chain that repeats its first point at the end this gives each vertex once.
        ''' </summary>
        Function getVertex() As List(Of piket)
            Dim Vertexes As List(Of piket) = New List(Of piket)()
            Reset()
            While MoveNext()
                Vertexes.Add(Current.Copy)
            End While
            Return Vertexes
        End Function

        'Возвращает значение, указывающее, находится ли точка (Х, Y) внутри полигона
        Function InPolygon(ByVal X As Double, ByVal Y As Double) As Boolean

            Dim result As Boolean = False
            Dim refPoints As List(Of piket) = getVertex()
            Dim j As Integer = refPoints.Count
            For i As Integer = 0 To j - 1

                Dim f As Integer = (i + 1) Mod (j)

                'Проверяем, лежит ли точка в промежутке изменения Y
                If (Not ((Y > refPoints(i).y) Xor (Y > refPoints(f).y))) Then Continue For

                'Проверяем по оси X, пересекает ли луч звено
                If ((X > (refPoints(i).x + (refPoints(f).x - refPoints(i).x) * (Y - refPoints(i).y) / (refPoints(f).y - refPoints(i).y)))) Then result = Not (result)
            Next

            Return result

        End Function
        ''' <summary>
        ''' Builds a rectangle reaching w to each side of segment Me–base and tests p against it; on
        ''' success retv receives the rectangle, otherwise False by default.
        ''' </summary>
        Function InPolygonInline(ByVal p As piket, ByVal w As Double, ByRef retv As piket) As Boolean
            Dim alfa As Double = 0
            Try
                alfa = Math.Atan2(Me.base.y - Me.y, Me.base.x - Me.x)
            Catch
            End Try
            Dim l As New piket(x + w * Math.Cos(alfa + Math.PI / 2), y + w * Math.Sin(alfa + Math.PI / 2))
            l.Add(New piket(x + w * Math.Cos(alfa - Math.PI / 2), y + w * Math.Sin(alfa - Math.PI / 2)))
            l.Add(New piket(base.x + w * Math.Cos(alfa - Math.PI / 2), base.y + w * Math.Sin(alfa - Math.PI / 2)))
            l.Add(New piket(base.x + w * Math.Cos(alfa + Math.PI / 2), base.y + w * Math.Sin(alfa + Math.PI / 2)))
            ' The first corner is repeated so that getVertex, which skips the last node, returns
            ' all four corners.
            l.Add(New piket(l.x, l.y))
            If l.InPolygon(p.x, p.y) Then
                retv = l
                Return True
            End If
        End Function

        ''' <summary>
        ''' True when the three triangle nodes are exactly collinear; a missing node gives False
        ''' through On Error Resume Next.
        ''' </summary>
        Function isLine() As Boolean
            Dim p1 As piket = Nothing
            Dim p2 As piket = Nothing
            Dim p3 As piket = Nothing
            Me.Set3Pnt(p1, p2, p3)
            On Error Resume Next
            Return (p1.x - p2.x) * (p3.y - p2.y) - (p1.y - p2.y) * (p3.x - p2.x) = 0
        End Function
        ''' <summary>
        ''' Finds the shared stretch of Me and edge p: Me's ends that lie on p get p's interpolated
        ''' heights, and p's ends that lie on Me fill the remaining slots. Returns 1 with that
        ''' stretch in ret only when both ends were found, otherwise 0.
        ''' </summary>
        Private Function Set2Pnt(ByVal p As piket, ByRef ret As piket) As Long
            Dim p1 As piket = Nothing
            Dim p2 As piket = Nothing
            If p.InLine(Me.Copy(True)) Then p1 = p.pGeth(Me.Copy(True))
            If p.InLine(Me.base.Copy(True)) Then p2 = p.pGeth(Me.base.Copy(True))
            If Me.Copy.InLine(p.Copy(True)) And p1 Is Nothing Then p1 = p.Copy(True)
            If Me.Copy.InLine(p.base.Copy(True)) And p2 Is Nothing Then p2 = p.base.Copy(True)

            If p1 Is Nothing Or p2 Is Nothing Then Exit Function
            ret = New piket(p1.x, p1.y, p1.H1, , New piket(p2.x, p2.y, p2.H1))
            Return 1
        End Function
        ''' <summary>
        ''' Fills ret's H1 and H2 from pairs of edge heights; the pair (p2,p3) overwrites (p1,p2),
        ''' and (p3,p1) is tried only when one of the three is Nothing.
        ''' </summary>
        Private Sub GetH2from3(ByVal p1 As piket, ByVal p2 As piket, ByVal p3 As piket, ByRef ret As piket)
            Me.GetH1from2(p1, p2, ret)
            Me.GetH1from2(p2, p3, ret)
            Dim c As Boolean = p1 IsNot Nothing And p2 IsNot Nothing And p3 IsNot Nothing
            If Not c Then Me.GetH1from2(p3, p1, ret)
        End Sub
        ''' <summary>
        ''' ret must already hold both descrH objects, as tGeth's retP does.
        ''' </summary>
        Private Sub GetH1from2(ByVal p1 As piket, ByVal p2 As piket, ByRef ret As piket)
            If p1 Is Nothing Or p2 Is Nothing Then Exit Sub
            ret.H1.H = p1.H1.H
            ret.H2.H = p2.H1.H
        End Sub

        ''' <summary>
        ''' Whether rectangle r and triangle Me overlap: a triangle node in the box, a box corner in
        ''' the triangle, or an edge crossing from CrossRectTrg.
        ''' </summary>
        Function UnionRectAndTrg(ByVal r As piket, ByVal size As Integer) As Boolean

            If r.InRect(Me.Copy(True)) Then Return True
            If r.InRect(Me.base.Copy(True)) Then Return True
            If r.InRect(Me.base.base.Copy(True)) Then Return True

            If InTreang(New piket(r.x, r.y)) Then Return True
            If InTreang(New piket(r.base.x, r.y)) Then Return True
            If InTreang(New piket(r.base.x, r.base.y)) Then Return True
            If InTreang(New piket(r.x, r.base.y)) Then Return True

            If r.CrossRectTrg(Me) Then Return True
            Return False

        End Function
        ''' <summary>
        ''' For each triangle edge, runs CrossLine from the box's (x, y) corner to each of the four
        ''' corners, so the segments checked are the two sides at that corner, the diagonal and a
        ''' zero-length one. True on the first code 0; otherwise False by default.
        ''' </summary>
        Function CrossRectTrg(ByVal trg As piket) As Boolean
            Dim TGLN(2) As piket
            trg.Set3Pnt(TGLN(0), TGLN(1), TGLN(2), True)
            Dim ret(1) As piket
            For i = 0 To TGLN.Length - 1
                If TGLN(i).CrossLine(Me, New piket(x, y), ret, , True) = 0 Then Return True
                If TGLN(i).CrossLine(Me, New piket(base.x, y), ret, , True) = 0 Then Return True
                If TGLN(i).CrossLine(Me, New piket(base.x, base.y), ret, , True) = 0 Then Return True
                If TGLN(i).CrossLine(Me, New piket(x, base.y), ret, , True) = 0 Then Return True
            Next
        End Function
        ''' <summary>
        ''' Same corner segments as CrossRectTrg against one line; an exception gives False.
        ''' </summary>
        Function CrossRectline(ByVal ln As piket) As Boolean

            Try
                Dim ret(1) As piket
                If ln.CrossLine(Me, New piket(x, y), ret, , True) = 0 Then Return True
                If ln.CrossLine(Me, New piket(base.x, y), ret, , True) = 0 Then Return True
                If ln.CrossLine(Me, New piket(base.x, base.y), ret, , True) = 0 Then Return True
                If ln.CrossLine(Me, New piket(x, base.y), ret, , True) = 0 Then Return True
            Catch
                Return False
            End Try

        End Function
        ''' <summary>
        ''' New three-node chain from copies of the points; Add works here because the first copy
        ''' starts with an empty Lastbase.
        ''' </summary>
        Function CreateTreang(ByVal p1 As piket, ByVal p2 As piket, ByVal p3 As piket) As piket
            Dim retStruct As piket = p1.Copy(True)
            retStruct.Add(p2)
            retStruct.Add(p3)
            Return retStruct
        End Function
        ''' <summary>
        ''' Tries every triple of p and keeps the triangle that contains Me with the smallest sum of
        ''' squared distances from Me to its nodes; a, b and c receive its indices. The search grows
        ''' with the cube of the point count.
        ''' </summary>
        Function FindTrg(ByVal p As arrPikets, ByRef a As Integer, ByRef b As Integer, ByRef c As Integer) As piket
            Dim minTrg As piket = Nothing
            Dim minLen As Double = Double.MaxValue
            For i As Long = 0 To p.Count - 1
                For i2 As Long = i + 1 To p.Count - 1
                    For i3 As Long = i2 + 1 To p.Count - 1
                        Dim fl As Boolean = True
                        If fl Then
                            Dim LenTrg As Double = SumLen2(p(i), p(i2), p(i3))
                            Dim trgNew As piket = CreateTreang(p(i), p(i2), p(i3))
                            If trgNew.InTreang(Me) Then
                                If LenTrg < minLen Then
                                    a = i
                                    b = i2
                                    c = i3
                                    minLen = LenTrg
                                    minTrg = trgNew
                                End If
                            End If
                        End If
                    Next
                Next
            Next
            ' The chosen triangle is rejected, returning Nothing, when any other point lies inside
            ' it.
            If minTrg IsNot Nothing Then
                For i4 As Integer = 0 To p.Count - 1
                    If i4 <> a And i4 <> b And i4 <> c Then
                        If minTrg.InTreang(p(i4)) Then Return Nothing
                    End If

                Next

            End If
            Return minTrg
        End Function
        ''' <summary>
        ''' Squared distances from Me to the three points.
        ''' </summary>
        Private Function SumLen2(ByVal p1 As piket, ByVal p2 As piket, ByVal p3 As piket) As Double
            Return Len2(p1) + Len2(p2) + Len2(p3)
        End Function
        ''' <summary>
        ''' True when any node of triangle Me lies inside trg; nodes that coincide exactly with a
        ''' trg node are not tested.
        ''' </summary>
        Function TrgPntInTrg(ByVal trg As piket) As Boolean
            If Not EqualTrgAnyPnts(trg) Then
                If trg.InTreang(Me) Then Return True
            End If
            If Not base.EqualTrgAnyPnts(trg) Then
                If trg.InTreang(base) Then Return True
            End If
            If Not base.base.EqualTrgAnyPnts(trg) Then
                If trg.InTreang(base.base) Then Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Whether this point coincides exactly with any of the three trg nodes.
        ''' </summary>
        Function EqualTrgAnyPnts(ByVal trg As piket) As Boolean
            Return PntEqual2D(trg) Or PntEqual2D(trg.base) Or PntEqual2D(trg.base.base)
        End Function

        ''' <summary>
        ''' Same two ends in either direction; r above 0 compares rounded coordinates.
        ''' </summary>
        Function EqualLine(ByVal Ln As piket, Optional ByVal r As Integer = 0, Optional ByVal isMsg As Boolean = False) As Boolean
            If r = 0 Then
                Return (PntEqual2D(Ln) And base.PntEqual2D(Ln.base)) Or (PntEqual2D(Ln.base) And base.PntEqual2D(Ln))
            Else
                Return (PntEqual2D(Ln, r) And base.PntEqual2D(Ln.base, r)) Or (PntEqual2D(Ln.base, r) And base.PntEqual2D(Ln, r))
            End If
        End Function
        ''' <summary>
        ''' Matches the same node order, or the order shifted by one (Me to trg.base and so on);
        ''' other orders return False by default.
        ''' </summary>
        Function EqualTrg2D(ByVal trg As piket) As Boolean
            If PntEqual2D(trg) And base.PntEqual2D(trg.base) And base.base.PntEqual2D(trg.base.base) Then
                Return True
            ElseIf PntEqual2D(trg.base) And base.PntEqual2D(trg.base.base) And base.base.PntEqual2D(trg) Then
                Return True
            End If
        End Function
        ''' <summary>
        ''' XmlSerializer writes public fields and read/write properties, so the base chain appears
        ''' as nested elements and XmlIgnore members are left out.
        ''' </summary>
        Public Function ToXmlString() As String

            Dim writer As New Xml.Serialization.XmlSerializer(GetType(piket))

            Dim sb As New System.Text.StringBuilder()
            Dim stringWriter As New System.IO.StringWriter(sb, System.Globalization.CultureInfo.InvariantCulture)

            writer.Serialize(stringWriter, Me)

            Return sb.ToString

        End Function
        ''' <summary>
        ''' Returns Nothing if serialising fails.
        ''' </summary>
        Function XmlToString_Piket() As String
            Try
                Dim writer As New Xml.Serialization.XmlSerializer(GetType(piket))

                Dim sb As New System.Text.StringBuilder()
                Dim stringWriter As New System.IO.StringWriter(sb, System.Globalization.CultureInfo.InvariantCulture)

                writer.Serialize(stringWriter, Me)

                Try
                    ' Also tries to write the XML to a fixed local file in code page 1251,
                    ' ignoring any failure.
                    System.IO.File.WriteAllText("c:\work\pitet_example.txt", sb.ToString, System.Text.Encoding.GetEncoding(1251))
                Catch
                End Try

                Return sb.ToString
            Catch ex As Exception
            End Try

        End Function
        ''' <summary>
        ''' Returns Nothing when the text cannot be read as a piket. Lastbase is not restored, so
        ''' Add on the result replaces base.
        ''' </summary>
        Public Shared Function FromXmlString(ByVal xmlStr As String) As piket
            Try
                Dim reader As New Xml.Serialization.XmlSerializer(GetType(piket))
                Dim sb As New System.Text.StringBuilder()

                Dim stringReader As New System.IO.StringReader(xmlStr)
                Try
                    Return CType(reader.Deserialize(stringReader), piket)
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try

            Return Nothing
        End Function
        ''' <summary>
        ''' Profile height at posX on a chain whose x values grow along it. Ends match after
        ''' rounding to four decimals, and positions inside a segment are interpolated by
        ''' pGetCurrentH on that segment's node.
        ''' </summary>
        Public Shared Function GetHByXpos(ByVal posX As Double, ByVal ProfilLines As piket) As descrH
            ProfilLines.Reset()
            Dim x1, x2, h As Double
            While ProfilLines.MoveNext
                x1 = System.Math.Round(ProfilLines.Current.x, 4)
                x2 = System.Math.Round(ProfilLines.Current.base.x, 4)
                ' Rounding both sides to four decimals lets positions that differ only by floating
                ' error hit an end exactly.
                h = System.Math.Round(posX, 4)
                If x2 = h Then Return ProfilLines.Current.base.H1
                If x1 = h Then Return ProfilLines.Current.H1
                If (h > x1 And h < x2) Then
                    Dim p As piket = ProfilLines.Current.pGetCurrentH(h)
                    Try : Return p.H1 : Catch : Continue While : End Try
                End If
            End While
            ' A height of -999 with a text label marks a position that is not covered.
            Return New descrH(-999, "не определен")
        End Function

        ''' <summary>
        ''' Plan point on the segment where the height equals H, strictly between the two end
        ''' heights; Nothing otherwise, including flat segments.
        ''' </summary>
        Function pGetPlanPntByH(ByVal H As Double) As piket
            Dim hMin As Double = System.Math.Min(Me.H1.H, Me.base.H1.H)
            Dim hMax As Double = System.Math.Max(Me.H1.H, Me.base.H1.H)
            If H > hMin And H < hMax Then
                Dim dh As Double = System.Math.Abs(hMin - hMax)
                If dh > 10 ^ -6 Then
                    Dim dl As Double = Me.Len()
                    ' Distance from the lower end in proportion to the height: H1 10, base 20,
                    ' length 50 and H 12 give 10; when Me is the higher end it becomes 50 - 10 =
                    ' 40 from Me.
                    Dim ddH As Double = System.Math.Abs(hMin - H) * dl / System.Math.Abs(hMin - hMax)
                    If Me.H1.H > Me.base.H1.H Then ddH = dl - ddH
                    Return Me.PiketByLen(ddH)
                End If
            End If
            Return Nothing
        End Function

        Private _HOR As List(Of piket)
        <Xml.Serialization.XmlIgnore, Browsable(False)>
        Public Property HORIZONTAL As List(Of piket)
            Get
                Return _HOR
            End Get
            Set(ByVal value As List(Of piket))
                _HOR = value
            End Set
        End Property

        ''' <summary>
        ''' Contour line at height H across the triangle: the first two edges that cross H give its
        ''' two ends; Nothing when fewer than two do, such as a contour through a node exactly.
        ''' </summary>
        Function pGetPlanGorizontal(ByVal H As Double) As piket
            ' The three triangle edges are Me→base, base→base.base and a new segment from Me to
            ' base.base.
            Dim trg() As piket = {Me, Me.base, New piket(x, y, H1, , base.base)}
            Dim retOBJ As piket = Nothing
            For Each p1 As piket In trg
                Dim pn As piket = p1.pGetPlanPntByH(H)
                If pn IsNot Nothing Then
                    If retOBJ Is Nothing Then
                        retOBJ = New piket(pn.x, pn.y, New descrH(H))
                    Else
                        retOBJ.Add(New piket(pn.x, pn.y, New descrH(H)))
                        Return retOBJ
                    End If

                End If
            Next
            Return Nothing
        End Function


        ''' <summary>
        ''' Profile height at x from the first segment whose x range contains it, interpolated by
        ''' pGethProfil on a fresh copy so the chain is not changed. Any exception gives Nothing.
        ''' </summary>
        Function pGetCurrentH(ByVal x As Double, Optional ByVal isLast As Boolean = False) As piket
            Try
                Dim posX As Double = x
                Me.Reset()
                While Me.MoveNext
                    Dim x1 As Double = Me.GetCurrentSegment.x
                    Dim x2 As Double = Me.GetCurrentSegment.base.x
                    If posX >= x1 And posX <= x2 Then
                        Return Me.GetCurrentSegment.pGethProfil(New piket(posX, 0))
                    End If
                End While
                ' With isLast, a second pass moves x back by 0.1 so a position up to 0.1 past the
                ' last node still finds a segment.
                If isLast Then
                    posX = posX - 0.1
                    Me.Reset()
                    While Me.MoveNext
                        Dim x1 As Double = Me.GetCurrentSegment.x
                        Dim x2 As Double = Me.GetCurrentSegment.base.x
                        If posX >= x1 And posX <= x2 Then
                            Return Me.GetCurrentSegment.pGethProfil(New piket(posX, 0))
                        End If
                    End While
                End If
            Catch : End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Maps a plan chain to profile x values, cumulative plan length times ms.x, in one of four
        ''' modes chosen by which optional arguments are given.
        ''' </summary>
        Function PlanToProfil(ByVal ms As piket, Optional ByVal BaseLen As Double = 0, Optional ByVal BasepPlan As piket = Nothing, Optional pPlan As piket = Nothing, Optional ByVal RelLns As arrPikets = Nothing, Optional ByVal Dopusk As Double = 0) As piket
            Dim lenLen As Double = 0
            If pPlan Is Nothing Then
                If RelLns Is Nothing Then
                    ' With no pPlan and no RelLns: a profile chain from (0,0) with one node at
                    ' each segment end, all at height level 0; PlanSegment is left holding the
                    ' last segment.
                    Dim rp As piket = New piket(0, 0)
                    rp.PlanSegment = Me.Copy
                    Me.Reset()
                    While Me.MoveNext()
                        lenLen += Me.Current.Len * ms.x
                        rp.PlanSegment = Me.Current.Copy()
                        rp.Add(New piket(lenLen, 0, , , , , Me.Current.Name))
                    End While
                    Return rp
                Else
                    Dim cnt As Integer = 0
                    ' With RelLns: same positions, but each node takes its height from RelLns(0)
                    ' through GetHByXpos, and the start takes RelLns(0)'s first height.
                    Dim r As piket = New piket(0, 0, RelLns(0).H1)
                    r.PlanSegment = Me.Copy
                    Me.Reset()
                    Dim hCur As descrH
                    While Me.MoveNext()
                        lenLen += Me.Current.Len * ms.x
                        r.PlanSegment = Me.Current.Copy()
                        hCur = GetHByXpos(lenLen, RelLns(0))
                        r.Add(New piket(lenLen, 0, hCur, , , , Me.Current.Name))
                    End While
                    Return r
                End If
            Else
                ' With BasepPlan: profile x is BaseLen plus the straight distance from BasepPlan,
                ' scaled by ms.x; a pPlan with base gives a two-point line.
                If BasepPlan IsNot Nothing Then
                    If pPlan.base Is Nothing Then
                        Return New piket(BaseLen * ms.x + pPlan.Len(BasepPlan) * ms.x, 0, pPlan.H1)
                    Else
                        Return New piket(BaseLen * ms.x + pPlan.Len(BasepPlan) * ms.x, 0, pPlan.H1, ,
                                                    New piket(BaseLen * ms.x + pPlan.base.Len(BasepPlan) * ms.x, 0, pPlan.base.H1))
                    End If
                Else
                    ' Otherwise the walk looks for the segment holding pPlan (by arc length for
                    ' arc pikets, by InLine with Dopusk otherwise) and adds the distance from that
                    ' segment's start to the length already walked.
                    Me.Reset()
                    While Me.MoveNext()
                        If pPlan.base Is Nothing Then
                            If Me.Current.isArcPiket Then
                                Dim ln As Double = Me.Current.InArc(Me.Current, pPlan, Dopusk)
                                If ln > 0 Then
                                    Dim rp As piket = New piket(lenLen + ln * ms.x, 0, pPlan.H1)
                                    rp.PlanSegment = Me.Current.Copy
                                    Return rp
                                End If
                            Else
                                Dim bb As Boolean = Me.Current.InLine(pPlan, Nothing, Dopusk)
                                If bb Then
                                    Dim rp As piket = New piket(lenLen + pPlan.Len(Me.Current) * ms.x, 0, pPlan.H1)
                                    rp.PlanSegment = Me.Current.Copy
                                    Return rp
                                End If
                            End If
                        Else
                            ' A pPlan line is placed only when both its ends lie on the same plan
                            ' segment.
                            If Me.Current.InLine(pPlan, , Dopusk) And Me.Current.InLine(pPlan.base, , Dopusk) Then
                                Dim rp As piket = New piket(lenLen + pPlan.Len(Me.Current) * ms.x, 0, pPlan.H1)
                                rp.Add(New piket(lenLen + pPlan.base.Len(Me.Current) * ms.x, 0, pPlan.base.H1))
                                rp.PlanSegment = Me.Current.Copy
                                Return rp
                            End If
                        End If

                        ' The length is added only after the tests, so lenLen is always the
                        ' profile x of the current segment's start.
                        lenLen += Me.Current.Len * ms.x
                    End While
                End If

            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Inverse of PlanToProfil: finds the plan segment stored in proObj.PlanSegment and returns
        ''' the point ox minus the preceding length along it. lenSum adds unscaled lengths, so ox
        ''' must be in plan units.
        ''' </summary>
        Public Function ProfilToPlan(ByVal proObj As piket, ByVal ox As Double) As piket
            Me.Reset()
            Dim lenSum As Double = 0
            While Me.MoveNext

                If proObj.PlanSegment.PntEqual2D(Me.Current) And proObj.PlanSegment.base.PntEqual2D(Me.Current.base) Then


                    Return proObj.PlanSegment.PiketByLen(ox - lenSum)

                Else
                    Try
                        ' When the active route is GNB, a segment also matches when either end of
                        ' PlanSegment lies on it; exceptions in this branch are ignored.
                        If psm_Global.psm_Vars.ActiveTrassa.IsGNB Then

                            Dim l As piket = psm_User.functions.MakeLine(Me.Current, Me.Current.base)
                            If l IsNot Nothing Then
                                If l.InLine(proObj.PlanSegment) Or l.InLine(proObj.PlanSegment.base) Then
                                    Return Me.Current.PiketByLen(ox - lenSum)
                                End If
                            End If
                        End If

                    Catch

                    End Try

                End If
                lenSum += Me.Current.Len

            End While

            Return Nothing
        End Function

    End Class
End Namespace
