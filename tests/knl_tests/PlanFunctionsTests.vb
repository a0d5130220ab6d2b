Imports obmevel.psm_knl
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_User
Imports Xunit

''' <summary>
''' Plan helpers of psm_User.functions: the casing markers of a gas pipe, the list of
''' horizontal scales offered by the settings, the diameter lists of a pipe catalogue and the
''' material lists of a network type.
''' </summary>
Public Class PlanFunctionsTests

    ''' <summary>
    ''' The route and the pipe share one plan line from (0,0) to (30,40), so the pipe direction is
    ''' the vector (30,40).
    ''' </summary>
    <Fact>
    Public Sub Casing_markers_stand_square_to_a_pipe_running_up_and_to_the_right()
        Dim t As New Trassa(0, 0, functions.MakeLine(New piket(0, 0), New piket(30, 40)))
        t.TypeComm = "Газопровод"
        Dim trb As New Communic(functions.MakeLine(New piket(0, 0, New descrH(100.0, "о.тр.")), New piket(30, 40, New descrH(99.0, "о.тр."))))
        trb.AXE.PlanSegment = functions.MakeLine(New piket(0, 0), New piket(30, 40))
        ' A casing of "530" on a gas-network pipe gives the casing routine something to mark.
        trb.prFut = New psmFutlar("530")
        t.Trubs.Add(trb)
        Dim cmms As New Communics

        functions.psm_peres_add_autoPeresForFutlar(t, cmms, 0)

        ' The test expects exactly two markers for this one pipe.
        Assert.Equal(2, cmms.Count)
        For Each m As Communic In cmms
            ' Each marker runs from (x,y) to base (x,y), and its dot product with (30,40) must be
            ' zero to six decimals. For example, a marker from (0,0) to (-40,30) gives -40*30 +
            ' 30*40 = 0.
            Assert.Equal(0.0, (m.AXE.base.x - m.AXE.x) * 30 + (m.AXE.base.y - m.AXE.y) * 40, 6)
        Next
    End Sub

    <Fact>
    Public Sub Scales_of_the_settings_are_offered_besides_the_standard_ones()
        ' The global settings are swapped for a fresh Settings object and restored in Finally, so
        ' other tests still see the original object.
        Dim keep As Settings = psm_Global.psm_Vars.psmSettings
        Try
            psm_Global.psm_Vars.psmSettings = New Settings()
            psm_Global.psm_Vars.psmSettings.LIST_MX.Add(750)
            Dim s As New List(Of String)

            functions.LOAD_MASX(s)

            ' The standard scales come first in fixed order, and the extra 750 from the settings
            ' is appended at the end rather than sorted into place.
            Assert.Equal({"100", "200", "250", "500", "1000", "2000", "5000", "10000", "750"}, s.ToArray())
        Finally
            psm_Global.psm_Vars.psmSettings = keep
        End Try
    End Sub

    <Fact>
    Public Sub A_full_diameter_list_loaded_twice_leaves_the_catalogue_whole()
        ' GlobalDB_ is global state; it is saved here and restored in Finally.
        Dim keep As psm_db = psm_Global.psm_Vars.GlobalDB_
        Try
            psm_Global.psm_Vars.GlobalDB_ = New psm_db()
            psm_Global.psm_Vars.GlobalDB_.TrbCatalogs = New Sec_Clsses.TrubCtalogs(psm_Global.psm_Vars.GlobalDB_)
            ' One catalogue named "Т" with two entries; both loaders below read from it by that
            ' name.
            psm_Global.psm_Vars.GlobalDB_.TrbCatalogs.Add(New Sec_Clsses.TrubCatalog("Т", New List(Of String) From {"57:3", "76:3.5"}))
            Dim s As New List(Of String)

            functions.LOAD_LIST_TRUB_DIAMETRS_BYCATOLOGNAME(s, "Т", True)
            ' After the second call each entry must still appear once, so repeated loads into the
            ' same list must not duplicate entries.
            functions.LOAD_LIST_TRUB_DIAMETRS_BYCATOLOGNAME(s, "Т", True)

            Assert.Equal({"57:3", "76:3.5"}, s.ToArray())

            ' The second loader must give the same two entries from catalogue "Т", again without
            ' duplicates on a repeated call.
            functions.LOAD_LIST_TELEPHONE_VALLEVO(s, "Т", True)
            functions.LOAD_LIST_TELEPHONE_VALLEVO(s, "Т", True)

            Assert.Equal({"57:3", "76:3.5"}, s.ToArray())
        Finally
            psm_Global.psm_Vars.GlobalDB_ = keep
        End Try
    End Sub

    <Fact>
    Public Sub Materials_of_a_network_without_a_pipe_catalogue_group_leave_the_list_empty()
        Dim keep As psm_db = psm_Global.psm_Vars.GlobalDB_
        ' ActiveSelType is global too, so it is kept alongside the database and restored with it.
        Dim keepType As String = psm_Global.psm_Vars.ActiveSelType
        Try
            psm_Global.psm_Vars.GlobalDB_ = New psm_db()
            ' The water network has only an insulated-pipe group, and the heat network has only a
            ' plain "КАТАЛОГИ ТРУБ" group.
            psm_Global.psm_Vars.GlobalDB_.UsedMaterials = New List(Of Used_Materials) From {
                New Used_Materials(New List(Of GroupeMater) From {New GroupeMater(New List(Of String) From {"ППУ"}, "КАТАЛОГИ ТРУБ В ИЗОЛЯЦИИ")}, "Водопровод"),
                New Used_Materials(New List(Of GroupeMater) From {New GroupeMater(New List(Of String) From {"Сталь"}, "КАТАЛОГИ ТРУБ")}, "Теплосеть")}
            psm_Global.psm_Vars.ActiveSelType = "Водопровод"
            Dim s As New List(Of String)

            functions.LOAD_MATERIAL(s)

            ' The active type is the water network, which has no "КАТАЛОГИ ТРУБ" group, so nothing
            ' is loaded.
            Assert.Empty(s)

            ' the insulated pipes of a heat network, for a section
            functions.LOAD_MATERIAL(s, True)

            Assert.Empty(s)

            ' the same, by network type: the water network's insulated pipes are not the heat network's
            functions.LOAD_MATERIAL(s, "Теплосеть")

            Assert.Empty(s)
        Finally
            psm_Global.psm_Vars.GlobalDB_ = keep
            psm_Global.psm_Vars.ActiveSelType = keepType
        End Try
    End Sub
End Class
