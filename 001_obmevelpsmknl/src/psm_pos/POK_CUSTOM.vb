' Describes one custom surface covering by a name and a length in metres, shown as an expandable
' node in the property grid. An empty ToString keeps the collapsed row blank.
Imports System.ComponentModel

Namespace psm_pos
    <Serializable(), TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))> Public Class POK_CUSTOM
        Inherits sys_filter_propertyBase

        Private _pokName As String
        Private _pokLen As Double

        Public Overrides Function ToString() As String
            Return ""
        End Function

        Public Sub New()
        End Sub


        <System.ComponentModel.DisplayName("Наименование"),
                Description("Наименование покрытия")>
        Public Property pokName() As String
            Get
                Return _pokName
            End Get
            Set(value As String)
                _pokName = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike the name, the length is a Double, so the grid rejects text that is not a number
        ''' before the setter runs; the setter itself accepts negative values and zero.
        ''' </summary>
        <System.ComponentModel.DisplayName("Длина, м."),
        Description("Длина покрыти, м.")>
        Public Property Len() As Double
            Get
                Return _pokLen
            End Get
            Set(value As Double)
                _pokLen = value
            End Set
        End Property

    End Class
End Namespace
