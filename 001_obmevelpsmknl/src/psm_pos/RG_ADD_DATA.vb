' Collects extra ground-work inputs for a trench: grab digging depth, chipping of the asphalt or
' concrete covering, the share of hand backfill, the hand finishing share and the soil reserve.
' The object appears as an expandable node in the property grid. Each value is stored as text with
' no range check, even the percentage fields.
Imports System.ComponentModel

Namespace psm_pos
    <Serializable(), TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))> Public Class RG_ADD_DATA
        Inherits sys_filter_propertyBase

        ''' <summary>
        ''' The fields start as Nothing, so any code that reads them must handle an unset value as
        ''' well as text that is not a number.
        ''' </summary>
        Private _rgZalGreyfer As String
        Private _rgSkol As String
        Private _rgZasypkaObrManual As String
        Private _rgDobor As String
        Private _rgZapas As String

        ''' <summary>
        ''' Returning an empty string keeps the collapsed node's summary cell blank in the grid.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ""
        End Function

        Public Sub New()

        End Sub

        <System.ComponentModel.DisplayName("глубина грефером, м."),
            Description("Глубина разработки грейфером, м.")>
        Public Property rgZalGreyfer() As String
            Get
                Return _rgZalGreyfer
            End Get
            Set(value As String)
                _rgZalGreyfer = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Скол, м."),
            Description("Скол асфальто/бетонного покрытия, м.")>
        Public Property rgSkol() As String
            Get
                Return _rgSkol
            End Get
            Set(value As String)
                _rgSkol = value
            End Set
        End Property

        ''' <summary>
        ''' The value is a percentage held as a string, so a reader must parse it and decide what to
        ''' do with values outside 0 to 100.
        ''' </summary>
        <System.ComponentModel.DisplayName("Обр. засыпка, %"),
            Description("Обратная засыпка в ручную, %")>
        Public Property rgZasypkaObrManual() As String
            Get
                Return _rgZasypkaObrManual
            End Get
            Set(value As String)
                _rgZasypkaObrManual = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Добор, %"),
            Description("Добор, %")>
        Public Property rgDobor() As String
            Get
                Return _rgDobor
            End Get
            Set(value As String)
                _rgDobor = value
            End Set
        End Property

        ''' <summary>
        ''' Stored without checks, like the two percentage fields above it.
        ''' </summary>
        <System.ComponentModel.DisplayName("Запас земли, %"),
         Description("Запас земли, %")>
        Public Property rgZapas() As String
            Get
                Return _rgZapas
            End Get
            Set(value As String)
                _rgZapas = value
            End Set
        End Property

    End Class
End Namespace
