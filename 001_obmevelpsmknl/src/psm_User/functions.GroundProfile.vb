' Builds and repairs ground and pipe profiles along a route. A grid of cells in
' psm_Vars.LocalRange supplies the neighbouring triangles used when the triangulation grows,
' through NextFindTrg, then CanAddTrg, then CrossLineTreang. Plan lines become sorted profile
' lines, gaps at the ends are padded with lines whose heights are HErrVAl, and the profiles of all
' segments are merged into one polyline. CorrectArrayH fills heights equal to
' psm_function_system.HErrVAl by interpolating between known points and by copying at the ends.
' The three Profil_CorrectH routines copy heights into a point array, run CorrectArrayH on it and
' write the results back in the same order.
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global

Namespace psm_User

    Partial Public Class functions

        ''' <summary>
        ''' Collects the triangles stored in every grid cell under Trg's bounding rectangle, widened
        ''' by one cell on each side.
        ''' </summary>
        Public Shared Function GetTrgsSosedTrg1(Trg As piket) As arrPikets
            Dim SizLoc As Integer = psm_Vars.SizeLocal
            Dim trgs As New arrPikets
            Dim r As piket = Trg.ClientRect(1)
            ' A cell index is the floor of a coordinate divided by SizeLocal, so with SizeLocal 10
            ' a corner at x = 37 falls in column 3; it is then shifted by indexRange so that it
            ' indexes LocalRange.
            Dim p1 As New piket(System.Math.Floor(r.x / SizLoc), Math.Floor(r.y / SizLoc))
            Dim p2 As New piket(System.Math.Floor(r.base.x / SizLoc), System.Math.Floor(r.base.y / SizLoc))
            Dim p As New piket(p1.x - psm_Vars.indexRange.x, p1.y - psm_Vars.indexRange.y, , , New piket(p2.x - psm_Vars.indexRange.x, p2.y - psm_Vars.indexRange.y))

            ' Cells outside LocalRange raise an error that the empty Catch drops, so edge cells
            ' simply add nothing.
            For i As Integer = p.x - 1 To p.base.x + 1
                For j As Integer = p.y - 1 To p.base.y + 1
                    Try
                        If Not psm_Vars.LocalRange(i, j) Is Nothing Then
                            For t As Integer = 0 To psm_Vars.LocalRange(i, j).eTrg.Count - 1
                                trgs.Add(psm_Vars.LocalRange(i, j).eTrg(t))
                            Next
                        End If
                    Catch ex As Exception

                    End Try
                Next
            Next

            Return trgs
        End Function

#Region "Submarines Functions"

        ''' <summary>
        ''' Tests the line pLine1→pLine2 against the edges trg→base, base→base.base and
        ''' base.base→trg. It returns True at the first edge where ShodLine is False and CrossLine
        ''' gives 0. If no edge qualifies, reaching End Function returns the Boolean default False,
        ''' the same result as when either end is Nothing.
        ''' </summary>
        Public Shared Function CrossLineTreang(pLine1 As piket, pLine2 As piket, trg As piket) As Boolean
            If Not pLine1 Is Nothing And Not pLine2 Is Nothing Then
                Dim line As New piket(pLine1.x, pLine1.y, , , pLine2)
                Dim retPnt(1) As piket
                If Not line.ShodLine(trg, trg.base) Then
                    If line.CrossLine(trg, trg.base, retPnt, , True) = 0 Then
                        Return True
                    End If
                End If

                If Not line.ShodLine(trg.base, trg.base.base) Then
                    If line.CrossLine(trg.base, trg.base.base, retPnt, , True) = 0 Then
                        Return True
                    End If
                End If

                If Not line.ShodLine(trg.base.base, trg) Then
                    If line.CrossLine(trg.base.base, trg, retPnt, , True) = 0 Then
                        Return True
                    End If
                Else

                End If
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Finds a candidate triangle for p with FindTrg over CurrentPikets and rates it with
        ''' CanAddTrg. A rating of 2 (p lies inside a neighbour) returns the candidate at once and
        ''' leaves noneTrg untouched. When SecontFind is False, the candidate, which may be Nothing,
        ''' goes out through noneTrg and Nothing is returned. When SecontFind is True, a candidate
        ''' rated 0 is added to psm_Vars.Treangles, indexed into the grid through
        ''' index_Add_Treang_LocalSpace and returned; any other result returns Nothing.
        ''' </summary>
        Public Shared Function NextFindTrg(p As piket, SecontFind As Boolean, ByRef noneTrg As piket) As piket
            Dim ix, iy, index As Integer
            Dim newtrg As piket = p.FindTrg(CurrentPikets, ix, iy, index)
            ' Starting at 1 keeps a missing candidate from ever counting as addable.
            Dim canAdd As Integer = 1

            If Not newtrg Is Nothing Then
                canAdd = CanAddTrg(newtrg, p)
                If canAdd = 0 And SecontFind Then
                    psm_Vars.Treangles.Add(newtrg)

                End If
                If canAdd = 2 Then
                    Return newtrg
                End If

            End If

            If Not SecontFind Then
                noneTrg = newtrg
                Return Nothing
            Else
                If Not newtrg Is Nothing And canAdd = 0 Then
                    Dim ln0 As New arrPikets
                    ln0.Add(newtrg)
                    index_Add_Treang_LocalSpace(ln0, 0, False)
                    Return newtrg
                Else
                    Return Nothing
                End If
            End If


        End Function

        ''' <summary>
        ''' Returns 0 when nothing conflicts, including when the neighbour list is Nothing. It
        ''' returns 2 when a neighbour contains p, and 1 when an edge of newtrg crosses a neighbour
        ''' or a vertex of one triangle lies in the other. Neighbours are checked in order and the
        ''' first decisive test wins, so a crossing with an earlier neighbour returns 1 even if a
        ''' later neighbour contains p.
        ''' </summary>
        Public Shared Function CanAddTrg(newtrg As piket, p As piket) As Integer
            Dim trgSos As arrPikets = GetTrgsSosedTrg(newtrg)
            If trgSos Is Nothing Then
                Return 0
            Else
                For i = 0 To trgSos.Count - 1
                    If Not trgSos(i) Is Nothing Then
                        Dim t As piket = trgSos(i)
                        If t.InTreang(p) Then
                            Return 2
                        End If


                        If CrossLineTreang(newtrg, newtrg.base, t) Then
                            Return 1
                        End If

                        If CrossLineTreang(newtrg.base, newtrg.base.base, t) Then
                            Return 1
                        End If

                        If CrossLineTreang(newtrg.base.base, newtrg, t) Then
                            Return 1
                        End If

                        If t.TrgPntInTrg(newtrg) Or newtrg.TrgPntInTrg(t) Then
                            Return 1
                        End If

                    End If

                Next
                Return 0
            End If


        End Function

        ''' <summary>
        ''' Intersects ln with the three edges of trg. When two edges are hit, SelectPntFrom2Pnt
        ''' keeps the point farther from ln, and the index it returns is flagged through RemovePnt.
        ''' The pairs are tried as edges 1 and 2, then 2 and 3, then 3 and 1, so with three hits the
        ''' first pair decides. With one hit, that point is returned and the index tied to its edge
        ''' is flagged; with no hit, the result is Nothing.
        ''' </summary>
        Public Shared Function GetLastCrossPnt(ln As piket, trg As piket) As piket
            Dim crPnt1(1) As piket
            Dim crPnt2(1) As piket
            Dim crPnt3(1) As piket
            Dim Res As piket = Nothing
            ln.CrossLine(trg, trg.base, crPnt1, , True)
            ln.CrossLine(trg.base, trg.base.base, crPnt2, , True)
            ln.CrossLine(trg.base.base, trg, crPnt3, , True)
            If Not crPnt1(0) Is Nothing And Not crPnt2(0) Is Nothing Then
                RemovePnt(SelectPntFrom2Pnt(ln, crPnt1(0), crPnt2(0), Res, c, a))
            ElseIf Not crPnt2(0) Is Nothing And Not crPnt3(0) Is Nothing Then
                RemovePnt(SelectPntFrom2Pnt(ln, crPnt2(0), crPnt3(0), Res, a, b))
            ElseIf Not crPnt3(0) Is Nothing And Not crPnt1(0) Is Nothing Then
                RemovePnt(SelectPntFrom2Pnt(ln, crPnt3(0), crPnt1(0), Res, b, c))
            Else
                If Res Is Nothing Then
                    If Not crPnt1(0) Is Nothing Then
                        Res = crPnt1(0)
                        RemovePnt(c)
                    End If
                    If Not crPnt2(0) Is Nothing Then
                        Res = crPnt2(0)
                        RemovePnt(a)
                    End If
                    If Not crPnt3(0) Is Nothing Then
                        Res = crPnt3(0)
                        RemovePnt(b)
                    End If
                End If


            End If

            Return Res
        End Function

        ''' <summary>
        ''' Any error while flagging CurrentPikets(index) is dropped by the empty Catch, so a bad
        ''' index leaves nothing marked.
        ''' </summary>
        Public Shared Sub RemovePnt(index As Integer)
            Try
                CurrentPikets(index).FlRemove = True
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Puts whichever of p1 and p2 lies farther from base into retPnt and returns the matching
        ''' index, with p1 and ind1 winning a tie. For example, distances 5 and 3 give p1 and ind1.
        ''' </summary>
        Public Shared Function SelectPntFrom2Pnt(ByVal base As piket, ByVal p1 As piket, ByVal p2 As piket, ByRef retPnt As piket, ind1 As Integer, ind2 As Integer) As Integer
            If base.Len(p1) >= base.Len(p2) Then
                retPnt = p1
                Return ind1
            Else
                retPnt = p2
                Return ind2
            End If
        End Function

        ''' <summary>
        ''' Converts a copy of each plan line to profile coordinates through AxeTrassa.PlanToProfil
        ''' and carries over MyTrgBlock. It then flips every line that runs right to left so that it
        ''' starts at its smaller x, and orders the list by start x.
        ''' </summary>
        Public Shared Function Make_Profil_BlackGround(ByVal AxeTrassa As piket, ByVal baseLen As Double, ByVal BasepPlan As piket, ByVal planLines As arrPikets, ByVal ms As piket) As arrPikets

            Dim profPnts As New arrPikets
            Dim iPlan As Integer
            Dim prom As piket
            For iPlan = 0 To planLines.Count - 1
                prom = AxeTrassa.PlanToProfil(ms, baseLen, BasepPlan, planLines(iPlan).Copy(False), , 0)
                prom.MyTrgBlock = planLines(iPlan).MyTrgBlock
                profPnts.Add(prom)
            Next
            For it = 0 To profPnts.Count - 1
                If profPnts(it).x > profPnts(it).base.x Then
                    InvertCoordLine(profPnts(it))
                End If
            Next
            ' Lists with fewer than two lines skip the sort.
            If profPnts.Count > 1 Then SortLineX(profPnts, 0, profPnts.Count - 1)
            Return profPnts
        End Function

        ''' <summary>
        ''' Joins copies of p1 and p2 into a two-point line whose base is the copy of p2; any error,
        ''' such as p1 being Nothing, returns Nothing.
        ''' </summary>
        Public Shared Function MakeLine(p1 As piket, p2 As piket) As piket
            Try
                Dim pLine As piket = p1.Copy
                pLine.Add(p2.Copy)
                Return pLine
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Each end gets its own y as height, with the type text "не определен"; a Nothing from
        ''' MakeLine is passed straight through.
        ''' </summary>
        Public Shared Function MakeLineH(p1 As piket, p2 As piket) As piket
            Dim pLine As piket = MakeLine(p1, p2)
            If Not pLine Is Nothing Then
                pLine.H1 = New descrH(pLine.y, "не определен")
                pLine.base.H1 = New descrH(pLine.base.y, "не определен")
            End If
            Return pLine
        End Function

        ''' <summary>
        ''' Pads a profile out to PntPrev and pntNext. Both points are changed in place: their
        ''' heights become HErrVAl, so CorrectArrayH later treats them as missing. profLns is
        ''' expected to be ordered by x with every line starting at its smaller x, which is the form
        ''' Make_Profil_BlackGround returns.
        ''' </summary>
        Public Shared Function Profil_Ground_InsertZaplatka_(PntPrev As piket, pntNext As piket, profLns As arrPikets) As arrPikets
            pntNext.H1 = New descrH(psm_function_system.HErrVAl, "не определен")
            PntPrev.H1 = New descrH(psm_function_system.HErrVAl, "не определен")
            Dim profLinesCorrct As New arrPikets
            If profLns.Count = 0 Then
                profLinesCorrct.Add(MakeLine(PntPrev, pntNext))
            Else
                If profLns(0).x > PntPrev.x Then
                    profLinesCorrct.Add(MakeLine(PntPrev, profLns(0)))
                End If

                For i = 0 To profLns.Count - 1
                    profLinesCorrct.Add(profLns(i).Copy(False))
                Next

                If profLns(profLns.Count - 1).base.x < pntNext.x Then
                    profLinesCorrct.Add(MakeLine(profLns(profLns.Count - 1).base, pntNext))
                End If
            End If

            Return profLinesCorrct
        End Function


        ''' <summary>
        ''' Walks the segments of axeTrassa and joins their ProfLines into one polyline, seeded with
        ''' a copy of the first line. Each line's end point is appended. Its start point is also
        ''' appended when its height differs from the previous line's end height in the same
        ''' segment, which draws a vertical step; lines in different segments are not compared. The
        ''' result is Nothing when axeTrassa yields no segment.
        ''' </summary>
        Public Shared Function UnionLines(ByVal axeTrassa As piket) As piket
            axeTrassa.Reset()
            Dim LnRet As piket = Nothing
            Dim curentProfil As arrPikets = Nothing
            While axeTrassa.MoveNext
                curentProfil = axeTrassa.Current.ProfLines
                If LnRet Is Nothing Then
                    LnRet = curentProfil(0).Copy()
                End If

                For i = 0 To curentProfil.Count - 1
                    If i > 0 Then
                        If curentProfil(i - 1).base.H1.H <> curentProfil(i).H1.H Then
                            LnRet.Add(curentProfil(i).Copy())
                        End If
                    End If
                    LnRet.Add(curentProfil(i).base.Copy())
                Next

                curentProfil = Nothing
            End While

            Return LnRet
        End Function
#End Region


        ''' <summary>
        ''' Fills missing heights in place, where a height equal to HErrVAl is missing and one above
        ''' it is known. Each run between a known point f and a known point s takes its heights from
        ''' the line a(f)-a(s) through pGethProfil. Points before the first known point take its
        ''' height. From the first point still missing to the end, points copy the height just
        ''' before it. For example, heights 10, missing, missing, 16, missing give a(1) and a(2)
        ''' from the line a(0)-a(3), and a(4) gets 16. If every height is missing, the array is left
        ''' unchanged.
        ''' </summary>
        Public Shared Sub CorrectArrayH(ByRef a() As piket)

            ' f is the last known point before a gap and s the first known point after it; -1
            ' means not yet found.
            Dim f As Integer = -1
            Dim s As Integer = -1
            Dim Is_Strt As Boolean = False
            Dim err_i As Integer = 0

            Dim cnt_Is_H As Integer = 0
            Dim cnt_Is_NoH As Integer = 0
            Dim cnt_Is_Replace As Integer = 0


            Dim Is_s_H As Integer = 0
            Dim Is_replaceFromEnd_16 As Integer = 0

            Try
                For i = 0 To a.Length - 1
                    err_i = i

                    ' f moves only while no gap is open, so it stays on the last known point
                    ' before the gap.
                    If a(i).H1.H > psm_function_system.HErrVAl And Not Is_Strt Then
                        cnt_Is_H += 1
                        f = i
                    End If

                    If Not f = -1 And a(i).H1.H = psm_function_system.HErrVAl Then
                        cnt_Is_NoH += 1
                        Is_Strt = True
                    End If

                    If Is_Strt And a(i).H1.H > psm_function_system.HErrVAl Then
                        Is_s_H = 1
                        s = i
                    End If

                    ' This runs on every i but does nothing until s lies past f. After a gap is
                    ' filled, its closing known point s becomes f, so a gap right after it is
                    ' filled from that point.
                    For t = f + 1 To s - 1
                        If a(t).H1.H = psm_function_system.HErrVAl Then
                            cnt_Is_Replace += 1
                            Dim l1 As piket = MakeLine(a(f), a(s))
                            a(t).H1.H = l1.pGethProfil(a(t)).H1.H
                        End If

                        If t = s - 1 Then
                            Is_replaceFromEnd_16 += 1
                            Is_Strt = False
                            f = s
                            s = -1
                        End If

                    Next



                Next


            Catch ex As Exception
                ' An error stops interpolation at point err_i and shows a message box; the end
                ' fills below still run.
                psm_function_system.psm_Msg_Box("Ошибка корректировки высоты земли в точке № " & CStr(err_i) & "." & vbCrLf & "Обратитесь к разработчику", , "ПС Профиль")
            End Try

            ' Copies the first known height backwards over all points before it.
            For is_Frst = 0 To a.Length - 1
                If a(is_Frst).H1.H > psm_function_system.HErrVAl Then
                    For i = 0 To is_Frst - 1
                        a(i).H1.H = a(is_Frst).H1.H
                    Next
                    Exit For
                End If
            Next

            ' After interpolation, the first point still missing begins the trailing run, and from
            ' the point before it to the end every point takes that previous height.
            For end_replace = 0 To a.Length - 1
                If a(end_replace).H1.H = psm_function_system.HErrVAl Then
                    For i2 = end_replace - 1 To a.Length - 1
                        ' end_replace 0 means no point has a known height, so nothing is copied.
                        If end_replace > 0 Then
                            a(i2).H1.H = a(end_replace - 1).H1.H
                        End If
                    Next
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Puts one copy into the array per successful MoveNext, plus a final slot for Current
        ''' after enumeration stops, then corrects the copies. The write-back walks linerelef the
        ''' same way, so both passes must visit the same number of points for the indexes to line
        ''' up.
        ''' </summary>
        Public Shared Sub Profil_CorrectH_Zaplatka_(ByRef linerelef As piket)

            Dim pnts() As piket = Nothing
            Dim cntr As Integer = 0
            linerelef.Reset()
            While linerelef.MoveNext
                ReDim Preserve pnts(cntr)
                pnts(cntr) = linerelef.Current.Copy
                cntr += 1
            End While
            ReDim Preserve pnts(cntr)
            If Not linerelef Is Nothing Then
                If Not linerelef.Current Is Nothing Then
                    pnts(cntr) = linerelef.Current.Copy
                End If
            End If

            CorrectArrayH(pnts)
            linerelef.Reset()

            cntr = 0
            While linerelef.MoveNext
                linerelef.Current.H1.H = pnts(cntr).H1.H
                cntr += 1
            End While
            linerelef.Current.H1.H = pnts(cntr).H1.H
        End Sub


        ''' <summary>
        ''' Uses one slot per pipe boundary. Slot 0 is at x 0 with TrassaPiket.x as its height. Slot
        ''' i is the start of pipe i, or the end of pipe i-1 when pipe i's start height is missing.
        ''' The last slot is the end of the last pipe, with TrassaPiket.y as its height. The
        ''' collection must hold at least one pipe.
        ''' </summary>
        Public Shared Sub Profil_CorrectH_ProjectTrubs()
            Dim pnts() As piket = Nothing
            Dim col As Communics = psm_Vars.ActiveTrassa.Trubs
            ReDim pnts(col.Count)

            pnts(0) = New piket(0, 0, New descrH(psm_Vars.ActiveTrassa.TrassaPiket.x, col(0).AXE.H1.type))
            For i = 1 To col.Count - 1
                If col(i).AXE.H1.H = psm_function_system.HErrVAl Then
                    pnts(i) = New piket(col(i - 1).AXE.base.x, 0, col(i - 1).AXE.base.H1)
                Else
                    pnts(i) = New piket(col(i).AXE.x, 0, col(i).AXE.H1)
                End If
            Next


            pnts(col.Count) = New piket(col(col.Count - 1).AXE.base.x, 0, New descrH(psm_Vars.ActiveTrassa.TrassaPiket.y, col(0).AXE.base.H1.type))


            CorrectArrayH(pnts)

            ' A pipe's start takes slot i and its end takes slot i+1, unless it is joined to
            ' LV_Trb or RV_Trb, whose adjoining height is used instead, so joined pipes share one
            ' height.
            For i = 0 To col.Count - 1
                If col(i).LV_Trb Is Nothing Then
                    col(i).AXE.H1.H = pnts(i).H1.H
                Else
                    col(i).AXE.H1.H = col(i).LV_Trb.AXE.base.H1.H
                End If

                If col(i).RV_Trb Is Nothing Then
                    col(i).AXE.base.H1.H = pnts(i + 1).H1.H
                Else
                    col(i).AXE.base.H1.H = col(i).RV_Trb.AXE.H1.H
                End If
            Next

            col = Nothing
        End Sub

        ''' <summary>
        ''' Uses two slots per pipe. With three pipes: slot 0 is the route start (TrassaPiket.x), 1
        ''' the end of pipe 0, 2 and 3 pipe 1, 4 the start of pipe 2, and 5 the route end
        ''' (TrassaPiket.y). Before CorrectArrayH, a missing inner height falls back to the previous
        ''' pipe's end or the next pipe's start.
        ''' </summary>
        Public Shared Sub Profil_CorrectH_ProjectTrubs_Samotek()
            Dim pnts() As piket = Nothing
            Dim col As Communics = psm_Vars.ActiveTrassa.Trubs
            ReDim pnts(col.Count * 2 - 1)
            pnts(0) = New piket(0, 0, New descrH(psm_Vars.ActiveTrassa.TrassaPiket.x, col(0).AXE.H1.type))

            For i = 0 To col.Count - 1
                If i = 0 Then
                    pnts(2 * i + 1) = New piket(col(i).AXE.base.x, 0, col(i).AXE.base.H1)
                End If

                If i > 0 And i < col.Count - 1 Then
                    pnts(2 * i) = New piket(col(i).AXE.x, 0, col(i).AXE.H1)
                    pnts(2 * i + 1) = New piket(col(i).AXE.base.x, 0, col(i).AXE.base.H1)
                    If pnts(2 * i).H1.H = psm_function_system.HErrVAl Then
                        pnts(2 * i) = New piket(col(i).AXE.x, 0, col(i - 1).AXE.base.H1)
                    End If
                    If pnts(2 * i + 1).H1.H = psm_function_system.HErrVAl Then
                        pnts(2 * i + 1) = New piket(col(i).AXE.base.x, 0, col(i + 1).AXE.H1)
                    End If
                End If

                If i = col.Count - 1 Then
                    pnts(2 * i) = New piket(col(i).AXE.x, 0, col(i).AXE.H1)
                    If pnts(2 * i).H1.H = psm_function_system.HErrVAl Then
                        ' With a single pipe, i = 0 is also the last index, so slot 0 is replaced
                        ' by the pipe's start (TrassaPiket.x only if that height is missing), and
                        ' slot 1 is replaced by the route end below.
                        If i = 0 Then
                            pnts(2 * i) = New piket(col(i).AXE.x, 0, New descrH(psm_Vars.ActiveTrassa.TrassaPiket.x, "не определен"))
                        Else
                            pnts(2 * i) = New piket(col(i).AXE.x, 0, col(i - 1).AXE.base.H1)
                        End If
                    End If
                End If
            Next

            pnts(pnts.Length - 1) = New piket(col(col.Count - 1).AXE.base.x, 0, New descrH(psm_Vars.ActiveTrassa.TrassaPiket.y, col(0).AXE.base.H1.type))


            CorrectArrayH(pnts)

            For i = 0 To col.Count - 1
                col(i).AXE.H1.H = pnts(2 * i).H1.H
                col(i).AXE.base.H1.H = pnts(2 * i + 1).H1.H
            Next
            col = Nothing
        End Sub


        ''' <summary>
        ''' Quicksorts pnts(First..Last) by distance from BasePnt, using the middle element as pivot
        ''' and recursing on both sides. The order is not stable, so equal distances may end in
        ''' either order. First and Last must be valid indexes.
        ''' </summary>
        Public Shared Sub SortpointByBasePnt(ByRef pnts As List(Of piket), ByVal First As Integer, ByVal Last As Integer, BasePnt As piket)

            Dim f As Integer = First
            Dim s As Integer = Last

            Dim pntTmp As piket = pnts((First + Last) \ 2)
            Do
                Do While pnts(f).Len(BasePnt) < pntTmp.Len(BasePnt)
                    f += 1
                Loop
                Do While pnts(s).Len(BasePnt) > pntTmp.Len(BasePnt)
                    s -= 1
                Loop
                If f <= s Then
                    SwapPiket(pnts(f), pnts(s))
                    f += 1
                    s -= 1
                End If
            Loop Until f > s

            If First < s Then SortpointByBasePnt(pnts, First, s, BasePnt)
            If f < Last Then SortpointByBasePnt(pnts, f, Last, BasePnt)
        End Sub

        ''' <summary>
        ''' Sorts ln(First..Last) by ascending x with the same partition scheme; equal x values may
        ''' end in either order.
        ''' </summary>
        Public Shared Sub SortLineXByPiketLien(ByRef ln As List(Of piket), ByVal First As Integer, ByVal Last As Integer)
            Dim i As Integer = First
            Dim j As Integer = Last

            Dim pntTmp As piket = ln((First + Last) \ 2)
            Do
                Do While ln(i).x < pntTmp.x
                    i += 1
                Loop
                Do While ln(j).x > pntTmp.x
                    j -= 1
                Loop
                If i <= j Then
                    SwapPiket(ln(i), ln(j))
                    i += 1
                    j -= 1
                End If
            Loop Until i > j

            If First < j Then SortLineXByPiketLien(ln, First, j)
            If i < Last Then SortLineXByPiketLien(ln, i, Last)
        End Sub


    End Class

End Namespace
