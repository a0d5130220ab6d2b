' Rebuilds and edits the profile segments held in Trubs for this route. ESKIZ_CALC first snapshots
' every existing segment into ResultTrubs and clears Trubs. It then walks the plan axis AXE
' segment by segment, building a new Communic for each one. Analize_Trubs_Coord matches each new
' plan segment to an old one, so that its heights and settings carry over; unmatched segments get
' defaults. ESKIZ_LOCAL_EDIT regrades a run of existing segments along a straight line. The left
' and right height-change handlers are attached to every rebuilt segment. The buffer methods turn
' segments into strings and copy selected fields back into a segment by index.
Imports obmevel.psm_knl.psm_User

Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_function_system
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_uni_Sec

Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase

    ''' <summary>
    ''' Regrades segments ind1 through ind2 so that their heights follow one straight line. The line
    ''' runs from the start of segment ind1 to the end of segment ind2, each lifted by that
    ''' segment's SelectSWmetrs. Both indexes must be valid in Trubs, with ind1 not greater than
    ''' ind2. The start of ind1 and the end of ind2 are only read, so they anchor the line. Locked
    ''' segments (isLock) keep their heights in the first two passes. With shel set, the third pass
    ''' overrides joint heights for every segment, locked ones included.
    ''' </summary>
    Sub ESKIZ_LOCAL_EDIT(ind1 As Integer, ind2 As Integer, shel As Boolean)

        With Trubs

            Dim pk1 As New piket(.Item(ind1).AXE.x, 0, New descrH(.Item(ind1).AXE.H1.H + .Item(ind1).SelectSWmetrs, "не определен"), Nothing, Nothing, Nothing, "", False)
            Dim pk2 As New piket(.Item(ind2).AXE.base.x, 0, New descrH(.Item(ind2).AXE.base.H1.H + .Item(ind2).SelectSWmetrs, "не определен"), Nothing, Nothing, Nothing, "", False)

            ' The two single points are joined into a two-point line. pGetCurrentH then
            ' interpolates a height at any x between them.
            Dim new_Profil_from_pk1_pk2 As piket = functions.MakeLine(pk1, pk2)

            ' The first pass sets segment ends from the line at each end's x. When IsSamotek is
            ' true, the SelectSWmetrs offset is taken back off. Example: line height 100.02 and
            ' SelectSWmetrs 0.02 give an end height of 100.00.
            For i = ind1 To ind2 - 1
                Dim pk As piket = new_Profil_from_pk1_pk2.pGetCurrentH(.Item(i).AXE.base.x, False)
                If Not .Item(i).isLock Then
                    If IsSamotek(False) Then
                        .Item(i).AXE.base.H1.H = pk.H1.H - .Item(i).SelectSWmetrs
                    Else
                        .Item(i).AXE.base.H1.H = pk.H1.H
                    End If
                End If
            Next

            ' The second pass makes each start height follow from the previous segment's end
            ' height, so the joints stay continuous. When IsSamotek is true, the start is shifted
            ' by the change in SelectSWmetrs. Example: previous end 100.0, previous value 0.010
            ' and this value 0.015 give 100.0 - 0.005 = 99.995.
            For i = ind1 + 1 To ind2
                If Not .Item(i).isLock Then
                    If IsSamotek(False) Then
                        .Item(i).AXE.H1.H = .Item(i - 1).AXE.base.H1.H - (.Item(i).SelectSWmetrs - .Item(i - 1).SelectSWmetrs)
                    Else
                        .Item(i).AXE.H1.H = .Item(i - 1).AXE.base.H1.H
                    End If
                End If
            Next

            ' Runs only when shel is set and IsSamotek is true. It replaces the start heights from
            ' the second pass with the previous end plus the change in inner size and in
            ' SelectSWmetrs between the two segments.
            If IsSamotek(False) And shel Then
                For i = ind1 + 1 To ind2
                    ' Inner size is GetProjectDia minus twice SelectSWmetrs. Example: 0.5 - 2 *
                    ' 0.02 = 0.46.
                    Dim DiaT1 As Double = .Item(i - 1).GetProjectDia(False) - 2 * .Item(i - 1).SelectSWmetrs
                    Dim DiaT As Double = .Item(i).GetProjectDia(False) - 2 * .Item(i).SelectSWmetrs

                    Dim shT1 As Double = .Item(i - 1).SelectSWmetrs
                    Dim shT As Double = .Item(i).SelectSWmetrs

                    Dim delta_shell As Double = shT1 - shT
                    Dim delta_DiaT As Double = DiaT1 - DiaT

                    ' Example: DiaT1 0.46 and DiaT 0.37 give 0.09. shT1 0.02 and shT 0.015 give
                    ' 0.005. A previous end of 100.0 then gives a start of 100.095.
                    .Item(i).AXE.H1.H = .Item(i - 1).AXE.base.H1.H + delta_DiaT + delta_shell

                Next
            End If

        End With
    End Sub

    ''' <summary>
    ''' Rebuilds Trubs from the plan axis. defaultH takes every height from the main two-point line
    ''' and leaves the other settings at their defaults. CorrectH runs the height correction
    ''' afterwards. gnbAuto is passed only to GNB_CALC. asPOS, when Trubs is empty, builds bare
    ''' segments straight from AXE.
    ''' </summary>
    Sub ESKIZ_CALC(defaultH As Boolean, CorrectH As Boolean, Optional gnbAuto As Boolean = False, Optional asPOS As Boolean = False)
        ' Holds the snapshot of the segments as they were before the rebuild. The matching step
        ' reads from it.
        Dim ResultTrubs As New Communics

        ' Without Fmain_, the project record is loaded and any failure is swallowed. With Fmain_,
        ' it is loaded only when FromExeLoad is false.
        If psm_acad_Global.Fmain_ Is Nothing Then
            Try
                ObjAcfNet.acadnet_Project_XRec_Load(Me)
            Catch ex As Exception
            End Try
        Else
            If Not psm_acad_Global.Fmain_.FromExeLoad Then
                ObjAcfNet.acadnet_Project_XRec_Load(Me)
            End If
        End If

        ' The IsGNB case and the "Метрополитен" type go to their own calculations, and nothing
        ' below runs for them.
        If Me.IsGNB Then
            GNB_CALC(-1, gnbAuto)
        ElseIf Me.TypeComm = "Метрополитен" Then
            MET_CALC(-1)
        Else
            ' Each AXE vertex joined to its base becomes one segment, with nothing else filled in.
            ' The walk stops at the first vertex without a base, or at any exception.
            If (Trubs.Count = 0) And (asPOS = True) Then
                AXE.Reset()
                While AXE.MoveNext
                    Try
                        Dim newTrb As New Communic
                        If AXE.Current.base Is Nothing Then
                            Exit While
                        End If

                        newTrb.AXE = psm_User.functions.MakeLine(AXE.Current, AXE.Current.base)
                        Trubs.Add(newTrb)
                    Catch ex As Exception
                        Exit While
                    End Try
                End While
            Else
                ' Copies each segment and then sets the listed fields from the original one by
                ' one. When Copy returns Nothing, a message is shown and that segment is left out
                ' of ResultTrubs. Its settings then cannot be matched during the rebuild.
                For i = 0 To Trubs.Count - 1
                    Dim xxXX As Communic = Trubs.Item(i).Copy
                    If xxXX Is Nothing Then
                        psm_Msg_Box("Данные участка проект. сети №" & (i + 1).ToString & " не загрузились.", MsgBoxStyle.OkOnly, "ПС Профиль")
                    Else
                        xxXX.AutoCalcBeam = Trubs.Item(i).AutoCalcBeam
                        xxXX.psmDataBeam = Trubs.Item(i).psmDataBeam
                        xxXX.tDibega = Trubs.Item(i).tDibega
                        xxXX.Bassein_ID = Trubs.Item(i).Bassein_ID

                        xxXX.AsBorderLotok = Trubs.Item(i).AsBorderLotok

                        ' IndexColl is set to the old position and MyTrassa to this route, so the
                        ' snapshot entry refers back here.
                        xxXX.IndexColl = i
                        xxXX.MyTrassa = Me

                        xxXX.LV_Trb = Trubs.Item(i).LV_Trb
                        xxXX.RV_Trb = Trubs.Item(i).RV_Trb

                        xxXX.LColVis = Trubs.Item(i).LColVis
                        xxXX.RColVis = Trubs.Item(i).RColVis

                        xxXX.prFut = Trubs.Item(i).prFut
                        xxXX.prOboyma = Trubs.Item(i).prOboyma

                        xxXX.IsKamera = Trubs.Item(i).IsKamera

                        xxXX.dtColLeft = Trubs.Item(i).dtColLeft

                        xxXX.dtColRight = Trubs.Item(i).dtColRight

                        xxXX.Tel_Exist_HCount = Trubs.Item(i).Tel_Exist_HCount
                        xxXX.Tel_Proj_HCount = Trubs.Item(i).Tel_Proj_HCount

                        xxXX.tel_Count_trub_gorizontal = Trubs.Item(i).tel_Count_trub_gorizontal
                        xxXX.tel_Count_trub_ALL = Trubs.Item(i).tel_Count_trub_ALL

                        xxXX.TrbControl = Trubs.Item(i).TrbControl
                        xxXX.AXE.Name = Trubs.Item(i).AXE.Name
                        xxXX.AXE.base.Name = Trubs.Item(i).AXE.base.Name

                        xxXX.AXE.NameHar = Trubs.Item(i).AXE.NameHar
                        xxXX.AXE.base.NameHar = Trubs.Item(i).AXE.base.NameHar

                        xxXX.Podsypka = Trubs.Item(i).Podsypka
                        xxXX.Betonka = Trubs.Item(i).Betonka

                        xxXX.isLock = Trubs.Item(i).isLock

                        xxXX.pos_width_trashei = Trubs.Item(i).pos_width_trashei
                        xxXX.pos_Ugol_otkosa = Trubs.Item(i).pos_Ugol_otkosa

                        xxXX.DHLeft = Trubs(i).DHLeft
                        xxXX.DHRight = Trubs(i).DHRight
                        xxXX.IDObjPlan_elemVallevo = Trubs.Item(i).IDObjPlan_elemVallevo

                        xxXX.sDists = Trubs.Item(i).sDists

                        ' Plita and TpIzo are loaded from the original segment before they are
                        ' assigned. A failed load is ignored and the object is still assigned.
                        Try
                            Trubs.Item(i).Plita.LoadPX12(Trubs.Item(i))
                        Catch ex As Exception
                        End Try
                        xxXX.Plita = Trubs.Item(i).Plita
                        Try
                            Trubs.Item(i).TpIzo.LoadPX12(Trubs.Item(i))
                        Catch ex As Exception
                        End Try
                        xxXX.TpIzo = Trubs.Item(i).TpIzo

                        xxXX.TrbTypeProkl = Trubs(i).TrbTypeProkl

                        xxXX.L_SelectZemValForVallevo = Trubs(i).L_SelectZemValForVallevo
                        xxXX.R_SelectZemValForVallevo = Trubs(i).R_SelectZemValForVallevo

                        xxXX.trb_Kran_PPU = Trubs(i).trb_Kran_PPU
                        xxXX.TEL_H_BLOCK = Trubs.Item(i).TEL_H_BLOCK
                        xxXX.TEL_H_BLOCK_ZAZOR = Trubs.Item(i).TEL_H_BLOCK_ZAZOR
                        xxXX.wTrb = Trubs.Item(i).wTrb
                        xxXX.wSDR = Trubs.Item(i).wSDR
                        xxXX.kanalAXE = Trubs.Item(i).kanalAXE

                        xxXX.K_FREEZE_ = Trubs.Item(i).K_FREEZE_
                        xxXX.sw = Trubs.Item(i).sw

                        xxXX.Mater = Trubs.Item(i).Mater
                        xxXX.ShowPipe = Trubs.Item(i).ShowPipe

                        xxXX.HPriv = Trubs.Item(i).HPriv

                        xxXX.Presentation_Dia = Trubs.Item(i).Presentation_Dia

                        xxXX.TrbMethodProkl = Trubs.Item(i).TrbMethodProkl
                        xxXX.TrbTypeUkl = Trubs(i).TrbTypeUkl
                        xxXX.TrbTypeProkl = Trubs(i).TrbTypeProkl
                        ResultTrubs.Add(xxXX)
                    End If
                Next


                ' From here on, Trubs is filled only by the loop below. Settings from the old
                ' segments survive only through ResultTrubs.
                Trubs.Clear()
                ' The plan axis is turned into profile distances. Its segments are walked in step
                ' with AXE, and their x positions are used to read main-line heights.
                Dim new_colector_profil As piket = Me.AXE.PlanToProfil(ms, 0, Nothing, Nothing, Nothing, 0)

                ' Builds a two-point line from the profile start at height TrassaPiket.x to the
                ' profile end at height TrassaPiket.y. Example: x = 100, y = 98 and a length of
                ' 200 give 99.5 at distance 50.
                Dim trassa_colector_prof_Hmain As New piket(new_colector_profil.x, 0, New descrH(Me.TrassaPiket.x, "не определен"), Nothing, Nothing, Nothing, "", False)
                trassa_colector_prof_Hmain.Add(New piket(new_colector_profil.Lastbase.x, 0, New descrH(Me.TrassaPiket.y, "не определен"), Nothing, Nothing, Nothing, "", False))
                AXE.Reset()

                ' PlanLen adds up plan segment lengths, so each new segment starts where the
                ' previous one ended on the profile.
                Dim PlanLen As Double = 0
                Dim AutoKand As String = ""
                ' AutoKand collects text of the form "index: start:end" for each segment. CountSec
                ' counts the finished iterations.
                Dim CountSec As Integer = 0
                ' The only way out of this loop is through the Catch. The walk ends at the first
                ' exception thrown by any step of an iteration, and Trubs keeps the segments
                ' finished before it.
                While True
                    Try
                        'если нет входных данных, то берем из Главного проф. для центра трубы
                        new_colector_profil.MoveNext()
                        AXE.MoveNext()

                        Dim BASSEIN_ID As String = ""

                        Dim NewTrb As New Communic
                        NewTrb.acadColor = 3
                        Dim seg As piket = AXE.GetCurrentSegment


                        ' Example: plan segments 30 and 20 long give profile spans 0 to 30 and 30
                        ' to 50.
                        NewTrb.PlanLen = AXE.GetCurrentSegment.Len(Nothing)


                        Dim NewTrubProfil As piket = psm_User.functions.MakeLine(AXE.Current, AXE.Current.base)


                        ' Both ends start at HErrVAl until a height is chosen below.
                        Dim PLAN_LINE_left As New piket(PlanLen, 0, New descrH(HErrVAl, "не определен"), Nothing, Nothing, Nothing, "", False)
                        PlanLen += NewTrb.PlanLen
                        Dim PLAN_LINE_Right As New piket(PlanLen, 0, New descrH(HErrVAl, "не определен"), Nothing, Nothing, Nothing, "", False)

                        Dim NewSt As psm_uni_Sec.psm_Universal_Sec = Nothing
                        Dim NewEn As psm_uni_Sec.psm_Universal_Sec = Nothing

                        Dim gnb_NewL As Communic = Nothing
                        Dim gnb_NewR As Communic = Nothing
                        Dim Plita As Plit = Nothing
                        Dim TpIzo As TeploIzo = Nothing

                        Dim LColVis As Boolean = False
                        Dim RColVis As Boolean = False

                        ' The values from here down are the defaults kept by an unmatched segment.
                        ' With defaultH set or an empty snapshot, every new segment keeps them,
                        ' except Dia and Mater, which are set below.
                        Dim Dia As Integer = Me.GlobalDia
                        Dim sw As Double = 0
                        Dim Mater As String = ""

                        Dim TEL_H_BLOCK As Integer = 90
                        Dim TEL_H_BLOCK_ZAZOR As Integer = 50

                        ' A result of -1 means no match. Any other result is used as an index into
                        ' ResultTrubs. The third argument comes from searching SolutionName for
                        ' "050".
                        Dim PlanIndex As Integer = Analize_Trubs_Coord(NewTrubProfil, ResultTrubs, psm_function_system.Str_FindSubStr(SolutionName, "050", True, 0))
                        AutoKand = AutoKand & PlanIndex & ": "
                        Dim NEW_prFut As psmFutlar = Nothing
                        Dim NEW_prOboyma As psmFutlar = Nothing
                        Dim NEW_IsKamera As Boolean = False
                        Dim New_AXE_H2 As descrH = Nothing

                        Dim NEW_dtColLeft As DataColdec = Nothing
                        Dim NEW_dtColRight As DataColdec = Nothing

                        Dim NEW_Tel_Exist_HCount As Integer = 0
                        Dim NEW_Tel_Proj_HCount As Integer = 0
                        Dim NEW_TrbControl As ControlTruba = Nothing
                        Dim NEW_Kran As ControlTruba = Nothing

                        Dim NewAxeName As String = ""
                        Dim NewAxeNameB As String = ""

                        Dim NEW_Podsypka As Integer = 0
                        Dim NEW_Betonka As Integer = 0

                        Dim NewLock As Boolean = False
                        Dim NEW_TrbTypeProkl As String = ""

                        Dim NEW_L_SelectZemValForVallevo As Double = HErrVAl()
                        Dim NEW_R_SelectZemValForVallevo As Double = HErrVAl()

                        Dim NEW_trb_Kran_PPU As Kran_PPU = Nothing
                        Dim NEW_tel_Count_trub_gorizontal As Integer = 1
                        Dim NEW_tel_Count_trub_ALL As Integer = 1

                        Dim NEW_pos_width_trashei As Integer = 0
                        Dim NEW_pos_Ugol_otkosa As Integer = 0

                        Dim NEW_DHLeft As Double = 0
                        Dim NEW_DHRight As Double = 0

                        Dim NEW_SWmetrs As Double = 0
                        Dim NEW_wSDR_ As Double = 0
                        Dim NEW_kanalAXE As piket = Nothing
                        Dim NEW_K_FREEZE_ As Integer = 0
                        Dim NEW_IDObjPlan_elemVallevo As String = ""

                        Dim NEW_sDists As String = ""
                        Dim NEW_ShowPipe As Boolean = True

                        Dim NEW_HPriv As Double = 0.3

                        Dim NewNameHar As String = "!"
                        Dim NewNameHarB As String = "!"
                        Dim NEW_Presentation_Dia As String = ""
                        Dim NEW_AsBorderLotok As String = "Да"
                        Dim NEW_TDIBEGA As Double
                        Dim NEW_AutoCalcBeam As String = "Нет"
                        Dim NewIDpsmDataBeam As String = ""
                        Dim NewIDTrbMethodProkl As String = ""

                        Dim NewIDTrbTypeUkl As String = ""
                        Dim NewIDTypeProkl As String = ""
                        ' In default mode, both end heights are read from the main line at this
                        ' segment's profile start x and end x.
                        If ResultTrubs.Count = 0 Or defaultH = True Then
                            PLAN_LINE_left.H1 = trassa_colector_prof_Hmain.pGetCurrentH(new_colector_profil.Current.x, False).H1
                            PLAN_LINE_Right.H1 = trassa_colector_prof_Hmain.pGetCurrentH(new_colector_profil.Current.base.x, False).H1

                        Else


                            ' An unmatched segment gets colour 1 instead of 3 and prdefSec at both
                            ' ends. When IsSamotek is true, both column flags are also turned on.
                            If PlanIndex = -1 Then
                                NewTrb.acadColor = 1
                                NewSt = Me.prdefSec
                                NewEn = Me.prdefSec
                                If IsSamotek(False) Then
                                    LColVis = True
                                    RColVis = True
                                End If
                            Else
                                ' A matched segment takes its end heights, sections, names and all
                                ' its other settings from the old segment.
                                NEW_Presentation_Dia = CStr(ResultTrubs.Item(PlanIndex).Presentation_Dia)
                                NewNameHar = ResultTrubs.Item(PlanIndex).AXE.NameHar
                                NewNameHarB = ResultTrubs.Item(PlanIndex).AXE.base.NameHar

                                PLAN_LINE_left.H1 = ResultTrubs.Item(PlanIndex).AXE.H1
                                PLAN_LINE_Right.H1 = ResultTrubs.Item(PlanIndex).AXE.base.H1

                                NewSt = ResultTrubs.Item(PlanIndex).prSecSt
                                NewEn = ResultTrubs.Item(PlanIndex).prSecEn
                                ' Missing section names are skipped, so AutoKand may hold only
                                ' part of an entry.
                                Try
                                    AutoKand = AutoKand & NewSt.Name & ":"
                                Catch ex As Exception
                                End Try
                                Try
                                    AutoKand &= NewEn.Name
                                Catch ex As Exception
                                End Try
                                AutoKand &= vbCrLf

                                gnb_NewL = ResultTrubs.Item(PlanIndex).LV_Trb
                                gnb_NewR = ResultTrubs.Item(PlanIndex).RV_Trb
                                Plita = ResultTrubs.Item(PlanIndex).Plita
                                TpIzo = ResultTrubs.Item(PlanIndex).TpIzo
                                LColVis = ResultTrubs.Item(PlanIndex).LColVis
                                RColVis = ResultTrubs.Item(PlanIndex).RColVis

                                Try
                                    NEW_prFut = ResultTrubs.Item(PlanIndex).prFut
                                Catch ex As Exception
                                End Try
                                Try
                                    NEW_prOboyma = ResultTrubs.Item(PlanIndex).prOboyma
                                Catch ex As Exception
                                End Try
                                NEW_IsKamera = ResultTrubs.Item(PlanIndex).IsKamera

                                New_AXE_H2 = ResultTrubs.Item(PlanIndex).AXE.H2

                                NEW_dtColLeft = ResultTrubs.Item(PlanIndex).dtColLeft
                                NEW_dtColRight = ResultTrubs.Item(PlanIndex).dtColRight
                                NEW_Tel_Exist_HCount = ResultTrubs.Item(PlanIndex).Tel_Exist_HCount
                                NEW_Tel_Proj_HCount = ResultTrubs.Item(PlanIndex).Tel_Proj_HCount
                                NEW_tel_Count_trub_gorizontal = ResultTrubs.Item(PlanIndex).tel_Count_trub_gorizontal
                                NEW_tel_Count_trub_ALL = ResultTrubs.Item(PlanIndex).tel_Count_trub_ALL

                                NEW_TrbControl = ResultTrubs.Item(PlanIndex).TrbControl
                                NEW_Kran = ResultTrubs.Item(PlanIndex).Kran

                                NewAxeName = ResultTrubs.Item(PlanIndex).AXE.Name
                                NewAxeNameB = ResultTrubs.Item(PlanIndex).AXE.base.Name


                                NEW_Podsypka = ResultTrubs.Item(PlanIndex).Podsypka
                                NEW_Betonka = ResultTrubs.Item(PlanIndex).Betonka
                                NewLock = ResultTrubs.Item(PlanIndex).isLock
                                NEW_TrbTypeProkl = ResultTrubs.Item(PlanIndex).TrbTypeProkl
                                NEW_L_SelectZemValForVallevo = ResultTrubs.Item(PlanIndex).L_SelectZemValForVallevo
                                NEW_R_SelectZemValForVallevo = ResultTrubs.Item(PlanIndex).R_SelectZemValForVallevo

                                NEW_trb_Kran_PPU = ResultTrubs.Item(PlanIndex).trb_Kran_PPU
                                TEL_H_BLOCK = ResultTrubs.Item(PlanIndex).TEL_H_BLOCK
                                TEL_H_BLOCK_ZAZOR = ResultTrubs.Item(PlanIndex).TEL_H_BLOCK_ZAZOR

                                NEW_pos_width_trashei = ResultTrubs.Item(PlanIndex).pos_width_trashei
                                NEW_pos_Ugol_otkosa = ResultTrubs.Item(PlanIndex).pos_Ugol_otkosa

                                NEW_DHLeft = ResultTrubs.Item(PlanIndex).DHLeft
                                NEW_DHRight = ResultTrubs.Item(PlanIndex).DHRight
                                ' SelectSWmetrs is scaled by 1000 before it is stored in wTrb and
                                ' sw. Example: 0.012 becomes 12.
                                NEW_SWmetrs = ResultTrubs.Item(PlanIndex).SelectSWmetrs * 1000
                                NEW_wSDR_ = ResultTrubs.Item(PlanIndex).wSDR
                                NEW_kanalAXE = ResultTrubs.Item(PlanIndex).kanalAXE
                                NEW_K_FREEZE_ = ResultTrubs.Item(PlanIndex).K_FREEZE_
                                NEW_IDObjPlan_elemVallevo = ResultTrubs.Item(PlanIndex).IDObjPlan_elemVallevo

                                sw = ResultTrubs.Item(PlanIndex).SelectSWmetrs * 1000
                                NEW_sDists = ResultTrubs.Item(PlanIndex).sDists
                                NEW_ShowPipe = ResultTrubs.Item(PlanIndex).ShowPipe
                                NEW_HPriv = ResultTrubs.Item(PlanIndex).HPriv
                                NEW_AsBorderLotok = ResultTrubs.Item(PlanIndex).AsBorderLotok
                                BASSEIN_ID = ResultTrubs.Item(PlanIndex).Bassein_ID
                                NEW_TDIBEGA = ResultTrubs.Item(PlanIndex).tDibega
                                NEW_AutoCalcBeam = ResultTrubs.Item(PlanIndex).AutoCalcBeam
                                NewIDpsmDataBeam = ResultTrubs.Item(PlanIndex).psmDataBeam

                                NewIDTrbMethodProkl = ResultTrubs.Item(PlanIndex).TrbMethodProkl
                                NewIDTrbTypeUkl = ResultTrubs.Item(PlanIndex).TrbTypeUkl
                                NewIDTypeProkl = ResultTrubs.Item(PlanIndex).TrbTypeProkl
                            End If
                        End If
                        ' Diameter and material are taken from the match even in default mode,
                        ' where the other settings keep their defaults.
                        If Not PlanIndex = -1 Then
                            Dia = ResultTrubs.Item(PlanIndex).Dia_project
                            Mater = ResultTrubs.Item(PlanIndex).Mater
                        End If
                        ' The profile axis runs between the two chosen heights. PlanSegment keeps
                        ' the plan geometry of the same segment.
                        NewTrb.AXE = psm_User.functions.MakeLine(PLAN_LINE_left, PLAN_LINE_Right)
                        NewTrb.prSecSt = NewSt
                        NewTrb.prSecEn = NewEn
                        NewTrb.AXE.PlanSegment = psm_User.functions.MakeLine(NewTrubProfil, NewTrubProfil.base)
                        NewTrb.Dia_project = Dia
                        NewTrb.Mater = Mater

                        NewTrb.MyTrassa = Me

                        NewTrb.LV_Trb = gnb_NewL
                        NewTrb.RV_Trb = gnb_NewR

                        NewTrb.Plita = Plita
                        NewTrb.TpIzo = TpIzo


                        ' Set before Add, so IndexColl equals the segment's position in Trubs.
                        NewTrb.IndexColl = Trubs.Count

                        NewTrb.LColVis = LColVis
                        NewTrb.RColVis = RColVis

                        Try
                            NewTrb.prFut = NEW_prFut
                        Catch ex As Exception
                        End Try

                        Try
                            NewTrb.prOboyma = NEW_prOboyma
                        Catch ex As Exception
                        End Try

                        NewTrb.IsKamera = NEW_IsKamera

                        NewTrb.AXE.H2 = New_AXE_H2

                        NewTrb.dtColLeft = NEW_dtColLeft
                        NewTrb.dtColRight = NEW_dtColRight
                        NewTrb.Tel_Exist_HCount = NEW_Tel_Exist_HCount
                        NewTrb.Tel_Proj_HCount = NEW_Tel_Proj_HCount
                        NewTrb.tel_Count_trub_gorizontal = NEW_tel_Count_trub_gorizontal
                        NewTrb.tel_Count_trub_ALL = NEW_tel_Count_trub_ALL
                        NewTrb.TrbControl = NEW_TrbControl
                        NewTrb.AXE.Name = NewAxeName
                        NewTrb.AXE.NameHar = NewNameHar

                        NewTrb.AXE.base.NameHar = NewNameHarB

                        NewTrb.AXE.base.Name = NewAxeNameB
                        NewTrb.isLock = NewLock

                        ' TrbControl and Kran come from the old snapshot, so they are pointed at
                        ' the new segment through SetMyObj.
                        If Not NewTrb.TrbControl Is Nothing Then
                            NewTrb.TrbControl.SetMyObj(NewTrb)
                        End If


                        NewTrb.Kran = NEW_Kran
                        If Not NewTrb.Kran Is Nothing Then
                            NewTrb.Kran.SetMyObj(NewTrb)
                        End If
                        NewTrb.Podsypka = NEW_Podsypka
                        NewTrb.TrbTypeProkl = NEW_TrbTypeProkl
                        NewTrb.L_SelectZemValForVallevo = NEW_L_SelectZemValForVallevo
                        NewTrb.R_SelectZemValForVallevo = NEW_R_SelectZemValForVallevo

                        NewTrb.trb_Kran_PPU = NEW_trb_Kran_PPU
                        NewTrb.TEL_H_BLOCK = TEL_H_BLOCK
                        NewTrb.TEL_H_BLOCK_ZAZOR = TEL_H_BLOCK_ZAZOR
                        NewTrb.pos_width_trashei = NEW_pos_width_trashei
                        NewTrb.pos_Ugol_otkosa = NEW_pos_Ugol_otkosa

                        NewTrb.DHLeft = NEW_DHLeft
                        NewTrb.DHRight = NEW_DHRight
                        NewTrb.wTrb = NEW_SWmetrs
                        NewTrb.wSDR = NEW_wSDR_
                        NewTrb.kanalAXE = NEW_kanalAXE
                        NewTrb.K_FREEZE_ = NEW_K_FREEZE_
                        NewTrb.IDObjPlan_elemVallevo = NEW_IDObjPlan_elemVallevo
                        NewTrb.Betonka = NEW_Betonka
                        NewTrb.sw = sw
                        NewTrb.sDists = NEW_sDists
                        NewTrb.ShowPipe = NEW_ShowPipe
                        ' After this, a change to either end height calls ChangePiketLeft or
                        ' ChangePiketRight with this segment.
                        NewTrb.AXE.H1.RegisterHandler(New descrH.ChangePiket(AddressOf ChangePiketLeft), NewTrb)
                        NewTrb.AXE.base.H1.RegisterHandler(New descrH.ChangePiket(AddressOf ChangePiketRight), NewTrb)
                        NewTrb.HPriv = NEW_HPriv
                        NewTrb.Presentation_Dia = NEW_Presentation_Dia

                        NewTrb.AsBorderLotok = NEW_AsBorderLotok
                        NewTrb.Bassein_ID = BASSEIN_ID
                        NewTrb.tDibega = NEW_TDIBEGA
                        NewTrb.AutoCalcBeam = NEW_AutoCalcBeam
                        NewTrb.psmDataBeam = NewIDpsmDataBeam
                        NewTrb.TrbMethodProkl = NewIDTrbMethodProkl
                        NewTrb.TrbTypeUkl = NewIDTrbTypeUkl
                        NewTrb.TrbTypeProkl = NewIDTypeProkl
                        Trubs.Add(NewTrb)
                    Catch ex As Exception
                        Exit While
                    End Try
                    CountSec += 1
                End While

                ' The correction routine is chosen by IsSamotek. It runs after every segment
                ' exists, so it sees the whole rebuilt list.
                If CorrectH Then
                    If Not IsSamotek(False) Then
                        functions.Profil_CorrectH_ProjectTrubs()
                    Else
                        functions.Profil_CorrectH_ProjectTrubs_Samotek()
                    End If
                End If
                ' Follow-up steps run on the finished Trubs. An exception from COLODS_DEFAULT_CALC
                ' is ignored.
                Try
                    COLODS_DEFAULT_CALC(Nothing, Nothing)
                Catch ex As Exception
                End Try
                COMM_COPY_RED_ZEM_TO_TRUBS()
                If Not psm_acad_Global.Fmain_ Is Nothing Then
                    psm_acad_Global.Fmain_.Calc_ActiveTrassa_Angeles()
                End If
                If Me.IsGAZ Then
                    ObjAcCmdPanel.CALC_CONNECT_GAZ(Me)
                End If
                ' When Lastpik3d belongs to this route's axis (same ID), its heights are applied
                ' in order. Point i sets the start of Trubs(i) and its base sets the end. The base
                ' of the last point also becomes TrassaPiket.y. Lastpik3d is then cleared, so this
                ' happens only once.
                If Not psm_Vars.Lastpik3d Is Nothing Then
                    If psm_Vars.Lastpik3d.ID = Me.AXE.ID Then
                        psm_Vars.Lastpik3d.Reset()
                        Dim i As Integer = 0
                        While (psm_Vars.Lastpik3d.MoveNext())
                            If Not Trubs(i).AXE.H1 Is Nothing Then
                                Try
                                    Trubs(i).AXE.H1.H = psm_Vars.Lastpik3d.Current.H1.H
                                    If Not psm_Vars.Lastpik3d.Current.base Is Nothing Then
                                        Trubs(i).AXE.base.H1.H = psm_Vars.Lastpik3d.Current.base.H1.H
                                        If psm_Vars.Lastpik3d.Current.base.base Is Nothing Then
                                            TrassaPiket.y = psm_Vars.Lastpik3d.Current.base.H1.H
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                            i += 1
                        End While
                        psm_Vars.Lastpik3d = Nothing
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The route counts as this kind of calculation exactly when isNVK is true.
    ''' </summary>
    Function TrassaIsVallevoCalc() As Boolean
        Return Me.isNVK
    End Function
    ''' <summary>
    ''' Handler for a height change at a segment's start. It marks the left side as changed only
    ''' when TrassaIsVallevoCalc is true and LColVis is set.
    ''' </summary>
    Sub ChangePiketLeft(ByVal sender As Communic, ByVal NewValue As Double)
        If Not TrassaIsVallevoCalc() Then Exit Sub
        If Not sender.LColVis = True Then Exit Sub
        sender.IsLeft_Vallevo_Change = True
    End Sub

    ''' <summary>
    ''' Mirrors ChangePiketLeft for the end height, using RColVis and IsRight_Vallevo_Change.
    ''' </summary>
    Sub ChangePiketRight(ByVal sender As Communic, ByVal NewValue As Double)
        If Not TrassaIsVallevoCalc() Then Exit Sub
        If Not sender.RColVis = True Then Exit Sub
        sender.IsRight_Vallevo_Change = True
    End Sub
    Public Sub Test_Msg(ByVal aMsg As String)
        psm_Msg_Box(aMsg, MsgBoxStyle.OkOnly, "ПС Профиль")
    End Sub
    ''' <summary>
    ''' Turns each segment into a string with XmlToString, under the axis ID in Hdl. Nothing entries
    ''' are skipped, so a list position can differ from the Trubs index.
    ''' </summary>
    Public Function Set_buffer_Data_trubs() As BufferTrassa
        Dim BufferTr As New BufferTrassa
        BufferTr.Hdl = Me.AXE.ID
        BufferTr.DataTrubs = New List(Of String)
        With Trubs
            For ic As Integer = 0 To .Count - 1
                Dim Trb As Communic = .Item(ic)
                If Not Trb Is Nothing Then
                    Dim StrComm As String = Trb.XmlToString
                    BufferTr.DataTrubs.Add(StrComm)
                End If
            Next
        End With

        Return BufferTr
    End Function
    ''' <summary>
    ''' Copies selected fields from cmmm into Trubs(k). k must be a valid index, and a Nothing cmmm
    ''' changes nothing. The two end heights, LV_Trb, RV_Trb, Kran and Podsypka are copied every
    ''' time. The other fields depend on the route type.
    ''' </summary>
    Sub Get_data_trubs_from_buffer(cmmm As Communic, k As Integer)
        If cmmm Is Nothing Then Exit Sub
        With Trubs.Item(k)
            If Me.TypeComm = "Теплосеть" Then
                .prSecSt = cmmm.prSecSt
                .prSecEn = cmmm.prSecEn
            End If


            ' When isBlockKabKanaliz is set, block counts and height are copied. Otherwise
            ' diameter and prFut are copied.
            If Me.isBlockKabKanaliz Then
                .Tel_Exist_HCount = cmmm.Tel_Exist_HCount
                .Tel_Proj_HCount = cmmm.Tel_Proj_HCount
                .TEL_H_BLOCK = cmmm.TEL_H_BLOCK
            Else
                .Dia_project = cmmm.Dia_project
                .prFut = cmmm.prFut
            End If
            If Me.TypeComm = "Сеть электроснабжения от 110 кВ" Then
                .Plita = cmmm.Plita
                .TpIzo = cmmm.TpIzo
            End If

            .LV_Trb = cmmm.LV_Trb
            .RV_Trb = cmmm.RV_Trb

            .Kran = cmmm.Kran
            .Podsypka = cmmm.Podsypka

            ' Only the height values are written into the existing height objects, so the handlers
            ' registered on them stay attached.
            .AXE.H1.H = cmmm.AXE.H1.H
            .AXE.base.H1.H = cmmm.AXE.base.H1.H
        End With
    End Sub

End Class
End Namespace
