' Keeps undo and redo histories for each route as stacks of compressed Trassa snapshots, and keeps
' the main form's Undo/Redo buttons and change counter in step with them. Add_History snapshots
' the route after an edit and clears pending redo steps. Undo_History pops the current snapshot,
' saves the live route through AddToRedolist and restores the previous snapshot. Redo_History
' moves the top redo snapshot back onto the edit history and restores it. The bottom entry of each
' stack is a baseline that the Count > 1 checks leave in place, and every form update is skipped
' when Fmain_ is Nothing.
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global
Imports System.Collections.Generic
Imports System.IO.Compression
Imports System.Windows.Forms
''' <summary>
''' История сохранения изменений в XML и список исправлений
''' 26.08.2019
''' </summary>
''' <remarks></remarks>
Public Module psm_History

    ''' ------------------------------------------------------------------------------------------
    Public Sub Add_History(ByRef trs As Trassa, init As Boolean)

        Dim s As String
        ' The snapshot is taken before the stack check, so the same string serves as both the
        ' baseline and the new entry.
        Dim MyStk As Stack = trs.GetMyEditHistory()
        s = TrsToString(trs)

        ' First call for this route: the stack is created, registered in PrEditHistoryTrubs and
        ' given the snapshot as its baseline. A baseline alone cannot be undone, so Undo is
        ' disabled.
        If MyStk Is Nothing Then
            MyStk = New Stack()
            psm_Vars.PrEditHistoryTrubs.Add(MyStk)
            MyStk.Push(s)
            If (Not Fmain_ Is Nothing) Then Fmain_.Btn_Undo.Enabled = False
        End If
        '-------------------------------
        If init = False Then
            ' For a real edit the snapshot is pushed again on top, so a brand-new stack ends with
            ' two entries (baseline and edit). A new edit also invalidates any redo steps, hence
            ' Reset_RedoList.
            MyStk.Push(s)
            If (Not Fmain_ Is Nothing) Then Fmain_.Btn_Undo.Enabled = True
            Reset_RedoList()
        End If
        Izm_Show(MyStk, False)

    End Sub

    ''' <summary>
    ''' Pops the active route's redo stack down to its bottom entry, the baseline that AddToRedolist
    ''' places there. It acts on ActiveTrassa, not on a route passed in.
    ''' </summary>
    Public Sub Reset_RedoList()
        Dim MyStk As Stack = psm_Vars.ActiveTrassa.GetMyRedoList()
        If Not MyStk Is Nothing Then
            Do While MyStk.Count > 1
                MyStk.Pop()
            Loop
            If (Not Fmain_ Is Nothing) Then Fmain_.btn_Redo.Enabled = False
        End If
    End Sub

    Public Sub Reset_History(ByVal trs As Trassa)

        '------------------------------------------
        trs.Reset_MyRedoList()
        trs.Reset_MyEditHistory()
        If (Not Fmain_ Is Nothing) Then
            Fmain_.btn_Undo.Enabled = False
            Fmain_.btn_Redo.Enabled = False
        End If

    End Sub

    ''' -------------------------------------------------------------------------

    ''' -------------------------------------------------------------------------
    Public Function Redo_History() As Boolean

        Dim s As Object
        ' Assigning Nothing to a Boolean result gives False, so the function returns False unless
        ' a redo completes.
        Redo_History = Nothing
        Dim MyStk As Stack = psm_Vars.ActiveTrassa.GetMyRedoList()

        '----------------------
        If Not MyStk Is Nothing Then
            If MyStk.Count > 1 Then
                s = MyStk.Peek()
                If Not s Is Nothing Then

                    ' The edit history is fetched before ActiveTrassa is replaced, so the restored
                    ' snapshot goes onto the stack of the route being left.
                    Dim MyEditHistory As Stack = psm_Vars.ActiveTrassa.GetMyEditHistory()
                    psm_Vars.ActiveTrassa = StringToTrs(CStr(s))
                    If Not MyEditHistory Is Nothing Then
                        MyStk.Pop()
                        MyEditHistory.Push(s)
                        'Изменить кнопки Undo-Redo
                        If (Not Fmain_ Is Nothing) Then
                            ' Example: a redo stack of 3 drops to 2 after the Pop and Redo stays
                            ' enabled; at 1 only the baseline is left and Redo is disabled.
                            Fmain_.btn_Redo.Enabled = MyStk.Count > 1
                            Fmain_.btn_Undo.Enabled = MyEditHistory.Count > 0
                        End If
                        Izm_Show(MyEditHistory, False)
                        Redo_History = True
                    End If
                    '-------
                End If
            End If
        End If
    End Function
    '-----------------------------------------------------------------------------
    Public Sub AddToRedolist()

        Dim s As String
        Dim MyStk As Stack = psm_Vars.ActiveTrassa.GetMyRedoList()
        ' On first use the stack gets a baseline copy plus the pushed copy, so Count becomes 2 and
        ' Redo_History's Count > 1 test passes.
        If MyStk Is Nothing Then
            MyStk = New Stack()
            psm_Vars.PrEditRedoHistory.Add(MyStk)
            MyStk.Push(TrsToString(psm_Vars.ActiveTrassa))
        End If
        s = TrsToString(psm_Vars.ActiveTrassa)
        MyStk.Push(s)
        If (Not Fmain_ Is Nothing) Then Fmain_.btn_Redo.Enabled = True

    End Sub
    '-------------------------------------------------------------------------
    Public Function Undo_History() As Boolean

        Dim s As Object
        Undo_History = Nothing
        '-------------------------------------------------
        Dim MyStk As Stack = psm_Vars.ActiveTrassa.GetMyEditHistory()
        If MyStk Is Nothing Then Return False
        ' Pop drops the snapshot of the current state and Peek reads the one below it, so the
        ' stack needs at least two entries here.
        MyStk.Pop()
        '--------------------------------------------------
        s = MyStk.Peek()
        If Not s Is Nothing Then
            ' AddToRedolist serialises psm_Vars.ActiveTrassa, so it must run before the assignment
            ' below replaces it.
            AddToRedolist()
            psm_Vars.ActiveTrassa = StringToTrs(CStr(s))
            If (Not Fmain_ Is Nothing) Then
                ' Example: 2 entries after the Pop allow one more undo, which pops down to the
                ' baseline and disables the button.
                Fmain_.btn_Undo.Enabled = MyStk.Count > 1
                Fmain_.btn_Redo.Enabled = True
                Izm_Show(MyStk, False)
            End If
            Undo_History = True
            '-------
        Else
        End If
    End Function
    ''' ----------------------------------------------------------------------------
    Public Sub Izm_Show(ByVal MyStk As Stack, ByVal init As Boolean)
        ' With init the full Count is shown; otherwise the baseline is excluded, e.g. 4 snapshots
        ' give "3 изм.".
        Dim ispr As Integer = IIf(init, 0, 1)
        If (Not Fmain_ Is Nothing) Then Fmain_.IzmCount.Text = (MyStk.Count - ispr).ToString() & " изм."
    End Sub

    ''' <summary>
    ''' Reads the history of PrTrasses(ActiveTrassaIndex) and blanks the label when the index is -1.
    ''' Any exception is swallowed, which leaves the label unchanged.
    ''' </summary>
    Public Sub Izm_Show()
        Try
            If psm_Vars.ActiveTrassaIndex = -1 Then
                If (Not Fmain_ Is Nothing) Then Fmain_.IzmCount.Text = ""
            Else
                Dim MyStk As Object = psm_Vars.PrTrasses(psm_Vars.ActiveTrassaIndex).GetMyEditHistory()
                If Not MyStk Is Nothing Then
                    If (Not Fmain_ Is Nothing) Then Fmain_.IzmCount.Text = (MyStk.Count - 1).ToString() & " изм."
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' ----------------------------------------------------------------------------
    Public Function TrsToString(trs As Trassa) As String
        ' Returns the route's To_ZIP text, or Nothing if serialisation throws.
        TrsToString = Nothing
        Try
            TrsToString = trs.To_ZIP
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function StringToTrs(s As String) As Trassa
        StringToTrs = Nothing
        Dim t As New Trassa()
        Dim sF As String
        Try
            ' Reverses TrsToString: from_ZIP restores the XML text and FromXmlString builds a
            ' route from it. Any failure yields Nothing.
            sF = TRS_FUNC.from_ZIP(s)
            StringToTrs = t.FromXmlString(sF)
        Catch ex As Exception
            t = Nothing
            StringToTrs = Nothing
        End Try
        Return StringToTrs

    End Function
End Module
