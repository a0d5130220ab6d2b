' Draws one manhole of a pipe section on a profile drawing: the left manhole at the section start,
' or the right one at its end when flLastCol is True. Horizontal positions are multiplied by the
' scale ms.x, while heights are passed unscaled, and every shape goes through Fmain_ drawing calls
' onto the given Graphics. The outline depends on the communication type: a U-shaped pit for water
' and pressure sewer lines, a chamber with a shaft for cable blocks and heating networks, and a
' neck, walls and bottom for other gravity lines. A heating network also rewrites the stored
' bottom level of the column, and the final level is handed to VALLEVO_DRAW_CONSTRUCTIVE.
' LevelCopy supplies height overrides without touching the column's own ground points.
Option Strict Off
Option Explicit On

Imports System.Math
Imports obmevel.psm_knl.psm_Global.psm_Vars
Imports obmevel.psm_knl.psm_Kernel.Communic

Namespace psm_Kernel

Partial Public Class Trassa
    Inherits sys_filter_propertyBase

    ''' <summary>
    ''' Draws the manhole of trb on its left side, or on its right side when flLastCol is True.
    ''' prevTrb is the section joined on the left, MIN_ADD caps the bottom when it is above
    ''' HErrVAl(), and realPnt is only passed on to VALLEVO_DRAW_CONSTRUCTIVE.
    ''' </summary>
    Private Sub VALLEVO_ONE_DRAW(trb As Communic, prevTrb As Communic, ByVal flLastCol As Boolean,
                                 gr As System.Drawing.Graphics, pn As System.Drawing.Pen, ByVal MIN_ADD As Double, ByVal realPnt As piket)
        Dim c1 As DataColdec = Nothing

        ' A hidden column, or a side without column data, draws nothing.
        If flLastCol And Not trb.RColVis Then Exit Sub
        If (Not flLastCol) And Not trb.LColVis Then Exit Sub

        If flLastCol Then
            c1 = trb.dtColRight
        Else
            c1 = trb.dtColLeft
        End If
        If c1 Is Nothing Then Exit Sub

        ' Both values are half of cDia divided by 1000, so the walls sit symmetrically about the
        ' axis; cDia 1000 at axis 120.0 gives LEFT_ 119.5 and RIGHT_ 120.5.
        Dim cDia As Double = c1.cDia / 2000
        Dim wall As Double = c1.cDia / 2000

        Dim Hzem0 As piket = c1.Hzem0
        Dim Hzem1 As piket = c1.Hzem1
        Dim Hzem2 As piket = c1.Hzem2

        'Если выбрана отметка заложения колодца - отрисовываем на этом уровне
        If Not flLastCol And trb.L_SelectZemValForVallevo > HErrVAl() Then
            ' Copies are used so the column's stored points keep their heights; the right column
            ' uses R_SelectZemValForVallevo the same way.
            Hzem0 = LevelCopy(Hzem0, trb.L_SelectZemValForVallevo)
            Hzem1 = LevelCopy(Hzem1, trb.L_SelectZemValForVallevo)
            Hzem2 = LevelCopy(Hzem2, trb.L_SelectZemValForVallevo)
        Else
            If flLastCol And trb.R_SelectZemValForVallevo > HErrVAl() Then
                Hzem0 = LevelCopy(Hzem0, trb.R_SelectZemValForVallevo)
                Hzem1 = LevelCopy(Hzem1, trb.R_SelectZemValForVallevo)
                Hzem2 = LevelCopy(Hzem2, trb.R_SelectZemValForVallevo)
            End If
        End If

        ' Hzem0 is still the same object as c1.Hzem0 only when no level was selected, so the label
        ' sits above TopZem(); otherwise it sits above the selected level.
        Dim sgZem As Double = IIf(Hzem0 Is c1.Hzem0, c1.TopZem(), Hzem0.H1.H)

        ' Only x coordinates are multiplied by k; heights are used as they are.
        Dim k As Double = ms.x
        ' trb.AXE.x is the section start and AXE.base.x is its end.
        Dim prev As Double = IIf(flLastCol, trb.AXE.base.x, trb.AXE.x)

        Dim LEFT_, RIGHT_ As Double
        LEFT_ = prev - cDia
        RIGHT_ = prev + wall

        Dim v As String = "∅" + c1.cDia.ToString

        ' The diameter label goes 0.5 above ground on the axis, rotated by PI/2, in the colour
        ' SelectColor_Diam gives for that diameter.
        Dim pkol As New piket(prev * k, sgZem + 0.5, Nothing, Nothing, Nothing, Nothing, "", False)

        Dim clr As Integer = SelectColor_Diam(c1.cDia)
        Fmain_._DrawText_(pkol, v, clr, gr, Fmain_.gkfnt, PI / 2, 0)

        'ковер
        Dim d1 As Double = 0.4

        ' Left1 and Right1 lie 0.4 outside the walls and bound the dashed outline drawn for cable
        ' blocks and heating networks.
        Dim Left1 As Double = LEFT_ - d1
        Dim Right1 As Double = RIGHT_ + d1

        Dim Ho As Double
        Dim Flag1 As Boolean
        Dim Legal As Boolean
        Dim sam As Boolean

        ' Ho, the neck width divided by 1000, gives the shaft half-width Ho/2 in the chamber
        ' outline.
        Ho = c1.Wgorlovina / 1000
        Flag1 = True

        Legal = TypeComm = "Лотковый водосбор"

        sam = TypeComm = "Теплосеть"

        ' For these types, and for gravity lines at a chain start, at a right column or of tray or
        ' heating type, drawing follows the visibility flag of the side being drawn.
        If TypeComm = "Водопровод" Or
            TypeComm = "Напорная канализация" Or
            Legal Or
            sam Then
            Flag1 = trb.LColVis
            If flLastCol Then
                Flag1 = trb.RColVis
            End If
        End If
        If IsSamotek(False) And
         ((prevTrb Is Nothing) Or flLastCol Or Legal Or sam) Then
            Flag1 = trb.LColVis
            If flLastCol Then
                Flag1 = trb.RColVis
            End If
        End If

        ' Without both wall-top points Hzem1 and Hzem2, nothing further is drawn, including the
        ' constructive part.
        If Flag1 And Hzem1 IsNot Nothing And Hzem2 IsNot Nothing Then

            Dim hp_ As Double = HErrVAl()
            Dim zi As Integer
            Dim h As Double
            Dim p1 As piket

            ' Each RZems height is marked by a 0.05 ellipse on the axis; a failing point is
            ' skipped so the rest still draw.
            If IsSamotek(False) Or (TypeComm = "Водопровод") Or (TypeComm = "Напорная канализация") Then
                If c1.RZems IsNot Nothing Then
                    If c1.RZems.Count >= 1 Then
                        For zi = 0 To c1.RZems.Count - 1
                            Try
                                h = 0.05

                                p1 = c1.RZems(zi)
                                If Fmain_ IsNot Nothing Then Call Fmain_._DrawEllipce(New piket(prev * k, p1.H1.H, Nothing, Nothing, Nothing, Nothing, "", False), h, h, 0, gr, 1, 200)
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If
            End If

            Dim Otstup As Double

            ' Water and pressure sewer lines get a U-shaped pit whose bottom lies SelectOtstupDno
            ' below the pipe level.
            If Str_FindSubStr(TypeComm, "Водопровод", True, 0) Or
                     Str_FindSubStr(TypeComm, "Напорная канализация", True, 0) Then

                Otstup = 0.3

                ' A right column takes the section end height; a left one takes the lower of the
                ' previous section's end and this section's start. Example: 98.40 and 98.55 with
                ' an offset of 0.30 give a bottom of 98.10.
                If flLastCol Then
                    Otstup = SelectOtstupDno(trb, Nothing, c1)
                    hp_ = trb.AXE.base.H1.H
                Else
                    Dim h_prev1 As Communic

                    h_prev1 = trb.GetPrevTrb(1)

                    Otstup = SelectOtstupDno(h_prev1, trb, c1)
                    If Not h_prev1 Is Nothing Then
                        hp_ = Min(h_prev1.AXE.base.H1.H, trb.AXE.H1.H)
                    Else
                        hp_ = trb.AXE.H1.H
                    End If
                End If

                hp_ = hp_ - Otstup

                Dim r As Integer

                r = color
                If Not Fmain_ Is Nothing Then
                    ' The left wall runs from Hzem1 down to the bottom, then the bottom line, then
                    ' the right wall up to Hzem2.
                    Call Fmain_._DrawLine(LEFT_ * k, Hzem1.H1.H, LEFT_ * k, hp_, r, gr, pn)
                    Call Fmain_._DrawLine(LEFT_ * k, hp_, RIGHT_ * k, hp_, r, gr, pn)
                    Call Fmain_._DrawLine(RIGHT_ * k, Hzem2.H1.H, RIGHT_ * k, hp_, r, gr, pn)
                End If
            ElseIf IsSamotek(False) Or (TypeComm = "Теплосеть") Then
                Dim size As Double = 0
                Dim size_prev As Double = 0

                ' For a cable block sewer, pipe levels are lowered by the project diameter divided
                ' by 1000.
                If isBlockKabKanaliz() Then
                    size = trb.GetProjectDia(False) / 1000
                End If

                ' hp_left is the pipe level at the manhole axis; for a left column, hp_ is the
                ' level at the right wall.
                Dim hp_left As Double = trb.AXE.pGetCurrentH(prev, False).H1.H - size

                Dim ax1 As piket
                Dim ag, sizeLeft, sizeRight, ag4 As Double

                If flLastCol = False Then
                    Try
                        hp_ = trb.AXE.pGetCurrentH(RIGHT_, False).H1.H - size
                    Catch ex As Exception

                    End Try
                End If

                ax1 = Nothing

                ' With no prevTrb, the first member access throws; the Catch leaves ax1 Nothing,
                ' and the levels keep this section's values only.
                Try
                    If isBlockKabKanaliz() Then
                        size_prev = prevTrb.GetProjectDia(False) / 1000
                    End If

                    ax1 = prevTrb.AXE
                    hp_ = Min(ax1.pGetCurrentH(LEFT_, False).H1.H - size_prev, hp_)
                    hp_left = Min(ax1.pGetCurrentH(prev, False).H1.H - size_prev, hp_left)
                Catch ex As Exception

                End Try

                ' The bottom is the lowest level found: 98.30 at the axis and 98.10 at the right
                ' wall give 98.10.
                hp_ = Math.Min(hp_left, hp_)

                ' Example: a bottom of 98.10 with MIN_ADD 97.90 becomes 97.90; a bottom not above
                ' HErrVAl() takes MIN_ADD directly.
                If MIN_ADD > HErrVAl() Then
                    If hp_ > HErrVAl() Then
                        hp_ = Min(hp_, MIN_ADD)
                    Else
                        hp_ = MIN_ADD
                    End If
                End If

                ' A fixed bottom ("Да") replaces every computed value.
                If c1.FixedDno = "Да" Then hp_ = c1.cDno

                ' ag is where the left wall ends: the previous section's level at LEFT_ for a left
                ' column, this section's level at LEFT_ for a right column, otherwise the bottom.
                ag = hp_
                Try
                    If ax1 IsNot Nothing And Not flLastCol Then ag = ax1.pGetCurrentH(LEFT_, False).H1.H
                Catch ex As Exception

                End Try

                ' Each wall end is raised by the diameter of the pipe entering on that side. This
                ' section's pipe enters the right wall of a left column and the left wall of a
                ' right column; prevTrb's pipe enters the left wall of a left column.
                sizeLeft = IIf(flLastCol, trb.GetProjectDia(False) / 1000, 0)
                sizeRight = IIf(flLastCol, 0, trb.GetProjectDia(False) / 1000)
                If prevTrb IsNot Nothing And Not flLastCol Then sizeLeft = prevTrb.GetProjectDia(False) / 1000

                Dim simple_sz As Double

                ' For a right column, hp_ was not taken from a right-wall level, so the lower of
                ' the level at LEFT_ and at the axis is used. It is combined with hp_ only when
                ' hp_ is above HErrVAl() and the level is nonzero.
                If flLastCol Then
                    Try
                        simple_sz = Min(trb.AXE.pGetCurrentH(LEFT_, False).H1.H, hp_left)
                        If hp_ > HErrVAl() And simple_sz <> 0 Then
                            hp_ = Min(simple_sz, hp_)
                        Else
                            hp_ = simple_sz
                        End If

                        ag = trb.AXE.pGetCurrentH(LEFT_, False).H1.H
                    Catch ex As Exception

                    End Try
                End If

                ' ag4, the right wall end, is this section's level at RIGHT_ and falls back to the
                ' bottom.
                ag4 = hp_
                Try
                    ag4 = trb.AXE.pGetCurrentH(RIGHT_, False).H1.H
                Catch ex As Exception

                End Try

                ' For a heating network the stored bottom of c1, unless it is fixed, is overwritten with
                ' the section start (the end for a right manhole) minus cZazor in mm. Example: 98.40 with
                ' cZazor 200 gives 98.20.
                Try
                    If sam And c1.FixedDno <> "Да" Then
                        c1.cDno = trb.AXE.H1.H
                        If flLastCol Then
                            c1.cDno = trb.AXE.base.H1.H
                        End If

                        c1.cDno -= c1.cZazor / 1000
                    End If
                Catch ex As Exception

                End Try

                ' hShaft is the depth from ground to the chamber roof: ground 100.00, cDno 98.20
                ' and cH 1500 give 0.30, so the roof lies at 99.70. The shaft sides at ±Ho/2 go
                ' down to the roof, the roof meets the walls, and the walls run down to cDno.
                If isBlockKabKanaliz() Or sam Then
                    Dim hShaft As Double = Hzem0.H1.H - c1.cDno - c1.cH / 1000
                    Dim r As Integer = color
                    Dim pen As System.Drawing.Pen
                    Dim dash As Double

                    If Fmain_ IsNot Nothing Then
                        Call Fmain_._DrawLine((prev - Ho / 2) * k, Hzem0.H1.H, (prev - Ho / 2) * k, Hzem0.H1.H - hShaft, r, gr, pn)
                        Call Fmain_._DrawLine((prev - Ho / 2) * k, Hzem0.H1.H - hShaft, LEFT_ * k, Hzem0.H1.H - hShaft, r, gr, pn)
                        Call Fmain_._DrawLine(LEFT_ * k, Hzem0.H1.H - hShaft, LEFT_ * k, c1.cDno, r, gr, pn)
                        Call Fmain_._DrawLine(LEFT_ * k, c1.cDno, RIGHT_ * k, c1.cDno, r, gr, pn)
                        Call Fmain_._DrawLine(RIGHT_ * k, Hzem0.H1.H - hShaft, RIGHT_ * k, c1.cDno, r, gr, pn)
                        Call Fmain_._DrawLine((prev + Ho / 2) * k, Hzem0.H1.H, (prev + Ho / 2) * k, Hzem0.H1.H - hShaft, r, gr, pn)
                        Call Fmain_._DrawLine((prev + Ho / 2) * k, Hzem0.H1.H - hShaft, RIGHT_ * k, Hzem0.H1.H - hShaft, r, gr, pn)

                        ' Existing chambers have c1.pContur filled with PR_EXIST_COLOR.
                        If c1.Status = "Существующий" Then
                            Call Fmain_._Draw_fill_region(c1.pContur, gr, False, PR_EXIST_COLOR, 180)
                        End If
                    End If

                    ' The dashed outer outline ends 0.1 below cDno; its pen is created here and
                    ' disposed after use.
                    pen = New System.Drawing.Pen(acad_convert_color(7), 0.5F)
                    pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
                    dash = 0.1
                    If Fmain_ IsNot Nothing Then
                        Call Fmain_._DrawLine(Left1 * k, Hzem0.H1.H, Left1 * k, c1.cDno - dash, 7, gr, pen)
                        Call Fmain_._DrawLine(Right1 * k, Hzem0.H1.H, Right1 * k, c1.cDno - dash, 7, gr, pen)
                        Call Fmain_._DrawLine(Left1 * k, c1.cDno - dash, Right1 * k, c1.cDno - dash, 7, gr, pen)
                    End If
                    pen.Dispose()
                Else
                    Dim halfNeck As Double = c1.Wgorlovina / 2000
                    Dim hTop As Double = c1.cVerh
                    Dim hNeck As Double = Hzem0.H1.H - c1.cVerh
                    Dim r As Integer = color

                    If Fmain_ IsNot Nothing Then
                        ' cVerh is used as an absolute level. When it lies below ground, the neck
                        ' and shoulders are drawn; otherwise the walls rise straight to Hzem1 and
                        ' Hzem2.
                        If hNeck > 0 Then
                            Call Fmain_._DrawLine(prev * k - halfNeck * k, Hzem0.H1.H, prev * k - halfNeck * k, hTop, r, gr, pn)
                            Call Fmain_._DrawLine(prev * k - halfNeck * k, hTop, LEFT_ * k, hTop, r, gr, pn)
                            ' Walls stop at the top of the pipe on each side, ag + sizeLeft and
                            ' ag4 + sizeRight, so the pipe opening stays undrawn.
                            Call Fmain_._DrawLine(LEFT_ * k, hTop, LEFT_ * k, ag + sizeLeft, r, gr, pn)
                            Call Fmain_._DrawLine(prev * k + halfNeck * k, Hzem0.H1.H, prev * k + halfNeck * k, hTop, r, gr, pn)
                            Call Fmain_._DrawLine(prev * k + halfNeck * k, hTop, RIGHT_ * k, hTop, r, gr, pn)
                            Call Fmain_._DrawLine(RIGHT_ * k, hTop, RIGHT_ * k, ag4 + sizeRight, r, gr, pn)
                        Else
                            Call Fmain_._DrawLine(LEFT_ * k, Hzem1.H1.H, LEFT_ * k, ag + sizeLeft, r, gr, pn)
                            Call Fmain_._DrawLine(RIGHT_ * k, Hzem2.H1.H, RIGHT_ * k, ag4 + sizeRight, r, gr, pn)
                        End If
                    End If

                    ' zazor lowers the drawn bottom below hp_; a fixed bottom is drawn at its own
                    ' level with no gap.
                    Dim zazor As Double = c1.cZazor / 1000
                    If c1.FixedDno = "Да" Then zazor = 0

                    If IsSamotek(False) And isNVK() Then
                        If psmSettings.Oforml_OUT_PEREPAD = "Да" Then
                            ' A drop riser is drawn only when the two wall levels differ by more
                            ' than 0.5, and it stands beside the wall with the higher level.
                            If Abs(ag - ag4) > 0.5 Then
                                Dim lift As Double = 0.3
                                Dim ht As Double = 0.1
                                Dim Y_max As Double = Max(ag, ag4) + lift

                                Dim xx As Double = 0.2 * k

                                Dim d_pipe As Double = trb.GetProjectDia(False) / 1000

                                ' Example: ag 97.00, ag4 98.00 and sizeLeft 0.30 with a prevTrb
                                ' put the riser 0.3 inside the right wall, with its 0.4-wide cap
                                ' at 98.30. It runs down to 97.40 and slants to the axis at 97.30.
                                Dim previous_pipe_is_lower As Boolean = ag4 > ag

                                If previous_pipe_is_lower Then
                                    If Not prevTrb Is Nothing Then
                                        d_pipe = sizeLeft
                                    End If
                                End If

                                Dim yy As Double = Min(ag, ag4) + d_pipe

                                Dim xxx As Double = IIf(previous_pipe_is_lower, (RIGHT_ - 0.3) * k, (LEFT_ + 0.3) * k)

                                Dim p_line_gray As New System.Drawing.Pen(System.Drawing.Brushes.Black, 2)

                                Fmain_._DrawLine(xxx - xx, Y_max, xxx + xx, Y_max, 7, gr, p_line_gray)
                                Fmain_._DrawLine(xxx, Y_max, xxx, yy + ht, 7, gr, p_line_gray)
                                Fmain_._DrawLine(xxx, yy + ht, prev * k, yy, 7, gr, p_line_gray)

                                p_line_gray.Dispose()
                            End If
                        End If
                    End If

                    If Not Fmain_ Is Nothing Then
                        ' Below the pipe openings, the walls continue down to hp_ - zazor, and a
                        ' horizontal line joins them there.
                        Call Fmain_._DrawLine(LEFT_ * k, hp_ - zazor, LEFT_ * k, ag, r, gr, pn)
                        Call Fmain_._DrawLine(LEFT_ * k, hp_ - zazor, RIGHT_ * k, hp_ - zazor, r, gr, pn)
                        Call Fmain_._DrawLine(RIGHT_ * k, hp_ - zazor, RIGHT_ * k, ag4, r, gr, pn)

                        Dim bottom As Double = 0.15
                        ' Unless constructor mode is checked, a 0.15-thick slab is filled under
                        ' the bottom, cDia/1000 + 0.2 wide, in colour 5 for a fixed bottom and 0
                        ' otherwise. Its size is unscaled, just as the highlight width below is
                        ' divided by k.
                        If Not Fmain_.vallevo_constructor.Checked Then
                            Dim ou As Integer = IIf(c1.FixedDno = "Да", 5, 0)
                            Call Fmain_._DrawFillRect(New piket(prev * k, hp_ - bottom - zazor, Nothing, Nothing, Nothing, Nothing, "", False),
                                                      New piket(cDia + wall + 0.2, bottom, Nothing, Nothing, Nothing, Nothing, "", False),
                                                      ou, gr, 150, False, False)
                        End If
                    End If
                End If
            End If

            If Not Fmain_ Is Nothing Then
                ' Flag_find_vallevo 1 marks any column, -1 only left columns. A column whose
                ' scaled axis lies strictly inside Rect_Col gets a colour 77 rectangle as wide as
                ' Rect_Col, placed at hp_, with a height of ground minus hp_ minus
                ' Hgorlovina/1000.
                If Fmain_.Flag_find_vallevo <> 0 Then
                    If Fmain_.Flag_find_vallevo = 1 Or
                        (Not flLastCol And Fmain_.Flag_find_vallevo = -1) Then
                        Dim km As piket = Fmain_.Rect_Col

                        If prev * k > km.x And prev * k < km.base.x Then
                            Dim widthR As Double = km.base.x - km.x
                            Dim HH As Double = Hzem0.H1.H - hp_ - c1.Hgorlovina / 1000
                            Dim x0 As Double = km.x + widthR / 2

                            Call Fmain_._DrawFillRect(New piket(x0, hp_, Nothing, Nothing, Nothing, Nothing, "", False),
                                                      New piket(widthR / k, HH, Nothing, Nothing, Nothing, Nothing, "", False),
                                                      77, gr, 150, False, False)
                        End If
                    End If
                End If
            End If

            ' Errors here, including those raised in VALLEVO_DRAW_CONSTRUCTIVE, are caught and end
            ' the method quietly.
            Try

                ' The level passed on is the section level at the axis (the end point for a right
                ' column), lowered to prevTrb's level there and capped by MIN_ADD. If the lookups
                ' fail, the bottom hp_ is used.
                Dim h_hzem0 As Double = hp_

                Try
                    h_hzem0 = CDbl(IIf(flLastCol, trb.AXE.base.pGetCurrentH(prev, False).H1.H,
                            trb.AXE.pGetCurrentH(prev, False).H1.H))

                    If Not prevTrb Is Nothing Then
                        h_hzem0 = Min(prevTrb.AXE.pGetCurrentH(prev, False).H1.H, h_hzem0)
                    End If

                Catch ex As Exception

                End Try

                If MIN_ADD > HErrVAl() Then
                    h_hzem0 = Min(h_hzem0, MIN_ADD)
                End If

                Call VALLEVO_DRAW_CONSTRUCTIVE(gr, c1, h_hzem0, prev, trb, flLastCol, realPnt)

            Catch ex As Exception

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Returns a new point at src's x and y with height h, or Nothing for Nothing. Because it is a
    ''' new object, the reference test on Hzem0 in VALLEVO_ONE_DRAW can tell that an override was
    ''' applied.
    ''' </summary>
    Private Shared Function LevelCopy(ByVal src As piket, ByVal h As Double) As piket
        If src Is Nothing Then Return Nothing
        Return New piket(src.x, src.y, New descrH(h), Nothing, Nothing, Nothing, "", False)
    End Function

End Class
End Namespace
