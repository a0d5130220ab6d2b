' Works out pipe-crossing geometry for a route and draws it on a profile: bottom clearance chosen
' from pipe diameters, the lowest elevation of same-type crossings meeting a pipe end, names for
' pipe axis points, and the casing or concrete-shell drawings. COLODS_DEFAULT_CALC and
' COMM_DRAW_ALL_VALLEVO walk Trubs in order, pairing each pipe with the one before it (Nothing for
' the first). Each pipe is handled at its start with psm_Connect_getMinValH from that start; the
' last pipe also gets a second call for its base end with the right-side minimum. Shared state
' read here includes Trubs, Pereses, HarPnts, cols, ms and TypeComm.
Imports obmevel.psm_knl.psm_Global.psm_Vars

Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase

    ''' <summary>
    ''' Returns the given value as it is.
    ''' </summary>
    Private Function CopyInt(ByVal I As Integer) As Integer
        CopyInt = I
    End Function

    ''' <summary>
    ''' Positive cZazor wins and is divided by 1000; otherwise the larger project diameter of the
    ''' two pipes picks a base clearance plus half that diameter divided by 1000. Examples: 400
    ''' gives 0.25+0.2=0.45; 550 gives 0.3+0.275=0.575; 600 gives 0.35+0.3=0.65; both pipes Nothing
    ''' gives 0.25.
    ''' </summary>
    Public Function SelectOtstupDno(ByVal trb1 As Communic, ByVal trb2 As Communic, ByVal colData As DataColdec) As Double
        If colData.cZazor > 0 Then Return colData.cZazor / 1000

        ' A missing pipe contributes 0, so the other pipe's diameter decides alone.
        Dim DiaProj As Integer = 0
        If trb1 Is Nothing = False Then DiaProj = trb1.GetProjectDia()
        If trb2 Is Nothing = False Then DiaProj = Math.Max(DiaProj, trb2.GetProjectDia())

        ' Diameters from 500 up to 599 fall to the middle band with base 0.3.
        If DiaProj < 500 Then
            SelectOtstupDno = 0.25 + DiaProj / 2000
        ElseIf DiaProj >= 600 Then
            SelectOtstupDno = 0.35 + DiaProj / 2000
        Else
            SelectOtstupDno = 0.3 + DiaProj / 2000
        End If
    End Function

    ''' <summary>
    ''' Empty Trubs draws nothing; a single pipe is drawn twice with no previous pipe, once for the
    ''' start and once with the flag True for the base end.
    ''' </summary>
    Public Sub COMM_DRAW_ALL_VALLEVO(ByRef gr As Graphics, ByRef pn As Pen, ByVal RealPnt As piket)
        Dim I As Integer
        For I = 0 To Trubs.Count - 1
            Dim trb1 As Communic = Nothing
            If I > 0 Then trb1 = Trubs.Item(I - 1)
            Dim minH As Double = psm_Connect_getMinValH(Trubs.Item(I))
            VALLEVO_ONE_DRAW(Trubs.Item(I), trb1, False, gr, pn, minH, RealPnt)

            If I = Trubs.Count - 1 Then
                minH = psm_Connect_getMinValH(Trubs.Item(I), True)
                VALLEVO_ONE_DRAW(Trubs.Item(I), trb1, True, gr, pn, minH, RealPnt)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Clears cols, then names pipe axis points from matching HarPnts, then runs the per-pipe
    ''' calculation in the same pairing order as the drawing routine.
    ''' </summary>
    Public Sub COLODS_DEFAULT_CALC(ByVal gr As Graphics, ByVal pn As Pen)
        Dim M As Double, I As Integer, ptTr As piket
        cols.Clear()
        ' ms.x scales axis x into the units of HarPnts x before comparing.
        M = ms.x

        Dim J As Integer
        For I = 0 To Trubs.Count - 1
            For J = I To HarPnts.Count - 1
                If Math.Round(HarPnts(J).x, 3) = Math.Round(Trubs.Item(I).AXE.x * M, 3) Then
                    Trubs.Item(I).AXE.Name = HarPnts(J).Name
                    Exit For
                End If
            Next
            ' Only the last pipe's base end is named, searching from one index back (from 0 when
            ' there is one pipe).
            If I = Trubs.Count - 1 Then
                Dim nStart As Integer = I
                If I > 0 Then nStart = I - 1
                For J = nStart To HarPnts.Count - 1
                    If Math.Round(HarPnts(J).x, 3) = Math.Round(Trubs.Item(I).AXE.base.x * M, 3) Then
                        Trubs.Item(I).AXE.base.Name = HarPnts(J).Name
                        Exit For
                    End If
                Next
            End If
        Next

        For I = 0 To Trubs.Count - 1
            Dim trb1 As Communic = Nothing
            If I > 0 Then trb1 = Trubs.Item(I - 1)

            Dim minH As Double = psm_Connect_getMinValH(Trubs.Item(I))
            VALLEVO_ONE_CALC(Trubs.Item(I), trb1, False, minH, True, gr, pn)

            If I = Trubs.Count - 1 Then
                minH = psm_Connect_getMinValH(Trubs.Item(I), True)
                VALLEVO_ONE_CALC(Trubs.Item(I), trb1, True, minH, True, gr, pn)
            End If
        Next
    End Sub

    ''' <summary>
    ''' находим минимальное значение ВХОДЯЩЕЙ в trb трубы
    ''' </summary>
    Public Function psm_Connect_getMinValH(ByVal trb As Communic, Optional ByVal right As Boolean = False) As Double
        'находим ВХОДЯЩИЕ точки в trb
        Dim ARR() As Double = Nothing
        Dim cnt As Integer = 0
        ' A Nothing plan segment makes every comparison throw inside the Try, so the result
        ' becomes HErrVAl.
        Dim pntA As piket = trb.AXE.PlanSegment

        ' Only crossings whose route has the same TypeComm count. The start point of the crossing
        ' is tested before its base, so each crossing adds at most one elevation.
        For k = 0 To Me.Pereses.Count - 1
            Dim trb2 As Communic = Me.Pereses.Item(k)
            Dim round0 As Integer = 3
            Try
                If trb2.MyTrassa Is Nothing = False Then
                    If trb2.MyTrassa.TypeComm = Me.TypeComm Then
                        Dim pTr2 As piket = trb2.AXE.PlanSegment

                        ' Skips to the next crossing when it has no plan segment.
                        If pTr2 Is Nothing Then GoTo ee

                        ' right compares against this pipe's base point instead of its start; plan
                        ' points match in 2D rounded to 3 digits.
                        If right Then
                            If pntA.base.PntEqual2D(pTr2, round0) Then
                                ReDim Preserve ARR(cnt)
                                ARR(cnt) = trb2.AXE.H1.H
                                cnt += 1
                            ElseIf pntA.base.PntEqual2D(pTr2.base, round0) Then
                                ReDim Preserve ARR(cnt)
                                ARR(cnt) = trb2.AXE.base.H1.H
                                cnt += 1
                            End If
                        Else
                            If pntA.PntEqual2D(pTr2, round0) Then
                                ReDim Preserve ARR(cnt)
                                ARR(cnt) = trb2.AXE.H1.H
                                cnt += 1
                            ElseIf pntA.PntEqual2D(pTr2.base, round0) Then
                                ReDim Preserve ARR(cnt)
                                ARR(cnt) = trb2.AXE.base.H1.H
                                cnt += 1
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
ee:
        Next
        'findMinH
        Dim minVal As Double = Double.MaxValue
        If ARR Is Nothing = False Then
            Dim I As Integer
            For I = 0 To ARR.Length - 1
                minVal = Math.Min(minVal, ARR(I))
            Next
        End If

        ' No matching crossing leaves minVal at Double.MaxValue, so the error value is returned
        ' instead of a height.
        If minVal = Double.MaxValue Then
            Return psm_function_system.HErrVAl()
        Else
            Return minVal
        End If
    End Function

    ''' <summary>
    ''' Point is a structure passed ByVal, so the caller's point is unchanged; the shifted copy is
    ''' returned.
    ''' </summary>
    Public Function OffX(ByVal p As Point, ByVal dx As Integer) As Point
        p.X += dx
        Dim pnt As New Point(p.X, p.Y)
        Return pnt
    End Function

    ''' <summary>
    ''' Without concrete, draws the casing prFut as two parallel lines at plus and minus half its
    ''' diameter around the pipe elevation at the casing ends. Pressure types also get spacer marks.
    ''' With concrete, draws the prOboyma shell as hatched bands.
    ''' </summary>
    Public Sub Draw_futlar(ByVal trb As Communic, ByVal rm As Double, ByVal ky As Double, ByVal kx As Double, ByVal m As Double, ByVal gr As Graphics, ByVal basePnt As Point, ByVal xt1 As Double, ByVal xt2 As Double, ByVal leftlen As Double, ByVal RightLen As Double, ByVal pFut As Pen, ByVal WithBeton As Boolean)
        Dim futl As psmFutlar = Nothing
        If WithBeton Then
            futl = trb.prOboyma
        Else
            futl = trb.prFut
        End If
        ' No casing or shell object means nothing is drawn.
        If futl Is Nothing Then Exit Sub
        Dim fDF As Double = 0
        If WithBeton Then
            ' Shell size is multiplied by 1000 so it is checked in the same units as GetDF.
            fDF = futl.ObSize.y * 1000
        Else
            fDF = futl.GetDF
        End If
        If fDF <= 0 Then Exit Sub

        If WithBeton = False Then
            ' Half the casing width in pixels; e.g. fDF 1000, m 1, ky 10 gives 5.
            Dim dist As Double = fDF / 2000 * m * ky

            Dim leftT As Integer = 0
            Dim rightT As Integer = 0
            Dim leftT2 As Integer = 0
            Dim rightT2 As Integer = 0

            ' Assigning to Integer rounds these offsets to the nearest pixel.
            leftT = futl.LY / 1000 * m * ky
            rightT = futl.RY / 1000 * m * ky

            ' For non-gravity lines the left inset adds RightLen and the right one adds leftlen,
            ' matching the x positions used for oph_left and oph_right below.
            If Me.IsSamotek() Then
                leftT2 = futl.LX / 1000 * kx
            Else
                leftT2 = RightLen * kx + futl.LX / 1000 * kx
            End If
            If Me.IsSamotek() Then
                rightT2 = futl.RX / 1000 * kx
            Else
                rightT2 = leftlen * kx + futl.RX / 1000 * kx
            End If

            ' Pipe elevations at both casing ends, sampled along the axis and scaled to pixels.
            Dim oph_left As Double = trb.AXE.pGetCurrentH(trb.AXE.x + RightLen + futl.LX / 1000).H1.H * m * ky
            Dim oph_right As Double = trb.AXE.pGetCurrentH(trb.AXE.base.x - leftlen - futl.RX / 1000).H1.H * m * ky

            Dim r As Double = 0.2 * m

            ' Only these three TypeComm strings take the branch that also draws spacers.
            Dim rChecked As Boolean = (TypeComm = "Газопровод") Or (TypeComm = "Водопровод") Or (TypeComm = "Напорная канализация")
            Dim ptr(4) As Point, ptr2(4) As Point


            If rChecked Then
                Dim x1 As Double = xt1 + leftT2
                Dim x2 As Double = xt2 - rightT2

                ' Screen Y grows downward, so elevation and offsets are subtracted from basePnt.Y;
                ' pt1/pt2 are the left edges, pt3/pt4 the right.
                Dim pt1 As New Point(xt1 + leftT2, basePnt.Y - oph_left - dist - leftT)
                Dim pt2 As New Point(xt1 + leftT2, basePnt.Y - oph_left + dist - leftT)
                Dim pt3 As New Point(xt2 - rightT2, basePnt.Y - oph_right - dist - rightT)
                Dim pt4 As New Point(xt2 - rightT2, basePnt.Y - oph_right + dist - rightT)
                gr.DrawLine(pFut, pt1, pt3)
                gr.DrawLine(pFut, pt2, pt4)

                ' The GOST style draws short outward ticks of length r at each corner; otherwise
                ' the casing ends are closed with vertical lines.
                If psmSettings.Oforml_STYLE_PERES = "По ГОСТ 21.704-2011" Then
                    Dim pt1_ As New Point(pt1.X, pt1.Y - r)
                    Dim pt2_ As New Point(pt2.X, pt2.Y + r)
                    Dim pt3_ As New Point(pt3.X, pt3.Y - r)
                    Dim pt4_ As New Point(pt4.X, pt4.Y + r)

                    gr.DrawLine(pFut, pt1, pt1_)
                    gr.DrawLine(pFut, pt2, pt2_)
                    gr.DrawLine(pFut, pt3, pt3_)
                    gr.DrawLine(pFut, pt4, pt4_)
                Else
                    gr.DrawLine(pFut, pt1, pt2)
                    gr.DrawLine(pFut, pt3, pt4)
                End If
                ptr(0) = New Point(pt1.X, pt1.Y)
                ptr(1) = New Point(pt3.X, pt3.Y)

                ptr(2) = New Point(pt1.X, oph_left)
                ptr(3) = New Point(pt1.X, oph_right)


                ' Casing length in pixels and in metres, used to centre the spacer row.
                Dim df_X As Double = Math.Abs(x1 - x2)
                Dim df_X_m As Double = Math.Abs(x1 - x2) / kx

                Dim okSamo As Boolean = True
                ' Spacers are skipped when their spacing is longer than the casing span left after
                ' both insets.
                If trb.prFut.LenSpace / 1000 > trb.Dist - (trb.prFut.LX + trb.prFut.RX) / 1000 Then okSamo = False

                Dim dxx As Double = trb.prFut.LenSpace / 1000 * kx
                Dim dxx2 As Double = trb.prFut.LenSpace / 1000

                If dxx > 0 And okSamo Then
                    ' Count is rounded and 1 is raised to 2. Example: 250 px over 100 px spacing
                    ' gives CInt(2.5)=2, row width 100, start x1+75.
                    Dim SAMO_CNT As Integer = CInt(df_X / dxx)
                    If SAMO_CNT > 0 Then
                        If SAMO_CNT = 1 Then SAMO_CNT = 2

                        Dim l1 As Double = (SAMO_CNT - 1) * dxx
                        Dim l2 As Double = (SAMO_CNT - 1) * dxx2

                        ' Centres the spacer row inside the casing, in pixels for drawing and in
                        ' metres for the elevation lookup.
                        Dim LNewStart As Double = x1 + (df_X - l1) / 2
                        Dim LNewStart_m = (df_X_m - l2) / 2

                        Dim I As Integer
                        For I = 0 To SAMO_CNT - 1
                            ' Each spacer's metre position is used to read the pipe elevation
                            ' under it.
                            Dim X_SAMO_DX As Double = trb.AXE.x + RightLen + futl.LX / 1000 + CInt(I * trb.prFut.LenSpace) / 1000 + LNewStart_m

                            Dim H_SAMO_DX As Double = trb.AXE.pGetCurrentH(X_SAMO_DX).H1.H * m * ky
                            Dim pt11 As New Point(LNewStart + I * dxx, basePnt.Y - H_SAMO_DX - dist - leftT)
                            Dim pt22 As New Point(LNewStart + I * dxx, basePnt.Y - H_SAMO_DX + dist - leftT)


                            If I = 0 Then
                                gr.DrawLine(New Pen(Drawing.Color.Orange, 2), OffX(pt11, 4), OffX(pt22, 4))
                                If psm_acad_Global.Fmain_ IsNot Nothing Then gr.DrawString((SAMO_CNT + 2).ToString & "сп.", psm_acad_Global.Fmain_.Font, Brushes.Black, CType(pt11, PointF))
                            End If
                            gr.DrawLine(New Pen(Drawing.Color.Orange, 2), pt11, pt22)
                            If I = SAMO_CNT - 1 Then
                                gr.DrawLine(New Pen(Drawing.Color.Orange, 2), OffX(pt11, -4), OffX(pt22, -4))
                            End If
                        Next
                    End If
                End If
            Else
                ' m1 flips the rm shift for isSlabotochka lines; -1.0 becomes -1 as Integer.
                Dim m1 As Integer = 1
                If Me.isSlabotochka() Then m1 = -1.0

                Dim pt1 As New Point(xt1 + leftT2, basePnt.Y - oph_left - dist - leftT - m1 * rm)
                Dim pt2 As New Point(xt1 + leftT2, basePnt.Y - oph_left + dist - leftT - m1 * rm)
                Dim pt3 As New Point(xt2 - rightT2, basePnt.Y - oph_right - dist - rightT - m1 * rm)
                Dim pt4 As New Point(xt2 - rightT2, basePnt.Y - oph_right + dist - rightT - m1 * rm)
                gr.DrawLine(pFut, pt1, pt3)
                gr.DrawLine(pFut, pt2, pt4)

                If psmSettings.Oforml_STYLE_PERES = "По ГОСТ 21.704-2011" Then
                    Dim pt1_ As New Point(pt1.X, pt1.Y - r)
                    Dim pt2_ As New Point(pt2.X, pt2.Y + r)
                    Dim pt3_ As New Point(pt3.X, pt3.Y - r)
                    Dim pt4_ As New Point(pt4.X, pt4.Y + r)
                    gr.DrawLine(pFut, pt1, pt1_)
                    gr.DrawLine(pFut, pt2, pt2_)
                    gr.DrawLine(pFut, pt3, pt3_)
                    gr.DrawLine(pFut, pt4, pt4_)
                Else
                    gr.DrawLine(pFut, pt1, pt2)
                    gr.DrawLine(pFut, pt3, pt4)
                End If
            End If
        Else
            Dim samot_dia = 0.0
            ' For gravity lines half the pipe diameter is added to the elevation.
            If IsSamotek() Then samot_dia = trb.GetProjectDia() / 2000 '//каллектора
            If WithBeton Then
                ' Only x is scaled by ms.x; y uses ky alone.
                Dim RealPnt As Double = ms.x

                Dim x1 As Double = trb.AXE.x + RightLen + futl.LX / 1000
                Dim x2 As Double = trb.AXE.base.x - leftlen - futl.RX / 1000

                Dim dist As Double = trb.GetProjectDia() / 2000 * ky
                Dim y1_left As Double = (trb.AXE.pGetCurrentH(x1).H1.H + samot_dia) * ky
                Dim y2_right As Double = (trb.AXE.pGetCurrentH(x2).H1.H + samot_dia) * ky

                Dim df1 As Double = futl.LY / 1000 * ky
                Dim df2 As Double = futl.RY / 1000 * ky

                ' dd is the shell's outer edge measured from the axis; dist is the pipe's outer
                ' radius.
                Dim dd = (futl.ObSize.y + futl.LY / 1000) / 2 * ky

                ' The drawing calls belong to Fmain_, so nothing is drawn without it.
                If psm_acad_Global.Fmain_ IsNot Nothing Then
                    x1 *= RealPnt
                    x2 *= RealPnt

                    For I As Integer = -1 To 1 Step 2
                        Dim prr As New piket(x1, y1_left + I * dd)
                        prr.Add(New piket(x1, y1_left + I * dist))
                        prr.Add(New piket(x2, y2_right + I * dist))
                        prr.Add(New piket(x2, y2_right + I * dd))

                        psm_acad_Global.Fmain_._DrawStrihovkaPolygon(prr, Drawing2D.HatchStyle.BackwardDiagonal, gr, 0, False, False)
                        psm_acad_Global.Fmain_._DrawPolyLine(prr, 0, gr, True, , False)
                    Next

                    ' A negative LY adds a strip of height |LY|/1000*ky beyond the lower edge,
                    ' with a denser hatch.
                    If futl.LY < 0 Then
                        Dim df11 As Double = futl.LY / 1000 * ky
                        Dim prr As New piket(x1, y1_left - dd)
                        prr.Add(New piket(x1, y1_left - dd + df11))
                        prr.Add(New piket(x2, y2_right - dd + df11))
                        prr.Add(New piket(x2, y2_right - dd))

                        psm_acad_Global.Fmain_._DrawStrihovkaPolygon(prr, Drawing2D.HatchStyle.DarkDownwardDiagonal, gr, 0, False, False)
                        psm_acad_Global.Fmain_._DrawPolyLine(prr, 0, gr, True, , False)
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' проверяет выделение коллекторов
    ''' </summary>
    Public Function IsAnySelected() As Boolean
        ' Stops at the first selected pipe; empty Trubs gives False.
        Dim E As Communic
        For Each E In Trubs
            If E.Selected = True Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Возвращает индексы выделенных коллекторов
    ''' </summary>
    Public Function getSelectIndexesTrb() As Integer()
        ' Indices come out in ascending order; the result is Nothing, not an empty array, when
        ' nothing is selected or an error occurs, so callers must check for Nothing.
        Try
            Dim ArrI() As Integer = Nothing
            Dim cnter As Integer = 0
            Dim I As Integer
            For I = 0 To Trubs.Count - 1
                Dim E As Communic = Trubs(I)
                If E.Selected = True Then
                    ReDim Preserve ArrI(cnter)
                    ArrI(cnter) = I
                    cnter += 1
                End If
            Next
            Return ArrI
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
End Namespace
