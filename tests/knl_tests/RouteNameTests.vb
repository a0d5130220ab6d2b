Imports obmevel.psm_knl
Imports obmevel.psm_knl.psm_Kernel
Imports Xunit

''' <summary>
''' The name a route on the shared axis layer "_ТС_ОСЬ" gets when it has none (Trassa.SolutionName):
''' the first "Ось сети N" that no other route of psm_Vars.PrTrasses holds; and the group of
''' branches a route of psm_Vars.PrTrasses shares with them (Trassa.CreateGRP).
''' </summary>
Public Class RouteNameTests

    Private Shared Function Route(ByVal id As String, ByVal name As String) As Trassa
        Dim axe As New piket(0, 0)
        axe.ID = id
        Dim t As New Trassa(0, 0, axe)
        t.SolutionName = name
        Return t
    End Function

    <Fact>
    Public Sub A_new_axis_name_is_none_of_the_taken_ones_whatever_their_order()
        Dim saved As Trasses = psm_Global.psm_Vars.PrTrasses
        Try
            psm_Global.psm_Vars.PrTrasses = New Trasses(False)
            psm_Global.psm_Vars.PrTrasses.Add(Route("2A", "Ось сети 2"))
            psm_Global.psm_Vars.PrTrasses.Add(Route("2B", "Ось сети 1"))
            Dim nw As Trassa = Route("2C", "")
            nw.acadSloy = "_ТС_ОСЬ"
            Assert.Equal("Ось сети 3", nw.SolutionName)
        Finally
            psm_Global.psm_Vars.PrTrasses = saved
        End Try
    End Sub

    <Fact>
    Public Sub A_branch_grouped_again_leaves_its_main_route_s_group_whole()
        Dim saved As Trasses = psm_Global.psm_Vars.PrTrasses
        Try
            psm_Global.psm_Vars.PrTrasses = New Trasses(False)
            Dim main As Trassa = NewRoute("Водопровод", 120, 118, 0, 0, 30, 40, 30, 100)
            main.AXE.ID = "M"
            Dim branch As Trassa = NewRoute("Водопровод", 120, 118, 60, 40, 30, 40)
            branch.AXE.ID = "B"
            psm_Global.psm_Vars.PrTrasses.Add(main)
            psm_Global.psm_Vars.PrTrasses.Add(branch)

            main.CreateGRP()
            branch.CreateGRP()
            branch.CreateGRP()

            Assert.Equal({branch}, main.MyGrp.ToArray())
            Assert.Same(main.MyGrp, branch.MyGrp)
        Finally
            psm_Global.psm_Vars.PrTrasses = saved
        End Try
    End Sub
End Class
