' Computes earthwork volumes (trench trapezoids, pit frustums, backfill and the volume a pipe
' displaces), builds tee labels and diameter lists for one pipe segment of a route, and links the
' segment to its neighbours in MyTrassa.Trubs. Neighbour navigation goes through GetPrevTrb and
' GetNextTrb, which index the route's collection by IndexColl. Two adjacent segments share a
' single well: the right well of a segment is the left well of the next one. The slope angle
' pos_Ugol_otkosa and the width pos_width_trashei feed every trapezoid volume. K_FREEZE_ decides
' whether elevations come from kanalAXE or from AXE.
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_uni_Sec
Imports System.Windows.Forms
Imports System.Xml.Serialization

Namespace psm_Kernel
    Partial Public Class Communic
        Inherits sys_filter_propertyBase

#Region "Для полного реконструкции добавляем глубину заложения трубопровода"
        ''' <summary>
        ''' The property grid shows this depth only while IsPOS evaluates to "True", through the
        ''' dynamic property filter.
        ''' </summary>
        <System.ComponentModel.DisplayName("Глубина, м.")>
        <System.ComponentModel.Category("Геометрия")>
        <System.ComponentModel.Description("Глубина траншеи на участке, метрах")>
        <sys_prFilter.DynamicPropertyFilter("IsPOS", "True")>
        Public Property pos_H As Double
#End Region

        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property IsPOS
            Get
                ' IsPOS has no declared type, so it returns a boxed Boolean. It is True only when
                ' the owning route exists and its TypeComm equals "Решение ПОС".
                If (Not MyTrassa Is Nothing) Then
                    Return (MyTrassa.TypeComm = "Решение ПОС")
                End If
                Return False
            End Get
        End Property



        'Плановая отметка верха трассы
        Public Function Kanal_GetPol(ByVal Right As Boolean) As String
            ' The top elevation is the axis pick elevation minus the section's Fniz (mm divided by
            ' 1000 gives m), minus the project radius, plus the side offset. Example: H1.H =
            ' 150.0, Fniz = 300, radius 0.5, DHRight = 0.1 gives 150.0 − 0.3 − 0.5 + 0.1 = 149.3.
            Dim H = GetProjectRadius()
            Dim sec = GetSecObj()
            Dim f = 0.0
            If (Not sec Is Nothing) Then
                f = sec.Fniz / 1000
            End If
            ' IIf evaluates both branches. GetActualAXE().base must therefore be non-null even
            ' when the left side is requested. The right side reads the far-end pick (base) and
            ' the left side reads the segment's own pick.
            Dim res = IIf(Right, GetActualAXE().base.H1.H - f - H + DHRight, GetActualAXE().H1.H - f - H + DHLeft)
            Return StdVal_ToString(CDbl(res), F_PIK_PR)
        End Function

        ''' <summary>
        ''' The Integer K_FREEZE_ is tested as a Boolean, so any nonzero mode selects the stored
        ''' kanalAXE. Because the getter forces the mode to 0 for routes other than "Теплосеть",
        ''' only heating networks can use the frozen axis.
        ''' </summary>
        Function GetActualAXE() As piket
            If K_FREEZE_ Then
                Return kanalAXE
            End If
            Return AXE
        End Function

        ''''''''''
        Private _DHLeft As Double
        ''' <summary>
        ''' DHLeft and DHRight are added to the elevation in Kanal_GetPol for the matching side.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Property DHLeft As Double
            Get
                Return _DHLeft
            End Get
            Set(ByVal value As Double)
                _DHLeft = value
            End Set
        End Property

        Private _DHRight As Double
        <System.ComponentModel.Browsable(False)> _
        Public Property DHRight As Double
            Get
                Return _DHRight
            End Get
            Set(ByVal value As Double)
                _DHRight = value
            End Set
        End Property
        '''''''''''''''
        Private _Troynik_Left As Boolean = False
        ''' <summary>
        ''' The XmlIgnore attribute keeps the tee flags out of saved files, so they return to False
        ''' after loading.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        <System.Xml.Serialization.XmlIgnore()> _
        Public Property Troynik_Left As Boolean
            Get
                Return _Troynik_Left
            End Get
            Set(ByVal value As Boolean)
                _Troynik_Left = value
            End Set
        End Property

        Private _Troynik_Right As Boolean = False
        <System.ComponentModel.Browsable(False)> _
        <System.Xml.Serialization.XmlIgnore()> _
        Public Property Troynik_Right As Boolean
            Get
                Return _Troynik_Right
            End Get
            Set(ByVal value As Boolean)
                _Troynik_Right = value
            End Set
        End Property

        ''' <summary>
        ''' The label starts from an ordered "larger/smaller" diameter pair. Connection mode counts
        ''' as valve-like when the connecting route's type_Connect is "Как вентиль". Any exception,
        ''' such as a project diameter that cannot be converted, is swallowed and leaves the result
        ''' as "".
        ''' </summary>
        Function Trassa_Troynik_String(ByVal ConnDia As Integer, ByVal Mater As String, ByVal ConnTrs As Trassa) As String
            Dim bVentil = False
            If (Not ConnTrs Is Nothing) Then
                bVentil = (ConnTrs.type_Connect = "Как вентиль")
            End If

            Dim troinikText As String = " Тройник "
            Dim diaText As String = " "


            Dim res As String = ""
            Try
                'проверяем нал-е текущей трубы
                Dim pDia As Integer = CInt(GetProjectDia(False))
                Dim cDia As Integer = ConnDia
                Dim matMark As String = ""
                Dim D1 As Integer = Math.Max(cDia, pDia)
                Dim D2 As Integer = Math.Min(cDia, pDia)

                ' In valve mode, pairs 160/63 and 110/63 replace the word " Тройник " with " узел
                ' присоединения ". Pairs that match none of the listed values get no mark.
                If (bVentil = True) Then

                    If (CStr(D1) + "/" + CStr(D2)) = "63/63" Then
                        matMark = "№4"
                    End If
                    If (CStr(D1) + "/" + CStr(D2)) = "160/63" Then
                        troinikText = " узел присоединения "
                        matMark = "№6"
                    End If
                    If (CStr(D1) + "/" + CStr(D2)) = "110/63" Then
                        troinikText = " узел присоединения "
                        matMark = "№7"
                    End If
                Else
                    If (CStr(D1) + "/" + CStr(D2)) = "225/63" Then
                        matMark = "№1"
                    End If
                    If (CStr(D1) + "/" + CStr(D2)) = "160/63" Then
                        matMark = "№2"
                    End If
                    If (CStr(D1) + "/" + CStr(D2)) = "110/63" Then
                        matMark = "№3"
                    End If
                    If (CStr(D1) + "/" + CStr(D2)) = "63/63" Then
                        matMark = "№5"
                    End If
                End If

                ' A trailing space is appended only to non-empty parts, so missing parts add no
                ' extra separators.
                If (Mater <> "") Then
                    Mater = Mater + " "
                End If
                If (matMark <> "") Then
                    matMark = matMark + " "
                End If

                ' The larger diameter always comes first. Example: project 160 and connection 63,
                ' not valve mode, empty Mater, gives " Тройник №2  %%c160x63".
                If (cDia < pDia) Then
                    res = troinikText + matMark + Mater + diaText + "%%c" + CStr(pDia) + "x" + CStr(cDia)
                Else
                    res = troinikText + matMark + Mater + diaText + "%%c" + CStr(cDia) + "x" + CStr(pDia)
                End If

                ' For equal diameters the pair form is replaced by a single diameter with no
                ' diaText. Example: 63/63 in valve mode gives " Тройник №4 %%c63".
                If (cDia = pDia) Then
                    res = troinikText + matMark + Mater + "%%c" + CStr(cDia)
                End If
            Catch ex As Exception

            End Try
            Return res
        End Function

        ''' <summary>
        ''' Computes the volume of a rectangular frustum, V = H·(S + √(S·S0) + S0)/3. The bottom is
        ''' a×b, and each top dimension widens by 2H/tan(alpha) only when 30 ≤ alpha &lt; 90.
        ''' Otherwise S = S0 and the result is the prism H·a·b. Example: a = 2, b = 1, H = 1, alpha
        ''' = 45 gives top 4×3 = 12 and V = (12 + √24 + 2)/3 ≈ 6.30.
        ''' </summary>
        Function pos_get_V_PIRAMIDA(ByVal _a As Double, ByVal _b As Double, ByVal H As Double, ByVal alpha As Double) As Double
            Dim S0 As Double = _a * _b
            Dim aa As Double = _a
            Dim bb As Double = _b

            If (alpha < 90 And alpha >= 30) Then
                Dim radang = Math.PI * alpha / 180
                bb = _b + 2 * H / Math.Tan(radang)
                aa = _a + 2 * H / Math.Tan(radang)
            End If
            Dim S As Double = aa * bb

            If S < 0 Or S0 < 0 Then Return 0
            Return H * (S + Math.Sqrt(S * S0) + S0) / 3
        End Function

        ''' <summary>
        ''' Returns the frustum volume of a pit of length L and width w at mean depth Hsr. The value
        ''' passes through a string conversion on the way back.
        ''' </summary>
        Function pos_get_V_VALLEVO_KOTLOVAN(ByVal L As Double, ByVal w As Double, ByVal Hsr As Double, ByVal ugol As Double) As Double
            Dim aa As Double = L
            Dim bb As Double = w
            Dim vk As String = CStr(pos_get_V_PIRAMIDA(L, w, Hsr, ugol))
            Return CDbl(vk)
        End Function

        ''' <summary>
        ''' Sums three trench strips. Each strip uses pos_get_V_TRAPECIA with the pipe depth Htrn
        ''' and the segment's trench width, but with a different length. L0 is the offset LOtstup
        ''' (mm to m). L1 is the slope run at well depth minus the run at pipe depth. L2 is the run
        ''' at pipe depth, and only half of it counts. Slopes are applied only for 30 &lt; ugolColod
        ''' &lt; 90, a strict lower bound, unlike the other volume functions.
        ''' </summary>
        Function V_zameshenie_transhea(ByVal ugolColod As Integer, ByVal LOtstup As Integer, ByVal HCol As Double, ByVal Htrn As Double, ByRef Rep As String) As Double
            ' When the pipe depth is zero or negative, the function returns 0 at once and Rep is
            ' not written.
            If Htrn <= 0 Then Return 0
            Dim e As Double = LOtstup / 1000

            Dim Lbok As Double = 0.0
            Dim Lsriv As Double = 0.0
            If (ugolColod < 90 And ugolColod > 30) Then
                Dim radang = Math.PI * ugolColod / 180
                Lbok = HCol / Math.Tan(radang)
                Lsriv = Htrn / Math.Tan(radang)
            End If
            ' Example: angle 45, HCol 3, Htrn 1 gives Lbok = 3, Lsriv = 1, L1 = 2. Any strip whose
            ' length is not positive contributes nothing.
            Dim L1 As Double = Lbok - Lsriv
            Dim v0 = 0.0
            Dim v1 = 0.0
            Dim v2 = 0.0

            If e > 0 Then
                v0 = pos_get_V_TRAPECIA(Htrn, e, 0)
            End If
            If L1 > 0 Then
                v1 = pos_get_V_TRAPECIA(Htrn, L1, 0)
            End If
            If Lsriv > 0 Then
                v2 = pos_get_V_TRAPECIA(Htrn, Lsriv, 0)
            End If

            ' Rep lists the halved v2 value, so its lines add up to the returned total.
            Rep = "Htruba = " + CStr(Htrn) + vbCrLf + "H vallevo = " + CStr(HCol) + _
                vbCrLf + _
            "Lbok = " + CStr(Lbok) + _
                vbCrLf + "v0 = " + CStr(v0) + " L0 = " + CStr(e) + _
                vbCrLf + "v1 = " + CStr(v1) + " L1 = " + CStr(L1) + _
                vbCrLf + "v2 = " + CStr(v2 / 2) + " L2 = " + CStr(Lsriv)

            Return v0 + v1 + v2 / 2
        End Function
#Region "Переделана функция: выбираем только диапазон в пределах радиуса колодца"
        ''' <summary>
        ''' For every route type except "Телефонная канализация", the interval is clipped to this
        ''' segment's axis. If both ends lie outside, the result is 0. If only one end lies outside,
        ''' the non-strict InIntervalX check decides whether x2 becomes the end pick's x or x1
        ''' becomes the start pick's x. MyTrassa must not be Nothing.
        ''' </summary>
        Function pos_get_V_VG(ByVal x1 As Double, ByVal x2 As Double, ByRef Hsr As Double, ByRef trs As Trassa, ByVal last As Boolean) As Double
            If (MyTrassa.TypeComm <> "Телефонная канализация") Then
                Dim bb = AXE.InIntervalX(x1, True)
                Dim bbr = AXE.InIntervalX(x2, True)
                If (bb = False) And (bbr = False) Then
                    Return 0
                End If

                If ((bb = False) Or (bbr = False)) Then
                    Dim bb1 = AXE.InIntervalX(x1, False)
                    Dim bbr1 = AXE.InIntervalX(x2, False)
                    If bb1 = True Then
                        x2 = AXE.base.x
                    End If
                    If (bbr1 = True) Then
                        x1 = AXE.x
                    End If
                End If
            End If
            Dim ll = x2 - x1
            Dim LL0 = ll
            Dim Shs As Double = 0.5
            Dim diam As Double = GetProjectDia(False) / 1000.0
            Dim Vtg As Double = 0.0
            Dim nPoints As Integer = 0
            Dim otkl As Double = 0.0
            Dim otklAbs As Double = 0
            ' Hsr is returned to the caller by reference. It is the mean depth that the route
            ' samples over the clipped interval with a 0.5 step.
            Hsr = CDbl(trs.MidHFromInterval(x1, x2, Shs, 0, otkl, otklAbs, last))
            Dim Vap As Double = pos_get_V_TRAPECIA(Hsr, ll, 2400)
            ' The trench width is fixed at 2400 here instead of the segment's pos_width_trashei.
            Return pos_get_V_TRAPECIA(Hsr, ll, 2400)
        End Function
#End Region

        ''' <summary>
        ''' Returns the trapezoid cross-section area times the length. Wt is in mm, and a value of 0
        ''' or less falls back to pos_width_trashei. The top width grows by 2H/tan(angle) only for
        ''' 30 ≤ angle &lt; 90, so the default 90 gives a rectangle. Example: width 1 m, H = 2,
        ''' angle 45 gives a top of 5, an area of (1 + 5)·2/2 = 6, and 60 for LL = 10.
        ''' </summary>
        Function pos_get_V_TRAPECIA(ByVal H As Double, ByVal LL As Double, ByVal Wt As Integer) As Double
            Dim _w As Double = 0.0
            If Wt > 0 Then
                _w = CDbl(Wt / 1000.0)
            Else : _w = CDbl(pos_width_trashei / 1000.0)
            End If
            Dim ugol As Double = pos_Ugol_otkosa
            Dim radang = Math.PI * ugol / 180
            Dim b1 = _w
            If (ugol < 90 And ugol >= 30) Then
                b1 = _w + 2 * H / Math.Tan(radang)
            End If

            Dim S0 = (_w + b1) * H / 2
            Return S0 * LL
        End Function


        ''' <summary>
        ''' Works like pos_get_V_TRAPECIA, but the caller supplies the width in mm and the angle
        ''' instead of reading the segment's settings.
        ''' </summary>
        Function pos_get_V_TRAPECIA_1(ByVal H As Double, ByVal w As Double, ByVal LL As Double, ByVal ugol As Double) As Double
            Dim _w As Double = CDbl(w / 1000.0)

            Dim radang = Math.PI * ugol / 180
            Dim b1 = _w
            If (ugol < 90 And ugol >= 30) Then
                b1 = _w + 2 * H / Math.Tan(radang)
            End If

            Dim S0 = (_w + b1) * H / 2
            Return S0 * LL
        End Function

        ''' <summary>
        ''' Computes the volume the project pipes displace: pipe count × πR² × wall-to-wall length.
        ''' R comes from the project diameter in mm divided by 2000. Any exception, such as a
        ''' missing route or section, returns 0.
        ''' </summary>
        Function pos_get_v_zam_project_truba() As Double
            Try
                Dim R As Double = GetProjectDia(False) / 2000
                'превдположительно сюда записывать кол-во трб.берем если тел/канал или Т.4х75
                Dim count_tr As Integer = 1
                ' For telephone and cable canalization, R comes from TEL_H_BLOCK instead. The
                ' count is horizontal pipes times vertical rows, so a 3×2 block counts 6 circles.
                If ((MyTrassa.TypeComm = "Телефонная канализация") Or (MyTrassa.TypeComm = "Кабельная канализация")) Then
                    R = TEL_H_BLOCK / 2000
                    count_tr = tel_Count_trub_gorizontal * Tel_Proj_HCount
                End If
                ' Heating networks always count two pipes, whatever the section holds. GetSecObj
                ' must still return a section, or the call fails and the function returns 0.
                If (MyTrassa.TypeComm = "Теплосеть") Then
                    Dim tb As Integer = GetSecObj.GetArrayTrub.Length
                    count_tr = 2
                End If

                Dim S As Double = Math.PI * R * R
                Dim S1 As Double = count_tr * S
                Dim l As Double = pos_len_stenka_stenka(AXE.x, AXE.base.x, 0)
                Return S1 * l
            Catch ex As Exception
                Return 0
            End Try

        End Function

        ''' <summary>
        ''' Returns the distance between well walls. From |x2 − x1| it subtracts, for each visible
        ''' well, half its diameter (mm/2000) minus the allowance Zapas (mm/1000). Example: x1 = 0,
        ''' x2 = 50, two visible wells of 2000, Zapas 0 gives 50 − 2 = 48. An exception while
        ''' reading wells keeps whatever has been summed so far.
        ''' </summary>
        Public Function pos_len_stenka_stenka(ByVal x1 As Double, ByVal x2 As Double, ByVal Zapas As Integer) As Double
            Dim projL = 0.0
            Try


                If (LColVis) Then
                    projL = dtColLeft.cDia / 2000 - Zapas / 1000
                End If
                If (RColVis) Then
                    ' The right well comes from GetRightCol, so the next segment's left well is
                    ' used when there is one.
                    Dim col = GetRightCol()
                    If (Not col Is Nothing) Then
                        projL += col.cDia / 2000 - Zapas / 1000
                    End If
                End If

            Catch ex As Exception

            End Try
            Return Math.Abs(x2 - x1 - projL)
        End Function

        ''' <summary>
        ''' The default laying depth is 0.7 only when isSoft is set, and 0 otherwise.
        ''' </summary>
        Public Function default_Zal() As Double
            If isSoft Then
                Return 0.7
            End If
            Return 0
        End Function

        ''' <summary>
        ''' kanalAXE is the stored axis that GetActualAXE returns while K_FREEZE_ is nonzero.
        ''' Setting K_FREEZE_ to 0 clears it.
        ''' </summary>
        Dim _kanalAXE As piket
        <System.ComponentModel.Browsable(False)> _
        Public Property kanalAXE As piket
            Get
                Return _kanalAXE
            End Get
            Set(ByVal value As piket)
                _kanalAXE = value
            End Set
        End Property

        ''' <summary>
        ''' The getter overwrites the stored mode with 0 whenever the route type is not "Теплосеть".
        ''' It does not clear kanalAXE. If reading the route throws, the stored value is kept.
        ''' </summary>
        Dim _K_FREEZE As Integer = 0
        <System.ComponentModel.Browsable(False)> _
        Public Property K_FREEZE_ As Integer
            Get
                Try
                    If (MyTrassa.TypeComm <> "Теплосеть") Then
                        _K_FREEZE = 0
                    End If
                Catch ex As Exception
                End Try
                Return _K_FREEZE
            End Get
            Set(ByVal value As Integer)
                _K_FREEZE = value
                If value = 0 Then
                    kanalAXE = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' Mode 2 reports full freezing.
        ''' </summary>
        Function K_FREEZE_FULL() As Boolean
            Return K_FREEZE_ = 2
        End Function

        ''' <summary>
        ''' Mode 1 reports the free variant. Both helpers read K_FREEZE_, so they are False on
        ''' routes other than heating networks.
        ''' </summary>
        Function K_FREEZE_FREE() As Boolean
            Return K_FREEZE_ = 1
        End Function

        ''' <summary>
        ''' The default of 90 falls outside the 30 ≤ angle &lt; 90 range, so by default the volume
        ''' functions treat trench walls as vertical.
        ''' </summary>
        Dim _pos_ugol_otkosa As Integer = 90
        <System.ComponentModel.Browsable(False)> _
        Public Property pos_Ugol_otkosa As Integer
            Get
                Return _pos_ugol_otkosa
            End Get
            Set(ByVal value As Integer)
                _pos_ugol_otkosa = value
            End Set
        End Property

        ''' <summary>
        ''' The trench width is kept in mm. pos_get_V_TRAPECIA divides it by 1000 when no explicit
        ''' width is passed.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Property pos_width_trashei As Integer
            Get
                Return _pos_width_transhei
            End Get
            Set(ByVal value As Integer)
                _pos_width_transhei = value
            End Set
        End Property

        ''' <summary>
        ''' Returns one string per section pipe. asFut is inverted before it is passed to trbD. When
        ''' no section can be found, the result is Nothing rather than an empty array.
        ''' </summary>
        Function Get_project_Diams(ByVal asFut As Boolean) As String()
            Dim res As String() = Nothing
            Dim arr () = Get_project_Trubs()
            If (Not arr Is Nothing) Then
                ReDim res(arr.Length - 1)
                For i = 0 To arr.Length - 1
                    res(i) = CStr(arr(i).trbD(1, Not asFut))
                Next
            End If
            Return res
        End Function

        ''' <summary>
        ''' Same values as Get_project_Diams, as integers. It returns an empty list instead of
        ''' Nothing when there is no section.
        ''' </summary>
        Function Get_project_Diams_Int(ByVal asFut As Boolean) As List(Of Integer)
            Dim res As New List(Of Integer)
            Dim arr () = Get_project_Trubs()
            If (Not arr Is Nothing) Then
                For i = 0 To arr.Length - 1
                    res.Add(arr(i).trbD(1, Not asFut))
                Next
            End If
            Return res
        End Function

        ''' <summary>
        ''' Returns each pipe's dhFut, in the same order as the pipe array, so index i matches the
        ''' diameters above.
        ''' </summary>
        Function Get_project_OffsetY_Int() As List(Of Integer)
            Dim res As New List(Of Integer)
            Dim arr () = Get_project_Trubs()
            If (Not arr Is Nothing) Then
                For i = 0 To arr.Length - 1
                    res.Add(arr(i).dhFut)
                Next
            End If
            Return res
        End Function

        ''' <summary>
        ''' The segment's own prSecSt takes priority over the route's default prdefSec. The result
        ''' is Nothing when there is no route or neither section is set.
        ''' </summary>
        Function Get_project_Trubs() As SecTruba()
            Dim res As SecTruba() = Nothing
            If (Not MyTrassa Is Nothing) Then
                Dim sec As psm_Universal_Sec = Nothing
                If (Not MyTrassa.prdefSec Is Nothing) Then
                    sec = MyTrassa.prdefSec
                End If
                If (Not _prSecSt Is Nothing) Then
                    sec = prSecSt
                End If
                If Not sec Is Nothing Then
                    res = sec.GetArrayTrub
                End If
            End If
            Return res
        End Function

        'между трубами есть обводной футляр, нужно учесть это
        Function Get_Exist_Trubs_Int(ByVal AsFut As Boolean, Optional ByVal defDiam As Integer = 0) As List(Of Integer)
            Dim res As New List(Of Integer)
            Dim str As String = ""
            If (AsFut) Then
                str = Replace2SpaceTo1(FDia).ToUpper.Trim
            Else : str = Replace2SpaceTo1(DiaS_peres).ToUpper.Trim
            End If
            If (str = "") Then
                res.Add(defDiam)
                Return res
            End If
            Try
                str = str.Replace(" ", ",")
                Dim [cstr] As String() = str.Split(",")
                For Each item As String In [cstr]
                    Dim ii As Integer = 0
                    If (Integer.TryParse(item, ii)) Then
                        res.Add(ii)
                    End If
                Next
            Catch ex As Exception

            End Try

            Return res

        End Function
        ''' <summary>
        ''' The XmlIgnore attribute keeps this flag out of saved files.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()> _
        <System.ComponentModel.Browsable(False)> _
        Public Property CommAddProcess As Boolean
            Get
                Return _CmmAdd
            End Get
            Set(ByVal value As Boolean)
                _CmmAdd = value
            End Set
        End Property

        ''' <summary>
        ''' XmlSerializer needs this public parameterless constructor to rebuild the object.
        ''' </summary>
        Sub New()
            MyBase.new()
        End Sub

        Sub New(ByVal _axe As piket, ByVal spec As String)
            AXE = _axe
            _specif = spec
        End Sub

        ''' <summary>
        ''' Both values start at whatever HErrVAl() returns until a caller assigns them.
        ''' </summary>
        Private _L_SelZemVal As Double = HErrVAl()
        Private _R_SelZemVal As Double = HErrVAl()
        <System.ComponentModel.Browsable(False)> _
        Public Property R_SelectZemValForVallevo As Double
            Get
                Return _R_SelZemVal
            End Get
            Set(ByVal value As Double)
                _R_SelZemVal = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Property L_SelectZemValForVallevo As Double
            Get
                Return _L_SelZemVal
            End Get
            Set(ByVal value As Double)
                _L_SelZemVal = value
            End Set
        End Property

        'создание объекта стоящего из трех частей(кабель, труба, канализация)
        Sub New(ByVal _axe As piket, Optional ByVal flisKabel As Boolean = False, Optional ByVal flisTruba As Boolean = False, Optional ByVal flisKanal As Boolean = False, Optional ByVal flisTeleh As Boolean = False, Optional ByVal flisRect As Boolean = False)
            AXE = _axe
            _IsKabel = flisKabel
            _IsTruba = flisTruba
            _IsKanal = flisKanal
            _IsTel = flisTeleh
            _IsRect = flisRect
        End Sub

        <System.ComponentModel.Browsable(False)> _
        Public Property trb_Kran_PPU() As Kran_PPU
            Get
                ' The lazy getter creates the object with this segment as owner, so reads never
                ' return Nothing. The setter can still store Nothing, and the next read replaces
                ' it.
                If (_kranPPU Is Nothing) Then
                    _kranPPU = New Kran_PPU(Me)
                End If
                Return _kranPPU
            End Get
            Set(ByVal value As Kran_PPU)
                _kranPPU = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Property Troynic() As Troinik_otvetvlenie
            Get
                If (_Troynic Is Nothing) Then
                    ' The default tee is created with the label "не выбран" and zero parameters.
                    _Troynic = New Troinik_otvetvlenie(Me, "не выбран", 0, 0, False)
                End If
                Return _Troynic
            End Get
            Set(ByVal value As Troinik_otvetvlenie)
                _Troynic = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Property Kran() As ControlTruba
            Get
                If (_Kran Is Nothing) Then
                    _Kran = New ControlTruba(Me)
                End If
                Return _Kran
            End Get
            Set(ByVal value As ControlTruba)
                _Kran = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Property dtColLeft() As DataColdec
            Get
                Return _dtColLeft
            End Get
            Set(ByVal value As DataColdec)
                _dtColLeft = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Property TrbControl() As ControlTruba
            Get
                ' A newly created control pipe starts with ShowObj set to "Да".
                If (_ContTrubka Is Nothing) Then
                    _ContTrubka = New ControlTruba(Me)
                    _ContTrubka.ShowObj = "Да"
                End If
                Return _ContTrubka
            End Get
            Set(ByVal value As ControlTruba)
                _ContTrubka = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Property dtColRight() As DataColdec
            Get
                Return _dtColRight
            End Get
            Set(ByVal value As DataColdec)
                _dtColRight = value
            End Set
        End Property

        ''' <summary>
        ''' A well between two segments is stored once, as the next segment's left well. The
        ''' segment's own dtColRight is used only when it is the last one.
        ''' </summary>
        Function GetRightCol() As DataColdec
            If (Not GetNextTrb(1) Is Nothing) Then
                Return GetNextTrb(1).dtColLeft
            End If
            Return dtColRight
        End Function

        <System.ComponentModel.Browsable(False)> _
        Public Property isLock() As Boolean
            Get
                Return _IsLock
            End Get
            Set(ByVal value As Boolean)
                _IsLock = value
            End Set
        End Property

        ''' <summary>
        ''' The default neck size is 630 for block cable canalization and 840 otherwise, including
        ''' when there is no route.
        ''' </summary>
        Function SelectDefDGorlovina() As Integer
            Dim trs = MyTrassa
            If (Not trs Is Nothing) Then
                If (trs.isBlockKabKanaliz()) Then
                    Return 630
                End If
            End If
            Return 840
        End Function

        'видимость левого колодца относительно текущей трубы
        <System.ComponentModel.Browsable(False)> _
        Public Property LColVis() As Boolean
            Get
                ' The left well counts as visible only when it exists and the flag is set.
                Return Not (dtColLeft Is Nothing) And _LeftColVisible
            End Get
            Set(ByVal value As Boolean)
                ' The setter creates a default projected well when there is none. It links the
                ' previous segment and this one under the axis pick name, so setting False still
                ' creates the well.
                If (dtColLeft Is Nothing) Then
                    dtColLeft = New DataColdec(-1, "Проектируемый", 0, 1500, GetPrevTrb(1), Me, AXE.Name, "")
                End If
                _LeftColVisible = value
            End Set
        End Property

        ''' <summary>
        ''' The property grid shows this choice only for cable segments, and a dynamic list
        ''' converter supplies its values.
        ''' </summary>
        Private _zalMode As String = "от существующей земли"
        <System.ComponentModel.Browsable(False)> _
        <System.ComponentModel.DisplayName("Заложить кабель")> _
        <System.ComponentModel.Description("Устанавливает, относительно какой поверхности земли (сущ. или план.) задавать заложение сети")> _
        <sys_prFilter.DynamicPropertyFilter("isKabel", "True")> _
        <System.ComponentModel.TypeConverterAttribute(GetType(sys_prFilter.DynamicPropertyList))>
        <System.ComponentModel.Category("Геометрия")>
        Public Property ZalMode() As String
            Get
                Return _zalMode
            End Get
            Set(ByVal value As String)
                _zalMode = value
            End Set
        End Property

        'видимость правого колодца относительно текущей трубы
        <System.ComponentModel.Browsable(False)> _
        Public Property RColVis() As Boolean
            Get
                ' When a next segment exists, its left-well flag is returned, so both sides always
                ' report the same shared well.
                Dim col = GetNextTrb(1)
                If (Not col Is Nothing) Then
                    Return col.LColVis
                End If
                Return Not (dtColRight Is Nothing) And _RightColVisible
            End Get
            Set(ByVal value As Boolean)
                If (dtColRight Is Nothing) Then
                    dtColRight = New DataColdec(-1, "Проектируемый", 0, 1500, Me, Nothing, AXE.base.Name, "")
                End If
                ' The setter writes the value both to the next segment's left well and to the
                ' local flag, keeping the shared well consistent if this segment later becomes
                ' last.
                Dim col = GetNextTrb(1)
                If (Not col Is Nothing) Then
                    col.LColVis = value
                End If
                _RightColVisible = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Property Visible() As Boolean
            Get
                Return _Visible
            End Get
            Set(ByVal value As Boolean)
                _Visible = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Property Plita() As Plit
            Get
                Return _elePLITA
            End Get
            Set(ByVal value As Plit)
                _elePLITA = value
            End Set
        End Property


        ''' <summary>
        ''' The setter sets this segment as the parent of any assigned casing, so a casing moved
        ''' from another segment reports the right owner.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Property prFut As psmFutlar
            Get
                If (_prFut Is Nothing) Then
                    _prFut = New psmFutlar(0, Me)
                End If
                Return _prFut
            End Get
            Set(ByVal value As psmFutlar)
                _prFut = value
                If (Not value Is Nothing) Then
                    _prFut.SetParent(Me)
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Property prEmk As psmEmkost
            Get
                If (_prEmk Is Nothing) Then
                    _prEmk = New psmEmkost(0)
                End If
                Return _prEmk
            End Get
            Set(ByVal value As psmEmkost)
                _prEmk = value
            End Set
        End Property

        ''' <summary>
        ''' Each read forces the type to 1 and sets this segment as parent again. An assigned object
        ''' is therefore normalized on first use and never returned with type 0.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Property prOboyma As psmFutlar
            Get
                If (_prOboyma Is Nothing) Then
                    _prOboyma = New psmFutlar(0, 1, Me)
                End If
                If (_prOboyma.TypeObj = 0) Then
                    _prOboyma.Set_TypeObj(1)
                End If
                _prOboyma.SetParent(Me)
                Return _prOboyma
            End Get
            Set(ByVal value As psmFutlar)
                _prOboyma = value

            End Set
        End Property

#Region "Код презентации п-п-у"
        ''' <summary>
        ''' Builds the label only when both dimensions are positive, converting metres to mm.
        ''' Example: 0.5×0.3 gives " ОУ 500x300". The return type is undeclared.
        ''' </summary>
        Function PresentOboymaPeres()
            If (prOboyma Is Nothing) Then Return ""
            If (prOboyma.ObSize.y > 0 And prOboyma.ObSize.x > 0) Then
                Return " ОУ " + (prOboyma.ObSize.x * 1000).ToString + "x" + (prOboyma.ObSize.y * 1000).ToString
            End If
            Return ""
        End Function


        ''' <summary>
        ''' Builds the casing text only when IsFDia holds and GET_DF returns non-empty text.
        ''' </summary>
        Function PresentFutlarPeres()
            If (IsFDia()) Then
                Dim objF = GET_DF()
                If (objF <> "") Then
                    Return " ф-р." + objF
                End If
            End If
            Return ""
        End Function
#End Region

        ''' <summary>
        ''' The definition is built once from the project diameter. If building it throws, an empty
        ''' definition with no owner is cached instead and returned on every later read.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property qDef As Q_definition
            Get
                Try
                    If (_qdef Is Nothing) Then
                        _qdef = New Q_definition(GetProjectDia(False), Me)
                    End If
                Catch ex As Exception
                    _qdef = New Q_definition(0, Nothing)
                End Try
                Return _qdef
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Property TpIzo As TeploIzo
            Get
                Return _tpIzo
            End Get
            Set(ByVal value As TeploIzo)
                _tpIzo = value
            End Set
        End Property

        ''' <summary>
        ''' Clears all five type flags, leaving the segment with no communication type.
        ''' </summary>
        Sub ResetCommIS()
            _IsTruba = False
            _IsKabel = False
            _IsKanal = False
            _IsTel = False
            _IsRect = False
        End Sub

        ''' <summary>
        ''' Neighbours are found by offsetting IndexColl in the route's Trubs. Any exception, such
        ''' as an index out of range or a missing route, returns Nothing, and IsFirst and IsLast
        ''' rely on that.
        ''' </summary>
        Function GetPrevTrb(Optional ByVal count As Integer = 1) As Communic
            Dim colIdx = IndexColl
            Try
                Return MyTrassa.Trubs(colIdx - count)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Function GetNextTrb(ByVal count As Integer) As Communic
            Dim colIdx = IndexColl
            Try
                Return MyTrassa.Trubs(colIdx + count)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A segment is last when GetNextTrb(1) returns Nothing, so a missing route also makes it
        ''' report as both first and last.
        ''' </summary>
        Function IsLast() As Boolean
            Return GetNextTrb(1) Is Nothing
        End Function

        Function IsFirst() As Boolean
            Return GetPrevTrb(1) Is Nothing
        End Function
    End Class
End Namespace
