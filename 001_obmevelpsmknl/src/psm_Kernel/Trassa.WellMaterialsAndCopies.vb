Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Windows.Forms
Imports System.IO
Imports System.Xml.Serialization


Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase


    Public Sub GET_POINTS_GNB(piks As arrPikets)
        ControlSPnt = piks
        Clear_Data_Segments()
        GNB_SET_TRUBS_FROM_CONTROLPNTS()
        GNB_CCount = ControlSPnt.Count
        SaveLocal_MainData()
        SaveLocal_Data_Segments(True, True, False)
    End Sub

    ''' <summary>
    ''' Builds the GNB profile as a chain of control points. When autocalc is False, index is -1 and
    ''' sections already exist, the points are only rebuilt from the sections. Otherwise the profile
    ''' is rebuilt from gnbPik and TrassaPiket. It descends while the slope shrinks by stepU each
    ''' step, turns when the slope reaches zero, and climbs back. A straight middle part fills
    ''' whatever length is left.
    ''' </summary>
    Public Sub GNB_CALC(index As Integer, autocalc As Boolean)
        If Not IsGNB Then Return
        If psm_acad_Global.Fmain_ IsNot Nothing Then
            psm_acad_Global.Fmain_.L_Spec.Visible = True
            psm_acad_Global.Fmain_.L_Spec.Text = "Подождите, расчет участков линии ГНБ"
        End If
        ' This early return skips all recalculation, so existing sections win over the start and
        ' end settings.
        If Not autocalc Then
            If Trubs.Count > 0 And index = -1 Then
                GNB_SET_CONTROLPNTS_FROM_TRUBS(False)
                If psm_acad_Global.Fmain_ IsNot Nothing Then psm_acad_Global.Fmain_.L_Spec.Visible = False
                Return
            End If
        End If
        Dim pnts As New arrPikets
        Dim startX As Double = gnbPik.x
        Dim endOffset As Double = gnbPik.y
        Dim uklon As Double = GNBStartUklon
        ' Heights come from TrassaPiket: x holds the start height and y the end height, while
        ' gnbPik.x and gnbPik.y are offsets along the route.
        Dim startPik As New piket(startX, TrassaPiket.x, Nothing, Nothing, Nothing, Nothing, "", False)
        Dim endPik As New piket(Get_Len_Full() - endOffset, TrassaPiket.y, Nothing, Nothing, Nothing, Nothing, "", False)
        Dim isUp As Boolean
        Dim cur As piket
        Dim direction As Integer
        Dim passed, fullLen As Double
        Dim backPnts As arrPikets
        Dim turnPik As piket
        Dim stepU As Double
        Dim relef As arrPikets
        ' With index 1 or more, control points 0 to index are kept. The walk resumes from point
        ' index, using the absolute slope stored there.
        If index >= 1 Then
            For i As Integer = 0 To index
                pnts.Add(ControlSPnt(i))
            Next
            startPik = ControlSPnt(index)
            uklon = Math.Abs(ControlSPnt.gnb_GetProcent(index))
        Else
            pnts.Add(startPik)
        End If
        isUp = False
        If index >= 1 Then
            ' If the kept point lies above the one before it, the walk is already climbing. stepU
            ' is then set to 0 further down, so every step uses the same slope and all points go
            ' to backPnts.
            isUp = ControlSPnt(index).y > ControlSPnt(index - 1).y
        End If
        ' The kept points are already in pnts, so ControlSPnt can be emptied here. The sections
        ' are cleared and saved before the new points replace them.
        Trubs.Clear()
        SaveLocal_Data_Segments(False, False, False)
        ControlSPnt.Clear()
        direction = 1
        passed = 0
        fullLen = endPik.x - startPik.x
        backPnts = New arrPikets
        turnPik = Nothing
        stepU = 12
        Try
            stepU = GNB_USTAVKA
            ' A GNB_USTAVKA of 0 would never reduce the slope, so 10.001 is used instead.
            If stepU = 0 Then stepU = 10.001
        Catch ex As Exception
        End Try
        If isUp Then direction = -1
        relef = RelefLines
        If isUp Then stepU = 0
        Do
            ' Each step covers WorkR along the curve at the current slope. dx.x is the horizontal
            ' advance and dx.y is the height change.
            Dim dx As piket = psm_function_system.GetDxDyByProcentUklon(uklon, WorkR)
            passed += dx.x
            cur = New piket(startPik.x + dx.x, startPik.y - direction * dx.y, Nothing, Nothing, Nothing, Nothing, "", False)
            If direction = -1 Then
                backPnts.Add(cur)
            Else
                pnts.Add(cur)
            End If
            ' Example with slope 25 and stepU 10: the steps use 25, 15 and 5 going down. After
            ' that the slope is -5, so direction becomes -1, that point is the turn, and the slope
            ' is set back to 5. The climb then uses 5, 15 and 25.
            uklon -= direction * stepU
            If uklon <= 0 Then
                direction = -1
                turnPik = New piket(cur.x, cur.y, Nothing, Nothing, Nothing, Nothing, "", False)
                uklon -= direction * stepU
            End If
            startPik = cur
            ' The walk stops once a point reaches the end height or passes the end position. The
            ' climbing points are held back in backPnts so the straight part can be inserted
            ' before them.
            If cur.y >= endPik.y Or cur.x > endPik.x Then
                Exit Do
            End If
        Loop
        Try
            ' This counts the whole WorkR steps that fit in the length not covered by the walk.
            ' Example: fullLen 100, passed 52 and WorkR 10 give 48 \ 10 = 4 straight steps.
            Dim gbCount As Integer = CInt(CLng(fullLen - passed) \ CLng(WorkR))
            If isUp Then gbCount = 0
            Dim dHsum As Double = 0
            Dim shiftX As Double
            If gbCount > 0 Then
                ' If the walk never turned, the turn is placed one WorkR before the first climbing
                ' point. With no climbing points the exception is discarded, and no straight part
                ' is added.
                If turnPik Is Nothing Then
                    Try
                        turnPik = New piket(backPnts(0).x - WorkR, backPnts(0).y, Nothing, Nothing, Nothing, Nothing, "", False)
                    Catch ex1 As Exception
                    End Try
                End If
            End If
            Dim stepH, curH As Double
            If turnPik IsNot Nothing Then
                ' The straight part takes its slope from the active route's gnbUklon and adds
                ' WorkR times it to the height at each step.
                stepH = WorkR * psm_Global.psm_Vars.ActiveTrassa.gnbUklon
                curH = turnPik.y
                For j As Integer = 0 To gbCount - 1
                    turnPik.x += WorkR
                    pnts.Add(New piket(turnPik.x, curH, Nothing, Nothing, Nothing, Nothing, "", False))
                    curH += stepH
                    dHsum += stepH
                Next
            End If
            shiftX = 0
            If gbCount > 0 Then shiftX = gbCount * WorkR
            ' The climbing points are moved right by the straight length and up by the height it
            ' gained, so the climb starts where the straight part ends.
            For j As Integer = 0 To backPnts.Count - 1
                pnts.Add(New piket(backPnts(j).x + shiftX, backPnts(j).y + dHsum, Nothing, Nothing, Nothing, Nothing, "", False))
            Next
        Catch ex As Exception
        End Try
        ' This is the same rebuild sequence as in GET_POINTS_GNB. The count is taken after the
        ' sections are made from the new points.
        ControlSPnt = pnts
        Clear_Data_Segments()
        GNB_SET_TRUBS_FROM_CONTROLPNTS()
        GNB_CCount = ControlSPnt.Count
        SaveLocal_MainData()
        SaveLocal_Data_Segments(True, True, False)
        If psm_acad_Global.Fmain_ IsNot Nothing Then psm_acad_Global.Fmain_.L_Spec.Visible = False
    End Sub

    ''' <summary>
    ''' Returns the default numbering format for the network type. The # marks where the manhole
    ''' number goes, as the Suff description explains. An unknown type gets an empty string.
    ''' </summary>
    Public Function getDefault_Suff() As String
        Select Case TypeComm
            Case "Бытовая канализация"
                Return "К1#"
            Case "Водопровод"
                Return "В#"
            Case "Напорная канализация"
                Return "KН#"
            Case "Дождевая канализация"
                Return "К2#"
            Case "Дренаж"
                Return "Д#"
            Case "Телефонная канализация"
                Return "N#"
            Case "Лотковый водосбор"
                Return "Л#"
            Case "Теплосеть"
                Return "#"
            Case Else
                Return ""
        End Select
    End Function

    <Browsable(True)>
    <DisplayName("10 Формат нумерации")>
    <Description("Формат нумерации колодцев и характерных точек:" & vbCrLf & "Форматы: " & vbCrLf & "#Ваш текст - номер перед текстом;" & vbCrLf & "Ваш текст# - номер за текстом" & vbCrLf & "Примеры ввода значений параметра: " & vbCrLf & "#K1; #т #/1; 1.1/#")>
    <Category(" Общие")>
    Public Property Suff As String
        Get
            ' An empty value is replaced by the type default and stored. For a type with no
            ' default it stays empty, so this lookup runs on every read.
            If _Suff = "" Then _Suff = getDefault_Suff()
            Return _Suff
        End Get
        Set(value As String)
            _Suff = value
        End Set
    End Property

    ''' <summary>
    ''' axePik is the same object as AXE, so Reset and MoveNext move AXE's own cursor. The result is
    ''' the first height found at X, searching the design-profile lines of each axis point in order.
    ''' An exception ends the search with Nothing.
    ''' </summary>
    Public Function GetRedH_ByXpos(X As Double) As piket
        Dim axePik As piket = AXE
        axePik.Reset()
        While axePik.MoveNext()
            Try
                If axePik.Current.RedProfLines IsNot Nothing Then
                    For i As Integer = 0 To axePik.Current.RedProfLines.Count - 1
                        Dim redPik As piket = axePik.Current.RedProfLines(i).pGetCurrentH(X, False)
                        If redPik IsNot Nothing Then
                            Return redPik
                        End If
                    Next
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End While
        axePik = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' Collects the height at X from every design-profile line of every axis point. If any lookup
    ''' throws, the whole result is Nothing, not the heights gathered so far.
    ''' </summary>
    Public Function GetRedsH_ByXpos(X As Double) As List(Of piket)
        Dim reds As New List(Of piket)
        Dim scale As Double = ms.x
        Dim axePik As piket = AXE
        axePik.Reset()
        While axePik.MoveNext()
            Try
                If axePik.Current.RedProfLines IsNot Nothing Then
                    For i As Integer = 0 To axePik.Current.RedProfLines.Count - 1
                        Dim redPik As piket = axePik.Current.RedProfLines(i).pGetCurrentH(X, False)
                        If redPik IsNot Nothing Then reds.Add(redPik)
                    Next
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End While
        axePik = Nothing
        Return reds
    End Function

    Public Function getSelTrbCount() As Integer
        Dim cnt As Integer = 0
        For i As Integer = 0 To Trubs.Count - 1
            If Trubs(i).Selected Then cnt += 1
        Next
        Return cnt
    End Function

    ''' <summary>
    ''' Only an exception ends this loop. The plan x and y of each axis point are copied without
    ''' heights.
    ''' </summary>
    Private Function GetAxePlanCoord() As arrPikets
        Dim coords As New arrPikets
        AXE.Reset()
        Do
            Try
                AXE.MoveNext()
                Dim pik As New piket(AXE.Current.x, AXE.Current.y, Nothing, Nothing, Nothing, Nothing, "", False)
                coords.Add(pik)
            Catch ex As Exception
                Exit Do
            End Try
        Loop
        Return coords
    End Function

    Public Function IsVisibleAxe() As Boolean
        Return CBool(psm_acad_Global.ObjAcfNet.acadnet_Layer_isVisible(SolutionName))
    End Function

    ''' <summary>
    ''' Sets each section from ind(0) to ind(1) to lie at vZal from the ground; ind must have at
    ''' least two elements. A gravity network subtracts the section's SelectSWmetrs. A level type of
    ''' "лоток" or "низ" adds the radius, and "верх" subtracts it. Example: ground 100.0, vZal -1.5,
    ''' radius 0.2 and "лоток" give 98.7.
    ''' </summary>
    Public Sub SET_ZLOJENIE(SelCount As Integer, ind() As Integer, vZal As Double)
        If SelCount = 1 Then ind(1) = ind(0)
        If psm_acad_Global.Fmain_ IsNot Nothing Then psm_acad_Global.Fmain_.PropObj.SelectedObject = Me
        For i As Integer = ind(0) To ind(1)
            Dim trbs As Communics = Trubs
            Try
                Dim zal As Double = vZal
                If psm_Global.psm_Vars.ActiveTrassa IsNot Nothing Then
                    If psm_Global.psm_Vars.ActiveTrassa.IsSamotek(True) Then zal -= trbs(i).SelectSWmetrs()
                End If
                Dim radius As Double = trbs(i).GetProjectRadius()
                Dim dR As Double = 0
                If Type_Otm = "лоток" Or Type_Otm = "низ" Then
                    dR = radius
                ElseIf Type_Otm = "верх" Then
                    dR = -radius
                End If
                Dim relef As arrPikets = RelefLines
                Dim scale As Double = ms.x
                Dim x1 As Double = trbs(i).AXE.x
                Dim x2 As Double = trbs(i).AXE.base.x
                ' Design ground is used where it exists, otherwise the first relief line.
                ' Positions are scaled by ms.x.
                Dim red1 As piket = GetRedZemPiket(x1 * scale)
                Dim red2 As piket = GetRedZemPiket(x2 * scale)
                ' At the exact section end the lookup can return Nothing, so it is retried 0.001
                ' back.
                If red2 Is Nothing Then red2 = GetRedZemPiket(Math.Round(x2 * scale, 3) - 0.001)
                Dim zem1 As piket = relef(0).pGetCurrentH(x1 * scale, False)
                Dim zem2 As piket = relef(0).pGetCurrentH(Math.Round(x2 * scale, 3), False)
                If zem2 Is Nothing Then zem2 = relef(0).pGetCurrentH(Math.Round(x2 * scale, 3) - 0.001, False)
                If red1 IsNot Nothing Then zem1 = red1
                If red2 IsNot Nothing Then zem2 = red2
                ' Ends are changed only where editing is allowed and the section is not locked. An
                ' exception skips the rest of that section and moves on to the next.
                If psm_User.functions.CanEditPrev(trbs(i)) And Not trbs(i).isLock Then trbs(i).AXE.H1.H = zem1.H1.H + zal + dR
                If psm_User.functions.CanEditNext(trbs(i)) And Not trbs(i).isLock Then trbs(i).AXE.base.H1.H = zem2.H1.H + zal + dR
                ' The route's start and end heights in TrassaPiket follow the first and last
                ' sections.
                If i = 0 Then TrassaPiket.x = trbs(i).AXE.H1.H
                If i = trbs.Count - 1 Then TrassaPiket.y = trbs(i).AXE.base.H1.H
                ' For networks other than gravity, the neighbour just outside the range is joined
                ' too. With no linked section, the neighbour gets the same ground-based height. A
                ' linked section instead takes this section's end height plus dR.
                If Not IsSamotek(False) Then
                    If i = ind(0) Then
                        If trbs(i).LV_Trb Is Nothing Then
                            Dim prevTrb As Communic = trbs(i).GetPrevTrb(1)
                            If prevTrb IsNot Nothing Then prevTrb.AXE.base.H1.H = zem1.H1.H + zal + dR
                        Else
                            trbs(i).LV_Trb.AXE.base.H1.H = trbs(i).AXE.H1.H + dR
                        End If
                    End If
                    If i = ind(1) Then
                        If trbs(i).RV_Trb Is Nothing Then
                            Dim nextTrb As Communic = trbs(i).GetNextTrb(1)
                            If nextTrb IsNot Nothing Then nextTrb.AXE.H1.H = zem2.H1.H + zal + dR
                        Else
                            trbs(i).RV_Trb.AXE.H1.H = trbs(i).AXE.base.H1.H + dR
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            trbs = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Returns the profile x positions of surfaces whose names contain NamePov, with y set to 0.
    ''' They are sorted by x only when asked and when there are at least two. Any error returns
    ''' Nothing.
    ''' </summary>
    Public Function getArrPiksFromPoverhes(NamePov As String, withSort As Boolean) As arrPikets
        Dim piks As New arrPikets
        Try
            Dim povs As ObjPoverhs = Poverhes
            For i As Integer = 0 To povs.Count - 1
                If psm_function_system.Str_FindSubStr(povs(i).Name, NamePov, True, 0) Then piks.Add(New piket(povs(i).ProfPos.x, 0, Nothing, Nothing, Nothing, Nothing, "", False))
            Next
            povs = Nothing
            If piks.Count > 1 And withSort Then psm_User.functions.SortLineX(piks, 0, piks.Count - 1)
            Return piks
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub SetVisVallevo(Vis As Boolean)
        For i As Integer = 0 To Trubs.Count - 1
            Trubs(i).LColVis = Vis
            Trubs(i).RColVis = Vis
        Next
    End Sub

    ''' <summary>
    ''' The array has Trubs.Count + 2 elements. Entry i is the left manhole of section i, entry
    ''' Count is the right manhole of the last section, and the final entry stays False. Example: 3
    ''' sections give indices 0–2 for left manholes, 3 for the last right one, and 4 unused.
    ''' </summary>
    Public Function GetVisVallevo() As Boolean()
        Dim vis(Trubs.Count + 1) As Boolean
        For i As Integer = 0 To Trubs.Count - 1
            vis(i) = Trubs(i).LColVis
            If i = Trubs.Count - 1 Then vis(i + 1) = Trubs(i).RColVis
        Next
        Return vis
    End Function

    ''' <summary>
    ''' Both branches set the right manhole of section i from Vis(i + 1). After a round trip with
    ''' GetVisVallevo, a section's right manhole therefore takes the next section's left flag. A
    ''' short array stops at the first missing index, and only that section's error is discarded.
    ''' </summary>
    Public Sub SetVisVallevo(Vis() As Boolean)
        For i As Integer = 0 To Trubs.Count - 1
            Try
                Trubs(i).LColVis = Vis(i)
                If i = Trubs.Count - 1 Then
                    Trubs(i).RColVis = Vis(i + 1)
                Else
                    Trubs(i).RColVis = Vis(i + 1)
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Copies the route by writing it to a string and reading it back, so the copy shares no
    ''' objects built from that string. On failure it shows a message and returns Nothing.
    ''' </summary>
    Public Function trsCopy() As Trassa
        Try
            Dim trsStr As String = psm_History.TrsToString(Me)
            Dim trs As Trassa = psm_History.StringToTrs(trsStr)
            Return trs
        Catch ex As Exception
            psm_function_system.psm_Msg_Box("Ошибка 191: Копирование сети" & vbCrLf & "Описание ошибки: " & ex.Message, MsgBoxStyle.OkOnly, "ПС Профиль")
            Return Nothing
        End Try
    End Function

    Public Function XmlToString_Trassa() As String
        Try
            Dim serializer As New XmlSerializer(GetType(Trassa))
            Dim sb As New System.Text.StringBuilder
            ' The invariant culture keeps numbers in the XML independent of the system's regional
            ' settings.
            Dim writer As New StringWriter(sb, System.Globalization.CultureInfo.InvariantCulture)
            serializer.Serialize(writer, Me)
            Return sb.ToString()
        Catch ex As Exception
            psm_function_system.psm_Msg_Box("Ошибка 50" & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "ПС Профиль")
            Return Nothing
        End Try
    End Function

    Public Sub Trassa_To_Bin(fn As String)
        Try
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            ' FileMode.Create overwrites an existing file.
            Using fs As New FileStream(fn, FileMode.Create)
                formatter.Serialize(fs, Me)
            End Using
        Catch ex As Exception
            MsgBox("Сериализация объекта трассы " & vbCrLf & ex.Message, MsgBoxStyle.OkOnly)
        End Try
    End Sub

    Public Function Bin_To_Trassa(fn As String) As Trassa
        Try
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            ' The binder rejects every type outside the route's data. Such a type raises a
            ' SerializationException, which ends here with a message and Nothing.
            formatter.Binder = New TrassaBinder
            Dim trs As Trassa = Nothing
            Using fs As New FileStream(fn, FileMode.Open)
                trs = CType(formatter.Deserialize(fs), Trassa)
            End Using
            Return trs
        Catch ex As Exception
            MsgBox("Ошибка 887: Дсериализация объекта трассы " & vbCrLf & ex.Message, MsgBoxStyle.OkOnly)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lets Bin_To_Trassa read only the types a route holds: those of the kernel and of obmevel,
    ''' plain values, lists and arrays of them, colours, points, brushes and tree nodes. Any other
    ''' type stops the reading.
    ''' </summary>
    Private Class TrassaBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            ' A type name the assembly does not know gives Nothing, which IsTrassaType rejects, so
            ' it also throws.
            Dim t As Type = System.Reflection.Assembly.Load(assemblyName).GetType(typeName)
            If IsTrassaType(t) Then Return t
            Throw New System.Runtime.Serialization.SerializationException("Тип " & typeName & " не входит в данные трассы")
        End Function

        ''' <summary>
        ''' Arrays are judged by their element type. A generic type passes only if every type
        ''' argument passes and its definition is List(Of ) or comes from one of the two assemblies.
        ''' Example: List(Of String) passes, while Dictionary(Of String, String) fails.
        ''' </summary>
        Private Shared Function IsTrassaType(t As Type) As Boolean
            If t Is Nothing Then Return False
            If t.IsArray Then Return IsTrassaType(t.GetElementType())
            If t.IsGenericType Then
                For Each a As Type In t.GetGenericArguments()
                    If Not IsTrassaType(a) Then Return False
                Next
                t = t.GetGenericTypeDefinition()
                If t Is GetType(List(Of )) Then Return True
            End If
            If t.Assembly Is GetType(Trassa).Assembly Or t.Assembly Is GetType(psm_cfunc.PipePos).Assembly Then Return True
            Return t.IsPrimitive Or t.IsEnum Or t Is GetType(String) Or t Is GetType(Decimal) Or t Is GetType(DateTime) Or t Is GetType(ArrayList) Or
                t Is GetType(Color) Or t Is GetType(Point) Or t Is GetType(PointF) Or t Is GetType(Brush) Or t Is GetType(TreeNode)
        End Function
    End Class

    ''' <summary>
    ''' Unlike the other readers, any failure here returns Nothing without a message.
    ''' </summary>
    Public Function FromXmlString(xmlStr As String) As Trassa
        Try
            Dim serializer As New XmlSerializer(GetType(Trassa))
            Dim sb As New System.Text.StringBuilder
            Dim reader As New StringReader(xmlStr)
            Try
                Return CType(serializer.Deserialize(reader), Trassa)
            Catch ex2 As Exception
            End Try
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Sub SaveLocal_MainData()
        If psm_acad_Global.Fmain_ IsNot Nothing Then
            ' While loading from the executable, nothing is written back.
            If CBool(psm_acad_Global.Fmain_.FromExeLoad) Then Return
        End If
        psm_acad_Global.ObjAcfNet.acadnet_Trassa_SetXdata(Me, "", Nothing)
        Try
            ' The slot at ActiveTrassaIndex receives ActiveTrassa. That is this route only when it
            ' is the active one, and an index out of range is ignored.
            psm_Global.psm_Vars.PrTrasses(psm_Global.psm_Vars.ActiveTrassaIndex) = psm_Global.psm_Vars.ActiveTrassa
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Clear_Data_Segments()
    End Sub

    ''' <summary>
    ''' Visits each section of trs whose manhole is marked as changed and clears the mark before
    ''' recalculating. The manhole is fitted to the lower of the two meeting pipe heights. Example:
    ''' a start of 101.0 and a previous end of 100.8 give 100.8. A right manhole uses the next
    ''' section's start instead.
    ''' </summary>
    Public Sub RECALC_VALLEVO(trs As Trassa)
        For Each trb As Communic In trs.Trubs
            If trb.IsLeft_Vallevo_Change Then
                trb.IsLeft_Vallevo_Change = False
                Dim h As Double = trb.AXE.H1.H
                Dim minH As Double = h
                Dim prevTrb As Communic = trb.GetPrevTrb(1)
                If prevTrb IsNot Nothing Then
                    Dim prevH As Double = prevTrb.AXE.base.H1.H
                    If prevH < h Then minH = prevH
                End If
                psm_vallevo_konstructor.VALLEVO_GORLOVINA_AUTO_PODBORKA(Me, trb, False, minH, "")
            End If
            If trb.IsRight_Vallevo_Change Then
                trb.IsRight_Vallevo_Change = False
                Dim h2 As Double = trb.AXE.base.H1.H
                Dim minH2 As Double = h2
                Dim nextTrb As Communic = trb.GetNextTrb(1)
                If nextTrb IsNot Nothing Then
                    Dim nextH As Double = nextTrb.AXE.H1.H
                    If nextH < h2 Then minH2 = nextH
                End If
                psm_vallevo_konstructor.VALLEVO_GORLOVINA_AUTO_PODBORKA(Me, trb, True, minH2, "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies materials, casing, base and cover from EditCol to every manhole with the same number
    ''' in the given routes. It also sets typeCol_ from the diameter. Numbers "!" and empty are
    ''' never matched. The result is True if any manhole changed.
    ''' </summary>
    Public Function ANALIZE_VALLEVO_MATERIALS(EditCol As DataColdec, tTrs As List(Of Trassa)) As Boolean
        Dim colNum As String
        Dim changed As Boolean
        If tTrs Is Nothing Then
            Return False
        Else
            colNum = ""
            If EditCol IsNot Nothing Then
                colNum = EditCol.Col_Number
            Else
                Return False
            End If
            changed = False
            For Each trs As Trassa In tTrs
                If colNum <> "!" And colNum <> "" Then
                    For Each trb As Communic In trs.Trubs
                        Dim colL As DataColdec = trb.GET_VALLEVO(False)
                        Dim colR As DataColdec = trb.GET_VALLEVO(True)
                        If colL IsNot Nothing Then
                            If colL.Col_Number = colNum Then
                                colL.Materials = EditCol.Materials
                                colL.typeCol_ = CStr(SelectTCol(EditCol.cDia))
                                colL.Set__Obetonirovanie(EditCol.Obetonirovanie)
                                colL.Set__Osnovanie(EditCol.Osnovanie)
                                colL.Set__Pokrytie(EditCol.Pokrytie)
                                changed = True
                            End If
                        End If
                        If colR IsNot Nothing Then
                            If colR.Col_Number = colNum Then
                                colR.Materials = EditCol.Materials
                                colR.typeCol_ = CStr(SelectTCol(EditCol.cDia))
                                colR.Set__Obetonirovanie(EditCol.Obetonirovanie)
                                colR.Set__Osnovanie(EditCol.Osnovanie)
                                colR.Set__Pokrytie(EditCol.Pokrytie)
                                changed = True
                            End If
                        End If
                    Next
                    ' changed is not reset between routes, so after the first match every
                    ' following route is also saved.
                    If changed Then
                        trs.SaveLocal_Data_Segments(False, False, False)
                        changed = True
                    End If
                End If
            Next
            Return changed
        End If
    End Function

    ''' <summary>
    ''' Diameters other than 1500 and 2000 get the same type as 1000.
    ''' </summary>
    Public Function SelectTCol(D As Integer) As Object
        Select Case D
            Case 1000
                Return "ДКСУ-1"
            Case 1500
                Return "ДКСУ-4"
            Case 2000
                Return "ДКСУ-6"
            Case Else
                Return "ДКСУ-1"
        End Select
    End Function

    Public Function ANALIZE_VALLEVO_MATERIALS(EditCol As DataColdec) As Boolean
        ' Only routes of the same network type are searched.
        Dim trsList As List(Of Trassa) = CType(psm_Global.psm_Vars.PrTrasses, Trasses).FindByType(TypeComm)
        If trsList Is Nothing Then
            Return False
        Else
            Return ANALIZE_VALLEVO_MATERIALS(EditCol, trsList)
        End If
    End Function

    ''' <summary>
    ''' Compares this route with every other route of the same type that has a different axis ID.
    ''' Wherever an end of one of its sections coincides exactly in plan with an end of this route's
    ''' section, the other section's height there is set to this one's. Each changed route appears
    ''' once in the result.
    ''' </summary>
    Public Function ConnectionZ() As List(Of Trassa)
        Dim trsList As List(Of Trassa) = CType(psm_Global.psm_Vars.PrTrasses, Trasses).ToList()
        trsList = trsList.FindAll(Function(x As Trassa) x.AXE.ID <> AXE.ID And x.TypeComm = TypeComm)
        Dim result As New List(Of Trassa)
        For Each trb As Communic In Trubs
            Dim seg As piket = trb.AXE.PlanSegment
            Dim halfDia As Double = trb.GetProjectDia(False) / 2000
            For Each trs As Trassa In trsList
                If trs IsNot Nothing Then
                    If trs.Trubs IsNot Nothing Then
                        Dim connected As Boolean = False
                        For Each other As Communic In trs.Trubs
                            If other IsNot Nothing Then
                                Dim otherSeg As piket = other.AXE.PlanSegment
                                Dim otherHalfDia As Double = other.GetProjectDia(False) / 2000
                                Dim dH As Double = 0
                                ' The four tests cover start–start, start–end, end–start and
                                ' end–end with zero tolerance. So only identical plan points are
                                ' joined.
                                If seg.PntEqual2D(otherSeg, 0, 0) Then
                                    other.AXE.H1.H = trb.AXE.H1.H + dH
                                    connected = True
                                End If
                                If seg.PntEqual2D(otherSeg.GetBase(), 0, 0) Then
                                    other.AXE.GetBase().H1.H = trb.AXE.H1.H + dH
                                    connected = True
                                End If
                                If seg.GetBase().PntEqual2D(otherSeg, 0, 0) Then
                                    other.AXE.H1.H = trb.AXE.GetBase().H1.H + dH
                                    connected = True
                                End If
                                If seg.GetBase().PntEqual2D(otherSeg.GetBase(), 0, 0) Then
                                    other.AXE.GetBase().H1.H = trb.AXE.GetBase().H1.H + dH
                                    connected = True
                                End If
                            End If
                        Next
                        If connected And Not result.Contains(trs) Then result.Add(trs)
                    End If
                End If
            Next
        Next
        Return result
    End Function

End Class
End Namespace
