' Holds one station point plus empty picket and communication collections. Each collection is
' created up front, so callers can add to it without a null check. The constructor replaces only
' the position.
Imports obmevel.psm_knl.psm_Kernel

Namespace psm_Global
Public Class LocalRect

    Public pos As piket = New piket
    Public ePks As Object = New arrPikets
    Public eTrg As Object = New arrPikets
    Public eCmm As Object = New Communics
    Public ePov As Object = New arrPikets
    Public pPks As Object = New arrPikets
    Public pTrg As Object = New arrPikets
    Public gTrg As Object = New arrPikets
    Public iTrg As Object = New arrPikets
    Public pCmm As Object = New Communics
    Public sCmm As Object = New Communics
    Public pPnt As Object = New arrPikets

    Sub New(ByVal _pos As piket)
        pos = _pos
    End Sub

End Class
End Namespace
