' Computes lengths and ground heights for a Trassa from two sources: its AXE sequence of plan
' segments and its Trubs collection of Communic items. Plan-length and lookup methods call
' AXE.Reset and then walk AXE with MoveNext, so they all share one enumerator position, and a
' method that returns mid-walk leaves it part way through. Techno_Len adds up the Tech_Len of each
' Communic and uses Len_Stoak to add the height difference of each neighbour. The height lookups
' convert a station X into profile coordinates by multiplying it by ms.x, then ask the profile
' lines for a piket at that X.
Imports System.ComponentModel
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_User
Imports System.Linq


Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase

    ''' <summary>
    ''' Sums the length of every AXE segment, so the result is the plan length of the whole Trassa
    ''' and is 0 when AXE has no segments.
    ''' </summary>
    Public Function LEN_PROEKTIONS_PLAN() As Double
        Dim LenPr As Double = 0

        AXE.Reset()
        While AXE.MoveNext

            LenPr = LenPr + AXE.Current.Len(Nothing)
        End While
        Return LenPr

    End Function

    ''' <summary>
    ''' Adds onto the caller's LenPr instead of resetting it, so the caller must set the starting
    ''' value. Each Communic is passed to LEN_T1_T2 as both arguments.
    ''' </summary>
    Public Function LEN_PROEKTIONS_TRUBS(ByRef LenPr As Double) As Boolean
        Try
            For I = 0 To Trubs.Count - 1

                LenPr = LenPr + LEN_T1_T2(Trubs.Item(I), Trubs.Item(I))

            Next
            Return True
        Catch ex As Exception

            ' On any exception the 0 becomes False, and LenPr keeps whatever was added before the
            ' failure.
            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Returns the absolute height difference between the AXE and AXE.base of the right neighbour
    ''' (RV_Trb) or the left neighbour (LV_Trb), and 0 when that neighbour or trb is Nothing.
    ''' </summary>
    Public Function Len_Stoak(ByVal trb As Communic, ByVal Right As Boolean, Optional ByVal WithCompareDia As Boolean = False) As Double

        If trb Is Nothing Then Return 0

        Dim Res As Double = 0

        If Right Then
            If Not trb.RV_Trb Is Nothing Then

                ' Side effect when trb is the last item: HEndEx is set to the right neighbour's
                ' end height. The left branch sets HStartEx in the same way for the first item.
                If trb.GetNextTrb(1) Is Nothing Then

                    StdVal_SetHval(HEndEx, trb.RV_Trb.AXE.base.H1.H, True, True)

                End If

                Res = Math.Abs(trb.RV_Trb.AXE.H1.H - trb.RV_Trb.AXE.base.H1.H)
                ' When WithCompareDia is set, a neighbour with a different project diameter adds
                ' nothing.
                If WithCompareDia Then
                    If trb.GetProjectDia(False) <> trb.RV_Trb.GetProjectDia(False) Then Res = 0
                End If
            End If

        Else

            If Not trb.LV_Trb Is Nothing Then

                If trb.GetPrevTrb(1) Is Nothing Then

                    StdVal_SetHval(HStartEx, trb.LV_Trb.AXE.H1.H, True, True)

                End If


                Res = Math.Abs(trb.LV_Trb.AXE.H1.H - trb.LV_Trb.AXE.base.H1.H)

                If WithCompareDia Then
                    If trb.GetProjectDia(False) <> trb.LV_Trb.GetProjectDia(False) Then Res = 0
                End If
            End If
        End If

        Return Res



    End Function

    ''' <summary>
    ''' Технологическая длина участка
    ''' </summary>

    <Browsable(True), DisplayName("11 Длина сети"), _
    Description("Технологическая длина сети (трубопровода или кабеля), м."), _
    Category(" Общие")> _
    Public ReadOnly Property Techno_Len As Double
        Get

            ' Each item adds its Tech_Len plus its left Len_Stoak. Only the last item, the one
            ' with no next, also adds its right Len_Stoak.
            Dim Res As Double = 0
            Dim rLen As Double = Get_Len_Full()
            For Each trb As Communic In Trubs
                ' A GNB Trassa with gnbObrez set to "Да" is cut at rLen. Only the part of the item
                ' that spans rLen counts, in proportion to its X range. For example, with x=10,
                ' base.x=30 and rLen=25: Prp=15/20=0.75, and a Tech_Len of 40 adds 30.
                If Me.IsGNB And gnbObrez = "Да" And trb.AXE.x < rLen And trb.AXE.base.x >= rLen Then
                    Dim Ost1 As Double = trb.AXE.base.x - trb.AXE.x
                    Dim Ost As Double = rLen - trb.AXE.x
                    Dim Prp As Double = Ost / Ost1
                    Dim OstLen As Double = Prp * trb.Tech_Len
                    Res += OstLen

                    ' Stops at the cut item, so later items are skipped and no right Len_Stoak is
                    ' added for the cut item.
                    Exit For
                Else
                    Res += trb.Tech_Len + Len_Stoak(trb, False, False)
                End If


                If trb.GetNextTrb(1) Is Nothing Then

                    Res = Res + Len_Stoak(trb, True)

                End If



            Next
            Return Math.Round(Res, 1)

        End Get
    End Property


    ''' <summary>
    ''' Adds up segment lengths until it reaches the segment that contains PlanPnt, then adds the
    ''' distance from that segment's start to the point. With segments of 10 and 20 and the point 5
    ''' into the second one, it returns 15. It returns -1 when no segment contains the point.
    ''' </summary>
    Public Function Get_Len_ByPlanPnt(ByVal PlanPnt As piket, Optional ByVal rnd As Boolean = False) As Double
        AXE.Reset()
        Dim Len As Double = 0
        While AXE.MoveNext
            Dim curr As piket = AXE.GetCurrentSegment
            If curr.InLine(PlanPnt, Nothing, 0) Then
                Dim templine As piket = MakeLine(New piket(curr.x, curr.y, Nothing, Nothing, Nothing, Nothing, "", False), New piket(PlanPnt.x, PlanPnt.y, Nothing, Nothing, Nothing, Nothing, "", False))
                Dim rl As Double = templine.Len(Nothing)
                ' With rnd set, each piece is rounded through NUM_ROUND_TYPE before it is added,
                ' so the rounding errors add up per segment.
                If rnd Then rl = NUM_ROUND_TYPE(rl)
                Return Len + rl

            Else
                Dim rl As Double = AXE.Current.Len(Nothing)
                If rnd Then rl = NUM_ROUND_TYPE(rl)
                Len = Len + rl


            End If

        End While
        Return -1
    End Function
    'Находит границы участка, на котором расположена currX Возвращает X1 и X2
    Public Function Get_CurrToSigmentX1_X2(ByVal CurrX As Double) As psm_point2d
        ' The bounds are inclusive, so a CurrX that falls exactly on a joint belongs to the
        ' earlier segment. With segment lengths 10 and 20, a CurrX of 10 gives (0,10) and a CurrX
        ' of 15 gives (10,30).
        Dim cSegLen As Double = 0
        Dim X1 As Double = 0
        AXE.Reset()
        While AXE.MoveNext
            cSegLen = AXE.GetCurrentSegment.Len(Nothing)
            If CurrX >= X1 And CurrX <= (X1 + cSegLen) Then

                Return New psm_point2d(X1, X1 + cSegLen)
            End If

            X1 = X1 + cSegLen

        End While
        ' A CurrX that is negative or past the total length gives (0,0).
        Return New psm_point2d(0, 0)
    End Function

    ''' <summary>
    ''' Находит пикет на трассе по координате X 
    ''' </summary>
    ''' <returns>piket</returns>
    Public Function GetBlkZemPiket(ByVal xk As Double) As piket
        ' Returns the first non-Nothing piket from any ProfLines entry, taking segments in order.
        ' An exception ends the search with Nothing.
        With AXE
            .Reset()
            While .MoveNext
                Try
                    If .Current.ProfLines Is Nothing Then Continue While
                    For j As Integer = 0 To AXE.Current.ProfLines.Count - 1
                        Dim PrL As piket = AXE.Current.ProfLines.Item(j).pGetCurrentH((xk), False)
                        If PrL Is Nothing Then Continue For
                        Return PrL

                    Next
                Catch ex As Exception
                    Exit While
                End Try


            End While
        End With
        Return Nothing
    End Function
    Public Function GetRedZemPiket(ByVal xk As Double) As piket
        With AXE
            .Reset()
            While .MoveNext
                Try
                    If .Current.RedProfLines Is Nothing Then Continue While
                    For j As Integer = 0 To AXE.Current.RedProfLines.Count - 1
                        Dim PrL As piket = AXE.Current.RedProfLines.Item(j).pGetCurrentH((xk), False)
                        If PrL Is Nothing Then Continue For
                        Return PrL

                    Next
                Catch ex As Exception
                    Exit While
                End Try


            End While
        End With
        Return Nothing
    End Function
    Public Function GetIngZemPiket(ByVal xk As Double) As piket
        With AXE
            .Reset()
            While .MoveNext
                Try
                    If .Current.ingProfLines Is Nothing Then Continue While
                    For j As Integer = 0 To AXE.Current.ingProfLines.Count - 1
                        ' Unlike the ProfLines and RedProfLines lookups, this one passes True as
                        ' the second argument of pGetCurrentH.
                        Dim PrL As piket = AXE.Current.ingProfLines.Item(j).pGetCurrentH((xk), True)
                        If PrL Is Nothing Then Continue For
                        Return PrL

                    Next
                Catch ex As Exception
                    Exit While
                End Try


            End While
        End With
        Return Nothing

    End Function

    Public Function GetRedZem(ByVal ox As Double) As Double
        ' ox is a station X. Multiplying by ms.x turns it into profile X.
        Dim xk As Double = ms.x
        Dim rzPik As piket = Nothing
        With AXE
            .Reset()
            While .MoveNext
                Try
                    If .Current.RedProfLines Is Nothing Then Continue While
                    For j As Integer = 0 To AXE.Current.RedProfLines.Count - 1
                        ' The first match is kept. An exact miss is retried 0.01 to the left,
                        ' which helps an X that sits on the right end of a line.
                        If rzPik Is Nothing Then
                            rzPik = AXE.Current.RedProfLines.Item(j).pGetCurrentH((ox * xk), False)
                        End If
                        If rzPik Is Nothing Then
                            rzPik = AXE.Current.RedProfLines.Item(j).pGetCurrentH((ox * xk) - 0.01, False)
                        End If
                    Next
                Catch ex As Exception
                    Exit While
                End Try


            End While
        End With
        Try
            ' If no RedProfLines match was found, rzPik is Nothing, and the resulting exception
            ' yields HErrVAl().
            Return rzPik.H1.H
        Catch ex As Exception
            Return HErrVAl()
        End Try
    End Function

    Public Function Calc_Zem_Col(ByVal lastRighCol As Boolean, ByVal trb As Communic, Optional ByVal init As Boolean = False) As Double
        ' A stored value above HErrVAl() is returned as it is unless init is set. init forces the
        ' height to be looked up again.
        If lastRighCol = False And trb.L_SelectZemValForVallevo > HErrVAl() Then

            If Not init Then Return trb.L_SelectZemValForVallevo
        ElseIf lastRighCol Then

            If trb.R_SelectZemValForVallevo > HErrVAl() Then
                If Not init Then Return trb.R_SelectZemValForVallevo

            End If
        End If

        ' For the right column it uses the end X of the Communic (base.x), otherwise its start X.
        Dim ox As Double = IIf(lastRighCol, trb.AXE.base.x, trb.AXE.x)

        Dim xk As Double = ms.x
        Dim rzPik As piket = Nothing
        With AXE
            .Reset()
            While .MoveNext
                If .Current.RedProfLines Is Nothing = False Then
                    For Each RedKolodez In .Current.RedProfLines
                        Dim PrL As piket = RedKolodez
                        If PrL Is Nothing = False Then
                            If rzPik Is Nothing Then
                                rzPik = PrL.pGetCurrentH((ox * xk), False)
                            End If
                            If rzPik Is Nothing Then
                                rzPik = PrL.pGetCurrentH((ox * xk) - 0.01, False)
                            End If

                        End If
                    Next

                End If

            End While
        End With

        ' RedProfLines take priority. RelefLines.Item(0) is used only when no RedProfLines entry
        ' matches, with the same 0.01 retry.
        If rzPik Is Nothing = False Then

            Return rzPik.H1.H
        End If


        Dim rPik As piket = Nothing

        If RelefLines Is Nothing = False Then


            If RelefLines.Item(0) Is Nothing = False Then


                rPik = (RelefLines.Item(0).pGetCurrentH((ox * xk), False))
                If rPik Is Nothing Then
                    rPik = (RelefLines.Item(0).pGetCurrentH((ox * xk) - 0.01, False))
                End If
            End If
        End If

        If rPik Is Nothing = False Then

            Return rPik.H1.H
        Else

            ' Returns 0, not HErrVAl(), when neither source has a height at this X.
            Return 0
        End If

    End Function


End Class

End Namespace
