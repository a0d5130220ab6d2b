Imports obmevel.psm_knl
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_uni_Sec
Imports Xunit

''' <summary>
''' A segment's cross-section: Communic.GetSecObj builds a psm_Universal_Sec whose pipe is given
''' by the section string "diameter:wall" (SecTruba.EDIT_DIAMETR) and keeps it for the segment.
''' </summary>
Public Class SectionTests

    Private Shared Function Segment(ByVal typeComm As String, ByVal dia As Integer, ByVal wall As Double) As Communic
        Dim t As New Trassa(0, 0, psm_User.functions.MakeLine(New piket(0, 0), New piket(10, 0))) With {.TypeComm = typeComm}
        Dim c As New Communic(t.AXE, False, True)
        c.MyTrassa = t
        c.Dia_project = dia
        c.sw = wall
        Return c
    End Function

    <Fact>
    Public Sub Section_of_a_pressure_pipe_is_built_from_its_diameter()
        Dim c As Communic = Segment("Водопровод", 225, 10)
        Dim sec As psm_Universal_Sec = c.GetSecObj()

        Assert.NotNull(sec)
        ' a pressure network has no wall in the string (SelectSWmetrs is 0 there)
        Assert.Equal("225:0", sec.Truba1.EDIT_DIAMETR)
        Assert.Equal(225, sec.Truba1.trbD(0))
        Assert.Equal(225, sec.MaxD())
        Assert.Equal(225, sec.GetMaxDia())
        Assert.Equal("d=225", sec.Get_Sec_Specif())
        ' built once, then kept for the segment
        Assert.Same(sec, c.GetSecObj())
    End Sub

    <Fact>
    Public Sub Section_of_a_gravity_pipe_carries_its_wall_in_metres()
        Dim c As Communic = Segment("Бытовая канализация", 160, 9.5)
        Dim sec As psm_Universal_Sec = c.GetSecObj()

        Assert.Equal("160:" & 0.0095, sec.Truba1.EDIT_DIAMETR)
        Assert.Equal(160, sec.Truba1.trbD(0))
        Assert.Equal(160, sec.MinD())
        Assert.Equal("d=160", sec.Get_Sec_Specif())
    End Sub
End Class
