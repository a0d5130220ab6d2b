' Supplies the fixed and settings-driven string lists that fill pickers, and builds route profile
' data. The list loaders read global state from psm_Global.psm_Vars: the active route, the
' settings, the shape libraries and the global database. SetHArcPikets interpolates heights for
' the intermediate pickets between two corner pickets and hands each one to the model. The three
' peres_add_Ascopy_toProfil_* routines each copy a communication, set its profile position from a
' ground line at posX, and pass it to ADD_PERES. ADD_PERES adds a crossing to the route only if
' none already matches it. Most routines swallow exceptions, so a failure leaves a list or
' collection partly filled instead of raising.
Imports System.Windows.Forms

Imports obmevel.psm_knl.psm_Kernel
Imports Kernel = obmevel.psm_knl.psm_Kernel
Imports System.Linq

Namespace psm_User
    Partial Public Class functions

        ''' <summary>
        ''' Replaces the caller's list only when a route is active. If the route is both a GNB route
        ''' and a heating network, the heating-network pair wins because it is assigned last. With
        ''' no active route the list is left as passed in.
        ''' </summary>
        Public Shared Sub LOAD_LIST_SUB_TRASSES(ByRef str As List(Of String))
            If psm_Global.psm_Vars.ActiveTrassa IsNot Nothing Then
                With psm_Global.psm_Vars.ActiveTrassa
                    If .IsGNB Then
                        str = (New Kernel.sValues({"Скважина №1", "Скважина №2"})).List
                    End If
                    If .TypeComm = "Теплосеть" Then
                        str = (New Kernel.sValues({"Теплосеть", "Дренаж"})).List
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' The caller's list is cleared first. If any exception occurs before the catalog's
        ''' diameters are assigned, the caller keeps that emptied list. The branch-diameter lookup
        ''' fills a separate list, and only its first entry becomes the branch's default diameter.
        ''' </summary>
        Public Shared Sub LOAD_LIST_TRUB_DIAMETRS_BYCATOLOGNAME_OTV(ByRef str As List(Of String), catName As String, ByRef otv As Kernel.Troinik_otvetvlenie)
            str.Clear()
            Try
                Dim catTrubs As Sec_Clsses.TrubCatalog = psm_Global.psm_Vars.GlobalDB_.TrbCatalogs.FindByName(catName)
                ' Rebinds the ByRef parameter to the catalog's Dias list instead of adding items
                ' to the cleared list.
                str = catTrubs.Dias
                Dim ppu_listDiams As New List(Of String)
                LOAD_PPU_OTV_DIAMETRS(ppu_listDiams, otv)
                If ppu_listDiams.Count > 0 Then
                    otv.D_otv_list = ppu_listDiams(0)
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Each entry carries the hole count and the outer size "WxH". FindTypeSec matches a
        ''' gabarit against that bracketed size.
        ''' </summary>
        Public Shared Sub LOAD_TYPE_SEC(ByRef str As List(Of String))
            str.Add("4 отв. (310x240)")
            str.Add("4 отв. (600x150)")
            str.Add("6,8 отв. (630x240)")
            str.Add("12 отв. (640x360)")
            str.Add("24 отв. (900x480)")
            str.Add("36 отв. (900x720)")
            str.Add("48 отв. (1180x720)")

        End Sub

        Public Shared Sub LOAD_TYPE_OSN(ByRef str As List(Of String))
            str.Add("бетон")
            str.Add("гравий")
            str.Add("песок")
        End Sub

        Public Shared Sub LOAD_GROUPE_NAME(ByRef str As List(Of String))
            Try
                ' Catalog number 3 of the global catalogs holds the group names.
                Dim groups = psm_Global.psm_Vars.GlobalDB_.GetListGlobalCatalogs(3)

                Dim i As Integer
                ' Step 2 reads only the even indices 0, 2, 4 and so on, so the odd-indexed records
                ' never reach the list.
                For i = 0 To groups.RecordsCatalog.Count - 1 Step 2
                    str.Add(groups.RecordsCatalog(i))
                Next
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Builds "w" &amp; "x" &amp; "h" from the gabarit and tests it against every section type.
        ''' For example, w=600 and h=150 give "600x150", which matches "4 отв. (600x150)". When
        ''' nothing matches, or an exception is swallowed, the function falls through and returns
        ''' the Boolean default False.
        ''' </summary>
        Public Shared Function FindTypeSec(gb As Gabarit) As Boolean
            Dim str As New List(Of String)
            LOAD_TYPE_SEC(str)
            Try
                Dim i As Integer
                For i = 0 To str.Count - 1
                    If psm_function_system.Str_FindSubStr(str(i), gb.w & "x" & gb.h) Then Return True
                Next
            Catch ex As Exception

            End Try
        End Function

        Public Shared Sub LOAD_LEFT_RIGHT(ByRef str As List(Of String))
            str.Add("слева")
            str.Add("справа")
        End Sub

        ''' <summary>
        ''' When with_Not_val is set, a "(не выбрано)" placeholder is added first. Index 0 is then
        ''' the placeholder and the shape names are shifted by one.
        ''' </summary>
        Public Shared Sub LOAD_SHAP_NAME(ByRef str As List(Of String), with_Not_val As Boolean)
            If with_Not_val Then str.Add("(не выбрано)")
            For i As Integer = 0 To psm_Global.psm_Vars.Libs_Shaps.Count - 1
                str.Add(psm_Global.psm_Vars.Libs_Shaps.Item(i).Name)
            Next
        End Sub

        ''' <summary>
        ''' Custom scales from the settings are appended first. The defaults are then inserted at
        ''' index 0, ahead of them and of anything already in the list. Duplicates between the two
        ''' sets are kept. An error while reading the settings still leaves the defaults in place.
        ''' </summary>
        Public Shared Sub LOAD_MASX(ByRef str As List(Of String))
            Dim _default As New List(Of String)({"100", "200", "250", "500", "1000", "2000", "5000", "10000"})
            If psm_Global.psm_Vars.psmSettings IsNot Nothing Then
                Try
                    If psm_Global.psm_Vars.psmSettings.LIST_MX IsNot Nothing Then
                        For Each mx As Integer In psm_Global.psm_Vars.psmSettings.LIST_MX
                            str.Add(mx.ToString)
                        Next
                    End If
                Catch ex As Exception
                End Try
            End If
            str.InsertRange(0, _default)
        End Sub

        Public Shared Sub LOAD_MASY(ByRef str As List(Of String))
            str.Add("50")
            str.Add("100")
            str.Add("200")
            str.Add("500")
            str.Add("1000")
        End Sub

        Public Shared Sub LOAD_INVERT(ByRef str As List(Of String))
            str.Add("Прямое")
            str.Add("Обратное")
        End Sub

        Public Shared Sub LOAD_TYPE_KABEL(ByRef str As List(Of String))
            str.Add("Низкого напряжения (до 110 kB)")
            str.Add("Высокого напряжения")
        End Sub

        Public Shared Sub LOAD_FILTERS(ByRef str As List(Of String))
            str.Add("содержит <Ключевое имя блока>")
            str.Add("в начале <Ключевое имя блока>")
            str.Add("в конце  <Ключевое имя блока>")
            str.Add("равно    <Ключевое имя блока>")
        End Sub

        ''' <summary>
        ''' Scans PHvals in order and takes the first piket closer to p than dist. Because Exit For
        ''' stops at that first hit, it is not necessarily the nearest one. The function returns
        ''' that piket's ID, or "" when none qualifies.
        ''' </summary>
        Public Shared Function Piket_find_HVal(ByRef p As Kernel.piket, ByRef PHvals As arrPikets, AsRed As Boolean, dist As Double) As String

            Dim dis As Double = Double.MaxValue
            Dim Hpk As Kernel.piket = Nothing
            Piket_find_HVal = ""
            Dim ind As Integer = -1

            For i As Integer = 0 To PHvals.Count - 1
                Dim l As Double = p.Len(PHvals(i))
                If l < dis And l < dist Then
                    dis = l
                    Hpk = PHvals(i)
                    Piket_find_HVal = PHvals(i).ID
                    ind = i

                    Exit For
                End If
            Next
            ' On a match, the height is written to the drawing along a leader line from p to the
            ' matched piket. The piket is then removed from PHvals so a later call cannot reuse
            ' it.
            If Hpk IsNot Nothing Then
                p.IDtext1 = Hpk.ID
                psm_acad_Global.ObjAcfNet.acadnet_Piket_UpdateH(p, MakeLine(p, Hpk), Hpk.H1.H, False, Hpk.ID, AsRed)
                PHvals.RemoveByIndex(ind)
            End If

        End Function
        ''' <summary>
        ''' Packs two path lengths into the x and y of a new piket. x is the length from p1 through
        ''' the chain up to item index. y is the length from item index through the rest of the
        ''' chain to p2. For example, with collinear points p1=0, items 10, 20, 30 and p2=40, index
        ''' 1 gives x=10+10=20 and y=10+10=20.
        ''' </summary>
        Public Shared Function getLens(ByVal p1 As Kernel.piket, ByVal p2 As Kernel.piket, p As arrPikets, index As Integer) As Kernel.piket
            Dim l1 As Double = p1.Len(p.Item(0))
            Dim l2 As Double = p2.Len(p.Item(p.Count - 1))

            For i As Integer = 1 To index
                l1 += p.Item(i).Len(p.Item(i - 1))
            Next
            For i As Integer = index To p.Count - 2
                l2 += p.Item(i).Len(p.Item(i + 1))
            Next
            Return New Kernel.piket(l1, l2, Nothing, Nothing, Nothing, Nothing)
        End Function
        Public Function IsDescrHActual() As Boolean
            Return Nothing
        End Function
        ''' <summary>
        ''' высотные отметки начальная и конечная для уголков профиля 
        ''' </summary>
        ''' <param name="p1"></param>
        ''' <param name="p2"></param>
        ''' <param name="p"></param>
        ''' <param name="asRed"></param>
        ''' <remarks></remarks>
        Public Shared Sub SetHArcPikets(ByVal p1 As Kernel.piket, ByVal p2 As Kernel.piket, ByRef p As arrPikets, asRed As Boolean)
            ' A height at or below HErrVAl counts as unset, so an upper mark in that state falls
            ' back to the corner's lower mark H1.
            If p1 Is Nothing Or p2 Is Nothing Then Exit Sub
            If p1.H2 IsNot Nothing Then
                If p1.H2.H <= psm_function_system.HErrVAl Then
                    p1.H2.H = p1.H1.H
                End If
            End If
            If p2.H2 IsNot Nothing Then
                If p2.H2.H <= psm_function_system.HErrVAl Then
                    p2.H2.H = p2.H1.H
                End If
            End If

            Dim hist_val1 As Double()
            Dim hist_val2 As Double()
            Dim s1 As String() = Nothing
            Dim s2 As String() = Nothing

            ' Each corner gets a height list. With both marks it holds [min, max]. A corner
            ' without H2 repeats H1 when the other corner has two marks, and both lists hold one
            ' value when neither corner has H2.
            If p1.H2 IsNot Nothing And p2.H2 IsNot Nothing Then 'есть верх и низ уголка профиля
                Dim HArr1 As Double() = {Math.Min(p1.H1.H, p1.H2.H), Math.Max(p1.H1.H, p1.H2.H)}
                Dim HArr2 As Double() = {Math.Min(p2.H1.H, p2.H2.H), Math.Max(p2.H1.H, p2.H2.H)}
                hist_val1 = HArr1
                hist_val2 = HArr2
            ElseIf p1.H2 IsNot Nothing And p2.H2 Is Nothing Then
                Dim HArr1 As Double() = {Math.Min(p1.H1.H, p1.H2.H), Math.Max(p1.H1.H, p1.H2.H)}
                Dim HArr2 As Double() = {p2.H1.H, p2.H1.H}
                hist_val1 = HArr1
                hist_val2 = HArr2
            ElseIf p1.H2 Is Nothing And p2.H2 IsNot Nothing Then
                Dim HArr1 As Double() = {p1.H1.H, p1.H1.H}
                Dim HArr2 As Double() = {Math.Min(p2.H1.H, p2.H2.H), Math.Max(p2.H1.H, p2.H2.H)}
                hist_val1 = HArr1
                hist_val2 = HArr2
            Else
                Dim HArr1 As Double() = {p1.H1.H}
                Dim HArr2 As Double() = {p2.H1.H}
                hist_val1 = HArr1
                hist_val2 = HArr2
            End If

            ' When H2 equals H1 the corner collapses to a single value. A missing H2 throws here
            ' and is ignored, which leaves the earlier list unchanged.
            Try
                If p1.H1.H = p1.H2.H Then
                    Dim HArr1 As Double() = {p1.H1.H}
                    hist_val1 = HArr1

                End If

            Catch ex As Exception

            End Try
            Try
                If p2.H1.H = p2.H2.H Then
                    Dim HArr2 As Double() = {p2.H1.H}
                    hist_val2 = HArr2
                End If
            Catch ex As Exception

            End Try

            ' Pass k=0 interpolates the lower marks into H1 and pass k=1 the upper marks into H2.
            ' The second pass runs only when the first corner has two values.
            For k As Integer = 0 To hist_val1.Length - 1
                Dim v1 As Double = hist_val1(k)
                ' Clamping k lets a single-valued second corner reuse its only height on the upper
                ' pass.
                Dim v2 As Double = hist_val2(Math.Min(k, hist_val2.Length - 1))
                If p IsNot Nothing Then
                    For i As Integer = 0 To p.Count - 1
                        Dim lens As Kernel.piket = getLens(p1, p2, p, i) ' розподіляємо відстань й нанесеням на неї значення попереднього й нового угыл поля
                        Dim line_val As Kernel.piket = MakeLine(
                             New Kernel.piket(0, 0, New Kernel.descrH(v1, "не определен"), Nothing, Nothing, Nothing),
                             New Kernel.piket(lens.x + lens.y, 0, New Kernel.descrH(v2, "не определен"), Nothing, Nothing, Nothing))

                        Dim pickInLIne As Kernel.piket = New Kernel.piket(lens.x, 0)
                        If k = 0 Then
                            p.Item(i).H1 = New Kernel.descrH(line_val.pGethProfil(pickInLIne).H1.H, "не определен")
                        Else
                            p.Item(i).H2 = New Kernel.descrH(line_val.pGethProfil(pickInLIne).H1.H, "не определен")
                        End If
                        ' The value is formatted to two decimals with a dot separator, whatever
                        ' the culture's decimal sign. The text is stored in s1 or s2 for later
                        ' parsing.
                        Dim strV As String = Replace(Format(p.Item(i).H1.H, "###.00"), ",", ".")
                        If k = 1 Then strV = Replace(Format(p.Item(i).H2.H, "###.00"), ",", ".")

                        If k = 0 Then
                            ReDim Preserve s1(i)
                            s1(i) = strV
                        Else
                            ReDim Preserve s2(i)
                            s2(i) = strV
                        End If
                    Next
                End If
            Next

            ' IIf evaluates both global collections and picks the red-line pikets or the survey
            ' pikets by asRed.
            Dim spik As arrPikets = IIf(asRed, psm_Global.psm_Vars.RedPiketsAll, psm_Global.psm_Vars.mggtPiketsAll)
            If spik Is Nothing Then Exit Sub

            If p Is Nothing Then Exit Sub
            'вставка высотных отметок в существующие пикеты 
            For i As Integer = 0 To p.Count - 1
                Dim hbeg As Double = psm_function_system.HErrVAl
                Dim hEnd As Double = psm_function_system.HErrVAl
                Try
                    ' s1 or s2 may be Nothing or too short when a pass never ran. The resulting
                    ' exception is swallowed and the height stays at HErrVAl.
                    Call psm_function_system.StdVal_SetHval(s1(i), hbeg)
                Catch ex As Exception
                End Try
                Try
                    Call psm_function_system.StdVal_SetHval(s2(i), hEnd)
                Catch ex As Exception
                End Try

                If p(i) Is Nothing Then Continue For
                Call psm_acad_Global.ObjAcCmd.COMM_PIKET_ADD_MODEL(spik, p(i), hbeg, hEnd, asRed, 0, True)
            Next
        End Sub

        ''' <summary>
        ''' Returns the trimmed dictionary value of the first CNames entry that Str_FindSubStr
        ''' matches against the layer name. When none matches, the layer name itself is returned.
        ''' </summary>
        Public Shared Function Set_comm_Name_ByLaeyr(L As String) As String
            For j As Integer = 0 To psm_Global.psm_Vars.psmSettings.CNames.Count - 1
                If psm_function_system.Str_FindSubStr(psm_Global.psm_Vars.psmSettings.CNames.Item(j), L) Then
                    Return Trim(psm_Global.psm_Vars.psmSettings.CNames.getDict(j).Value)
                End If
            Next
            Return L
        End Function
        Public Shared Sub ADD_PERES(ByRef trs As Kernel.Trassa, ByRef AddperCmm As Kernel.Communic, XProfilK As Double,
                                    MasterLine As Kernel.piket,
                                    _CrossPnt As Kernel.piket)
            ' A projected communication is keyed by its route's axis ID instead of its own axis
            ' ID. An empty key means nothing is added.
            Dim sID As String = AddperCmm.AXE.ID
            Dim prj As Boolean = AddperCmm.IsProject
            If prj = True Then sID = AddperCmm.MyTrassa.AXE.ID

            If sID = "" Then Exit Sub

            Dim OldperesCmm As Kernel.Communics = trs.Pereses.FindByHandelIDs(sID, prj, trs.AXE.ID)

            If OldperesCmm Is Nothing Then
                ' The segment keeps the master line's x, y and base. The plan point takes x and y
                ' from the crossing point, and its z from the profile height.
                AddperCmm.MyCrossSigment = New Kernel.piket(MasterLine.x, MasterLine.y, Nothing, Nothing, MasterLine.base)
                AddperCmm.CrossPik = _CrossPnt
                AddperCmm.CrossPlan = New Kernel.Point3d(_CrossPnt.x, _CrossPnt.y, AddperCmm.ProfPos.H1.H)
                trs.Pereses.Add(AddperCmm)
            Else
                ' Counts existing crossings at the same profile station (within 0.0001), the same
                ' height rounded to two decimals, and the same diameter. For example, 101.234 and
                ' 101.2349 both round to 101.23 and count as duplicates. The new crossing is added
                ' only when the count is zero.
                Dim cnt_cmm As Integer = 0
                For Each pers As Kernel.Communic In OldperesCmm
                    Dim X_dist As Double = Math.Abs(pers.ProfPos.x - XProfilK)
                    If X_dist < 0.0001 Then

                        Dim H_dist As Double = Math.Abs(Math.Round(pers.ProfPos.H1.H, 2) - Math.Round(AddperCmm.ProfPos.H1.H, 2))

                        If H_dist = 0 Then
                            If pers.Dia_peres = AddperCmm.Dia_peres Then
                                cnt_cmm += 1
                            End If
                        End If
                    End If


                Next
                If cnt_cmm = 0 Then
                    AddperCmm.MyCrossSigment = New Kernel.piket(MasterLine.x, MasterLine.y, Nothing, Nothing, MasterLine.base)
                    AddperCmm.CrossPik = _CrossPnt
                    AddperCmm.CrossPlan = New Kernel.Point3d(_CrossPnt.x, _CrossPnt.y, AddperCmm.ProfPos.H1.H)
                    trs.Pereses.Add(AddperCmm)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Places a copy of a cable on the profile at posX. Its lower mark is the ground height
        ''' minus the cover depth Zal. For example, ground 150.00 with Zal "0.7" gives 149.30. A
        ''' projected cable measures from the red line when one is given.
        ''' </summary>
        Public Shared Sub peres_add_Ascopy_toProfil_forKabel(RelLine As Kernel.piket,
                                                             comm As Kernel.Communic,
                                                             posX As Kernel.piket,
                                                             RedLine As Kernel.piket,
                                                             MasterLine As Kernel.piket,
                                                             PlanModel As piket,
                                                             cPnt As piket,
                                                             trs As Kernel.Trassa,
                                                             Optional ang As Double = -1)
            Try
                Dim c As Kernel.Communic = comm.Copy
                Dim pExist As Kernel.piket = RelLine.pGethProfil(posX)
                If comm.CStatus = psm_constants.CStatus.Проектируемая Then
                    Try
                        If RedLine IsNot Nothing Then pExist = RedLine.pGethProfil(posX)
                    Catch ex As Exception

                    End Try
                End If

                c.ProfPos = New Kernel.piket(posX.x, pExist.H1.H, New Kernel.descrH(pExist.H1.H - psm_function_system._CDBL(comm.Zal), ""))
                c.MyTrassa = comm.MyTrassa
                c.AngCross = ang

                ADD_PERES(trs, c, c.ProfPos.x, MasterLine, cPnt)
            Catch ex As Exception
                ' Unlike the pipe and rectangle variants, any error here is reported to the user
                ' in a message box.
                psm_function_system.psm_Msg_Box("Ошибка в функции peres_add_Ascopy_toProfil_forKabel: " & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "ПС Профиль")
            End Try
        End Sub

        ''' <summary>
        ''' Places a copy of a pipe on the profile at posX, copying casing, comment, beam and
        ''' distance data onto the copy. The crossing keeps the source pipe in MyTrbProfil. Any
        ''' exception, including a Nothing ground piket, aborts silently without adding the
        ''' crossing.
        ''' </summary>
        Public Shared Sub peres_add_Ascopy_toProfil_forTruba(RelLine As Kernel.piket,
                                                             comm As Kernel.Communic,
                                                             posX As Kernel.piket,
                                                             pTruba As Kernel.piket,
                                                             ang As Double,
                                                             trs As Kernel.Trassa,
                                                             MasterLine As Kernel.piket,
                                                             PlanModel As piket,
                                                             cPnt As piket,
                                                             RedLine As Kernel.piket,
                                                             Optional isFut As Boolean = True)
            Try
                Dim c As Kernel.Communic = comm.Copy

                If c Is Nothing Then Exit Sub
                c.autoFutlar = comm.autoFutlar
                c.autoComment = comm.autoComment
                c.sw = comm.sw
                c.MyTrbProfil = comm


                ' Clears the source pipe's beam data itself, not just the copy's, before the copy
                ' takes it.
                If comm.AutoCalcBeam = "Нет" Then comm.psmDataBeam = "" ' на пересечении не было очищения
                c.psmDataBeam = comm.psmDataBeam

                Dim ExStr As Kernel.piket = Nothing
                Dim strType As String = "o.тр"

                ' The mark type defaults to "o.тр". It takes the axis's own type when the axis and
                ' its base share one.
                If comm.AXE.H1.type = comm.AXE.base.H1.type Then strType = comm.AXE.H1.type
                c.MyTrassa = comm.MyTrassa

                Try
                    If isFut Then c.prFut = comm.prFut Else c.prFut = Nothing
                Catch ex As Exception
                End Try

                c.sDists = comm.sDists

                Dim prj As Boolean = c.IsProject
                ' A project pipe treated as existing measures from the red line. Otherwise the
                ' existing ground line is used.
                If c.IsProject_As_exist = True And RedLine IsNot Nothing Then
                    If RedLine IsNot Nothing Then ExStr = RedLine.pGethProfil(posX)
                Else
                    If RelLine IsNot Nothing Then ExStr = RelLine.pGethProfil(posX)
                End If
                ' For a non-project pipe with a depth, the bottom mark is ground minus depth minus
                ' half the diameter, with the diameter divided by 2000 (half, scaled by 1000). For
                ' example, 150 − 1.5 − 500/2000 gives 148.25. This overwrites pTruba's height in
                ' the caller's piket.
                If c._Zal <> 0 And Not prj Then
                    Try

                        Dim newH As Double = ExStr.H1.H

                        Dim dia As Double = c.maxDia_peres / 2000
                        pTruba.H1.H = newH - c._Zal - dia
                        strType = "в.тр."
                    Catch ex As Exception

                    End Try

                End If

                c.ProfPos = New Kernel.piket(posX.x, ExStr.H1.H, New Kernel.descrH(pTruba.H1.H, strType))
                ' The crossing angle is stored only when it exceeds one degree (π/180 rad) and the
                ' settings draw sections at the real angle.
                If Math.Abs(ang) > Math.PI / 180 And psm_Global.psm_Vars.psmSettings.Oforml_SecDarwMode = "под реальным углом" Then

                    c.AngCross = Math.Abs(ang)
                End If
                ADD_PERES(trs, c, c.ProfPos.x, MasterLine, cPnt)
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Same placement as the pipe variant, but without depth or red-line handling. The height
        ''' always comes from pTruba, the ground from RelLine, and the angle is stored
        ''' unconditionally.
        ''' </summary>
        Public Shared Sub peres_add_Ascopy_toProfil_forRect(RelLine As Kernel.piket,
                                                             comm As Kernel.Communic,
                                                             posX As Kernel.piket,
                                                             pTruba As Kernel.piket,
                                                             MasterLine As Kernel.piket,
                                                             PlanModel As piket,
                                                             cPnt As piket,
                                                            ang As Double, trs As Kernel.Trassa)
            Try
                Dim c As Kernel.Communic = comm.Copy
                If c Is Nothing Then Exit Sub
                c.autoFutlar = comm.autoFutlar
                c.autoComment = comm.autoComment
                Dim ExStr As Kernel.piket = RelLine.pGethProfil(posX)
                Dim strType As String = "o.тр"

                If comm.AXE.H1.type = comm.AXE.base.H1.type Then strType = comm.AXE.H1.type
                c.MyTrassa = comm.MyTrassa
                c.ProfPos = New Kernel.piket(posX.x, ExStr.H1.H, New Kernel.descrH(pTruba.H1.H, strType))
                c.AngCross = ang
                ADD_PERES(trs, c, c.ProfPos.x, MasterLine, cPnt)
            Catch ex As Exception
            End Try
        End Sub

    End Class

End Namespace
