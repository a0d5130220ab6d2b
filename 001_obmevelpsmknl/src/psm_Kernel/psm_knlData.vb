' Holds serializable objects that a property grid shows and edits for one pipe section, with
' display names and descriptions on their properties and the real data often kept in a Communic
' object or in psm_Global.psm_Vars. Q_definition finds two coefficients for its diameter in the
' global DWK table and multiplies each by the square root of the slope between the section's two
' AXE heights, giving flow and velocity as text. psmFutlar parses its diameter text into an outer
' size and a wall thickness. It combines them with the parent Communic's geometry to get the fill
' volume between pipe and casing and the two-point profile from OtmetkySoor. EditorManualRedPiket
' copies each numeric value it is given into an attached piket, and the other classes hold plain
' values whose setters clamp them or switch a visibility flag.
Option Strict Off
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports obmevel.psm_knl.sys_prFilter
Imports obmevel.psm_knl.psm_Kernel


Namespace psm_Kernel

#Region "005. Разные Классы"

    ''' <summary>
    ''' Данные канала
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable(), TypeConverterAttribute(GetType(ExpandableObjectConverter))> _
    Public Class psmKanalData

        Private _kanal_Left_Omt As Otmetka = New Otmetka
        Private _kanal_Right_Omt As Otmetka = New Otmetka
        Private _kanal_Uklon As Double = 0

        ''' <summary>
        ''' LOtm and ROtm read and write straight through this reference, so it must be assigned
        ''' before either property is used, or the access throws.
        ''' </summary>
        Public EditObj As Communic

        Public Shared Function Translate(ByVal key As String) As String
            Return ""
        End Function

        ''' <summary>
        ''' Both side properties forward to EditObj's KANAL_otm_LEFT and KANAL_otm_RIGHT, so a grid
        ''' edit lands on that Communic.
        ''' </summary>
        <DisplayName("Отметка слева"), Description("Отметка верха, низа или величина заложения канала по верху слева")>
        Public Property LOtm() As Otmetka
            Get
                Return EditObj.KANAL_otm_LEFT
            End Get
            Set(ByVal value As Otmetka)
                EditObj.KANAL_otm_LEFT = value
            End Set
        End Property

        Public Property ROtm() As Otmetka
            Get
                Return EditObj.KANAL_otm_RIGHT
            End Get
            Set(ByVal value As Otmetka)
                EditObj.KANAL_otm_RIGHT = value
            End Set
        End Property

        Public Property uklon() As Double
            Get
            End Get
            Set(ByVal value As Double)
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Расходно-скоростные данные по конкретному диаметру трубы
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable(), TypeConverterAttribute(GetType(ExpandableObjectConverter))> _
    Public Class Q_definition

#Region "005.Класс Расходно-скоростные данные по конкретному диаметру"

        Inherits sys_filter_propertyBase

        ''' <summary>
        ''' Set by the constructor; Q and V read the section heights and distance from it.
        ''' </summary>
        Public EditObj As Communic
        ''' <summary>
        ''' The key matched against the first field of each DWK entry in getVal.
        ''' </summary>
        Public Dia As Integer
        Private _Qtrb As Double

        Public Sub New(ByVal _Dia As Integer, ByVal _EditObj As Communic)
            Dia = _Dia
            EditObj = _EditObj
        End Sub

        ''' <summary>
        ''' Each DWK entry is text split on ':' as diameter, then the W value, then the K value, and
        ''' the first entry whose integer diameter equals Dia is used. For example, the entry
        ''' "100:1.2:3.4" with Dia 100 gives 1.2 when withW is True and 3.4 otherwise. With no match
        ''' the result is 0.
        ''' </summary>
        Public Function getVal(ByVal withW As Boolean) As Double

            For index = 0 To psm_Global.psm_Vars.DWK.Length - 1

                Dim p As String() = psm_Global.psm_Vars.DWK(index).Split(":")

                ' An entry whose first field is not an integer makes CInt throw, which ends getVal
                ' with an exception.
                Dim _c_dia As Integer = CInt(p(0).Trim)
                If Dia = _c_dia Then
                    If withW Then Return _CDBL(p(1).Trim)
                    Return _CDBL(p(2).Trim)

                End If
            Next
            Return 0

        End Function

        <DisplayName("Скоростная хар-ка")>
        Public ReadOnly Property W() As Double
            Get
                Return getVal(True)
            End Get
        End Property

        <DisplayName("Расходная хар-ка")>
        Public ReadOnly Property K() As Double
            Get
                Return getVal(False)
            End Get
        End Property

        ''' <summary>
        ''' The only way to fill _Qtrb; QTrb just shows it back.
        ''' </summary>
        Public Sub SetQtrb(ByVal Q As Double)
            _Qtrb = Q
        End Sub

        <DisplayName("Q (расход, л/с)")>
        Public ReadOnly Property QTrb As String
            Get
                ' Under Option Strict Off the Double becomes text in the current culture.
                Return _Qtrb
            End Get
        End Property

        <DisplayName("Q (расход, м3/с)")>
        Public ReadOnly Property Q() As String
            Get
                Try

                    ' The slope is the height difference between the two AXE ends divided by the
                    ' section length. For example, heights 10.5 and 10.0 over 50 m give 0.01.
                    Dim h_trb As Double = (EditObj.AXE.base.H1.H - EditObj.AXE.H1.H) / EditObj.Dist(False)

                    ' Abs makes the flow direction irrelevant. With K = 2 and slope 0.01 the
                    ' result is 2 × 0.1 = "0.200". A zero distance does not throw for Doubles, so
                    ' that case is not caught below.
                    Return Format(K * Math.Sqrt(Math.Abs(h_trb)), "#0.000")
                Catch ex As Exception
                    ' Any failure, such as a missing EditObj or AXE.base, comes back as the text
                    ' "0".
                    Return 0
                End Try
            End Get
        End Property

        <DisplayName("V (cкорость, м/с)")>
        Public ReadOnly Property V() As String
            Get
                Try

                    Dim h_trb As Double = (EditObj.AXE.base.H1.H - EditObj.AXE.H1.H) / EditObj.Dist(False)

                    ' Same slope as Q, scaled by W and shown to two decimals.
                    Return Format(W * Math.Sqrt(Math.Abs(h_trb)), "#0.00")
                Catch ex As Exception
                    Return 0
                End Try
            End Get
        End Property

        Public Overrides Function ToString() As String
            Try
                Return "Q=" & Q & " V=" & V
            Catch
                Return ""
            End Try
        End Function

        <Browsable(False)>
        Public ReadOnly Property ResultData() As String
            Get
                ' Dots become commas, so this text always uses a comma decimal separator, whatever
                ' culture Format applied.
                Return "Q=" & Q.Replace(".", ",") & "; V=" & V.Replace(".", ",")
            End Get
        End Property
#End Region

    End Class

    ''' <summary>
    ''' Класс - Резервуар
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable(), TypeConverterAttribute(GetType(ExpandableObjectConverter))> _
    Public Class psmEmkost

        Inherits sys_filter_propertyBase


        ''' <summary>
        ''' Dists, Dgor and Hgor are raw text lists, and nothing in this class parses them.
        ''' </summary>
        <DisplayName("Расстояния,  мм"), Description("Расстояния (в мм) между люками. Если необходимо создать несколько люков, необходимо ввести расстояния черенз запятую, пробел или точку с запятой")>
        Public Property Dists As String

        <DisplayName("Высоты горловин,  мм"), Description("Высоты горловин (в мм). Для каждого люка значения перечисляются через запятую, пробел или точку с запятой")>
        Public Property Dgor As String

        <DisplayName("Диаметры горловин,  мм"), Description("Диаметры горловин (в мм). Для каждого люка значения перечисляются через запятую, пробел или точку с запятой")>
        Public Property Hgor As String


        ''' <summary>
        ''' The reservoir starts hidden ("Нет") until eD or eL receives a positive value.
        ''' </summary>
        Public Sub New()
            _show = "Нет"
        End Sub

        ''' <summary>
        ''' This sets the diameter field directly and skips the eD setter, so ShowObj stays "Нет"
        ''' even for a positive _dia.
        ''' </summary>
        Public Sub New(ByVal _dia As Integer)
            _show = "Нет"
            _eDia = _dia
        End Sub

        Dim _eDia As Integer
        Dim _eLen As Integer
        Dim _show As String

        <DisplayName("Показать"), Description("Устанавливает, следует ли показывать на участке накопительную ёмкость"), TypeConverter(GetType(DynamicPropertyList))>
        Public Property ShowObj() As String
            Get
                Return _show
            End Get
            Set(ByVal value As String)
                _show = value
            End Set
        End Property

        <DisplayName("Диаметр"), Description("Диаметр резервуара, мм.")>
        Public Property eD() As Integer
            Get
                Return _eDia
            End Get
            Set(ByVal value As Integer)
                ' A positive diameter is stored and switches ShowObj to "Да". Zero or a negative
                ' value resets it to 0 and hides the reservoir. The flag reflects only the last of
                ' eD or eL that was set: eD = 1000 followed by eL = 0 leaves it hidden.
                If value > 0 Then
                    _eDia = value
                    _show = "Да"
                Else
                    _eDia = 0
                    _show = "Нет"
                End If
            End Set
        End Property


        <DisplayName("Длина"), Description("Длина резервуара, мм.")>
        Public Property eL() As Integer
            Get
                Return _eLen
            End Get
            Set(ByVal value As Integer)
                ' Same rule as eD, so setting length 0 hides the reservoir even when a diameter is
                ' present.
                If value > 0 Then
                    _eLen = value
                    _show = "Да"
                Else
                    _eLen = 0
                    _show = "Нет"
                End If
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return "D ёмк.=" & _eDia & "мм"
        End Function
    End Class

    ''' <summary>
    ''' Класс - Футляр
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable(), TypeConverterAttribute(GetType(ExpandableObjectConverter))> _
    Public Class psmFutlar

        Inherits sys_filter_propertyBase

#Region "01.Общие 00.Собственные переменные класса"


        Private _HandlePlanElement As String

        Private _leftDy As Double
        Private _RightDy As Double

        Private _leftDx As Double
        Private _RightDx As Double

        Private _fdia As String

        ''' <summary>
        ''' -1 marks a spacing that was never set; the LenSpace setter may force it to 0.
        ''' </summary>
        Private _lnSp As Integer = -1
        Private _typeObj As Integer
        Private _ObGabarit As String

        ''' <summary>
        ''' Held as Object so futMater can compare and replace the text in place.
        ''' </summary>
        Private _mater As Object = "Сталь ГОСТ 10704-91"


#End Region

#Region "01.Общие 02.Свойства, методы и функции класса"


        ''' <summary>
        ''' Returns the volume in m³ that fills the gap between the pipe(s) and the casing over the
        ''' casing's plan length. Only the first size in DF is used, through GetDF and FutStenka.
        ''' </summary>
        Public Function inValueFut(ByVal trb As Communic) As Double


            ' No parent pipe means no volume.
            If trb Is Nothing Then Return 0

            Try
                ' d1 is the inner radius of the casing in metres: the outer diameter in mm divided
                ' by 2000, minus the wall in mm divided by 1000. For "630:10" this is 0.315 − 0.01
                ' = 0.305.
                Dim d1 As Double = Me.GetDF / 2000 - FutStenka() / 1000
                ' d2 is the pipe radius in metres; a 400 mm pipe gives 0.2.
                Dim d2 As Double = trb.GetProjectDia(False) / 2000
                Dim s1 As Double = Math.PI * d2 ^ 2
                Dim s2 As Double = Math.PI * d1 ^ 2
                Dim numTrb As Integer = trb.GetTrbCount
                Dim numFUT As Integer = trb.GetFutCount(Me.DF)
                Dim lenOb As Double = Me.GetLenPlan(trb)
                ' When the pipe count equals the casing count, each pipe has its own casing and
                ' the gap is counted once per pipe. Otherwise all pipes share one casing area.
                ' Example with one pipe: (π·0.305² − π·0.2²) × 10 m = (0.2922 − 0.1257) × 10 ≈
                ' 1.67.
                If numTrb = numFUT Then
                    Return Math.Round(numTrb * (s2 - s1) * lenOb, 2)
                Else
                    Return Math.Round((s2 - numTrb * s1) * lenOb, 2)
                End If
            Catch ex As Exception
                Return 0
            End Try

        End Function

        <DisplayName("Раствор, м3"), Description("Объем раствора, заполняемого пространство между трубой и футляром на участке сети, м3")>
        Public ReadOnly Property RastvorFutTrb() As Double
            Get
                ' Uses the parent set through a constructor or SetParent; with none, inValueFut
                ' returns 0.
                Return Math.Round(Me.inValueFut(_Parent), 2)
            End Get
        End Property


        <DisplayName("Кол-во футляров сечении")>
        Public ReadOnly Property CountFut() As Integer
            Get
                Return GetCountFut()
            End Get
        End Property

        ''' <summary>
        ''' Collapses runs of spaces, then counts the space-separated entries. "630:10  710:16"
        ''' gives 2, while "2х530:8" is one entry because the count prefix is not expanded here.
        ''' Empty text counts as 1.
        ''' </summary>
        Public Function GetCountFut() As Integer
            Dim sFut As String = Me.DF.Trim
            Do Until sFut.IndexOf("  ") = -1
                sFut = sFut.Replace("  ", " ")
            Loop
            Dim mas_s As String() = sFut.Split(" ")
            Return mas_s.Length
        End Function

        Public Function GetLenPlan(ByVal trb As Communic) As Double

            ' LX and RX are in mm and AXE positions in metres, so the casing runs from the left
            ' end plus LX to the right end minus RX. For ends at 0 and 20 with LX = 500 and RX =
            ' 0, the length is 19.5.
            Dim m_pic_left As Double = trb.AXE.x + (Me.LX / 1000)
            Dim m_pic_right As Double = trb.AXE.base.x - (Me.RX / 1000)

            Dim lenOb As Double = m_pic_right - m_pic_left

            If Not psm_Global.psm_Vars.psmSettings Is Nothing Then
                ' Well walls are also subtracted when the settings mode is "По стенкам колодцев",
                ' when LX is positive, or when RX is non-zero (the integer converts to True).
                ' Nothing is subtracted when psmSettings is Nothing.
                If (psm_Global.psm_Vars.psmSettings.ModeLenFut = "По стенкам колодцев") Or (Me.LX > 0) Or (Me.RX) Then



                    ' Half of each visible well's diameter (mm) is removed. A 1000 mm left well
                    ' turns 19.5 into 19.0.
                    If trb.IsColVis(False) Then
                        lenOb -= trb.dtColLeft.cDia / 2000
                    End If

                    If trb.IsColVis(True) Then
                        Dim vRight As DataColdec = trb.GetRightCol
                        ' A visible right well that GetRightCol cannot supply is skipped, not
                        ' subtracted.
                        If Not vRight Is Nothing Then
                            lenOb -= vRight.cDia / 2000
                        End If
                    End If


                End If
            End If

            Return lenOb
        End Function

        <Browsable(False)>
        Public Property HandlePlanElement() As String
            Get
                Return _HandlePlanElement
            End Get
            Set(ByVal value As String)
                _HandlePlanElement = value
            End Set
        End Property

        ''' <summary>
        ''' Объекты для расчета отметок планировки
        ''' </summary>
        ''' <param name="trb"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function OtmetkySoor(ByVal trb As Communic) As piket

            ' Builds a left piket with the casing's lower and upper heights and attaches a right
            ' piket for the other end, or returns Nothing when the pipe has no trassa or the
            ' casing has no size.
            Dim parentTrs As Trassa = trb.MyTrassa
            If parentTrs Is Nothing Then Return Nothing

            Dim m_dia As Double = 0

            ' For TypeObj 1 the size is the construction height from ObGabarit, converted back
            ' from metres to mm. Otherwise it is the outer diameter from DF.
            If Me.TypeObj = 1 Then
                m_dia = Me.ObSize.y * 1000
            Else
                m_dia = Me.GetDF
            End If

            If m_dia <= 0 Then Return Nothing

            ' Both scales are fixed at 1.0, so the multiplications below leave the values
            ' unchanged.
            Dim viewScale As Double = 1.0
            Dim planscale As Double = 1.0

            Dim Xshift_left As Integer = 0
            Dim Xshift_right As Integer = 0

            ' A visible well at either end pushes the casing end inward by half its diameter,
            ' taken in mm here.
            If trb.RColVis Then
                Xshift_right = trb.GetRightCol.cDia

            End If

            If trb.LColVis Then
                Xshift_left = trb.dtColLeft.cDia
            End If


            'ColdesParam
            Dim m_X_shift_left As Double = (Xshift_left / 2000) + (Me.LX / 1000)
            ' The end shifts in metres are half the well diameter plus the offset. A 1000 mm well
            ' with LX = 500 gives 0.5 + 0.5 = 1.0 m.
            Dim m_X_shift_right As Double = (Xshift_right / 2000) + (Me.RX / 1000)
            Dim polDitr As Double = trb.GetProjectDia(False) / 2000

            Dim XLTrb As Double = trb.AXE.x * viewScale
            Dim XRTrb As Double = trb.AXE.base.x * viewScale

            Dim YLTrb As Double = trb.AXE.H1.H
            Dim YRTrb As Double = trb.AXE.base.H1.H

            ' When LV_Trb is set, the left point moves in by the pipe radius and takes the AXE
            ' height at that place. The network-type branches below may override this.
            If Not trb.LV_Trb Is Nothing Then
                YLTrb = trb.AXE.pGetCurrentH(trb.AXE.x + polDitr, False).H1.H
                XLTrb += polDitr * viewScale
            End If


            If Not trb.RV_Trb Is Nothing Then
                YRTrb = trb.AXE.pGetCurrentH(trb.AXE.base.x - polDitr, False).H1.H
                XRTrb -= polDitr * viewScale
            End If


            ' For these pressure network types, both ends are placed at the well-and-offset shifts
            ' and take the AXE heights there.
            If parentTrs.TypeComm = "Водопровод" Or parentTrs.TypeComm = "Газопровод" Or parentTrs.TypeComm = "Напорная канализация" Then

                YLTrb = trb.AXE.pGetCurrentH(trb.AXE.x + m_X_shift_left, False).H1.H
                XLTrb = (trb.AXE.x * viewScale) + (m_X_shift_left * viewScale)

                YRTrb = trb.AXE.pGetCurrentH(trb.AXE.base.x - m_X_shift_right, False).H1.H
                XRTrb = (trb.AXE.base.x * viewScale) - (m_X_shift_right * viewScale)

            ElseIf parentTrs.IsSamotek(False) Or parentTrs.TypeComm = "Сеть электроснабжения от 110 кВ" Then
                XLTrb = (trb.AXE.x * viewScale) + (m_X_shift_left * viewScale)

                If m_X_shift_left > 0 Then
                    YLTrb = trb.AXE.pGetCurrentH(trb.AXE.x + m_X_shift_left, False).H1.H + polDitr
                Else
                    YLTrb += polDitr
                End If


                XRTrb = (trb.AXE.base.x * viewScale) - (m_X_shift_right * viewScale)
                If m_X_shift_right > 0 Then
                    YRTrb = trb.AXE.pGetCurrentH(trb.AXE.base.x - m_X_shift_right, False).H1.H + polDitr
                Else
                    YRTrb += polDitr
                End If
            End If


            ' Rad is the casing half-size in metres, and CurD and CurD_right turn the LY and RY
            ' axis offsets from mm into metres.
            Dim Rad As Double = m_dia / 2000
            Dim CurD As Double = (Me.LY * planscale) / 1000
            Dim CurD_right As Double = (Me.RY * planscale) / 1000

            Dim h_um0 As Double = 0
            ' Only the 110 kV network type gets an extra rise of one pipe radius.
            If parentTrs.TypeComm = "Сеть электроснабжения от 110 кВ" Then
                h_um0 = polDitr / planscale
            End If

            ' Each end gets a lower height Y − Rad + offset and an upper height Y + Rad + offset.
            ' A height of 100.0 with a 630 mm casing and no offsets gives 99.685 and 100.315.
            Dim op As New piket(XLTrb, 0, New descrH(YLTrb - Rad + CurD + h_um0, "не определен"), _
            New descrH(YLTrb + Rad + CurD + h_um0, "не определен"), Nothing, Nothing, "", False)

            op.Add(New piket(XRTrb, 0, New descrH(YRTrb - Rad + CurD_right + h_um0, "не определен"), New descrH(YRTrb + Rad + CurD_right + h_um0, "не определен"), Nothing, Nothing, "", False))

            Return op
        End Function

        <DisplayName("Расстояние, мм"), Description("Расстояние между спейсерами или направляющими кольцами, мм. (только для сетей газа)")>
        Public Property LenSpace() As Integer
            Get
                Return _lnSp
            End Get
            Set(ByVal value As Integer)

                ' For these ActiveTrassa network types any value entered is replaced by 0. With no
                ' active trassa the value is stored as given.
                If Not psm_Global.psm_Vars.ActiveTrassa Is Nothing Then
                    If psm_Global.psm_Vars.ActiveTrassa.TypeComm = "Водопровод" Or psm_Global.psm_Vars.ActiveTrassa.TypeComm = "Напорная канализация" Or psm_Global.psm_Vars.ActiveTrassa.TypeComm = "Азотопровод" Or psm_Global.psm_Vars.ActiveTrassa.TypeComm = "Сеть СО2" Then
                        _lnSp = 0
                        Exit Property
                    End If
                End If


                _lnSp = value
            End Set
        End Property

        <DisplayName("Смещение оси слева"), Description("Смещение оси конструкции, относительно оси трубы, мм.")>
        Public Property LY() As Integer
            Get
                Return _leftDy
            End Get
            Set(ByVal value As Integer)
                _leftDy = value
            End Set
        End Property

        <DisplayName("Смещение оси справа"), Description("Смещение оси конструкции, относительно оси трубы, мм.")>
        Public Property RY() As Integer
            Get
                Return _RightDy
            End Get
            Set(ByVal value As Integer)
                _RightDy = value
            End Set
        End Property

        <DisplayName("Отступ слева"), Description("Расстояние от оси колодца до конструкуции, слева, мм.")>
        Public Property LX() As Integer
            Get
                Return _leftDx
            End Get
            Set(ByVal value As Integer)
                ' Negative offsets are ignored and the previous value is kept.
                If value >= 0 Then _leftDx = value
            End Set
        End Property

        <DisplayName("Отступ справа"), Description("Расстояние от оси колодца до конструкции, справа, мм.")>
        Public Property RX() As Integer
            Get
                Return _RightDx
            End Get
            Set(ByVal value As Integer)
                ' Same rule as LX: only zero or positive values are taken.
                If value >= 0 Then _RightDx = value
            End Set
        End Property

        <DisplayName("Диаметры, мм"), Description("Размеры нитей футляров, мм. " & vbNewLine & "Форматы ввода:" & vbNewLine & "[диаметр наружн.]:[толщ.ст.тр.] " & vbNewLine & "[кол-во нитей]х[диаметр наружн.]:[толщ.ст.тр.]" & vbNewLine & "Примеры ввода:" & vbNewLine & "630:10 710:16 " & vbNewLine & "2х530:8")>
        <sys_prFilter.DynamicPropertyFilter("TypeObj", "0")>
        Public Property DF() As String
            Get
                Return _fdia
            End Get
            Set(ByVal value As String)
                _fdia = value
            End Set
        End Property

        <DisplayName("Габариты, мм"), Description("Размеры конcтрукции, мм. В формате <Высота>:<Ширина>")>
        <sys_prFilter.DynamicPropertyFilter("TypeObj", "1")>
        Public Property ObGabarit() As String
            Get
                Return _ObGabarit
            End Get
            Set(ByVal value As String)
                ' With TypeObj 1, the height part before ':' is also copied into DF, so GetDF and
                ' OtmetkySoor see the height. For example, "800:1200" makes DF "800".
                ' Set_TypeObj(1) must run first, or DF is left unchanged.
                _ObGabarit = value
                If _typeObj = 1 Then
                    Try
                        _fdia = _ObGabarit.Split(":")(0)
                    Catch ex As Exception
                    End Try
                End If
            End Set
        End Property

        ''' <summary>
        ''' Parses "height:width" in mm into a point holding width as x and height as y, in metres:
        ''' "800:1200" gives (1.2, 0.8). A parse failure leaves the parts not yet read at 0.
        ''' </summary>
        Public Function ObSize() As psm_point2d
            Dim _w As Double = 0
            Dim _h As Double = 0
            Try
                Dim rgbax As String() = _ObGabarit.Split(":")
                _w = CInt(rgbax(1).Trim) / 1000
                _h = CInt(rgbax(0).Trim) / 1000

            Catch ex As Exception

            End Try
            Return New psm_point2d(_w, _h)
        End Function


        <Browsable(False)>
        Public Sub Set_TypeObj(ByVal val As Integer)
            _typeObj = val
        End Sub

        <Browsable(False)>
        Public ReadOnly Property TypeObj() As Integer
            Get
                Return _typeObj
            End Get
        End Property

        ''' <summary>
        ''' True when Loc_X (metres) lies strictly inside the casing span, with LR and RR as extra
        ''' margins in mm. For LX = 500, LR = 500, DX = 20, RX = 0 and RR = 1000, the open range is
        ''' 1.0 to 19.0.
        ''' </summary>
        Public Function is_DF_ByX(ByVal Loc_X As Double, ByVal DX As Double, ByVal LR As Integer, ByVal RR As Integer) As Boolean


            Return Loc_X > (Me.LX + LR) / 1000 And Loc_X < DX - (Me.RX + RR) / 1000
        End Function

        Public Function StdTrubaString() As String
            ' Gives text such as "630x10" for DF "630:10", with any decimal point in the wall
            ' turned into a comma.
            Return Me.GetDF.ToString & "x" & Me.FutStenka.ToString.Replace(".", ",")

        End Function

        Public Overloads Function ToString(ByVal sender As Object) As String
            Return Me.GetDF.ToString & "x" & Me.FutStenka.ToString.Replace(".", ",")
        End Function

        Public Function GetDF() As Integer
            ' Separators are tried in order: ':', Latin 'X', then Cyrillic 'Х'. The first one
            ' present whose leading part is numeric gives the diameter, and the decimal separator
            ' is normalised to the current culture before CInt rounds. "630:10" gives 630. Plain
            ' numeric DF is taken whole, and anything else gives 0.
            Dim formatDec As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            Dim strNew As String
            For Each it As Char In {(":"c), ("X"c), ("Х"c)}
                If Me.DF.IndexOf(it) <> -1 Then
                    strNew = Me.DF.Split(it)(0)
                    strNew = strNew.Trim
                    strNew = strNew.Replace(",", formatDec).Replace(".", formatDec)
                    If IsNumeric(strNew) Then
                        Return CInt(strNew)
                    End If
                End If
            Next
            If IsNumeric(Me.DF) Then
                Return CInt(Me.DF)
            Else
                Return 0

            End If
        End Function

        ''' <summary>
        ''' Mirrors GetDF but takes the part after the separator as the wall thickness, so "630:10"
        ''' gives 10. When no separator leads to a number, the result is 0.
        ''' </summary>
        Public Function FutStenka() As Double
            Dim mbuf() As String = {(":"), ("X"), ("Х")}
            Dim strNew As String
            For Each it In mbuf
                If Str_FindSubStr(Me.DF, it, True, 0) Then
                    strNew = Me.DF.Split(it)(1)
                    Dim formatDec As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
                    strNew = strNew.Replace(",", formatDec).Replace(".", formatDec)
                    If IsNumeric(strNew) Then
                        Return CDbl(strNew)
                    End If
                End If
            Next
            Return 0


        End Function

        <DisplayName("Материал"), TypeConverterAttribute(GetType(DynamicPropertyList)), Category(" Общие")>
        Public Property futMater() As String
            Get
                ' The short materials "Сталь" and "Ст." are replaced in the stored field by the
                ' full standard name, so the getter also changes state.
                If _mater = "Сталь" Or _mater = "Ст." Then
                    _mater = "Сталь ГОСТ 10704-91"
                End If
                Return _mater
            End Get
            Set(ByVal value As String)
                _mater = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return ""
        End Function

        Sub New()


        End Sub

        ''' <summary>
        ''' Stores the diameter text as entered; no parent is set, so RastvorFutTrb stays 0 until
        ''' SetParent is called.
        ''' </summary>
        Sub New(ByVal _sDia As String)
            _fdia = _sDia
        End Sub

        Dim _Parent As Communic
        ''' <summary>
        ''' Under Option Strict Off, an argument that is not a Communic fails at this assignment.
        ''' </summary>
        Public Sub SetParent(par As Object)
            _Parent = par
        End Sub

        Sub New(ByVal _Dia As Integer, ByVal parent As Communic)
            _fdia = _Dia.ToString
            _Parent = parent
        End Sub

        ''' <summary>
        ''' Fixes the object type at construction; 1 switches DF to the height taken from ObGabarit.
        ''' </summary>
        Sub New(ByVal _Dia As Integer, ByVal tObj As Integer, ByVal Parent As Communic)
            _fdia = _Dia.ToString
            _typeObj = tObj
            _Parent = Parent
        End Sub

#End Region

    End Class

#End Region

    ''' <summary>
    ''' Класс редактирования отметок планировки
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class EditorManualRedPiket


#Region "30.1.Отметки планировки  00.Собственные переменные класса"

        <XmlIgnore>
        Private _dist1 As Double = 0
        <XmlIgnore>
        Private _dist2 As Double = 0
        <XmlIgnore>
        Private _myLine As piket
        <XmlIgnore>
        Private _pik1 As Double = 0
        <XmlIgnore>
        Private _pik2 As Double = 0
        <XmlIgnore>
        Private _NumUch As String

#End Region

#Region "30.1.Отметки планировки  02.Свойства, методы и функции класса"

        <XmlIgnore>
        Public CurrentIndexTrub As Integer

        <Browsable(False)>
        Public Property MyLine() As piket
            Get
                Return _myLine
            End Get
            Set(ByVal value As piket)
                _myLine = value
            End Set
        End Property


        <DisplayName("Отступ 1")>
        <Description("Расстояние слева для 1 отметки, в метрах")>
        Public Property Dist1() As String
            Get
                Return _dist1
            End Get
            Set(ByVal value As String)
                ' The text is parsed by StdVal_SetAbsNumeric into _dist1 and then copied to
                ' MyLine.x. MyLine has to be attached first, because values set earlier are not
                ' pushed to a line attached later.
                StdVal_SetAbsNumeric(value, _dist1)
                If Not MyLine Is Nothing Then
                    MyLine.x = _dist1
                End If
            End Set
        End Property

        <DisplayName("Отступ 2")>
        <Description("Расстояние слева для 2 отметки, в метрах")>
        Public Property Dist2() As String
            Get
                Return _dist2
            End Get
            Set(ByVal value As String)
                ' Same pattern as Dist1, writing to the second point (MyLine.base.x).
                StdVal_SetAbsNumeric(value, _dist2)
                If Not MyLine Is Nothing Then
                    MyLine.base.x = _dist2
                End If
            End Set
        End Property

        <DisplayName("Отметка 1")>
        <Description("Отметка 1, в метрах")>
        Public Property PIK1() As String
            Get
                Return _pik1
            End Get
            Set(ByVal value As String)
                ' The parsed height replaces MyLine.H1 with a new descrH each time, so earlier
                ' descriptions on that height are lost.
                StdVal_SetAbsNumeric(value, _pik1)
                If Not MyLine Is Nothing Then
                    MyLine.H1 = New descrH(_pik1, "не определен")
                End If
            End Set
        End Property

        <DisplayName("Отметка 2")>
        <Description("Отметка 2, в метрах")>
        Public Property PIK2() As String
            Get
                Return _pik2
            End Get
            Set(ByVal value As String)
                ' Same as PIK1, writing to the second point's height.
                StdVal_SetAbsNumeric(value, _pik2)
                If Not MyLine Is Nothing Then
                    MyLine.base.H1 = New descrH(_pik2, "не определен")
                End If
            End Set
        End Property

        <XmlIgnore()>
        <TypeConverterAttribute(GetType(DynamicPropertyList))>
        <DisplayName("Участок")> _
        <Description("Участок проектируемой сети для построения отметок планировки")> _
        Public Property NumUch() As String
            Get
                Return _NumUch
            End Get
            Set(ByVal value As String)
                _NumUch = value
            End Set
        End Property

#End Region

    End Class


    <Serializable(), TypeConverterAttribute(GetType(ExpandableObjectConverter))>
    Public Class EleMufta

        Inherits sys_filter_propertyBase
        ''' <summary>
        ''' Declared as Object and exposed as piket, so the conversion happens in the property under
        ''' Option Strict Off.
        ''' </summary>
        Private _AXE As Object = New piket

        <Browsable(False)>
        Public Property AXE() As piket
            Get
                Return _AXE
            End Get
            Set(ByVal value As piket)
                _AXE = value
            End Set
        End Property

        Private _w As Integer = 10

        <DisplayName("Длина")>
        <Description("Длина рабочей зоны, м.")>
        Public Property W As String
            Get
                Return StdVal_ToString(_w)
            End Get
            Set(value As String)
                ' Text input is parsed by StdVal_SetHval into the integer field, which starts at
                ' 10.
                StdVal_SetHval(value, _w)
            End Set
        End Property

        Private _rk As Integer = 1

        <DisplayName("Радиус компенс.")>
        <Description("Радиус компенсирующей зоны, м.")>
        Public Property RK As String
            Get
                Return StdVal_ToString(_rk)
            End Get
            Set(value As String)
                ' Same parsing as W; the field starts at 1.
                StdVal_SetHval(value, _rk)
            End Set
        End Property

        Private _pC As Integer = 1
        Public Property PCount() As Integer
            Get
                Return _pC
            End Get
            Set(ByVal value As Integer)
                _pC = value
            End Set
        End Property

    End Class

End Namespace
