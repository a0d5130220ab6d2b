' Draws the profile of a bored line for a route and works out the geometry of its vertical pipe
' connections and paired tee branches. GNB_DRAW turns the route's control points into screen space
' as screen = basePnt + (x·m·kx, −y·m·ky). It draws each segment as a three-line band with slope
' and radius labels, plus a marker and a highlight for the selected point. The two vertical-pipe
' routines turn pipe axis heights into wall end points and add them to a shared GraphicsPath.
' PPU_troynik_OTV_CALC_AND_FIND pairs matching tee records and passes each pair to
' Set_trubs_MasterAndSlave_for_troynik_otv_ppu, which attaches the pipe found at the pair's
' midpoint.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Xml.Serialization

Namespace psm_Kernel
    Partial Public Class Trassa
        Inherits sys_filter_propertyBase

#Region "Рисование диаметра ГНБ"
        ''' <summary>
        ''' Draws the control-point polyline of this route onto gr. Each point maps to the screen as
        ''' (basePnt.X + x·m·kx, basePnt.Y − y·m·ky), so larger heights appear higher. Example:
        ''' basePnt (100,500), point (10,2), m=5, kx=1, ky=2 gives (150,480).
        ''' </summary>
        Public Sub GNB_DRAW(ByVal gr As Graphics, ByVal basePnt As Point, ByVal m As Double)
            ' The axis factors come from the active route held in the global variables, not from
            ' Me, so every route drawn is scaled like the active one.
            Dim kx As Double = psm_Global.psm_Vars.ActiveTrassa.ms.x
            Dim ky As Double = psm_Global.psm_Vars.ActiveTrassa.ms.y

            Try
                Dim tP As piket = Nothing

                Dim fnd As Boolean = False
                ' Full route length, used both to trim the drawn points and to place the round
                ' marker further down.
                Dim x0 As Double = Me.Get_Len_Full
                Try
                    ' fnd tells whether an interval was found; tP.x is then its left end and tP.y
                    ' its right end, both as positions along the profile. Any exception from this
                    ' step is swallowed and drawing goes on.
                    fnd = Me.GNB_GetDistantion_Pikets(tP, kx)
                    ' The interval ends are divided by kx so they can be compared directly with
                    ' control-point x values, which are multiplied by kx only when drawn.
                    tP.x = tP.x / kx
                    tP.y = tP.y / kx

                Catch ex As Exception

                End Try

                Dim sColor = Me.color

                Dim SPNTs As arrPikets = Me.ControlSPnt

                Dim projPen As Pen = psm_function_system.SetPen(psm_function_system.acad_convert_color(sColor), psm_Global.psm_Vars.ProjectWithPen)
                Dim br As Brush = Brushes.Blue
                ' With trimming off, every control point is used.
                Dim lastPiket As Integer = SPNTs.Count - 1
                ' With trimming on, lastPiket becomes the highest index whose x is below the full
                ' length. Example: x = 0,10,20,30 and x0 = 25 gives lastPiket = 2, so segments 0–1
                ' and 1–2 are drawn. If no point qualifies, it stays Count − 1.
                If Me.gnbObrez = "Да" Then
                    For i = SPNTs.Count - 1 To 0 Step -1
                        If SPNTs.Item(i).x < x0 Then
                            lastPiket = i
                            Exit For
                        End If
                    Next
                End If

                For k = 0 To lastPiket

                    ' Each pass draws segment k → k+1, so the point at lastPiket only ends a
                    ' segment and gets no square of its own.
                    If k < lastPiket Then
                        Dim siz As Integer = 6

                        ' A 6-pixel square centred on point k. The Double coordinates are
                        ' converted implicitly to the Integer arguments of Rectangle.
                        Dim rct As New Rectangle(basePnt.X + SPNTs.Item(k).x * m * kx - siz / 2, basePnt.Y - SPNTs.Item(k).y * m * ky - siz / 2, siz, siz)



                        gr.DrawRectangle(psm_Global.psm_Vars.global_BlackPen, rct)

                        ' Half the band width in pixels: gnbGlobalDia / 1000 / 2 scaled by m·ky.
                        ' Example: 500, m=10, ky=1 gives 2.5 pixels.
                        Dim Dud As Single = Me.gnbGlobalDia * m * ky / 2000
                        ' Offsets −Dud, 0 and +Dud draw the centre line and both edges of the
                        ' band.
                        For ig = -1 To 1 Step 1
                            gr.DrawLine(psm_Global.psm_Vars.global_BlackPen, CSng(basePnt.X + SPNTs.Item(k).x * m * kx), CSng(basePnt.Y - SPNTs.Item(k).y * m * ky + ig * Dud), CSng(basePnt.X + SPNTs.Item(k + 1).x * m * kx), CSng(basePnt.Y - SPNTs.Item(k + 1).y * m * ky + ig * Dud))


                        Next

                        ' A second, wider outline uses GNB_DFut. Only its two edges are drawn (ig
                        ' = ±1), never a centre line.
                        If Me.GNB_DFut > 0 Then
                            Dim Dud_fut As Single = Me.GNB_DFut * m / 2000
                            For ig = -1 To 1 Step 1
                                If ig <> 0 Then
                                    Dim xp1 As Double = SPNTs.Item(k).x
                                    Dim Xp2 As Double = SPNTs.Item(k + 1).x
                                    Dim yp1 As Double = SPNTs.Item(k).y
                                    Dim yp2 As Double = SPNTs.Item(k + 1).y
                                    Dim setLine As Boolean = False
                                    Dim LeftLine As Boolean = False
                                    Dim RightLine As Boolean = False
                                    Dim sx_left As Double = 0
                                    Dim sx_right As Double = 0
                                    Dim sy_left As Double = 0
                                    Dim sy_right As Double = 0
                                    Dim Mx As Double = 0
                                    Dim My As Double = 0
                                    ' When an interval was found, the outline is drawn only on
                                    ' segments that overlap it (Xp2 > tP.x and xp1 < tP.y) and is
                                    ' clipped to it below. Without an interval, every segment is
                                    ' outlined in full.
                                    If fnd Then
                                        If Xp2 > tP.x And xp1 < tP.y Then
                                            setLine = True
                                        End If
                                        ' Inset from each interval end at which the marker symbols
                                        ' (code 57) are placed.
                                        Dim d_otstup As Double = 0.5

                                        sx_left = tP.x + d_otstup
                                        sx_right = tP.y - d_otstup
                                        ' Markers are drawn only on the ig = −1 pass and only for
                                        ' this route type, so each end gets at most one marker per
                                        ' segment.
                                        If ig = -1 And Me.TypeComm = "Проект ГНБ (газопровод)" Then

                                            If sx_left >= xp1 And sx_left <= Xp2 Then
                                                ' Height of the segment line at sx_left. The marker
                                                ' is raised by Dud_fut/m, which after drawing scale
                                                ' is about the outline offset.
                                                Dim tp_left As piket = psm_User.functions.MakeLineH(SPNTs.Item(k), SPNTs.Item(k + 1))
                                                sy_left = tp_left.pGetCurrentH(sx_left, False).H1.H

                                                draw_gnb_control_trubka(Me, New piket(sx_left, sy_left + Dud_fut / m, Nothing, Nothing, Nothing, Nothing, "", False), gr, 57)
                                            End If

                                            If sx_right >= xp1 And sx_right <= Xp2 Then
                                                Dim tp_right As piket = psm_User.functions.MakeLineH(SPNTs.Item(k), SPNTs.Item(k + 1))
                                                sy_right = tp_right.pGetCurrentH(sx_right, False).H1.H
                                                RightLine = True
                                                draw_gnb_control_trubka(Me, New piket(sx_right, sy_right + Dud_fut / m, Nothing, Nothing, Nothing, Nothing, "", False), gr, 57)
                                            End If
                                        End If


                                        ' If the interval's left end lies inside this segment, the
                                        ' start is moved to tP.x and its height is interpolated on
                                        ' the segment. Mx/My keep that point for the end tick.
                                        If xp1 <= tP.x And Xp2 >= tP.x Then
                                            xp1 = tP.x
                                            Dim pL As piket = psm_User.functions.MakeLineH(SPNTs.Item(k), SPNTs.Item(k + 1))
                                            yp1 = pL.pGetCurrentH(xp1, False).H1.H
                                            LeftLine = True
                                            Mx = xp1
                                            My = yp1
                                        End If
                                        ' Same clipping for the right end. If both ends fall in
                                        ' one segment, Mx/My end up holding the right end.
                                        If xp1 <= tP.y And Xp2 >= tP.y Then
                                            Xp2 = tP.y
                                            Dim pR As piket = psm_User.functions.MakeLineH(SPNTs.Item(k), SPNTs.Item(k + 1))
                                            yp2 = pR.pGetCurrentH(Xp2, False).H1.H
                                            LeftLine = True
                                            Mx = Xp2
                                            My = yp2
                                        End If

                                    Else
                                        setLine = True
                                    End If
                                    If setLine Then

                                        Dim pn As Pen = New Pen(psm_function_system.Fore_BW_Color, 2)
                                        ' Uses the possibly clipped end points, so the outline
                                        ' covers only the part of the segment inside the interval.
                                        gr.DrawLine(pn, CSng(basePnt.X + xp1 * m * kx), CSng(basePnt.Y - yp1 * m * ky + ig * Dud_fut), CSng(basePnt.X + Xp2 * m * kx), CSng(basePnt.Y - yp2 * m * ky + ig * Dud_fut))

                                        If ig = -1 Then
                                            ' A vertical tick spanning ±Dud_fut at the clip point.
                                            ' It is drawn only on the ig = −1 pass so it is not
                                            ' drawn twice.
                                            If LeftLine Then gr.DrawLine(pn, CSng(basePnt.X + Mx * m * kx), CSng(basePnt.Y - My * m * ky + Dud_fut), CSng(basePnt.X + Mx * m * kx), CSng(basePnt.Y - My * m * ky - Dud_fut))


                                        End If
                                        pn.Dispose()

                                    End If


                                End If
                            Next



                        End If

                        ' Slope label for segment k → k+1 from gnb_GetProcent(k + 1), shown
                        ' unsigned. Example: −3.456 is shown as "03.46".
                        Dim proc_ As Double = Math.Abs(SPNTs.gnb_GetProcent(k + 1))
                        Dim Str_proc As String = Format(proc_, "00.00")

                        Dim xx As Integer = basePnt.X + SPNTs.Item(k + 1).x * m * kx
                        Dim yy As Integer = basePnt.Y - SPNTs.Item(k + 1).y * m * ky

                        Dim Str_size As System.Drawing.SizeF = gr.MeasureString(Str_proc, Fmain_.BF.Font)

                        ' ltsc is the share of the text width shifted left of the anchor: 1
                        ' right-aligns, 0 left-aligns and 0.5 centres. A non-rising segment is
                        ' labelled right-aligned at its end point.
                        Dim ltsc As Single = 1
                        ' A rising segment is labelled left-aligned at its start point.
                        If SPNTs.Item(k + 1).y > SPNTs.Item(k).y Then
                            ltsc = 0
                            xx = basePnt.X + SPNTs.Item(k).x * m * kx
                            yy = basePnt.Y - SPNTs.Item(k).y * m * ky
                        End If

                        ' A flat segment is labelled centred at x(k) + WorkR/2.
                        If SPNTs.Item(k + 1).y - SPNTs.Item(k).y = 0 Then
                            ltsc = 1 / 2
                            xx = basePnt.X + SPNTs.Item(k).x * m * kx + Me.WorkR / 2 * m * kx
                            yy = basePnt.Y - SPNTs.Item(k).y * m * ky
                        End If
                        Dim br2 As Brush = Brushes.Blue
                        Dim br_1 As Brush = Brushes.Blue
                        ' The label turns red when the next segment's slope differs from this one
                        ' by more than GNB_USTAVKA. Example: 2.00 then 5.50 with a setting of 3
                        ' gives red. The last drawn segment of the list has no next slope and
                        ' stays blue.
                        If k < SPNTs.Count - 2 Then
                            Dim proc_2 As Double = Math.Abs(SPNTs.gnb_GetProcent(k + 2))

                            If Math.Abs(proc_2 - proc_) > Me.GNB_USTAVKA Then
                                br_1 = Brushes.Red
                            Else
                                br_1 = Brushes.Blue
                            End If
                        End If
                        If Not br2.Equals(br_1) Then
                            br2 = br_1
                        End If
                        gr.DrawString(Str_proc, Fmain_.BF.Font, br2, xx - ltsc * Str_size.Width, yy + 3)


                        ' R_GNB of point k is shown only if its formatted text is neither "-1.0"
                        ' nor "NaN", so these values mean no radius is drawn. The label sits 14
                        ' pixels below point k+1, under the slope text, with the same alignment.
                        Dim rr As String = Format(Me.ControlSPnt.Item(k).R_GNB, "0.0")
                        If rr <> "-1.0" And rr <> "NaN" Then
                            Dim st As String = "R=" + rr

                            Dim str_size2 As System.Drawing.SizeF = gr.MeasureString(st, Fmain_.BF.Font)
                            Dim xx1 As Double = basePnt.X + Me.ControlSPnt.Item(k + 1).x * m * kx
                            Dim yy1 As Double = basePnt.Y - Me.ControlSPnt.Item(k + 1).y * m * ky
                            gr.DrawString(st, Fmain_.BF.Font, Brushes.OliveDrab, xx1 - ltsc * str_size2.Width, yy1 + 14)
                        End If


                    End If
                Next

                ' Marker at distance gnbPik.y back from the route's full length, at the height of
                ' TrassaPiket: a 10-pixel semi-transparent red circle (alpha 100 of 255) with an X
                ' over it.
                Dim dia As Integer = 10

                Dim xsp As Single = basePnt.X + x0 * m * kx - Me.gnbPik.y * m * kx
                Dim ysp As Single = basePnt.Y - Me.TrassaPiket.y * m * ky
                Dim rctt As New Rectangle(xsp - dia / 2, ysp - dia / 2, dia, dia)

                Dim SolidBrush As SolidBrush = New SolidBrush(System.Drawing.Color.FromArgb(100, System.Drawing.Color.Red))
                gr.FillEllipse(SolidBrush, rctt)
                Dim dd As Single = dia / 2
                gr.DrawLine(psm_Global.psm_Vars.global_BlackPen, xsp - dd, ysp - dd, xsp + dd, ysp + dd)

                gr.DrawLine(psm_Global.psm_Vars.global_BlackPen, xsp + dd, ysp - dd, xsp - dd, ysp + dd)


                SolidBrush.Dispose()
                ' −1 means no point is selected. Otherwise the selected control point is covered
                ' by a 20-pixel translucent magenta square.
                If Me.gnbSelectIndex <> -1 Then
                    Dim diagnb As Integer = 20


                    Dim rctgnb As New Rectangle(basePnt.X + SPNTs.Item(Me.gnbSelectIndex).x * m * kx - diagnb / 2, basePnt.Y - SPNTs.Item(Me.gnbSelectIndex).y * m * ky - diagnb / 2, diagnb, diagnb)

                    Dim SolidBrush2 As SolidBrush = New SolidBrush(System.Drawing.Color.FromArgb(100, System.Drawing.Color.Magenta))

                    gr.FillRectangle(SolidBrush2, rctgnb)
                    SolidBrush2.Dispose()
                End If

            Catch ex As Exception
                ' Any failure stops the rest of the drawing. Its message is shown in the main
                ' form's status label when that form exists.
                If Not Fmain_ Is Nothing Then

                    Fmain_.L_SPEC.Text = "Ошибка 193: " + ex.Message
                End If


            End Try

        End Sub
#End Region


#Region "ВЫЧИСЛЕНИЕ В Т.Ч.  для   вертикальная труба в проекции"
        ''' <summary>
        ''' For a pipe trb with a left vertical LV_Trb, builds the two wall lines at x1 ± (vertical
        ''' radius · kx), where the radius is Dia_project / 2 / 1000. It adds each line to grP as
        ''' its own figure and returns wall end points through HLu/HLd. x1 is used as a screen x as
        ''' given; heights are scaled by m only.
        ''' </summary>
        Public Sub calc_data_for_vertical_Truba_Left(ByVal trb As Communic, ByVal kx As Double, ByVal basePnt As Point, ByVal x1 As Double, ByVal m As Double, ByRef HLu As Point, ByRef HLd As Point, ByRef grP As GraphicsPath)
            With trb
                If Not .LV_Trb Is Nothing Then


                    ' Defaults: both walls run from the vertical's top height to its base height.
                    ' The branches below replace the ends that meet adjacent pipes.
                    Dim Y1u As Double = .LV_Trb.AXE.H1.H
                    Dim Y2u As Double = .LV_Trb.AXE.base.H1.H

                    Dim Y1d As Double = .LV_Trb.AXE.H1.H
                    Dim Y2d As Double = .LV_Trb.AXE.base.H1.H
                    Dim x1Trb As Double = .LV_Trb.Dia_project / 2 / 1000
                    Dim x1CurrTrb As Double = .GetProjectDia(False) / 2 / 1000
                    Dim x1new As Double = x1 - x1Trb * kx
                    Dim x2new As Double = x1 + x1Trb * kx

                    ' The previous pipe, if any, decides where the walls stop. Without one, only
                    ' trb's own axis is used.
                    Dim prevTrb As Communic = .GetPrevTrb(1)

                    If prevTrb Is Nothing Then
                        ' Heights are sampled on trb's axis one vertical radius inside each end.
                        ' They are then moved by trb's own radius to reach its upper or lower
                        ' wall, and by the axis rise where needed. Whether trb starts above the
                        ' vertical decides which side gets the outer and which the inner wall.
                        If trb.AXE.H1.H > trb.LV_Trb.AXE.H1.H Then
                            Y2d = trb.AXE.pGetCurrentH(trb.AXE.x + x1Trb, False).H1.H - x1CurrTrb
                            HLd = New Point(x2new, basePnt.Y - Y2d * m)
                            Y2u = trb.AXE.pGetCurrentH(trb.AXE.base.x - x1Trb, False).H1.H + x1CurrTrb - ((trb.AXE.base.H1.H) - trb.AXE.H1.H)

                            HLu = New Point(x1new, basePnt.Y - Y2u * m)
                        Else
                            Y2u = trb.AXE.pGetCurrentH(trb.AXE.base.x - x1Trb, False).H1.H - x1CurrTrb - ((trb.AXE.base.H1.H) - trb.AXE.H1.H)

                            HLd = New Point(x1new, basePnt.Y - Y2u * m)

                            Y2d = trb.AXE.pGetCurrentH(trb.AXE.x + x1Trb, False).H1.H + x1CurrTrb
                            HLu = New Point(x2new, basePnt.Y - Y2d * m)
                        End If
                    Else
                        Dim x_prev_trb As Double = prevTrb.GetProjectDia(False) / 2 / 1000
                        ' All four tests below use the same condition: the previous pipe's end,
                        ' lifted by its radius, lies below trb's start lifted by trb's radius.
                        ' Each test sets a different wall end and output point.
                        If prevTrb.AXE.base.H1.H + x_prev_trb < trb.AXE.H1.H + x1CurrTrb Then
                            Y1u = prevTrb.AXE.pGetCurrentH(trb.AXE.x - x1Trb, False).H1.H + x_prev_trb
                        Else
                            Y1d = prevTrb.AXE.pGetCurrentH(prevTrb.AXE.x + x1Trb, False).H1.H + x_prev_trb + (prevTrb.AXE.base.H1.H - prevTrb.AXE.H1.H)
                        End If
                        If prevTrb.AXE.base.H1.H + x_prev_trb < trb.AXE.H1.H + x1CurrTrb Then
                            Y2u = trb.AXE.pGetCurrentH(trb.AXE.base.x - x1Trb, False).H1.H + x1CurrTrb - ((trb.AXE.base.H1.H) - trb.AXE.H1.H)

                            HLu = New Point(x1new, basePnt.Y - Y2u * m)
                        Else
                            Y2d = trb.AXE.pGetCurrentH(trb.AXE.x + x1Trb, False).H1.H + x1CurrTrb

                            HLu = New Point(x2new, basePnt.Y - Y2d * m)
                        End If
                        If prevTrb.AXE.base.H1.H + x_prev_trb < trb.AXE.H1.H + x1CurrTrb Then
                            Y1d = prevTrb.AXE.pGetCurrentH(prevTrb.AXE.x + x1Trb, False).H1.H - x_prev_trb + (prevTrb.AXE.base.H1.H - prevTrb.AXE.H1.H)
                        Else

                            Y1u = trb.AXE.pGetCurrentH(trb.AXE.base.x - x1Trb, False).H1.H - x1CurrTrb - ((trb.AXE.base.H1.H) - trb.AXE.H1.H)

                            HLd = New Point(x1new, basePnt.Y - Y1u * m)
                        End If
                        If prevTrb.AXE.base.H1.H + x_prev_trb < trb.AXE.H1.H + x1CurrTrb Then
                            Y2d = trb.AXE.pGetCurrentH(trb.AXE.x + x1Trb, False).H1.H - x1CurrTrb

                            HLd = New Point(x2new, basePnt.Y - Y2d * m)
                        Else
                            Y2u = prevTrb.AXE.pGetCurrentH(prevTrb.AXE.base.x - x1Trb, False).H1.H - x_prev_trb
                        End If
                    End If


                    ' StartFigure keeps the two wall lines separate, so the path does not join the
                    ' end of one to the start of the next.
                    grP.StartFigure()
                    grP.AddLine(New Point(x1new, basePnt.Y - Y1u * m), New Point(x1new, basePnt.Y - Y2u * m))
                    grP.StartFigure()
                    grP.AddLine(New Point(x2new, basePnt.Y - Y1d * m), New Point(x2new, basePnt.Y - Y2d * m))
                End If

            End With
        End Sub
        ''' <summary>
        ''' Mirror of the left routine for the right vertical RV_Trb at x2, using the next pipe
        ''' instead of the previous one. draw only controls whether the wall lines are added to grP;
        ''' HRu/HRd are computed either way.
        ''' </summary>
        Public Sub calc_data_for_vertical_Truba_Right(ByVal trb As Communic, ByVal kx As Double, ByVal basePnt As Point, ByVal x2 As Double, ByVal m As Double, ByRef HRu As Point, ByRef HRd As Point, ByRef grP As GraphicsPath, ByVal draw As Boolean)
            With trb
                If Not .RV_Trb Is Nothing Then
                    Dim Y2u As Double = .RV_Trb.AXE.H1.H
                    Dim Y1u As Double = .RV_Trb.AXE.base.H1.H

                    Dim Y2d As Double = .RV_Trb.AXE.H1.H
                    Dim Y1d As Double = .RV_Trb.AXE.base.H1.H
                    Dim x1Trb As Double = .RV_Trb.Dia_project / 2 / 1000
                    Dim x1CurrTrb As Double = .GetProjectDia(False) / 2 / 1000
                    Dim x1new As Double = x2 - x1Trb * kx
                    Dim x2new As Double = x2 + x1Trb * kx
                    Dim NextTrb As Communic = .GetNextTrb(1)
                    If Not NextTrb Is Nothing Then
                        Dim x1_next_Trb As Double = NextTrb.GetProjectDia(False) / 2 / 1000
                        ' Compares the next pipe's start, lifted by its radius, with trb's end
                        ' lifted by its own. Lower or equal puts the upper end on the inner
                        ' (x1new) wall.
                        If NextTrb.AXE.H1.H + x1_next_Trb <= trb.AXE.base.H1.H + x1CurrTrb Then
                            Y2u = trb.AXE.pGetCurrentH(.AXE.base.x - x1Trb, False).H1.H + x1CurrTrb
                            HRu = New Point(x1new, basePnt.Y - Y2u * m)

                        End If
                        If NextTrb.AXE.H1.H + x1_next_Trb <= trb.AXE.base.H1.H + x1CurrTrb Then
                            Y1d = trb.AXE.pGetCurrentH(.AXE.base.x - x1Trb, False).H1.H - x1CurrTrb
                            HRd = New Point(x1new, basePnt.Y - Y1d * m)
                        End If
                        If NextTrb.AXE.H1.H + x1_next_Trb > trb.AXE.base.H1.H + x1CurrTrb Then
                            Y2d = trb.AXE.pGetCurrentH(.AXE.x + x1Trb, False).H1.H - x1CurrTrb + ((trb.AXE.base.H1.H) - trb.AXE.H1.H)
                            HRd = New Point(x2new, basePnt.Y - Y2d * m)
                        End If
                        If NextTrb.AXE.H1.H + x1_next_Trb <= trb.AXE.base.H1.H + x1CurrTrb Then
                            Y1u = trb.AXE.pGetCurrentH(.AXE.x + x1Trb, False).H1.H + x1CurrTrb + ((trb.AXE.base.H1.H) - trb.AXE.H1.H)
                            HRu = New Point(x2new, basePnt.Y - Y1u * m)
                        End If
                    End If

                    ' Whether or not a next pipe exists, this comparison of trb's end height with
                    ' the vertical's base height sets Y2u, Y2d, HRu and HRd last.
                    If trb.AXE.base.H1.H < trb.RV_Trb.AXE.base.H1.H Then
                        Y2d = trb.AXE.pGetCurrentH(trb.AXE.x + x1Trb, False).H1.H - x1CurrTrb + ((trb.AXE.base.H1.H) - trb.AXE.H1.H)
                        HRd = New Point(x2new, basePnt.Y - Y2d * m)
                        Y2u = trb.AXE.pGetCurrentH(trb.AXE.base.x - x1Trb, False).H1.H + x1CurrTrb
                        HRu = New Point(x1new, basePnt.Y - Y2u * m)
                    Else
                        Y2u = trb.AXE.pGetCurrentH(trb.AXE.base.x - x1Trb, False).H1.H - x1CurrTrb
                        HRd = New Point(x1new, basePnt.Y - Y2u * m)

                        Y2d = trb.AXE.pGetCurrentH(trb.AXE.x + x1Trb, False).H1.H + x1CurrTrb + ((trb.AXE.base.H1.H) - trb.AXE.H1.H)
                        HRu = New Point(x2new, basePnt.Y - Y2d * m)
                    End If
                    If draw Then
                        grP.StartFigure()
                        grP.AddLine(New Point(x1new, basePnt.Y - Y2u * m), New Point(x1new, basePnt.Y - Y1u * m))
                        grP.StartFigure()
                        grP.AddLine(New Point(x2new, basePnt.Y - Y2d * m), New Point(x2new, basePnt.Y - Y1d * m))
                    End If

                End If
            End With
        End Sub
#End Region

        ''' <summary>
        ''' Returns the absolute value of ArcCos applied to what arg gives for p1, p2 and p2's base
        ''' point.
        ''' </summary>
        Public Shared Function __COMM_GET_ANGEL(p1 As piket, p2 As piket) As Double

            Return Math.Abs(psm_function_system.ArcCos(psm_function_system.arg(p1, p2, p2.base)))


        End Function
#Region "Тройник+отвоотвление  ППУ ПОИСК ТРУБ"
        ''' <summary>
        ''' Finds the pipes that a pair of tee records attach to. It writes plan positions into
        ''' para, then assigns the pipes found in the master and slave routes to both tees. Returns
        ''' False at once if either seventh-level base point is missing.
        ''' </summary>
        Public Function Set_trubs_MasterAndSlave_for_troynik_otv_ppu(ByRef para As psm_Global.ParaTrn) As Boolean
            Dim tro1 As Troinik_otvetvlenie = para.Trn1
            Dim tro2 As Troinik_otvetvlenie = para.Trn2
            Dim p1 As piket = tro1.AXE.base.base.base.base.base.base.base
            Dim p2 As piket = tro2.AXE.base.base.base.base.base.base.base
            If p1 Is Nothing Or p2 Is Nothing Then Return False
            ' The tee anchor points are reduced to the midpoint of their bounding box. Example:
            ' (10,4) and (20,8) give p_0 = (15,6).
            Dim p_min As piket = New piket(Math.Min(p1.x, p2.x), Math.Min(p1.y, p2.y), Nothing, Nothing, Nothing, Nothing, "", False)
            Dim p_max As piket = New piket(Math.Max(p1.x, p2.x), Math.Max(p1.y, p2.y), Nothing, Nothing, Nothing, Nothing, "", False)
            Dim p_0 As piket = New piket(p_min.x + (p_max.x - p_min.x) / 2, p_min.y + (p_max.y - p_min.y) / 2, Nothing, Nothing, Nothing, Nothing, "", False)

            para.Plan_Axe_Position = p_0
            ' The right positions come from the first tee's second- and third-level base points,
            ' and the left positions from the second tee's.
            para.pos_Right_1 = New piket(tro1.AXE.base.base.x, tro1.AXE.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
            para.pos_Right_2 = New piket(tro1.AXE.base.base.base.x, tro1.AXE.base.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False)

            para.pos_Left_1 = New piket(tro2.AXE.base.base.x, tro2.AXE.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
            para.pos_Left_2 = New piket(tro2.AXE.base.base.base.x, tro2.AXE.base.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False)


            ' The first master pipe whose plan segment matches the midpoint under PntEqual2D(p_0,
            ' 3, 0) is given to both tees. If none matches, their Trb_master is left as it was.
            With para.trsMaster
                For i = 0 To .Trubs.Count - 1
                    Dim p As piket = .Trubs.Item(i).AXE.PlanSegment
                    If p.PntEqual2D(p_0, 3, 0) Then
                        tro1.Trb_master = .Trubs.Item(i)
                        tro2.Trb_master = .Trubs.Item(i)
                        Exit For
                    End If
                Next
            End With

            With para.trsSlave
                For i = 0 To .Trubs.Count - 1
                    Dim p As piket = .Trubs.Item(i).AXE.PlanSegment
                    If p.PntEqual2D(p_0, 3, 0) Then
                        tro1.Trb_slave = .Trubs.Item(i)
                        tro2.Trb_slave = .Trubs.Item(i)
                        Exit For
                    End If
                Next
            End With
            ' True when either a master or a slave pipe is set on the first tee.
            Return tro1.Trb_master IsNot Nothing Or tro1.Trb_slave IsNot Nothing
        End Function

        ''' <summary>
        ''' Runs only for routes of type "Теплосеть". For each crossing that is a project pipe of
        ''' another route of that type and has a plan segment, it collects global tee records
        ''' linking this axis (ID_vector1) to that route's axis (ID_vector2). It groups them in
        ''' pairs and resolves each pair's pipes.
        ''' </summary>
        Public Sub PPU_troynik_OTV_CALC_AND_FIND()
            If Me.TypeComm <> "Теплосеть" Then Exit Sub
            Dim listPara As New List(Of psm_Global.ParaTrn)
            ' cnt and tro1 persist across crossings, so matches are paired in the order found over
            ' the whole scan. Example: matches A, B, C give the pair (A,B) and leave C waiting for
            ' a fourth.
            Dim cnt As Integer = 0
            Dim tro1 As Troinik_otvetvlenie = Nothing
            With Me.Pereses
                For i = 0 To .Count - 1

                    Dim peres As Communic = .Item(i)
                    With peres
                        If .IsProject Then
                            With .MyTrassa
                                If .TypeComm = "Теплосеть" Then

                                    If Not peres.AXE.PlanSegment Is Nothing Then
                                        With CType(psm_Global.psm_Vars.izSpec_TroynikOtvPPU, List(Of Troinik_otvetvlenie))
                                            For k = 0 To .Count - 1
                                                Dim tro2 As Troinik_otvetvlenie = .Item(k)
                                                If tro2.AXE.ID_vector1 = Me.AXE.ID And tro2.AXE.ID_vector2 = peres.MyTrassa.AXE.ID Then
                                                    cnt += 1
                                                    If cnt = 1 Then
                                                        tro1 = tro2

                                                    ElseIf cnt = 2 Then
                                                        Dim psm_trn As New psm_Global.ParaTrn
                                                        psm_trn.Trn1 = tro1


                                                        psm_trn.Trn2 = tro2

                                                        psm_trn.trsMaster = Me
                                                        psm_trn.trsSlave = peres.MyTrassa
                                                        ' The pair keeps the crossing's position along the
                                                        ' profile.
                                                        psm_trn.X0 = peres.ProfPos.x

                                                        listPara.Add(psm_trn)

                                                        cnt = 0
                                                    End If
                                                End If
                                            Next
                                        End With


                                    End If

                                End If
                            End With
                        End If
                    End With

                Next
            End With


            If listPara.Count > 0 Then


                For i = 0 To listPara.Count - 1

                    ' Only pairs for which a master or slave pipe was found are added to
                    ' Para_TrnOtvs.
                    If Set_trubs_MasterAndSlave_for_troynik_otv_ppu(listPara.Item(i)) Then
                        Me.Para_TrnOtvs.add(listPara.Item(i))
                    End If
                Next


            End If
        End Sub
#End Region
    End Class
End Namespace
