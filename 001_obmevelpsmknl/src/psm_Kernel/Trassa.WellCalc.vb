' Computes the geometry of one well or chamber on a longitudinal profile, at the start or end of a
' pipe segment, and optionally draws it. The chamber's width comes from its column data, its top
' edges from the natural ground line, and design-profile lines override them. Its bottom comes
' from the adjacent pipe levels, with separate rules for pressure pipes, gravity pipes and the
' cable-canalization block. The results are written back into the column data object and the
' segment's left or right column. A display record is appended to the shared cols list on every
' call, hidden when the chamber cannot be built.
Imports System.Drawing.Design
Imports obmevel.psm_knl.psm_Kernel.DataColdec
Imports obmevel.psm_knl.psm_User.functions
Imports obmevel.psm_knl.psm_Global.psm_Vars

Namespace psm_Kernel

    Partial Public Class Trassa
        Inherits sys_filter_propertyBase

        ''' <summary>
        ''' Builds the chamber at the start of Trb (flLastCol False, sharing the end of the previous
        ''' segment) or at the end of Trb (flLastCol True). MIN_ADD caps the gravity bottom when it
        ''' is above HErrVAl. noDraw suppresses all drawing but still fills COL_DATA. gr and pn are
        ''' passed straight to the drawing calls.
        ''' </summary>
        Private Sub VALLEVO_ONE_CALC(Trb As Communic, PrevTrb As Communic, flLastCol As Boolean, MIN_ADD As Double, noDraw As Boolean, _
    gr As Drawing.Graphics, pn As Drawing.Pen)

            Dim ptstmp As Communic = New Communic
            ' The start chamber lives in Trb.dtColLeft and the end chamber in dtColRight, so each
            ' segment end owns its own column data.
            Dim COL_DATA As DataColdec = Trb.dtColLeft
            If flLastCol Then
                COL_DATA = Trb.dtColRight
            End If

            ' A missing column gets a default "designed" object with a 1500 parameter, linked to
            ' the segments on either side of it.
            If COL_DATA Is Nothing Then
                If flLastCol Then

                    COL_DATA = New DataColdec(-1, "Проектируемый", 0, 1500, Trb, Nothing, Trb.AXE.base.Name)
                Else
                    COL_DATA = New DataColdec(-1, "Проектируемый", 0, 1500, Trb.GetPrevTrb, Trb, Trb.AXE.Name)
                End If
                COL_DATA.Set_DefaultVallevoType(Trb.MyTrassa.TypeComm)
            Else
                ' Existing column data is re-linked on every call, so its neighbour references
                ' always match the current segment order.
                If flLastCol Then
                    COL_DATA._LeftTrb = Trb
                    COL_DATA._RightTrb = Nothing
                Else
                    COL_DATA._LeftTrb = Trb.GetPrevTrb
                    COL_DATA._RightTrb = Trb
                End If
            End If

            ' cDia is in millimetres, so dividing by 2000 gives the half-width in metres. For
            ' example, cDia 1500 gives 0.75, and the walls sit at x ± 0.75.
            Dim dwLeft As Double = COL_DATA.cDia / 2000#
            Dim dwRight As Double = COL_DATA.cDia / 2000#


            ' Profile x positions are multiplied by this scale before any lookup against profile
            ' lines or any drawing.
            Dim kf As Double = ms.x 'масштаб


            ' The start chamber sits at the segment's first point and the end chamber at its base
            ' (last) point.
            Dim x As Double = IIf(flLastCol, Trb.AXE.base.x, Trb.AXE.x)
            Dim nleft, nright, ndno As Double
            Dim Hl1, Hr1, Hl5, Hr5, Hzem0, Hzem5 As piket
            nleft = x - dwLeft
            nright = x + dwRight
            Hl1 = Nothing
            Hr1 = Nothing
            Hzem0 = Nothing
            Hzem5 = Nothing

            If RelefLines IsNot Nothing Then
                If RelefLines(0) IsNot Nothing Then
                    ' Natural ground heights are read at both walls and at the centre. Each may be
                    ' Nothing when the position falls outside the relief line.
                    Hl1 = RelefLines(0).pGetCurrentH(nleft * kf, False)
                    Hr1 = RelefLines(0).pGetCurrentH(nright * kf, False)
                    Hzem0 = RelefLines(0).pGetCurrentH(x * kf, False)
                End If
                ' An exact-centre miss, such as a query landing on the line's last vertex, is
                ' retried 0.01 to the left.
                If Hzem0 Is Nothing AndAlso RelefLines(0) IsNot Nothing Then Hzem0 = RelefLines(0).pGetCurrentH(x * kf - 0.01, False)

            End If


            ' RZems is rebuilt from scratch: first the natural ground point at the centre, then
            ' the design-profile points collected below. Failures are ignored.
            Try
                COL_DATA.RZems.Clear()
            Catch ex As Exception

            End Try
            If Hzem0 IsNot Nothing Then
                Try
                    COL_DATA.RZems.Add(Hzem0)
                Catch ex As Exception

                End Try


            End If

            Dim gorloviA As Double = COL_DATA.Wgorlovina / 1000#

            ' For the cable-canalization block, the top edges are taken at the throat width
            ' (Wgorlovina, in mm) rather than at the body width.
            If isBlockKabKanaliz() AndAlso RelefLines IsNot Nothing AndAlso RelefLines(0) IsNot Nothing Then

                Hl1 = RelefLines(0).pGetCurrentH((x - gorloviA / 2) * kf, False)
                Hr1 = RelefLines(0).pGetCurrentH((x + gorloviA / 2) * kf, False)
            End If

            ' If only one edge height was found, it is used for both sides.
            If Hl1 Is Nothing Then Hl1 = Hr1
            If Hr1 Is Nothing Then Hr1 = Hl1

            Hl5 = Nothing
            Hr5 = Nothing
            Hzem5 = Nothing

            ' Visibility defaults to True. For pressure types, for gravity chambers that end a run
            ' (no previous segment, or the last column), and for the cable block, it comes from
            ' the segment's per-end flags instead.
            Dim colvis As Boolean = True 'Видимость позиции
            If TypeComm = "Водопровод" Or TypeComm = "Напорная канализация" Then
                colvis = Trb.LColVis
                If flLastCol Then colvis = Trb.RColVis
            End If

            If IsSamotek() And (PrevTrb Is Nothing Or flLastCol) Then
                colvis = Trb.LColVis
                If flLastCol Then colvis = Trb.RColVis

            End If

            If (isBlockKabKanaliz()) Then
                colvis = Trb.LColVis
                If flLastCol Then colvis = Trb.RColVis
            End If


            ' Walks every item of this route's own axis and scans its design (red) profile lines.
            ' For each edge and the centre, the first line that covers the position wins, because
            ' later lines only fill values that are still Nothing.
            With Me.AXE
                .Reset()
                While .MoveNext()
                    Try
                        If .Current.RedProfLines IsNot Nothing Then
                            For i As Integer = 0 To AXE.Current.RedProfLines.Count - 1

                                If isBlockKabKanaliz() Then

                                    If Hl5 Is Nothing Then Hl5 = AXE.Current.RedProfLines(i).pGetCurrentH((x - gorloviA / 2) * kf, False)
                                    If Hr5 Is Nothing Then Hr5 = AXE.Current.RedProfLines(i).pGetCurrentH((x + gorloviA / 2) * kf, False)

                                Else
                                    If Hl5 Is Nothing Then Hl5 = AXE.Current.RedProfLines(i).pGetCurrentH(nleft * kf, False)
                                    If Hr5 Is Nothing Then Hr5 = AXE.Current.RedProfLines(i).pGetCurrentH(nright * kf, False)

                                End If

                                If Hzem5 Is Nothing Then Hzem5 = AXE.Current.RedProfLines(i).pGetCurrentH(x * kf, False)
                                If Hzem5 Is Nothing Then
                                    Hzem5 = AXE.Current.RedProfLines(i).pGetCurrentH(x * kf - 0.01, False)
                                End If
                                Dim zemel_Point As piket = Nothing
                                Dim zm = AXE.Current.RedProfLines(i)
                                ' A design line adds a point to RZems only if the centre lies
                                ' within its rounded start and end. Such points are renamed
                                ' "ASRED", so RZems can hold the natural point plus one point per
                                ' covering design line.
                                If x * kf >= Math.Round(zm.x, 2) And x * kf <= Math.Round(zm.base.x, 2) Then

                                    zemel_Point = AXE.Current.RedProfLines(i).pGetCurrentH(x * kf, False)

                                    If zemel_Point Is Nothing Then
                                        zemel_Point = AXE.Current.RedProfLines(i).pGetCurrentH(x * kf - 0.01, False)

                                    End If
                                    If zemel_Point IsNot Nothing Then
                                        If zemel_Point.H1 IsNot Nothing Then
                                            With zemel_Point
                                                .Name = "ASRED"
                                                Try
                                                    COL_DATA.RZems.Add(zemel_Point)
                                                Catch ex As Exception

                                                End Try

                                            End With
                                        End If
                                    End If

                                End If

                            Next i
                        End If


                    Catch
                        ' Any exception while scanning ends the whole walk. The values found up to
                        ' that point are kept.
                        Exit While
                    End Try
                End While
            End With


            ' Design heights replace natural ones. When only one design edge exists, both edges
            ' use it, so the two walls never mix design and natural ground.
            If Hl5 IsNot Nothing Then Hl1 = Hl5
            If Hr5 IsNot Nothing Then Hr1 = Hr5
            If Hzem5 IsNot Nothing Then Hzem0 = Hzem5


            If Hr5 IsNot Nothing And Hl5 Is Nothing Then Hl1 = Hr5
            If Hl5 IsNot Nothing And Hr5 Is Nothing Then Hr1 = Hl5
            COL_DATA.Hzem0 = Hzem0
            COL_DATA.Hzem1 = Hl1
            COL_DATA.Hzem2 = Hr1

            ' The chamber is built only when it is visible and both top edges are known.
            ' Otherwise, the Else at the end adds a hidden placeholder. ndno starts at the HErrVAl
            ' sentinel, and every later validity test compares against it with ">".
            If colvis = True And Hl1 IsNot Nothing And Hr1 IsNot Nothing Then
                ndno = psm_function_system.HErrVAl()
                Dim otstup As Double
                ' Pressure pipes: the bottom lies below the pipe level at this node by the offset
                ' from SelectOtstupDno. The cZazor/1000 value assigned first is always replaced in
                ' both branches.
                If psm_function_system.Str_FindSubStr(TypeComm, "Водопровод", True, 0) Or psm_function_system.Str_FindSubStr(TypeComm, "Напорная канализация", True, 0) Then

                    otstup = COL_DATA.cZazor / 1000#
                    If flLastCol Then
                        otstup = SelectOtstupDno(Trb, Nothing, COL_DATA)
                        ndno = Trb.AXE.base.H1.H

                    Else
                        Dim Trb_PrevTrb As Communic = Trb.GetPrevTrb
                        otstup = SelectOtstupDno(Trb_PrevTrb, Trb, COL_DATA)
                        If Trb_PrevTrb IsNot Nothing Then
                            ' A start chamber shared by two segments uses the lower of the
                            ' previous segment's end level and this segment's start level. For
                            ' example, 101.2 and 100.9 with an offset of 0.3 give a bottom of
                            ' 100.6.
                            ndno = Math.Min(Trb_PrevTrb.AXE.base.H1.H, Trb.AXE.H1.H)
                        Else
                            ndno = Trb.AXE.H1.H
                        End If
                    End If
                    ndno = ndno - otstup


                    Dim clCol As Integer = color
                    If noDraw = False Then
                        If Not Fmain_ Is Nothing Then
                            ' The outline is drawn as a U: the left wall from its ground height
                            ' down to the bottom, then the floor, then the right wall.
                            Fmain_._DrawLine(nleft * kf, Hl1.H1.H, nleft * kf, ndno, clCol, gr, pn)
                            Fmain_._DrawLine(nleft * kf, ndno, nright * kf, ndno, clCol, gr, pn)
                            Fmain_._DrawLine(nright * kf, Hr1.H1.H, nright * kf, ndno, clCol, gr, pn)
                        End If
                    End If
                    COL_DATA.pleft = MakeLine(New piket(nleft * kf, Hl1.H1.H), New piket(nleft * kf, ndno))
                    COL_DATA.pRight = MakeLine(New piket(nright * kf, Hr1.H1.H), New piket(nright * kf, ndno))
                    COL_DATA.pDno = MakeLine(New piket(nleft * kf, ndno), New piket(nright * kf, ndno))

                ElseIf IsSamotek() = True Then
                    Dim Lbcp As Double = 0 'задел трубы
                    Dim Lbcp_ As Double = 0 'задел трубы
                    If isBlockKabKanaliz() Then
                        Lbcp = Trb.GetProjectDia(False) / 1000#
                    End If

                    Dim MinZ As Double = Trb.AXE.pGetCurrentH(x, False).H1.H - Lbcp

                    If Not flLastCol Then
                        Try
                            ndno = Trb.AXE.pGetCurrentH(nright, False).H1.H - Lbcp
                        Catch

                        End Try
                    End If
                    Dim PrevTrbAxe As piket = Nothing

                    ' With no previous segment, PrevTrb.AXE throws and the catch leaves ndno and
                    ' MinZ as computed from this segment alone.
                    Try
                        If isBlockKabKanaliz() Then
                            Lbcp_ = PrevTrb.GetProjectDia(False) / 1000#
                        End If
                        PrevTrbAxe = PrevTrb.AXE
                        ndno = Math.Min(PrevTrbAxe.pGetCurrentH(nleft, False).H1.H - Lbcp_, ndno)
                        MinZ = Math.Min(PrevTrbAxe.pGetCurrentH(x, False).H1.H - Lbcp_, MinZ)
                    Catch

                    End Try

                    ndno = Math.Min(MinZ, ndno)


                    ' A valid MIN_ADD acts as an upper limit on the bottom, or becomes the bottom
                    ' outright when no pipe level was found.
                    If MIN_ADD > psm_function_system.HErrVAl Then

                        If ndno > psm_function_system.HErrVAl Then
                            ndno = Math.Min(ndno, MIN_ADD)
                        Else
                            ndno = MIN_ADD
                        End If

                    End If

                    ' ZverhPrev is the incoming pipe level at the left wall, which marks where the
                    ' left wall's opening for that pipe starts. It defaults to the bottom itself.
                    Dim ZverhPrev As Double = ndno
                    Try
                        If PrevTrbAxe IsNot Nothing And Not flLastCol Then ZverhPrev = PrevTrbAxe.pGetCurrentH(nleft, False).H1.H

                    Catch

                    End Try

                    ' ndmetr and ndmetrCE are the opening heights (diameter in metres minus
                    ' SelectSWmetrs) on the left and right walls. For a start chamber, the left
                    ' opening uses the previous pipe's size and the right uses this pipe's. For an
                    ' end chamber, only the left opening is set.
                    Dim SW_this As Double = Trb.SelectSWmetrs()
                    Dim SW_prev As Double = 0
                    Dim ndmetr As Double = IIf(flLastCol, Trb.GetProjectDia(False) / 1000# - SW_this, 0) 'задел трубы
                    Dim ndmetrCE As Double = IIf(flLastCol, 0, Trb.GetProjectDia(False) / 1000# - SW_this) 'задел трубы

                    If PrevTrb IsNot Nothing And Not flLastCol Then
                        SW_prev = PrevTrb.SelectSWmetrs()
                        ndmetr = PrevTrb.GetProjectDia(False) / 1000# - SW_prev

                    End If

                    '' ========================================================================
                    If flLastCol Then
                        Try
                            Dim MinZ2 = Math.Min(Trb.AXE.pGetCurrentH(nleft, False).H1.H, MinZ)
                            If ndno > psm_function_system.HErrVAl And MinZ2 <> 0 Then
                                ndno = Math.Min(MinZ2, ndno)
                            ElseIf ndno <= psm_function_system.HErrVAl Then
                                ndno = MinZ2
                            End If

                            ZverhPrev = Trb.AXE.pGetCurrentH(nleft, False).H1.H
                        Catch

                        End Try
                    End If

                    '' ========================================================================

                    Dim ndno_image As Double = ndno

                    Try
                        ' The right opening starts at this segment's level at the right wall. When
                        ' that lookup throws, it falls back to the bottom.
                        ndno_image = Trb.AXE.pGetCurrentH(nright, False).H1.H
                    Catch

                    End Try

                    ' A fixed bottom ("Да") overrides every computed level. For the cable block,
                    ' cDno is then recomputed from the ground below, so this override affects only
                    ' the other gravity chambers.
                    If COL_DATA.FixedDno = "Да" Then
                        ndno = COL_DATA.cDno
                    End If

                    If isBlockKabKanaliz() Then
                        ' Hverh_th is the depth from ground to the body's ceiling, which therefore
                        ' sits at cDno + cH/1000. For example, ground 100, cDno 97 and cH 2000
                        ' give Hverh_th 1 and a ceiling at 99.
                        Dim Hverh_th As Double = Hzem0.H1.H - COL_DATA.cDno - COL_DATA.cH / 1000
                        If noDraw = False Then
                            Dim clCol As Integer = color
                            If Not Fmain_ Is Nothing Then
                                ' The drawing goes, in order: throat walls down from the edge
                                ' ground to the ceiling, shoulders out to the body walls, body
                                ' walls down to cDno, and the floor.
                                Fmain_._DrawLine((x - gorloviA / 2) * kf, Hl1.H1.H, (x - gorloviA / 2) * kf, Hzem0.H1.H - Hverh_th, clCol, gr, pn)
                                Fmain_._DrawLine((x - gorloviA / 2) * kf, Hzem0.H1.H - Hverh_th, nleft * kf, Hzem0.H1.H - Hverh_th, clCol, gr, pn)
                                Fmain_._DrawLine(nleft * kf, Hzem0.H1.H - Hverh_th, nleft * kf, COL_DATA.cDno, clCol, gr, pn)
                                Fmain_._DrawLine(nleft * kf, COL_DATA.cDno, nright * kf, COL_DATA.cDno, clCol, gr, pn)
                                Fmain_._DrawLine(nright * kf, Hzem0.H1.H - Hverh_th, nright * kf, COL_DATA.cDno, clCol, gr, pn)
                                Fmain_._DrawLine((x + gorloviA / 2) * kf, Hr1.H1.H, (x + gorloviA / 2) * kf, Hzem0.H1.H - Hverh_th, clCol, gr, pn)
                                Fmain_._DrawLine((x + gorloviA / 2) * kf, Hzem0.H1.H - Hverh_th, nright * kf, Hzem0.H1.H - Hverh_th, clCol, gr, pn)
                            End If
                        End If

                        ' A valid per-end override ground level is written into the Hzem0 point
                        ' itself. The bottom is then reset to that ground minus throat height plus
                        ' body height, both in mm.
                        If Not flLastCol And Trb.L_SelectZemValForVallevo > psm_function_system.HErrVAl Then
                            Hzem0.H1.H = Trb.L_SelectZemValForVallevo
                        ElseIf flLastCol AndAlso Trb.R_SelectZemValForVallevo > psm_function_system.HErrVAl Then
                            Hzem0.H1.H = Trb.R_SelectZemValForVallevo
                        End If

                        COL_DATA.cDno = Hzem0.H1.H - (COL_DATA.Hgorlovina + COL_DATA.cH) / 1000

                        COL_DATA.pleft = MakeLine(New piket(nleft * kf, Hzem0.H1.H), New piket(nleft * kf, COL_DATA.cDno))
                        COL_DATA.pRight = MakeLine(New piket(nright * kf, Hzem0.H1.H), New piket(nright * kf, COL_DATA.cDno))

                        COL_DATA.pDno = MakeLine(New piket(nleft * kf, COL_DATA.cDno), New piket(nright * kf, COL_DATA.cDno))

                        ' pContur is a closed nine-point polygon, ending on its start, that traces
                        ' throat, shoulders, body and floor. It is filled only for chambers with
                        ' "existing" status.
                        COL_DATA.pContur = New piket((x - gorloviA / 2) * kf, Hzem0.H1.H)
                        COL_DATA.pContur.Add(New piket((x - gorloviA / 2) * kf, Hzem0.H1.H - Hverh_th))
                        COL_DATA.pContur.Add(New piket(nleft * kf, Hzem0.H1.H - Hverh_th))
                        COL_DATA.pContur.Add(New piket(nleft * kf, COL_DATA.cDno))
                        COL_DATA.pContur.Add(New piket(nright * kf, COL_DATA.cDno))
                        COL_DATA.pContur.Add(New piket(nright * kf, Hzem0.H1.H - Hverh_th))
                        COL_DATA.pContur.Add(New piket((x + gorloviA / 2) * kf, Hzem0.H1.H - Hverh_th))
                        COL_DATA.pContur.Add(New piket((x + gorloviA / 2) * kf, Hzem0.H1.H))
                        COL_DATA.pContur.Add(New piket((x - gorloviA / 2) * kf, Hzem0.H1.H))

                        If noDraw = False Then

                            If COL_DATA.Status = "Существующий" Then

                                If Not Fmain_ Is Nothing Then Fmain_._Draw_fill_region(COL_DATA.pContur, gr, False, PR_EXIST_COLOR, 180)

                            End If
                        End If
                    Else

                        If noDraw = False Then
                            Dim clCol As Integer = color
                            If Not Fmain_ Is Nothing Then
                                ' Each wall has a gap for its pipe opening. The left wall runs
                                ' from ground to ZverhPrev + ndmetr and from ZverhPrev down to the
                                ' bottom. The right wall runs from ndno_image up from the bottom
                                ' and from ndno_image + ndmetrCE up to ground. A thin filled band
                                ' is drawn under the floor.
                                Fmain_._DrawLine(nleft * kf, Hl1.H1.H, nleft * kf, ZverhPrev + ndmetr, clCol, gr, pn)
                                Fmain_._DrawLine(nleft * kf, ndno, nleft * kf, ZverhPrev, clCol, gr, pn)
                                Fmain_._DrawLine(nleft * kf, ndno, nright * kf, ndno, clCol, gr, pn)
                                Fmain_._DrawLine(nright * kf, ndno, nright * kf, ndno_image, clCol, gr, pn)
                                Fmain_._DrawLine(nright * kf, Hr1.H1.H, nright * kf, ndno_image + ndmetrCE, clCol, gr, pn)

                                Dim SDX As Double = 0.1

                                Fmain_._DrawFillRect(New piket(x * kf, ndno - SDX), New piket(dwLeft + dwRight + 0.2, SDX), 8, gr, 150, False, False)
                            End If

                        End If

                        COL_DATA.cDno = ndno
                        COL_DATA.pleft = MakeLine(New piket(nleft * kf, Hl1.H1.H), New piket(nleft * kf, ZverhPrev + ndmetr))
                        COL_DATA.pRight = MakeLine(New piket(nright * kf, Hr1.H1.H), New piket(nright * kf, ndno_image + ndmetrCE))
                        ' pDno is a four-point line: the left pipe level plus the previous wall
                        ' value, down to the floor, across, and up to the right pipe level plus
                        ' this segment's wall value.
                        COL_DATA.pDno = New piket(nleft * kf, ZverhPrev + SW_prev) 'задел трубы 
                        COL_DATA.pDno.Add(New piket(nleft * kf, ndno)) 'задел трубы 
                        COL_DATA.pDno.Add(New piket(nright * kf, ndno)) 'задел трубы 
                        COL_DATA.pDno.Add(New piket(nright * kf, ndno_image + SW_this)) 'задел трубы 
                        ' Unless the chamber is custom, its top is the centre ground minus the
                        ' throat height in mm.
                        If Not COL_DATA.IsCustomVallevo Then COL_DATA.cVerh = Hzem0.H1.H - COL_DATA.Hgorlovina / 1000

                    End If
                End If


                ' The display record spans nleft to nright, unscaled. Its bottom is cDno for the
                ' cable block and ndno otherwise, and its top is the higher of the two edge ground
                ' heights.
                If Trb.MyTrassa.isBlockKabKanaliz = True Then
                    ptstmp.AXE = New piket(nleft, nright, New descrH(COL_DATA.cDno, "не определен"), New descrH(Math.Max(Hl1.H1.H, Hr1.H1.H), "не определен"))

                Else
                    ptstmp.AXE = New piket(nleft, nright, New descrH(ndno, "не определен"), New descrH(Math.Max(Hl1.H1.H, Hr1.H1.H), "не определен"))
                End If

                Dim cp As piket = Trb.AXE.Copy

                ' The record keeps a copy of the segment axis, so later edits to Trb.AXE do not
                ' reach it.
                ptstmp.AXE.PlanSegment = cp
                COL_DATA.Color = color
                ptstmp.dtColLeft = COL_DATA

                If flLastCol Then

                    Trb.dtColRight = COL_DATA
                    ptstmp.dtColRight = COL_DATA

                    ' With a valid override ground level, the y of both wall lines is moved to it
                    ' after the lines were built. The end chamber uses the right override and the
                    ' start chamber the left.
                    If Trb.R_SelectZemValForVallevo > psm_function_system.HErrVAl Then

                        COL_DATA.pleft.y = Trb.R_SelectZemValForVallevo
                        COL_DATA.pRight.y = Trb.R_SelectZemValForVallevo

                    End If

                Else

                    If Trb.L_SelectZemValForVallevo > psm_function_system.HErrVAl Then
                        COL_DATA.pleft.y = Trb.L_SelectZemValForVallevo
                        COL_DATA.pRight.y = Trb.L_SelectZemValForVallevo

                    End If
                    Trb.dtColLeft = COL_DATA
                    ptstmp.dtColLeft = COL_DATA

                End If
                ptstmp.Visible = colvis
                cols.Add(ptstmp)
            Else
                ' Placeholder entries keep one cols entry per call even when no geometry was
                ' built.
                ptstmp.Visible = False
                cols.Add(ptstmp)

            End If


        End Sub

    End Class

End Namespace
