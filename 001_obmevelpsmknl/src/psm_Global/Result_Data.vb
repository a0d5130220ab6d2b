' Plain data holders: an area with a base mark, a named product list, a named group of such lists,
' a polygon paired with the brush that fills it, a handle paired with a 3D point, and three string
' lists for layers, blocks and attributes.
Imports obmevel.psm_knl.psm_Kernel
Imports System.Drawing
Namespace psm_Global
Public Class info_zem
	Public Property Area As Double
	Public Property BaseOtm As Double
End Class
Public Class Solution
    Public Name As String
    Public materts As List(Of Vallevo_Izdelie)

    Public Sub New(ByVal _Name As String, ByVal m As List(Of Vallevo_Izdelie))
        Me.Name = _Name
        materts = m
    End Sub
End Class

Public Class Groupe
    Public Name As String
    Public SubList As List(Of Solution)

    Public Sub New(ByVal _Name As String)
        Me.Name = _Name
        ' SubList starts empty, so solutions can be appended straight after construction.
        SubList = New List(Of Solution)
    End Sub
End Class

Public Class RegionColor
	Public pz() As PointF
	Public abrush As Brush

	Public Sub New(ByVal _pz() As PointF, ByVal brh As Brush)
		abrush = brh
		Me.pz = _pz

	End Sub
End Class
Public Class Trsinfo
	Public trsHandle As String
	Public p3d As piket

	''' <summary>
	''' _p3d is passed ByRef but never reassigned here; only its reference is kept in p3d.
	''' </summary>
	Public Sub New(ByVal h As String, ByRef _p3d As piket)
		trsHandle = h
		p3d = _p3d
	End Sub

End Class

Public Class Result_Data
    Public Property Sloys As List(Of String)
    Public Property Blocks As List(Of String)
    Public Property Attribs As List(Of String)
    ''' <summary>
    ''' All three lists start empty rather than Nothing, so callers can add to them or count them
    ''' immediately.
    ''' </summary>
    Public Sub New()
        Sloys = New List(Of String)
        Blocks = New List(Of String)
        Attribs = New List(Of String)
    End Sub
End Class
End Namespace
