Imports System.IO
Imports System.Text
Imports obmevel.psm_knl
Imports obmevel.psm_knl.psm_Kernel
Imports Xunit

''' <summary>
''' The kernel's route file job: a route built from plan pickets is split into segments
''' (Trassa.ESKIZ_CALC), written by Trassa.SaveXML as a compressed .PSL (GZip + Base64 of the XML,
''' code page 1251) and read back through Trassa.FromXmlString.
''' </summary>
Public Class RouteFileTests

    ''' <summary>
    ''' Three plan points give two segments: from 0,0 to 30,40 is 50 m, since the square root of 30²
    ''' + 40² is 50, and from 30,40 to 30,100 is 60 m, 110 m in all. ESKIZ_CALC has to run before
    ''' Trubs holds them.
    ''' </summary>
    Private Shared Function NewRoute() As Trassa
        ' plan: 0,0 -> 30,40 (50 m) -> 30,100 (60 m)
        Dim t As Trassa = Routes.NewRoute("Водопровод", 120, 118, 0, 0, 30, 40, 30, 100)
        t.ESKIZ_CALC(True, False)
        Return t
    End Function

    <Fact>
    Public Sub Route_saved_as_PSL_reads_back_with_its_segments()
        Dim t As Trassa = NewRoute()
        Assert.Equal(2, t.Trubs.Count)
        ' Different diameters on the two segments let the round trip show that each value comes
        ' back on its own segment.
        t.Trubs(0).Dia_project = 225
        t.Trubs(1).Dia_project = 160
        ' A Cyrillic well name checks that text survives the code page 1251 write and read.
        t.Trubs(1).AXE.base.Name = "ВК-2"

        ' A fresh folder per run keeps a file left by an earlier run from being read. The Finally
        ' block removes the folder again.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "knl_route_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            ' With True the test expects the .xml name to be replaced by .PSL, and no .xml file to
            ' be left.
            t.SaveXML(Path.Combine(dir, "route.xml"), True)

            Dim psl As String = Path.Combine(dir, "route.PSL")
            Assert.True(File.Exists(psl), "no .PSL written")
            Assert.False(File.Exists(Path.Combine(dir, "route.xml")))
            ' The file is read with the code page it is written in. Finding no "<Trassa" in the
            ' raw text shows it is not stored as plain XML.
            Dim stored As String = File.ReadAllText(psl, Encoding.GetEncoding(1251))
            Assert.DoesNotContain("<Trassa", stored)

            ' from_ZIP turns the stored text back into XML, which must then hold the root element.
            Dim xml As String = TRS_FUNC.from_ZIP(stored)
            Assert.Contains("<Trassa", xml)
            Dim back As Trassa = New Trassa().FromXmlString(xml)
            Assert.NotNull(back)

            Assert.Equal("Водопровод", back.TypeComm)
            Assert.Equal(110.0, back.LEN_PROEKTIONS_PLAN(), 6)
            Assert.Equal(2, back.Trubs.Count)
            ' Each restored segment is checked against its source: doubles to 6 decimals, and the
            ' diameter exactly.
            For i As Integer = 0 To 1
                Dim a As Communic = t.Trubs(i), b As Communic = back.Trubs(i)
                Assert.Equal(a.PlanLen, b.PlanLen, 6)
                Assert.Equal(a.AXE.x, b.AXE.x, 6)
                Assert.Equal(a.AXE.base.x, b.AXE.base.x, 6)
                Assert.Equal(a.AXE.H1.H, b.AXE.H1.H, 6)
                Assert.Equal(a.AXE.base.H1.H, b.AXE.base.H1.H, 6)
                Assert.Equal(a.Dia_project, b.Dia_project)
            Next
            ' These fixed values catch both routes going wrong in the same way, which the pairwise
            ' check above would miss.
            Assert.Equal(50.0, back.Trubs(0).PlanLen, 6)
            Assert.Equal(60.0, back.Trubs(1).PlanLen, 6)
            Assert.Equal(120.0, back.Trubs(0).AXE.H1.H, 6)
            Assert.Equal(118.0, back.Trubs(1).AXE.base.H1.H, 6)
            Assert.Equal("ВК-2", back.Trubs(1).AXE.base.Name)

            ' the kernel's own loader of a cached plan reads the same file
            Dim loaded As Trassa = psm_function_system.psm_Server_Solution_load(psl, True)
            Assert.NotNull(loaded)
            Assert.Equal(2, loaded.Trubs.Count)
            Assert.Equal(160, loaded.Trubs(1).Dia_project)
        Finally
            ' The recursive delete also removes the .PSL when an assertion fails.
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub An_inverted_heat_route_keeps_each_pipe_s_own_section()
        ' The settings global is shared between tests, so it is loaded only when no earlier test
        ' has already set it.
        If psm_Global.psm_Vars.psmSettings Is Nothing Then psm_Global.psm_Vars.psmSettings = psm_function_system.sys_Load_Settings("1")
        Dim t As Trassa = Routes.NewRoute("Теплосеть", 120, 118, 0, 0, 30, 40, 30, 100)
        t.ESKIZ_CALC(True, False)
        t.Trubs(0).prSecSt = New psm_uni_Sec.psm_Universal_Sec With {.Name = "КЛ 60-45"}
        t.Trubs(1).prSecSt = New psm_uni_Sec.psm_Universal_Sec With {.Name = "КЛ 90-60"}
        ' After inversion, the 60 m segment comes first, and each section moves with its pipe.
        t.PipeInvert()
        Assert.Equal(60.0, t.Trubs(0).PlanLen, 6)
        Assert.Equal("КЛ 90-60", t.Trubs(0).prSecSt.Name)
        Assert.Equal("КЛ 60-45", t.Trubs(1).prSecSt.Name)
    End Sub

    <Fact>
    Public Sub An_inverted_route_starts_at_its_old_end_level()
        If psm_Global.psm_Vars.psmSettings Is Nothing Then psm_Global.psm_Vars.psmSettings = psm_function_system.sys_Load_Settings("1")
        Dim t As Trassa = NewRoute()
        ' TrassaPiket.x and .y hold the start and end levels (see Routes.NewRoute), so inversion
        ' turns 120/118 into 118/120.
        t.PipeInvert()
        Assert.Equal(118.0, t.TrassaPiket.x, 6)
        Assert.Equal(120.0, t.TrassaPiket.y, 6)
    End Sub
End Class
