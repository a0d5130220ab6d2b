' Answers spatial queries against the grid of square cells held in psm_Vars.LocalRange, where each
' cell keeps its corner pos and its own lists of points, triangles and communications. A world
' coordinate maps to a cell index as Math.Floor(coord / psm_Vars.SizeLocal) minus
' psm_Vars.indexRange, so every query relies on LocalRange, SizeLocal and indexRange describing
' the same grid. The line and triangle queries turn an object's ClientRect into a span of cell
' indices and clamp it to the array bounds. They then visit each filled cell and gather items of
' the requested kind, filtering or de-duplicating as they go. Select_Comms_For_PrLine instead
' scans a whole communication collection, and ResetFlRemovePointsLocaSpace resets the FlRemove
' flag on every indexed point.
Option Strict Off
Option Explicit On

Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global

Namespace psm_User


#Region "Типовые процедуры"

Partial Public Class functions

#Region "Очистка временных массивов точек"
''' <summary>
''' Clears FlRemove on every point of every filled cell. A Nothing grid is a no-op and a Nothing
''' cell is skipped, but a filled cell is expected to have a non-Nothing ePks.
''' </summary>
Public Shared Sub ResetFlRemovePointsLocaSpace()

    If psm_Vars.LocalRange Is Nothing Then Exit Sub
    For i As Integer = 0 To UBound(psm_Vars.LocalRange, 1)
        For j As Integer = 0 To UBound(psm_Vars.LocalRange, 2)
            If psm_Vars.LocalRange(i, j) IsNot Nothing Then
                For r As Integer = 0 To psm_Vars.LocalRange(i, j).ePks.Count - 1
                    psm_Vars.LocalRange(i, j).ePks.Item(r).FlRemove = False
                Next
            End If
        Next
    Next
End Sub

''' <summary>
''' Scans a whole collection rather than the grid: SvComms when source is 3, PrComms for any other
''' value. Communications whose trassa axis ID equals ActiveIDTrs, or whose autoFutlar is set, are
''' skipped. A remaining one is kept only when CrossLine of ProjLine against its plan segment
''' returns 0.
''' </summary>
Public Shared Function Select_Comms_For_PrLine(ByVal ProjLine As piket,
                                               ByVal source As Integer,
                                               ByVal ActiveIDTrs As String) As Communics


    ' IIf evaluates both collections and returns Object, which Option Strict Off lets convert to
    ' Communics.
    Dim CommsSource As Communics = IIf(source = 3, psm_Vars.SvComms, psm_Vars.PrComms)
    Dim ResComm As New Communics

    Dim cnt As Integer = 0

    For Each cmm As Communic In CommsSource

        If cmm.MyTrassa.AXE.ID = ActiveIDTrs Then Continue For
        If CBool(Not cmm.autoFutlar) Then

            cnt += 1
            Dim LstPnt(1) As piket
            ' LstPnt gives CrossLine a two-slot array for points; only the returned integer is
            ' used here.
            Dim intr As Integer = ProjLine.CrossLine(cmm.AXE.PlanSegment, cmm.AXE.PlanSegment.base, LstPnt, 0.0, True)
            If intr = 0 Then

                ResComm.Add(cmm)

            End If

        End If

    Next

    Return ResComm

End Function

''' <summary>
''' Gathers communications from the grid cells that Line crosses. source picks each cell's list: 1
''' is eCmm, 2 is pCmm, 3 is sCmm, and any other value gives an empty result.
''' </summary>
Public Shared Function SelectAnyCommForLine(ByVal Line As piket,
                                            ByVal source As Integer,
                                            ByVal ActID As String) As Communics

    Dim ResComm = New Communics()
    Dim LinePosition As piket = Line.ClientRect(1.0)

    Dim Size As Integer = psm_Vars.SizeLocal
    ' Example: with SizeLocal 100 and a box from (250, -30) to (420, 80), iStart is (2, -1) and
    ' iEnd is (4, 0). Subtracting an indexRange of (1, -3) below gives cells (1, 2) through (3,
    ' 3).
    Dim iStart As New piket(Math.Floor(LinePosition.x / Size), Math.Floor(LinePosition.y / Size), Nothing, Nothing, Nothing, Nothing, "", False)
    Dim iEnd As New piket(Math.Floor(LinePosition.base.x / Size), Math.Floor(LinePosition.base.y / Size), Nothing, Nothing, Nothing, Nothing, "", False)

    Dim LineStartRect = New piket(iStart.x - psm_Vars.indexRange.x,
                                 iStart.y - psm_Vars.indexRange.y,
                                 Nothing, Nothing,
                                 New piket(iEnd.x - psm_Vars.indexRange.x,
                                           iEnd.y - psm_Vars.indexRange.y,
                                           Nothing, Nothing, Nothing, Nothing, "", False),
                                 Nothing, "", False)

    ' Clamping keeps the loops inside the array. If the box lies wholly off the grid, the start
    ' ends up past the end and the loops below do not run.
    LineStartRect.x = Math.Max(LineStartRect.x, 0)
    LineStartRect.y = Math.Max(LineStartRect.y, 0)

    LineStartRect.base.x = Math.Min(LineStartRect.base.x, UBound(psm_Vars.LocalRange, 1))
    LineStartRect.base.y = Math.Min(LineStartRect.base.y, UBound(psm_Vars.LocalRange, 2))

    Dim cs As piket
    Dim tmppnt As piket

    For i As Integer = LineStartRect.x To LineStartRect.base.x
        For j As Integer = LineStartRect.y To LineStartRect.base.y

            If psm_Vars.LocalRange(i, j) Is Nothing Then Continue For

            cs = psm_Vars.LocalRange(i, j).pos

            ' tmppnt is the cell's far corner, SizeLocal away from pos on both axes. After cs.Add,
            ' Rect_UnionLine tests the cell against Line, so cells inside the bounding box are
            ' filtered again.
            tmppnt = New piket(cs.x + Size, cs.y + Size, Nothing, Nothing, Nothing, Nothing, "", False)

            cs.Add(tmppnt)

            If cs.Rect_UnionLine(Line) Then

                Dim targcmm As Communics = Nothing

                If source = 1 Then targcmm = psm_Vars.LocalRange(i, j).eCmm
                If source = 2 Then targcmm = psm_Vars.LocalRange(i, j).pCmm
                If source = 3 Then targcmm = psm_Vars.LocalRange(i, j).sCmm

                If targcmm Is Nothing Then Continue For

                For k As Integer = 0 To targcmm.Count - 1

                    Dim flAddCmm As Boolean = True
                    Dim CommId As String

                    ' Source 1 items are identified by their own axis ID, the others by the axis
                    ' ID of their trassa.
                    If source = 1 Then
                        CommId = targcmm.Item(k).AXE.ID
                    Else
                        CommId = targcmm.Item(k).MyTrassa.AXE.ID
                    End If

                    If source = 1 Then
                        ' Duplicate check for source 1: a candidate is rejected only when an
                        ' earlier result has the same axis ID and COMM_ACAD_PRIMITIVE_ISEXIST
                        ' reports that ID's primitive. A remote candidate, or reaching a remote
                        ' earlier result, ends the scan with flAddCmm still True, so the candidate
                        ' is added.
                        For l As Integer = 0 To ResComm.Count - 1
                            If (targcmm.Item(k).FL_IS_REMOTE Or ResComm(l).FL_IS_REMOTE) Then Exit For

                            Dim cmmID As String = ResComm(l).AXE.ID
                            flAddCmm = (CommId <> cmmID Or Not psm_acad_Global.ObjAcCmd.COMM_ACAD_PRIMITIVE_ISEXIST(cmmID))
                            If Not flAddCmm Then Exit For
                        Next
                    Else
                        ' Sources 2 and 3 are not compared with earlier results, so an item stored
                        ' in several crossed cells is added once per cell. Only the active trassa
                        ' is excluded: with source 2 whenever its ID equals ActID, and with source
                        ' 3 only when psm_isRemote reports the active trassa remote.
                        Dim isRemote As Boolean = psm_acad_Global.ObjAcCmd.psm_isRemote(psm_Vars.ActiveTrassa, True)

                        If isRemote And source = 3 Then
                            If ActID = CommId Then flAddCmm = False
                        Else
                            If (ActID = CommId) And source <> 3 Then flAddCmm = False
                        End If

                    End If

                    If flAddCmm Then ResComm.Add(targcmm.Item(k))

                Next

            End If
        Next
    Next

    Return ResComm

End Function

''' <summary>
''' Same cell walk as SelectAnyCommForLine, but for triangles. TypeZem 0 to 3 selects eTrg, pTrg,
''' gTrg or iTrg, and any other value gives an empty result.
''' </summary>
Public Shared Function SelectTrgsForLine(ByVal Line As piket,
                                         ByVal TypeZem As Integer) As arrPikets

    Dim ResTrgs = New arrPikets()
    Dim LinePosition As piket = Line.ClientRect(1.0)
    Dim flAcad As Boolean
    Dim Size As Integer = psm_Vars.SizeLocal
    Dim iStart As New piket(Math.Floor(LinePosition.x / Size), Math.Floor(LinePosition.y / Size), Nothing, Nothing, Nothing, Nothing, "", False)
    Dim iEnd As New piket(Math.Floor(LinePosition.base.x / Size), Math.Floor(LinePosition.base.y / Size), Nothing, Nothing, Nothing, Nothing, "", False)

    Dim LineStartRect = New piket(iStart.x - psm_Vars.indexRange.x,
                                         iStart.y - psm_Vars.indexRange.y,
                                         Nothing, Nothing,
                                         New piket(iEnd.x - psm_Vars.indexRange.x,
                                                   iEnd.y - psm_Vars.indexRange.y,
                                                   Nothing, Nothing, Nothing, Nothing, "", False),
                                         Nothing, "", False)

    LineStartRect.x = Math.Max(LineStartRect.x, 0)
    LineStartRect.y = Math.Max(LineStartRect.y, 0)
    LineStartRect.base.x = Math.Min(LineStartRect.base.x, UBound(psm_Vars.LocalRange, 1))
    LineStartRect.base.y = Math.Min(LineStartRect.base.y, UBound(psm_Vars.LocalRange, 2))

    ' определение способа проверки подстановки идентификаторов
    flAcad = (Not psm_function_system.Str_FindSubStr(psm_Vars.psmSettings.ModeLoadTrg, "autocad", True, 0))
    ' flAcad is True when the load-mode setting does not contain "autocad". TypeZem 1 reads
    ' ModeLoadTrg_red instead of ModeLoadTrg, and types 2 and 3 always use the ID-only comparison.
    If TypeZem = 1 Then
        flAcad = (Not psm_function_system.Str_FindSubStr(psm_Vars.psmSettings.ModeLoadTrg_red, "autocad", True, 0))
    End If

    If TypeZem = 2 Or TypeZem = 3 Then
        flAcad = True
    End If

    Dim cs As piket
    Dim tmppnt As piket


    For i As Integer = LineStartRect.x To LineStartRect.base.x
        For j As Integer = LineStartRect.y To LineStartRect.base.y

            If psm_Vars.LocalRange(i, j) Is Nothing Then Continue For

            cs = psm_Vars.LocalRange(i, j).pos

            tmppnt = New piket(cs.x + Size, cs.y + Size, Nothing, Nothing, Nothing, Nothing, "", False)

            cs.Add(tmppnt)

            If cs.Rect_UnionLine(Line) Then

                Dim targTrg As arrPikets = Nothing

                If TypeZem = 0 Then targTrg = psm_Vars.LocalRange(i, j).eTrg
                If TypeZem = 1 Then targTrg = psm_Vars.LocalRange(i, j).pTrg
                If TypeZem = 2 Then targTrg = psm_Vars.LocalRange(i, j).gTrg
                If TypeZem = 3 Then targTrg = psm_Vars.LocalRange(i, j).iTrg

                If targTrg Is Nothing Then Continue For

                For k As Integer = 0 To targTrg.Count - 1

                    ' Any exception while checking one triangle, such as from a Nothing base,
                    ' drops that triangle, and the loop goes on with the next.
                    Try
                        Dim flAddTrg As Boolean = True

                        Dim trgID As String = targTrg(k).ID_trg

                        ' With flAcad True, a repeated ID_trg is rejected outright. Otherwise it
                        ' is rejected only while COMM_ACAD_PRIMITIVE_ISEXIST reports that ID's
                        ' primitive. This stops a triangle stored in several cells from being
                        ' added twice.
                        For l As Integer = 0 To ResTrgs.Count - 1

                            If flAcad Then
                                flAddTrg = (trgID <> ResTrgs(l).ID_trg)

                            Else
                                flAddTrg = (trgID <> ResTrgs(l).ID_trg) Or Not psm_acad_Global.ObjAcCmd.COMM_ACAD_PRIMITIVE_ISEXIST(ResTrgs(l).ID_trg)

                            End If
                            If Not flAddTrg Then Exit For
                        Next

                        If flAddTrg Then

                            ' The three vertices are the triangle piket, its base and its base's
                            ' base. If any vertex height H1.H equals Double.MaxValue or
                            ' Double.MinValue, the triangle is left out.
                            Dim L1 As Double = targTrg(k).H1.H
                            Dim L2 As Double = targTrg(k).base.H1.H
                            Dim L3 As Double = targTrg(k).base.base.H1.H

                            Dim fl As Boolean = (L1 = Double.MaxValue) Or (L1 = Double.MinValue) Or
                                                (L2 = Double.MaxValue) Or (L2 = Double.MinValue) Or
                                                (L3 = Double.MaxValue) Or (L3 = Double.MinValue)

                            If Not fl Then
                                ResTrgs.Add(targTrg(k))
                            End If

                        End If
                    Catch
                    End Try
                Next

            End If
        Next
    Next

    Return ResTrgs
End Function

' определение индекса локального окружения для точки
Public Shared Function index_getLocalRect_ForPiket(ByVal pnt As piket) As piket
    ' Example: with SizeLocal 50, indexRange (2, -1) and a point at (120, -10), Floor(2.4) - 2 = 0
    ' and Floor(-0.2) + 1 = 0, giving cell (0, 0). The result is not clamped and can fall outside
    ' LocalRange.
    Return New piket(Math.Floor(pnt.x / psm_Vars.SizeLocal) - psm_Vars.indexRange.x,
                     Math.Floor(pnt.y / psm_Vars.SizeLocal) - psm_Vars.indexRange.y,
                     Nothing, Nothing, Nothing, Nothing, "", False)
End Function

' выборка пикетов из локального окружения
Public Shared Function index_get_Local_Pikets(ByVal pk As piket,
                                              ByVal r As Integer) As arrPikets

    Dim iRng = psm_Vars.indexRange.Copy(True)
    Dim ploc = index_getLocalRect_ForPiket(pk)
    ' The window is the point's cell plus r cells on every side, (2r+1) by (2r+1) before clamping.
    ' For r = 1 around cell (0, 5), the loops cover i from 0 to 1 and j from 4 to 6.
    Dim ilocstart = New piket(ploc.x - r, ploc.y - r, Nothing, Nothing, Nothing, Nothing, "", False)
    Dim ilocEnd = New piket(ploc.x + r, ploc.y + r, Nothing, Nothing, Nothing, Nothing, "", False)

    If ilocstart.x < 0 Then ilocstart.x = 0
    If ilocstart.y < 0 Then ilocstart.y = 0
    If ilocEnd.x > UBound(psm_Vars.LocalRange, 1) Then ilocEnd.x = UBound(psm_Vars.LocalRange, 1)
    If ilocEnd.y > UBound(psm_Vars.LocalRange, 2) Then ilocEnd.y = UBound(psm_Vars.LocalRange, 2)

    Dim res As New arrPikets

    res.Clear()

    ' Every ePks point of each filled cell in the window is appended, with no distance test or
    ' duplicate check.
    For i As Integer = ilocstart.x To ilocEnd.x
        For j As Integer = ilocstart.y To ilocEnd.y
            If psm_Vars.LocalRange(i, j) Is Nothing Then Continue For
            For k As Integer = 0 To psm_Vars.LocalRange(i, j).ePks.Count - 1
                res.Add(psm_Vars.LocalRange(i, j).ePks.Item(k))
            Next
        Next
    Next

    Return res

End Function

''' <summary>
''' Returns False when LastTrg is Nothing; otherwise InTreang decides whether pnt lies in it.
''' </summary>
Private Shared Function PntInLastTrg(ByVal pnt As piket, ByVal LastTrg As piket) As Boolean

    If Not LastTrg Is Nothing Then

        Return LastTrg.InTreang(pnt)
    End If

    Return False
End Function

''' <summary>
''' Collects the eTrg lists of every filled cell under Trg's bounding box, using the same index
''' mapping and clamping as the line queries. There is no per-cell intersection test or duplicate
''' check, and nothing excludes Trg itself. A triangle spanning several cells can therefore appear
''' more than once.
''' </summary>
Public Shared Function GetTrgsSosedTrg(ByVal Trg As piket) As arrPikets

    Dim Size As Integer = psm_Vars.SizeLocal
    Dim ResTrgs = New arrPikets()
    Dim TrgPosition As piket = Trg.ClientRect(1.0)
    Dim iStart As New piket(Math.Floor(TrgPosition.x / Size), Math.Floor(TrgPosition.y / Size), Nothing, Nothing, Nothing, Nothing, "", False)
    Dim iEnd As New piket(Math.Floor(TrgPosition.base.x / Size), Math.Floor(TrgPosition.base.y / Size), Nothing, Nothing, Nothing, Nothing, "", False)

    Dim TrgStartRect = New piket(iStart.x - psm_Vars.indexRange.x,
                                 iStart.y - psm_Vars.indexRange.y,
                                 Nothing, Nothing,
                                 New piket(iEnd.x - psm_Vars.indexRange.x,
                                           iEnd.y - psm_Vars.indexRange.y,
                                           Nothing, Nothing, Nothing, Nothing, "", False),
                                 Nothing, "", False)

    TrgStartRect.x = Math.Max(TrgStartRect.x, 0)
    TrgStartRect.y = Math.Max(TrgStartRect.y, 0)
    TrgStartRect.base.x = Math.Min(TrgStartRect.base.x, UBound(psm_Vars.LocalRange, 1))
    TrgStartRect.base.y = Math.Min(TrgStartRect.base.y, UBound(psm_Vars.LocalRange, 2))

    For i As Integer = TrgStartRect.x To TrgStartRect.base.x
        For j As Integer = TrgStartRect.y To TrgStartRect.base.y

            If psm_Vars.LocalRange(i, j) Is Nothing Then Continue For

            For k As Integer = 0 To psm_Vars.LocalRange(i, j).eTrg.Count - 1
                ResTrgs.Add(psm_Vars.LocalRange(i, j).eTrg.Item(k))
            Next

        Next
    Next

    Return ResTrgs
End Function

#End Region


End Class

#End Region
End Namespace
