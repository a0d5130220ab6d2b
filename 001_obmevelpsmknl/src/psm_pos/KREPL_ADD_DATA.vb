' Holds extra input data for a trench support made of drilled-in pipes and spacers: pipe diameter,
' step, depth, belt number, length without extraction, and spacer diameter and step. The object is
' shown as a nested, expandable node in a property grid. The DisplayName and Description
' attributes supply the labels the user sees. Every value is kept as free text exactly as typed;
' nothing here parses, checks or converts it.
Imports System.ComponentModel

Namespace psm_pos
    <Serializable(), TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))> Public Class KREPL_ADD_DATA
        Inherits sys_filter_propertyBase

        ''' <summary>
        ''' All seven fields are strings and stay Nothing until their property is set; any unit
        ''' conversion or number parsing must happen in the code that reads them.
        ''' </summary>
        Private _trbDia As String
        Private _trbStep As String
        Private _trbLen As String
        Private _trbH As String
        Private _trbNum As String
        Private _raspDia As String
        Private _raspStep As String

        ''' <summary>
        ''' An empty string keeps the collapsed row in the property grid blank, so the user sees
        ''' only the expanded child values.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ""
        End Function

        Public Sub New()

        End Sub

        <System.ComponentModel.DisplayName("Диаметр труб, мм."),
            Description("Диаметр забуриваемых труб, мм.")>
        Public Property TrbDia() As String
            Get
                Return _trbDia
            End Get
            Set(value As String)
                _trbDia = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Шаг, м."),
            Description("Шаг забуриваемых труб, м.")>
        Public Property TrbStep() As String
            Get
                Return _trbStep
            End Get
            Set(value As String)
                _trbStep = value
            End Set
        End Property

        ''' <summary>
        ''' The grid lists properties by display name, not by the order they appear in the source,
        ''' so moving this block does not change what the user sees.
        ''' </summary>
        <System.ComponentModel.DisplayName("Глубина, м."),
       Description("Глубина забуриваемых труб, м.")>
        Public Property TrbH() As String
            Get
                Return _trbH
            End Get
            Set(value As String)
                _trbH = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Номер пояса"),
      Description("Номер пояса")>
        Public Property TrbNum() As String
            Get
                Return _trbNum
            End Get
            Set(value As String)
                _trbNum = value
            End Set
        End Property

        ''' <summary>
        ''' The label says metres, but the setter stores any text, including an empty string or text
        ''' that is not a number.
        ''' </summary>
        <System.ComponentModel.DisplayName("Длина без извл., м"),
            Description("Длина участка с креплением без извлечения, м.")>
        Public Property TrbLen() As String
            Get
                Return _trbLen
            End Get
            Set(value As String)
                _trbLen = value
            End Set
        End Property

        ''' <summary>
        ''' The spacer values are stored as given and are not compared with the pipe values above.
        ''' </summary>
        <System.ComponentModel.DisplayName("Диаметра распорки, м"),
         Description("Диаметр распорки, м.")>
        Public Property raspDia() As String
            Get
                Return _raspDia
            End Get
            Set(value As String)
                _raspDia = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Шаг распорки, м."),
             Description("Шаг распорки, м.")>
        Public Property raspStep() As String
            Get
                Return _raspStep
            End Get
            Set(value As String)
                _raspStep = value
            End Set
        End Property
    End Class
End Namespace
