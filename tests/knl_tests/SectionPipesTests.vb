Imports obmevel.psm_knl.psm_uni_Sec
Imports Xunit

''' <summary>
''' The pipes of a section (psm_Universal_Sec): its pipe text and the pipe area that the sand
''' volume of a trench leaves out.
''' </summary>
Public Class SectionPipesTests

    <Fact>
    Public Sub Pipe_text_counts_each_run_of_equal_diameters()
        Dim sec As New psm_Universal_Sec With {.uTCount = "3"}
        sec.Truba1.EDIT_DIAMETR = "159:250"
        sec.Truba2.EDIT_DIAMETR = "159:250"
        sec.Truba3.EDIT_DIAMETR = "219:315"

        ' pipes come from Truba3 down to Truba1
        Assert.Equal("1Дн219:315; 2Дн159:250; ", sec.GET_INFO_TRUBS())
    End Sub

    <Fact>
    Public Sub Trench_section_takes_the_area_of_its_only_pipe()
        Dim sec As New psm_Universal_Sec With {.SecType = "в грунте."}
        sec.Truba1.EDIT_DIAMETR = "200:200"
        Dim aPes, aTrb As Double

        sec.Set_gidroIzol_Axis(1, 1, True, 0, 0, aPes, aTrb)

        Assert.Equal(Math.PI * 0.1 * 0.1, aTrb, 6)
    End Sub
End Class
