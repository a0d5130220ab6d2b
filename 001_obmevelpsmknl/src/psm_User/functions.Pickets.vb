' Ties a route's profile, where X runs along the route, to its plan drawing, and builds station
' labels for it. Most members read the global active route psm_Vars.ActiveTrassa and its Trubs
' list. Each pipe there has a profile axis running from AXE.x to AXE.base.x and a plan segment,
' and GetPlanPos and getLeftPlanPntByX convert between the two using the route scale ms.x.
' Trassa_Generate_PiketName and get_StandartPikNum_ByLen format station names from a length, and
' OtherNamePiket adds joint, diameter-change and casing notes based on the neighbouring pipes.
' Other members check a pipe's neighbours and sections, add casing start and end markers, and look
' for coincident elevation marks in the LocalRange grid.
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global

Namespace psm_User
Partial Public Class functions

    '#################################################################
    '# ПОЛУЧИТЬ ТОЧКУ ПЛАНА ТРАССЫ ПО КООРДИНАТЕ X ПРОФИЛЯ
    '#################################################################
    Public Shared Function GetPlanPos(ByRef return_indexTrb As Integer, ByVal realPntX As piket) As piket
        ' The index stays -1 when there is no active route or axis, or when no pipe covers the X.
        ' Without an active route or axis the function reaches its end and returns Nothing by
        ' default.
        return_indexTrb = -1
        If psm_Global.psm_Vars.ActiveTrassa IsNot Nothing Then
            If psm_Global.psm_Vars.ActiveTrassa.AXE IsNot Nothing Then
                Try
                    ' The profile X is divided by the route scale so it can be compared with pipe
                    ' axis X values. For example, a point at 500 with ms.x = 5 is tested as 100.
                    Dim px = realPntX.x / psm_Global.psm_Vars.ActiveTrassa.ms.x 'Координата реальная
                    Dim TrbList = psm_Global.psm_Vars.ActiveTrassa.Trubs
                    For i As Integer = 0 To TrbList.Count - 1
                        ' Both bounds are inclusive, so an X that falls exactly on a joint shared
                        ' by two pipes is assigned to the earlier pipe.
                        If px >= TrbList(i).AXE.x And px <= TrbList(i).AXE.base.x Then
                            return_indexTrb = i

                            Exit For
                        End If
                    Next
                    If return_indexTrb <> -1 Then
                        ' If ProfilToPlan throws, the catch returns Nothing, but return_indexTrb
                        ' keeps the index of the pipe that was found.
                        Return psm_Global.psm_Vars.ActiveTrassa.AXE.ProfilToPlan(TrbList(return_indexTrb).AXE, px)
                    Else
                        Return Nothing
                    End If

                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        End If
    End Function
    '################################################################################################################################
    '# ВОЗМОЖНО ЛИИ РЕДАКТИРОВАТЬ СВЯЗАННЫЕ ОБЪЕКТЫ В ПРЕДЫДУЩЕЙ ТРУБЕ?
    '################################################################################################################################
    Public Shared Function CanEditPrev(ByVal trb As Communic) As Boolean
        ' With no previous pipe the result is True. Otherwise editing is allowed only when that
        ' neighbour is not locked.
        CanEditPrev = True
        Dim prevTrb As Communic = trb.GetPrevTrb(1)
        If prevTrb IsNot Nothing Then
            CanEditPrev = Not prevTrb.isLock
        End If
    End Function

    ''' <summary>
    ''' Same check as CanEditPrev, applied to the following pipe.
    ''' </summary>
    Public Shared Function CanEditNext(ByVal trb As Communic) As Boolean
        CanEditNext = True
        Dim nextTrb As Communic = trb.GetNextTrb(1)
        If nextTrb IsNot Nothing Then
            CanEditNext = Not nextTrb.isLock
        End If
    End Function

    ''' <summary>
    ''' Returns True as soon as two pipes with section objects have different uTCount values. It
    ''' returns False, the default for the function, when the counts all agree, when there is only
    ''' one count, or when there are none.
    ''' </summary>
    Public Shared Function IsNotCountRaznTrubs(ByVal trs As Trassa) As Boolean
        '-----------------------------------------------------------------------
        'ТУТ ПРОВЕРКА СООТВЕТСТВИЯ тс в трубах.................................
        '-----------------------------------------------------------------------
        Dim arruT As New List(Of Integer)

        With trs
            For i As Integer = 0 To trs.Trubs.Count - 1
                Dim sec = trs.Trubs(i).GetSecObj
                If sec IsNot Nothing Then
                    Try
                        ' A count that cannot be converted to Integer is skipped silently, so it
                        ' plays no part in the comparison.
                        Dim uTNext = CType(sec.uTCount, Integer)
                        arruT.Add(uTNext)
                    Catch ex As Exception
                    End Try
                End If
            Next
        End With

        For i As Integer = 0 To arruT.Count - 1
            Dim valC = arruT(i)
            ' The inner loop starts at i, so each value is also compared with itself, which can
            ' never differ. For the counts [2,2,3], the pair i=0, i2=2 returns True.
            For i2 As Integer = i To arruT.Count - 1
                Dim val2 = arruT(i2)
                If valC <> val2 Then
                    Return True
                End If
            Next
        Next
    End Function

    '#######################################################################################
    '# ПРОВЕРКА ЯВЛЯЕТ ЛИ ТРУБА ПЕРЕХОДОМ ЧЕРЕЗ КАНАЛ
    '#######################################################################################
    Public Shared Function is_TC_PrKanal(ByVal trb As Communic) As Boolean
        '------------------------------------------------------------------------
        'ТУТ ПРОВЕРКА ЯВЛЯЕТСЯ ЛИ УЧАСТОК ПЕРЕХОДОМ ЧЕРЕЗ КАНАЛ
        '------------------------------------------------------------------------
        Try
            ' The pipe's own section settings take precedence. The route's default section,
            ' prdefSec, is used only when the pipe has none.
            If trb.prSecSt IsNot Nothing Then
                Return trb.prSecSt.Log_AnyKanal
            Else
                If trb.MyTrassa IsNot Nothing Then
                    If trb.MyTrassa.prdefSec IsNot Nothing Then
                        ' If neither a pipe section nor a route default exists, the function ends
                        ' without a Return and yields False.
                        Return trb.MyTrassa.prdefSec.Log_AnyKanal
                    End If
                End If
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    '#######################################################################################
    '# ПРОВЕРКА ЯВЛЯЕТ ЛИ ТРУБА ПЕРЕХОДОМ ЧЕРЕЗ футляр
    '#######################################################################################
    Public Shared Function is_TC_PrFut(ByVal trb As Communic) As Boolean

        Dim Sec = trb.GetSecObj
        If Sec IsNot Nothing Then
            ' The result depends on the case diameter stored on the section's Truba1, not on
            ' prFut. ISPRFUT below uses prFut instead.
            If Sec.Truba1.FUT_DIAMETR > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    '#######################################################################################
    '# ПОЛУЧИТЬ угол ЗД ПКС ДЛЯ АВТОФУТЛЯРОВ
    '#######################################################################################
    Public Shared Function PSM_COMM_GET_ANGEL(ByVal p1 As piket, ByVal p2 As piket) As Double
        Try
            ' Gives the absolute ArcCos of psm_function_system.arg for p1, p2 and p2.base. Because
            ' p2.base is read here, it must be set; if it is null the exception is caught and 0 is
            ' returned.
            Return Math.Abs(psm_function_system.ArcCos(psm_function_system.arg(p1, p2, p2.base)))
        Catch ex As Exception
            Return 0
        End Try

    End Function
    '########################################################################
    '# ДОБАВИТЬ ПЕРЕХОД ТРУБОПРОВОДА ЧЕРЕЗ ФУТЛЯР
    '########################################################################
    Public Shared Sub psm_peres_add_autoPeresForFutlar(ByVal trs As Trassa, ByRef cmms As Communics, ByVal indexTrb As Integer)

        ' Markers are added only for routes whose TypeComm is exactly "Газопровод". For every
        ' other type the method does nothing.
        If trs.TypeComm <> "Газопровод" Then Return

        With trs
            With .Trubs(indexTrb)
                If .prFut IsNot Nothing Then
                    ' Markers are added only when the pipe at indexTrb has a casing with a
                    ' positive diameter. Two objects are appended to cmms: one at the start of the
                    ' plan segment and one at its end.
                    If .prFut.GetDF > 0 Then
                        '-Сори за переменные, просто лень проверять нические решения 
                        Dim planG = .AXE.PlanSegment

                        Dim angG As Double = 0
                        Dim cosa, sina As Double

                        Try
                            ' pk1 is the end of the plan segment. pk2 is its start, with a point
                            ' 10 units along +X attached through Add, so that the angle is
                            ' measured against the X axis.
                            Dim pk1 As piket = New piket(planG.base.x, planG.base.y, Nothing, Nothing, Nothing)
                            Dim pk2 As piket = New piket(planG.x, planG.y, Nothing, Nothing, Nothing)
                            pk2.Add(New piket(planG.x + 10, planG.y, Nothing, Nothing, Nothing))
                            angG = PSM_COMM_GET_ANGEL(pk1, pk2)
                            ' The angle is negated when the segment's end lies above its start in
                            ' Y. If the calculation throws, angG stays 0.
                            If planG.base.y > planG.y Then angG = -angG
                        Catch ex As Exception

                        End Try
                        ' Adding π/2 turns the angle into a perpendicular unit vector. With angG =
                        ' 0, cos is 0 and sin is 1, so each marker runs one unit along +Y.
                        cosa = Math.Cos(angG + Math.PI / 2)
                        sina = Math.Sin(angG + Math.PI / 2)

                        Dim n = MakeLine(New piket(planG.x, planG.y, Nothing, Nothing, Nothing), _
                                         New piket(planG.x + cosa, planG.y + sina, Nothing, Nothing, Nothing))
                        ' The start marker takes its heights, labelled "о.тр.", from the pipe axis
                        ' start H1 at both of its ends.
                        Dim trbPr As New Communic(n, False, True)
                        trbPr.AXE.H1 = New descrH(.AXE.H1.H, "о.тр.")
                        trbPr.AXE.base.H1 = New descrH(.AXE.H1.H, "о.тр.")
                        trbPr.autoFutlar = True
                        ' The stored length is the plan length of the whole segment and is shown
                        ' rounded to one decimal in the comment text.
                        trbPr.autofutlar_len = planG.Len

                        trbPr.autoComment = "начало пр. футляра d=" & (CType(.prFut.GetDF, String)) & " L=" & CType(Math.Round(trbPr.autofutlar_len, 1), String)
                        '#Добавляем
                        cmms.Add(trbPr)


                        n = MakeLine(New piket(planG.base.x, planG.base.y, Nothing, Nothing, Nothing), _
                                          New piket(planG.base.x + cosa, planG.base.y + sina, Nothing, Nothing, Nothing))
                        Dim trbPr_Kon As New Communic(n, False, True)
                        ' The end marker takes its heights from the pipe axis end, base.H1. Its
                        ' comment reuses the start marker's length, which is the same planG.Len.
                        trbPr_Kon.AXE.H1 = New descrH(.AXE.base.H1.H, "о.тр.")
                        trbPr_Kon.AXE.base.H1 = New descrH(.AXE.base.H1.H, "о.тр.")
                        trbPr_Kon.autoFutlar = True
                        trbPr_Kon.autofutlar_len = planG.Len

                        trbPr_Kon.autoComment = "конец пр. футляра d=" & (CType(.prFut.GetDF, String)) & " L=" & CType(Math.Round(trbPr.autofutlar_len, 1), String)

                        '#Добавляем
                        cmms.Add(trbPr_Kon)
                    End If
                End If
            End With
        End With
    End Sub

    'Выбор пикетного слоя ЛОПф- левая, ПППф - правая
    Public Shared Function pov_SelectSide(ByVal pov As ObjPoverh, ByVal X As Double, ByVal fndRight As Boolean) As String
        ' The point returned is the start or end of the plan segment of the pipe that covers X,
        ' depending on fndRight. When no pipe covers X, the result is "не опред.".
        Dim pntL As piket = getLeftPlanPntByX(X, fndRight)
        Const OFF_SIDE As Double = 2
        If pntL IsNot Nothing Then
            'Требуется определить сторону наложения
            Dim pp As piket = pov.AXE
            Dim x1 As Double = Math.Min(pp.x, pp.base.x)
            Dim y1 As Double = Math.Min(pp.y, pp.base.y)
            Dim x2 As Double = Math.Abs(pp.x - pp.base.x)
            Dim y2 As Double = Math.Abs(pp.y - pp.base.y)

            ' The side of the surface axis on which the plan point lies is compared with the side
            ' of a probe point. The probe is placed OFF_SIDE = 2 units from the axis midpoint,
            ' along the direction turned by −π/2.
            Dim State1 As Integer = psm_function_system.PntStatus1(pov.AXE, pov.AXE.base, pntL)
            ' The minimum of the two coordinates plus half their difference equals the midpoint of
            ' the axis, whichever end comes first.
            Dim pntC As piket = New piket(x1 + x2 / 2, y1 + y2 / 2, Nothing, Nothing, Nothing)
            Dim ang As Double = Math.Atan2(pov.AXE.base.y - pov.AXE.y, pov.AXE.base.x - pov.AXE.x)
            Dim pntOffset As piket = New piket(pntC.x + OFF_SIDE * Math.Cos(ang - (Math.PI / 2)), _
                                               pntC.y + OFF_SIDE * Math.Sin(ang - (Math.PI / 2)), Nothing, Nothing, Nothing)

            Dim State2 As Integer = psm_function_system.PntStatus1(pov.AXE, pov.AXE.base, pntOffset)
            ' The same status means the plan point is on the probe's side, so PovRight is
            ' returned. Otherwise PovLeft is returned.
            If State1 = State2 Then
                Return pov.PovRight
            Else
                Return pov.PovLeft
            End If
        Else
            Return "не опред."
        End If
    End Function

    Public Shared Function getLeftPlanPntByX(ByVal X As Double, ByVal right As Boolean) As piket
        ' ActiveTrassa is read without a null check. Here X is in scaled units, because the axis X
        ' is multiplied by ms.x, unlike GetPlanPos which divides.
        Dim TrbList = psm_Global.psm_Vars.ActiveTrassa.Trubs
        For i As Integer = 0 To TrbList.Count - 1
            Dim currX = TrbList(i).AXE.x * psm_Global.psm_Vars.ActiveTrassa.ms.x
            Dim BaseX = TrbList(i).AXE.base.x * psm_Global.psm_Vars.ActiveTrassa.ms.x
            ' Both bounds are strict, so an X that lies exactly on a pipe joint matches no pipe
            ' and the result is Nothing.
            If X > currX And X < BaseX Then
                If right Then
                    Return TrbList(i).AXE.PlanSegment.base
                Else
                    Return TrbList(i).AXE.PlanSegment
                End If
            End If
        Next
        Return Nothing
    End Function
    '--------------------------------------------------------------------------------
    '1. - Полный список отметок
    '2. - Отфильтровать дубликаты
    '3. - Вывести на чертеж.
    Public Shared Sub psm_piket_find_duplicate_XY()
        Dim needFindCount As Integer = 0
        Dim needFindCount_red As Integer = 0
        Const PIKET_LINE = "_PSM_TEMP_PIKET"

        Dim brk_y As Integer = 0
        Dim brk_x As Integer = 0
        Dim arr_2d_XY As New arrPikets
        Dim arr_2d_XY_red As New arrPikets
        Const LimitEpsilon As Double = 0.1

        Try

            ' LocalRange is a two-dimensional grid of cells. Points are compared only within the
            ' same cell, so coincident points stored in different cells are not found.
            brk_y = UBound(psm_Global.psm_Vars.LocalRange, 1)
            brk_x = UBound(psm_Global.psm_Vars.LocalRange, 2)
            For i As Integer = 0 To brk_y
                For i2 As Integer = 0 To brk_x

                    If psm_Global.psm_Vars.LocalRange(i, i2) IsNot Nothing Then
                        Dim obj = psm_Global.psm_Vars.LocalRange(i, i2)


                        'Бежим по пикету
                        If obj.ePks IsNot Nothing Then
                            ' Every pair in the cell's ePks list is compared once (ip < ip1),
                            ' using PntEqual2D with the arguments 0 and LimitEpsilon (0.1).
                            Dim Peks = CType(obj.ePks, arrPikets)
                            For ip As Integer = 0 To Peks.Count - 1

                                For ip1 As Integer = ip + 1 To Peks.Count - 1

                                    Dim pk1 As piket = Peks(ip)
                                    Dim pk2 As piket = Peks(ip1)
                                    If pk1 IsNot Nothing And pk2 IsNot Nothing Then
                                        If pk1.PntEqual2D(pk2, 0, LimitEpsilon) Then
                                            ' Only the later point of a matching pair is
                                            ' collected, and duplicates are filtered by ID. The
                                            ' count is therefore of distinct points, not of pairs:
                                            ' three coincident points A, B, C give B and C, so 2.
                                            If arr_2d_XY.FindById(pk2.ID) Is Nothing Then
                                                arr_2d_XY.Add(pk2)
                                                needFindCount += 1
                                            End If
                                        End If

                                    End If
                                Next
                            Next


                        End If

                        If obj.pPks Is Nothing Then

                        Else
                            ' The same pairwise search is run on the cell's pPks list, which is
                            ' collected separately into the "_RED" set and has its own counter.
                            Dim Peks = CType(obj.pPks, arrPikets)
                            For ip As Integer = 0 To Peks.Count - 1

                                For ip1 As Integer = ip + 1 To Peks.Count - 1

                                    Dim pk1 As piket = Peks(ip)
                                    Dim pk2 As piket = Peks(ip1)
                                    If pk1 IsNot Nothing And pk2 IsNot Nothing Then
                                        If pk1.PntEqual2D(pk2, 0, LimitEpsilon) Then
                                            If arr_2d_XY_red.FindById(pk2.ID) Is Nothing Then
                                                arr_2d_XY_red.Add(pk2)
                                                needFindCount_red += 1
                                            End If
                                        End If

                                    End If
                                Next
                            Next
                        End If


                    End If
                Next
            Next

            ' The user is asked separately for each set. Layers are changed only when the answer
            ' is Yes, and an exception anywhere skips all remaining prompts without any message.
            If needFindCount > 0 Then
                Dim LyrName = PIKET_LINE
                Dim messRes = psm_function_system.psm_Msg_Box("Число случаев совпадения отметок " & vbNewLine & "по координатам (X,Y) на чертеже плана равно: " & CType(needFindCount, String) & vbNewLine & "Разместить эти отметки в слой """ & LyrName & """?", MsgBoxStyle.YesNo, "ПС Профиль")
                If messRes = MsgBoxResult.Yes Then
                    Call psm_acad_Global.ObjAcfNet.acadnet_primitive_setLayer_ArrayObj(arr_2d_XY, LyrName)
                End If
            End If

            If needFindCount_red > 0 Then
                Dim LyrNameRed = "_PSM_TEMP_PIKET_RED"
                Dim messResRed = psm_function_system.psm_Msg_Box("Число случаев совпадения отметок планировки " & vbNewLine & "по координатам (X,Y) на чертеже плана равно: " & CType(needFindCount_red, String) & vbNewLine & "Разместить эти отметки в слой """ & LyrNameRed & """?", MsgBoxStyle.YesNo, "ПС Профиль")
                If messResRed = MsgBoxResult.Yes Then
                    Call psm_acad_Global.ObjAcfNet.acadnet_primitive_setLayer_ArrayObj(arr_2d_XY_red, LyrNameRed)
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    '-------------------------------------------------------------
    'Выборка участков ускоряющая процедуры типа пересечения труб
    '-------------------------------------------------------------
    Public Shared Function Trassa_Generate_planPikets(ByVal trs As Trassa) As arrPikets
        Dim pks = New arrPikets
        Dim lastpik As piket = Nothing
        With trs
            ' The axis must be reset before it is enumerated. Each axis point is added, and
            ' afterwards the last non-null base is appended, so a chain of n segments yields n+1
            ' points.
            .AXE.Reset()
            While .AXE.MoveNext
                Dim pk = .AXE.Current
                With pk
                    pks.Add(pk)
                    If pk.base IsNot Nothing Then lastpik = pk.base
                End With
            End While


            If lastpik IsNot Nothing Then pks.Add(lastpik)
        End With
        Return pks
    End Function
    '-------------------------------------------------------------------------------
    'Установить имя пикета для ТРУБЫ
    '-------------------------------------------------------------------------------
    Public Shared Function Trassa_Generate_PiketName(ByVal trs As Trassa, ByVal p_plan As piket, Optional ByVal trb As Communic = Nothing, Optional ByVal is05 As Boolean = False) As String
        Dim p1 As String = trs.INDEX_PIK
        ' The length along the route is measured to the plan point, and dobavkaLEN is then added.
        ' OtherNamePiket receives pLenBase, which is the length without that addition.
        Dim pLen = trs.Get_Len_ByPlanPnt(p_plan, True)
        Dim pLenBase = pLen
        pLen += trs.dobavkaLEN
        Dim mpLen = Math.Abs(pLen)
        ' The hundreds come from the absolute length. For example, pLen = 1234.56 gives delta_100
        ' = 12 and delta_F = 34.56.
        Dim delta_100 As Integer = Math.Floor(mpLen / 100)
        Dim delta_F As Double = (pLen - (delta_100 * 100))
        Dim sd As String = ""
        Dim RED_STR = ""

        ' The plus part is added only for a positive length whose remainder is at least 0.1. So
        ' 1200.05 gives "ПК12", and a negative length gives no plus part.
        If delta_F >= 0.1 And pLen > 0 Then
            Dim left_delta_100 As Double = pLen - (delta_100 * 100)
            left_delta_100 = psm_function_system.NUM_ROUND_TYPE(left_delta_100)
            sd = "+" & Format(left_delta_100, F_LEN_PR)
        End If
        Dim pkBuv As String = "ПК"
        If psm_Vars.psmSettings IsNot Nothing Then
            ' When the settings' CodePage contains "1257", the prefix "ПК" is replaced by "p".
            If psm_Vars.psmSettings.CodePage.IndexOf("1257") <> -1 Then
                pkBuv = "p"
            End If
        End If

        RED_STR = pkBuv & CType(delta_100, String)
        Dim OTP_STR = OtherNamePiket(trs, trb, pLenBase)

        Dim FINAL_STR As String = RED_STR
        ' Without settings, only the prefix and the hundreds are returned, with no route index,
        ' plus part or notes.
        If psm_Vars.psmSettings IsNot Nothing Then
            If psm_Vars.psmSettings.Oforml_piket_index = "Перед выражением ПК" Then
                FINAL_STR = p1 & pkBuv & CType(delta_100, String) & sd & OTP_STR
            Else
                ' In the default layout the route index goes between carets after the hundreds,
                ' for example "ПК12^A^+34.56". The index is left out when it is blank or "-1". The
                ' "Перед выражением ПК" layout puts it first without that check.
                If Not p1.Trim = "" And Not p1 = "-1" Then
                    FINAL_STR = FINAL_STR & "^" & p1 & "^" & sd & OTP_STR
                Else
                    FINAL_STR = FINAL_STR & sd & OTP_STR
                End If
            End If
        End If

        Return FINAL_STR
    End Function
    '-------------------------------------------------------------------------------------------
    ' Подсчёт других имён пикетов. С привязкой к трассе и пикетажу.
    '-------------------------------------------------------------------------------------------
    Public Shared Function OtherNamePiket(ByRef trs As Trassa, ByRef trb As Communic, ByVal Piklen As Double) As String

        OtherNamePiket = ""
        If trb IsNot Nothing And trs.IsGAZ() Then
            Dim currTrb = trb
            Dim trbBef = currTrb.GetPrevTrb(1)
            Dim trbNext = currTrb.GetNextTrb(1)

            ' For the first pipe of the route, a casing on it produces a casing-start note.
            If trbBef Is Nothing And ISPRFUT(trb) Then
                OtherNamePiket = " начало футляра ∅" & CType(trb.prFut.GetDF(), String)
            End If

            If trbBef IsNot Nothing Then
                Dim drBef As Integer = trbBef.GetProjectDia(False)
                Dim drcurr As Integer = trb.GetProjectDia(False)
                Dim otp_txt As String = SpecDia(drBef, drcurr)
                ' boolPkEq is True when the length matches the X of the current pipe's axis end,
                ' to two decimals. In that case the joint and transition notes are not written.
                Dim boolPkEq = Math.Round(Piklen, 2) = Math.Round((trb.AXE.base.x), 2)

                If Not boolPkEq Then
                    ' A change of material gives a permanent-joint note. A diameter change alone
                    ' gives a transition note. Both show SpecDia, for example 110 and 160 give
                    ' "160/110".
                    If trbBef.Mater <> trb.Mater Then
                        OtherNamePiket = " (неразъемное соединение " & otp_txt & ")"
                    Else
                        If drBef <> drcurr Then
                            OtherNamePiket = " (переход " & otp_txt & ")"
                        End If
                    End If

                End If
                'НАЧАЛО  ФУТЛЯРА И КОНЕЦ
                If Not ISPRFUT(trbBef) And ISPRFUT(trb) Then 'НАЧАЛО
                    ' A casing start, where the previous pipe has no casing and this one has, is
                    ' written only while the length is still before the end of this pipe.
                    If Piklen < trb.AXE.base.x Then
                        OtherNamePiket = " начало футляра ∅" & CType(trb.prFut.GetDF(), String)
                    End If
                End If
                ' A casing end, where the previous pipe had a casing and this one has not, takes
                ' its diameter from the previous pipe.
                If Not ISPRFUT(trb) And ISPRFUT(trbBef) Then
                    OtherNamePiket = " конец футляра ∅" & CType(trbBef.prFut.GetDF(), String)
                End If
            End If
            If ISPRFUT(trb) Then
                If Math.Round(Piklen, 2) = Math.Round((trb.AXE.base.x), 2) Then
                    OtherNamePiket = " конец футляра ∅" & CType(trb.prFut.GetDF(), String)
                End If
            End If
        End If
    End Function

    '-------------------------------------------------
    Public Shared Function ISPRFUT(ByVal trb As Communic) As Boolean
        ' True only when a casing object exists and its GetDF diameter is positive.
        If trb.prFut IsNot Nothing Then
            Return trb.prFut.GetDF() > 0
        End If
        Return False
    End Function
    '-------------------------------------------------
    Public Shared Function ISPROBOYMA(ByVal trb As Communic) As Boolean
        If trb.prOboyma IsNot Nothing Then
            ' Both dimensions of ObSize must be positive.
            Return trb.prOboyma.ObSize.x > 0 And trb.prOboyma.ObSize.y > 0
        End If
        Return False
    End Function
    '-------------------------------------------------
    Public Shared Function SpecDia(ByVal D1 As Integer, ByVal D2 As Integer) As String
        ' The larger diameter always comes first, and equal diameters are written once: (110,160)
        ' and (160,110) both give "160/110", and (110,110) gives "110".
        If D1 > D2 Then
            Return CType(D1, String) & "/" & CType(D2, String)
        ElseIf D1 = D2 Then
            Return CType(D1, String)
        Else
            Return CType(D2, String) & "/" & CType(D1, String)
        End If
    End Function
    '####################################################################################
    'Функция получения номера пикета
    '####################################################################################
    Public Shared Function get_StandartPikNum_ByLen(ByVal trs As Trassa, _
                                                    ByVal defNum As String, ByVal lenpik As Double, _
                                                    Optional ByVal isGNGGAZ As Boolean = False, _
                                                    Optional ByVal DobLen As Double = 0, _
                                                    Optional ByVal sotka As Boolean = False _
                                                    ) As String

        ' By default the index is placed between carets. The "Перед выражением ПК" setting uses
        ' the bare index in front of the prefix, and a blank or "-1" index is dropped in both
        ' layouts.
        Dim pointString As String = "^" & trs.INDEX_PIK.Trim & "^"
        Dim pkBuv As String = "ПК"
        If psm_Vars.psmSettings IsNot Nothing Then
            If psm_Vars.psmSettings.Oforml_piket_index = "Перед выражением ПК" Then
                pointString = trs.INDEX_PIK.Trim
            End If
            If psm_Vars.psmSettings.CodePage.IndexOf("1257") <> -1 Then
                pkBuv = "p"
            End If

        End If

        lenpik = lenpik + DobLen

        If trs.INDEX_PIK.Trim = "" Or trs.INDEX_PIK.Trim = "-1" Then pointString = ""
        'Водопровод. напорная канализация. Нефте и т.д.
        Try
            ' Only these three route types, or isGNGGAZ, produce a station name. Any other type,
            ' or an exception, returns defNum unchanged.
            If trs.TypeComm = "Водопровод" Or _
                trs.TypeComm = "Напорная канализация" Or _
                trs.TypeComm = "Газопровод" _
                 Or isGNGGAZ Then
                ' Truncate rounds toward zero. For example, lenpik = 1275 gives pk = 12, bkPk =
                ' 1200 and delta = 75.
                Dim pk As Integer = CInt(Math.Truncate(lenpik / 100))
                Dim bkPk As Integer = pk * 100
                Dim delta As Double = lenpik - bkPk
                Dim DeltaCm As Double = 0

                'ДЕЛТА БОЛЬШЕ 50!
                'ДЕЛТА В САНТИМЕТРАХ.
                If delta > 50 Then
                    ' When delta > 50 this gives bkPk + 100 − delta, which is 1225 for 1275.
                    ' Otherwise it gives delta rounded to one decimal. DeltaCm is used only to
                    ' decide whether to write the plus part.
                    DeltaCm = Math.Round(((bkPk + 100) - delta), 1)

                Else
                    DeltaCm = Math.Round(((bkPk + delta) - bkPk), 1)
                End If

                Dim txMetr As String = ""
                If sotka = False Then
                    ' The plus part is dropped when sotka is True or DeltaCm is below 0.1. For
                    ' 1200.04, DeltaCm is 0.0, so the result is "ПК12".
                    If DeltaCm >= 0.1 Then
                        ' The remainder is formatted with F_LEN_PR, and any dot is replaced by a
                        ' comma.
                        txMetr = "+" & Replace(Format(lenpik - (pk * 100), F_LEN_PR), ".", ",")
                    End If
                End If

                Dim NewRes As String = pkBuv & CType(pk, String) & pointString & txMetr
                If psm_Vars.psmSettings IsNot Nothing AndAlso psm_Vars.psmSettings.Oforml_piket_index = "Перед выражением ПК" Then
                    NewRes = pointString & pkBuv & CType(pk, String) & txMetr
                End If

                Return NewRes
            End If

        Catch ex As Exception

        End Try

        Return defNum
    End Function

End Class
End Namespace
