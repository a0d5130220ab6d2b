' Holds the earthwork volumes of one trench section. Some are stored values supplied from outside;
' others are derived live from the linked Data_Kreplenie: excavated soil, hand finishing, drilled
' pipes and board walls. V_OB subtracts every other volume from the excavated soil. Each getter
' formats its number with the settings string FF_V and converts the text back to Double, so every
' value is rounded to that format. The derived getters need _data to be set, and the parameterless
' constructor leaves it Nothing.
Imports System.ComponentModel
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.sys_prFilter

Namespace psm_pos_classes
    <Serializable(), TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))> Public Class pos_VData
        Inherits sys_filter_propertyBase

        Public _V_VG As Double
        Public _V_ZP As Double
        Public _V_OSN_PES As Double
        Public _V_OSN_BET As Double
        Public _V_ZT As Double
        Public _V_ZE As Double
        Public _V_PS As Double
        Public _V_TRB_BK As Double
        Public _V_COL As Double
        Public _V_Exnet As Double
        Public _V_PS_VERH As Double
        Public _data As Data_Kreplenie

        Public isRemove As Boolean = False
        Public ConnectCount As Integer = 1
        Public _NameCol As String
        Public _TypeCol As String ' название подключения 
        Public _NameUchstok As String

        ''' <summary>
        ''' The format is read from settings when the object is created, so a later settings change
        ''' does not affect existing objects.
        ''' </summary>
        Private FF_V As String = psm_Vars.psmSettings.format_posV

        Public Sub New()

        End Sub

        Public Sub New(ByVal _data_uch As Data_Kreplenie)
            ' Both references point to the same support object, but only _data is read by the
            ' volume getters.
            Me.data_uch = _data_uch
            Me._data = _data_uch
        End Sub

        <Browsable(False)>
        Public Property data_uch As Data_Kreplenie

        Private _Dtrb As Integer = 219

        Public Overrides Function ToString() As String
            Return ""
        End Function

        Public Sub New(ByVal v_zp As Double, ByVal v_ps As Double, ByVal _v_osn_pes As Double, ByVal _v_osn_bet As Double,
                       ByVal _v_trb_bk As Double, ByVal __data As Data_Kreplenie)
            ' _data must be assigned before the next line, because V_VG reads it. _V_VG then holds
            ' a snapshot, while the V_VG property always recomputes.
            Me._data = __data
            Me._V_VG = V_VG
            Me._V_ZP = v_zp
            Me._V_PS = v_ps
            Me._V_OSN_PES = _v_osn_pes
            Me._V_OSN_BET = _v_osn_bet
            Me._V_TRB_BK = _v_trb_bk

        End Sub

        <System.ComponentModel.DisplayName("V01 вын.гр."),
       CategoryAttribute("Объемы сущ. земли"),
         Description("Объем вынимаемого грунта, м3")>
        Public ReadOnly Property V_VG() As Double
            Get
                ' Length (m) × depth (m) × width (mm) / 1000 gives m³. For example, 10 × 4.57 ×
                ' 1900 / 1000 = 86.83.
                Return Format(_data.LenUch() * _data.SR_H * _data.Transh_Width / 1000, FF_V)
            End Get
        End Property

        <System.ComponentModel.DisplayName("V02 зам.пр.сети"),
             CategoryAttribute("Объемы сущ. земли"),
         Description("Объем замещения грунта проектируемой сетью, м3")>
        Public ReadOnly Property V_ZP() As Double
            Get
                Return Format(_V_ZP, FF_V)
            End Get
        End Property

        <System.ComponentModel.DisplayName("V02.1 песка. пр.сети"),
             CategoryAttribute("Объемы сущ. земли"),
         Description("Объем засыпки песком и под основание, м3")>
        Public ReadOnly Property V_PES_NET() As Double
            Get
                Return Format(_V_PS, FF_V)
            End Get
        End Property

        <System.ComponentModel.DisplayName("V03.1 зам.осн.пес."),
             CategoryAttribute("Объемы сущ. земли"),
         Description("Объем замещения основания песчаного, м3")>
        Public ReadOnly Property V_OSN_PES() As Double
            Get
                Return Format(_V_OSN_PES, FF_V)
            End Get
        End Property

        <System.ComponentModel.DisplayName("V03.2 зам.осн.бетон"),
        CategoryAttribute("Объемы сущ. земли"),
         Description("Объем замещения основания бетонного, м3")>
        Public ReadOnly Property V_OSN_BET() As Double
            Get
                Return Format(_V_OSN_BET, FF_V)
            End Get

        End Property

        <System.ComponentModel.DisplayName("V04 зас.песком"),
        CategoryAttribute("Объемы сущ. земли"),
         Description("Объем засыпки траншеи песком, м3")>
        Public Property V_PS_VERH() As Double
            Get
                Return Format(_V_PS_VERH, FF_V)
            End Get
            Set(value As Double)
                ' Negative volumes are ignored and the previous value is kept.
                If value >= 0 Then
                    _V_PS_VERH = value
                End If
            End Set
        End Property

        <System.ComponentModel.DisplayName("V06 доб."),
        Description("Объем ручного добора низа траншеи, м.куб."),
      CategoryAttribute("Конструкция крепления")>
        Public ReadOnly Property Vdob() As Double
            Get
                ' Hand finishing height × length × width in metres. For example, 0.1 × 10 × 1.9 =
                ' 1.9 m³.
                Return Format((_data.H_dob * _data.LenUch * _data.Transh_Width) / 1000.0, FF_V)

            End Get
        End Property

        <System.ComponentModel.DisplayName("V07 зам.сущ.сетей"),
        CategoryAttribute("Объемы сущ. земли"),
        Description("Объем замещения существующими сетями, м3")>
        Public Property V_ZE() As Double
            Get
                Return Format(_V_ZE, FF_V)
            End Get
            Set(value As Double)
                If value >= 0 Then _V_ZE = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("V08 труб"),
        Description("Объем замещения забуриваемых труб (без извлечения), м.куб."),
      CategoryAttribute("Конструкция крепления"),
      DynamicPropertyFilter("isMetall", "True")>
        Public ReadOnly Property VTrubs() As Double
            Get
                ' The diameter in mm divided by 2000 gives the radius in metres. For example, 219
                ' gives 0.1095 and a cross-section of about 0.0377 m². Only the pipes left in
                ' place (KTIZ) count, over the depth minus 0.15 m.
                Dim d = _data.Dtrb / 2000.0
                Dim F = Math.PI * d * d
                Return Format(_data.KTIZ * F * (_data.SR_H - 0.15), FF_V)
            End Get
        End Property

        <System.ComponentModel.DisplayName("V09 зам.досок"),
            Description("Объем замещения досками, м. куб."),
            CategoryAttribute("Конструкция крепления")>
        Public ReadOnly Property VDoskaStenka() As Double
            Get
                Dim H = _data.SR_H
                ' Two walls of 0.05 m thick boards, each the full section length and depth high.
                Dim V = 2.0 * _data.LenUch * 0.05 * H

                Return Format(V, FF_V)
            End Get
        End Property


        <System.ComponentModel.DisplayName("V10 обратн.зас."),
        CategoryAttribute("Объемы сущ. земли"),
              Description("Объем обратной засыпки грунтом, м3")>
        Public ReadOnly Property V_OB() As Double
            Get
                ' Every term is already rounded by its own getter, so the result is built from
                ' rounded parts and can differ slightly from an unrounded total.
                Return Format(V_VG - V_ZP - V_OSN_PES - V_OSN_BET - V_PS_VERH - V_ZE - VTrubs - VDoskaStenka - Vdob, FF_V)
            End Get
        End Property

        <System.ComponentModel.DisplayName("V11 досок"),
            Description("Объем досок для монтажа крепления, м. куб."),
            CategoryAttribute("Конструкция крепления")>
        Public ReadOnly Property VDoska() As Double
            Get

                ' With metal support, only the two wall linings are counted, 0.15 m higher than
                ' the depth.
                If (_data.SR_H > 3) Then

                    Dim H = _data.SR_H + 0.15
                    Dim V = 2.0 * _data.LenUch * 0.05 * H
                    Return Format(V, FF_V)
                End If
                Dim col = _data.CountRaspor
                Dim H_Raspor = _data.SR_H + 0.15
                Dim Vds = 2.0 * _data.LenUch * 0.05 * H_Raspor   ' объем досок на длину для обшивки
                Dim Vr = 2 * col * 0.05 * H_Raspor

                ' Shallow trenches add spacer boards plus 0.1 m³ per spacer and 0.1 m³ extra. For
                ' example, LenUch 10 and SR_H 2.0 give 7 spacers and 2.15 + 1.505 + 0.7 + 0.1 =
                ' 4.455 m³.
                Return Format(Vds + Vr + col * 0.1 + 0.1, FF_V)
            End Get
        End Property


        <System.ComponentModel.DisplayName("Вес труб, т. "),
            Description("Вес труб, т."),
            CategoryAttribute("Конструкция крепления"),
         DynamicPropertyFilter("isMetall", "True")>
        Public ReadOnly Property WTrubs() As Double
            Get
                Return 0.0
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property isMetall() As Boolean
            Get
                ' Uses the same 3 m threshold as Data_Kreplenie.isMetall; it controls the filter
                ' on VTrubs and WTrubs.
                Return _data.SR_H > 3
            End Get
        End Property


    End Class
End Namespace
