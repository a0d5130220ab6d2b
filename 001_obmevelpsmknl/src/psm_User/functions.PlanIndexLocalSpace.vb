' Sorts pickets, triangles and network line segments into a grid of square cells stored in
' psm_Vars.LocalRange, with each cell psm_Vars.SizeLocal units wide and array indices counted from
' psm_Vars.indexRange. A picket goes to the single cell that contains it. A triangle or segment is
' tested against every cell in its bounding-rectangle index range and is added to each cell it
' touches. A cell is created the first time any routine touches it, and the clear routines reset
' one category's list in every existing cell. While an add routine runs, psm_Vars.CurrTypeObjLoad
' holds a load label, and it is set back to empty at the end.
Imports System.Runtime.Serialization.Formatters.Binary
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.Drawing
Imports obmevel.psm_knl.psm_Global

''' <summary>
''' Пользовательские процедуры, переменные
''' </summary>
Namespace psm_User

Partial Public Class functions

#Region "ГРАФИЧЕСКИЕ ОБЪЕКТЫ - ИНДЕКСИРОВАНИЕ ОБЪЕКТОВ В ЛОКАЛЬНОМ ПРОСТРАНСТВЕ"


    ''' <summary>
    ''' добавить пикеты в локальный массив
    ''' </summary>
    ''' <param name="pks">пикеты</param>
    ''' <param name="category">категория пикетов</param>
    ''' <param name="test">переводить пикеты в индексы</param>
    Public Shared Sub index_Add_Piket_LocalSpace(ByVal pks As psm_Kernel.arrPikets, ByVal category As Integer, ByVal test As Boolean)
        ' Size is the side of one grid cell in world units; all index and corner arithmetic below
        ' depends on it.
        Dim Size As Integer = psm_Vars.SizeLocal
        psm_Vars.CurrTypeObjLoad = "отметки"
        ' Sets the progress-report interval to 1000 items for lists over 1000 and to 100
        ' otherwise, so 5000 pickets report at 0, 1000, 2000, 3000 and 4000.
        Dim kxy As Object = IIf(pks.Count > 1000, 1000, 100)
        For i As Integer = 0 To pks.Count - 1
            'показываем записываем в лог
            If (i Mod kxy = 0) Then
                ' Errors from the progress display are swallowed so they cannot stop the indexing.
                Try
                    psm_Vars.prog_load.OutCurrent_(i, pks.Count)
                Catch ex As Exception

                End Try
            End If

            ' Floor division gives the absolute cell column and row, and negative coordinates fall
            ' to the lower cell: with Size 100, x = 250 gives 2 and x = -5 gives -1.
            Dim point As New psm_Kernel.piket(Math.Floor(pks.Item(i).x / Size), Math.Floor(pks.Item(i).y / Size))
            ' Subtracting indexRange turns absolute cell numbers into array indices, so absolute
            ' column 12 with indexRange.x 10 lands in column 2; an index outside the array raises
            ' an exception that this method does not catch.
            Dim indexPnt As New psm_Kernel.piket(point.x - psm_Vars.indexRange.x, point.y - psm_Vars.indexRange.y)

            If (psm_Vars.LocalRange(indexPnt.x, indexPnt.y) Is Nothing) Then
                ' The new cell's pos is its lower corner in world units, so cell 12 with Size 100
                ' starts at 1200.
                psm_Vars.LocalRange(indexPnt.x, indexPnt.y) = New LocalRect(New psm_Kernel.piket(point.x * Size, point.y * Size))
                With psm_Vars.LocalRange(indexPnt.x, indexPnt.y)
                    If (category = 1) Then
                        ' In a new cell, only the list for this category is cleared: 1 selects
                        ' pPks, 2 selects ePks and 3 selects pPnt.
                        .pPks.clear()
                    End If
                    If (category = 2) Then
                        .ePks.clear()
                    End If

                    If (category = 3) Then
                        .pPnt.clear()
                    End If
                End With
            End If

            With psm_Vars.LocalRange(indexPnt.x, indexPnt.y)
                If (category = 1) Then
                    ' When Add returns True, the input entry is replaced by the cell's last
                    ' element, so pks then refers to what the cell holds.
                    If (.pPks.Add(pks.Item(i))) Then
                        pks.Item(i) = .pPks(.pPks.Count - 1)
                    End If
                End If

                If (category = 2) Then
                    If (.ePks.Add(pks.Item(i))) Then
                        pks.Item(i) = .ePks(.ePks.Count - 1)
                    End If
                End If

                If (category = 3) Then
                    If (.pPnt.Add(pks.Item(i))) Then
                        pks.Item(i) = .pPnt(.pPnt.Count - 1)
                    End If
                End If

                ' With test set, the cell's square is drawn at pos with side Size once per picket,
                ' so a cell holding many pickets is drawn repeatedly.
                If test Then
                    psm_acad_Global.ObjAcfNet.acadnet_add_SQRT(.pos, 1, Size)
                End If
            End With
        Next
        psm_Vars.CurrTypeObjLoad = ""
    End Sub

    ''' <summary>
    ''' добавить треугольники в локальный массив
    ''' </summary>
    ''' <param name="trgs">треугольники</param>
    ''' <param name="typeZem">категория пикетов</param>
    Public Shared Sub index_Add_Treang_LocalSpace(ByVal trgs As psm_Kernel.arrPikets, ByVal typeZem As Integer, ByVal test As Boolean)
        Dim Size As Integer = psm_Vars.SizeLocal
        Dim err As Integer = 0
        psm_Vars.CurrTypeObjLoad = "треугольники"
        Dim kxy As Object = IIf(trgs.Count > 1000, 1000, 100)
        For matchR As Integer = 0 To trgs.Count - 1
            ' ClientRect is used as a bounding box, with x and y as the low corner and base as the
            ' high corner.
            Dim pRect As psm_Kernel.piket = trgs.Item(matchR).ClientRect
            Dim indexPnt0 As New psm_Kernel.piket(Math.Floor(pRect.x / Size), Math.Floor(pRect.y / Size))
            Dim indexPnt As New psm_Kernel.piket(Math.Floor(pRect.base.x / Size), Math.Floor(pRect.base.y / Size))
            ' rangeRect packs the start indices into x and y and the end indices into base; a box
            ' from 150 to 420 in x with Size 100 and indexRange.x 0 covers columns 1 to 4.
            Dim rangeRect As New psm_Kernel.piket(indexPnt0.x - psm_Vars.indexRange.x, indexPnt0.y - psm_Vars.indexRange.y, Nothing, Nothing, _
                New psm_Kernel.piket(indexPnt.x - psm_Vars.indexRange.x, indexPnt.y - psm_Vars.indexRange.y))

            ' Both bounds are inclusive, and an end index below the start index visits no cells.
            For i As Integer = rangeRect.x To rangeRect.base.x
                For j As Integer = rangeRect.y To rangeRect.base.y
                    If (psm_Vars.LocalRange(i, j) Is Nothing) Then
                        ' The cell position is rebuilt from indexRange plus the array index,
                        ' scaled back to world units.
                        psm_Vars.LocalRange(i, j) = New LocalRect(New psm_Kernel.piket((psm_Vars.indexRange.x + i) * Size, (psm_Vars.indexRange.y + j) * Size))
                        With psm_Vars.LocalRange(i, j)
                            ' typeZem 0 to 3 selects eTrg, pTrg, gTrg or iTrg for both clearing
                            ' and adding.
                            If (typeZem = 0) Then .eTrg.Clear()
                            If (typeZem = 1) Then .pTrg.Clear()
                            If (typeZem = 2) Then .gTrg.Clear()
                            If (typeZem = 3) Then .iTrg.Clear()
                        End With
                    End If
                    ' rect holds the cell's lower corner plus the opposite corner Size away,
                    ' forming the square used in the intersection test.
                    Dim rect As New psm_Kernel.piket(psm_Vars.LocalRange(i, j).pos.x, psm_Vars.LocalRange(i, j).pos.y)
                    rect.Add(New psm_Kernel.piket(rect.x + Size, rect.y + Size))

                    ' Only triangles that UnionRectAndTrg reports as meeting the cell are stored,
                    ' so a large triangle can appear in several cells and a thin one can skip
                    ' cells of its bounding box.
                    If trgs.Item(matchR).UnionRectAndTrg(rect, Size) Then
                        If (typeZem = 0) Then
                            psm_Vars.LocalRange(i, j).eTrg.Add(trgs.Item(matchR))
                        End If
                        If (typeZem = 1) Then
                            psm_Vars.LocalRange(i, j).pTrg.Add(trgs.Item(matchR))
                        End If
                        If (typeZem = 2) Then
                            psm_Vars.LocalRange(i, j).gTrg.Add(trgs.Item(matchR))
                        End If
                        If (typeZem = 3) Then
                            psm_Vars.LocalRange(i, j).iTrg.Add(trgs.Item(matchR))
                        End If
                    End If
                Next
            Next
        Next
        If (err > 0) Then
        End If
        psm_Vars.CurrTypeObjLoad = ""
    End Sub

    ''' <summary>
    ''' добавить АЛИ в локальный массив
    ''' </summary>
    ''' <param name="comms">коммуникации (линии сетей)</param>
    Public Shared Sub index_Add_AnyComm_LocalSpace(ByVal comms As psm_Kernel.Communics, ByVal source As Integer, ByVal clearData As Boolean, ByVal test As Boolean)
        ' Without clearing, repeated calls append the same segments to the cells again.
        If clearData Then
            index_Clear_Comms_LocalSpace(source)
        End If
        Dim Size As Integer = psm_Vars.SizeLocal
        Dim err As Integer = 0
        psm_Vars.CurrTypeObjLoad = "индексирование участков сетей"
        Dim kxy As Object = IIf(comms.Count > 1000, 1000, 100)
        For matchR As Integer = 0 To comms.Count - 1
            'показываем записываем в лог
            If (matchR Mod kxy = 0) Then
                Try
                    psm_Vars.prog_load.OutCurrent_(matchR, comms.Count)
                Catch ex As Exception

                End Try
            End If
            Dim pRect As psm_Kernel.piket
            ' Source 1 takes its bounding box from AXE itself, and every other source uses
            ' AXE.PlanSegment; the same choice is made again for the intersection test.
            If (source = 1) Then
                pRect = comms.Item(matchR).AXE.ClientRect
            Else
                pRect = comms.Item(matchR).AXE.PlanSegment.ClientRect
            End If
            Dim indexPnt0 As New psm_Kernel.piket(Math.Floor(pRect.x / Size), Math.Floor(pRect.y / Size))
            Dim indexPnt As New psm_Kernel.piket(Math.Floor(pRect.base.x / Size), Math.Floor(pRect.base.y / Size))
            ' A failure anywhere in one segment's cell range counts that segment in err and moves
            ' on, while cells already filled for it keep it.
            Try
                Dim rangeRect As New psm_Kernel.piket(indexPnt0.x - psm_Vars.indexRange.x, indexPnt0.y - psm_Vars.indexRange.y, Nothing, Nothing, _
                    New psm_Kernel.piket(indexPnt.x - psm_Vars.indexRange.x, indexPnt.y - psm_Vars.indexRange.y))

                For i As Integer = rangeRect.x To rangeRect.base.x
                    For j As Integer = rangeRect.y To rangeRect.base.y
                        If (psm_Vars.LocalRange(i, j) Is Nothing) Then
                            psm_Vars.LocalRange(i, j) = New LocalRect(New psm_Kernel.piket((psm_Vars.indexRange.x + i) * Size, (psm_Vars.indexRange.y + j) * Size))
                        End If
                        Dim rect As psm_Kernel.piket = psm_Vars.LocalRange(i, j).pos.Copy(True)
                        rect.Add(New psm_Kernel.piket(rect.x + Size, rect.y + Size))
                        Dim rre As psm_Kernel.piket

                        If (source = 1) Then
                            rre = comms.Item(matchR).AXE
                        Else
                            rre = comms.Item(matchR).AXE.PlanSegment
                        End If

                        ' Rect_UnionLine decides whether the segment crosses this cell's square.
                        If rect.Rect_UnionLine(rre) Then
                            If (source = 1) Then
                                ' Source 1 goes to eCmm, 2 to pCmm and 3 to sCmm; any other value
                                ' runs the tests but stores nothing.
                                psm_Vars.LocalRange(i, j).eCmm.Add(comms.Item(matchR))
                            End If
                            If (source = 2) Then
                                psm_Vars.LocalRange(i, j).pCmm.Add(comms.Item(matchR))
                            End If
                            If (source = 3) Then
                                psm_Vars.LocalRange(i, j).sCmm.Add(comms.Item(matchR))
                            End If
                        End If
                    Next
                Next
            Catch ex As Exception
                err = err + 1
            End Try
        Next

        If (err > 0) Then
            ' After the loop, one message reports how many segments hit an exception.
            psm_function_system.psm_Msg_Box(CStr(err) + " объектов не распределено", MsgBoxStyle.OkOnly, "ПС Профиль")
        End If

        psm_Vars.CurrTypeObjLoad = ""
    End Sub


    ''' <summary>
    ''' очистить треугольники в локальном пространстве
    ''' </summary>
    ''' <param name="typeZem">1 - поверхность
    ''' <para>2 - глубокие инженерные сети</para></param>
    Public Shared Sub index_Clear_Treangs_LocalSpace(ByVal typeZem As Integer)
        ' If LocalRange is Nothing, UBound throws and the catch makes the call do nothing.
        Try
            For i As Integer = 0 To UBound(psm_Vars.LocalRange, 1)
                For j As Integer = 0 To UBound(psm_Vars.LocalRange, 2)
                    If (psm_Vars.LocalRange(i, j) IsNot Nothing) Then
                        ' Each list is replaced with a new empty one rather than emptied in place,
                        ' and cells that were never created stay Nothing.
                        If (typeZem = 0) Then psm_Vars.LocalRange(i, j).eTrg = New psm_Kernel.arrPikets
                        If (typeZem = 1) Then psm_Vars.LocalRange(i, j).pTrg = New psm_Kernel.arrPikets
                        If (typeZem = 2) Then psm_Vars.LocalRange(i, j).gTrg = New psm_Kernel.arrPikets
                        If (typeZem = 3) Then psm_Vars.LocalRange(i, j).iTrg = New psm_Kernel.arrPikets
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' очистить комуникации в локальном пространстве
    ''' </summary>
    ''' <param name="Source">источник (1-гос; 2-пров; 3-сорм)</param>
    Public Shared Sub index_Clear_Comms_LocalSpace(ByVal Source As Integer)
        Try
            For i As Integer = 0 To UBound(psm_Vars.LocalRange, 1)
                For j As Integer = 0 To UBound(psm_Vars.LocalRange, 2)

                    If (psm_Vars.LocalRange(i, j) IsNot Nothing) Then
                        If Source = 1 Then
                            ' The Source numbers match index_Add_AnyComm_LocalSpace, so clearing
                            ' source 2 resets only pCmm and leaves eCmm and sCmm intact.
                            psm_Vars.LocalRange(i, j).eCmm = New psm_Kernel.Communics
                        End If
                        If Source = 2 Then
                            psm_Vars.LocalRange(i, j).pCmm = New psm_Kernel.Communics
                        End If
                        If Source = 3 Then
                            psm_Vars.LocalRange(i, j).sCmm = New psm_Kernel.Communics
                        End If
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub


#End Region
End Class

End Namespace
