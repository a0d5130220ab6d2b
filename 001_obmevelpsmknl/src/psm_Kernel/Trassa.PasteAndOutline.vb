' Keeps a multi-pipe route consistent and derives geometry from it. It pastes buffered segment
' properties back onto its pipes, traces plan outlines and parallel side lines, and measures along
' the axis. UpdateDataComms reads the serialized segments and indices staged in psm_Vars, copies
' their fields onto a run of Trubs, re-levels the heights at the joins for the move modes, and
' then empties the buffer. The outline builders walk Trubs forward along one side and backward
' along the other, intersecting neighbouring side lines at each join, so each result is one
' chained piket in traversal order. The methods that enumerate AXE each call Reset first, so they
' share that cursor and still can be called in any order.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports obmevel.psm_knl.psm_Global

Namespace psm_Kernel

    Partial Public Class Trassa
        Inherits sys_filter_propertyBase

        ''' <summary>
        ''' Applies the segments staged in psm_Vars to the pipes at the buffered indices and then
        ''' clears the buffer. It does nothing unless Buf_Communic1 and Buf_Communic1_Index were set
        ''' beforehand.
        ''' </summary>
        Public Sub UpdateDataComms()

            ' The reset at the end sets the index to -1 and the string to empty, so a second call
            ' without new buffer data returns here at once.
            If psm_Vars.Buf_Communic1_Index = -1 Or psm_Vars.Buf_Communic1 = "" Then Exit Sub

            ' In delete-left mode the staged index points one past the target pipe, so it is
            ' shifted down first; the later LV/RV choice compares against this shifted value.
            If (psm_Vars.Buf_Communic_AsDeleteLeft) Then
                psm_Vars.Buf_Communic1_Index = psm_Vars.Buf_Communic1_Index - 1
            End If

            ' The default range covers one pipe when deleting and two adjacent pipes otherwise:
            ' for index 3 that is 3..3 when deleting and 3..4 when not.
            Dim ind2 As Integer = CInt(IIf(psm_Vars.Buf_Communic_AsDelete, psm_Vars.Buf_Communic1_Index, psm_Vars.Buf_Communic1_Index + 1))

            Dim ind1 = psm_Vars.Buf_Communic1_Index

            ' Both slots are parsed from Buf_Communic1, so in the default two-pipe case each pipe
            ' receives the same staged fields.
            Dim c1() As Communic = {psm_User.functions.PrComm_xmlFromString(psm_Vars.Buf_Communic1, ""), psm_User.functions.PrComm_xmlFromString(psm_Vars.Buf_Communic1, "")}
            ' For a move, the second slot comes from Buf_Communic2, and the range runs between the
            ' two staged indices instead of the default neighbour.
            If (psm_Vars.Buf_Communic_As_moveLeft) Then
                c1(1) = psm_User.functions.PrComm_xmlFromString(psm_Vars.Buf_Communic2, "")
                ind1 = psm_Vars.Buf_Communic1_Index
                ind2 = psm_Vars.Buf_Communic2_Index
            End If

            If (psm_Vars.Buf_Communic_As_moveRight) Then
                c1(1) = psm_User.functions.PrComm_xmlFromString(psm_Vars.Buf_Communic2, "")
                ind1 = psm_Vars.Buf_Communic1_Index
                ind2 = psm_Vars.Buf_Communic2_Index
            End If

            ' Three-slot mode takes the middle pipe from index 2 as the base range and widens it
            ' to index 1 on the left and index 3 on the right when those are set. The slots are
            ' consumed in order from slot 0 as i rises.
            If (psm_Vars.Buf_Communic_As_move_LR) Then
                ReDim c1(2)
                c1(0) = psm_User.functions.PrComm_xmlFromString(psm_Vars.Buf_Communic1, "")
                c1(1) = psm_User.functions.PrComm_xmlFromString(psm_Vars.Buf_Communic2, "")
                c1(2) = psm_User.functions.PrComm_xmlFromString(psm_Vars.Buf_Communic3, "")
                ind1 = psm_Vars.Buf_Communic2_Index
                ind2 = psm_Vars.Buf_Communic2_Index
                If psm_Vars.Buf_Communic1_Index <> -1 Then ind1 = psm_Vars.Buf_Communic1_Index
                If psm_Vars.Buf_Communic3_Index <> -1 Then ind2 = psm_Vars.Buf_Communic3_Index
            End If

            ' ind walks c1 in step with i, so the first pipe of the range takes slot 0, the next
            ' slot 1, and so on.
            Dim ind As Integer = 0
            For i = ind1 To ind2
                Dim c11 = c1(ind)
                If c11 IsNot Nothing Then

                    ' A missing pipe or a segment that failed to parse is skipped, but ind still
                    ' advances so later slots stay aligned with their pipes.
                    If Trubs(i) IsNot Nothing Then

                        With Trubs(i)
                            ' Which fields are copied depends on the route type: exact TypeComm
                            ' matches and isBlockKabKanaliz pick the relevant sets, and the fields
                            ' after the LV/RV block are copied in every case.
                            If TypeComm = "Теплосеть" Then
                                .prSecSt = c11.prSecSt
                                .prSecEn = c11.prSecEn
                            End If
                            If Me.isBlockKabKanaliz() Then

                                .Tel_Exist_HCount = c11.Tel_Exist_HCount
                                .Tel_Proj_HCount = c11.Tel_Proj_HCount

                                .TEL_H_BLOCK = c11.TEL_H_BLOCK
                                .TEL_H_BLOCK_ZAZOR = c11.TEL_H_BLOCK_ZAZOR

                                .tel_Count_trub_gorizontal = c11.tel_Count_trub_gorizontal
                                .tel_Count_trub_ALL = c11.tel_Count_trub_ALL

                                .pos_Ugol_otkosa = c11.pos_Ugol_otkosa
                                .pos_width_trashei = c11.pos_width_trashei

                            Else
                                .Dia_project = c11.Dia_project
                                .prFut = c11.prFut
                            End If

                            If TypeComm = "Сеть электроснабжения от 110 кВ" Then
                                .Plita = c11.Plita
                                .TpIzo = c11.TpIzo
                            End If
                            ' On delete, one pipe takes both end values and Kran. Otherwise the
                            ' pipe at Buf_Communic1_Index takes the left end and Kran, and the
                            ' other pipes in the range take only the right end, so the shared join
                            ' keeps one value per side.
                            If psm_Vars.Buf_Communic_AsDelete Then
                                .LV_Trb = c11.LV_Trb
                                .RV_Trb = c11.RV_Trb
                                .Kran = c11.Kran
                            Else
                                If i = psm_Vars.Buf_Communic1_Index Then
                                    .LV_Trb = c11.LV_Trb
                                    .Kran = c11.Kran
                                Else
                                    .RV_Trb = c11.RV_Trb
                                End If
                            End If
                            .Podsypka = c11.Podsypka
                            .Mater = c11.Mater
                            .wSDR = c11.wSDR
                            ' SelectSWmetrs is scaled by 1000 before being stored, so 0.5 becomes
                            ' 500.
                            .sw = c11.SelectSWmetrs * 1000
                            .LColVis = c11.LColVis
                            .FDia = c11.FDia

                        End With


                    Else

                    End If

                End If
                ind = ind + 1

            Next
            ' x1 carries the height just computed on one pipe into the next pipe so the profile
            ' stays continuous across the join.
            Dim x1 As Double = 0


            ' Moving left walks backward from ind2 with slot 1 first. The later pipe's start
            ' height is derived from its end height and the master slope, and that start becomes
            ' the end height of the earlier pipe.
            If psm_Vars.Buf_Communic_As_moveLeft Then
                ind = 1
                For i = ind2 To ind1 Step -1
                    Dim c11 = c1(ind)
                    If c11 IsNot Nothing Then
                        With Trubs(i)
                            If ind = 1 Then

                                ' k is the profile run of the pipe: with base.x 20 and x 0, k is
                                ' 20. With an end height of 100 and a slope of 0.01, the start
                                ' height becomes 100 - 20*0.01 = 99.8.
                                Dim k = .AXE.base.x - .AXE.x
                                .AXE.H1.H = .AXE.base.H1.H - k * psm_Vars.Buf_Communic_old_Uklon_master
                                x1 = .AXE.H1.H
                            Else
                                ' The earlier pipe now ends at x1 and its start is re-derived with
                                ' the left slope. With x1 99.8, k 10 and slope 0.02, the start
                                ' becomes 99.6.
                                .AXE.base.H1.H = x1
                                Dim k = .AXE.base.x - .AXE.x
                                .AXE.H1.H = x1 - k * psm_Vars.Buf_Communic_old_Uklon_LF

                                ' The pipe before this one is given the new start height as its
                                ' end height, so no step appears at that join.
                                If .GetPrevTrb(1) IsNot Nothing Then .GetPrevTrb(1).AXE.base.H1.H = .AXE.H1.H
                            End If
                        End With
                    Else

                    End If
                    ind = ind - 1

                Next

            ElseIf psm_Vars.Buf_Communic_As_moveRight Then
                ' Moving right mirrors the left case forward: the first pipe's end height comes
                ' from its start plus k times the master slope, and that end becomes the start of
                ' the next pipe.
                ind = 0
                For i = ind1 To ind2
                    Dim c11 = c1(ind)
                    If c11 IsNot Nothing Then
                        With Trubs(i)
                            If ind = 0 Then
                                Dim k = .AXE.base.x - .AXE.x
                                .AXE.base.H1.H = .AXE.H1.H + k * psm_Vars.Buf_Communic_old_Uklon_master
                                x1 = .AXE.base.H1.H
                            Else
                                .AXE.H1.H = x1
                                Dim k = .AXE.base.x - .AXE.x
                                .AXE.base.H1.H = x1 + k * psm_Vars.Buf_Communic_old_Uklon_RT


                                ' The following pipe's start height is updated to the new end
                                ' height, keeping the join continuous.
                                If .GetNextTrb(1) IsNot Nothing Then .GetNextTrb(1).AXE.H1.H = .AXE.base.H1.H
                            End If
                        End With
                    End If
                    ind = ind + 1
                Next

            ElseIf (psm_Vars.Buf_Communic_As_move_LR) Then
                ind = 0
                ' Both heights start as HErrVAl(), so a side whose index is -1 leaves that value
                ' on the middle pipe.
                Dim xH1 As Double = HErrVAl()
                Dim xH2 As Double = HErrVAl()
                For i = ind1 To ind2
                    Dim c11 = Trubs(i)

                    ' The left neighbour keeps its start height and gets a new end height from the
                    ' left slope; that end is kept for the middle pipe's start.
                    If ind = 0 And psm_Vars.Buf_Communic1_Index <> -1 Then
                        With c11

                            Dim k = .AXE.base.x - .AXE.x
                            .AXE.base.H1.H = .AXE.H1.H + k * psm_Vars.Buf_Communic_old_Uklon_LF

                            xH1 = .AXE.base.H1.H

                        End With
                    End If
                    ' The right neighbour keeps its end height and gets a new start height from
                    ' the right slope; that start is kept for the middle pipe's end.
                    If ind = 2 And psm_Vars.Buf_Communic3_Index <> -1 Then

                        With c11
                            Dim k = .AXE.base.x - .AXE.x
                            .AXE.H1.H = .AXE.base.H1.H - k * psm_Vars.Buf_Communic_old_Uklon_RT

                            xH2 = .AXE.H1.H
                        End With
                    End If
                    ind = ind + 1
                Next

                ' The middle pipe, taken as the one after ind1, is stretched between the two
                ' neighbour heights, so both of its joins match.
                With Trubs(ind1 + 1)
                    .AXE.H1.H = xH1
                    .AXE.base.H1.H = xH2
                End With


            End If

            ' The delete flags and the three-slot flag are cleared, and all three buffers are
            ' emptied with their indices set to -1.
            psm_Vars.Buf_Communic_AsDelete = False
            psm_Vars.Buf_Communic_AsDeleteLeft = False
            psm_Vars.Buf_Communic_As_move_LR = False

            psm_Vars.Buf_Communic1 = ""
            psm_Vars.Buf_Communic1_Index = -1

            psm_Vars.Buf_Communic2 = ""
            psm_Vars.Buf_Communic2_Index = -1

            psm_Vars.Buf_Communic3 = ""
            psm_Vars.Buf_Communic3_Index = -1

        End Sub
        ''' <summary>
        ''' Adds val1 and, when val2 is given, a detour out to val2 and back to val1, so the outline
        ''' passes through val2 and then resumes at val1.
        ''' </summary>
        Private Sub _AddPnt(ByRef Vert As piket, val1 As piket, val2 As piket)
            Vert.Add(val1)
            If val2 Is Nothing = False Then
                Vert.Add(val2)
                Vert.Add(val1)
            End If
        End Sub
        ''' <summary>
        ''' Builds a closed plan outline of the whole route at width W. It goes along the second and
        ''' third chain points of each pipe region forward, then along the fourth and first points
        ''' backward. With no pipes both loops are empty and Nothing is returned.
        ''' </summary>
        Public Function GET_REGION_W(W As Double) As piket
            If Trubs.Count = 1 Then

                With Trubs(0)
                    ' A single pipe uses its own region with W passed through CInt, so 2.5 becomes
                    ' 2, while the multi-pipe path passes W unrounded.
                    Dim vert = .GetPlanRegion(Nothing, CInt(W), 0)
                    Return vert
                End With

            Else
                Dim Vert As piket = Nothing

                For i As Integer = 0 To Me.Trubs.Count - 2

                    Dim A1 = Trubs(i).GetPlanRegionW(W)
                    If i = 0 Then
                        ' The outline starts at the first pipe's second region point.
                        Vert = New piket(A1.base.x, A1.base.y, Nothing, Nothing, Nothing, Nothing, "", False)

                    End If
                    Dim A2 = Trubs(i + 1).GetPlanRegionW(W)

                    ' The join lines are taken from regions of width 2*W, while the corners added
                    ' as fallbacks come from width W.
                    Dim A1_1 = Trubs(i).GetPlanRegionW(2 * W)
                    Dim A2_1 = Trubs(i + 1).GetPlanRegionW(2 * W)
                    Dim AXe1 = New piket(A1_1.base.x, A1_1.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    AXe1.Add(New piket(A1_1.base.base.x, A1_1.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False))
                    Dim AXe2 = New piket(A2_1.base.x, A2_1.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    AXe2.Add(New piket(A2_1.base.base.x, A2_1.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False))

                    Dim points(1) As piket

                    Dim DirAXE = Trubs(i).AXE.PlanSegment.base.Copy(True)

                    ' CrossLine returns 0 when the two side lines meet and writes the point into
                    ' points(0); otherwise the next pipe's corner is used as the join.
                    If AXe1.CrossLine(AXe2, AXe2.base, points, 0, True) = 0 Then
                        Vert.Add(points(0))
                    Else
                        Vert.Add(A2.base)
                    End If
                    ' After the last join, the end corners of the last pipe close the forward
                    ' side.
                    If i = Trubs.Count - 2 Then
                        Vert.Add(A2.base.base)
                        Vert.Add(A2.base.base.base)
                    End If

                Next
                ' The backward pass uses the other side of each region, from the fourth point to
                ' the first, so the outline comes back along the opposite edge.
                For i As Integer = Trubs.Count - 1 To 1 Step -1

                    Dim A1 = Trubs(i).GetPlanRegionW(W)
                    Dim A2 = Trubs(i - 1).GetPlanRegionW(W)

                    Dim A1_1 = Trubs(i).GetPlanRegionW(2 * W)
                    Dim A2_1 = Trubs(i - 1).GetPlanRegionW(2 * W)
                    Dim AXe1 = New piket(A1_1.base.base.base.x, A1_1.base.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    AXe1.Add(New piket(A1_1.x, A1_1.y, Nothing, Nothing, Nothing, Nothing, "", False))
                    Dim AXe2 = New piket(A2_1.base.base.base.x, A2_1.base.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    AXe2.Add(New piket(A2_1.x, A2_1.y, Nothing, Nothing, Nothing, Nothing, "", False))


                    Dim points(1) As piket

                    Dim DirAXE = Trubs(i).AXE.PlanSegment.Copy(True)


                    If AXe1.CrossLine(AXe2, AXe2.base, points, 0, True) = 0 Then
                        Vert.Add(points(0))

                    Else
                        Vert.Add(A2.base.base.base)

                    End If

                    ' At the first pipe, its first two region points are added, returning the
                    ' outline to its starting corner.
                    If i = 1 Then
                        Vert.Add(A2)
                        Vert.Add(A2.base)

                    End If
                Next

                Return Vert
            End If


        End Function

        ''' <summary>
        ''' Always returns Nothing; the axe argument is not read.
        ''' </summary>
        Public Function GET_REGION_BY_AXE(ByRef axe As piket) As piket
            Return Nothing
        End Function
        ''' <summary>
        ''' Builds the closed plan outline from each pipe's own width, using the same forward and
        ''' backward walk as GET_REGION_W. It also handles joins where trnW changes between
        ''' neighbours.
        ''' </summary>
        Public Function GET_REGION() As piket

            If Trubs.Count = 1 Then

                With Trubs(0)
                    Dim vert = .GetPlanRegion(Nothing, 0, 0)
                    Return vert
                End With

            Else
                Dim Vert As piket = Nothing

                For i As Integer = 0 To Me.Trubs.Count - 2

                    Dim A1 = Trubs(i).GetPlanRegion(Nothing, 0, 0)
                    If i = 0 Then
                        Vert = New piket(A1.base.x, A1.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    End If
                    Dim A2 = Trubs(i + 1).GetPlanRegion(Nothing, 0, 0)

                    ' Regions of width 10 supply the side lines intersected at each join, while
                    ' the width-0 regions supply the corners.
                    Dim A1_1 = Trubs(i).GetPlanRegion(Nothing, 10, 0)
                    Dim A2_1 = Trubs(i + 1).GetPlanRegion(Nothing, 10, 0)
                    Dim w1 = Trubs(i).trnW
                    Dim w2 = Trubs(i + 1).trnW

                    Dim AXe1 = New piket(A1_1.base.x, A1_1.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    AXe1.Add(New piket(A1_1.base.base.x, A1_1.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False))
                    Dim AXe2 = New piket(A2_1.base.x, A2_1.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    AXe2.Add(New piket(A2_1.base.base.x, A2_1.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False))

                    Dim points(1) As piket

                    Dim DirAXE = Trubs(i).AXE.PlanSegment.base.Copy(True)

                    ' Equal trnW on both pipes means the sides are parallel in width, so a plain
                    ' side-line intersection, or the next corner as fallback, joins them.
                    If w1 = w2 Then
                        If AXe1.CrossLine(AXe2, AXe2.base, points, 0, True) = 0 Then
                            Vert.Add(points(0))
                        Else
                            Vert.Add(A2.base)
                        End If
                    Else
                        ' When the current pipe is wider, the narrower pipe's side is cut against
                        ' the current pipe's end edge. The outline goes to the wide corner, steps
                        ' in to the cut point, and detours to DirAXE. If that cut fails and the
                        ' side lines do not meet either, nothing is added for this join.
                        If w1 > w2 Then
                            If AXe2.CrossLine(A1.base.base, A1.base.base.base, points, 0, True) = 0 Then
                                Vert.Add(A1.base.base)
                                _AddPnt(Vert, points(0), DirAXE)

                            Else
                                If AXe1.CrossLine(AXe2, AXe2.base, points, 0, True) = 0 Then
                                    Vert.Add(points(0))
                                End If

                            End If
                        Else
                            ' When the next pipe is wider, the current side is cut against the
                            ' next pipe's start edge. The cut point with its DirAXE detour is
                            ' added, then the next pipe's corner.
                            If AXe1.CrossLine(A2, A2.base, points, 0, True) = 0 Then
                                _AddPnt(Vert, points(0), DirAXE)

                                Vert.Add(A2.base)
                            Else
                                If AXe1.CrossLine(AXe2, AXe2.base, points, 0, True) = 0 Then
                                    Vert.Add(points(0))
                                End If

                            End If
                        End If
                    End If
                    If i = Trubs.Count - 2 Then
                        Vert.Add(A2.base.base)
                        Vert.Add(A2.base.base.base)
                    End If
                Next
                ' The backward pass mirrors the width cases on the opposite side, using the start
                ' edge of the current pipe and the end edge of the previous one.
                For i As Integer = Trubs.Count - 1 To 1 Step -1

                    Dim A1 = Trubs(i).GetPlanRegion(Nothing, 0, 0)
                    Dim A2 = Trubs(i - 1).GetPlanRegion(Nothing, 0, 0)

                    Dim A1_1 = Trubs(i).GetPlanRegion(Nothing, 10, 0)
                    Dim A2_1 = Trubs(i - 1).GetPlanRegion(Nothing, 10, 0)
                    Dim w1 = Trubs(i).trnW
                    Dim w2 = Trubs(i - 1).trnW

                    Dim AXe1 = New piket(A1_1.base.base.base.x, A1_1.base.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    AXe1.Add(New piket(A1_1.x, A1_1.y, Nothing, Nothing, Nothing, Nothing, "", False))
                    Dim AXe2 = New piket(A2_1.base.base.base.x, A2_1.base.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    AXe2.Add(New piket(A2_1.x, A2_1.y, Nothing, Nothing, Nothing, Nothing, "", False))
                    Dim points(1) As piket

                    Dim DirAXE = Trubs(i).AXE.PlanSegment.Copy(True)

                    If w1 = w2 Then
                        If AXe1.CrossLine(AXe2, AXe2.base, points, 0, True) = 0 Then
                            Vert.Add(points(0))
                        Else
                            Vert.Add(A2.base.base.base)

                        End If
                    Else
                        If w2 < w1 Then
                            If AXe2.CrossLine(A1, A1.base, points, 0, True) = 0 Then
                                Vert.Add(A1)
                                _AddPnt(Vert, points(0), DirAXE)

                            Else
                                If AXe1.CrossLine(AXe2, AXe2.base, points, 0, True) = 0 Then
                                    Vert.Add(points(0))
                                End If
                            End If
                        Else
                            If AXe1.CrossLine(A2.base.base, A2.base.base.base, points, 0, True) = 0 Then
                                _AddPnt(Vert, points(0), DirAXE)
                                Vert.Add(A2.base.base.base)
                            Else
                                If AXe1.CrossLine(AXe2, AXe2.base, points, 0, True) = 0 Then
                                    Vert.Add(points(0))
                                End If
                            End If
                        End If
                    End If
                    If i = 1 Then
                        Vert.Add(A2)
                        Vert.Add(A2.base)
                    End If
                Next
                Return Vert
            End If

        End Function
        ''' <summary>
        ''' Builds two open polylines through pik_right and pik_left along the two sides of the axis
        ''' regions. It returns False when a join cannot be found.
        ''' </summary>
        Public Function GET_PARA_AXE_LINE(ByRef pik_right As piket, ByRef pik_left As piket, ByRef PrichinaErr As String) As Boolean
            Dim isLine = False

            Dim Vert As piket
            If Trubs.Count = 1 Then
                With Trubs(0)
                    ' For one pipe, the right line is its second and third region points and the
                    ' left line is its first and fifth points. A short chain throws, and the Catch
                    ' turns that into False.
                    Dim base = .GetPlanRegion_ByAXE(Nothing, 0)
                    Try
                        pik_right = New piket(base.base.x, base.base.y, Nothing, Nothing, Nothing, Nothing, "", False) : pik_right.Add(New piket(base.base.base.x, base.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False))
                        pik_left = New piket(base.x, base.y, Nothing, Nothing, Nothing, Nothing, "", False) : pik_left.Add(New piket(base.base.base.base.x, base.base.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False))

                        Return True
                    Catch ex As Exception
                        Return False
                    End Try

                End With

            Else


                Vert = Nothing
                ' With no pipes both loops are skipped, so the result depends only on whether the
                ' caller passed non-Nothing pik_right and pik_left.
                For i As Integer = 0 To Me.Trubs.Count - 2

                    Dim A1 = Trubs(i).GetPlanRegion_ByAXE(Nothing, 0)
                    If i = 0 Then
                        pik_right = New piket(A1.base.x, A1.base.y, Nothing, Nothing, Nothing, Nothing, "", False)

                    End If
                    Dim A2 = Trubs(i + 1).GetPlanRegion_ByAXE(Nothing, 0)

                    Dim A1_1 = Trubs(i).GetPlanRegion_ByAXE(Nothing, 10)
                    Dim A2_1 = Trubs(i + 1).GetPlanRegion_ByAXE(Nothing, 10)
                    ' Here the axis distances are compared as returned; the backward pass divides
                    ' them by 1000, which does not change the equality test.
                    Dim w1 = Trubs(i).Get_Dist_AXE(1)
                    Dim w2 = Trubs(i + 1).Get_Dist_AXE(1)

                    Dim AXe1 = New piket(A1_1.base.x, A1_1.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    AXe1.Add(New piket(A1_1.base.base.x, A1_1.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False))
                    Dim AXe2 = New piket(A2_1.base.x, A2_1.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    AXe2.Add(New piket(A2_1.base.base.x, A2_1.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False))

                    Dim points(1) As piket

                    Dim DirAXE = Trubs(i).AXE.PlanSegment.base.Copy(True)

                    If w1 = w2 Then
                        If AXe1.CrossLine(AXe2, AXe2.base, points, 0, True) = 0 Then
                            pik_right.Add(points(0))
                        Else
                            pik_right.Add(A2.base)

                        End If
                    Else
                        Try
                            ' With different axis distances, a missing intersection is an error
                            ' rather than a fallback. The message numbers segments from 1, so i =
                            ' 0 reports segments 1 and 2. pik_right may already hold points when
                            ' False is returned.
                            If AXe1.CrossLine(AXe2, AXe2.base, points, 0, True) = 0 Then
                                'ЕСЛИ ЕСТЬ ПЕРЕСЕЧЕНИЕ , ТО ЭТО ХОРОШО , ЗНАЧИТ РАССТОЯНИЕ ПО ОСЯМ БОЛЬШЕ ЧЕМ РАСТ.НИТЕЙ
                                pik_right.Add(points(0))

                            Else

                                Dim num1 = (i + 1).ToString
                                Dim num2 = (i + 2).ToString
                                PrichinaErr = "ПРИЧИНА:" & vbNewLine & "Не могу найти пересечение нитей номеров" & vbNewLine &
                                               "участков " & num1 & " и " & num2 & vbNewLine &
                                                "Осевые расстояния: " & vbNewLine &
                                                " - на участке №" & num1 & " : " & " " & w1.ToString & " мм." & vbNewLine &
                                                " - на участке №" & num2 & " : " & " " & w2.ToString & " мм." & vbNewLine

                                Return False

                            End If

                        Catch ex As Exception
                            Return False
                        End Try
                    End If


                    ' The last pipe's end corner closes the right line, and its fourth point is
                    ' kept in Vert as the start of the left line.
                    If i = Trubs.Count - 2 Then
                        pik_right.Add(A2.base.base)
                        Vert = A2.base.base.base
                    End If


                Next
                For i As Integer = Trubs.Count - 1 To 1 Step -1

                    Dim A1 = Trubs(i).GetPlanRegion_ByAXE(Nothing, 0)
                    ' The left line is started once, at the first step of the backward pass, from
                    ' the corner kept in Vert.
                    If i = Trubs.Count - 1 Then
                        pik_left = New piket(Vert.x, Vert.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    End If
                    Dim A2 = Trubs(i - 1).GetPlanRegion_ByAXE(Nothing, 0)

                    Dim A1_1 = Trubs(i).GetPlanRegion_ByAXE(Nothing, 10)
                    Dim A2_1 = Trubs(i - 1).GetPlanRegion_ByAXE(Nothing, 10)
                    Dim w1 = Trubs(i).Get_Dist_AXE(1) / 1000
                    Dim w2 = Trubs(i - 1).Get_Dist_AXE(1) / 1000

                    Dim AXe1 = New piket(A1_1.base.base.base.x, A1_1.base.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    AXe1.Add(New piket(A1_1.x, A1_1.y, Nothing, Nothing, Nothing, Nothing, "", False))
                    Dim AXe2 = New piket(A2_1.base.base.base.x, A2_1.base.base.base.y, Nothing, Nothing, Nothing, Nothing, "", False)
                    AXe2.Add(New piket(A2_1.x, A2_1.y, Nothing, Nothing, Nothing, Nothing, "", False))
                    Dim points(1) As piket

                    Dim DirAXE = Trubs(i).AXE.PlanSegment.Copy(True)

                    If w1 = w2 Then
                        If AXe1.CrossLine(AXe2, AXe2.base, points, 0, True) = 0 Then
                            pik_left.Add(points(0))
                        Else
                            pik_left.Add(A2.base.base.base)

                        End If
                    Else
                        Try
                            If AXe1.CrossLine(AXe2, AXe2.base, points, 0, True) = 0 Then
                                'ЕСЛИ ЕСТЬ ПЕРЕСЕЧЕНИЕ , ТО ЭТО ХОРОШО , ЗНАЧИТ РАССТОЯНИЕ ПО ОСЯМ БОЛЬШЕ ЧЕМ РАСТ.НИТЕЙ
                                pik_left.Add(points(0))
                            Else
                                ' A failed join on the left side returns False without setting
                                ' PrichinaErr.
                                Return False
                            End If

                        Catch ex As Exception
                            Return False
                        End Try
                    End If
                    ' The first pipe's first region point ends the left line.
                    If i = 1 Then
                        pik_left.Add(A2)
                    End If
                Next
                ' And evaluates both sides; the result is True only when both lines exist.
                Return pik_left IsNot Nothing And pik_right IsNot Nothing
            End If
        End Function

        ''' <summary>
        ''' Tests TypeComm with Str_FindSubStr against the 110 kV network type string.
        ''' </summary>
        Public Function IsKabel() As Boolean
            Return Str_FindSubStr(Me.TypeComm, "Сеть электроснабжения от 110 кВ", True, 0)
        End Function

        ''' <summary>
        ''' True only when peresLock is exactly "Да".
        ''' </summary>
        Public Function isLockProj() As Boolean
            Return peresLock = "Да"
        End Function

        ''' <summary>
        ''' Reports the Lock state of the work document layer named SolutionName. Any exception,
        ''' including one from the handle lookup by AXE.ID, yields False.
        ''' </summary>
        Public Function IsLock() As Boolean
            Try

                Dim ElOfPrimitiv = psm_acad_Global.ObjAcfNet.acadnet_Primitive_GetByHandle(AXE.ID)
                Dim LayerMAin = psm_Vars.__WorkDoc.Layers.Item(SolutionName)

                Return LayerMAin.Lock

            Catch ex As Exception

            End Try
            Return False

        End Function

        ''' <summary>
        ''' Collects every axis segment in enumeration order; Reset makes sure the walk starts at
        ''' the first segment even if another method left the cursor elsewhere.
        ''' </summary>
        Public Function GetSegments() As arrPikets

            Dim v = New arrPikets
            Me.AXE.Reset()
            While AXE.MoveNext
                v.Add(Me.AXE.GetCurrentSegment)

            End While
            Return v
        End Function
        ''' <summary>
        ''' Finds the first pipe whose profile span [AXE.x, AXE.base.x] contains x and returns the
        ''' axis point there, lowered by that pipe's DH2. A shared boundary belongs to the earlier
        ''' pipe. It returns Nothing when no pipe covers x.
        ''' </summary>
        Public Function get_piket_byLen_NizTrn(ByVal x As Double) As piket
            Dim Axe_pnt As piket = Nothing
            Dim curLen As Double = ms.x
            Dim Indx As Integer = 0

            For Each trb As Communic In Trubs

                Dim L1 As Double = trb.AXE.x
                Dim L2 As Double = trb.AXE.base.x
                If x >= L1 And x <= L2 Then
                    Axe_pnt = trb.AXE.pGetCurrentH(x, False)
                    If Axe_pnt IsNot Nothing Then
                        Axe_pnt.H1.H -= trb.DH2
                        Exit For
                    End If
                End If

                Indx += 1
            Next
            Return Axe_pnt
        End Function
        ''' <summary>
        ''' Returns a two-item list with the first and last axis segments. For a single segment both
        ''' items are the same, and for an empty axis both are Nothing.
        ''' </summary>
        Public Function GetFirstAndLastSigmentsFromPlan() As List(Of piket)
            Me.AXE.Reset()
            Dim FistSegment As piket = Nothing
            Dim LastSegment As piket = Nothing
            While AXE.MoveNext
                If FistSegment Is Nothing Then
                    FistSegment = Me.AXE.GetCurrentSegment
                End If
                LastSegment = Me.AXE.GetCurrentSegment


            End While
            Dim Lst = New List(Of piket)
            Lst.Add(FistSegment)
            Lst.Add(LastSegment)
            Return Lst
        End Function
        ''' <summary>
        ''' Finds the plan point at distance Len from the start of the axis. With segments of 10 and
        ''' 15 and Len 18, the second segment brings the total to 25, so dif is 7 and the point lies
        ''' 15 - 7 = 8 into that segment.
        ''' </summary>
        Public Function Get_PlanPnt_by_Len(ByVal Len As Double) As piket
            Me.AXE.Reset()
            Dim curLen As Double = 0
            While AXE.MoveNext
                curLen += Me.AXE.Current.Len(Nothing)

                If curLen >= Len Then
                    Dim dif As Double = curLen - Len
                    Dim x2 = Me.AXE.Current.Len(Nothing) - dif

                    Return Me.AXE.Current.PiketByLen(x2)
                End If
            End While

            ' A length beyond the total axis length gives Nothing.
            Return Nothing
        End Function
        ''' <summary>
        ''' Splits a length along the axis into the distance from the start of its segment and the
        ''' distance left to that segment's end. With segments of 10 and 15, 18 gives (8, 7), and 10
        ''' gives (10, 0) because the bounds are inclusive. A length outside the axis gives (0, 0).
        ''' </summary>
        Public Function Get_Len_Local(ByVal GlobaLen As Double) As psm_point2d
            Dim SegmentLen As Double = 0
            Dim BeforeLen As Double = 0
            Me.AXE.Reset()
            While AXE.MoveNext
                SegmentLen = Me.AXE.GetCurrentSegment.Len(Nothing)

                If GlobaLen >= BeforeLen And GlobaLen <= BeforeLen + SegmentLen Then
                    Return New psm_point2d(GlobaLen - BeforeLen, (BeforeLen + SegmentLen) - GlobaLen)
                End If
                BeforeLen += SegmentLen
            End While
            Return New psm_point2d(0, 0)

        End Function
        ''' <summary>
        ''' GNB routes always use the plan projection length. Other routes use the sum from the
        ''' pipes, filled through the ByRef argument, and fall back to the plan length when
        ''' LEN_PROEKTIONS_TRUBS reports failure.
        ''' </summary>
        Public Function Get_Len_Full() As Double
            If IsGNB Then
                Return LEN_PROEKTIONS_PLAN()

            Else
                Dim Lenfull As Double = 0

                If LEN_PROEKTIONS_TRUBS(Lenfull) = False Then
                    Return LEN_PROEKTIONS_PLAN()
                End If
                Return Lenfull
            End If


        End Function

    End Class

End Namespace
