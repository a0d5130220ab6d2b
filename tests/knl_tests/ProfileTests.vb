Imports obmevel.psm_knl
Imports obmevel.psm_knl.psm_Kernel
Imports Xunit

''' <summary>
''' The profile calculation of a route: ESKIZ_CALC puts the design levels on the segments between
''' the start and end levels of the route by chainage; each segment gives its slope and its cover
''' depth under the ground line (RelefLines) at both ends.
''' </summary>
Public Class ProfileTests

    <Fact>
    Public Sub Levels_slopes_and_depths_along_a_route()
        Dim axe As New piket(0, 0)
        axe.Add(New piket(30, 40))
        axe.Add(New piket(30, 100))
        Dim t As New Trassa(0, 0, axe)
        t.ms = New piket(1, 1)
        t.TypeComm = "Водопровод"
        t.Type_Otm = "верх"
        t.TrassaPiket.x = 120       ' level at the start
        t.TrassaPiket.y = 118       ' level at the end
        Dim ground As New piket(0, 0, New descrH(122.0, "не определен"))
        ground.Add(New piket(110, 0, New descrH(121.0, "не определен")))
        t.RelefLines.Add(ground)

        t.ESKIZ_CALC(True, False)

        Assert.Equal(110.0, t.LEN_PROEKTIONS_PLAN(), 6)
        Assert.Equal(2, t.Trubs.Count)
        Dim s1 As Communic = t.Trubs(0), s2 As Communic = t.Trubs(1)
        Assert.Equal(50.0, s1.PlanLen, 6)
        Assert.Equal(60.0, s2.PlanLen, 6)
        Assert.Equal(0.0, s1.AXE.x, 6)
        Assert.Equal(50.0, s1.AXE.base.x, 6)
        Assert.Equal(110.0, s2.AXE.base.x, 6)

        ' levels by chainage between 120 and 118
        Dim hMid As Double = 120 - 2 * 50 / 110
        Assert.Equal(120.0, s1.AXE.H1.H, 6)
        Assert.Equal(hMid, s1.AXE.base.H1.H, 6)
        Assert.Equal(hMid, s2.AXE.H1.H, 6)
        Assert.Equal(118.0, s2.AXE.base.H1.H, 6)
        Assert.Equal(-2 / 110, s1.func_Uklon(), 6)
        Assert.Equal(-2 / 110, s2.func_Uklon(), 6)

        ' cover to the pipe top (levels are on the axis, d 300 gives 0.15 m)
        s1.Dia_project = 300
        s2.Dia_project = 300
        Assert.Equal(122.0 - 120.0 - 0.15, s1.ZAL_L(), 6)
        Assert.Equal((122.0 - 50 / 110) - hMid - 0.15, s1.ZAL_R(), 6)
        Assert.Equal(121.0 - 118.0 - 0.15, s2.ZAL_R(), 6)
        Assert.Equal(s2.ZAL_R(), s2.MaxZaL(), 6)
        Assert.Equal(s1.ZAL_L(), s1.MinZal(), 6)
    End Sub
End Class
