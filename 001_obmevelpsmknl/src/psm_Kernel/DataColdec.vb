' Models one stacked assembly placed between up to two Communic pipes, holding its ground
' elevation, top and bottom marks, diameter and an ordered Materials list of Vallevo_Izdelie items
' sorted by an integer Forma code. Most calculations scan Materials, filter by Forma, and sum
' Gabarit.Y heights plus fixed joint allowances. They divide by 1000 wherever a height is combined
' with an elevation. The Trassa is reached only through _LeftTrb or _RightTrb, so CalcZem,
' GetTrassa, HPlit and Wgorlovina fall back to defaults when neither link is set. Materials must
' be assigned before most methods run, because only Get_Otmetka_Vallevo_Verh_prekr creates it when
' missing.
Imports System.ComponentModel
Imports obmevel.psm_knl.psm_Global

Namespace psm_Kernel
<Serializable()>
Public Class DataColdec
    ''' <summary>
    ''' Subtracts value/1000 from the ground elevation Hzem0.H1.H to get cVerh, so Hzem0 must
    ''' already be filled by CalcZem. For a non-custom type the bottom is also derived. Example:
    ''' ground 150.000 and value 300 give cVerh 149.7; with cH 2000 and HPlit 160, cDno = 149.7 -
    ''' 2.16 = 147.54.
    ''' </summary>
    Public Sub Set_GGL(ByVal value As Integer)
        If psm_sys.IsNumeric(value) = False Then
            Exit Sub
        End If
        Dim tr As Trassa = GetTrassa()

        ' IsCustomVallevo reads typeCol_, whose getter turns an empty type into the custom marker,
        ' so a newly built object takes this branch.
        If IsCustomVallevo() Then
            cVerh = Hzem0.H1.H - value / 1000
        Else
            cVerh = Hzem0.H1.H - value / 1000
            cDno = cVerh - (cH + HPlit) / 1000
        End If
    End Sub


    Public Property AngelPlan As Double
    ''' <summary>
    ''' Free-text size read by Get_gabaritDno, in the form "AxBxC" or "A:C".
    ''' </summary>
    Public Property Gabarit_Dno As String

    ''' <summary>
    ''' Parses Gabarit_Dno into a piket. "1000x1000x750" gives piket(1000, 1000) with height 750,
    ''' and "1200:300" gives a round 1200 x 1200 with height 300. Anything unparsable, or Nothing,
    ''' yields the default square of cDia+100 with height 250, e.g. 1100 x 1100 for cDia 1000.
    ''' </summary>
    Public Function Get_gabaritDno() As piket
        Dim dia = cDia + 100
        Dim defaultconus As New piket(dia, dia, New descrH(250, "CIR"), Nothing, Nothing, Nothing, "", False)
        If Gabarit_Dno Is Nothing Then Return defaultconus
        Dim _gabarit As String = Gabarit_Dno.ToUpper.Trim
        '1000x1000x750
        _gabarit = _gabarit.Replace("Х", "X")
        Dim santimetri() As String = _gabarit.Split("X")
        Dim s1 As Integer = 0
        Dim s2 As Integer = 0
        Dim S3 As Integer = 0
        ' Three or more parts are required and any parts after the third are ignored. And does not
        ' short-circuit, so all three TryParse calls run, and the result is used only when every
        ' one succeeds.
        If santimetri.Length > 2 Then
            If Integer.TryParse(santimetri(0).Trim, s1) And Integer.TryParse(santimetri(1).Trim, s2) And Integer.TryParse(santimetri(2).Trim, S3) Then
                Return New piket(s1, s2, New descrH(S3, "не определен"), Nothing, Nothing, Nothing, "", False)
            End If
        Else
            ' The colon form is tried only when the text has fewer than three X-separated parts;
            ' it gives equal width and length from the first number.
            Dim santimetriD() As String = _gabarit.Split(":")
            If santimetriD.Length = 2 Then
                If Integer.TryParse(santimetriD(0).Trim, s1) And Integer.TryParse(santimetriD(1).Trim, S3) Then
                    Return New piket(s1, s1, New descrH(S3, "CIR"), Nothing, Nothing, Nothing, "", False)
                End If
            End If
        End If
        Return defaultconus

    End Function


    ''' <summary>
    ''' Returns the higher of the two ground points when a second one exists; Hzem0 must not be
    ''' Nothing.
    ''' </summary>
    Public Function TopZem() As Double
        If Hzem0.H2 IsNot Nothing Then
            Return Math.Max(Hzem0.H1.H, Hzem0.H2.H)
        Else
            Return Hzem0.H1.H
        End If

    End Function

#Region "Параметры отвечающия за дополнительные данные колодца"
    ''' <summary>
    ''' These setters store the value without calling ANALIZE_DATA_COL, unlike the matching
    ''' properties below, so values can be restored without triggering material analysis.
    ''' </summary>
    Public Sub Set__Obetonirovanie(ByVal val As String)
        _Obetonirovanie = val
    End Sub
    Public Sub Set__Pokrytie(ByVal val As String)
        _Pokrytie = val
    End Sub
    Public Sub Set__Osnovanie(ByVal val As String)
        _Osnovanie = val
    End Sub

    ''' <summary>
    ''' Hands this object to the active Trassa for material analysis and does nothing when no Trassa
    ''' is active.
    ''' </summary>
    Public Sub ANALIZE_DATA_COL()

        If psm_Vars.ActiveTrassa IsNot Nothing Then
            psm_Vars.ActiveTrassa.ANALIZE_VALLEVO_MATERIALS(Me)
        End If
    End Sub

    Private _Obetonirovanie As String
    Private _Osnovanie As String
    Private _Pokrytie As String
    <Browsable(True), DisplayName("Обетонирование"), Description("Дополнительное укрепление колодца"), System.ComponentModel.TypeConverter(GetType(psm_knl.sys_prFilter.DynamicPropertyList))>
    Public Property Obetonirovanie As String
        Get
            Return _Obetonirovanie
        End Get
        Set(ByVal value As String)
            _Obetonirovanie = value
            ' The field is stored before the analysis runs, so the Trassa sees the new value; the
            ' two setters below follow the same order.
            ANALIZE_DATA_COL()
        End Set
    End Property
    <Browsable(True), DisplayName("Тип покрытия"), Description("Место установки люка"), System.ComponentModel.TypeConverter(GetType(psm_knl.sys_prFilter.DynamicPropertyList))>
    Public Property Pokrytie As String
        Get
            Return _Pokrytie
        End Get
        Set(ByVal value As String)
            _Pokrytie = value
            ANALIZE_DATA_COL()
        End Set
    End Property
    <Browsable(True), DisplayName("Тип основания"), Description("Тип основания под колодец"), System.ComponentModel.TypeConverter(GetType(psm_knl.sys_prFilter.DynamicPropertyList))>
    Public Property Osnovanie As String
        Get
            Return _Osnovanie
        End Get
        Set(ByVal value As String)
            _Osnovanie = value
            ANALIZE_DATA_COL()
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Counts items for which isGorlRing is true, then returns (count - 1) * 3 as text. Three rings
    ''' give "6", while zero or one ring gives "-".
    ''' </summary>
    Public Function SkobaCount() As String
        Dim countSk As List(Of Vallevo_Izdelie) = Materials.FindAll(Function(x) x.isGorlRing())
        If countSk Is Nothing Then Return "-"
        Dim Koef As Integer = (countSk.Count - 1) * 3
        Return IIf(Koef > 0, Koef.ToString, "-")
    End Function
    ''' <summary>
    ''' Returns the first Forma 5 item in list order, or Nothing.
    ''' </summary>
    Public Function GetElemDno() As Vallevo_Izdelie
        Return Materials.Find(Function(x) x.Forma = 5)
    End Function
    ''' <summary>
    ''' Starts from the top of the right pipe (axis H1.H + sw/1000), or from the left pipe's base
    ''' axis when there is no right pipe. It lifts that value through
    ''' Get_Otmetka_Vallevo_Verh_prekr, then subtracts the height of the first Forma 2/4 item.
    ''' Example: base 100.5, cZazor 0, Forma 0 Y=1000 and Forma 2 Y=150 give 101.67, then 101.52,
    ''' returned as "101,52".
    ''' </summary>
    Public Function OtmNizPer() As String
        Dim topL As Double = 0.0
        Dim socleH As Integer
        If _RightTrb IsNot Nothing Then topL = _RightTrb.AXE.H1.H + _RightTrb.sw / 1000 Else If _LeftTrb IsNot Nothing Then topL = _LeftTrb.AXE.base.H1.H + _LeftTrb.sw / 1000
        Dim NizPokrytie = Get_Otmetka_Vallevo_Verh_prekr(topL, socleH)
        Dim NizPerekr = NizPokrytie
        Dim p_up = UpElementPP()
        If p_up IsNot Nothing Then NizPerekr -= p_up.Gabarit.Y / 1000
        Return Math.Round(NizPerekr, 2).ToString.Replace(".", ",")
    End Function
    ''' <summary>
    ''' Exact Marka match; returns "0" when nothing matches, because FindAll yields an empty list.
    ''' </summary>
    Public Function GetElementCount(ByVal Name As String) As String
        Dim lst As List(Of Vallevo_Izdelie) = Materials.FindAll(Function(x) x.Marka = Name)
        If lst Is Nothing Then Return "-"
        Return lst.Count.ToString
    End Function
    ''' <summary>
    ''' Searches the upper-cased Col_Number, but markerName is not upper-cased, so a marker
    ''' containing lowercase letters cannot match. Col_Number must not be Nothing.
    ''' </summary>
    Public Function IS_PU(Optional ByVal markerName As String = "ПУ") As Boolean
        Return Col_Number.ToUpper.IndexOf(markerName) <> -1
    End Function
    ''' <summary>
    ''' Maps cDia to a fixed integer: every size up to 1000 gives 0, the listed sizes give their own
    ''' values, and any other size (e.g. 1800) gives 16.
    ''' </summary>
    Public Function Col_Color_Plan() As Integer
        If cDia <= 1000 Then Return 0
        If cDia = 1200 Then Return 8
        If cDia = 1500 Then Return 5
        If cDia = 2000 Then Return 1
        If cDia = 2500 Then Return 106
        Return 16 'Default
    End Function

    ''' <summary>
    ''' Maps a listed inner diameter to its paired larger value (1000 gives 1160); an unlisted
    ''' diameter is returned unchanged.
    ''' </summary>
    Public Function SelectOutDia() As Integer
        If _cDia = 700 Then Return 840
        If _cDia = 800 Then Return 960
        If _cDia = 1000 Then Return 1160
        If _cDia = 1200 Then Return 1360
        If _cDia = 1500 Then Return 1680
        If _cDia = 2000 Then Return 2200
        If _cDia = 2500 Then Return 2700
        Return _cDia
    End Function

    ''' <summary>
    ''' Sums Gabarit.Y of every item, with Forma 5 and 7 contributing no height. Forma 5 counts Y+10
    ''' instead when a ДУ2-400 item is present. Items of Forma 0, 1, 2, 4, 6, 8, 9 and 11 add 10
    ''' more each. Example: Forma 1 Y=100, Forma 0 Y=1000, Forma 2 Y=150 and Forma 5 Y=120 give
    ''' 1280, or 1410 with ДУ2-400.
    ''' </summary>
    Public Function GetHFull() As Integer
        Dim s As String = ""
        Dim result As Integer = 0
        For Each item In Materials

            Dim H = item.Gabarit.Y 'Высота элемента не делая заделку
            If item.Forma = 5 Then H = 0
            If item.Forma = 5 And is_RESH_DK() Then H = item.Gabarit.Y + 10

            If item.Forma = 7 Then H = 0
            result += ((H) * 1)

            'Отверстия под трубы
            Select Case item.Forma
                Case 0
                    result += 10
                Case 1
                    result += 10
                Case 8
                    result += 10
                Case 9
                    result += 10
                Case 6
                    result += 10
                Case 2
                    result += 10
                Case 4
                    result += 10
                Case 11
                    result += 10
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' Adds the height plus one StdShov for each Forma 2, 3, 4 and 9 item, then removes one StdShov
    ''' so joints are counted only between items. Forma 5 adds Y+StdShov only when is_RESH_DK is
    ''' true. Example: StdShov 10 with Y=150 and Y=100 gives 260, and an empty selection gives
    ''' -StdShov.
    ''' </summary>
    Public Function GetHGorlovina_With_PP(ByVal StdShov As Integer) As Integer
        Dim result As Integer = 0
        For Each m In Materials
            Dim item As Integer = m.Forma
            Dim H = m.Gabarit.Y 'Высота элемента не делая заделку
            If item = 5 Then H = 0
            If item = 5 And is_RESH_DK() Then H = m.Gabarit.Y + (StdShov)
            If item = 2 Or item = 3 Or item = 4 Or item = 9 Or item = 5 Then
                result += ((H) * 1)
                If item <> 5 Then result += StdShov
            End If
        Next
        Return result - StdShov
    End Function
    ''' <summary>
    ''' Only Forma 9 items count, each with its joint, and no trailing joint is removed. Heights 100
    ''' and 70 with StdShov 10 give 190.
    ''' </summary>
    Public Function GetHGorlovina_Ring(ByVal StdShov As Integer) As Integer
        Dim result As Integer = 0
        For Each m In Materials
            Dim item As Integer = m.Forma
            If item = 9 Then
                result += (m.Gabarit.Y + StdShov)
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Checks the trimmed Marka of the first Forma 3 item; it is false when there is none.
    ''' </summary>
    Public Function IsUOP_6() As Boolean
        Dim pp = ppElement()
        If pp IsNot Nothing Then Return pp.Marka.Trim = "УОП-6"
        Return False
    End Function
    ''' <summary>
    ''' Exact, case-sensitive Marka comparison over the whole list; GetHFull and
    ''' GetHGorlovina_With_PP call it once for each item.
    ''' </summary>
    Public Function is_RESH_DK() As Boolean
        For Each mat In Materials

            If mat.Marka = "ДУ2-400" Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub Set_DateLastEdit(ByVal Val As Date)
        _LastEdit = Val
    End Sub
    Private _LastEdit As Date = Nothing
    ''' <summary>
    ''' An unset field holds Date.MinValue, which is still formatted; the long date pattern comes
    ''' from the current culture.
    ''' </summary>
    <Browsable(True), DisplayName("Дата изм.")> Public ReadOnly Property LastEdit As String
        Get
            Return FormatDateTime(_LastEdit, DateFormat.LongDate)
        End Get
    End Property


    ''' <summary>
    ''' Backing field, so AutoPodborka_K7 starts as True while the auto-property AutoPodborka_K8
    ''' starts as False.
    ''' </summary>
    Private a7 As Boolean = True
    Public Property AutoPodborka_K7 As Boolean
        Get
            Return a7
        End Get
        Set(ByVal value As Boolean)
            a7 = value
        End Set
    End Property
    Public Property AutoPodborka_K8 As Boolean
    ''' <summary>
    ''' Starts at lot - cZazor/1000 and adds Y/1000 for Forma 0, 2, 4, 6 and 8. Forma 0/2/4 add a
    ''' 0.01 joint, Forma 6/8 subtract 0.2, and Forma 11 adds (H2Lot+20)/1000. NizPlita is res minus
    ''' (10 + Y of the last Forma 2/4 seen)/1000. Example: lot 100.0, cZazor 50, Forma 6 Y=1000 and
    ''' Forma 4 Y=150 give 100.91, with NizPlita 100.75.
    ''' </summary>
    Public Function Get_Otmetka_Vallevo_Verh_prekr(ByVal lot As Double, ByRef NizPlita As Double) As Double
        Dim res As Double = lot - cZazor / 1000
        Dim t As Integer = 0
        ' This is the only place here that creates Materials; it becomes an empty list when
        ' missing, so later calls see a non-null list.
        If Materials Is Nothing Then Materials = New List(Of Vallevo_Izdelie)
        For Each m As Vallevo_Izdelie In Materials

            Dim f As Integer = m.Forma
            If f = 2 Or f = 4 Or f = 0 Then res += 0.01

            If f = 0 Or f = 2 Or f = 4 Or f = 8 Or f = 6 Then
                If f = 2 Or f = 4 Then
                    t = m.Gabarit.Y
                End If
                res += m.Gabarit.Y / 1000
                If f = 6 Then
                    res -= 0.2
                End If
                If f = 8 Then
                    res -= 0.2
                End If
            End If
            If f = 11 Then
                res += (m.H2Lot + 20) / 1000
            End If


        Next
        NizPlita = res - (10 + t) / 1000
        Return res
    End Function

    ''' <summary>
    ''' Walks the list backwards so that RemoveAt does not shift the indices of items still to be
    ''' checked.
    ''' </summary>
    Public Sub RemoveCategory(ByVal forma As Integer)
        For i = Materials.Count - 1 To 0 Step -1
            If Materials(i).Forma = forma Then
                Materials.RemoveAt(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps each item's Forma to a group index 0 to 6 in grp, so grp needs at least seven entries.
    ''' A Forma not listed keeps the previous item's group, and 0 for the first item. The index is
    ''' read from hs before the item's own mark is appended, so it is -1 for a mark not yet in the
    ''' group.
    ''' </summary>
    Public Sub Add_fields(ByRef grp() As DT_GRP_COL_TAB)
        Dim fm As Integer = 0
        Try

            For Each item In Materials
                Dim frm = item.Forma
                If frm = 1 Or frm = 11 Or frm = 12 Then fm = 0 ' D10 дно с заделкой или без заделки, может быть с проходным лотком
                If frm = 0 Or frm = 6 Or frm = 8 Then fm = 1 ' элемент ствола, прямой, тоньшефнный (внизу)
                If frm = 2 Or frm = 4 Then fm = 2 ' переходное кольцо на пконусные плита
                If frm = 9 Then fm = 3 ' горловинная плита
                If frm = 7 Then fm = 4 ' доборчик у элемента горловины
                If frm = 3 Then fm = 5 ' элемент горловины (дополнительный конус)
                If frm = 5 Then fm = 6 ' люк или крышка
                Dim index As Integer = grp(fm).hs.ToList.IndexOf(item.Marka)
                ' Latin K and C become Cyrillic К and С, so marks typed in either alphabet compare
                ' equal. Replace acts on every occurrence, not only the prefix.
                item.Marka = item.Marka.Replace("K", "К")
                item.Marka = item.Marka.Replace("C", "С")
                If frm = 0 Then
                    If Mid(item.Marka, 1, 2) = "К-" Then
                        item.Marka = Replace(item.Marka, "К-", "КС-")
                    End If
                End If

                grp(fm).hs.Add(item.Marka)
                item.ColumnIndex = index

            Next
        Catch ex As Exception
            ' Any failure, such as grp being too short, shows a message box; items already
            ' processed keep their modified Marka and ColumnIndex.
            psm_function_system.psm_Msg_Box(ex.Message, MsgBoxStyle.OkOnly, "ПС Профиль")
        End Try


    End Sub
    Private _Materials As List(Of Vallevo_Izdelie)
    ''' <summary>
    ''' The getter hands out the same list instance, so callers that add or remove items change this
    ''' object's contents.
    ''' </summary>
    <Browsable(False)> Public Property Materials As List(Of Vallevo_Izdelie)
        Get
            Return _Materials
        End Get
        Set(ByVal value As List(Of Vallevo_Izdelie))
            _Materials = value

        End Set
    End Property

    ''' <summary>
    ''' With both a Forma 3 top item and a Forma 2/4 item, it adds a fixed amount chosen by Marka,
    ''' cDia and IsRect. For example, cDia 1500 with a rectangular item adds 1.34. It then adds
    ''' SRastvor of the top Forma 0 item and of each item except Forma 1, isPP items, and Forma 5
    ''' under УОП-6.
    ''' </summary>
    Public Function SRastvor() As Double
        Dim result As Double = 0
        Dim s As String = ""
        Dim ce = UpElement(3)
        Dim pp = UpElementPP
        Dim isUop6 = IsUOP_6()
        Dim Ddno As Double = Me.cDia
        If ce IsNot Nothing And pp IsNot Nothing Then
            If pp.Marka = "KO-6" Then
                result += 0.16
            Else
                ' A cDia other than 1000, 1500 or 2000 adds nothing here.
                If Ddno = 1000 Then
                    result += 0.67
                Else
                    If pp.IsRect Then
                        If Ddno = 1500 Then result += 1.34
                        If Ddno = 2000 Then result += 1.44
                    Else
                        If Ddno = 1500 Then result += 1.08
                        If Ddno = 2000 Then result += 1.15
                    End If
                End If
            End If
            s += "между " & pp.Marka & " и " & ce.Marka & " " & result & vbCrLf

            Dim cd = UpElement(0)
            If cd IsNot Nothing Then
                result += cd.SRastvor()
                s += cd.Marka & "  " & cd.SRastvor & vbCrLf
            End If
        Else
            Dim cd = UpElement(0)
            If cd IsNot Nothing Then
                result += cd.SRastvor()
                s += cd.Marka & "  " & cd.SRastvor & vbCrLf
            End If
        End If
        For Each item In Materials


            If item.Forma = 1 Or item.isPP = True Then Continue For
            If item.Forma = 5 And isUop6 Then Continue For
            s += item.Marka & "  " & item.SRastvor & vbCrLf
            result += item.SRastvor
        Next
        s = Col_Number & vbCrLf & s & vbCrLf & result
        Return result

    End Function

    ''' <summary>
    ''' Takes Diametr from the top Forma 0 item and subtracts the opening of the bottom Forma 5
    ''' item: 0.32 for ДУ2-400, otherwise π(X/2000)². When a Forma 3 item exists without a Forma 9
    ''' item, it adds a round (УОП-6, KO-6) or square top surface plus side surface. Fixed
    ''' corrections then apply for diameters 1500 and 2000. Example: УОП-6 X=840 Y=200 with Diametr
    ''' 1500 gives about 1.082 + 1.30 = 2.38.
    ''' </summary>
    Public Function GetAreaPP() As Double
        Dim res As Double = 0
        Dim p2 = DwElement(9)
        Dim p_up = UpElement(0)
        Dim Diametr = 0
        If p_up IsNot Nothing Then
            Diametr = p_up.Gabarit.X
        End If
        Dim Areauhods_Dno = 0.0
        Dim dno = DwElement(5)

        If dno IsNot Nothing Then
            If dno.Marka = "ДУ2-400" Then
                Areauhods_Dno = 0.032 * 10
            Else
                Areauhods_Dno = (Math.PI * ((dno.Gabarit.X / 2000 * dno.Gabarit.X / 2000)))
            End If

        End If
        Dim pu_ = DwElement(3)
        If pu_ IsNot Nothing Then
            Dim IsKO_6 As Boolean = pu_.Marka = "KO-6"
            If p2 Is Nothing Then ' нет пирамидкального конуса
                Dim isKG As Boolean = pu_.Marka = "УОП-6" Or pu_.Marka = "KO-6"

                Dim res_ As Double = 0.0
                If isKG Then

                    Dim R = pu_.Gabarit.X / 1000 / 2
                    Dim s = 2 * Math.PI * R * pu_.Gabarit.Y / 1000
                    Dim s_ = Math.PI * R * R
                    res_ = s_ + s
                Else
                    Dim R = If(p_up IsNot Nothing, p_up.Gabarit.X / 1000, 0.0)
                    Dim s = 4 * R * pu_.Gabarit.Y / 1000
                    Dim s_ = R * R
                    res_ = s_ + s
                End If


                ' For KO-6 the result replaces res_ entirely: 2πR² of that item plus the circle of
                ' Diametr.
                If IsKO_6 Then

                    Dim R = pu_.Gabarit.X / 2000
                    Dim s = 2 * Math.PI * R * R
                    Dim s_ = Math.PI * (Diametr / 2000) * (Diametr / 2000)
                    res = s_ + s
                Else
                    ' A Diametr other than 1000, 1500 or 2000 leaves res at 0, so only the
                    ' negative opening term is returned.
                    If Diametr = 1000 Then res = res_
                    If Diametr = 1500 Then
                        If isKG Then
                            res = res_ + 2.21 - 1.46 + 0.55
                        Else
                            res = res_ + 2.21 - 1.63 + 0.9
                        End If

                    End If
                    If Diametr = 2000 Then
                        If isKG Then
                            res = res_ + 3.8 - 1.53 + 0.5
                        Else
                            res = res_ + 3.8 - 1.41 + 0.8
                        End If

                    End If
                End If

            Else
                Dim R = 0.35
                Dim s = Math.PI * R * R

            End If
        End If

        Return res - Areauhods_Dno
    End Function
    ''' <summary>
    ''' Stores _gorl from the constructor; a value of 0 or less is replaced on first read of
    ''' Wgorlovina.
    ''' </summary>
    Private _pContur As piket
    Private _wgorlovina As Integer
    ''' <summary>
    ''' Returns the first Forma 2 or 4 item in list order; unlike UpElement, AddOrder is ignored.
    ''' </summary>
    Public Function UpElementPP() As Vallevo_Izdelie


        Dim lst As List(Of Vallevo_Izdelie) = Materials.FindAll(Function(x) x.Forma = 2 Or x.Forma = 4)
        If lst Is Nothing Then Return Nothing
        If lst.Count > 0 Then
            Return lst(0)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the single match directly. Otherwise it returns the match with the highest AddOrder,
    ''' and on ties the first such item. With no match, maxOrder stays 0 and Find returns Nothing.
    ''' </summary>
    Public Function UpElement(ByVal Index As Integer) As Vallevo_Izdelie
        Dim lst As List(Of Vallevo_Izdelie) = Materials.FindAll(Function(x) x.Forma = Index)
        If lst Is Nothing Then Return Nothing
        If lst.Count = 1 Then Return lst(0)
        Dim maxOrder As Integer = 0
        For Each item In lst
            maxOrder = Math.Max(item.AddOrder, maxOrder)
        Next
        Return lst.Find(Function(x) x.AddOrder = maxOrder)
    End Function
    ''' <summary>
    ''' Same AddOrder selection as UpElement, applied to items flagged isBodyElem.
    ''' </summary>
    Public Function TopBodyElement() As Vallevo_Izdelie
        Dim lst As List(Of Vallevo_Izdelie) = Materials.FindAll(Function(x) x.isBodyElem)
        If lst Is Nothing Then Return Nothing
        If lst.Count = 1 Then Return lst(0)
        Dim maxOrder As Integer = 0
        For Each item In lst
            maxOrder = Math.Max(item.AddOrder, maxOrder)
        Next
        Return lst.Find(Function(x) x.AddOrder = maxOrder)

    End Function

    ''' <summary>
    ''' Matches only the item of that Forma whose AddOrder is 0; GetAreaPP and VBitum rely on this.
    ''' </summary>
    Public Function DwElement(ByVal formaInd As Integer) As Vallevo_Izdelie
        Return Materials.Find(Function(x) x.Forma = formaInd And x.AddOrder = 0)
    End Function

    Public Function ppElement() As Vallevo_Izdelie
        Return Materials.Find(Function(x) x.Forma = 3)
    End Function

    ''' <summary>
    ''' With asDno, it passes the area of the Forma 0 item with AddOrder 0 into the Forma 1 item's
    ''' Area, returning 0 when there is no Forma 1 item. Otherwise it adds the side of a cylinder
    ''' over GetWorkH to GetAreaPP. Example: a Forma 2/4 item with X=1500, Y=150 and work height
    ''' 2160 gives 2.31 × 2π × 0.75 ≈ 10.89.
    ''' </summary>
    Public Function VBitum(ByVal asDno As Boolean) As Double

        If asDno Then
            Dim cd As Vallevo_Izdelie = Materials.Find(Function(x) x.Forma = 0 And x.AddOrder = 0)
            Dim res As Double = 0
            If cd IsNot Nothing Then
                res = cd.Area(0, 2, , True)
            End If
            Dim d As Vallevo_Izdelie = Materials.Find(Function(x) x.Forma = 1)
            If d IsNot Nothing Then
                Return d.Area(res, 0)
            Else
                Return 0
            End If

        Else
            Dim areaPP = GetAreaPP()
            Dim res_ As Double = 0
            Dim _pp = UpElementPP()
            Dim h = 0.0

            If _pp IsNot Nothing Then
                Dim R = _pp.Gabarit.X / 2000
                res_ = (GetWorkH() + _pp.Gabarit.Y) / 1000 * 2 * Math.PI * R
            Else
                Dim _p = UpElement(0)
                If _p IsNot Nothing Then
                    Dim R = _p.Gabarit.X / 2000
                    res_ = (GetWorkH()) / 1000 * 2 * Math.PI * R
                End If
            End If
            Return res_ + areaPP
        End If
    End Function
    ''' <summary>
    ''' Builds a new list without Forma 9 items; the items themselves are the same objects as in
    ''' Materials.
    ''' </summary>
    Public Function GetMainMaterials() As List(Of Vallevo_Izdelie)
        Dim lst As New List(Of Vallevo_Izdelie)
        For Each item In Materials
            If item.Forma = 9 Then Continue For
            lst.Add(item)
        Next
        Return lst
    End Function
    ''' <summary>
    ''' Finds the last body element by scanning from the end. If there is none, the whole list is
    ''' scanned. Each Forma 2/4 item at or below that position adds Y+10, Forma 0 adds Y+10, and
    ''' Forma 6/8 add Y. Example: Forma 0 Y=1000, Forma 6 Y=1000 and Forma 2 Y=150 give 2170; an
    ''' empty list gives 0.
    ''' </summary>
    Public Function GetWorkH() As Integer
        Dim result As Integer = 0
        Dim ShirinaMontajashnogoProema As Integer = 0
        Dim list__ As New List(Of Vallevo_Izdelie)
        Dim lastGorlovina As Integer = Materials.Count - 1
        For i = Materials.Count - 1 To 0 Step -1
            If Materials(i).isBodyElem Then
                lastGorlovina = i
                Exit For
            End If
        Next
        If lastGorlovina >= 0 Then
            For i = lastGorlovina To 0 Step -1

                Dim He = Materials(i)
                Select Case He.Forma
                    Case 2, 4
                        list__.Add(He)
                End Select
            Next
        End If
        For i = 0 To list__.Count - 1
            Dim he = list__(i)
            ShirinaMontajashnogoProema += he.Gabarit.Y + 10

        Next
        For Each m As Vallevo_Izdelie In Materials
            Dim item As Integer = m.Forma
            Select Case item
                Case 0
                    result += 10 + m.Gabarit.Y
                Case 8
                    result += m.Gabarit.Y
                Case 6
                    result += m.Gabarit.Y
            End Select
        Next
        result += ShirinaMontajashnogoProema
        Return result
    End Function

    ''' <summary>
    ''' Returns 0 when all five groups are present, or when Materials is Nothing, in which case
    ''' elems is left untouched. Otherwise it returns 1 and writes a message listing each missing
    ''' group. Forma 1 alone sets only the d flag, while Forma 0, 6 and 8 set both cd and d.
    ''' </summary>
    Public Function isMaterial(ByRef elems As String) As Integer
        If Materials Is Nothing Then Return 0
        Dim cd As Boolean = False
        Dim d As Boolean = False
        Dim sbor As Boolean = False
        Dim btn As Boolean = False
        Dim luk As Boolean = False
        For Each item As Vallevo_Izdelie In Materials
            Select Case item.Forma
                Case 0, 8
                    cd = True
                    d = True
                Case 6
                    d = True
                    cd = True
                Case 1
                    d = True
                Case 2, 4
                    sbor = True
                Case 5
                    luk = True
                Case 3
                    btn = True

            End Select
        Next

        If cd And d And sbor And luk And btn Then
            Return 0
        End If
        elems = "Не могу добавить это решение" & vbCrLf & "Необходимо выбрать: " & vbCrLf
        If cd = False Then elems += "  - элемент камеры колодца;" & vbCrLf
        If d = False Then elems += "  - дно;" & vbCrLf
        If sbor = False Then elems += "  - плита перекрытия;" & vbCrLf
        If btn = False Then elems += "  - опорная плита;" & vbCrLf
        If luk = False Then elems += "  - люк."

        Return 1
    End Function

#Region "Автоподбор и автосжимание"


    ''' <summary>
    ''' -1 marks a value that has not been set.
    ''' </summary>
    Private _hgorlovina As Integer = -1

    Public Property Hgorlovina As Integer
        Get
            Return _hgorlovina
        End Get

        Set(ByVal value As Integer)
            _hgorlovina = value

        End Set
    End Property
    ''' <summary>
    ''' Math.Round uses banker's rounding, so 1230 becomes 1250, while 125 becomes 100 (2.5 rounds
    ''' to 2). Integer division by each standard height gives, for 1250, 12, 8, 4, 3, 2, 2, 1, 1.
    ''' The smallest positive quotient, here 1, goes into tr; with the default -1 every quotient is
    ''' 0 and tr stays 1000.
    ''' </summary>
    Public Sub AuotoComplectData()
        Dim DataH = Hgorlovina
        DataH = Math.Round(DataH / 50) * 50

        Dim vallevoHList As Integer() = New Integer() {100, 150, 300, 350, 500, 600, 900, 1000}

        Dim _895AndH As New List(Of Integer)
        For Each _Schetchik In vallevoHList
            _895AndH.Add(Math.Truncate(DataH \ _Schetchik))
        Next
        Dim tr As Integer = 1000
        For Each it In _895AndH
            If it > 0 Then
                tr = Math.Min(it, tr)
            End If
        Next
    End Sub
#End Region


    ''' <summary>
    ''' When the Trassa is a block-channel one, the getter overwrites the field with 0, so the 0
    ''' remains even after the links change. The default is 160.
    ''' </summary>
    Public Property HPlit As Integer
        Get
            Dim tr As Trassa = GetTrassa()
            If tr IsNot Nothing Then
                If tr.isBlockKabKanaliz Then _Hplit = 0
            End If
            Return _Hplit
        End Get
        Set(ByVal value As Integer)
            _Hplit = value
        End Set
    End Property

#Region "old"
    ''' <summary>
    ''' CalcZem fills Hzem0 from the relief line; Set_GGL and TopZem read it without a null check.
    ''' </summary>
    Public Hzem0 As piket
    Public Hzem1 As piket
    Public Hzem2 As piket
    Public pDno As piket
    Public pleft As piket
    Public pRight As piket

    Private _fixedDno As String

    ''' <summary>
    ''' VB string equality treats Nothing as "", so both an unset and an empty value become "Нет"
    ''' and are stored back.
    ''' </summary>
    Public Property FixedDno As String
        Get
            If _fixedDno = "" Then _fixedDno = "Нет"
            Return _fixedDno
        End Get
        Set(ByVal value As String)
            _fixedDno = value
        End Set
    End Property

    Public Function IsCustomVallevo() As Boolean
        Return typeCol_ = "Инд."
    End Function
    Public Sub Set_DefaultVallevoType(ByVal typeComm As String)

    End Sub


    ''' <summary>
    ''' XmlIgnore leaves these links out of XML output, so after XML deserialization GetTrassa
    ''' returns Nothing until they are assigned again.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> Public _LeftTrb As Communic
    <System.Xml.Serialization.XmlIgnore()> Public _RightTrb As Communic
    ''' <summary>
    ''' The left pipe's Trassa takes precedence; the right one is used only when the left pipe or
    ''' its Trassa is missing.
    ''' </summary>
    Public Function GetTrassa() As Trassa
        If _LeftTrb IsNot Nothing Then
            If _LeftTrb.MyTrassa IsNot Nothing Then
                Return _LeftTrb.MyTrassa
            End If
        End If
        If _RightTrb IsNot Nothing Then
            If _RightTrb.MyTrassa IsNot Nothing Then
                Return _RightTrb.MyTrassa
            End If
        End If
        Return Nothing
    End Function
    Public RZems As New List(Of piket)


    ''' <summary>
    ''' Unlike GetTrassa, the right pipe takes precedence. The right pipe uses AXE.x while the left
    ''' pipe uses AXE.base.x, and 0.0 is returned with no pipes.
    ''' </summary>
    Public Function ProfXpos() As Double
        If _RightTrb IsNot Nothing Then
            Return _RightTrb.AXE.x
        ElseIf _LeftTrb IsNot Nothing Then
            Return _LeftTrb.AXE.base.x
        End If
        Return 0.0
    End Function

    ''' <summary>
    ''' Multiplies the position by the Trassa's ms.x scale and samples the first relief line. If no
    ''' point is returned it retries 0.01 to the left. Any exception, such as an empty RelefLines,
    ''' is swallowed and leaves Hzem0 as it was.
    ''' </summary>
    Public Sub CalcZem()
        Dim tr As Trassa = GetTrassa()
        If tr Is Nothing Then Exit Sub
        Dim _x = tr.ms.x
        Dim xpos As Double = ProfXpos()

        If tr.RelefLines IsNot Nothing Then
            Try
                If tr.RelefLines(0) IsNot Nothing Then
                    Hzem0 = tr.RelefLines(0).pGetCurrentH(xpos * _x, False)
                End If
                If Hzem0 Is Nothing Then Hzem0 = tr.RelefLines(0).pGetCurrentH(xpos * _x - 0.01, False)
            Catch ex As Exception

            End Try
        End If

    End Sub
    ''' <summary>
    ''' With no pipes linked, CalcZem returns at once; a public parameterless constructor is also
    ''' what XmlSerializer needs.
    ''' </summary>
    Public Sub New()
        CalcZem()
    End Sub

    ''' <summary>
    ''' Writes backing fields directly rather than through setters, so SET_TYPE_COL does not run.
    ''' CalcZem is called last because it needs the pipe links. Each Set_DefaultVallevoType call is
    ''' wrapped, so a pipe without MyTrassa does not abort construction.
    ''' </summary>
    Public Sub New(_gorl As Integer, st As String, col As Integer, Dia As Integer, leftTrb As Communic, rightTrb As Communic, _Number As String, Optional info As String = "")

        _color = col
        Status = st

        _cDia = Dia
        _LeftTrb = leftTrb
        _RightTrb = rightTrb
        _wgorlovina = _gorl
        If leftTrb IsNot Nothing Then
            Try
                Set_DefaultVallevoType(leftTrb.MyTrassa.TypeComm)
            Catch ex As Exception

            End Try
        End If
        If rightTrb IsNot Nothing Then
            Try
                Set_DefaultVallevoType(rightTrb.MyTrassa.TypeComm)
            Catch ex As Exception

            End Try
        End If
        _C_Number = _Number
        CalcZem()
    End Sub
    ''' <summary>
    ''' The left pipe wins; a missing MyTrassa raises an exception that is caught and turned into
    ''' "".
    ''' </summary>
    Public Function GetTypeComm() As String
        Try
            If _LeftTrb IsNot Nothing Then Return _LeftTrb.MyTrassa.TypeComm
            If _RightTrb IsNot Nothing Then Return _RightTrb.MyTrassa.TypeComm
        Catch
            Return ""
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Returns the lower axis elevation of the two pipes, or the one present. With no pipes it
    ''' returns the BAD_VAL setting, or 0.0 if reading it fails.
    ''' </summary>
    Public Function Ymin() As Double

        If _RightTrb IsNot Nothing And _LeftTrb IsNot Nothing Then
            Return Math.Min(_LeftTrb.AXE.base.H1.H, _RightTrb.AXE.H1.H)
        Else
            If _RightTrb IsNot Nothing Then Return _RightTrb.AXE.H1.H
            If _LeftTrb IsNot Nothing Then Return _LeftTrb.AXE.base.H1.H

            Try
                Return psm_Global.psm_Vars.psmSettings.BAD_VAL
            Catch ex As Exception
                Return 0.0
            End Try

        End If

    End Function

    ''' <summary>
    ''' Returns the top of the higher pipe (axis plus Dia_project/1000); with one pipe it returns
    ''' that pipe's top, and with none 0.0.
    ''' </summary>
    Public Function Ymax() As Double
        Dim result As Double = 0.0
        If _RightTrb IsNot Nothing And _LeftTrb IsNot Nothing Then

            Dim _Dv_trb_left As Double = _LeftTrb.Dia_project / 1000
            Dim _Dv_trb_right As Double = _RightTrb.Dia_project / 1000

            result = Math.Max(_LeftTrb.AXE.base.H1.H + _Dv_trb_left, _RightTrb.AXE.H1.H + _Dv_trb_right)

        Else
            If _RightTrb IsNot Nothing Then result = _RightTrb.AXE.H1.H + _RightTrb.Dia_project / 1000
            If _LeftTrb IsNot Nothing Then result = _LeftTrb.AXE.base.H1.H + _LeftTrb.Dia_project / 1000
        End If
        ' The connection height is compared only when it differs from the HErrVAl sentinel.
        Dim YCon = GetYConnect()
        If YCon <> psm_function_system.HErrVAl() Then
            result = Math.Max(result, YCon)
        End If

        Return result
    End Function
    Private Function GetYConnect() As Double
        Return psm_function_system.HErrVAl

    End Function

    Private _Hplit As Integer = 160
    Public Property cVerh As Double
    Public Property cDno As Double

    Private _cH, _cZaz As Integer
    Property cH As Integer
        Get
            Return _cH
        End Get
        Set(value As Integer)
            _cH = value
        End Set
    End Property


    ''' <summary>
    ''' Subtracted, divided by 1000, from the starting level in Get_Otmetka_Vallevo_Verh_prekr.
    ''' </summary>
    Property cZazor As Integer
        Get
            Return _cZaz
        End Get
        Set(value As Integer)
            _cZaz = value
        End Set
    End Property

    Private _ID_Plita As String
    <Browsable(False)> Public Property ID_Plita As String
        Get
            Return _ID_Plita
        End Get
        Set(ByVal value As String)
            _ID_Plita = value
        End Set
    End Property
    Private _cDia As Integer
    Public Property cDia As Integer
        Get
            Return _cDia
        End Get
        Set(value As Integer)
            _cDia = value
        End Set
    End Property
    Private _typeCol As String = ""


    ''' <summary>
    ''' An empty type is stored back as "Инд." on read, so IsCustomVallevo is true until another
    ''' type is set. The setter stores the value and then reloads the standard data through
    ''' SET_TYPE_COL.
    ''' </summary>
    Public Property typeCol_ As String
        Get
            If _typeCol = "" Then _typeCol = "Инд."
            If _typeCol = "Инд." Then
                Try
                    Set_DefaultVallevoType(_RightTrb.MyTrassa.TypeComm)
                Catch ex As Exception

                End Try
                Try
                    Set_DefaultVallevoType(_LeftTrb.MyTrassa.TypeComm)
                Catch ex As Exception

                End Try

            End If

            Return _typeCol
        End Get
        Set(ByVal value As String)
            _typeCol = value

            SET_TYPE_COL()
        End Set
    End Property

    ''' <summary>
    ''' Looks up standard data by _typeCol and the active Trassa's TypeComm and copies its height
    ''' into cH. For non-custom types it also resets Wgorlovina to -1, so its getter recomputes the
    ''' default, and takes cDia from the data's x. Any failure, including no active Trassa, is
    ''' swallowed and changes nothing.
    ''' </summary>
    Private Sub SET_TYPE_COL()
        Try

            Dim STD_COL As psm_knl.Sec_Clsses.psm_Vallevo = psm_User.functions.select_psm_vallevoBytypeCol(_typeCol, psm_Vars.ActiveTrassa.TypeComm)
            If STD_COL IsNot Nothing Then
                Me.cH = STD_COL.GabaritCol.H1.H
                If IsCustomVallevo() = False Then
                    Wgorlovina = -1
                    Me.cDia = STD_COL.GabaritCol.x
                End If
            End If
        Catch
        End Try

    End Sub

    Private _color As Integer

    Public Property Color As Integer
        Get
            Return _color
        End Get
        Set(value As Integer)
            _color = value
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 or less becomes 840, or 630 on a block-channel Trassa, and is stored back, so
    ''' later Trassa changes do not recompute it.
    ''' </summary>
    Public Property Wgorlovina As Integer
        Get
            If _wgorlovina <= 0 Then
                _wgorlovina = 840
                Dim tr As Trassa = GetTrassa()
                If tr IsNot Nothing Then
                    If tr.isBlockKabKanaliz Then _wgorlovina = 630
                End If
            End If
            Return _wgorlovina
        End Get
        Set(ByVal value As Integer)
            _wgorlovina = value

        End Set
    End Property

    Public Property pContur As piket
        Get
            Return _pContur
        End Get
        Set(value As piket)
            _pContur = value
        End Set
    End Property

    Private _Status As String
    ''' <summary>
    ''' An empty or unset status reads as "Проектируемый" and is stored back.
    ''' </summary>
    Public Property Status As String
        Get
            If _Status = "" Then _Status = "Проектируемый"
            Return _Status
        End Get
        Set(value As String)
            _Status = value
        End Set
    End Property

    Private _C_Number As String

    ''' <summary>
    ''' IS_PU searches this value, and the constructor fills it from _Number.
    ''' </summary>
    Public Property Col_Number As String
        Get
            Return _C_Number
        End Get
        Set(value As String)
            _C_Number = value
        End Set
    End Property

#End Region

End Class
End Namespace
