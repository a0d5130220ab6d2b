' Draws a side-view picture of the Kran_PPU item attached to a Communic, using the dimensions read
' from a catalog record. The item is placed at its position along the axis, and the outline of its
' body is rotated to the axis slope. Stacked rectangles reaching up to ground level are drawn
' beneath and above it. All shapes go through Fmain_'s drawing helpers onto a Graphics. The same
' partial class also builds a start/now timestamp string and copies heights between a Communic and
' its LV_Trb and RV_Trb neighbours.
Imports obmevel.psm_knl.psm_User
Imports obmevel.psm_knl.psm_acad_Global
Imports obmevel.psm_knl.psm_Global

Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase


#Region " Procedure Picture_kran_PPU "

    ''' <summary>
    ''' Horizontal values are multiplied by the scale ms.x, while heights stay unscaled; BasePnt and
    ''' m turn model coordinates into pixels only for the filled polygon. Any exception, such as a
    ''' catalog field that CDbl cannot parse, ends the drawing silently, and shapes already drawn
    ''' stay on the Graphics.
    ''' </summary>
    Sub Picture_kran_PPU(trb As Communic, gr As Drawing.Graphics, BasePnt As Drawing.Point, m As Double)
        If Fmain_ Is Nothing Then Exit Sub
        ' Nothing is drawn when ShowObj holds the literal "Нет".
        If trb.trb_Kran_PPU.ShowObj = "Нет" Then Exit Sub

        Dim pplName As String = trb.trb_Kran_PPU.Ppu_Elem_Name
        Try
            Dim mst As Double = ms.x
            ' The catalog record is a colon-separated string. Fields 1 to 5 are used below as
            ' millimetre sizes, and each is divided by 1000.
            Dim ppuElStr As String = functions.AutoSelect_PPU_ELE_byName_Catalog(psm_Vars.GlobalDB_, 2, pplName, trb)
            Dim ppuEl() As String = ppuElStr.Split(":"c)

            ' posX1 is in millimetres and is added to the axis start x to get the item's position
            ' along the axis before scaling.
            Dim piketOSI As Double = trb.AXE.x + trb.trb_Kran_PPU.posX1 / 1000
            Dim OsiAbsH As Double = trb.AXE.pGetCurrentH(piketOSI, False).H1.H
            Dim _RedZem As Double = trb.MyTrassa.GetRedZem(piketOSI)

            ' When GetRedZem returns the HErrVAl marker, the ground level comes from the first
            ' relief line instead, queried at the already scaled position.
            If _RedZem = HErrVAl() Then _RedZem = trb.MyTrassa.RelefLines(0).pGetCurrentH(piketOSI * mst, False).H1.H

            'координаты центра кран балки
            piketOSI *= mst

            Dim SaddleToSection As Double = 0
            ' When Str_FindSubStr finds "загл" in the element name, the right-hand flange is
            ' pushed outward by 0.6 scaled units, and the body shrinks by the same amount.
            If Str_FindSubStr(trb.trb_Kran_PPU.Ppu_Elem_Name, "загл", True, 0) Then SaddleToSection = 0.6 * mst

            Dim TrubaOutD As Double = CDbl(ppuEl(4)) / 1000 * mst
            Dim SaddleW As Double = 0.1 * mst
            Dim SaddleLedge As Double = 0.45 * mst

            ' For example, with field 4 equal to 2000 and mst equal to 1, TrubaOutD is 2.0.
            ' TrubaWDth is 2.0 - 2*(0.1+0.45) = 0.9, or 0.3 when the "загл" offset applies.
            Dim TrubaWDth As Double = TrubaOutD - 2 * (SaddleW + SaddleLedge) - SaddleToSection
            Dim SaddleH As Double = CDbl(ppuEl(1)) / 1000
            Dim l1 As Double = CDbl(ppuEl(2)) / 1000


            ' The twelve vertices go clockwise from the lower right. The central body has
            ' half-width TrubaWDth/2 and height l1. It steps out on each side to flanges of height
            ' SaddleH, and only the right flange includes SaddleToSection.
            Dim pls(11) As piket
            pls(0) = New piket(piketOSI + TrubaWDth / 2, OsiAbsH - l1 / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            pls(1) = New piket(piketOSI + TrubaWDth / 2 + SaddleW, OsiAbsH - SaddleH / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            pls(2) = New piket(piketOSI + TrubaWDth / 2 + SaddleW + SaddleLedge + SaddleToSection, OsiAbsH - SaddleH / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            pls(3) = New piket(piketOSI + TrubaWDth / 2 + SaddleW + SaddleLedge + SaddleToSection, OsiAbsH + SaddleH / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            pls(4) = New piket(piketOSI + TrubaWDth / 2 + SaddleW, OsiAbsH + SaddleH / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            pls(5) = New piket(piketOSI + TrubaWDth / 2, OsiAbsH + l1 / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            pls(6) = New piket(piketOSI - TrubaWDth / 2, OsiAbsH + l1 / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            pls(7) = New piket(piketOSI - TrubaWDth / 2 - SaddleW, OsiAbsH + SaddleH / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            pls(8) = New piket(piketOSI - TrubaWDth / 2 - SaddleW - SaddleLedge, OsiAbsH + SaddleH / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            pls(9) = New piket(piketOSI - TrubaWDth / 2 - SaddleW - SaddleLedge, OsiAbsH - SaddleH / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            pls(10) = New piket(piketOSI - TrubaWDth / 2 - SaddleW, OsiAbsH - SaddleH / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            pls(11) = New piket(piketOSI - TrubaWDth / 2, OsiAbsH - l1 / 2, Nothing, Nothing, Nothing, Nothing, "", False)


            ' Angle is the slope between the axis start and base heights over the scaled
            ' horizontal length. It is used to rotate the outline and the marker about the point
            ' (piketOSI, OsiAbsH).
            Dim Angle As Double = Math.Atan((trb.AXE.base.H1.H - trb.AXE.H1.H) / ((trb.AXE.base.x - trb.AXE.x) * mst))

            Dim iRes As Integer = 0

            Dim SinGr As Double = Math.Sin(Angle)
            Dim CosGr As Double = Math.Cos(Angle)

            Dim nPikets As piket = Nothing
            Dim rpPos As PointF() = Nothing

            Dim znak() As piket = Nothing

            Dim dx As Double = 0
            ' The "загл" check runs second, so it wins over "возд" and leaves dx at 0. Field 5 is
            ' only read when "возд" is present.
            If Str_FindSubStr(pplName, "возд", True, 0) Then dx = CDbl(ppuEl(5)) / 2000 * mst
            If Str_FindSubStr(pplName, "загл", True, 0) Then dx = 0
            ' Points 0 and 1 form a vertical marker rising field 3 above the body top at +dx.
            ' Points 2 and 3 form a tick 0.1 wide across its top, and this tick width is not
            ' scaled by mst. Points 4 and 5 mirror the marker at -dx.
            Dim LeftRight(5) As piket
            LeftRight(0) = New piket(piketOSI + dx, OsiAbsH + l1 / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            LeftRight(1) = New piket(piketOSI + dx, OsiAbsH + l1 / 2 + CDbl(ppuEl(3)) / 1000, Nothing, Nothing, Nothing, Nothing, "", False)

            LeftRight(2) = New piket(piketOSI + dx - 0.05, OsiAbsH + l1 / 2 + CDbl(ppuEl(3)) / 1000, Nothing, Nothing, Nothing, Nothing, "", False)
            LeftRight(3) = New piket(piketOSI + dx + 0.05, OsiAbsH + l1 / 2 + CDbl(ppuEl(3)) / 1000, Nothing, Nothing, Nothing, Nothing, "", False)

            LeftRight(4) = New piket(piketOSI - dx, OsiAbsH + l1 / 2, Nothing, Nothing, Nothing, Nothing, "", False)
            LeftRight(5) = New piket(piketOSI - dx, OsiAbsH + l1 / 2 + CDbl(ppuEl(3)) / 1000, Nothing, Nothing, Nothing, Nothing, "", False)


            'получаем относительную отметку низа кран балки
            Dim TrubaBasement As Double = 0

            Try
                ' If reading prSecSt fails, Fniz is taken from the route's default section
                ' instead.
                TrubaBasement = trb.prSecSt.Fniz / 1000
            Catch ex As Exception
                TrubaBasement = trb.MyTrassa.prdefSec.Fniz / 1000
            End Try


            ' The lowest stacked rectangle starts at the flange bottom, lowered by the Fniz
            ' offset.
            Dim HKranBalku As Double = OsiAbsH - SaddleH / 2 - TrubaBasement


            ' shpHk carries the rectangle width (1.2 scaled units) in x and the height of one 0.3
            ' step in y.
            Dim shpHk As piket = New piket(CDbl(1.2 * mst), 0.3, Nothing, Nothing, Nothing, Nothing, "", False)

            Dim kranBalkaOBJ As piket()
            Dim TopHKranBalk As Double = HKranBalku + shpHk.y

            kranBalkaOBJ = New piket() {}

            ' Hk_FBS selects the stack. "300" gives one rectangle of 0.3, and "600" gives one of
            ' 0.6. "900" gives 0.6 plus 0.3, with the top at HKranBalku+0.9, and "1200" gives 0.6
            ' plus 0.6. Any other value leaves the array empty, so nothing is drawn, yet
            ' TopHKranBalk still sits 0.3 above HKranBalku.
            If trb.trb_Kran_PPU.Hk_FBS = "300" Then
                ReDim kranBalkaOBJ(0)
                kranBalkaOBJ(0) = New piket(piketOSI - shpHk.x / 2, HKranBalku, Nothing, Nothing, Nothing, Nothing, "", False)
                kranBalkaOBJ(0).Add(New piket(piketOSI + shpHk.x / 2, HKranBalku, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(0).Add(New piket(piketOSI + shpHk.x / 2, HKranBalku + shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(0).Add(New piket(piketOSI - shpHk.x / 2, HKranBalku + shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))

            ElseIf trb.trb_Kran_PPU.Hk_FBS = "600" Then
                ReDim kranBalkaOBJ(0)
                kranBalkaOBJ(0) = New piket(piketOSI - shpHk.x / 2, HKranBalku, Nothing, Nothing, Nothing, Nothing, "", False)
                kranBalkaOBJ(0).Add(New piket(piketOSI + shpHk.x / 2, HKranBalku, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(0).Add(New piket(piketOSI + shpHk.x / 2, HKranBalku + 2 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(0).Add(New piket(piketOSI - shpHk.x / 2, HKranBalku + 2 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                TopHKranBalk = HKranBalku + 2 * shpHk.y

            ElseIf trb.trb_Kran_PPU.Hk_FBS = "900" Then
                ReDim kranBalkaOBJ(1)
                kranBalkaOBJ(0) = New piket(piketOSI - shpHk.x / 2, HKranBalku, Nothing, Nothing, Nothing, Nothing, "", False)
                kranBalkaOBJ(0).Add(New piket(piketOSI + shpHk.x / 2, HKranBalku, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(0).Add(New piket(piketOSI + shpHk.x / 2, HKranBalku + 2 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(0).Add(New piket(piketOSI - shpHk.x / 2, HKranBalku + 2 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(1) = New piket(piketOSI - shpHk.x / 2, HKranBalku + 2 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False)
                kranBalkaOBJ(1).Add(New piket(piketOSI + shpHk.x / 2, HKranBalku + 2 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(1).Add(New piket(piketOSI + shpHk.x / 2, HKranBalku + 3 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(1).Add(New piket(piketOSI - shpHk.x / 2, HKranBalku + 3 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                TopHKranBalk = HKranBalku + 3 * shpHk.y

            ElseIf trb.trb_Kran_PPU.Hk_FBS = "1200" Then
                ReDim kranBalkaOBJ(1)

                kranBalkaOBJ(0) = New piket(piketOSI - shpHk.x / 2, HKranBalku, Nothing, Nothing, Nothing, Nothing, "", False)
                kranBalkaOBJ(0).Add(New piket(piketOSI + shpHk.x / 2, HKranBalku, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(0).Add(New piket(piketOSI + shpHk.x / 2, HKranBalku + 2 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(0).Add(New piket(piketOSI - shpHk.x / 2, HKranBalku + 2 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(1) = New piket(piketOSI - shpHk.x / 2, HKranBalku + 2 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False)
                kranBalkaOBJ(1).Add(New piket(piketOSI + shpHk.x / 2, HKranBalku + 2 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(1).Add(New piket(piketOSI + shpHk.x / 2, HKranBalku + 4 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                kranBalkaOBJ(1).Add(New piket(piketOSI - shpHk.x / 2, HKranBalku + 4 * shpHk.y, Nothing, Nothing, Nothing, Nothing, "", False))
                TopHKranBalk = HKranBalku + 4 * shpHk.y
            End If

            ' The plate sits on top of the stack. Its height is H_plita in millimetres.
            Dim H_plita As Double = trb.trb_Kran_PPU.H_plita / 1000
            Dim plita_ppu As piket = New piket(piketOSI - shpHk.x / 2, TopHKranBalk, Nothing, Nothing, Nothing, Nothing, "", False)
            plita_ppu.Add(New piket(piketOSI + shpHk.x / 2, TopHKranBalk, Nothing, Nothing, Nothing, Nothing, "", False))
            plita_ppu.Add(New piket(piketOSI + shpHk.x / 2, TopHKranBalk + H_plita, Nothing, Nothing, Nothing, Nothing, "", False))
            plita_ppu.Add(New piket(piketOSI - shpHk.x / 2, TopHKranBalk + H_plita, Nothing, Nothing, Nothing, Nothing, "", False))

            Dim d_block As Double = 0.7 * mst
            ' TopHKranBalk is raised by H_plita even when the plate is not drawn, so a zero height
            ' leaves it unchanged.
            TopHKranBalk = TopHKranBalk + H_plita
            ' The block fills from the plate top up to ground level, so a ground level below the
            ' plate top gives a negative h_block.
            Dim h_block As Double = _RedZem - TopHKranBalk


            Dim block As piket = New piket(piketOSI - d_block / 2, TopHKranBalk, Nothing, Nothing, Nothing, Nothing, "", False)
            block.Add(New piket(piketOSI + d_block / 2, TopHKranBalk, Nothing, Nothing, Nothing, Nothing, "", False))
            block.Add(New piket(piketOSI + d_block / 2, TopHKranBalk + h_block, Nothing, Nothing, Nothing, Nothing, "", False))
            block.Add(New piket(piketOSI - d_block / 2, TopHKranBalk + h_block, Nothing, Nothing, Nothing, Nothing, "", False))

            ''Собственно кран балка
            For i = 0 To kranBalkaOBJ.Length - 1
                ' The stack, the plate and the block are drawn unrotated. Only the body outline
                ' and the marker follow Angle.
                Fmain_._DrawPolyLine(kranBalkaOBJ(i), 0, gr, True, , , 2)
            Next

            ''Фундаментная плита
            If trb.trb_Kran_PPU.H_plita > 0 Then
                Fmain_._DrawPolyLine(plita_ppu, 0, gr, True, , , 2)
            End If

            '' блок ППУ
            Fmain_._DrawPolyLine(block, 0, gr, True, , , 2)

            ' Each vertex is rotated by the standard 2D rotation about (piketOSI, OsiAbsH). The
            ' rotated points are chained into nPikets through Add, with the first point starting
            ' the chain.
            For i = 0 To pls.Length - 1
                Dim xx As Double = piketOSI + (pls(i).x - piketOSI) * CosGr - (pls(i).y - OsiAbsH) * SinGr
                Dim yy As Double = OsiAbsH + (pls(i).x - piketOSI) * SinGr + (pls(i).y - OsiAbsH) * CosGr

                If i > 0 Then
                    nPikets.Add(New piket(xx, yy, Nothing, Nothing, Nothing, Nothing, "", False))
                Else
                    nPikets = New piket(xx, yy, Nothing, Nothing, Nothing, Nothing, "", False)
                End If

                ReDim Preserve rpPos(iRes)
                ' Pixel coordinates subtract y from BasePnt.Y because screen Y grows downward.
                ' These points feed only FillPolygon.
                rpPos(iRes) = New PointF(CSng(BasePnt.X + xx * m), CSng(BasePnt.Y - yy * m))

                iRes = iRes + 1
            Next

            iRes = 0
            For i = 0 To LeftRight.Length - 1
                Dim xx As Double = piketOSI + (LeftRight(i).x - piketOSI) * CosGr - (LeftRight(i).y - OsiAbsH) * SinGr
                Dim yy As Double = OsiAbsH + (LeftRight(i).x - piketOSI) * SinGr + (LeftRight(i).y - OsiAbsH) * CosGr

                ' znak receives the same rotation, keeping the marker points in the same order as
                ' LeftRight.
                ReDim Preserve znak(iRes)
                znak(iRes) = New piket(xx, yy, Nothing, Nothing, Nothing, Nothing, "", False)

                iRes = iRes + 1
            Next

            Dim ppPen As New Pen(Drawing.Color.Blue, 2)

            Fmain_._DrawLine(znak(0).x, znak(0).y, znak(1).x, znak(1).y, 5, gr, ppPen)
            Fmain_._DrawLine(znak(2).x, znak(2).y, znak(3).x, znak(3).y, 5, gr, ppPen)

            ' The mirrored marker at -dx is drawn only for names containing "возд".
            If Str_FindSubStr(pplName, "возд", True, 0) = True Then
                Fmain_._DrawLine(znak(4).x, znak(4).y, znak(5).x, znak(5).y, 5, gr, ppPen)
            End If

            ppPen.Dispose()

            ' The rotated outline is drawn as a closed polyline over the filled area.
            Fmain_._DrawPolyLine(nPikets, 5, gr, True, , , 2)

            Try
                Dim brushh As New SolidBrush(Drawing.Color.FromArgb(100, Drawing.Color.Blue))
                ' The body is filled with blue at alpha 100, so the lines beneath stay visible. A
                ' failure here is swallowed on its own.
                gr.FillPolygon(brushh, rpPos)
                brushh.Dispose()
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try

    End Sub

#End Region
#Region " Function tm_zamer(TmSt As Date) "

    ''' <summary>
    ''' The result is the start time and the current time, each followed by its milliseconds in
    ''' brackets, because Date.ToString does not include milliseconds by default.
    ''' </summary>
    Function tm_zamer(TmSt As Date) As String
        Dim locNow As Date = Now
        Return TmSt.ToString & "[" & TmSt.Millisecond & "] - " & _
         locNow.ToString & "[" & locNow.Millisecond & "]"
    End Function

#End Region
#Region " Procedure clac_vertLine(ByRef trb As Communic) "

    ''' <summary>
    ''' The LV_Trb and RV_Trb pieces are made to bridge heights between trb and its neighbours.
    ''' LV_Trb spans from the previous piece's end to trb's start, and RV_Trb spans from trb's end
    ''' to the next piece's start.
    ''' </summary>
    Sub clac_vertLine(ByRef trb As Communic)
        With trb
            If Not (.LV_Trb Is Nothing) Then
                ' The end of LV_Trb is tied to the start height of trb.
                .LV_Trb.AXE.base.H1.H = .AXE.H1.H
                If Not (.GetPrevTrb(1) Is Nothing) Then
                    ' With a previous piece, LV_Trb starts at that piece's end height. Otherwise,
                    ' its own start height is passed to StdVal_SetHval together with HStartEx.
                    .LV_Trb.AXE.H1.H = .GetPrevTrb(1).AXE.base.H1.H
                ElseIf Not (.LV_Trb.AXE Is Nothing) Then
                    If Not (.LV_Trb.AXE.H1 Is Nothing) Then
                        StdVal_SetHval(HStartEx, .LV_Trb.AXE.H1.H, True, True)
                    End If
                End If
            End If

            If Not (.RV_Trb Is Nothing) Then
                ' The start of RV_Trb is tied to the end height of trb. Its end then comes from
                ' the next piece, or, when there is none, its end height goes to StdVal_SetHval
                ' with HEndEx.
                .RV_Trb.AXE.H1.H = .AXE.base.H1.H
                If Not (.GetNextTrb(1) Is Nothing) Then
                    .RV_Trb.AXE.base.H1.H = .GetNextTrb(1).AXE.H1.H
                ElseIf Not (.RV_Trb.AXE.base Is Nothing) Then
                    If Not (.RV_Trb.AXE.base.H1 Is Nothing) Then
                        StdVal_SetHval(HEndEx, .RV_Trb.AXE.base.H1.H, True, True)
                    End If
                End If
            End If
        End With
    End Sub

#End Region

End Class
End Namespace
