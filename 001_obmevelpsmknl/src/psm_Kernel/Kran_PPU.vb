' Holds the editable settings for a crane element placed on a section, and links its left and
' right offsets through the length of the attached object's axis. The linked object is excluded
' from XML, so after deserialization the offsets stay independent until SetMyObj supplies it
' again. Reading or writing either offset recomputes the other through SetValue2.
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace psm_Kernel
<Serializable()>
<TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))>
Public Class Kran_PPU
    Inherits sys_filter_propertyBase
    Private _posX1 As Integer
    Private _posX2 As Integer
    ''' <summary>
    ''' Null disables the offset linking in SetValue2.
    ''' </summary>
    <XmlIgnore()> Public _MyObj As Communic
    Private _Show As String
    Private _H_plita As Integer
    Private _Hk_FBS As String = "300"
    Private _Ppu_Elems As String
    Private _KranCount As Integer = 1
    Private _Dist2 As Integer

    Public Sub New()

    End Sub
    Public Sub New(MyObj As Communic)
        _MyObj = MyObj
    End Sub

    Public Sub SetMyObj(Obj As Communic)
        _MyObj = Obj
    End Sub

    <System.ComponentModel.DisplayName("отступ слева")>
    <Description("Отступ слева от края участка, мм.")>
    Public Property posX1 As Integer
        Get
            ' The getter also recomputes _posX2, so it reflects the current axis length even if
            ' the axis changed since the last write.
            SetValue2(_posX1, _posX2)
            Return _posX1
        End Get
        Set(value As Integer)
            _posX1 = value
            SetValue2(value, _posX2)
        End Set
    End Property

    <System.ComponentModel.DisplayName("отступ справа")>
    <Description("Отступ справа от края участка, мм.")>
    Public Property posX2 As Integer
        Get
            SetValue2(_posX2, _posX1)
            Return _posX2
        End Get
        Set(value As Integer)
            _posX2 = value
            SetValue2(value, _posX1)
        End Set
    End Property

    <System.ComponentModel.DisplayName("Показать")>
    <Description("Показывать объект на чертеже профиля")>
    <TypeConverterAttribute(GetType(sys_prFilter.DynamicPropertyList))>
    Public Property ShowObj As String
        Get
            ' Null or empty is replaced with "Нет" and stored, so later reads return it directly.
            If (_Show Is Nothing) Then _Show = "Нет"
            If _Show = "" Then _Show = "Нет"
            Return _Show
        End Get
        Set(value As String)
            _Show = value
        End Set
    End Property

    <System.ComponentModel.DisplayName("Выс. плиты, мм.")>
    <Description("Высота плиты, мм.")>
    Public Property H_plita As Integer
        Get
            Return _H_plita
        End Get
        Set(value As Integer)
            _H_plita = value
        End Set
    End Property


    <System.ComponentModel.DisplayName("Высота ФБС")>
    <Description("Высота блоков ФБС, мм.")>
    <TypeConverterAttribute(GetType(sys_prFilter.DynamicPropertyList))>
    Public Property Hk_FBS As String
        Get
            ' Only null falls back to "300"; an empty string is kept as is.
            If (_Hk_FBS Is Nothing) Then _Hk_FBS = "300"
            Return _Hk_FBS
        End Get
        Set(value As String)
            _Hk_FBS = value
        End Set
    End Property

    <System.ComponentModel.DisplayName("Тип элемента")>
    <Description("Тип элемента")>
    <TypeConverterAttribute(GetType(sys_prFilter.DynamicPropertyList))>
    Public Property Ppu_Elem_Name As String
        Get
            Return _Ppu_Elems
        End Get
        Set(value As String)
            _Ppu_Elems = value
        End Set
    End Property

    <System.ComponentModel.DisplayName("Количество")>
    <Description("Количество объектов")>
    Public Property KranCount As Integer
        Get
            Return _KranCount
        End Get
        Set(value As Integer)
            ' Values outside -2 to 2 are silently ignored and the previous count remains.
            If value >= -2 And value <= 2 Then
                _KranCount = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Sets the opposite offset to the axis length scaled by 1000, minus val. For example, a length
    ''' of 12.5 gives 12500, so posX1 = 2000 makes posX2 = 10500. If val is negative or greater than
    ''' that length, or there is no linked object, the other offset is left unchanged.
    ''' </summary>
    Private Sub SetValue2(val As Integer, ByRef setval As Integer)
        If (_MyObj IsNot Nothing) Then
            Dim Lauch As Integer = CInt(_MyObj.AXE.Len(Nothing) * 1000)
            If val >= 0 And val <= Lauch Then
                setval = Lauch - val
            End If
        End If
    End Sub

    <Browsable(False)>
    Public ReadOnly Property isCount2 As Boolean
        Get
            ' Only a count of exactly 2 is true here; Dist2's filter attribute refers to this
            ' property.
            Return (_KranCount = 2)
        End Get
    End Property

    <sys_prFilter.DynamicPropertyFilter("isCount2", "True")>
    Public Property Dist2 As Integer
        Get
            Return _Dist2
        End Get
        Set(value As Integer)
            _Dist2 = value
        End Set
    End Property


    Public Overrides Function ToString() As String
        ' An empty string keeps the collapsed row of the expandable converter blank.
        Return ""
    End Function
End Class
End Namespace
