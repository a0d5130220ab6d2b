' Computes earthworks for the route's construction sections (POS) and exposes the route's settings
' to a property grid and to XML serialization. POS_CALC splits the active route into local
' sections, turns each section's cross-section areas into volumes, fills pos_uch and then asks the
' main form to refresh its list. POS_CALC_V and POS_CALC_H_SR work on one section; the latter
' samples ground-to-pipe depth and stores the average on the section's fastening data.
' SortPeresByX orders the crossing list Pereses by X, and Set_Parallel_Next_Peres links each
' project crossing to a later parallel one through cmmNext, so its result depends on that order.
' Most of the remaining members are grid properties, several of which fill in defaults from
' TypeComm on first read and keep them in their backing fields.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_pos_classes
Imports obmevel.psm_knl.sys_prFilter

Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase
    ''' <summary>
    ''' Works on one section spanning X1..X2 of pos._pos_vkreplenie. Trench volume V1 is average
    ''' height times length times trench width, with the width divided by 1000 so that a millimetre
    ''' value gives cubic metres: SR_H 1.5, length 20 and width 800 give 1.5*20*0.8 = 24. The sand
    ''' volume VPund and the other-soil volume V2 are area times length, and both stay 0 when the
    ''' fastening has no pipe.
    ''' </summary>
    Public Sub POS_CALC_V(ByVal pos As POS_UCHASTOK)

        ' The average-height pass runs first, before SR_H is read for the trench volume below.
        Call POS_CALC_H_SR(pos)

        Dim x1 As Double = pos._pos_vkreplenie.X1 'начальный пикет
        Dim x2 As Double = pos._pos_vkreplenie.X2 'конечный пикет
        Dim LN As Double = x2 - x1 'длина участка
        Dim V1 As Double = pos._pos_vkreplenie.SR_H * LN * (pos.KREPL.Transh_Width / 1000) 'объем  в м3

        'объем всего песка, включая условный
        Dim VPund As Double = 0.0

        Dim V2 As Double = 0.0 'объем грунта,кроме песка

        If Not pos.KREPL.MyTechTrb Is Nothing Then
            Dim T1 = pos.KREPL.MyTechTrb

            Dim secPes = T1.GetSecObj

            ' Without a section object the sand volume stays 0, so V2 below is the full section
            ' area times length.
            If Not secPes Is Nothing Then VPund = secPes.S_pesok_osnovanie * LN 'площадь на длину = объем

            Dim Vsec_sum As Double = 0.0
            Dim Vsec1 As Double = 0.0
            Dim Vsec2 As Double = 0.0
            Dim Vsec3 As Double = 0.0
            Dim S_sec As Double = psm_acad_Global.ObjAcfNet.getAreaSec(T1, Vsec_sum, Vsec1, Vsec2, Vsec3)
            ' The sand is subtracted so that it is not counted twice: a section area of 1.2 and a
            ' sand area of 0.3 over 20 m give VPund 6 and V2 = 24 - 6 = 18.
            V2 = S_sec * LN - VPund

        End If

        Dim K_ObKoeff = 1.0

        'смета по грунту естественной засыпки
        Dim S_Gr = V1 - V2 - VPund - K_ObKoeff

    End Sub

    ''' <summary>
    ''' рассчетная среденяя высота обратной засыпки 
    ''' </summary>
    ''' <remarks>поиск точек на оси трубы и разности глубин от оси трубы до поверхности земли</remarks>
    Public Sub POS_CALC_H_SR(ByVal pos As POS_UCHASTOK)

        ' Samples the span every STEP metres from X1 to X2 inclusive, so X1 0 and X2 2 give
        ' stations 0, 0.5, 1, 1.5 and 2. If X2 is below X1 the loop does not run and nothing is
        ' stored.
        Dim x1 As Double = pos._pos_vkreplenie.X1 'начальный пикет
        Dim x2 As Double = pos._pos_vkreplenie.X2 'конечный пикет

        Dim H_sum As Double = 0.0
        Dim iCount As Integer = 0


        Dim [STEP] As Double = 0.5 'дискретность метры 
        If Not pos.KREPL.MyTechTrb Is Nothing Then
            Dim T1 = pos.KREPL.MyTechTrb
            For c = x1 To x2 Step [STEP]
                ' The ground height comes from the first relief line, so RelefLines needs at least
                ' one entry. The station is multiplied by ms.x for this lookup, while the pipe
                ' lookup below uses the raw station.
                Dim P1 = RelefLines(0).pGetCurrentH(c * ms.x, False)
                If Not P1 Is Nothing Then
                    Dim p2 = T1.NizTrnByX(c)
                    If Not p2 Is Nothing Then
                        ' Each sample adds ground height minus pipe-bottom height. Stations where
                        ' either point is missing are neither added nor counted, so the average
                        ' covers only matched stations.
                        H_sum += P1.H1.H - p2.H1.H
                        iCount += 1
                    End If

                End If

            Next

        End If
        'среди высота
        If iCount > 0 Then
            ' Stored only when at least one station matched; otherwise the earlier value on KREPL
            ' stays as it was. Five samples of 1.2, 1.3, 1.4, 1.3 and 1.3 give 6.5/5 = 1.3.
            pos.KREPL.SetHsr(H_sum / iCount)

        End If
    End Sub


    ''' <summary>
    ''' 
    ''' </summary>
    ''' <remarks>назначение технических сооружений по каждому участку</remarks>
    Public Sub POS_CALC()
        'определяем участки трасс по определенным местным сечениям
        Dim locPOS As New List(Of LocalPOS)

        ' Fills locPOS with the route's local sections. A failure only shows error 701, and the
        ' method goes on with whatever locPOS holds.
        If Not CreatePOS_def_Ush(ActiveTrassa, locPOS) Then
            MsgBox("Ошибка 701. Не могу рассчитать участки ПОС." & vbNewLine &
                    "Проверьте, заданы ли поперечные сечения всем участкам.")
        End If
        Dim data_krepsList As New List(Of Data_Kreplenie)
        ' An existing pos_uch is cleared rather than replaced, so other holders of the list see
        ' the new sections. pos_zems is assumed to exist and is refilled from PosContolrH.
        If pos_uch Is Nothing Then
            pos_uch = New List(Of POS_UCHASTOK)
        Else
            pos_uch.Clear()
        End If
        pos_zems.Clear()
        Call MakeLine_Zem_BLK(Me.PosContolrH, Me.pos_zems)


        ' Without ObjAcfNet the method stops after clearing, which leaves pos_uch empty and the
        ' form list not refreshed.
        If ObjAcfNet Is Nothing Then
            Exit Sub
        End If

        For l = 0 To locPOS.Count - 1

            'максимальная глубина             
            Dim X1 As Double = locPOS(l).x1
            Dim X2 As Double = locPOS(l).x2
            Dim t1 As Communic = locPOS(l).Trb
            ' The section's Hsr is the height passed to Data_Kreplenie.
            Dim H_max As Double = locPOS(l).Hsr

            Dim Data_Kreps As New Data_Kreplenie(H_max, Me, t1, X1, X2)

            Dim L_ush = Data_Kreps.LenUch
            'расчет объема работ на участке

            Dim Vsum As Double = 0.0
            Dim V1 As Double = 0.0
            Dim V2 As Double = 0.0
            Dim V3 As Double = 0.0
            ' getAreaSec returns one area and also receives Vsum, V1, V2 and V3. Each area is
            ' multiplied by the section length LenUch, so an area of 2.5 over a 12 m section gives
            ' 30.
            Dim x As Double = psm_acad_Global.ObjAcfNet.getAreaSec(t1, Vsum, V1, V2, V3)
            'получаем объемы в пересчете на 1 м
            Dim VsP = Vsum * L_ush
            Dim V1P = V1 * L_ush
            Dim V2P = V2 * L_ush
            Dim V3P = V3 * L_ush
            Dim VsrP = x * L_ush


            ' The constructor gets the volumes in this order: the returned area's volume, then
            ' V2P, V1P, the sum and V3P.
            Dim posVData As New pos_VData(VsrP, V2P, V1P, VsP, V3P, Data_Kreps)
            Dim a = New POS_UCHASTOK(posVData, Data_Kreps)

            pos_uch.Add(a)
        Next

        ' POS_DATA is reset to an empty section after every recalculation, and the main form, when
        ' present, rebuilds its list from this route.
        POS_DATA = New POS_UCHASTOK
        If Not Fmain_ Is Nothing Then Fmain_.POS_UPDATE_LIST_UCHASTOK(Me)

    End Sub


    <XmlIgnore>
    <Browsable(False)>
    Public Property acadSloy As String

    ''' <summary>
    ''' Иконка трассы
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <XmlIgnore>
    <Browsable(False)>
    Public Property MyTreeNode As TreeNode

    ''' <summary>
    ''' список gnb
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(False)>
    Public Property gnb_Datas As List(Of GNB_Data)


    ''' <summary>
    ''' Removes every "_AUTO" occurrence from TypeComm, so an automatic type is reported under its
    ''' base name.
    ''' </summary>
    Public Function TypeCommWork() As String
        Return Me.TypeComm.Replace("_AUTO", "")
    End Function


    ''' <summary>
    ''' Values outside 1..32 are ignored without error and leave Cnt_Trb unchanged.
    ''' </summary>
    <DisplayName("Кол-во труб")>
    <Category(" Общие")>
    <Description("Количество труб в сечении (число от 1 до 32)")>
    <Browsable(False)>
    Public Property TrbCountSec As Integer
        Get
            Return Cnt_Trb
        End Get
        Set(ByVal value As Integer)
            If value > 0 And value <= 32 Then
                Cnt_Trb = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Проверяет Коммуникация связанная с кабельной или телефоннной канализацис
    ''' </summary>
    ''' <returns></returns>
    Public Function isBlockKabKanaliz() As Boolean
        ' TypeComm must match one of the two names exactly, so a value carrying a suffix such as
        ' _AUTO does not count.
        Return Me.TypeComm = "Телефонная канализация" Or Me.TypeComm = "Кабельная канализация"
    End Function

    ''' <summary>
    ''' Returns True only when PikL ends up greater than PikR, and then sets ret to span PikR - kx
    ''' to PikL + kx; otherwise ret is left untouched. Without pits the defaults 0 and
    ''' Double.MaxValue make the test fail.
    ''' </summary>
    Public Function GNB_GetDistantion_Pikets(ByRef ret As piket, ByVal kx As Double) As Boolean
        Dim PikL As Double
        Dim PikR As Double

        Dim obj1 As ObjPoverh = Nothing
        Dim obj2 As ObjPoverh = Nothing
        Dim LeftAddX As Double = 0.0
        PikL = 0.0
        PikR = Double.MaxValue
        If Me.GetMaxAndMinKotlovan(obj1, obj2) Then
            ' PikR is the larger end of obj2's profile span and PikL the smaller end of obj1's.
            ' With obj1 spanning 120..125 and obj2 spanning 40..45, PikL 120 exceeds PikR 45, and
            ' ret runs from 45 - kx to 120 + kx.
            PikR = Math.Max(obj2.ProfPos.base.x, obj2.ProfPos.x)
            PikL = Math.Min(obj1.ProfPos.base.x, obj1.ProfPos.x)
        End If
        If PikL > PikR Then
            ret = New piket(PikR - 1 * kx, PikL + 1 * kx, Nothing, Nothing, Nothing, Nothing, "", False)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Список свободных ячеек в сейфи блокированной прокладки
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <XmlIgnore>
    <Browsable(False)>
    Public Property FreeRects As List(Of piket)

    ''' <summary>
    ''' Rebuilds FreeRects as the centres of cells of width D_STD fitted between each pair of
    ''' consecutive HarPnts; D_STD must be positive. Fewer than two points give an empty list.
    ''' </summary>
    Public Sub Get_free_cell(ByVal D_STD As Double)
        If FreeRects Is Nothing Then FreeRects = New List(Of piket)
        FreeRects.Clear()
        With HarPnts
            For l = 0 To .Count - 2
                Dim P1 = .Item(l)
                Dim P2 = .Item(l + 1)
                Dim LenBz = P2.x - P1.x
                ' Fix keeps only whole cells, so a 10 m gap with D_STD 3 holds 3 cells.
                Dim scell As Integer = CInt(Fix(LenBz / D_STD))
                If scell > 0 Then 'если расстояние меньше то отступ в пределах расстояния между ячейками 
                    ' The leftover is split evenly on both sides: (10 - 9)/2 = 0.5, which puts the
                    ' centres at P1.x + 2, + 5 and + 8.
                    Dim lefppx = (LenBz - (scell * D_STD)) / 2
                    For q = 0 To scell - 1
                        Dim px = P1.x + lefppx + D_STD / 2 + q * D_STD
                        ' Only the centre X is kept, with 0 as the second coordinate.
                        FreeRects.Add(New piket(px, 0.0, Nothing, Nothing, Nothing, Nothing, "", False))
                    Next
                End If
            Next
        End With
    End Sub


    ''' <summary>
    ''' обновление ссылок Перспектива-Факт
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Set_Parallel_Next_Peres()
        ' All links are cleared first, so a crossing that no longer qualifies loses its old link.
        For Each p As Communic In Pereses : p.cmmNext = Nothing : Next
        'ссылки
        Dim i As Integer = 0
        Dim j As Integer = 0
        ' Each project crossing p is compared only with later project crossings p2 of the same
        ' TypeComm and the same axis ID. The result therefore depends on the list order, for
        ' example the one arranged by SortPeresByX.
        Do While i < Pereses.Count
            Dim p = Pereses.Item(i)
            j = i
            Dim MyCross = p.CrossPik

            If p.IsProject Then
                For k = i + 1 To Pereses.Count - 1
                    Dim p2 = Pereses(k)
                    If p2.IsProject Then
                        If p2.MyTrassa.TypeComm = p.MyTrassa.TypeComm And p2.MyTrassa.AXE.ID = p.MyTrassa.AXE.ID Then
                            ' Once p has a link, no further p2 is examined.
                            If p.cmmNext Is Nothing Then
                                Dim CrossPik2 = p2.CrossPik
                                Dim ucross = psm_User.functions.MakeLine(MyCross, CrossPik2)
                                Dim roundX As Integer = 5
                                Dim kx = ms.x
                                ' Profile X is divided by the scale ms.x and rounded to 5 decimals
                                ' before it is compared with pipe axis ranges, which are rounded
                                ' the same way.
                                Dim ax = Math.Round(p.ProfPos.x / kx, roundX)
                                Dim Bx = Math.Round(p2.ProfPos.x / kx, roundX)
                                Dim mytrbs(3) As piket

                                '--выборка труб пересчитывая в H
                                Dim mytrbs___ = False
                                Dim addTrb_found = False
                                Dim subTrb_F = False
                                Dim addTrb_F = False

                                ' Slot 0 gets the first pipe whose axis range contains ax, and
                                ' slot 2 the first whose range contains Bx. Slots 1 and 3 are
                                ' tried only on the single pipe right after slot 0 or slot 2 was
                                ' filled, because the flags are set on that pass. The scan ends as
                                ' soon as slots 0 and 2 are both set.
                                For Each atrb As Communic In Trubs
                                    Dim Ax11 = Math.Round(atrb.AXE.x, roundX)
                                    Dim Ax22 = Math.Round(atrb.AXE.base.x, roundX)
                                    If mytrbs(0) Is Nothing Then
                                        If ax >= Ax11 And ax <= Ax22 Then
                                            mytrbs(0) = atrb.AXE.PlanSegment.Copy(False) 'outлевая
                                        End If
                                    Else
                                        If mytrbs(1) Is Nothing And subTrb_F = False Then
                                            If ax >= Ax11 And ax <= Ax22 Then
                                                mytrbs(1) = atrb.AXE.PlanSegment.Copy(False) 'правая
                                            End If
                                        End If
                                        subTrb_F = True
                                    End If
                                    If mytrbs(2) Is Nothing Then
                                        If Bx >= Ax11 And Bx <= Ax22 Then
                                            mytrbs(2) = atrb.AXE.PlanSegment.Copy(False) 'параллельная
                                        End If
                                    Else
                                        If mytrbs(3) Is Nothing And addTrb_F = False Then
                                            If Bx >= Ax11 And Bx <= Ax22 Then
                                                mytrbs(3) = atrb.AXE.PlanSegment.Copy(False) 'параллельная соседняя
                                            End If
                                        End If
                                        addTrb_F = True
                                    End If

                                    If mytrbs(0) IsNot Nothing And mytrbs(2) IsNot Nothing Then
                                        mytrbs___ = True
                                        Exit For 'нашли все
                                    End If
                                Next

                                '--принадлежность точки касания трассы
                                For Each atrb As Communic In p.MyTrassa.Trubs
                                    ' A pipe of p's own route must hold both crossing points
                                    ' within 0.01 before any link is made.
                                    Dim l As piket = atrb.AXE.PlanSegment.Copy(False)
                                    If l.InLine(MyCross, Nothing, 0.01) And l.InLine(CrossPik2, Nothing, 0.01) Then
                                        addTrb_found = True
                                        Exit For
                                    End If
                                Next

                                'проверка
                                If mytrbs___ And addTrb_found Then
                                    ' Pairs are tried in the order 0-2, 1-2, 1-3, 3-1 and 3-2. The
                                    ' first parallel pair links p to a copy of p2.
                                    If mytrbs(0).isParallelLine(mytrbs(2), mytrbs(2).base, False) Then
                                        p.cmmNext = p2.Copy()
                                        ' Because j equals i, Continue Do repeats the same index
                                        ' and skips the increment. On that rerun p.cmmNext is
                                        ' already set, so no p2 is examined and the loop reaches i
                                        ' += 1.
                                        i = j
                                        Continue Do
                                    Else
                                        If mytrbs(1) IsNot Nothing Then
                                            If mytrbs(1).isParallelLine(mytrbs(2), mytrbs(2).base, False) Then
                                                p.cmmNext = p2.Copy()
                                                i = j
                                                Continue Do
                                            ElseIf mytrbs(3) IsNot Nothing Then
                                                If mytrbs(1).isParallelLine(mytrbs(3), mytrbs(3).base, False) Then
                                                    p.cmmNext = p2.Copy()
                                                    i = j
                                                    Continue Do
                                                End If
                                            End If
                                        End If
                                        If mytrbs(3) IsNot Nothing Then
                                            If mytrbs(1) IsNot Nothing AndAlso mytrbs(3).isParallelLine(mytrbs(1), mytrbs(1).base, False) Then
                                                p.cmmNext = p2.Copy()
                                                i = j
                                                Continue Do
                                            ElseIf mytrbs(3).isParallelLine(mytrbs(2), mytrbs(2).base, False) Then
                                                p.cmmNext = p2.Copy()
                                                i = j
                                                Continue Do
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End If
                Next
            End If

            i += 1
        Loop

    End Sub

    ''' <summary>
    ''' сортировка по оси Х перспектива
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SortPeresByX()
        ' The Catch is empty, so an exception ends the method silently and leaves Pereses in
        ' whatever state it had reached.
        Try
            ' Copies Pereses into an ArrayList, sorts it ascending with SimpleComparer keyed on
            ' "GET_X", then refills Pereses in that order.
            Dim arrList As New ArrayList
            For Each c As Communic In Pereses
                arrList.Add(c)
            Next
            arrList.Sort(New SimpleComparer("GET_X", SortOrder.Ascending))
            Pereses.Clear()
            For Each c As Communic In arrList
                Pereses.Add(c)
            Next

            'проверка коплекс-перекрестков
            For k = 0 To Pereses.Count - 1
                ' Entries at the same profile X are put in pipe order. When the pipe before k's
                ' profile (GetPrevTrb(1)) is k+1's profile, the two entries swap so that k+1's
                ' comes first.
                If Pereses.Item(k).ProfPos.x = Pereses.Item(k + 1).ProfPos.x Then 'можем расположить точки в правильную последовательность если координаты одинаковые

                    'обе точки должны быть методом установки колодцев
                    If Pereses.Item(k).MyTrbProfil Is Nothing = False And Pereses.Item(k + 1).MyTrbProfil Is Nothing = False Then

                        Dim c2 = Pereses.Item(k).MyTrbProfil.GetPrevTrb(1)

                        If Not c2 Is Nothing Then
                            If c2.Equals(Pereses.Item(k + 1).MyTrbProfil) Then 'сравниваем при обнаружении колодца на профиле 
                                Dim c1 = Pereses.Item(k)
                                Pereses.Item(k) = Pereses.Item(k + 1)
                                Pereses.Item(k + 1) = c1
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    <XmlIgnore>
    <Browsable(False)>
    Public Property IDKontur As String

    <XmlIgnore>
    <Browsable(False)>
    Public Property posData As pos_Data

    <Browsable(False)>
    Public Property SelectorT As String
        Get
            ' An empty value gets a default that is written back: "Теплосеть" for heat networks
            ' and "Скважина №1" for GNB routes. The GNB check wins because it comes last, and any
            ' other route stays empty and is checked again on each read.
            If _Tsel = "" Then
                If Me.TypeComm = "Теплосеть" Then
                    _Tsel = "Теплосеть"
                End If

                If Me.IsGNB Then _Tsel = "Скважина №1"
            End If

            Return _Tsel
        End Get
        Set(ByVal value As String)
            _Tsel = value
        End Set
    End Property

    <Browsable(False)>
    Public Property GNB_CCount() As Integer
        Get
            Return Me.GGCC
        End Get
        Set(ByVal value As Integer)
            GGCC = value
        End Set
    End Property

    ''' <summary>
    ''' PikOutMode's DynamicPropertyFilter refers to this property by name with the value "True". It
    ''' is true for water supply and pressure sewer routes.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property ShowSelectPikets()
        Get
            Return Me.TypeComm = "Водопровод" Or Me.TypeComm = "Напорная канализация"
        End Get
    End Property
    <Browsable(True)>
    <DisplayName("13 Вывод пикетов")>
    <Category(" Общие")>
    <Description("Указывает выводить пикеты или номера точек и колодцев")>
    <DynamicPropertyFilter("ShowSelectPikets", "True")>
    <TypeConverter(GetType(DynamicPropertyList))>
    Public Property PikOutMode As String
        Get
            ' The default is written back on first read: point and well numbers, or pikets for
            ' water and gas routes. A later change of TypeComm does not alter a stored value.
            If _pikmode = "" Then
                _pikmode = "Номера точек и колодцев"
                If Me.TypeComm = "Водопровод" Or Me.TypeComm = "Газопровод" Then
                    _pikmode = "Пикеты"
                End If
            End If

            Return _pikmode
        End Get
        Set(ByVal value As String)
            _pikmode = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("09 Заложение")>
    <Category(" Общие")>
    <Description("Величина контроля глубины заложения сети, мм.")>
    Public Property HZalojenieControl As Short
        Get

            ' A negative value means unset. The first read stores 500, 1800 or 1200 mm for heat,
            ' water and gas routes, while any other type keeps returning the negative value.
            If _HZalojenieControl < 0 Then
                If Me.TypeComm = "Теплосеть" Then
                    _HZalojenieControl = 500
                ElseIf Me.TypeComm = "Водопровод" Then
                    _HZalojenieControl = 1800
                ElseIf Me.TypeComm = "Газопровод" Then
                    _HZalojenieControl = 1200
                End If
            End If
            Return _HZalojenieControl
        End Get
        Set(ByVal value As Short)
            _HZalojenieControl = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("12 Блокировать")>
    <Description("Блокировать решение. Блокированное решение не учитывается в пересечениях с сетями")>
    <Category(" Общие")>
    <TypeConverter(GetType(DynamicPropertyList))>
    Public Property peresLock() As String
        Get
            Return _perLock
        End Get
        Set(ByVal value As String)
            ' After the value is stored, the icon of the tree's currently selected node becomes
            ' Trs_close.bmp when the value is "Да" and trs.bmp otherwise. Nothing changes when
            ' there is no main form or no selected node.
            _perLock = value

            'отмечаем в дереве проектов
            If Not Fmain_ Is Nothing Then
                Dim DTree As TreeView = Fmain_.dTree

                Dim c As Object = IIf(peresLock = "Да", "Trs_close.bmp", "trs.bmp")

                If Not DTree.SelectedNode Is Nothing Then
                    With DTree.SelectedNode
                        .StateImageKey = c
                        .SelectedImageKey = c
                    End With
                    DTree.Refresh()
                End If

                DTree = Nothing
            End If
        End Set
    End Property


    ''' <summary>
    ''' Like type_Connect, this property sits under a DynamicPropertyFilter on IsGAZ with the value
    ''' "True".
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Заглушка")>
    <Description("Размещение заглушек на трассе")>
    <Category("Геометрия")>
    <TypeConverter(GetType(DynamicPropertyList))>
    <DynamicPropertyFilter("IsGAZ", "True")>
    Public Property Zaglushka() As String
        Get
            Return _Zaglushka
        End Get
        Set(ByVal value As String)
            _Zaglushka = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Подключение")>
    <Description("Способ подключения/ответвления от магистрали")>
    <Category("Геометрия")>
    <TypeConverter(GetType(DynamicPropertyList))>
    <DynamicPropertyFilter("IsGAZ", "True")>
    Public Property type_Connect() As String
        Get
            Return _typeConnect
        End Get
        Set(ByVal value As String)
            _typeConnect = value
        End Set
    End Property

    ''' <summary>
    ''' Обьект AutoCAD
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(False)>
    <XmlIgnore>
    Private WithEvents _AxeObj As Object

    <Browsable(True)>
    Public ReadOnly Property MaxZemVal
        Get
            ' Recomputed on every read as the higher of RangeBlackGround.H2.H and the highest
            ' profile piket height of this route. The result is also kept in _MaxZemVal.
            Dim H1 As Double = Me.RangeBlackGround.H2.H
            Dim H2 As Double = psm_User.functions.Max_HPiket_Profil_ByTrassa(Me)
            _MaxZemVal = Math.Max(H1, H2)
            Return _MaxZemVal
        End Get
    End Property
    'максимальная высота рельефа


    ''' <summary>
    ''' Производительность сети газопровода
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(True)>
    <DisplayName("01 Производительность")>
    <Category(" Технологические")>
    <Description("Производительность сети газапровода, м.")>
    Public Property GasFlowHourly As Double
        Get
            Return _gasFlowHourlyVal
        End Get
        Set(ByVal value As Double)
            _gasFlowHourlyVal = value
        End Set
    End Property
    Private _gasFlowHourlyVal As Double
    ''' <summary>
    ''' Starting chainage offset in metres. Edit_DobavkaLEN also writes it when a source route is
    ''' chosen.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("07 Начать пикет (указать в метрах)")>
    <Category(" Общие")>
    <Description("Начальная длина пикетирования трассы, м.")>
    Public Property dobavkaLEN As Double
        Get
            Return _dobavkaLEN
        End Get
        Set(ByVal value As Double)
            _dobavkaLEN = value
        End Set
    End Property

    <Browsable(False)>
    Public Property StartPiket_IDTrassa As String
        Get
            ' Reading has a side effect: when _startID names an existing route, _Edit_dobavkaLEN
            ' is rebuilt as "[length] name" with the length to one decimal. A full length of
            ' 153.27, for example, gives "[153.3] " followed by the route name, which is the form
            ' the Edit_DobavkaLEN setter parses.
            If _startID <> "" Then 'выбираем  имя трассы
                Dim myTrassa = CType(psm_Global.psm_Vars.PrTrasses, Trasses).FindById(_startID)
                If myTrassa IsNot Nothing Then
                    _Edit_dobavkaLEN = "[" & Format(myTrassa.Get_Len_Full, "0.0") & "]" & " " & myTrassa.SolutionName
                End If
            End If
            Return _startID
        End Get
        Set(ByVal value As String)
            _startID = value
        End Set
    End Property
    ''' <summary>
    ''' 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <XmlIgnore>
    <Browsable(True)>
    <DisplayName("06 Начать пикет (от трассы)")>
    <Category(" Общие")>
    <Description("Начальная длина пикетирования от конца другой трассы. Начальная точка трассы в плане должна совпадать с конечной точкой другой трассы")>
    <TypeConverter(GetType(DynamicPropertyList))>
    Public Property Edit_DobavkaLEN As String
        Get
            ' An empty display value is replaced by "(не выбрана)", and that text is stored.
            If _Edit_dobavkaLEN = "" Then _Edit_dobavkaLEN = "(не выбрана)"
            Return _Edit_dobavkaLEN
        End Get
        Set(ByVal value As String)
            Try
                ' Каха - Кисловодск [24]
                Dim s = value.Split("]"c)(0)
                s = s.Split("["c)(1)
                Dim x = _CDBL(s.Trim)
                _dobavkaLEN = x

                Dim s2 = value.Split("]"c)(1).Trim

                PrevPiketTrassa = CType(psm_Global.psm_Vars.PrTrasses, Trasses).FindByName(s2)
                ' An unknown name shows a message and resets the offset to 0 but keeps the old
                ' display text.
                If PrevPiketTrassa Is Nothing Then
                    MsgBox("Трасса " & s2 & "не найдена")
                    _dobavkaLEN = 0.0
                    Exit Property
                End If


                _Edit_dobavkaLEN = value 'устанавливаем только в коре если есть трасса
            Catch ex As Exception
                _dobavkaLEN = 0.0
                Exit Property
            End Try
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("08 Номер угла")>
    <Category(" Общие")>
    <Description("Начать с номера угла поворота")>
    Public Property Start_Num_Ugol() As Short
        Get
            ' The setter ignores negative input, and the getter returns the absolute value of
            ' whatever is stored.
            Return Math.Abs(_StartNuUgol)
        End Get
        Set(ByVal value As Short)
            If value >= 0 Then _StartNuUgol = Math.Abs(value)
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("02 Имя группы")>
    <Description("Имя группы профилей для вывода в AutoCAD")>
    <Category(" Общие")>
    <TypeConverter(GetType(DynamicPropertyList))>
    Public Property NameGroupe As String
        Get
            Return _NameGrp
        End Get
        Set(ByVal value As String)
            _NameGrp = value
        End Set
    End Property

    <Browsable(False)>
    Public Property AutorName As String
        Get
            ' Falls back to a placeholder name when IsValid rejects _AuName. disp_AutorName below
            ' returns the raw field without this fallback.
            If IsValid(_AuName) Then
                Return _AuName
            Else
                Return "автор без имени "
            End If
        End Get
        Set(ByVal value As String)
            _AuName = value
        End Set
    End Property

    <DisplayName("Обновление")>
    <Description("Управление обновлением данных сети на сервере.")>
    <Browsable(False)>
    <Category("Публикация")>
    <TypeConverter(GetType(DynamicPropertyList))>
    Public Property AutoUpdate As String
        Get
            Return _AutoUpdate
        End Get
        Set(ByVal value As String)
            _AutoUpdate = value
        End Set
    End Property

    <DisplayName("Запрет")>
    <Description("Запрет на изменения сети другими пользователями.")>
    <Browsable(False)>
    <Category("Публикация")>
    <TypeConverter(GetType(DynamicPropertyList))>
    Public Property Server_Lock() As String
        Get
            Return _Server_Lock
        End Get
        Set(ByVal value As String)
            _Server_Lock = value
        End Set
    End Property


    <Browsable(True)>
    <DisplayName("01. Автор")>
    <Description("Автор публикации сети")>
    <Category("Публикация")>
    Public ReadOnly Property disp_AutorName As String
        Get
            Return _AuName
        End Get
    End Property

    <Browsable(True)>
    <DisplayName("02. Дата")>
    <Description("Дата последней публикации сети.")>
    <Category("Публикация")>
    Public ReadOnly Property ShowDiaLastData As String
        Get
            Return _lastPubTime.ToString
        End Get
    End Property

End Class
End Namespace
