' Pairs one trench section's volume data with its support data, so that both appear as nodes in
' one property grid. The support object can be replaced through KREPL. The volumes are read-only
' in the grid and are replaced in code with SetV_LOC. The public fields allow the same access
' directly. The parameterless constructor leaves both parts as Nothing.
Imports System.ComponentModel

Namespace psm_pos_classes
    <Serializable()> Public Class POS_UCHASTOK
        Inherits sys_filter_propertyBase

        Public _pos_v As pos_VData
        Public _pos_vkreplenie As Data_Kreplenie

        Public Sub New()
        End Sub

        Public Sub New(ByVal v_loc As pos_VData, ByVal kreplenie As Data_Kreplenie)
            _pos_v = v_loc
            _pos_vkreplenie = kreplenie
        End Sub

        ''' <summary>
        ''' An empty summary keeps the section's row blank in the grid.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ""
        End Function


        <System.ComponentModel.DisplayName("01. Устройство крепления участка"),
            CategoryAttribute("Конструкция крепления"),
         Description("Данные об устройстве сооружения крепления")>
        Public Property KREPL() As Data_Kreplenie
            Get
                Return _pos_vkreplenie
            End Get
            Set(value As Data_Kreplenie)
                _pos_vkreplenie = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("02. Объемы участка, м3"),
         CategoryAttribute("Объемы"),
         Description("Общий объем по всем участкам проектируемой сети, м3")>
        Public ReadOnly Property V_LOC() As pos_VData
            Get
                Return _pos_v
            End Get
        End Property

        ''' <summary>
        ''' This is the only way, other than the public field, to swap the volume object, because
        ''' V_LOC has no setter.
        ''' </summary>
        Public Sub SetV_LOC(ByVal v_loc As pos_VData)
            _pos_v = v_loc
        End Sub
    End Class
End Namespace
