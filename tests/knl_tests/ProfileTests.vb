Imports obmevel.psm_knl
Imports obmevel.psm_knl.psm_Kernel
Imports Xunit

''' <summary>
''' The profile calculation of a route: ESKIZ_CALC puts the design levels on the segments between
''' the start and end levels of the route by chainage; each segment gives its slope and its cover
''' depth under the ground line (RelefLines) at both ends, and Calc_Zalojenie marks the stretches
''' of ground with too little cover. Missing ground heights are filled by functions.CorrectArrayH;
''' the earthwork sections (psm_pos_function.CreatePOS_def_Ush) follow the cover depth.
''' </summary>
Public Class ProfileTests

    <Fact>
    Public Sub Levels_slopes_and_depths_along_a_route()
        ' levels 120 at the start and 118 at the end
        Dim t As Trassa = NewRoute("Водопровод", 120, 118, 0, 0, 30, 40, 30, 100)
        t.Type_Otm = "верх"
        t.RelefLines.Add(Ground(0, 122.0, 110, 121.0))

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

    <Fact>
    Public Sub A_second_gap_in_the_ground_heights_is_filled_from_its_own_neighbours()
        ' heights 10, ?, 12, ?, 14 at 0..4 m
        Dim e As Double = psm_function_system.HErrVAl()
        Dim a() As piket = {New piket(0, 0, New descrH(10.0, "не определен")), New piket(1, 0, New descrH(e, "не определен")),
            New piket(2, 0, New descrH(12.0, "не определен")), New piket(3, 0, New descrH(e, "не определен")), New piket(4, 0, New descrH(14.0, "не определен"))}

        psm_User.functions.CorrectArrayH(a)

        Assert.Equal({10.0, 11.0, 12.0, 13.0, 14.0}, a.Select(Function(p) Math.Round(p.H1.H, 6)).ToArray())
    End Sub

    <Fact>
    Public Sub Only_the_segments_with_too_little_cover_are_marked()
        ' a pipe d 300 at 120; ground 121 over the first 10 m, then 125: 1.5 m of cover wanted
        Dim t As Trassa = NewRoute("Водопровод", 120, 120, 0, 0, 50, 0)
        t.RelefLines.Add(Ground(0, 121.0, 10, 121.0, 10.5, 125.0, 50, 125.0))
        t.ESKIZ_CALC(True, False)
        t.Trubs(0).Dia_project = 300
        t.HZalojenieControl = 1500

        t.Calc_Zalojenie()

        Assert.Equal(3, t.pz.Count)
        Assert.Same(psm_Global.psm_Vars.BrhSignal, t.pz(0).abrush)
        Assert.Same(psm_Global.psm_Vars.BrhZal, t.pz(2).abrush)
    End Sub

    <Fact>
    Public Sub The_last_earthwork_section_stays_when_it_cannot_join_the_one_before()
        ' a pipe d 300 at 120 over 10 m under 2 m of ground, 4 m from 8 m on: the last section,
        ' 8.75 to 10 m, is too deep for the boards of the one before
        Dim t As Trassa = NewRoute("Водопровод", 120, 120, 0, 0, 10, 0)
        t.RelefLines.Add(Ground(0, 122.0, 8, 122.0, 8.01, 124.0, 10, 124.0))
        t.ESKIZ_CALC(True, False)
        t.Trubs(0).Dia_project = 300
        Dim us As New List(Of psm_pos_classes.LocalPOS)

        Assert.True(psm_pos_classes.psm_pos_function.CreatePOS_def_Ush(t, us))

        Assert.Equal(10.0, us.Last().x2, 6)
    End Sub

    <Fact>
    Public Sub The_trench_line_of_a_single_pipe_runs_to_its_end()
        Dim t As Trassa = NewRoute("Водопровод", 120, 119, 0, 0, 50, 0)
        t.ESKIZ_CALC(True, False)

        Dim tr As piket = t.MakeLine_Transhea()

        Assert.Equal(1, tr.CountSegments())
        Assert.Equal(50.0, tr.base.x, 6)
    End Sub
End Class
