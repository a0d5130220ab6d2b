' Holds mark constants for construction parts and the routines that work out levels at a pipe's
' ends and choose neck rings automatically. GET_VALLEVO_ZEM and VALLEVO_GORLOVINA_AUTO_PODBORKA
' resolve end data (DataColdec) the same way: the right end of a pipe that has a next pipe uses
' that pipe's left-side data, and a selected value above HErrVAl() replaces the computed level.
' The ring selection measures the height left above the existing parts and splits it into ring
' heights through G_podborka, AuotoComplectData and clac_kol. It then replaces the category 9
' items with new rings and re-sorts the materials with SortOrderDraw.
Imports obmevel.psm_knl.psm_Global.psm_Vars
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.Sec_Clsses
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Imports System.Reflection
Imports System.Xml.Serialization
Public Module psm_vallevo_konstructor
    Public Const RESH_DU2_400 As String = "ДУ2-400"
    Public Const LCH_SR_125 As String = "ЛЧ С (В125)"
    Public Const LCH_TJ_250 As String = "ЛЧ Т (C250)"
    Public Const LESTN_KL_1 As String = "КЛ-1"
    Public Const LESTN_KL_2 As String = "КЛ-2"
    Public Const LESTN_VL_2 As String = "ВЛ-2"

    Public Const UOP_6 As String = "УОП-6"

    Public Const OP_1D As String = "ОП-1д"
    Public Const OP_1K As String = "ОП-1k"
    Public Const K_1A As String = "К-1А"
    Public Const KO_6 As String = "KO-6"
    Public Const PP10_2 As String = "1ПП10-2"
    Public Const PP15_2 As String = "1ПП15-2"
    Public Const PP20_2 As String = "1ПП20-2"

    Public Const DNO_10 As String = "ПН-10"
    Public Const DNO_12 As String = "ПН-12"
    Public Const DNO_15 As String = "ПН-15"
    Public Const DNO_20 As String = "ПН-20"
    Public Const K10 As String = "КC-10"
    Public Const K12 As String = "КC-12"
    Public Const K15 As String = "КC-15"
    Public Const K20 As String = "КC-20"
    Public K7_5 As String = "К-7-5"

    Public Function GET_VALLEVO_ZEM(ByVal trb As Communic, ByVal asRight As Boolean) As Double
        ' IIf evaluates both arms, so dtColRight and dtColLeft are both read whichever side is
        ' asked for.
        Dim C As DataColdec = IIf(asRight, trb.dtColRight, trb.dtColLeft)
        Dim trbR As Object = Nothing
        Dim R As Double

        ' At the right end a following pipe's left-side data is used instead, so two consecutive
        ' pipes meeting at one point resolve to the same DataColdec.
        If asRight = True Then
            Dim nTrb2 As Communic = trb.GetNextTrb(1)
            If nTrb2 IsNot Nothing Then
                C = nTrb2.dtColLeft
                trbR = nTrb2
            End If
        End If

        C.CalcZem()
        R = C.Hzem0.H1.H

        ' A selected value greater than HErrVAl() overrides the computed one; at the right end
        ' with a next pipe that pipe's left selection is used, otherwise this pipe's right
        ' selection. trbR is Object, so these reads are late-bound.
        If asRight = True Then
            If trbR IsNot Nothing Then
                If trbR.L_SelectZemValForVallevo > HErrVAl() Then R = trbR.L_SelectZemValForVallevo
            Else
                If trb.R_SelectZemValForVallevo > HErrVAl() Then R = trb.R_SelectZemValForVallevo
            End If
        Else
            If trb.L_SelectZemValForVallevo > HErrVAl() Then R = trb.L_SelectZemValForVallevo
        End If


        Return R
    End Function

    ''' <summary>
    ''' Compares the level at the chosen end of active_Truba with the facing end of its neighbour:
    ''' at the right end this pipe's AXE.base against the next pipe's AXE, at the left end this
    ''' pipe's AXE against the previous pipe's AXE.base. With no neighbour it returns and leaves
    ''' every ByRef output as passed in.
    ''' </summary>
    Public Sub Get_Perepad_Data(ByVal active_Truba As Communic, ByVal AsRight As Boolean, ByRef dh As Double, ByRef diaNizTrb As Integer, ByRef otmVerHtrb As Double)
        Dim cld As DataColdec = IIf(AsRight = True, active_Truba.dtColRight, active_Truba.dtColLeft)
        Dim colD_tH As Double = IIf(AsRight, active_Truba.AXE.base.H1.H, active_Truba.AXE.H1.H)
        ' IIf calls both GetNextTrb and GetPrevTrb before choosing one.
        Dim nextTrbObj As Communic = IIf(AsRight = True, active_Truba.GetNextTrb(1), active_Truba.GetPrevTrb(1))
        If nextTrbObj Is Nothing Then Exit Sub
        Dim colD_Nnext As Double = IIf(AsRight, nextTrbObj.AXE.H1.H, nextTrbObj.AXE.base.H1.H)
        Dim trdP As Double = Math.Min(colD_tH, colD_Nnext)
        dh = Math.Abs(colD_tH - colD_Nnext)
        ' my_dia ends up as the lower pipe's diameter (the neighbour's on a tie), and diaNizTrb
        ' likewise the lower pipe's (the active pipe's on a tie).
        Dim my_dia As Integer = nextTrbObj.GetProjectDia(False)
        If colD_tH < colD_Nnext Then my_dia = active_Truba.GetProjectDia(False)

        If colD_tH > colD_Nnext Then
            diaNizTrb = nextTrbObj.GetProjectDia(False)
        Else
            diaNizTrb = active_Truba.GetProjectDia(False)
        End If

        ' Example: active end 100.5, neighbour 101.2, active diameter 500 give dh 0.7, diaNizTrb
        ' 500 and otmVerHtrb 101.2 + 0.5 = 101.7.
        otmVerHtrb = Math.Max(colD_tH, colD_Nnext) + my_dia / 1000
    End Sub

    Public Sub VALLEVO_GORLOVINA_AUTO_PODBORKA(ByVal trs As Trassa, ByVal active_Truba As Communic, ByVal AsRight As Boolean, ByVal NewDno As Double, ByVal baseName As String)

        ' The argument is overwritten, so the prefix is always К-7 from here on, diaP stays 700
        ' and G_podborka receives False.
        baseName = "К-7"
        ' Runs only when the setting equals "Да" exactly.
        If psmSettings.Auto_podborka_golrovina <> "Да" Then Exit Sub

        Dim dc As DataColdec = IIf(AsRight, active_Truba.dtColRight, active_Truba.dtColLeft)
        If dc Is Nothing Then Exit Sub

        Dim trbR As Object = Nothing
        Dim R As Double
        ' As in GET_VALLEVO_ZEM, the right end with a following pipe works on that pipe's
        ' left-side manhole data.
        If AsRight = True Then
            Dim nTrb2 As Communic = active_Truba.GetNextTrb(1)
            If nTrb2 IsNot Nothing Then
                dc = nTrb2.dtColLeft
                trbR = nTrb2
            End If
        End If

        If dc.AutoPodborka_K7 = False Then Exit Sub

        If dc.Materials Is Nothing Then dc.Materials = New List(Of Vallevo_Izdelie)

        ' An item marked ВД-8 means no rings at all: category 9 is removed and nothing is added.
        For Each obj In dc.Materials
            If obj.Marka = "ВД-8" Then
                dc.RemoveCategory(9)
                Exit Sub
            End If
        Next


        trs.Calc_Zem_Col(AsRight, active_Truba, False)
        R = dc.Hzem0.H1.H
        If AsRight = True Then
            If trbR IsNot Nothing Then
                If trbR.L_SelectZemValForVallevo > HErrVAl() Then R = trbR.L_SelectZemValForVallevo
            Else
                If active_Truba.R_SelectZemValForVallevo > HErrVAl() Then R = active_Truba.R_SelectZemValForVallevo
            End If
        Else
            If active_Truba.L_SelectZemValForVallevo > HErrVAl() Then R = active_Truba.L_SelectZemValForVallevo
        End If

        Dim Zncol As Integer = 0

        Dim ZpartTrb As Double = dc.Get_Otmetka_Vallevo_Verh_prekr(NewDno, Zncol)

        Dim grn As Double = ZpartTrb

        Dim H_Gorlovian_MM As Double = 0

        ' Heights of Forma 3 and 5 items are summed after dividing by 1000, so this total is in
        ' metres despite the name.
        For Each col In dc.Materials
            If col.Forma = 3 Or col.Forma = 5 Then
                H_Gorlovian_MM += (col.Gabarit.Y / 1000)
            End If
        Next
        ' T_L is the height still to fill, in metres, and is handed on in millimetres. When it is
        ' zero or less no rings are chosen, yet the existing rings are still deleted below.
        Dim T_L As Double = (R - grn - H_Gorlovian_MM)


        Dim Lst_dia As List(Of Integer) = New List(Of Integer)


        If T_L > 0 Then
            Dim comp As List(Of String) = G_podborka((T_L) * 1000, baseName = "К-8")

            If comp.Count > 0 Then
                ' Only the first combination is used: the greedy one that starts from the largest
                ' size.
                Dim dk As String = comp(0)

                Try
                    ' A combination such as "700x1+200x1+" yields heights [700, 200]; the empty
                    ' piece after the last "+" fails IsNumeric and is skipped, and a parse failure
                    ' abandons the remaining pieces silently.
                    Dim els() As String = dk.Split("+")
                    Dim xcol As String()
                    For Each e In els
                        xcol = e.Split("x")
                        If IsNumeric(xcol(0)) = True Then
                            If IsNumeric(xcol(1)) = True Then
                                Dim ndisr As Integer = Integer.Parse(xcol(1))
                                For x = 0 To ndisr - 1
                                    Lst_dia.Add(Integer.Parse(xcol(0)))
                                Next
                            End If
                        End If
                    Next
                Catch ex As Exception

                End Try

            End If
        End If

        ' Removes every existing Forma 9 item before the new rings are added.
        SpecDelete(dc.Materials, {9})

        Dim iCnt As Integer = 0
        For Each dia In Lst_dia
            Dim diaP As Integer = 700
            If baseName = "К-8" Then diaP = 800
            Dim gab As New Point(diaP, dia)
            ' The mark is the prefix plus the height in hundreds with a comma decimal: 700 gives
            ' К-7-7 and 150 gives К-7-1,5.
            Dim mrk As String = baseName & "-" & (dia / 100).ToString.Replace(".", ",")
            Dim new_izd As New Vallevo_Izdelie(9, mrk, gab, 4, iCnt, "КОЛЬЦА ГОРЛОВИНЫ", "")
            dc.Materials.Add(new_izd)
            iCnt += 1
        Next
        ' Reorders by indexDraw_And_Add; a single item needs no sort, and SortOrderDraw would
        ' index out of range on an empty list.
        If dc.Materials.Count > 1 Then
            SortOrderDraw(dc.Materials, 0, dc.Materials.Count - 1)
        End If
    End Sub

    Public Sub SpecDelete(ByRef Maters As List(Of Vallevo_Izdelie), ByRef arrType() As Integer)

        ' Walking backwards keeps the indexes still to be visited valid after a removal.
        For i = Maters.Count - 1 To 0 Step -1
            If Maters.Count > 0 Then
                For Each t In arrType
                    If t = Maters(i).Forma Then Maters.Remove(Maters(i))
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Quicksort on indexDraw_And_Add, using the middle element's key as the pivot; First and Last
    ''' must be valid indexes, and items with equal keys may change order.
    ''' </summary>
    Public Sub SortOrderDraw(ByRef elem As List(Of Vallevo_Izdelie), ByVal First As Integer, ByVal Last As Integer)
        Dim i As Integer = First
        Dim j As Integer = Last
        Dim x As Vallevo_Izdelie = elem(((First + Last) \ 2))
        Do
            Do While elem(i).indexDraw_And_Add < x.indexDraw_And_Add
                i += 1
            Loop
            Do While elem(j).indexDraw_And_Add > x.indexDraw_And_Add
                j -= 1
            Loop

            If (i <= j) Then
                ' The list slots are passed ByRef, and VB writes the swapped values back through
                ' the indexer after the call.
                SwapObj(elem(i), elem(j))
                i += 1
                j -= 1
            End If
        Loop Until i > j
        If First < j Then SortOrderDraw(elem, First, j)
        If i < Last Then SortOrderDraw(elem, i, Last)
    End Sub
    Private Sub SwapObj(ByRef p1 As Object, ByRef p2 As Object)
        Dim objTemp As Object = p1
        p1 = p2
        p2 = objTemp
    End Sub

    Public Function G_podborka(ByVal h As Double, ByVal isK8 As Boolean) As List(Of String)
        ' isK8 is reset, so the seven sizes from 1000 down to 100 are always used; an h of zero or
        ' less returns an empty list.
        isK8 = False
        Dim hg() As Integer = {1000, 700, 500, 300, 200, 150, 100}
        Dim hg_k8() As Integer = {1000, 500, 250}
        Dim hg_k9() As Integer = hg
        If isK8 = True Then hg_k9 = hg_k8
        Dim Lst As New List(Of String)
        If h > 0 Then
            AuotoComplectData(h, Lst, hg_k9)
        End If
        Return Lst
    End Function
    ''' <summary>
    ''' Builds one greedy combination for each starting size and adds each one not already in Res.
    ''' </summary>
    Public Sub AuotoComplectData(ByVal h As Double, ByRef Res As List(Of String), ByVal hg() As Integer)
        h = Math.Abs(Math.Round(h))
        ' Rounds to the nearest 50 with banker's rounding (1325 gives 1300, 1375 gives 1400), with
        ' 100 as the floor.
        h = Math.Round(h / 50) * 50
        If h < 100 Then h = 100

        For i = 0 To hg.Length - 1
            Dim hr As Integer = Math.Round(h)
            Dim st As String = ""
            Dim j As Integer = i
            ' Stops once 50 or less remains, so a remainder of 50 stays uncovered; the last size
            ' in hg must bring any remainder to 50 or less, or j runs past the array. For 1350,
            ' starting at 1000 gives 1000x1+300x1+ with 50 left, and starting at 700 gives
            ' 700x1+500x1+150x1+.
            Do While (hr > 50)
                clac_kol(hr, hg(j), st)
                j += 1
            Loop
            If st <> "" Then
                Dim km As String = st.Substring(1, st.Length - 1)

                Dim fnd As Boolean
                If Res.Count = 0 Then
                    fnd = True
                Else
                    Dim id As Integer = Res.IndexOf(st)
                    If id = -1 Then fnd = True Else fnd = False
                End If
                If fnd Then Res.Add(st)
            End If
        Next

    End Sub
    Public Sub clac_kol(ByRef H As Integer, ByRef hg As Integer, ByRef kn As String)
        ' n is the number of whole pieces of size hg that fit, and a zero count adds nothing; H
        ' 650 with hg 500 appends 500x1+ and leaves H at 150.
        Dim n As Decimal = Math.Truncate(CDec(H / hg))
        If n > 0 Then

            kn = kn & hg & "x" & n & "+"
            H = H - Convert.ToInt32(n) * hg
        End If
    End Sub

    ''' <summary>
    ''' All fields are Shared, so one set of values is common to every caller, starting with
    ''' indexElem at -1 and an empty NameElem.
    ''' </summary>
    Public Class Info_Delete
        Public Shared NameElem As String = ""
        Public Shared indexElem As Integer = -1
        Public Shared col As DataColdec
        Public Shared asRight As Boolean
        Public Shared FlagMnuOpen As Boolean = False
        Public Shared post As Boolean = False
        Public Shared dataDel As String
    End Class

End Module
