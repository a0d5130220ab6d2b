' Draws a route's longitudinal profile sketch onto a GDI+ Graphics, branching on the network type
' string in TypeComm. Horizontal positions are basePnt.X plus a station times m·ms.x. Vertical
' positions are basePnt.Y minus an elevation times m, and in most of the main loop also times
' ms.y, so a higher elevation lands higher on screen. A first pass over Trubs draws fittings for
' gas, heating and 110 kV networks. A second pass draws each pipe's body, casings, clamps, bedding
' and channel sections, collecting outline segments into one GraphicsPath that is stroked once at
' the end, and the Finally block releases the pens and that path.
Imports obmevel.psm_knl.psm_Global
Imports System.Drawing
Imports System.Drawing.Drawing2D
Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase

    ''' <summary>
    ''' m is the pixels-per-unit scale for every drawn part; RealPnt is used only to forward to
    ''' COMM_DRAW_ALL_VALLEVO.
    ''' </summary>
    Public Sub ESKIZ_DRAW_OLD(gr As Graphics, ByVal basePnt As Point, ByVal m As Double, ByVal RealPnt As piket)
        ' Every branch below compares this type string against fixed Russian network names, so a
        ' type not listed falls through to the generic pipe branch.
        Dim _ObjName = TypeComm

        ' The early return happens before any pen or path is created, so nothing needs disposing
        ' on this route.
        If IsGNB Then GNB_DRAW(gr, basePnt, m) : Exit Sub
        ' ZoomXM is a vertical factor applied to elevations and pipe radii in the main loop; the
        ' tee markers, the trimmed MostInst heights and the camera box use m alone.
        Dim ZoomXM = ms.y

        ' Types in this set skip the top-view call below; every other type gets it.
        Dim ColtDraw As Boolean = _ObjName = "Газопровод" Or _ObjName = "Сеть электроснабжения от 110 кВ" Or _ObjName = "(не установлен)" Or _ObjName = "Теплосеть" Or _ObjName = "Азотопровод" Or _ObjName = "Сеть СО2"

        ' pnz (2 px) strokes outlines and, at the end, the whole accumulated path; pnz2 (1 px) is
        ' used only for the SWtrans offset lines.
        Dim pColor = acad_convert_color(color)
        Dim pnz = New Pen(pColor, 2)
        Dim pnz2 = New Pen(pColor, 1)
        Dim loGrPathL As GraphicsPath = Nothing
        Try

        'Предварительная покраска
        Dim F_Color = color
        ' For the heating network the fill color index is replaced with 40 before conversion;
        ' other types keep their own color.
        If _ObjName = "Теплосеть" Then F_Color = 40
        Dim pColorF = acad_convert_color(F_Color)

        ' Types in this set take the first branch of the main loop, where pipe ends are trimmed
        ' back to the well walls.
        Dim MostInst As Boolean = _ObjName = "Бытовая канализация" Or _ObjName = "Дождевая канализация" Or _ObjName = "Дренаж" Or _ObjName = "Телефонная канализация" Or _ObjName = "Кабельная канализация" Or _ObjName = "Лотковый водосбор"

        If Not ColtDraw Then
            'ОТРИСОВКА ТОП ВИД
            SetPen(pColorF, ProjectWithPen)

            ' The black global pen is passed here, while SetPen just before prepares the project
            ' pen with the fill color and ProjectWithPen.
            COMM_DRAW_ALL_VALLEVO(gr, global_BlackPen, RealPnt)

        End If

        ' First pass: fittings are drawn here, before any pipe body, so the pipe outlines drawn
        ' later by the final DrawPath lie on top of them.
        If _ObjName = "Сеть электроснабжения от 110 кВ" Or _ObjName = "Газопровод" Or _ObjName = "Теплосеть" Then
            Dim SW = ms.x
            For i = 0 To Trubs.Count - 1
                Dim t As Communic = Trubs(i)
                If _ObjName = "Газопровод" Then
                    If Not (t.prFut Is Nothing) Then
                        ' Only a gas pipe with a casing of positive diameter gets its
                        ' control-point offset recomputed; which end it goes to depends on which
                        ' end of the pipe is higher.
                        If t.prFut.GetDF > 0 Then
                            Dim h1v = t.AXE.H1.H
                            Dim h2v = t.AXE.base.H1.H
                            If h1v > h2v Then
                                ' Pipe length ×1000 / ms.x decides the offset: a 0.5 length with
                                ' ms.x = 1 gives 500 < 750, so 0; a 2.0 length gives 2000, so 750.
                                ' IIf returns Object, converted on assignment.
                                t.TrbControl.posX1 = IIf(t.Dist(False) * 1000 / SW < 750, 0, 750)
                            Else
                                t.TrbControl.posX2 = IIf(t.Dist(False) * 1000 / SW < 750, 0, 750)
                            End If

                        End If
                    End If
                    ' The control is drawn only when it is flagged "Да" and the same casing test
                    ' as above holds.
                    If t.TrbControl.ShowObj = "Да" AndAlso Not (t.prFut Is Nothing) AndAlso t.prFut.GetDF > 0 Then
                        t.TrbControl.Ctrb_Draw(gr, Trubs(i))
                    End If
                    'ПОКАЗ ТРОЙНИКОВ
                    Try
                        Dim br = New SolidBrush(System.Drawing.Color.DarkViolet)
                        ' Tee markers are filled circles of radius dia (5 px) centred on the pipe
                        ' end; x uses m·ms.x and y uses m without ZoomXM. Any error inside is
                        ' swallowed so one bad pipe does not stop the pass.
                        Dim cm As Double = m * SW
                        Dim dia As Integer = 5
                        If (t.Troynik_Left) Then
                            Dim xH = basePnt.X + t.AXE.x * cm
                            Dim yH = basePnt.Y - (t.AXE.H1.H) * m
                            gr.FillEllipse(br, New Rectangle(CInt(xH - dia), CInt(yH - dia), 2 * dia, 2 * dia))
                        End If
                        If t.Troynik_Right Then
                            Dim xH = basePnt.X + t.AXE.base.x * cm
                            Dim yH = basePnt.Y - (t.AXE.base.H1.H) * m
                            gr.FillEllipse(br, New Rectangle(CInt(xH - dia), CInt(yH - dia), 2 * dia, 2 * dia))
                        End If
                        br.Dispose()


                    Catch ex As Exception
                    End Try

                End If
                If _ObjName <> "Сеть электроснабжения от 110 кВ" Then
                    ' Valves are drawn for gas and heating pipes only; the Boolean argument is
                    ' True for the heating network.
                    If t.Kran.ShowObj = "Да" Then t.Kran.DrawAsKran(gr, _ObjName = "Теплосеть")
                End If
                ' Slabs and insulation are drawn for all three first-pass types whenever the pipe
                ' carries them.
                If Not (t.Plita Is Nothing) Then t.Plita.pltDraw(gr, basePnt, m, Trubs(i))
                If Not (t.TpIzo Is Nothing) Then t.TpIzo.tIzDraw(gr, Trubs(i))
                t = Nothing
            Next
        End If
        ' The path is created here, inside the Try, so the Finally block checks it for Nothing
        ' before disposing.
        loGrPathL = New GraphicsPath ' Для футляров

        ' Second pass: each pipe's body, casing, clamp, bedding and section data, in Trubs order.
        For i = 0 To Trubs.Count - 1
            Dim t As Communic = Trubs(i)



            Dim EmKan As Boolean = Not (t.prEmk Is Nothing)
            If EmKan Then EmKan = t.prEmk.ShowObj = "Да"
            ' TubeDia is divided by 2000 to get a radius: 500 gives 0.25, times ZoomXM; _3dm below
            ' is that radius in pixels.
            Dim TubeDia As Integer = t.GetProjectDia(False)

            SetPen(pColorF, ProjectWithPen)
            ' SW is pixels per horizontal unit; lft and rgh are the screen x of the pipe start
            ' (AXE) and end (AXE.base), and H1 and H2 the screen y of their elevations.
            Dim SW = m * ms.x
            Dim lft As Double = basePnt.X + t.AXE.x * SW
            Dim rgh As Double = basePnt.X + t.AXE.base.x * SW
            Dim H1 As Double = basePnt.Y - (t.AXE.H1.H) * m * ZoomXM
            Dim H2 As Double = basePnt.Y - (t.AXE.base.H1.H) * m * ZoomXM
            Dim _3d As Double = (TubeDia / 2000) * ZoomXM
            Dim REF_Cam_H As Point = New Point
            ' A camera with no H2 gets one copied from its H1 elevation so the box below has a
            ' reference level.
            If t.IsKamera Then
                If t.AXE.H2 Is Nothing Then t.AXE.H2 = New descrH(t.AXE.H1.H, "не определен")
                ' REF_Cam_H is used as a pair, not a point: X holds the screen y of the H2 level
                ' and Y holds the box height TubeDia·m/1000 in pixels; the camera branch near the
                ' end reads it.
                REF_Cam_H = New Point(CInt(basePnt.Y - t.AXE.H2.H * m), CInt(TubeDia * m / 1000))
            End If
            Dim _3dm As Double = _3d * m


            ' Casing radius in pixels, without ZoomXM; in this pass it only switches on the
            ' heating-network channel box.
            Dim lftColD As Double = t.GetFUTLARDia / 2000 * m
            Dim lft_Tel_D As Integer = 0
            Dim rgh_Tel_D As Integer = 0
            ' Well diameters count only when the well is visible and present; otherwise they stay
            ' 0 and no trimming happens on that side.
            If t.LColVis Then If Not t.dtColLeft Is Nothing Then lft_Tel_D = t.dtColLeft.cDia
            If t.RColVis Then If Not t.GetRightCol Is Nothing Then rgh_Tel_D = t.GetRightCol.cDia
            Dim LftColW = lft_Tel_D / 2000
            Dim RghColW = rgh_Tel_D / 2000

            ' SWtrans is the distance between the extra thin offset lines; 0 or less suppresses
            ' them.
            Dim SWtrans = Trubs(i).SelectSWmetrs

            If MostInst Then
                ' Ends are pulled inward by half a well diameter: a 1000 diameter gives 0.5 units,
                ' i.e. 0.5·SW pixels, and heights are re-read from the axis at the trimmed
                ' stations.
                Dim lft_Tel As Double = lft + LftColW * SW
                Dim rgh_Tel As Double = rgh - RghColW * SW
                Try
                    Dim H1_Tel As Double = t.AXE.pGetCurrentH(t.AXE.x + LftColW, False).H1.H
                    Dim H2_Tel As Double = t.AXE.pGetCurrentH(t.AXE.base.x - RghColW, False).H1.H

                    ' The first pipe without a left well and the last pipe without a right well
                    ' keep their real end and elevation, so the route is not shortened at its open
                    ' ends.
                    If i = 0 And Not t.LColVis Then lft_Tel = lft : H1_Tel = Trubs(i).AXE.H1.H
                    If i = Trubs.Count - 1 And Not t.RColVis Then rgh_Tel = rgh : H2_Tel = Trubs(i).AXE.base.H1.H

                    If _ObjName = "Телефонная канализация" Or _ObjName = "Кабельная канализация" Then
                        ' For duct banks the axis is drawn first, then the rows: NCab_P projected
                        ' rows and |Tel_Exist_HCount| existing rows, each of height _D with gap
                        ' _DSpace.
                        gr.DrawLine(global_BlackPen, New Point(CInt(lft_Tel), CInt(basePnt.Y - H1_Tel * m)), New Point(CInt(rgh_Tel), CInt(basePnt.Y - H2_Tel * m)))
                        Dim NCab_P As Integer = t.Tel_Proj_HCount
                        Dim NCab_E As Integer = Math.Abs(t.Tel_Exist_HCount)
                        Dim NCabTotal As Integer = NCab_P + NCab_E

                        Dim _D = Trubs(i).TEL_H_BLOCK / 1000
                        Dim _DSpace = Trubs(i).TEL_H_BLOCK_ZAZOR / 1000

                        ' Existing rows follow the projected ones: row j spans from j·(_D+_DSpace)
                        ' to j·(_D+_DSpace)+_D below the axis. With NCab_P = 2 and NCab_E = 1 only
                        ' row 2 is filled; projected rows stay unfilled.
                        For j = NCab_P To NCabTotal - 1
                            Dim points() As PointF = {New PointF(CSng(lft_Tel), CSng(basePnt.Y - (H1_Tel - j * (_D + _DSpace)) * m)), ' верх  левый край
                                        New PointF(CSng(lft_Tel), CSng(basePnt.Y - (H1_Tel - j * (_D + _DSpace)) * m + _D * m)),  ' Низ левый кравей
                                        New PointF(CSng(rgh_Tel), CSng(basePnt.Y - (H2_Tel - j * (_D + _DSpace)) * m + _D * m)),  ' Низ Правый Край
                                        New PointF(CSng(rgh_Tel), CSng(basePnt.Y - (H2_Tel - j * (_D + _DSpace)) * m))}  ' верх правый край
                            Try
                                Dim hBr As New SolidBrush(System.Drawing.Color.FromArgb(180, PR_EXIST_COLOR))
                                gr.FillPolygon(hBr, points)
                                hBr.Dispose()
                            Catch ex As Exception
                            End Try

                        Next
                        ' Gaps are filled above every row except the first, each _DSpace high, in
                        ' the lighter sand color with alpha 180.
                        For j = 1 To NCabTotal - 1
                            Dim points() As PointF = {New PointF(CSng(lft_Tel), CSng(basePnt.Y - (H1_Tel - j * (_D + _DSpace)) * m)), ' верх  левый край
                                        New PointF(CSng(lft_Tel), CSng(basePnt.Y - (H1_Tel - j * (_D + _DSpace)) * m - _DSpace * m)),  ' Низ левый кравей
                                        New PointF(CSng(rgh_Tel), CSng(basePnt.Y - (H2_Tel - j * (_D + _DSpace)) * m - _DSpace * m)),  ' Низ Правый Край
                                        New PointF(CSng(rgh_Tel), CSng(basePnt.Y - (H2_Tel - j * (_D + _DSpace)) * m))}  ' верх правый край
                            Try
                                Dim hBr As New SolidBrush(System.Drawing.Color.FromArgb(180, PR_EXIST_COLOR_LIGHT_PESOK))
                                gr.FillPolygon(hBr, points)
                                hBr.Dispose()
                            Catch ex As Exception
                            End Try
                        Next

                        ' Both edges of every gap are stroked so rows read as separate blocks even
                        ' where the fills are faint.
                        For j = 1 To NCabTotal - 1
                            gr.DrawLine(pnz, New Point(CInt(lft_Tel), CInt(basePnt.Y - (H1_Tel - j * (_D + _DSpace)) * m)),
                                             New Point(CInt(rgh_Tel), CInt(basePnt.Y - (H2_Tel - j * (_D + _DSpace)) * m)))
                            gr.DrawLine(pnz, New Point(CInt(lft_Tel), CInt(basePnt.Y - (H1_Tel - j * (_D + _DSpace)) * m - _DSpace * m)),
                                             New Point(CInt(rgh_Tel), CInt(basePnt.Y - (H2_Tel - j * (_D + _DSpace)) * m - _DSpace * m)))
                        Next
                        ' Final line lies 2·_3dm pixels below the axis.
                        gr.DrawLine(pnz, New Point(CInt(lft_Tel), CInt(basePnt.Y - H1_Tel * m + 2 * _3dm)),
                                            New Point(CInt(rgh_Tel), CInt(basePnt.Y - H2_Tel * m + 2 * _3dm)))


                    Else

                        Dim bDrawPC As Boolean = False
                        Dim PCH = 0
                        ' A container is drawn only when it is shown, has a positive length eL,
                        ' and that length fits between the trimmed ends.
                        If Not (t.prEmk Is Nothing) Then bDrawPC = (t.prEmk.ShowObj = "Да") And Math.Abs(rgh_Tel - lft_Tel) >= (t.prEmk.eL / 1000) * SW And t.prEmk.eL > 0

                        If bDrawPC Then

                            ' _3dm is overwritten with the container radius; the casing and clamp
                            ' calls further down in this branch receive this value.
                            _3dm = t.prEmk.eD / 2000 * m * ZoomXM
                            Dim elp As Double = 0.25 * SW
                            ' The right end is cut back to the container end, so later casing and
                            ' clamp drawing for this pipe also stops there. PCH is an Integer
                            ' because it is inferred from 0, so the x is rounded.
                            PCH = lft_Tel + t.prEmk.eL / 1000 * SW
                            rgh_Tel = PCH

                            ' The container is a capsule: two long sides shortened by elp (a
                            ' quarter of SW) at each end, closed by half-ellipse arcs of width
                            ' 2·elp and height 2·_3dm.
                            gr.DrawLine(pnz, New Point(CInt(lft_Tel + elp), CInt(basePnt.Y - H1_Tel * m)), New Point(CInt(rgh_Tel - elp), CInt(basePnt.Y - H2_Tel * m)))
                            gr.DrawLine(pnz, New Point(CInt(lft_Tel + elp), CInt(basePnt.Y - H1_Tel * m + 2 * _3dm)), New Point(CInt(rgh_Tel - elp), CInt(basePnt.Y - H2_Tel * m + 2 * _3dm)))
                            Dim rctAT_L As New Rectangle(CInt(lft_Tel), CInt(basePnt.Y - H1_Tel * m), CInt(2 * elp), CInt(2 * _3dm))
                            Dim rctAT_R As New Rectangle(CInt(rgh_Tel - 2 * elp), CInt(basePnt.Y - H2_Tel * m), CInt(2 * elp), CInt(2 * _3dm))

                            gr.DrawArc(pnz, rctAT_L, 90, 180)
                            gr.DrawArc(pnz, rctAT_R, 270, 180)
                            ' Dists holds comma-separated gaps added up into offsets from the pipe
                            ' start: "1000,2000" gives risers at 1000 and 3000, divided by 1000
                            ' before use. A non-numeric entry throws and the outer Catch drops the
                            ' rest of this pipe.
                            Dim dstrst = t.prEmk.Dists.Split(",")
                            Dim ProPosition As Integer = 0
                            For qq = 0 To dstrst.Length - 1
                                ProPosition += dstrst(qq)
                                Dim x_poz = (t.AXE.x + ProPosition / 1000) * ms.x
                                ' Ground elevation comes from the first relief line; a riser is
                                ' skipped when no elevation is found at that station.
                                Dim CurrH = RelefLines(0).pGetCurrentH(x_poz, False)
                                If Not CurrH Is Nothing Then
                                    Dim xp = basePnt.X + x_poz * m
                                    Dim SW_pc = 0.5 * SW
                                    Dim SW_pc1 = 0.3 * SW
                                    Dim SWD_pc = 0.4 * m
                                    Dim SWD_pc1 = 0.16 * m
                                    Dim yp = (CurrH.H1.H) * m

                                    ' Each riser's walls run from the pipe top (H1_Tel at every
                                    ' position) up to SWD_pc+SWD_pc1 below the ground. Widths
                                    ' scale with SW and heights with m.
                                    gr.DrawLine(pnz, New Point(CInt(xp - SW_pc), CInt(basePnt.Y - H1_Tel * m)), New Point(CInt(xp - SW_pc), CInt(basePnt.Y - yp + SWD_pc + SWD_pc1)))
                                    gr.DrawLine(pnz, New Point(CInt(xp + SW_pc), CInt(basePnt.Y - H1_Tel * m)), New Point(CInt(xp + SW_pc), CInt(basePnt.Y - yp + SWD_pc + SWD_pc1)))

                                    Dim LSw_pc As Double = Math.Abs(SW_pc - SW_pc1)
                                    Dim rctAT_L1 As New Rectangle(New Point(CInt(xp - SW_pc), CInt(basePnt.Y - yp + SWD_pc)), New Size(CInt(2 * LSw_pc), CInt(2 * SWD_pc1)))
                                    Dim rctAT_R1 As New Rectangle(New Point(CInt(xp + SW_pc - 2 * LSw_pc), CInt(basePnt.Y - yp + SWD_pc)), New Size(CInt(2 * LSw_pc), CInt(2 * SWD_pc1)))

                                    gr.DrawArc(pnz, rctAT_L1, 180, 90)
                                    gr.DrawArc(pnz, rctAT_R1, 0, -90)

                                    Dim SW_pc2 As Double = 0.03 * m
                                    gr.DrawLine(pnz, New Point(CInt(xp - SW_pc), CInt(basePnt.Y - yp + SWD_pc + SWD_pc1)), New Point(CInt(xp + SW_pc), CInt(basePnt.Y - yp + SWD_pc + SWD_pc1)))
                                    gr.DrawLine(pnz, New Point(CInt(xp - SW_pc), CInt(basePnt.Y - yp + SWD_pc + SWD_pc1 - SW_pc2)), New Point(CInt(xp + SW_pc), CInt(basePnt.Y - yp + SWD_pc + SWD_pc1 - SW_pc2)))

                                    ' The narrower neck (±0.3·SW) rises from the collar to ground
                                    ' level.
                                    gr.DrawLine(pnz, New Point(CInt(xp - SW_pc1), CInt(basePnt.Y - yp)), New Point(CInt(xp - SW_pc1), CInt(basePnt.Y - yp + SWD_pc)))
                                    gr.DrawLine(pnz, New Point(CInt(xp + SW_pc1), CInt(basePnt.Y - yp)), New Point(CInt(xp + SW_pc1), CInt(basePnt.Y - yp + SWD_pc)))

                                    gr.DrawLine(pnz, New Point(CInt(xp - SW_pc1), CInt(basePnt.Y - yp + SWD_pc)), New Point(CInt(xp + SW_pc1), CInt(basePnt.Y - yp + SWD_pc)))

                                    Dim SWD_pc2 = 0.25 * m
                                    Dim SW_pc3 = 0.12 * SW
                                    Dim SW_pc4 = 0.055 * m
                                    Dim SW_pc5 = 0.055 * SW

                                    ' A right-hand branch sits SWD_pc2 further down the shaft and
                                    ' turns up to ground level; its two parallel lines are SW_pc4
                                    ' apart vertically and SW_pc5 apart horizontally.
                                    gr.DrawLine(pnz, New Point(CInt(xp + SW_pc), CInt(basePnt.Y - yp + SWD_pc + SWD_pc1 + SWD_pc2 - SW_pc4)), New Point(CInt(xp + SW_pc + SW_pc3 - SW_pc5), CInt(basePnt.Y - yp + SWD_pc + SWD_pc1 + SWD_pc2 - SW_pc4)))
                                    gr.DrawLine(pnz, New Point(CInt(xp + SW_pc), CInt(basePnt.Y - yp + SWD_pc + SWD_pc1 + SWD_pc2 + SW_pc4)), New Point(CInt(xp + SW_pc + SW_pc3 + SW_pc5), CInt(basePnt.Y - yp + SWD_pc + SWD_pc1 + SWD_pc2 + SW_pc4)))

                                    gr.DrawLine(pnz, New Point(CInt(xp + SW_pc + SW_pc3 - SW_pc5), CInt(basePnt.Y - yp + SWD_pc + SWD_pc1 + SWD_pc2 - SW_pc4)), New Point(CInt(xp + SW_pc + SW_pc3 - SW_pc5), CInt(basePnt.Y - yp)))
                                    gr.DrawLine(pnz, New Point(CInt(xp + SW_pc + SW_pc3 + SW_pc5), CInt(basePnt.Y - yp + SWD_pc + SWD_pc1 + SWD_pc2 + SW_pc4)), New Point(CInt(xp + SW_pc + SW_pc3 + SW_pc5), CInt(basePnt.Y - yp)))

                                End If

                            Next

                        Else
                            ' Without a container the pipe gets two outlines added to the shared
                            ' path, the second 2·_3dm higher on screen, plus optional thin lines
                            ' SWtrans inside each outline.
                            If SWtrans > 0 Then gr.DrawLine(pnz2, New Point(CInt(lft_Tel), CInt(basePnt.Y - (H1_Tel + SWtrans) * m)), New Point(CInt(rgh_Tel), CInt(basePnt.Y - (H2_Tel + SWtrans) * m)))
                            ' StartFigure before each AddLine keeps the segments separate; without
                            ' it the path would join consecutive segments with extra connecting
                            ' strokes.
                            loGrPathL.StartFigure()
                            loGrPathL.AddLine(New Point(CInt(lft_Tel), CInt(basePnt.Y - H1_Tel * m)), New Point(CInt(rgh_Tel), CInt(basePnt.Y - H2_Tel * m)))
                            loGrPathL.StartFigure()
                            loGrPathL.AddLine(New Point(CInt(lft_Tel), CInt(basePnt.Y - H1_Tel * m - 2 * _3dm)), New Point(CInt(rgh_Tel), CInt(basePnt.Y - H2_Tel * m - 2 * _3dm)))
                            If SWtrans > 0 Then gr.DrawLine(pnz2, New Point(CInt(lft_Tel), CInt(basePnt.Y - (H1_Tel - SWtrans) * m - 2 * _3dm)), New Point(CInt(rgh_Tel), CInt(basePnt.Y - (H2_Tel - SWtrans) * m - 2 * _3dm)))

                        End If
                    End If


                    ' Casings and clamps use the trimmed ends (or the container end set above);
                    ' the final flag selects clamp drawing, and the pen is switched to
                    ' Fore_BW_Color for the call and back to pColorF after.
                    If Not (t.prFut Is Nothing) Then
                        If t.prFut.GetDF > 0 Then
                            SetPen(Fore_BW_Color, 2)
                            Draw_futlar(Trubs(i), _3dm, ZoomXM, SW, m, gr, basePnt, lft_Tel, rgh_Tel, RghColW, LftColW, global_BlackPen, False)
                            SetPen(pColorF, 1)
                        End If
                    End If
                    ' A clamp is drawn only when its ObSize.y is positive.
                    If Not (t.prOboyma Is Nothing) Then
                        If t.prOboyma.ObSize.y > 0 Then
                            SetPen(Fore_BW_Color, 2)
                            Draw_futlar(Trubs(i), _3dm, ZoomXM, SW, m, gr, basePnt, lft_Tel, rgh_Tel, RghColW, LftColW, global_BlackPen, True)

                        End If
                    End If

                Catch ex As Exception

                End Try

            ElseIf _ObjName = "Сеть электроснабжения от 110 кВ" Then
                ' The 110 kV pipe is a rectangle from the axis up 2·_3dm, appended to the current
                ' path figure with no StartFigure.
                Dim lftP As New Point(CInt(lft), CInt(H1 - _3dm * 2))
                Dim rghP As New Point(CInt(rgh), CInt(H2 - _3dm * 2))

                Dim lftP1 As New Point(CInt(lft), CInt(H1))
                Dim rghP1 As New Point(CInt(rgh), CInt(H2))

                loGrPathL.AddLine(lftP, rghP)
                loGrPathL.AddLine(rghP, rghP1)
                loGrPathL.AddLine(rghP1, lftP1)
                loGrPathL.AddLine(lftP1, lftP)
                SetPen(Fore_BW_Color, ProjectWithPen)
                ' The casing call runs for every 110 kV pipe, with untrimmed ends, whether or not
                ' a casing is assigned.
                Draw_futlar(Trubs(i), _3dm, ZoomXM, SW, m, gr, basePnt, lft, rgh, RghColW, LftColW, global_BlackPen, False)
                SetPen(pColorF, 1)
            Else

                ' The left vertical piece is re-anchored on every draw: its lower end gets this
                ' pipe's start elevation and its upper end the previous pipe's end. With no
                ' previous pipe, its elevation goes to StdVal_SetHval with HStartEx.
                If Not (t.LV_Trb Is Nothing) Then
                    t.LV_Trb.AXE.base.H1.H = t.AXE.H1.H
                    If Not (t.GetPrevTrb(1) Is Nothing) Then
                        t.LV_Trb.AXE.H1.H = t.GetPrevTrb(1).AXE.base.H1.H
                    Else
                        If Not t.LV_Trb.AXE Is Nothing Then
                            If Not t.LV_Trb.AXE.H1 Is Nothing Then
                                StdVal_SetHval(HStartEx, t.LV_Trb.AXE.H1.H, True, True)
                            End If
                        End If
                    End If
                End If
                ' Mirror of the left case: the right vertical piece links this pipe's end to the
                ' next pipe's start, and with no next pipe StdVal_SetHval gets HEndEx.
                If Not (t.RV_Trb Is Nothing) Then
                    t.RV_Trb.AXE.H1.H = t.AXE.base.H1.H
                    If Not (t.GetNextTrb(1) Is Nothing) Then
                        t.RV_Trb.AXE.base.H1.H = t.GetNextTrb(1).AXE.H1.H
                    Else
                        If Not t.RV_Trb.AXE.base Is Nothing Then
                            If Not t.RV_Trb.AXE.base.H1 Is Nothing Then
                                StdVal_SetHval(HEndEx, t.RV_Trb.AXE.base.H1.H, True, True)
                            End If
                        End If
                    End If
                End If
                ' Pipe walls sit _3dm pixels above and below the axis at each end; the
                ' vertical-piece helpers get these points and the shared path.
                Dim lftP = New Point(CInt(lft), CInt(H1 - _3dm))
                Dim lftP1 = New Point(CInt(lft), CInt(H1 + _3dm))

                Dim rghP = New Point(CInt(rgh), CInt(H2 - _3dm))
                Dim rghP1 = New Point(CInt(rgh), CInt(H2 + _3dm))

                ' The right helper is told whether this is the last pipe in Trubs.
                calc_data_for_vertical_Truba_Left(Trubs(i), SW, basePnt, lft, m, lftP, lftP1, loGrPathL)
                calc_data_for_vertical_Truba_Right(Trubs(i), SW, basePnt, rgh, m, rghP, rghP1, loGrPathL, (i = Trubs.Count - 1))
                Dim TrDiaF = t.GetFUTLARDia
                If Not (t.IsKamera) Then
                    ' Cameras and pipes with ShowPipe off add no wall outlines.
                    If t.ShowPipe Then
                        loGrPathL.StartFigure()
                        loGrPathL.AddLine(lftP, rghP)
                        loGrPathL.StartFigure()
                        loGrPathL.AddLine(lftP1, rghP1)
                    End If

                    If _ObjName = "Теплосеть" Then
                        ' A heating pipe with a casing gets a channel box: half-height lftColD
                        ' around the axis, with top and bottom shifted by the offsetUPDW values
                        ' divided by 1000 and scaled by m·ZoomXM.
                        If lftColD > 0 Then
                            Dim ColDOP = t.offsetUPDW
                            Dim _2ColH1 = ColDOP.H1.H / 1000 * m * ZoomXM
                            Dim _2ColH2 = ColDOP.H2.H / 1000 * m * ZoomXM

                            Dim lftP1col = New Point(CInt(lft), CInt(H1 - lftColD - _2ColH2))
                            Dim lftP2col = New Point(CInt(lft), CInt(H1 + lftColD - _2ColH1))

                            Dim rghP1col = New Point(CInt(rgh), CInt(H2 - lftColD - _2ColH2))
                            Dim rghP2col = New Point(CInt(rgh), CInt(H2 + lftColD - _2ColH1))

                            SetPen(Fore_BW_Color, 2)
                            gr.DrawLine(global_BlackPen, lftP1col, rghP1col)
                            gr.DrawLine(global_BlackPen, lftP2col, rghP2col)

                            gr.DrawLine(global_BlackPen, lftP1col, lftP2col)
                            gr.DrawLine(global_BlackPen, rghP1col, rghP2col)
                            SetPen(pColorF, ProjectWithPen)
                        End If
                    End If
                End If

                ' Casings and clamps are drawn here for the generic branch except the heating
                ' network, whose casing diameter went into the channel box above.
                If _ObjName <> "Теплосеть" Then
                    If Not (t.prFut Is Nothing) Then
                        If t.prFut.GetDF > 0 Then
                            Dim lftF As Double = basePnt.X + (Trubs(i).AXE.x) * SW
                            Dim rghF As Double = basePnt.X + (Trubs(i).AXE.base.x) * SW

                            SetPen(Fore_BW_Color, 2)
                            Draw_futlar(Trubs(i), _3dm, ZoomXM, SW, m, gr, basePnt, lftF, rghF, RghColW, LftColW, global_BlackPen, False)
                            SetPen(pColorF, ProjectWithPen)
                        End If
                    End If
                    'ОБОЙМА
                    If Not (t.prOboyma Is Nothing) Then
                        If t.prOboyma.ObSize.y > 0 Then
                            Dim lftF As Double = basePnt.X + (Trubs(i).AXE.x) * SW
                            Dim rghF As Double = basePnt.X + (Trubs(i).AXE.base.x) * SW
                            SetPen(Fore_BW_Color, 2)
                            Draw_futlar(Trubs(i), _3dm, ZoomXM, SW, m, gr, basePnt, lftF, rghF, RghColW, LftColW, global_BlackPen, True)
                            SetPen(pColorF, 1)
                        End If
                    End If
                End If

                If _ObjName = "Теплосеть" And Not (t.IsKamera) Then
                    ' pnz is set to dash-dot for the heating axis and vertical pieces and must go
                    ' back to solid, because the same pen strokes the whole path at the end.
                    pnz.DashStyle = Drawing2D.DashStyle.DashDot
                    gr.DrawLine(pnz, New Point(CInt(lft), CInt(H1)), New Point(CInt(rgh), CInt(H2)))

                    If Not (t.LV_Trb Is Nothing) Then
                        gr.DrawLine(pnz, New Point(CInt(lft), CInt(basePnt.Y - t.LV_Trb.AXE.H1.H * m)), New Point(CInt(lft), CInt(basePnt.Y - t.LV_Trb.AXE.base.H1.H * m)))
                    End If
                    If Not (t.RV_Trb Is Nothing) Then
                        gr.DrawLine(pnz, New Point(CInt(rgh), CInt(basePnt.Y - t.RV_Trb.AXE.H1.H * m)), New Point(CInt(rgh), CInt(basePnt.Y - t.RV_Trb.AXE.base.H1.H * m)))
                    End If
                    pnz.DashStyle = Drawing2D.DashStyle.Solid

                End If

            End If
            ' Bedding is drawn for gas, 110 kV and the two duct types; _3dmPodsyppk is the fill
            ' thickness passed on, starting at the pipe radius _3d.
            If _ObjName = "Газопровод" Or _ObjName = "Сеть электроснабжения от 110 кВ" Or _ObjName = "Телефонная канализация" Or _ObjName = "Кабельная канализация" Then

                Dim _FutlR As Double = 0
                Dim _3dmPodsyppk = _3d

                ' A clamp overrides the casing radius when both exist, since its assignment comes
                ' second.
                If Not (t.prFut Is Nothing) Then _FutlR = t.prFut.GetDF / 2000
                If Not (t.prOboyma Is Nothing) Then _FutlR = t.prOboyma.ObSize.y / 2
                ' For 110 kV the bedding thickness is casing radius minus pipe radius (0.2 − 0.05
                ' = 0.15), or 0 with no casing or clamp.
                If _ObjName = "Сеть электроснабжения от 110 кВ" Then
                    If _FutlR > 0 Then
                        _3dmPodsyppk = _FutlR - _3dmPodsyppk
                    Else
                        If _ObjName = "Сеть электроснабжения от 110 кВ" Then _3dmPodsyppk = 0
                    End If
                End If

                ' A gas pipe in a casing or clamp uses that radius itself as the thickness.
                If _ObjName = "Газопровод" And _FutlR > 0 Then
                    _3dmPodsyppk = _FutlR
                End If

                Dim H3 As Double = 0
                If Not t.Plita Is Nothing Then H3 = t.Plita.HP / 1000 ' Высота плиты


                Dim lft_o = t.AXE.x
                Dim rgh_o = t.AXE.base.x
                Dim H1_o = t.AXE.H1.H
                Dim H2_o = t.AXE.base.H1.H
                ' Duct banks use twice the pipe radius and the same well-trimmed ends and re-read
                ' heights as the MostInst branch. This call is outside that branch's Try, so an
                ' error here leaves the method and Finally still runs.
                If _ObjName = "Телефонная канализация" Or _ObjName = "Кабельная канализация" Then
                    _3dmPodsyppk = 2 * _3d
                    lft_o += LftColW
                    rgh_o -= RghColW
                    H1_o = t.AXE.pGetCurrentH(t.AXE.x + LftColW, False).H1.H
                    H2_o = t.AXE.pGetCurrentH(t.AXE.base.x - RghColW, False).H1.H
                End If

                ' Slab height H3 and the bedding depth are divided by 1000 before the call.
                Pictute_draw_podsypka(gr, lft_o, rgh_o, t.AXE, _3dmPodsyppk, basePnt, m, t.Podsypka / 1000, H3, H1_o, H2_o, 30, HatchStyle.Percent30, False)

            End If


            'ФУТЛЯРЫ И ОБОЙМЫ ЗАКОНЧИЛИ

            ' если теплосеть или мостовой инстализатор считаем координаты пешек для отображении глубин 2 трубы от земли'
            If _ObjName = "Теплосеть" Or IsKLL Then
                ' For non-camera pipes the section drawing gets copies of AXE, so nothing here
                ' changes the pipe's own axis.
                If Not t.IsKamera Then

                    Dim H1p As Double = 0
                    Dim H2p As Double = 0
                    Dim realPKTLeft As piket = t.AXE.Copy(False)
                    Dim realPKTRight As piket = t.AXE.Copy(False)
                    Dim IsFreez As Boolean = False
                    ' When freezing is on, the left copy takes the channel axis heights and
                    ' IsFreez tells the section drawer.
                    If t.K_FREEZE_ <> FreezeMODE.NONE Then
                        realPKTLeft.H1 = t.kanalAXE.H1
                        realPKTLeft.base.H1 = t.kanalAXE.base.H1
                        IsFreez = True
                    End If
                    Dim sec = t.prSecSt
                    Dim SecMax As Double = 0
                    ' SecMax adds the start section's Niz, Verh and largest diameter, divided by
                    ' 1000, and stays 0 without a start section.
                    If Not sec Is Nothing Then SecMax = (sec.Niz + sec.Verh + sec.GetMaxDia) / 1000

                    Dim BETON_ As Double
                    Dim H3 As Double
                    Dim H3p, H4p As Double
                    Dim HpN1 As Double
                    Dim HpN2 As Double
                    Dim HpV1 As Double
                    Dim HpV2 As Double

                    ' With both start and end sections the floor elevations at each end are
                    ' computed from the start section, and both sections go to the drawer.
                    If Not (t.prSecSt Is Nothing) And Not (t.prSecEn Is Nothing) Then
                        HpN1 = Trubs(i).GetOtmPolaKanala(False, sec)
                        HpN2 = Trubs(i).GetOtmPolaKanala(True, sec)

                        ' Если есть спецсечения на КНС
                        Picture_Draw_Specif_Teploset(gr, lft, rgh, realPKTLeft, _3d, basePnt, m, t.prSecSt, t.prSecEn, H1p, H2p, t.DHLeft, t.DHRight, IsFreez, realPKTRight, HpN1, HpN2, SecMax, Nothing, Trubs(i).DrawDia, ZoomXM)


                    ElseIf (t.prSecSt Is Nothing Or t.prSecEn Is Nothing) And Not (prdefSec Is Nothing) Then
                        ' Если Есть спецсечение не на КНС
                        HpN1 = Trubs(i).GetOtmPolaKanala(False, prdefSec)
                        ' Runs whenever either section is missing and prdefSec exists; prdefSec
                        ' then serves as both start and end section.
                        HpN2 = Trubs(i).GetOtmPolaKanala(True, prdefSec)

                        Picture_Draw_Specif_Teploset(gr, lft, rgh, realPKTLeft, _3d, basePnt, m, prdefSec, prdefSec, H1p, H2p, t.DHLeft, t.DHRight, IsFreez, realPKTRight, HpN1, HpN2, SecMax, Nothing, Trubs(i).DrawDia, ZoomXM)

                    End If

                    H3p = 0
                    H4p = _3d
                    If Not (t.prFut Is Nothing) Then H3p = t.prFut.DF / 2000

                    BETON_ = t.AXE.x
                    H3 = t.AXE.base.x

                    HpV1 = psm_User.functions.psm_GetNizTranshei(Trubs(i), False, False, False)
                    HpV2 = psm_User.functions.psm_GetNizTranshei(Trubs(i), True, False, False)
                    HpN2 = 0
                    If Not t.Plita Is Nothing Then HpN2 = t.Plita.HP / 1000
                Else
                    ' A camera is drawn as a box whose bottom is at the REF_Cam_H.X screen level
                    ' and whose height is REF_Cam_H.Y pixels.
                    SetPen(Fore_BW_Color, 2)
                    gr.DrawLine(global_BlackPen, New PointF(CSng(lft), CSng(REF_Cam_H.X)), New PointF(CSng(lft), CSng(REF_Cam_H.X - REF_Cam_H.Y)))
                    gr.DrawLine(global_BlackPen, New PointF(CSng(lft), CSng(REF_Cam_H.X - REF_Cam_H.Y)), New PointF(CSng(rgh), CSng(REF_Cam_H.X - REF_Cam_H.Y)))
                    gr.DrawLine(global_BlackPen, New PointF(CSng(rgh), CSng(REF_Cam_H.X)), New PointF(CSng(rgh), CSng(REF_Cam_H.X - REF_Cam_H.Y)))
                    gr.DrawLine(global_BlackPen, New PointF(CSng(rgh), CSng(REF_Cam_H.X)), New PointF(CSng(lft), CSng(REF_Cam_H.X)))
                    ' The bedding and concrete lines lie below the box bottom at Podsypka and
                    ' Podsypka+Betonka divided by 1000, times m, so the concrete line sits under
                    ' the bedding.
                    If t.Podsypka > 0 Then
                        gr.DrawLine(global_BlackPen, New PointF(CSng(lft), CSng(REF_Cam_H.X + (t.Podsypka / 1000 * m))), New PointF(CSng(rgh), CSng(REF_Cam_H.X + (t.Podsypka / 1000 * m))))

                    End If
                    If t.Betonka > 0 Then
                        gr.DrawLine(global_BlackPen, New PointF(CSng(lft), CSng(REF_Cam_H.X + ((t.Podsypka + t.Betonka) / 1000 * m))), New PointF(CSng(rgh), CSng(REF_Cam_H.X + ((t.Podsypka + t.Betonka) / 1000 * m))))
                    End If
                    SetPen(pColorF, 1)

                End If
            End If

            t = Nothing
        Next

        ' Every outline collected in the loop is stroked once with the solid 2 px pen, so they all
        ' share one style regardless of the pen changes above.
        gr.DrawPath(pnz, loGrPathL)
        Finally
            ' Disposal runs even when an exception leaves the loop, releasing the path and both
            ' pens.
            If loGrPathL IsNot Nothing Then loGrPathL.Dispose()
            pnz.Dispose()
            pnz2.Dispose()
        End Try

    End Sub

End Class
End Namespace
