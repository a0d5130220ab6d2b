Imports obmevel.psm_knl
Imports obmevel.psm_knl.psm_Kernel
Imports Xunit

''' <summary>
''' The wells of a route and their ground levels: a level chosen by hand for a well is kept on the
''' pipe, L_SelectZemValForVallevo for the well at its start and R_SelectZemValForVallevo for the
''' one at its end; any other well takes the ground line (RelefLines) at its axis.
''' </summary>
Public Class WellLevelsTests

    <Fact>
    Public Sub A_duct_well_takes_its_own_chosen_ground_only()
        If psm_Global.psm_Vars.psmSettings Is Nothing Then psm_Global.psm_Vars.psmSettings = psm_function_system.sys_Load_Settings("1")
        Dim t As Trassa = NewRoute("Кабельная канализация", 120, 118, 0, 0, 30, 40, 30, 100)
        t.RelefLines.Add(Ground(0, 122.0, 110, 122.0))
        t.ESKIZ_CALC(True, False)
        Dim last As Communic = t.Trubs(1)
        last.LColVis = True
        last.RColVis = True
        last.Dia_project = 100
        ' the last well, at the end of the last pipe, is set 125 by hand
        last.R_SelectZemValForVallevo = 125.0
        t.COLODS_DEFAULT_CALC(Nothing, Nothing)

        Dim mid As DataColdec = last.dtColLeft
        Assert.Equal(122.0, mid.Hzem0.H1.H, 6)
        Assert.Equal(122.0 - (mid.Hgorlovina + mid.cH) / 1000, mid.cDno, 6)
        Assert.Equal(125.0, last.dtColRight.Hzem0.H1.H, 6)
        Assert.Equal(122.0, t.Calc_Zem_Col(False, last), 6)
        ' the last well has only a pipe on its left: the top of that pipe's end
        Assert.Equal(118.0 + 0.1, last.dtColRight.Ymax(), 6)

        Dim len As Double = 0
        Assert.True(t.LEN_PROEKTIONS_TRUBS(len))
        Assert.Equal(110.0, len, 6)
    End Sub
End Class
