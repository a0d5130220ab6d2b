' Represents one stretch of a pipe route, from x1 to x2, holding an averaged value Hsr and the
' pipe object Trb it lies on. CriteriaPOS decides whether two neighbouring stretches may be
' joined, and Union then joins them into one.
Imports obmevel.psm_knl.psm_Kernel

Namespace psm_pos_classes
Public Class LocalPOS
    Public Hsr As Double
    Public Trb As Communic
    Public x1 As Double
    Public x2 As Double
    Public trs As Trassa

    Public Sub New(ByVal H As Double, ByVal t As Communic, ByVal _x1 As Double, ByVal _x2 As Double)
        Trb = t
        Hsr = H

        x1 = _x1
        x2 = _x2
    End Sub

    ''' <summary>
    ''' Keeps this stretch's pipe and start and takes add's end. Hsr is a plain mean, not weighted
    ''' by length, so 2 and 4 give 3 whatever the stretch lengths.
    ''' </summary>
    Public Function Union(ByVal add As LocalPOS) As LocalPOS
        Return New LocalPOS((Me.Hsr + add.Hsr) / 2, Me.Trb, Me.x1, add.x2)
    End Function

    Public Function IsDosky() As Boolean
        Return Trb.GabaritW() < 4000 And Hsr < 3

    End Function

    ''' <summary>
    ''' Both stretches must have equal section objects. Two that both pass IsDosky merge at once.
    ''' Two that both fail must get equal tStep, NumDt and pCount from Data_Kreplenie. A mixed pair
    ''' never merges.
    ''' </summary>
    Public Function CriteriaPOS(ByVal add As LocalPOS, trs As Trassa) As Boolean
        Dim sec1 = Me.Trb.GetSecObj()
        Dim sec2 = add.Trb.GetSecObj()
        If Not sec1.Equals(sec2) Then Return False

        Dim b1 As Boolean = Me.IsDosky()
        Dim b2 As Boolean = add.IsDosky()

        If b1 And b2 Then Return True
        If Not b1 And Not b2 Then
            Dim k1 = New Data_Kreplenie(Me.Hsr, trs, Me.Trb, x1, x2)
            Dim k2 = New Data_Kreplenie(add.Hsr, trs, add.Trb, add.x1, add.x2)
            Dim param1 = k1.kParams()
            Dim param2 = k2.kParams()
            If param1.tStep <> param2.tStep Then Return False
            If param1.NumDt <> param2.NumDt Then Return False
            If param1.pCount <> param2.pCount Then Return False
            Return True
        End If
        Return False
    End Function
End Class
End Namespace
