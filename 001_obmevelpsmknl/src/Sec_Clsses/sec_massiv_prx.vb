' Holds the editable sizes, in millimetres, of an FBS block and of the layered base under it, for
' display in a property grid. The ExpandableObjectConverter lets each object unfold into its
' properties, and the DisplayName and Description attributes supply the captions. OsnGabarit
' combines its layer heights and side offset into derived sizes: dx_osnovanie for width growth,
' and dy_osnovanie and gH for height. A stored -1 for the concrete, gravel or sand layer acts as a
' placeholder, and the getters replace it with a default read from global settings. Both classes
' are serializable, except for the drawing positions of FBS.
Imports System.ComponentModel

Namespace Sec_Clsses
#Region "FBS"
    <TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    <Serializable()>
    Public Class FBS
        Inherits sys_filter_propertyBase

        ''' <summary>
        ''' Takes the width and the two heights; the heights go into String fields and are turned
        ''' back into Integer by the property getters.
        ''' </summary>
        Public Sub New(ByVal nW As Integer, ByVal nh1 As Integer, ByVal nh2 As Integer)
            Me._w = nW
            Me._h1 = nh1
            Me._h2 = nh2
        End Sub

        ''' <summary>
        ''' These defaults stay when the parameterless constructor is used, and they make ToString
        ''' give 1180x210:390.
        ''' </summary>
        Private _w As Integer = 1180
        Private _h1 As String = 210
        Private _h2 As String = 390

        <System.ComponentModel.DisplayName("над поверхн."),
         System.ComponentModel.Description("Высота выступа ФБС над поверхностью земли, мм.")>
        Public Property h1() As Integer
            Get
                Return _h1
            End Get
            Set(ByVal value As Integer)
                _h1 = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Ширина"),
         System.ComponentModel.Description("Ширина ФБС, мм.")>
        Public Property w() As Integer
            Get
                Return _w
            End Get
            Set(ByVal value As Integer)
                _w = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("под поверхн."),
         System.ComponentModel.Description("Высота засыпки ФБС, мм.")>
        Public Property h2() As Integer
            Get
                Return _h2
            End Get
            Set(ByVal value As Integer)
                _h2 = value
            End Set
        End Property

        ''' <summary>
        ''' Horizontal drawing positions are worked out at draw time. NonSerialized keeps them out
        ''' of saved data, so a deserialized object has them at 0, and Browsable(False) hides them
        ''' from the grid.
        ''' </summary>
        <NonSerialized()>
        Private _drawX1 As Double = 0

        <NonSerialized()>
        Private _drawX2 As Double = 0

        <System.ComponentModel.Browsable(False)>
        Public Property drawX1 As Double
            Get
                Return _drawX1
            End Get
            Set(ByVal value As Double)
                _drawX1 = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Property drawX2 As Double
            Get
                Return _drawX2
            End Get
            Set(ByVal value As Double)
                _drawX2 = value
            End Set
        End Property

        ''' <summary>
        ''' Formats the object as width x height above ground : fill height, which is the text the
        ''' grid shows while the object is collapsed.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _w & "x" & _h1 & ":" & _h2
        End Function

        Public Sub New()

        End Sub
    End Class
#End Region


    ''' <summary>
    ''' Отступы фиг.з основания
    ''' </summary>
    <TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    <Serializable()>
    Public Class OsnGabarit
        Inherits sys_filter_propertyBase

        ''' <summary>
        ''' The offset and the concrete height are held as text, and the other layers as Integer; -1
        ''' in _y, _y1 or _y2 means that the settings default is used.
        ''' </summary>
        Private _x As String = "0"
        Private _hm As Integer = 0
        Private _y As String = "0"
        Private _y1, _y2 As Integer


        ''' <summary>
        ''' Adds the side offset once for each of the concrete, gravel and sand layers thicker than
        ''' zero; the monolith layer adds nothing. Example: w=100 with concrete 100, gravel 0 and
        ''' sand 50 gives 200.
        ''' </summary>
        Public Function dx_osnovanie() As Integer
            Dim dx As Integer = 0
            If CDbl(Me.h) > 0 Then dx = dx + CDbl(Me.w)
            If Me.hCh > 0 Then dx = dx + CDbl(Me.w)
            If Me.hpesok > 0 Then dx = dx + CDbl(Me.w)
            Return dx
        End Function

        ''' <summary>
        ''' Collects the positive layer heights in the order monolith, concrete, gravel, sand, drops
        ''' the last one collected and sums the rest. Example: 200, 100, 0, 50 gives the list 200,
        ''' 100, 50; without the 50 the sum is 300. A single layer gives 0.
        ''' </summary>
        Public Function dy_osnovanie() As Integer
            Dim _list As New List(Of Integer)
            If Me.hmonolit > 0 Then _list.Add(Me.hmonolit)
            If CDbl(Me.h) > 0 Then _list.Add(CInt(Me.h))
            If Me.hCh > 0 Then _list.Add(Me.hCh)
            If Me.hpesok > 0 Then _list.Add(Me.hpesok)

            If _list.Count = 0 Then Return 0
            Dim dy As Integer = 0
            _list.RemoveAt(_list.Count - 1)
            For Each _item As Integer In _list
                dy += _item
            Next
            Return dy
        End Function

        ''' <summary>
        ''' True when concrete, gravel and monolith are all zero, whatever the sand height is,
        ''' including zero.
        ''' </summary>
        Public Function OnovanieOnlyPesok() As Boolean
            Return CDbl(Me.h) = 0 And Me.hCh = 0 And Me.hmonolit = 0
        End Function

        <System.ComponentModel.DisplayName("1 Отступы"),
 System.ComponentModel.Description("Отступы для основания слева и справа, мм.")>
        Public Property w() As String
            Get
                Return _x
            End Get
            Set(ByVal value As String)
                ' Non-numeric input is ignored, and numeric input is rounded by CInt, so "12.6" is
                ' stored as "13".
                If Global.psm_sys.IsNumeric(value) Then _x = CInt(value).ToString
            End Set
        End Property

        <System.ComponentModel.DisplayName("2. Монолит. ж/б основание"),
         System.ComponentModel.Description("Высота слоя монолитного железобетонного основания, мм.")>
        Public Property hmonolit() As Integer
            Get
                Return _hm
            End Get
            Set(ByVal value As Integer)
                ' A negative height is ignored and the old value stays.
                If value < 0 Then Return
                _hm = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("3. Бетонная подготовка"),
        System.ComponentModel.Description("Высота слоя бетонной подгтовки, мм.")>
        Public Property h() As String
            Get
                Try
                    ' The "-1" placeholder returns the concrete default from global settings; if
                    ' reading the settings throws, the empty Catch falls through and "-1" itself
                    ' is returned.
                    If _y = "-1" Then Return psm_Global.psm_vars.psmSettings.podgotovka_beton_default
                Catch
                End Try

                Return _y
            End Get
            Set(ByVal value As String)
                If Global.psm_sys.IsNumeric(value) Then _y = CInt(value).ToString
            End Set
        End Property

        <System.ComponentModel.DisplayName("4. Подготовка щебенем"),
        System.ComponentModel.Description("Высота слоя щебеночной подготовки, мм.")>
        Public Property hCh() As Integer
            Get
                Try
                    ' A -1 maps to the gravel default from settings, with the same fall-through to
                    ' -1 on an exception.
                    If _y1 = -1 Then Return psm_Global.psm_vars.psmSettings.podgotovka_gravel_default
                Catch
                End Try

                Return _y1
            End Get
            Set(ByVal value As Integer)
                ' Negatives are rejected here, so this setter never writes the -1 placeholder into
                ' _y1.
                If value < 0 Then Return
                _y1 = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("5. Песок."),
        System.ComponentModel.Description("Высота песчаной подготовки, мм.")>
        Public Property hpesok() As Integer
            Get
                Try
                    ' A -1 maps to podgotovka_beton_default from settings.
                    If _y2 = -1 Then Return psm_Global.psm_vars.psmSettings.podgotovka_beton_default
                Catch
                End Try

                Return _y2
            End Get
            Set(ByVal value As Integer)
                If value < 0 Then Return

                _y2 = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property gH As Integer
            Get
                ' Gives the total base thickness from the four layer getters, so a placeholder
                ' counts as its default; the side offset is not included.
                Return Me.hmonolit + CDbl(Me.h) + Me.hCh + Me.hpesok
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Reads the raw fields, so a placeholder shows as -1 rather than as its default.
            Return " монол. ж/б. " & _hm & " бет. " & _y & " щеб. " & _y1 & " пес." & _y2 & " отст." & _x
        End Function

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Scales the point's x and y by 1000 into the offset and concrete height without going
        ''' through the setters, so the values are not rounded; for example, 0.25 gives "250". Any
        ''' exception leaves both values at "0".
        ''' </summary>
        Public Sub New(ByVal size As obmevel.psm_knl.psm_Kernel.psm_point2d)
            Try
                _x = CStr(size.x * 1000)
                _y = CStr(size.y * 1000)
            Catch
            End Try
        End Sub

    End Class

End Namespace
