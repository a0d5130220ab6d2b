' Builds a grid index over the plan and scans along lines with it. Index_Create_Global_RegionRects
' gathers the extents of all point sets, triangle sets and network lines held in psm_Vars into one
' min/max box. The Index_SetMaxMin_* helpers each widen the shared ByRef corners in place. The box
' is then turned into cell numbers by dividing by SizeLocal, and SetRangeToLocalSpace sizes the
' LocalRange grid. INDEX_ADD_ALL_OBJECTS runs that step first and fills the grid only if it
' succeeds; psm_Get_Range_All_Plan reads the grid back into a box, and MakeTrgModelByAxe needs
' indexRange to be set before it scans anything.
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global
Imports System.Math
Imports obmevel.psm_knl.psm_User

Namespace psm_User
Partial Public Class functions
    ''' <summary>
    ''' Moves along ln from its start toward ln.base in H_scan steps, looking up nearby pikets and
    ''' the next triangle at each sample point. LenCrPnt is the distance along ln already covered.
    ''' NextTrg is ByRef, so the last triangle found goes back to the caller.
    ''' </summary>
    Public Shared Sub MakeTrgModelByAxe(ByVal ln As piket, ByVal H_scan As Integer, ByRef NextTrg As piket, ByVal onlyNode As Boolean)
        Dim p As piket = ln.Copy(True)
        Dim allIn As Boolean = False
        Dim LenCrPnt As Double = 0

        ' indexRange is only set by Index_Create_Global_RegionRects; until then nothing is scanned
        ' and NextTrg comes back unchanged.
        If psm_Vars.indexRange Is Nothing Then Exit Sub

        If Not NextTrg Is Nothing Then
            ' The triangle passed in already holds both ends of the line, so there is nothing left
            ' to find.
            If NextTrg.InTreang(ln) And NextTrg.InTreang(ln.base) Then Exit Sub

            ' Resumes just past the last point where ln crosses the given triangle; a crossing 30
            ' along the line with H_scan 5 starts the scan at 35.
            Dim lastcr As piket = GetLastCrossPnt(ln, NextTrg)
            If Not lastcr Is Nothing Then
                p = lastcr
                LenCrPnt = ln.Len(p) + H_scan
                p = ln.PiketByLen(LenCrPnt)
            End If
        End If

        Do
            ' Once the sample point reaches or passes the line length, the end point ln.base is
            ' used instead and this becomes the final pass.
            allIn = (p.Len(ln) >= ln.Len(Nothing))
            If allIn Then p = ln.base.Copy(True)
            Dim i As Integer = 0, k As Integer = 0
            ' Up to four lookups per sample, with i passed on as the lookup try number. The loop
            ' also stops once a triangle is found or k reaches 2. After k first becomes 1,
            ' NextFindTrg gets True as its second argument.
            Do
                Dim NextTrg_ As piket = Nothing
                CurrentPikets = index_get_Local_Pikets(p, i)
                NextTrg = NextFindTrg(p, k = 1, NextTrg_)
                i += 1
                ' k counts tries where NextFindTrg set its ByRef result or returned a different
                ' triangle than that result.
                If Not NextTrg_ Is Nothing Or Not NextTrg Is NextTrg_ Then k += 1
            Loop While i <> 4 And k <> 2 And NextTrg Is Nothing

            If Not NextTrg Is Nothing Then
                Dim np As piket = GetLastCrossPnt(ln, NextTrg)
                If Not np Is Nothing Then
                    ' Keeps the farther of the current position and the new triangle's last
                    ' crossing, so the scan never moves backward along ln.
                    If ln.Len(np) > LenCrPnt Then LenCrPnt = ln.Len(np)
                End If
            End If

            ' The outer loop repeats until the end-point pass is done or PntInLastTrg reports
            ' ln.base inside the last triangle found.
            LenCrPnt += H_scan
            p = ln.PiketByLen(LenCrPnt)
            ' With onlyNode the next pass goes straight to the end point.
            If (onlyNode) Then p = ln.base

        Loop While Not allIn And Not PntInLastTrg(ln.base, NextTrg)
    End Sub
    ''' <summary>
    ''' Finds the drawing entity whose handle is the piket's ID and returns True when Str_FindSubStr
    ''' matches "_PSM_GORIZONTALI" in its layer name. If no entity is found, the result is False.
    ''' </summary>
    Public Shared Function isPiketAdd(ByVal p As piket) As Boolean
        Dim ent As Object = psm_acad_Global.ObjAcfNet.acadnet_Primitive_GetByHandle(p.ID)
        If Not ent Is Nothing Then
            If psm_function_system.Str_FindSubStr(ent.Layer, "_PSM_GORIZONTALI", True, 3) Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Box around all filled grid cells. Each cell adds its corner pos and pos plus SizeLocal, so
    ''' the max corner covers the far edge of the last cell. If every cell is empty, MinP stays at
    ''' Double.MaxValue and MaxP at Double.MinValue. Any exception, such as an unallocated
    ''' LocalRange, gives a fixed 10 by 10 box at the origin.
    ''' </summary>
    Public Shared Function psm_Get_Range_All_Plan() As psm_Kernel.piket
        Try
            Dim MinP As New piket(Double.MaxValue, Double.MaxValue, Nothing, Nothing, Nothing, Nothing, "", False)
            Dim MaxP As New piket(Double.MinValue, Double.MinValue, Nothing, Nothing, Nothing, Nothing, "", False)
            For i As Integer = 0 To UBound(psm_Vars.LocalRange, 1)
                For k As Integer = 0 To UBound(psm_Vars.LocalRange, 2)
                    If Not psm_Vars.LocalRange(i, k) Is Nothing Then
                        MinP.x = Min(MinP.x, psm_Vars.LocalRange(i, k).pos.x)
                        MinP.y = Min(MinP.y, psm_Vars.LocalRange(i, k).pos.y)

                        MaxP.x = Max(MaxP.x, psm_Vars.LocalRange(i, k).pos.x + psm_Vars.SizeLocal)
                        MaxP.y = Max(MaxP.y, psm_Vars.LocalRange(i, k).pos.y + psm_Vars.SizeLocal)
                    End If
                Next k
            Next i
            psm_Get_Range_All_Plan = MakeLine(MinP, MaxP)
        Catch ex As Exception
            psm_Get_Range_All_Plan = MakeLine(New piket(0, 0, Nothing, Nothing, Nothing, Nothing, "", False), New piket(10, 10, Nothing, Nothing, Nothing, Nothing, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Widens minp and maxp in place to cover every point, so minp must start high and maxp low. An
    ''' empty collection leaves both unchanged.
    ''' </summary>
    Public Shared Sub Index_SetMaxMin_Piket(ByVal pks As arrPikets, ByRef minp As psm_Kernel.piket, ByRef maxp As psm_Kernel.piket)
        With pks
            For i As Integer = 0 To pks.Count - 1
                minp.x = Min(minp.x, .Item(i).x)
                minp.y = Min(minp.y, .Item(i).y)
                maxp.x = Max(maxp.x, .Item(i).x)
                maxp.y = Max(maxp.y, .Item(i).y)
            Next
        End With
    End Sub
    ''' <summary>
    ''' Uses each figure's ClientRect(1): its own x, y is the low corner and its base is the high
    ''' corner.
    ''' </summary>
    Public Shared Sub Index_SetMaxMin_Figure(ByVal figures As arrPikets, ByRef minp As psm_Kernel.piket, ByRef maxp As psm_Kernel.piket)
        For i As Integer = 0 To figures.Count - 1
            Dim r As piket = figures.Item(i).ClientRect(1)
            minp.x = Min(minp.x, r.x)
            minp.y = Min(minp.y, r.y)
            maxp.x = Max(maxp.x, r.base.x)
            maxp.y = Max(maxp.y, r.base.y)
        Next
    End Sub
    Public Shared Sub Index_SetMaxMin_ExLine(ByVal eLines As Communics, ByRef minp As psm_Kernel.piket, ByRef maxp As psm_Kernel.piket)
        For i As Integer = 0 To eLines.Count - 1
            ' Existing lines are measured by the rectangle of their AXE.
            Dim r As piket = eLines.Item(i).AXE.ClientRect(1)
            minp.x = Min(minp.x, r.x)
            minp.y = Min(minp.y, r.y)
            maxp.x = Max(maxp.x, r.base.x)
            maxp.y = Max(maxp.y, r.base.y)
        Next
    End Sub
    ''' <summary>
    ''' Widens the box by each line's PlanSegment rectangle and also checks how far the lines are
    ''' spread. The first line is the reference, and any line whose low corner is more than 16000
    ''' from it in x or y causes a message. Only the first such distant line is named, because
    ''' be_stroka_2 is filled just once.
    ''' </summary>
    Public Shared Sub Index_SetMaxMin_PrLine(ByVal pLines As Communics, ByRef minp As psm_Kernel.piket, ByRef maxp As psm_Kernel.piket)
        If pLines Is Nothing Then Exit Sub
        Dim ln_find As piket = Nothing, be_stroka As String = ""
        ' If the list is empty or the first line lacks data, ln_find stays Nothing, the distance
        ' check is skipped and the message header stays empty.
        Try
            ln_find = pLines(0).AXE.PlanSegment.ClientRect(1)
            If Not pLines(0).MyTrassa Is Nothing Then
                Dim FILE As String = pLines(0).MyTrassa.PublicFile.Trim.Replace("нет данных", "")
                ' An empty file name, after removing the placeholder text, falls back to the
                ' solution name.
                FILE = IIf(FILE <> "", FILE, pLines(0).MyTrassa.SolutionName)
                be_stroka = "1) " + FILE + vbCrLf + " и " + vbCrLf + "2)"
            End If
        Catch ex As Exception
        End Try

        Dim STR_FIND As String = "Ошибка 107: Расстояние между сетями более 16000 метров " + vbCrLf + "Проверьте файлы проектные решения:" + vbCrLf
        Dim be_stroka_2 As String = ""
        For Each al As psm_Kernel.Communic In pLines
            Dim ln As piket = al.AXE.PlanSegment.ClientRect(1)
            minp.x = Min(minp.x, ln.x) : minp.y = Min(minp.y, ln.y)
            maxp.x = Max(maxp.x, ln.base.x) : maxp.y = Max(maxp.y, ln.base.y)
            If Not ln_find Is Nothing Then
                If Abs(ln.x - ln_find.x) > 16000 Or Abs(ln.y - ln_find.y) > 16000 Then
                    If Not al.MyTrassa Is Nothing And be_stroka_2 = "" Then
                        If al.MyTrassa.PublicFile.Trim.Replace("нет данных", "") <> "" Then
                            be_stroka_2 = be_stroka_2 + al.MyTrassa.PublicFile + vbCrLf
                        Else
                            be_stroka_2 = be_stroka_2 + al.MyTrassa.SolutionName + vbCrLf
                        End If
                    End If
                End If
            End If
        Next
        If be_stroka_2 <> "" Then
            psm_function_system.psm_Msg_Box(STR_FIND + be_stroka + be_stroka_2, MsgBoxStyle.OkOnly, "ПС Профиль")
        End If
    End Sub
    ''' <summary>
    ''' min and max are cell numbers. ReDim bounds are inclusive, so min.x 3 and max.x 7 give bux 5
    ''' and indices 0 to 5. A negative span leaves the function without setting a value, so it
    ''' returns False.
    ''' </summary>
    Public Shared Function SetRangeToLocalSpace(ByRef RetLocal As psm_Global.LocalRect(,), ByVal min As piket, ByVal max As piket) As Boolean
        Dim bux As Integer = CInt(max.x - min.x + 1)
        Dim buy As Integer = CInt(max.y - min.y + 1)

        If bux < 0 Or buy < 0 Then Exit Function

        Try
            ReDim RetLocal(bux, buy)

            Return True
        Catch ex As Exception
            ' If allocation fails, draws a closed outline through the four min/max corners on the
            ' _PSM_ERROR layer. It then reports the size as cells times SizeLocal divided by 1000.
            Dim px As New piket(min.x, min.y, Nothing, Nothing, Nothing, Nothing, "", False) : px.Add(New piket(min.x, max.y, Nothing, Nothing, Nothing, Nothing, "", False))
            px.Add(New piket(max.x, max.y, Nothing, Nothing, Nothing, Nothing, "", False)) : px.Add(New piket(max.x, min.y, Nothing, Nothing, Nothing, Nothing, "", False))
            psm_acad_Global.ObjAcfNet.acadnet_add_polyLine2d(px, True, False, "", "_PSM_ERROR", 1)
            psm_function_system.psm_Msg_Box("Область распределдения больше допустимой " + vbCrLf + "и составляет " + Round(bux * psm_Vars.SizeLocal / 1000, 2).ToString + " х " + Round(buy * psm_Vars.SizeLocal / 1000, 2).ToString + "км.", MsgBoxStyle.OkOnly, "ПС Профиль")
            Return False
        End Try
    End Function
    Public Shared Function Index_Create_Global_RegionRects() As Boolean
        ' Starts the box at near-Integer extremes so the first object found replaces both corners.
        Dim minp As New piket(2147483646, 2147483646, Nothing, Nothing, Nothing, Nothing, "", False)
        Dim maxp As New piket(-2147483647, -2147483647, Nothing, Nothing, Nothing, Nothing, "", False)
        Index_SetMaxMin_Piket(psm_Vars.mggtPiketsAll, minp, maxp)
        Index_SetMaxMin_Piket(psm_Vars.RedPiketsAll, minp, maxp)
        ' vPrPikets may be Nothing and is then left out.
        If Not psm_Vars.vPrPikets Is Nothing Then Index_SetMaxMin_Piket(psm_Vars.vPrPikets, minp, maxp)
        Index_SetMaxMin_Figure(psm_Vars.Treangles, minp, maxp)
        Index_SetMaxMin_Figure(psm_Vars.RedTreangles, minp, maxp)
        Index_SetMaxMin_Figure(psm_Vars.GEO_Treangles_, minp, maxp)
        Index_SetMaxMin_Figure(psm_Vars.INJ_Treangles, minp, maxp)
        Index_SetMaxMin_ExLine(psm_Vars.ExComms, minp, maxp)
        Index_SetMaxMin_PrLine(psm_Vars.PrComms, minp, maxp)
        Index_SetMaxMin_PrLine(psm_Vars.SvComms, minp, maxp)
        Dim locR As Integer = psm_Vars.SizeLocal
        Try
            ' Floor maps coordinates to cell numbers. With SizeLocal 100, minp.x 250 and maxp.x
            ' 1020 give cells 2 and 10. SizeRange keeps the unfloored span, here 7.7.
            Dim br As New piket(Math.Floor(minp.x / locR), Math.Floor(minp.y / locR), Nothing, Nothing, Nothing, Nothing, "", False)
            Dim TR As New piket(Math.Floor(maxp.x / locR), Math.Floor(maxp.y / locR), Nothing, Nothing, Nothing, Nothing, "", False)
            psm_Vars.indexRange = New piket(br.x, br.y, Nothing, Nothing, TR, Nothing, "", False)
            psm_Vars.SizeRange = New piket((maxp.x - minp.x) / locR, (maxp.y - minp.y) / locR, Nothing, Nothing, Nothing, Nothing, "", False)
            If SetRangeToLocalSpace(psm_Vars.LocalRange, br, TR) = False Then Return False
        Catch ex As Exception
            Return False
        End Try
        ' GlobalRect is set only once the grid has been allocated.
        psm_Vars.GlobalRect = New piket(minp.x, minp.y, Nothing, Nothing, maxp, Nothing, "", False)
        Return True
    End Function
    ''' <summary>
    ''' Builds the grid first and stops if that fails. With onlyPrTrassaLocaL, only PrComms are
    ''' added. Otherwise every collection is added with its own integer code, and all of them share
    ''' res.
    ''' </summary>
    Public Shared Sub INDEX_ADD_ALL_OBJECTS(ByVal onlyPrTrassaLocaL As Boolean)
        Dim tmr1 As Date = Now
        Try
            If Not Index_Create_Global_RegionRects() Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try
        Dim res As Boolean = False
        If (onlyPrTrassaLocaL) Then
            index_Add_AnyComm_LocalSpace(psm_Vars.PrComms, 2, True, res)
        Else
            Try
                index_Add_Piket_LocalSpace(psm_Vars.mggtPiketsAll, 2, res)
                index_Add_Piket_LocalSpace(psm_Vars.RedPiketsAll, 1, res)
                index_Add_Treang_LocalSpace(psm_Vars.Treangles, 0, res)
                index_Add_Treang_LocalSpace(psm_Vars.RedTreangles, 1, res)
                index_Add_Treang_LocalSpace(psm_Vars.GEO_Treangles_, 2, res)
                index_Add_Treang_LocalSpace(psm_Vars.INJ_Treangles, 3, res)
                index_Add_AnyComm_LocalSpace(psm_Vars.ExComms, 1, True, res)
                index_Add_AnyComm_LocalSpace(psm_Vars.PrComms, 2, True, res)
                index_Add_AnyComm_LocalSpace(psm_Vars.SvComms, 3, True, res)
                If Not (psm_Vars.vPrPikets Is Nothing) Then
                    index_Add_Piket_LocalSpace(psm_Vars.vPrPikets, 3, res)
                End If
            Catch ex As Exception
                psm_function_system.psm_Msg_Box("Ошибка при индексировании объектов:" + vbCrLf + ex.Message, MsgBoxStyle.OkOnly, "ПС Профиль")
            End Try
        End If
        If Not psm_acad_Global.Fmain_ Is Nothing Then psm_acad_Global.Fmain_.ResetProgress()
        Dim Coment As Boolean = False
        If Coment Then
            Dim br As String = "Индексирование:" + vbCrLf _
                + " 1. натурные отметки - " + psm_Vars.mggtPiketsAll.Count.ToString + vbCrLf _
                + " 2. треугольники - " + psm_Vars.Treangles.Count.ToString + vbCrLf _
                + " 3. треугольники планировки - " + psm_Vars.RedTreangles.Count.ToString + vbCrLf _
                + " 4. сущ. участки сетей - " + psm_Vars.ExComms.Count.ToString + vbCrLf _
                + " 5. пр. участки сетей - " + psm_Vars.PrComms.Count.ToString + vbCrLf _
                + " 6. пр. участки сетей с сервера - " + psm_Vars.SvComms.Count.ToString + vbCrLf _
                + " 7. выноски характерных точек - " + psm_Vars.vPrPikets.Count.ToString + vbCrLf _
                + " начало индексирования:" + CStr(tmr1) + vbCrLf _
                + " конец индексирования:" + Now.ToString
            psm_function_system.psm_Msg_Box(br, MsgBoxStyle.OkOnly, "ПС Профиль")
        End If
    End Sub
End Class
End Namespace
