Imports obmevel.psm_knl
Imports obmevel.psm_knl.psm_Kernel
Imports Xunit

''' <summary>
''' The bounds of a segment's slab base (Plit) and casing (psmFutlar), the spacers of a casing on
''' the profile (Trassa.Draw_futlar), and the slope labels of a drill profile (arrPikets.gnb_GetProcent).
''' </summary>
Public Class SlabAndCasingTests

    <Fact>
    Public Sub A_slab_offset_past_the_other_edge_keeps_the_previous_offset()
        ' a section from 10 to 25 m
        Dim p As New Plit(10, 25)
        p.Edit_LX = "2"
        p.Edit_RX = "20"
        Assert.Equal(0.0, p.RZ)
        Assert.Equal(13000, p.WP)
        p.Edit_LX = "20"
        Assert.Equal(2.0, p.LZ)
    End Sub

    <Fact>
    Public Sub A_casing_ends_its_offset_and_the_well_radius_before_the_right_well()
        ' 500 mm from both wells of a 50 m segment, the right well 1000 mm wide
        Dim f As New psmFutlar() With {.LX = 500, .RX = 500}
        Assert.True(f.is_DF_ByX(48.9, 50, 0, 500))
        Assert.False(f.is_DF_ByX(49.2, 50, 0, 500))
    End Sub

    <Fact>
    Public Sub Spacers_are_centred_between_the_casing_ends()
        ' a 20 m gas pipe at 10 px/m, its casing from 5 m on, spacers every 5 m: at 7.5, 12.5, 17.5 m
        Dim keep As Settings = psm_Global.psm_Vars.psmSettings
        Try
            psm_Global.psm_Vars.psmSettings = New Settings()
            Dim t As Trassa = NewRoute("Газопровод", 10, 10, 0, 0, 20, 0)
            Dim trb As New Communic(psm_User.functions.MakeLine(New piket(0, 0, New descrH(10.0, "о.тр.")), New piket(20, 0, New descrH(10.0, "о.тр."))))
            trb.prFut = New psmFutlar("530") With {.LX = 5000, .LenSpace = 5000}
            Dim bmp As New Drawing.Bitmap(300, 300)

            t.Draw_futlar(trb, 0, 1, 10, 10, Drawing.Graphics.FromImage(bmp), New Drawing.Point(0, 200), 0, 200, 0, 0, Drawing.Pens.Black, False)

            Dim firstSpacer As Integer = Enumerable.Range(0, 300).First(Function(x) bmp.GetPixel(x, 100).ToArgb() = Drawing.Color.Orange.ToArgb())
            Assert.InRange(firstSpacer, 73, 77)
        Finally
            psm_Global.psm_Vars.psmSettings = keep
        End Try
    End Sub

    <Fact>
    Public Sub A_vertical_drill_step_has_slope_0()
        Dim l As New arrPikets()
        l.Add(New piket(0, 0))
        l.Add(New piket(0, 1))
        Assert.Equal(0.0, l.gnb_GetProcent(1))
    End Sub
End Class
