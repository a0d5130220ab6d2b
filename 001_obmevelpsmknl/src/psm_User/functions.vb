' Spreads the pikets built from a Trassa's Pereses apart along x so that neighbours keep a minimum
' spacing, then writes each shift and a stepped vertical offset back into the matching Communic's
' offData. StreachObjects runs a fixed sequence: collect pikets, separate equal x values, group
' near neighbours, record base x, place each group on trs.FreeRects, and merge and re-place
' colliding groups until none collide. It then moves lone pikets back where it can and computes
' the offsets. Pikets are matched back to their Communic through FindByHandelIDs_ByX using ID and
' base x, so base x must stay the value SetBaseX recorded. The other functions are small helpers
' for formatting, section lookup, user name and font choice.
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.Sec_Clsses
Imports obmevel.psm_knl.psm_Global.psm_Vars
Imports obmevel.psm_knl.psm_uni_Sec

Namespace psm_User
    Partial Public Class functions
        ''' <summary>
        ''' Shared by all callers and declared as Object, though it starts as a new arrPikets
        ''' instance.
        ''' </summary>
        Public Shared CurrentPikets As Object = New arrPikets
        Public Shared a, b, c As Integer
        Public Const LOC_RUS As String = "Россия (1251)"
        Public Const LOC_LTV As String = "Litva (1257)"

        Public Shared Function FORMAT_GNB_POINT(ByVal Num As String, descr As descrH) As String
            ' The descriptor value is formatted by descr.FH with two decimals and followed by
            ' descr.type. The Oforml_NumGNB setting then decides whether Num is put in front with
            ' the т. prefix or wrapped as Num-(...). Any other setting returns the value alone.
            Dim ret As String = Format(descr.FH(False, "##0.00")) + descr.type
            If psmSettings.Oforml_NumGNB = "т.№ ###.00в.скв." Then ret = "т." + Num + " " + ret
            If psmSettings.Oforml_NumGNB = "№-(###.00в.скв.)" Then ret = Num + "-(" + ret + ")"
            Return ret
        End Function

        ''' <summary>
        ''' Linear search that compares upper-cased names, so letter case is ignored. The first
        ''' match wins, and Nothing comes back when no section matches.
        ''' </summary>
        Public Shared Function SelectSecByName(ByRef psm_lib As Libs, Name As String) As psm_Universal_Sec
            For Each sc As psm_Universal_Sec In psm_lib.Secs
                If sc.Name.ToUpper = Name.ToUpper Then Return sc
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the reciprocal of the active section's masOut, or 1 when no section index is
        ''' active or the section object is missing. The division is floating point, so a masOut of
        ''' 0 gives Infinity instead of throwing.
        ''' </summary>
        Public Shared Function getDopmas() As Double

            If ActiveSecIndex <> -1 Then
                If uActiveSec IsNot Nothing Then
                    Return 1 / uActiveSec.masOut
                End If
            End If
            Return 1
        End Function

        Public Shared Function sys_GetUserA() As String
            Dim lpBuff As String
            Dim ret As Integer
            ' 25 characters are reserved and the same size is passed to GetUserName. The name is
            ' read back from the buffer; ret is not consulted.
            lpBuff = Space(25)
            ret = psm_function_system.GetUserName(lpBuff, 25)

            Try
                ' Keeps the text before the first Chr(0). If the buffer holds no Chr(0), InStr
                ' returns 0 and Left gets length -1 and throws, so the Catch substitutes
                ' default_user.
                sys_GetUserA = Left(lpBuff, InStr(lpBuff, Chr(0)) - 1)

            Catch ex As Exception
                sys_GetUserA = "default_user"

            End Try
        End Function
        Public Shared Function sys_GetUser() As String
            ' Returns an empty string until psmSettings is loaded, so callers must cope with an
            ' empty name.
            If psmSettings Is Nothing Then Return ""
            sys_GetUser = sys_GetUserA()
            Exit Function
        End Function

        Public Shared Sub StreachObjects(ByRef trs As Trassa)
            If trs Is Nothing Then Exit Sub
            If ActiveTrassaIndex = -1 Then Exit Sub
            ' Minimum spacing, passed as D_STD to the grouping, placement and reset steps. 0.27 is
            ' used only when psmSettings is Nothing.
            Dim x = IIf(psmSettings Is Nothing, 0.27, psmSettings.NormaLen)
            ' Free cells are computed only when FreeRects is Nothing; later runs reuse the
            ' existing list.
            If trs.FreeRects Is Nothing Then
                trs.Get_free_cell(x)

            End If
            Dim Llist = Get_Special_Pikest(trs, x)

            ' Nothing means fewer than two pikets, so there is nothing to separate.
            If Llist Is Nothing Then Exit Sub
            SortLineXByPiketLien(Llist, 0, Llist.Count - 1)
            SpecialSetDx(trs, Llist)
            ' Called again because SpecialSetDx has just changed some x values, and the grouping
            ' below compares neighbours in list order.
            SortLineXByPiketLien(Llist, 0, Llist.Count - 1)
            Dim Locs = Get_special_Local(Llist, x)
            ' Base x must be recorded after SpecialSetDx and before any placement. It is both the
            ' reference for offX and the x key used to find each Communic later.
            SetBaseX(Locs)
            ' First pass places every group using its span on base x (WB True).
            For i = 0 To Locs.Count - 1
                Streach_Blok(trs, Locs(i), x, Locs, True)


            Next
            ' Each True return merges two groups into one and re-places it on current x. The loop
            ' therefore ends after at most Locs.Count - 1 merges.
            While (Steach_Blocks(trs, Locs, x, False))

            End While
            ResetOneFreeCell(Locs, trs, x)

            ' Offsets are written only after all moves are final, because offX is taken as x minus
            ' base x.
            Set_OffSet_Peres(trs, Locs)
            psm_acad_Global.ObjAcfNet.acadnet_Oformlenie_Peres_Xrec_Save(trs)
        End Sub
        ''' <summary>
        ''' Moves a single-piket group back to its base x only when all of these hold: no
        ''' trs.HarPnts x lies within DX_STD of that base, the piket sits exactly on a FreeRects
        ''' cell, it has been moved, and both neighbouring cells are unoccupied. Example: base 10,
        ''' moved to cell j at 10.3, DX_STD 0.27, no HarPnts x between 9.73 and 10.27, and cells j-1
        ''' and j+1 empty: x returns to 10.
        ''' </summary>
        Public Shared Sub ResetOneFreeCell(ByRef Locs As List(Of piket()), ByRef trs As Trassa, DX_STD As Double)

            For Each locus As piket() In Locs
                If locus.Length = 1 Then
                    Dim Isfree As Boolean = True
                    For i = 0 To trs.HarPnts.Count - 1
                        Dim p As Double = trs.HarPnts(i).x
                        Dim dx As Double = Math.Abs(locus(0).base.x - p)
                        If dx < DX_STD Then
                            Isfree = False
                            Exit For
                        End If
                    Next
                    If Isfree Then
                        Dim ixof As Integer = -1
                        For j = 0 To trs.FreeRects.Count - 1
                            If locus(0).x = trs.FreeRects(j).x Then
                                ixof = j
                                Exit For
                            End If
                        Next
                        If ixof <> -1 Then
                            Dim OffsX As Double = locus(0).x - locus(0).base.x
                            If (OffsX) <> 0 Then

                                Dim ill As Integer = ixof - 1
                                Dim isr As Integer = ixof + 1

                                Dim Ihaveful As Boolean = False
                                Dim Irith As Boolean = False
                                ' A neighbour outside the list counts as not free, so a piket on
                                ' the first or last cell stays where it was moved.
                                If ill >= 0 And ill < trs.FreeRects.Count Then Ihaveful = IsFreeRect(Locs, trs.FreeRects(ill))
                                If (isr >= 0 And isr < trs.FreeRects.Count) Then Irith = IsFreeRect(Locs, trs.FreeRects(isr))
                                If Ihaveful And Irith Then
                                    locus(0).x = locus(0).base.x
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Exact Double comparison works here because placed x values are copied straight from
        ''' FreeRects entries. The cell counts as occupied if any piket of any group has that x.
        ''' </summary>
        Public Shared Function IsFreeRect(ByRef Locs As List(Of piket()), rect As piket) As Boolean
            For Each mas As piket() In Locs
                For Each piket As piket In mas

                    If piket.x = rect.x Then Return False

                Next
            Next
            Return True
        End Function
        Public Shared Sub SetBaseX(ByRef Locs As List(Of piket()))
            For i = 0 To Locs.Count - 1
                For Each p In Locs(i)
                    ' The copy gets Nothing as its descriptor; only its x and y serve as the
                    ' reference position.
                    p.base = New piket(p.x, p.y, Nothing)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Separates pikets that share one x value. Within a run of equal values, the k-th
        ''' duplicate moves right by k times DX_STD, and the same shift is added to the matching
        ''' Communic's ProfPos.x.
        ''' </summary>
        Public Shared Sub SpecialSetDx(ByRef trsA As Trassa, ByRef piks As List(Of piket))
            Dim DX_STD As Double = 0.0005 * trsA.ms.x
            Dim newx As Double = 0.0

            Dim IndChgCoord As Integer = 0
            For i = 0 To piks.Count - 2
                ' index stays on the first element of a run, so each later piket is compared with
                ' that unmoved x rather than with its already shifted neighbour.
                Dim index As Integer = IIf(IndChgCoord = -1, i, IndChgCoord)
                Dim Pik As Double = piks(index).x
                Dim PikNext As Double = piks(i + 1).x
                Dim dx As Double = PikNext - Pik
                If dx = 0 Then
                    'makeChange
                    If IndChgCoord = -1 Then IndChgCoord = i
                    Dim com As Communic = trsA.Pereses.FindByHandelIDs_ByX(piks(i + 1).ID, False, trsA.AXE.ID, PikNext, piks(i + 1).H1)
                    ' Example: DX_STD 0.5 and three pikets at x 10 give 10, 10.5 and 11.
                    newx = newx + DX_STD
                    ' When no Communic is found, the piket keeps its x, yet newx still grows for
                    ' the next duplicate.
                    If com IsNot Nothing Then
                        com.ProfPos.x += newx
                        piks(i + 1).x = com.ProfPos.x
                    End If
                Else
                    newx = 0.0
                    IndChgCoord = -1
                End If
            Next
        End Sub

        ''' <summary>
        ''' Finds the FreeRects cell nearest the group centre cp. Only cells closer than w qualify,
        ''' or closer than 2 * D_STD when the group is narrower than D_STD. Returns -1 when no cell
        ''' qualifies.
        ''' </summary>
        Public Shared Function GetIndexFreeRect(ByRef trs As Trassa, ByRef arr As piket(), D_STD As Double, FromBaseXCalcW As Boolean) As Integer
            Dim w As Double = (arr(arr.Length - 1).x - arr(0).x)
            If FromBaseXCalcW Then w = (arr(arr.Length - 1).base.x - arr(0).base.x)
            ' cp always starts from arr(0).x, even when the width is taken from base x.
            Dim cp As Double = arr(0).x + (w / 2)
            Dim ret As Double = IIf(w < D_STD, D_STD * 2, w)
            Dim iRect As Double = -1
            For j = 0 To trs.FreeRects.Count - 1
                Dim dist As Double = Math.Abs(trs.FreeRects(j).x - cp)
                Dim distG As Double = (trs.FreeRects(j).x - cp)
                If ret > dist Then
                    ret = dist
                    iRect = j
                    ' When the best cell lies right of cp, the cell before it in the list is
                    ' returned instead, except at index 0. Example: D_STD 0.27, a single piket at
                    ' 10.1, cells at 9.8 and 10.2: the 10.2 cell is nearest, so index 0 (9.8) is
                    ' returned.
                    If distG > 0 And j > 0 Then
                        iRect = j - 1
                    End If
                End If
            Next
            Return iRect
        End Function
        ''' <summary>
        ''' Builds one piket for each Pereses entry that has a ProfPos, carrying its x, y and
        ''' ProfPos.H1.H. The height falls back to HErrVAl when reading it throws.
        ''' </summary>
        Public Shared Function Get_Special_Pikest(trs As Trassa, D_STD As Double) As List(Of piket)
            If trs Is Nothing Then Return Nothing
            Dim ret = New List(Of piket)
            With trs
                For Each com As Communic In .Pereses
                    If com.ProfPos IsNot Nothing Then
                        Dim H1 As Double = psm_function_system.HErrVAl()
                        Try
                            H1 = com.ProfPos.H1.H
                        Catch ex As Exception

                        End Try

                        Dim p As New piket(com.ProfPos.x, com.ProfPos.y, New descrH(H1, "не определен"))
                        p.ID = com.AXE.ID
                        ' Project entries take the axis ID of their own trassa, the same choice
                        ' Set_OffSet_Peres makes for IDCOMM.
                        If com.IsProject Then p.ID = com.MyTrassa.AXE.ID
                        ret.Add(p)
                    End If
                Next

                If .IsGAZ Then
                End If
            End With
            ' Fewer than two pikets return Nothing, which StreachObjects treats as nothing to do.
            ' The list is returned in Pereses order, unsorted.
            If ret.Count > 1 Then
                'Не сортирую
                Return ret
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' Splits the list into runs of neighbours whose x gap is below D_STD, keeping order. With
        ''' two or more pikets, every piket lands in exactly one group. Example with D_STD 0.27 and
        ''' x 0, 0.1, 1, 1.1: groups [0, 0.1] and [1, 1.1].
        ''' </summary>
        Public Shared Function Get_special_Local(ByRef piks As List(Of piket), D_STD As Double) As List(Of piket())
            Dim Locals As New List(Of piket())


            Dim LocalList As New List(Of piket)
            LocalList.Add(piks(0))
            For i = 0 To piks.Count - 2
                Dim Pik1 As piket = piks(i)
                Dim Pik2 As piket = piks(i + 1)
                Dim dx As Double = Pik2.x - Pik1.x

                If dx < D_STD Then

                    LocalList.Add(Pik2)
                    ' At the last gap, the open group must be flushed here, because no later
                    ' iteration would add it.
                    If i = piks.Count - 2 Then

                        Locals.Add(LocalList.ToArray)
                        LocalList.Clear()
                    End If
                Else
                    'Add locals
                    Locals.Add(LocalList.ToArray)
                    LocalList.Clear()
                    ' At the last gap, the final piket forms a group of its own.
                    If i = piks.Count - 2 Then
                        LocalList.Clear()
                        LocalList.Add(piks(i + 1))
                        Locals.Add(LocalList.ToArray)

                    Else
                        LocalList.Add(piks(i + 1))
                    End If

                End If

            Next
            Return Locals
        End Function
        ''' <summary>
        ''' Centres a group on the cell chosen by GetIndexFreeRect and gives its members consecutive
        ''' cells outward from there. WB selects whether the group span is measured on base x or on
        ''' current x.
        ''' </summary>
        Public Shared Sub Streach_Blok(ByRef trs As Trassa, ByRef arr As piket(), D_STD As Double, ByRef Locs As List(Of piket()), WB As Boolean)
            Dim count As Integer = arr.Length
            If count > 1 Then
                Dim leftX As Double = arr(0).base.x
                Dim w As Double = (arr(count - 1).base.x - leftX)
                If Not WB Then
                    leftX = arr(0).x
                    w = (arr(count - 1).x - leftX)
                End If
                Dim cp As Double = leftX + (w / 2)
                ' centrind is the last index of the left half: count 4 gives 1, and count 3 gives
                ' 0, with index 1 as the middle element.
                Dim centrind As Integer = IIf(count Mod 2 = 0, (count / 2) - 1, Math.Round(count / 2 - 0.5) - 1)

                Dim indStart As Integer = centrind + 1
                Dim centerCpx As Double = D_STD / 2
                Dim indFree As Integer = GetIndexFreeRect(trs, arr, D_STD, WB)
                Dim CorectInd As Integer = 0
                ' An odd group puts its middle piket on the chosen cell and starts the left half
                ' one cell lower. Example with cell 5: count 3 puts arr(1) on cell 5, arr(0) on
                ' cell 4 and arr(2) on cell 6; count 4 fills cells 4, 5, 6, 7.
                If count Mod 2 <> 0 Then
                    centerCpx = 0
                    If indFree <> -1 Then arr(centrind + 1).x = trs.FreeRects(indFree).x
                    indStart = centrind + 2
                    CorectInd = 1
                End If
                ' With no qualifying cell, the group keeps its current x values.
                If indFree <> -1 Then
                    Dim icr As Integer = 0
                    For i As Integer = centrind To 0 Step -1
                        Dim correct = indFree - CorectInd
                        If correct >= 0 And correct <= trs.FreeRects.Count - 1 Then
                            arr(i).x = trs.FreeRects(correct).x
                        Else
                            ' Past the first cell, the left half is set to -D_STD/2, -3*D_STD/2
                            ' and so on, which are absolute positions left of zero.
                            Dim delta = -(D_STD / 2) - icr * D_STD
                            arr(i).x = delta
                            icr += 1
                        End If

                        CorectInd += 1
                    Next
                    icr = 0
                    CorectInd = 1
                    For i As Integer = indStart To count - 1
                        Dim correct = indFree + CorectInd
                        If correct >= 0 And correct <= trs.FreeRects.Count - 1 Then
                            arr(i).x = trs.FreeRects(correct).x
                        Else
                            ' Past the last cell, the right half continues from the last HarPnts
                            ' x, starting half a step beyond it and advancing in steps of D_STD.
                            Dim xr As Double = trs.HarPnts(trs.HarPnts.Count - 1).x
                            Dim delta = xr + D_STD / 2 + icr * D_STD
                            arr(i).x = delta
                            icr += 1
                        End If

                        CorectInd += 1
                    Next
                End If
            Else
                ' A single piket takes its chosen cell if no piket sits on it, otherwise the next
                ' cell. An index of -1, or one past the end, throws inside the Try, and the piket
                ' keeps its x.
                Dim index As Integer = GetIndexFreeRect(trs, arr, D_STD, WB)
                Try
                    If IsFreeRect(Locs, trs.FreeRects(index)) Then
                        arr(0).x = trs.FreeRects(index).x
                    Else
                        arr(0).x = trs.FreeRects(index + 1).x
                    End If
                Catch ex As Exception

                End Try
            End If
        End Sub

        ''' <summary>
        ''' Two neighbouring groups collide when the gap from the last x of the left group to the
        ''' first x of the right group is at most D_STD, compared after rounding to three decimals.
        ''' Only the first collision is handled per call: the right group is appended to the left
        ''' one and removed, the merged group is re-placed, and True is returned.
        ''' </summary>
        Public Shared Function Steach_Blocks(ByRef trs As Trassa, ByRef locs As List(Of piket()), D_STD As Double, WB As Boolean) As Boolean
            If locs.Count > 1 Then
                For i = 0 To locs.Count - 2
                    Dim arrLeft = locs(i)
                    Dim ArrRight = locs(i + 1)
                    Dim countArrLeft As Integer = arrLeft.Length
                    Dim d_half As Double = D_STD / 2

                    Dim leftLimilt As Double = arrLeft(countArrLeft - 1).x + d_half
                    Dim RightLimit As Double = ArrRight(0).x - d_half
                    If Math.Round(leftLimilt, 3) >= Math.Round(RightLimit, 3) Then
                        AddArray(locs(i), ArrRight)
                        locs.Remove(ArrRight)
                        Streach_Blok(trs, locs(i), D_STD, locs, WB)
                        Return True
                    End If
                Next
            End If
            Return False
        End Function
        ''' <summary>
        ''' dst is ByRef because ReDim Preserve allocates a new array; when called with locs(i), the
        ''' list element receives the longer array. Appended entries are new piket objects carrying
        ''' x, y, base and ID, with Nothing as descriptor.
        ''' </summary>
        Public Shared Sub AddArray(ByRef dst As piket(), add As piket())
            Dim u As Integer = UBound(dst)
            Dim addEndInd As Integer = u + UBound(add) + 1
            ReDim Preserve dst(addEndInd)
            For i As Integer = u + 1 To addEndInd
                Dim kh As piket = add(i - u - 1)
                dst(i) = New piket(kh.x, kh.y, Nothing)
                dst(i).base = kh.base
                dst(i).ID = kh.ID
            Next
        End Sub
        Public Shared Sub ADD_OFFSETS_TO_TRASSA(ByRef trs As Trassa)
            ' Clearing first stops repeated calls from piling up entries; the list ends up in
            ' Pereses order.
            If trs.offSets Is Nothing Then trs.offSets = New CLSOFFSETS
            trs.offSets.Clear()
            For Each item As Communic In trs.Pereses
                trs.offSets.Add(item.offData)
            Next
        End Sub
        ''' <summary>
        ''' Adds to Rets every index i where piket i was shifted left (offX &lt; 0) and piket i + 1
        ''' right (offX &gt; 0), reading the offData that Set_OffSet_Peres has just written.
        ''' </summary>
        Public Shared Function GetFirstDmaxDmin(ByRef trs As Trassa, ByRef arr As piket(), ByRef Rets As List(Of Integer), ByRef Lind As Integer, ByRef Rind As Integer) As Integer
            For i = 0 To arr.Length - 2
                Dim comLeft As Communic = trs.Pereses.FindByHandelIDs_ByX(arr(i).ID, False, trs.AXE.ID, arr(i).base.x, arr(i).H1)
                Dim comRight As Communic = trs.Pereses.FindByHandelIDs_ByX(arr(i + 1).ID, False, trs.AXE.ID, arr(i + 1).base.x, arr(i + 1).H1)
                If (comLeft IsNot Nothing And comRight IsNot Nothing) Then
                    If (comLeft.offData.offX < 0 And comRight.offData.offX > 0) Then
                        Rets.Add(i)
                    End If
                End If
            Next
            Lind = -1
            Rind = -1
            ' With no such pair, the first piket's offX sign decides: negative sets Lind to
            ' arr.Length - 2, positive sets Rind to 0.
            If Rets.Count = 0 Then
                Dim comsingle As Communic = trs.Pereses.FindByHandelIDs_ByX(arr(0).ID, False, trs.AXE.ID, arr(0).base.x, arr(0).H1)
                If (comsingle IsNot Nothing) Then

                    If comsingle.offData.offX < 0 Then
                        Lind = arr.Length - 2
                    End If
                    If comsingle.offData.offX > 0 Then
                        Rind = 0
                    End If
                End If
            End If
        End Function

        Public Shared Sub Set_OffSet_Peres(ByRef trs As Trassa, Locs As List(Of piket()))
            Dim Numblock As Integer = 0
            For Each locus As piket() In Locs
                Dim Numpiket As Integer = 0
                For Each piket As piket In locus
                    Dim comhade As Communic = trs.Pereses.FindByHandelIDs_ByX(piket.ID, False, trs.AXE.ID, piket.base.x, piket.H1)
                    If comhade IsNot Nothing Then
                        ' offY is reset to 0 and offX is set to the distance moved, x minus base
                        ' x. PlanPos takes CrossPik's x and y with the ProfPos height.
                        If comhade.offData Is Nothing Then comhade.offData = New profil_per_offset
                        comhade.offData.offY = 0
                        comhade.offData.offX = piket.x - piket.base.x
                        If comhade.IsProject Then
                            comhade.offData.IDCOMM = comhade.MyTrassa.AXE.ID
                        Else
                            comhade.offData.IDCOMM = comhade.AXE.ID
                        End If
                        If comhade.CrossPik IsNot Nothing Then
                            comhade.offData.PlanPos = New Point3d(comhade.CrossPik.x, comhade.CrossPik.y, comhade.ProfPos.H1.H)
                        End If
                    End If


                    Numpiket += 1
                Next
                If locus.Length > 0 Then
                    Dim LRSel = New List(Of Integer)
                    Dim L = New List(Of Integer)
                    Dim R = New List(Of Integer)
                    Dim lind As Integer = -1
                    Dim rind As Integer = -1
                    GetFirstDmaxDmin(trs, locus, LRSel, lind, rind)

                    ' The start indices for stepping are the left/right split points, or the
                    ' single fallback index when no split exists.
                    If LRSel.Count = 0 Then
                        If lind <> -1 Then LRSel.Add(lind)
                        If rind <> -1 Then LRSel.Add(rind)
                    End If
                    If LRSel.Count > 0 Then
                        If psm_acad_Global.Fmain_ IsNot Nothing Then
                            Dim g As Graphics = psm_acad_Global.Fmain_.GetGraphicsObjFromImage
                            ' Without a graphics object the whole sub returns, so this group and
                            ' any later groups get no offY stepping.
                            If g Is Nothing Then Exit Sub
                            If locus.Count > 1 Then
                                For StBokInd As Integer = 0 To LRSel.Count - 1

                                    ' Walks leftwards from each split point. In a run of
                                    ' left-shifted pikets, each one gets offY = lt2 + middle offY
                                    ' - lt1 when the condition holds, so offsets add up outward.
                                    ' Example: lt1 5, lt2 8 and middle offY 0 give a left offY of
                                    ' 3.
                                    For i As Integer = LRSel(StBokInd) + 1 To 1 Step -1
                                        For Kind As Integer = i To 1 Step -1
                                            Dim Midle As Communic = trs.Pereses.FindByHandelIDs_ByX(locus(Kind).ID, False, trs.AXE.ID, locus(Kind).base.x, locus(Kind).H1)
                                            Dim Left As Communic = trs.Pereses.FindByHandelIDs_ByX(locus(Kind - 1).ID, False, trs.AXE.ID, locus(Kind - 1).base.x, locus(Kind - 1).H1)
                                            If Midle IsNot Nothing And Left IsNot Nothing Then
                                                ' The walk stops at the first left neighbour that
                                                ' was shifted right.
                                                If Left.offData.offX > 0 Then
                                                    Exit For
                                                End If
                                                If Left.offData.offX < 0 Then
                                                    Dim lt1 As Double = GetLenText(Left, g)
                                                    Dim lt2 As Double = GetLenText(Midle, g)

                                                    If lt1 < lt2 Or (lt2 + Midle.offData.offY > lt1) Then
                                                        Left.offData.offY = (lt2 + Midle.offData.offY - lt1)
                                                    End If
                                                End If
                                            End If
                                            ' At the group's first pair, and only on the first
                                            ' split, the last piket of the previous group is
                                            ' stepped against locus(0) the same way if it was
                                            ' shifted left. Lookup failures are swallowed.
                                            If Kind = 1 And StBokInd = 0 Then
                                                If (Numblock - 1) >= 0 Then
                                                    Try
                                                        Dim PreviosLocus As piket() = Locs(Numblock - 1)
                                                        Dim PreviousPiket As piket = PreviosLocus(PreviosLocus.Length - 1)
                                                        Dim LeftLine As Communic = trs.Pereses.FindByHandelIDs_ByX(PreviosLocus(PreviosLocus.Length - 1).ID, False, trs.AXE.ID, PreviosLocus(PreviosLocus.Length - 1).base.x, PreviosLocus(PreviosLocus.Length - 1).H1)
                                                        If LeftLine IsNot Nothing And Left IsNot Nothing Then
                                                            If LeftLine.offData.offX < 0 Then
                                                                Dim lt1 As Double = GetLenText(LeftLine, g)
                                                                Dim lt2 As Double = GetLenText(Left, g)

                                                                If lt1 < lt2 Or (lt2 + Left.offData.offY > lt1) Then
                                                                    LeftLine.offData.offY = (lt2 + Left.offData.offY - lt1)
                                                                End If


                                                            End If
                                                        End If
                                                    Catch ex As Exception

                                                    End Try

                                                End If
                                            End If
                                        Next

                                    Next
                                    ' Mirror walk to the right: right-shifted pikets get offY =
                                    ' lt1 + left offY - lt2, and the walk stops at the first
                                    ' left-shifted one.
                                    For Kind As Integer = LRSel(StBokInd) To locus.Length - 2

                                        For Kind2 As Integer = Kind To locus.Length - 2
                                            Dim rightLine As Communic = trs.Pereses.FindByHandelIDs_ByX(locus(Kind2 + 1).ID, False, trs.AXE.ID, locus(Kind2 + 1).base.x, locus(Kind2 + 1).H1)
                                            Dim LeftLine = trs.Pereses.FindByHandelIDs_ByX(locus(Kind2).ID, False, trs.AXE.ID, locus(Kind2).base.x, locus(Kind2).H1)
                                            If rightLine IsNot Nothing And LeftLine IsNot Nothing Then
                                                If rightLine.offData.offX < 0 Then
                                                    Exit For
                                                End If
                                                If rightLine.offData.offX > 0 Then
                                                    Dim lt1 As Double = GetLenText(LeftLine, g)
                                                    Dim lt2 As Double = GetLenText(rightLine, g)
                                                    If lt2 < lt1 Or (lt1 + LeftLine.offData.offY > lt2) Then
                                                        rightLine.offData.offY = (lt1 + LeftLine.offData.offY - lt2)
                                                    End If
                                                End If
                                            End If
                                            ' After the last pair of the last split, the first
                                            ' piket of the next group, if it was shifted left, is
                                            ' stepped against the last right piket handled.
                                            If Kind2 = locus.Length - 2 And StBokInd = LRSel.Count - 1 Then
                                                '=================
                                                If (Numblock + 1 < Locs.Count) Then

                                                    Try
                                                        Dim NextLocus As piket() = Locs(Numblock + 1)
                                                        Dim nextPiket As piket = NextLocus(0)

                                                        Dim rightnextLine As Communic = trs.Pereses.FindByHandelIDs_ByX(NextLocus(0).ID, False, trs.AXE.ID, NextLocus(0).base.x, NextLocus(0).H1)
                                                        If rightnextLine IsNot Nothing And rightLine IsNot Nothing Then

                                                            If rightnextLine.offData.offX < 0 Then
                                                                Dim lt1 As Double = GetLenText(rightnextLine, g)
                                                                Dim lt2 As Double = GetLenText(rightLine, g)

                                                                If lt1 < lt2 Or (lt2 + rightLine.offData.offY > lt1) Then
                                                                    rightnextLine.offData.offY = (lt2 + rightLine.offData.offY - lt1)
                                                                End If
                                                            End If
                                                        End If
                                                    Catch ex As Exception

                                                    End Try

                                                End If
                                                '================
                                            End If
                                        Next

                                    Next
                                Next
                            End If
                        End If
                    End If

                End If


                ' Numblock keeps the position of locus in Locs for the previous and next group
                ' lookups.
                Numblock += 1
            Next


        End Sub

        ''' <summary>
        ''' Returns the first of three preferred names that exactly matches an installed font
        ''' family, checked in list order. Arial is the fallback and is returned without checking
        ''' that it is installed.
        ''' </summary>
        Public Shared Function GetActualFontName() As String
            Dim TapedFont() As String = {"GOST 2.304 type A", "ISOCPEUR", "Arial"}
            For Each font As String In TapedFont
                For Each family As FontFamily In FontFamily.Families
                    If family.Name = font Then
                        Return font
                    End If
                Next
            Next
            Return "Arial"
        End Function
    End Class
End Namespace
