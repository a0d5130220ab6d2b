Imports obmevel.psm_knl
Imports obmevel.psm_knl.psm_Kernel
Imports Xunit

''' <summary>
''' A segment of a level route (axis 120, pipe 300 mm) on a ground line, with its wells.
''' </summary>
Public Class CommunicTests

    Private Shared Function Segment(ParamArray ground() As Double) As Communic
        Dim t As Trassa = NewRoute("Водопровод", 120, 120, 0, 0, 50, 0)
        t.RelefLines.Add(Routes.Ground(ground))
        t.ESKIZ_CALC(True, False)
        t.SetVisVallevo(True)
        Dim c As Communic = t.Trubs(0)
        c.Dia_project = 300
        c.AXE.RedProfLines = New arrPikets
        Return c
    End Function

    <Fact>
    Public Sub A_new_top_of_a_catalogue_well_keeps_its_height_and_slab_above_the_bottom()
        Dim c = Segment(0, 123, 50, 123)
        Dim col As DataColdec = c.dtColLeft
        col.typeCol_ = "КК-2"
        col.cH = 2500
        col.HPlit = 160
        Dim ed As New EditorVallevo(c, col)
        ed.eVerh = "122"
        Assert.Equal(122 - 2.66, col.cDno, 6)
    End Sub

    <Fact>
    Public Sub The_largest_depth_of_a_segment_is_its_deepest_ground_point()
        ' depths 3, 5, 2, 3 and 1 over the axis 120; the deepest is at 10
        Dim c = Segment(0, 123, 10, 125, 20, 122, 30, 123, 50, 121)
        Assert.Equal("гл. " & Math.Round(5 - 0.3, 2) & " м B; " & Math.Round(10.0, 2) & " м; " & 120.0, c.MAX_GLUB())
    End Sub
End Class
