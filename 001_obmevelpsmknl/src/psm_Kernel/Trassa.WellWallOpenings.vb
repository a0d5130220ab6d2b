' Draws marker rectangles along a well wall beside a pipe and fits well radii to the neighbouring
' pipes. Both routines find the neighbours through GetPrevTrb/GetNextTrb. The radius routine
' changes RL and RR in place and writes column visibility and diameters back onto the pipe. A
' colour index is picked per column diameter.
Imports System.Math
Imports System.Windows.Forms

Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase
#Region "Окна в трубах подразделение на 17  фигур и  отрисовка"
    Private Sub DRAW_FSB_STENKA_VALLEVO(ByRef trb As Communic, ByVal NZ As Double, ByVal x1 As Double, ByVal x2 As Double, ByVal yt1 As Double, ByVal yt2 As Double, ByVal kx As Double,
                                     gr As Graphics)

        'колодец слева
        Dim yl2 As Double = yt2
        ' A missing neighbour drops that side's level to NZ, so only a side with a neighbour can
        ' make LL reach 1.
        If trb.GetNextTrb(1) Is Nothing Then yl2 = NZ
        Dim yl1 As Double = yt1
        If trb.GetPrevTrb(1) Is Nothing Then yl1 = NZ
        Dim Yin1 As Double = Min(yl1, yl2)
        Dim Yin2 As Double = Max(yl1, yl2)
        Dim LL As Double = Yin2 - NZ

        If LL >= 1 Then
            '---------------Линии отмены
            Dim dxo As Double = 0.15 'отмена измерения
            Dim dsh As Double = 0.6 'шаг измерения
            ' Rectangles sit outside x1 when the left level is higher, otherwise outside x2; only
            ' the position is scaled by kx.
            Dim x As Double = IIf(yl1 > yl2, (x1 - dxo) * kx, (x2 + dxo) * kx)
            ' E.g. LL=2 gives N=3, with rectangles at Yin1, Yin1+0.6 and Yin1+1.2; the last is
            ' drawn again, stretched down to Yin2.
            Dim N As Integer = CInt(Fix(LL / dsh))
            Dim P As New Pen(Drawing.Color.Black, 2)
            For I = 0 To N - 1
                Dim y As Double = Yin1 + dsh * I
                If Not psm_acad_Global.Fmain_ Is Nothing Then
                    Call psm_acad_Global.Fmain_._DrawRect(New piket(x, y), New piket(dxo * 2, dsh), 0, gr, P) 'линия отмены

                    If I = N - 1 Then
                        Call psm_acad_Global.Fmain_._DrawRect(New piket(x, y), New piket(dxo * 2, Yin2 - y), 0, gr, P) 'линия отмены последняя

                    End If
                End If

            Next
            P.Dispose()
        End If


    End Sub
    Private Sub GetRealDiaVallevo_(ByRef trb As Communic, ByRef RL As Double, ByRef RR As Double)
        Dim trbL As Communic = trb.GetPrevTrb(1)
        Dim trbR As Communic = trb.GetNextTrb(1)
        Dim kL As Boolean = False
        Dim kR As Boolean = False

        If Not trbL Is Nothing Then
            Dim lenLength As Double = trbL.AXE.base.x - trbL.AXE.x
            ' A radius longer than the neighbour's axis length (base.x minus x) is cut to half
            ' that length and hides the column.
            If RL > lenLength Then
                trb.LColVis = False
                If Not trbR Is Nothing Then trb.RColVis = False
                kL = True
                RL = lenLength / 2
            End If
        End If
        If Not trbR Is Nothing Then
            Dim lenLength As Double = trbR.AXE.base.x - trbR.AXE.x
            If RR > lenLength Then
                trb.RColVis = False
                RR = lenLength / 2
                kR = True
            End If

        End If
        ' Both diameters use the smaller radius, rounded by CInt; e.g. RL=3 and RR=4 give 6.
        If kL = True Then trb.dtColLeft.cDia = CInt(2 * Min(RL, RR))
        If kR = True Then trb.dtColRight.cDia = CInt(2 * Min(RL, RR))
    End Sub


    Function SelectColor_Diam(ByVal coldiam As Integer) As Integer
        If coldiam = 1000 Then
            Return 7
        ElseIf coldiam = 1200 Then
            Return 16
        ElseIf coldiam = 1500 Then
            Return 5
        ElseIf coldiam = 2000 Then
            Return 1
        Else
            ' Any diameter other than 1000, 1200, 1500 or 2000 gets index 40.
            Return 40
        End If
    End Function
#End Region


End Class

End Namespace
