' Size objects whose width and height appear as expandable entries in a property grid, through
' ExpandableObjectConverter and the display attributes. SemplGabarit keeps plain integers and
' copies a psm_point2d as it is. Gabarit keeps strings, defaults both sides to "100" and cleans
' any value assigned to them. Both constructors that take a psm_point2d swallow any exception, so
' the defaults stay when size cannot be read.
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.sys_prFilter
Imports obmevel.psm_knl.psm_Kernel

Namespace psm_Kernel

    <Serializable()>
    <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    Public Class SemplGabarit
        Inherits sys_filter_propertyBase
        Private _x As Integer
        Private _y As Integer

        <System.ComponentModel.DisplayName("Ширина"),
               System.ComponentModel.Description("Ширина, мм.")>
        Public Property w() As Integer
            Get
                Return _x
            End Get
            Set(ByVal value As Integer)
                _x = value
            End Set
        End Property
        <System.ComponentModel.DisplayName("Высота"),
               System.ComponentModel.Description("Высота, мм.")>
        Public Property h() As Integer
            Get
                Return _y
            End Get
            Set(ByVal value As Integer)
                _y = value
            End Set
        End Property
        ''' <summary>
        ''' Returns an empty string, so the object adds no summary text of its own.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ""
        End Function
        Public Sub New()
            _x = 0
            _y = 0
        End Sub
        Public Sub New(ByVal size As psm_point2d)


            _x = 0
            _y = 0
            Try
                ' Fractional coordinates are rounded to whole numbers by the implicit conversion
                ' to Integer.
                _x = size.x
                _y = size.y
            Catch ex As Exception

            End Try
        End Sub
    End Class
    <Serializable()>
    <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    Public Class Gabarit
        Inherits sys_filter_propertyBase
        Private _x As String
        Private _y As String

        <System.ComponentModel.DisplayName("Ширина"),
               System.ComponentModel.Description("Ширина сечения, мм.")>
        Public Property w() As String
            Get
                Return _x
            End Get
            Set(ByVal value As String)
                ' The reset comes first, so non-numeric or zero input leaves "100": "abc" and "0"
                ' both give "100", while "-250" gives "250".
                _x = "100"
                If IsNumeric(value) Then
                    If _CDBL(value) = 0 Then Return
                    _x = System.Math.Abs(CInt(value)).ToString()
                End If
            End Set
        End Property
        <System.ComponentModel.DisplayName("Высота"),
               System.ComponentModel.Description("Высота сечения, мм.")>
        Public Property h() As String
            Get
                Return _y
            End Get
            Set(ByVal value As String)
                _y = "100"
                If IsNumeric(value) Then
                    If _CDBL(value) = 0 Then Return
                    _y = System.Math.Abs(CInt(value)).ToString()
                End If
            End Set
        End Property
        Public Overrides Function ToString() As String
            Return "В=" + _y + " ; Ш=" + _x
        End Function
        Public Sub New()
            _x = "100"
            _y = "100"
        End Sub
        Public Sub New(ByVal size As psm_point2d)


            _x = "100"
            _y = "100"
            Try
                ' Scales by 1000 and stores the result as text, so x = 0.25 gives "250". Unlike
                ' the w and h setters, this path neither takes the absolute value nor rejects
                ' zero.
                _x = size.x * 1000
                _y = size.y * 1000
            Catch ex As Exception

            End Try
        End Sub
    End Class

End Namespace
