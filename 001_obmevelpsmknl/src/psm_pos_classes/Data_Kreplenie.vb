' Describes the support of one trench section between positions X1 and X2, with its mean depth.
' kParams picks the pipe step, belt count, I-beam number and drilling depth from fixed depth
' bands. SelectData extracts one of these values, and the read-only and lazily cached properties
' build pipe counts, lengths and spacer counts from them. The trench width is the network's
' overall width plus the left and right offsets. Changing an offset goes through Set_DX, which
' updates the width and asks the owning route to recalculate the current section's volumes. The
' metal-support properties are shown only while isMetall is true, that is, while the mean depth
' exceeds 3 m.
Imports System.ComponentModel
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.sys_prFilter

Namespace psm_pos_classes
    ''' <summary>
    ''' A plain holder for the result of kParams: pipe step in metres, number of belts, I-beam
    ''' number, and pipe drilling depth below the trench bottom in metres.
    ''' </summary>
    Public Class ParamKreplenie
        Public tStep As Double
        Public pCount As Integer
        Public NumDt As Integer

        Public Hzabur As Double
        Sub New(ByVal st As Double, ByVal kp As Integer, ByVal Num As Integer, ByVal Hbur As Double)
            tStep = st
            pCount = kp
            NumDt = Num
            Hzabur = Hbur
        End Sub
    End Class

    <TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))> Public Class Data_Kreplenie
        Inherits sys_filter_propertyBase
        ''' <summary>
        ''' The communication (network) whose overall width GabaritW is the starting point for the
        ''' trench width.
        ''' </summary>
        Private _MyProTruba As Communic
        Private _pos_type As Integer
        Private _hsr As Double
        Private _Len As Double
        Private _StepTruba As Integer
        Private _CountDT As Integer
        Private _NumDT As Integer

        Private _CountRaspoka As Integer
        Private _WTranshea As Double
        Private _Htrb As Double
        Private _X1 As Double
        Private _X2 As Double
        Private _MidH As Double
        Private _midOtmetka As Double
        ''' <summary>
        ''' _HZem has no type, so it is an Object.
        ''' </summary>
        Private _HZem
        ''' <summary>
        ''' The default drilled-pipe diameter of 219 mm is used until Dtrb is set to a positive
        ''' value.
        ''' </summary>
        Private _Dtrb As Integer = 219
        Private _MyTrs As Trassa
        ''' <summary>
        ''' Spacer step in metres, used by CountRaspor for sections deeper than 3 m; it has no type,
        ''' so it is an Object holding 6.
        ''' </summary>
        Private stepResp = 6
        Private _numDv As Integer
        ''' <summary>
        ''' The default and the recommended minimum, in mm, for each side offset between the
        ''' network's overall width and the trench wall.
        ''' </summary>
        Private Const MIN_DX As Integer = 700
        ''' <summary>
        ''' Cached trench width in mm; it stays 0 until _Update_Transh_Width runs with a network
        ''' attached.
        ''' </summary>
        Private _WT As Integer
        ''' <summary>
        ''' -1 marks an offset that has not been set yet; the Left_DX and Right_DX getters replace
        ''' it with MIN_DX on first read.
        ''' </summary>
        Private _LDX As Integer = -1
        Private _RDX As Integer = -1
        Private _H_dob As Double
        Private _kT_izvl As Integer

        <Browsable(False)>
        Public ReadOnly Property isMetall() As Boolean
            Get
                ' The same 3 m threshold at which kParams starts returning parameters; the
                ' DynamicPropertyFilter attributes use this property to hide the metal-support
                ' rows for shallower sections.
                Return SR_H > 3
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return ""
        End Function

        ''' <summary>
        ''' MyTrs is passed ByRef, but only the reference is stored, for the later POS_CALC_V calls.
        ''' Offsets, counts and the hand finishing height keep their field defaults.
        ''' </summary>
        Public Sub New(ByVal Hsr As Double, ByRef MyTrs As Trassa, myTrb As Communic, ByVal __x1 As Double, ByVal __x2 As Double)
            _X1 = __x1
            _X2 = __x2
            _hsr = Hsr
            _MyProTruba = myTrb
            _MyTrs = MyTrs
        End Sub
        <Browsable(False)>
        Public ReadOnly Property MyTechTrb() As Communic
            Get
                Return _MyProTruba
            End Get
        End Property

        <Browsable(False)>
        Property X1 As Double
            Get
                Return _X1
            End Get
            Set(ByVal value As Double)
                _X1 = value
            End Set
        End Property

        <Browsable(False)>
        Property X2 As Double
            Get
                Return _X2
            End Get
            Set(ByVal value As Double)
                _X2 = value
            End Set
        End Property

        <Browsable(False)>
        Public Function LenUch() As Double
            ' Section length in metres, rounded to 2 decimals; it is negative when X2 lies before
            ' X1.
            Return Math.Round(_X2 - X1, 2)
        End Function

        ''' <summary>
        ''' Each parameter is chosen by depth band. For example, H = 5.2 gives step 1.0, 2 belts,
        ''' I-beam 50 and drilling depth 4.4. H = 10 gives step 1.0, 40, 4.0 and Int(10 + 0.5 - 4) =
        ''' 6 belts.
        ''' </summary>
        Public Function kParams() As ParamKreplenie
            Dim is_1M As Boolean = False
            Dim is_12m As Boolean = False
            Dim H As Double = SR_H

            ' Sections no deeper than 3 m get no metal support, so callers receive Nothing and
            ' SelectData turns that into 0.
            If H <= 3.0 Then Return Nothing
            Dim [STEP] = 2.0
            Dim COL = 1
            Dim numDv = 24
            ' 2.5 m remains the drilling depth for H from 3.0 to 3.5, because no band below
            ' overrides it there.
            Dim HZABUR = 2.5
            If H > 3.0 And H <= 3.5 Then [STEP] = 1.8
            If H > 3.5 And H <= 4.0 Then [STEP] = 1.2
            If H > 4.0 Then [STEP] = 1.0
            If H > 4.5 And H <= 7.5 Then COL = 2
            If H > 7.5 And H <= 8.0 Then COL = 3
            If H > 8.0 And H <= 9.0 Then COL = 5
            If H > 9.0 Then COL = Int(H + 0.5 - 4)

            If H <= 3 Then numDv = 0
            If H > 3.0 And H <= 3.5 Then numDv = 27
            If H > 3.5 And H <= 4.5 Then numDv = 30
            If H > 4.5 And H <= 5.0 Then numDv = 40
            If H > 5.0 And H <= 6.5 Then numDv = 50
            If H > 6.5 And H <= 9.0 Then numDv = 55
            If H > 9.0 Then numDv = 40

            If is_12m Then
                HZABUR = 2.24
            Else

                If H > 3.5 And H <= 4.0 Then HZABUR = 2.7
                If H > 4.0 And H <= 5.0 Then HZABUR = 3.2
                If H > 5.0 And H <= 6.0 Then HZABUR = 4.4
                If H > 6.0 And H <= 7.0 Then HZABUR = 4.3
                If H > 7.0 And H <= 7.5 Then HZABUR = 4.5
                If H > 7.5 And H <= 8.0 Then HZABUR = 3.7
                If H > 8.0 Then HZABUR = 4.0
            End If


            If is_1M Then
                If numDv >= 50 Then
                    numDv = 24
                    COL *= 2
                End If
            End If
            Return New ParamKreplenie([STEP], COL, numDv, HZABUR)
        End Function


        ''' <summary>
        ''' Returns an Object: 0 when kParams gives Nothing or the index is not 0 to 3. Each call
        ''' runs kParams again, so the result always follows the current SR_H.
        ''' </summary>
        Private Function SelectData(ByVal index As Integer)
            Dim kpars As ParamKreplenie = kParams()
            If kpars Is Nothing Then Return 0
            If index = 0 Then  'шаг труб
                Return kpars.tStep

            ElseIf index = 1 Then 'количество труб
                Return kpars.pCount

            ElseIf index = 2 Then 'номер двутавра
                Return kpars.NumDt

            ElseIf index = 3 Then 'длина забурки
                Return kpars.Hzabur

            End If
            Return 0
        End Function

        ''' <summary>
        ''' SetVar is ByRef, so the caller's backing field (_LDX or _RDX) is written directly. A
        ''' value below MIN_DX is stored only if the user confirms it; if the user declines, nothing
        ''' changes and no recalculation runs.
        ''' </summary>
        Sub Set_DX(ByRef SetVar As Integer, ByVal val As Integer)
            Dim result = True
            If val < MIN_DX Then
                result = MsgBox("Минимально-допустимое значение " & MIN_DX & " мм." + vbCrLf + "Принять заданную величину?", MsgBoxStyle.YesNo) = Microsoft.VisualBasic.MsgBoxResult.Yes
            End If
            If result Then
                SetVar = val
                ' The width is refreshed before POS_CALC_V so that the volume calculation reads
                ' the new offset.
                _Update_Transh_Width()
                If _MyTrs IsNot Nothing Then
                    _MyTrs.POS_CALC_V(psm_Vars.CurrPOS_uch)
                End If
            End If
        End Sub

        Private Sub _Update_Transh_Width()
            If _MyProTruba IsNot Nothing Then
                ' Reading Left_DX and Right_DX replaces the -1 defaults with 700. For example, a
                ' network width of 500 mm gives 500 + 700 + 700 = 1900 mm. Without a network, _WT
                ' keeps its previous value.
                _WT = _MyProTruba.GabaritW() + Left_DX + Right_DX
            End If
        End Sub

        <System.ComponentModel.DisplayName("01 Диаметр трубы"),
         Description("Диаметр забуриваемой трубы, мм"),
         CategoryAttribute("Конструкция крепления"),
         DynamicPropertyFilter("isMetall", "True")>
        Public Property Dtrb() As Integer
            Get
                Return _Dtrb
            End Get
            Set(value As Integer)
                ' Zero and negative diameters are ignored, so the value stays at the last positive
                ' setting, which is 219 at first.
                If (value > 0) Then
                    _Dtrb = value
                End If

            End Set
        End Property

        <System.ComponentModel.DisplayName("02 Шаг труб, м."),
            Description("Шаг забуривания стальных труб, м."),
         CategoryAttribute("Конструкция крепления"),
         DynamicPropertyFilter("isMetall", "True")>
        Public ReadOnly Property StepTrub() As Double
            Get
                Return SelectData(0)
            End Get
        End Property

        <System.ComponentModel.DisplayName("03 Количество поясов"),
         Description("Количество поясов"),
          CategoryAttribute("Конструкция крепления"),
          DynamicPropertyFilter("isMetall", "True")>
        Public Property CountDT() As Integer
            Get
                ' 0 means "not computed yet". The table value is then cached, so later depth
                ' changes do not update it. For depths up to 3 m, SelectData returns 0, so the
                ' value is looked up again on every read.
                If _CountDT = 0 Then
                    _CountDT = SelectData(1)
                End If
                Return _CountDT
            End Get
            Set(value As Integer)
                ' Accepts 1 to 99 belts. Note that LenDvutavr reads the table count directly, not
                ' this value.
                If value > 0 And value < 100 Then
                    _CountDT = value
                End If

            End Set
        End Property

        <System.ComponentModel.DisplayName("04 Двутавр"),
            Description("Номер двутавра для пояса"),
            CategoryAttribute("Конструкция крепления"),
            TypeConverterAttribute(GetType(sys_prFilter.DynamicPropertyList)),
            DynamicPropertyFilter("isMetall", "True")>
        Public Property NumDvutavr() As Integer
            Get
                ' Cached lazily like CountDT. Setting it to 0 makes the next read take the table
                ' value again.
                If _numDv = 0 Then
                    _numDv = SelectData(2)
                End If
                Return _numDv
            End Get
            Set(value As Integer)
                _numDv = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("05 Длина труб, м.п."),
         Description("Длина забуриваемых труб, м.п."),
         CategoryAttribute("Конструкция крепления"),
         DynamicPropertyFilter("isMetall", "True")>
        Public ReadOnly Property LenTrubs() As Double
            Get
                ' For example, LenUch 10 and H 5.2 give 22 pipes × (5.2 + 4.4 + 0.15) = 214.5 m.
                ' The 0.15 m is added to every pipe on top of the depth and the drilling depth.
                Return Math.Round(CountTrubs * (SR_H + SelectData(3) + 0.15), 1)
            End Get
        End Property

        <System.ComponentModel.DisplayName("06 Кол-во труб, шт."),
            Description("Количество забуриваемых труб, шт."),
            CategoryAttribute("Конструкция крепления"),
            DynamicPropertyFilter("isMetall", "True")>
        Public ReadOnly Property CountTrubs() As Integer
            Get
                Dim step_trb As Double = SelectData(0)
                If step_trb = 0 Then Return 0
                ' Two rows of pipes, one per trench wall, each with one more pipe than whole
                ' steps. For example, LenUch 10 and step 1.0 give 2 × (10 + 1) = 22.
                Return Math.Round(2 * (Math.Truncate(LenUch() / step_trb) + 1))
            End Get
        End Property


        <System.ComponentModel.DisplayName("07 Длина пояса, м.п."),
            Description("Длина пояса(ов), м.п."),
            CategoryAttribute("Конструкция крепления"),
            DynamicPropertyFilter("isMetall", "True")>
        Public ReadOnly Property LenDvutavr() As Double
            Get
                ' Belts run along both walls: 2 × section length × table belt count. A user-edited
                ' CountDT does not change this value.
                Return 2.0 * LenUch() * SelectData(1)
            End Get
        End Property

        <System.ComponentModel.DisplayName("08 Трубы без извл., шт."),
            CategoryAttribute(" Общие"),
            Description("Количество труб без извлечения, шт."),
            DynamicPropertyFilter("isMetall", "True")>
        Public Property KTIZ() As Integer
            Get
                Return _kT_izvl
            End Get
            Set(value As Integer)
                ' Only counts from 0 up to one less than CountTrubs are accepted. When CountTrubs
                ' is 0 (depth up to 3 m), every value is ignored and the field keeps its last
                ' value.
                If value >= 0 And value < CountTrubs Then
                    _kT_izvl = value
                End If
            End Set
        End Property

        <System.ComponentModel.DisplayName("09 Количество распорок"),
         Description("Количество распорок из труб или деревянных брусов"),
         CategoryAttribute("Размеры")>
        Public Property CountRaspor() As Integer

            Get
                ' Below 3 m, the count is recomputed on every read at a 1.5 m spacing, overwriting
                ' any value the user set. For example, LenUch 10 gives Truncate(6.67) + 1 = 7. At
                ' exactly 3 m, the else branch runs instead.
                If SR_H < 3.0 Then
                    _CountRaspoka = Math.Round(Math.Truncate(LenUch() / 1.5) + 1)

                Else
                    If _CountRaspoka = 0 Then
                        ' The deeper branch uses the 6 m step and caches the result. For example,
                        ' LenUch 10 gives 1; a section shorter than 6 m gives 0 and is recomputed
                        ' on every read.
                        _CountRaspoka = Math.Truncate(LenUch() / stepResp)
                    End If

                End If
                Return _CountRaspoka

            End Get

            Set(value As Integer)
                If value > 0 Then _CountRaspoka = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("10 Начало"),
             Description("Начало участка, м"),
             CategoryAttribute("Конструкция крепления")>
        Public ReadOnly Property Disp_X1 As String
            Get
                Try
                    Return Format(_X1, "0.00")
                Catch ex As Exception
                    ' If formatting throws, the integer 0 is returned and becomes the string "0".
                    Return 0
                End Try
            End Get
        End Property

        <System.ComponentModel.DisplayName("11 Конец"),
             Description("Конец учатска, м"),
             CategoryAttribute("Конструкция крепления")>
        Public ReadOnly Property Disp_X2 As String
            Get
                Try
                    Return Format(_X2, "0.00")
                Catch ex As Exception
                    Return 0
                End Try
            End Get
        End Property

        <System.ComponentModel.DisplayName("12 Длина"),
             Description("Длина участка, м"),
             CategoryAttribute("Конструкция крепления")>
        Public ReadOnly Property LenUchShow As String
            Get
                Try
                    Return Format(LenUch(), "0.00")
                Catch ex As Exception
                    Return 0
                End Try
            End Get
        End Property


        <System.ComponentModel.DisplayName("13. Глуб.сред., м"),
            CategoryAttribute(" Общие"),
            Description("Средняя глубина на участке, м")>
        Public ReadOnly Property SR_H() As Double
            Get
                ' The hand finishing height is added to the entered mean depth. For example, 4.47
                ' + 0.1 = 4.57. Every depth-based choice and volume in this file therefore uses
                ' this sum.
                Return Math.Round(_hsr + _H_dob, 2)
            End Get
        End Property

        ''' <summary>
        ''' SR_H is read-only, so the mean depth is replaced only through this method.
        ''' </summary>
        Public Sub SetHsr(ByVal Hsr As Double)
            ' Cached CountDT, NumDvutavr and a deep-section CountRaspor are not cleared here, so
            ' they keep the values computed for the old depth.
            _hsr = Hsr
        End Sub

        <System.ComponentModel.DisplayName("14 Ширина, мм"),
            Description("Ширина траншеи, мм"),
            CategoryAttribute("Размеры")>
        Public ReadOnly Property Transh_Width() As Integer
            Get
                ' Recomputed on every read so that the result follows the current network width
                ' and offsets.
                _Update_Transh_Width()
                Return _WT
            End Get
        End Property

        <System.ComponentModel.DisplayName("15 Слева, мм"),
         Description("Отступ слева от габарита сети, мм"),
         CategoryAttribute("Размеры")>
        Public Property Left_DX As Integer
            Get
                ' The first read stores MIN_DX in place of the -1 marker, so the default becomes a
                ' real value.
                If _LDX = -1 Then _LDX = MIN_DX
                Return _LDX
            End Get
            Set(val As Integer)
                ' Set_DX also recalculates the width and the section volumes.
                Set_DX(_LDX, val)
            End Set
        End Property

        <System.ComponentModel.DisplayName("16 Справа, мм"),
    Description("Отступ справа от габарита сети, мм"),
  CategoryAttribute("Размеры")>
        Public Property Right_DX As Integer
            Get
                If _RDX = -1 Then _RDX = MIN_DX
                Return _RDX
            End Get
            Set(val As Integer)
                Set_DX(_RDX, val)
            End Set
        End Property

        <System.ComponentModel.DisplayName("17 Высота добора, м"),
     Description("Высота разработки ручного добора траншеи, м"),
   CategoryAttribute("Размеры")>
        Public Property H_dob As Double
            Get
                ' The setter only accepts values from 0 up to (not including) 1, so this -1 check
                ' applies only if the field gets -1 from somewhere else.
                If _H_dob = -1 Then _H_dob = 0.1
                Return _H_dob
            End Get
            Set(val As Double)
                If val >= 0 And val < 1 Then
                    _H_dob = val
                End If
            End Set
        End Property


    End Class

End Namespace
