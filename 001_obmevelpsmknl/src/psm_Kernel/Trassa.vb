' Keeps the working state of a Trassa object and computes where its plan segments cross other
' communications, adding one profile entry per crossing to Pereses. COMM_CALC_EXIST_PERES drives
' the main path: it clears or prunes Pereses, copies red profile lines into Trubs, intersects each
' segment from GetSegments with candidate communications, converts each plan hit to a profile
' position and hands it to a type-specific peres_add_* routine. Smaller helpers read and update
' Trubs: column numbering near a point, lookup by profile X, and single-pipe checks. To_ZIP packs
' the XML form of the object into a compressed string.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Linq
Imports System.IO.Compression
Imports System.Text
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports psm_u_data
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_Kernel.communics
Imports obmevel.psm_knl.psm_Kernel.Pikets
Imports obmevel.psm_knl.psm_User
Imports obmevel.psm_knl.psm_User.functions
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_pos_classes
Imports obmevel.psm_knl.psm_pos


Namespace psm_Kernel
    <Serializable()>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Partial Public Class Trassa
        Inherits sys_filter_propertyBase


#Region "variables"

        ''' <summary>
        ''' Set to True by SetNumVallevo after a column number changes; XmlIgnore keeps the flag out
        ''' of the serialized XML.
        ''' </summary>
        <XmlIgnore()>
        Public CanSave As Boolean



        Private _DeveloperOrg As String


        Private _SelectTree As Boolean




        ''' <summary>
        ''' Hidden from the property grid and left out of XML serialization, so it is not restored
        ''' when the object is loaded from XML.
        ''' </summary>
        <Browsable(False)>
        <XmlIgnore()>
        Public GreenLines As List(Of piket)





        <Browsable(False)>
        Public MyDWGPlanFileName As String

        Private _Tsel As String
        Private GGCC As Integer
        Private _pikmode As String
        Private SelectZAL As Integer
        Public allredLines As List(Of piket)
        Public allgeoLines As List(Of piket)
        Public allingLines As List(Of piket)
        Public redforPLN As List(Of piket)
        Public geoforPLN As List(Of piket)
        Public ingforPLN As List(Of piket)
        Public virtualZemHandleObj As String
        Public Ords As piket


        Public MakeInvertMode As Integer


        Public CanSelectPeres As Communic
        Public GetEditPeres As Communic
        Public GetEditPlanPos As Point3d
        Public GetEditComm As Communic

        ''' <summary>
        ''' Left out of XML serialization, unlike the other GetEdit* fields above it.
        ''' </summary>
        <XmlIgnore()>
        Public GetEditPOV As ObjPoverh

        Public posTrs As posTrassa
        Public posID As String


        Private _lastPubTime As Date
        Private _AuName As String
        Private _AutoUpdate As String
        Private _flLastEdit As String
        Private _HStartEx As String
        Private _HEndEx As String
        Private _Shapka As Shap
        Private _OFS As CLSOFFSETS
        Private _defprSec As obmevel.psm_knl.psm_uni_Sec.psm_Universal_Sec
        Private _pubFile As String
        Private _Pname As String
        Private _ZakName As String
        Private _dobavkaLEN As Double
        Private _startID As String
        Private _StartNuUgol As Short
        Private _NameGrp As String
        Private _remSol As Boolean

        <XmlIgnore()>
        Public LayerSolutionName As String

        ''' <summary>
        ''' Typed as Object and left out of XML, so whatever is stored here is lost on
        ''' serialization.
        ''' </summary>
        <XmlIgnore()>
        Public acad_Db As Object

        Private _GRName As String
        Public VirtualAXE As Integer
        Private _GNBStartUklon As Double
        Private _gnbUkl As Double
        Public _GNB_USTAVKA As Double
        Public _GNB_DFut As Double
        Private _Suff As String



#End Region

#Region "new"
        ''' <summary>
        ''' Returns the name of the last folder in the directory of ShowDiaPublicFile. For example,
        ''' "C:\a\b\file.x" gives directory "C:\a\b", which splits into "C:", "a", "b" and yields
        ''' "b". Any exception during this, for instance from an empty or invalid path, returns "".
        ''' </summary>
        Public Function GET_GIUD_CELL() As String
            Try
                Dim ArrFld() As String = IO.Path.GetDirectoryName(ShowDiaPublicFile).Split("\")
                GET_GIUD_CELL = ArrFld(ArrFld.Length - 1)
            Catch ex As Exception
                GET_GIUD_CELL = ""
            End Try

        End Function

        ''' <summary>
        ''' Walks AXE and Trubs in step, copying each AXE element's RedProfLines to the Trubs entry
        ''' at the same index. The return value of MoveNext is ignored, so the loop's only exit is
        ''' the first exception from the copy, for example when i runs past the last Trubs index.
        ''' </summary>
        Public Sub COMM_COPY_RED_ZEM_TO_TRUBS()
            Dim i As Integer = 0
            ' Resets the enumeration so that the first MoveNext lands on the first AXE element and
            ' indexes line up with Trubs(0).
            AXE.Reset()
            While True
                AXE.MoveNext()
                Try
                    Trubs(i).AXE.RedProfLines = AXE.Current.RedProfLines

                Catch ex As Exception
                    Exit While
                End Try
                i += 1
            End While
        End Sub
        ''' <summary>
        ''' Runs the project-crossing calculation in modes 2 and then 3. Both calls share one Try,
        ''' so an exception in mode 2 skips mode 3 without any report.
        ''' </summary>
        Public Sub CALC_PROJECT_PERES()
            Try
                ObjAcCmd.COMM_CALC_PR_PERES_PUBLIC(2, Me)
                ObjAcCmd.COMM_CALC_PR_PERES_PUBLIC(3, Me)
            Catch ex As Exception

            End Try

        End Sub
        ''' <summary>
        ''' Rebuilds crossings with existing communications. Hid = "all" starts from empty
        ''' collections and tests each segment against whatever SelectAnyCommForLine returns. Any
        ''' other Hid first removes the entries tied to that ID, then tests every segment against
        ''' that one communication from ExComms. Each crossing found becomes a new entry in Pereses,
        ''' and Find_Svazka then runs for the segment.
        ''' </summary>
        Public Sub COMM_CALC_EXIST_PERES(ByVal Hid As String)
            With Me
                Dim S1 As Integer = 0
                Dim S2 As Integer = psm_Vars.ExComms.Count - 1
                Dim Ind_ As Integer = -1
                ' Full mode discards every entry, project ones included, together with all
                ' SvjazkaPeres links.
                If Hid = "all" Then
                    .Pereses = Nothing
                    .Pereses = New Communics
                    .SvjazkaPeres.Clear()
                Else
                    ' Iterates backwards so that Remove(i) does not shift entries that have not
                    ' been visited yet. Only non-project entries are touched, and an exception on
                    ' one entry is swallowed so the rest are still processed.
                    For i = .Pereses.Count - 1 To 0 Step -1
                        Try
                            If Not .Pereses(i).IsProject Then
                                Dim HH As String = .Pereses(i).AXE.ID
                                If HH = Hid Then .Pereses.Remove(i)
                                ' For every non-project entry, matching or not, removes at most
                                ' one SvjazkaPeres link whose per1 has the given ID. The Exit For
                                ' stops RemoveAt from invalidating the running index.
                                For ii = 0 To .SvjazkaPeres.Count - 1
                                    Dim Sv As Svazka = .SvjazkaPeres(ii)
                                    If Sv.per1.AXE.ID = Hid Then
                                        .SvjazkaPeres.RemoveAt(ii)
                                        Exit For
                                    End If
                                Next
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                    ' Linear search for the position of Hid in ExComms. If no ID matches, Ind_
                    ' stays -1.
                    For i = S1 To S2
                        If Hid = psm_Vars.ExComms(i).AXE.ID Then
                            Ind_ = i
                            Exit For
                        End If
                    Next
                End If
                Dim arrP As arrPikets = .GetSegments()
                Dim avar As Integer = (S2 - S1) \ 10
                ' With no segments the method exits here, before the red-line copy and before the
                ' progress text is cleared.
                If arrP Is Nothing Then Exit Sub
                ' Must run before the segment loop, because the red-line lookup for projected
                ' communications further down reads Trubs(i).AXE.RedProfLines.
                COMM_COPY_RED_ZEM_TO_TRUBS()
                For i = 0 To arrP.Count - 1
                    Try
                        ' Updates the progress text about ten times per run. With 35 segments
                        ' avar2 = 3, so text appears at i = 0, 3, 6 and so on. With fewer than 10
                        ' segments avar2 is 0 and no progress text is shown.
                        Dim avar2 As Integer = arrP.Count \ 10
                        If avar2 > 0 Then
                            If i Mod avar2 = 0 Then
                                If Not Fmain_ Is Nothing Then Fmain_.procTxt.Text = "расчет пересечений с сущ. сетями:  участок:" + (i + 1).ToString + " из " + arrP.Count.ToString
                            End If
                        End If


                    Catch ex As Exception

                    End Try
                    Dim Seg1 As piket = arrP(i)
                    Dim Cms As New Communics
                    ' In single-ID mode the same communication is tested against every segment.
                    ' The Add is wrapped in Try, so a failed lookup leaves Cms empty and that
                    ' segment produces no crossings.
                    If Hid <> "all" Then
                        Try
                            Cms.Add(psm_Vars.ExComms(Ind_))
                        Catch ex As Exception

                        End Try
                    Else
                        Cms = SelectAnyCommForLine(Seg1, 1, "-1")
                    End If
                    Try
                        ' Runs for every segment, whatever the mode, before the crossing tests.
                        ' Its failures are ignored.
                        psm_peres_add_autoPeresForFutlar(Me, Cms, i)
                    Catch ex As Exception

                    End Try
                    If Not Cms Is Nothing Then
                        For c2 = 0 To Cms.Count - 1
                            Dim Comm2 As Communic = Cms(c2)
                            Dim TrAx1 As String = "в.тр."
                            Dim TrAx2 As String = "в.тр."
                            If Not Comm2 Is Nothing Then
                                With Comm2
                                    Dim Seg2 As piket = Nothing
                                    Dim Seg2b As piket = Nothing
                                    TrAx1 = .AXE.H1.type
                                    TrAx2 = .AXE.base.H1.type
                                    ' Builds the communication's start (Seg2) and end (Seg2b)
                                    ' points with their heights. For pipe, rectangular and channel
                                    ' types, H1 is recomputed through StdVal_*; channels also
                                    ' recompute H2. An exception part-way leaves the points partly
                                    ' adjusted, and they are still used below.
                                    Try
                                        Seg2 = New piket(.AXE.x, .AXE.y, New descrH(.AXE.H1.H, .AXE.H1.type))
                                        If .AXE.H2 IsNot Nothing Then Seg2.H2 = New descrH(.AXE.H2.H, .AXE.H2.type)
                                        Seg2b = New piket(.AXE.base.x, .AXE.base.y, New descrH(.AXE.base.H1.H, .AXE.base.H1.type))
                                        If .AXE.base.H2 IsNot Nothing Then Seg2b.H2 = New descrH(.AXE.base.H2.H, .AXE.base.H2.type)
                                        If .isTruba Then

                                            Seg2.H1.H = StdVal_HTruba(Seg2.H1, .maxDia_peres, .wTrb)
                                            Seg2b.H1.H = StdVal_HTruba(Seg2b.H1, .maxDia_peres, .wTrb)
                                        ElseIf .isRect Then
                                            Seg2.H1.H = StdVal_HTruba(Seg2.H1, CInt(.GB.h), .wTrb)
                                            Seg2b.H1.H = StdVal_HTruba(Seg2b.H1, CInt(.GB.h), .wTrb)
                                        ElseIf .isKanal Then
                                            Seg2.H1.H = StdVal_HKanal(Seg2.H1, CInt(.GB.h), .HPol, .HBet)
                                            Seg2b.H1.H = StdVal_HKanal(Seg2b.H1, CInt(.GB.h), .HPol, .HBet)
                                            Seg2.H2.H = StdVal_HTruba(Seg2.H2, .maxDia_peres, .wTrb)
                                            Seg2b.H2.H = StdVal_HTruba(Seg2b.H2, .maxDia_peres, .wTrb)
                                        End If

                                    Catch ex As Exception

                                    End Try
                                    ' MakeLine joins the two endpoints. When it returns Nothing
                                    ' the communication is skipped for this segment.
                                    Dim Intr1 As piket = MakeLine(Seg2, Seg2b)
                                    Dim PInt1(1) As piket

                                    If Intr1 IsNot Nothing Then
                                        Dim Cr As Integer = -1
                                        ' Arc segments use Arc_Intersect, which gives at most one
                                        ' point, stored in PInt1(0). Straight segments let
                                        ' CrossLine fill the two-slot PInt1. In both branches Cr =
                                        ' 0 marks a hit, and empty slots are skipped in the loop
                                        ' that follows.
                                        If Seg1.isArcPiket Then
                                            Dim Ps As piket = ObjAcCmd.Arc_Intersect(Intr1, Seg1)
                                            If Not Ps Is Nothing Then
                                                Cr = 0
                                                PInt1(0) = New piket(Ps.x, Ps.y)
                                            End If
                                        Else
                                            Cr = Intr1.CrossLine(Seg1, Seg1.base, PInt1)
                                        End If
                                        If Cr = 0 Then
                                            For i_int = 0 To PInt1.Length - 1
                                                If PInt1(i_int) IsNot Nothing Then


                                                    ' Maps the plan hit onto the route profile. The
                                                    ' copy's x then selects the ground piket pck_zem;
                                                    ' without one, no entry is added.
                                                    Dim pProfil_ As piket = AXE.PlanToProfil(ms, 0, Nothing, PInt1(i_int))
                                                    If Not pProfil_ Is Nothing Then

                                                        Dim Pik_Prof_base = pProfil_.Copy(True)
                                                        If Not Pik_Prof_base Is Nothing Then
                                                            Dim pck_zem = Profil_GetPiketByX(Pik_Prof_base.x, False)

                                                            Dim Pk_zem_Red As piket = Nothing


                                                            ' Only for projected communications whose segment
                                                            ' index exists in Trubs: finds the red-profile line
                                                            ' of that pipe whose x range contains the profile x,
                                                            ' so the handlers can use it instead of Nothing.
                                                            If Comm2.CStatus = psm_constants.CStatus.Проектируемая AndAlso i < Trubs.Count Then
                                                                Dim Trs_ = Trubs(i)
                                                                If Not Trs_ Is Nothing Then
                                                                    If Not Trs_.AXE.RedProfLines Is Nothing Then
                                                                        With Trs_.AXE.RedProfLines
                                                                            For ii_red = 0 To .Count - 1
                                                                                ' Comparisons are rounded to 4 decimals. For
                                                                                ' example, x = 12.34567 rounds to 12.3457 and still
                                                                                ' matches a line ending at 12.34571, which also
                                                                                ' rounds to 12.3457.
                                                                                Dim dc_ = 4


                                                                                If Math.Round(Pik_Prof_base.x, dc_) >= Math.Round(.Item(ii_red).x, dc_) And Math.Round(Pik_Prof_base.x, dc_) <= Math.Round(.Item(ii_red).base.x, dc_) Then
                                                                                    Pk_zem_Red = .Item(ii_red)
                                                                                    Exit For
                                                                                End If
                                                                            Next
                                                                        End With
                                                                    End If
                                                                End If
                                                            End If


                                                            If Not pck_zem Is Nothing Then
                                                                ' Carries the route segment's start point and its
                                                                ' base into the handlers.
                                                                Dim P_PlAcad As New piket(Seg1.x, Seg1.y, Nothing, Nothing, Seg1.base)
                                                                Dim GRADUS As Double = -1
                                                                ' The angle is computed only under this drawing
                                                                ' setting. Otherwise GRADUS stays -1 and that value
                                                                ' is what the handlers receive.
                                                                If psmSettings.Oforml_SecDarwMode = "под реальным углом" Then
                                                                    Try
                                                                        Dim Ps_brc As New piket(Seg1.base.x, Seg1.base.y)
                                                                        ' When the segment's end coincides, to 4 decimals,
                                                                        ' with the communication's end point, the segment
                                                                        ' start becomes the reference point instead, so the
                                                                        ' angle is not measured toward the same point the
                                                                        ' communication ends at.
                                                                        If Math.Round(Seg1.base.x, 4) = Math.Round(Seg2b.x, 4) And Math.Round(Seg1.base.y, 4) = Math.Round(Seg2b.y, 4) Then
                                                                            Ps_brc = New piket(Seg1.x, Seg1.y)

                                                                        End If
                                                                        GRADUS = __COMM_GET_ANGEL(New piket(Seg2.x, Seg2.y), New piket(PInt1(i_int).x, PInt1(i_int).y, Nothing, Nothing, Ps_brc))
                                                                        ' Folds the angle into the range 0 to π/2. For
                                                                        ' example, 2.0 becomes π − 2.0 ≈ 1.1416.
                                                                        If GRADUS > (Math.PI / 2) Then
                                                                            GRADUS = Math.PI - GRADUS
                                                                        End If

                                                                    Catch ex As Exception

                                                                    End Try
                                                                End If

                                                                Comm2.typeOtm1 = TrAx1
                                                                Comm2.typeOtm2 = TrAx2
                                                                ' Records the count so that an entry appended by the
                                                                ' handler below can be found at index Cnt_Was.
                                                                Dim Cnt_Was As Integer = Pereses.Count
                                                                If Comm2.isKabel Then
                                                                    ' The cable handler always receives -1 as its angle,
                                                                    ' even when GRADUS was computed.
                                                                    peres_add_Ascopy_toProfil_forKabel(pck_zem, Comm2, Pik_Prof_base, Pk_zem_Red, P_PlAcad, Intr1, PInt1(i_int), Me, -1)
                                                                ElseIf Comm2.isTelph Then
                                                                    peres_add_Ascopy_toProfil_forKabel(pck_zem, Comm2, Pik_Prof_base, Pk_zem_Red, P_PlAcad, Intr1, PInt1(i_int), Me, GRADUS)
                                                                ElseIf Comm2.isTruba Then
                                                                    ' The communication's height at the exact crossing
                                                                    ' point, taken by pGeth along Intr1.
                                                                    Dim H_1 As New piket(0, 0, Intr1.pGeth(PInt1(i_int)).H1)
                                                                    If Not H_1 Is Nothing Then
                                                                        peres_add_Ascopy_toProfil_forTruba(pck_zem, Comm2, Pik_Prof_base, H_1, GRADUS, Me, P_PlAcad, Intr1, PInt1(i_int), Pk_zem_Red, True)
                                                                    End If


                                                                ElseIf Comm2.isRect Then

                                                                    Dim H_1 As New piket(0, 0, Intr1.pGeth(PInt1(i_int)).H1)
                                                                    If Not H_1 Is Nothing Then
                                                                        peres_add_Ascopy_toProfil_forRect(pck_zem, Comm2, Pik_Prof_base, H_1, P_PlAcad, Intr1, PInt1(i_int), GRADUS, Me)
                                                                    End If

                                                                ElseIf Comm2.isKanal Then
                                                                    ' Channels carry two levels. Iu1 keeps the H1
                                                                    ' heights at both ends, and Iu2 moves the H2 heights
                                                                    ' into H1, so pGeth can read each level at the
                                                                    ' crossing. The handler runs only when both heights
                                                                    ' are found.
                                                                    Dim Iu1 As piket = Intr1.Copy(False)
                                                                    Iu1.H1 = New descrH(Intr1.H1.H, Intr1.H1.type)
                                                                    Iu1.base.H1 = New descrH(Intr1.base.H1.H, Intr1.base.H1.type)
                                                                    Dim GH1 = Iu1.pGeth(PInt1(i_int)).H1
                                                                    Dim Iu2 As piket = Intr1.Copy(False)
                                                                    Iu2.H1 = New descrH(Intr1.H2.H, Intr1.H2.type)
                                                                    Iu2.base.H1 = New descrH(Intr1.base.H2.H, Intr1.base.H2.type)
                                                                    Dim GH2 = Iu2.pGeth(PInt1(i_int)).H1
                                                                    Dim MyHHH As New piket(0, 0, GH1, GH2)
                                                                    If MyHHH.H1 IsNot Nothing And MyHHH.H2 IsNot Nothing Then
                                                                        peres_add_Ascopy_toProfil_forKanal(pck_zem, Comm2, Pik_Prof_base, MyHHH, P_PlAcad, Intr1, PInt1(i_int), Me, GRADUS)
                                                                    End If
                                                                End If

                                                                ' When a handler appended an entry, the first new
                                                                ' one gets the plan position of the crossing, with
                                                                ' its Z taken from the entry's profile H1.
                                                                If Cnt_Was < Pereses.Count Then
                                                                    Dim CP As Communic = Pereses(Cnt_Was)
                                                                    CP.CrossPlan = New Point3d(PInt1(i_int).x, PInt1(i_int).y, CP.ProfPos.H1.H)
                                                                    CP = Nothing
                                                                End If
                                                            End If

                                                        End If

                                                    End If
                                                End If
                                            Next
                                        End If


                                    End If


                                End With
                            End If

                        Next
                    End If

                    ' Runs over all of Pereses, including entries from earlier segments, so each
                    ' entry is checked again against every later segment.
                    For Each cm2 As Communic In .Pereses
                        Call .Find_Svazka(Seg1, cm2, Me)
                    Next
                Next
                ' Clears the progress text and refreshes the main form once, after all segments
                ' are done.
                If Not Fmain_ Is Nothing Then
                    Fmain_.procTxt.Text = ""
                    Fmain_.ME_REFRESH()
                End If
                Exit Sub
            End With
        End Sub
#End Region
#Region "standart function"

        ''' <summary>
        ''' The solution name is what is shown wherever the object is displayed as text, for example
        ''' in the expandable property grid entry.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return SolutionName
        End Function
        ''' <summary>
        ''' Assigns Num to the first visible column whose point lies within r2, as measured by Len2,
        ''' of p2d. Left columns are tested at each pipe's segment start; a right column is tested
        ''' only at the end of the last pipe. CanCol counts every visible column checked up to the
        ''' match. A match sets CanSave and returns True.
        ''' </summary>
        Public Function SetNumVallevo(ByVal p2d As psm_point2d, ByVal Num As String, ByRef CanCol As Integer, ByVal r2 As Double) As Boolean
            Dim MyPk As New piket(p2d.x, p2d.y)
            For Each Tr As Communic In Trubs
                If Tr.IsColVis(False) Then
                    CanCol += 1
                    Dim p_v As piket = Tr.AXE.PlanSegment
                    If p_v.Len2(MyPk) <= r2 Then

                        Tr.dtColLeft.Col_Number = Num
                        Me.CanSave = True
                        Return True
                    End If

                End If
                ' GetNextTrb(1) is Nothing only for the pipe with no successor, so just one right
                ' column, at the route end, can be numbered.
                If Tr.GetNextTrb(1) Is Nothing Then
                    If Tr.IsColVis(True) Then
                        CanCol += 1
                        Dim p_v As piket = Tr.AXE.PlanSegment.base
                        If p_v.Len2(MyPk) <= r2 Then

                            Tr.dtColRight.Col_Number = Num
                            Me.CanSave = True
                            Return True
                        End If

                    End If
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Serializes the object with XmlToString_Trassa and compresses the text with code page
        ''' 1251. Returns Nothing when serialization returns Nothing.
        ''' </summary>
        Public Function To_ZIP() As String
            To_ZIP = Nothing
            Dim ttr As String = XmlToString_Trassa()
            If Not ttr Is Nothing Then To_ZIP = ttr.GZipCompress(CompressionMode.Compress, Encoding.GetEncoding(1251))
        End Function
#End Region

        ''' <summary>
        ''' Returns the first pipe whose x range contains X after rounding to 4 decimals. On a
        ''' shared boundary the earlier pipe wins: with pipes 0..10 and 10..25, X = 10 gives the
        ''' first one. The test assumes AXE.x ≤ AXE.base.x and returns Nothing when no pipe matches.
        ''' </summary>
        Public Function GetTrubaByX(ByVal X As Double) As Communic
            Dim b As Integer = 4
            For Each TR As Communic In Trubs
                Dim x1_ As Double = Math.Round(TR.AXE.x, b)
                Dim x2_ As Double = Math.Round(TR.AXE.base.x, b)
                Dim x3_ As Double = Math.Round(X, b)
                If x3_ >= x1_ And x3_ <= x2_ Then
                    Return TR
                End If
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' True only for a route of exactly one pipe shorter than 3.2 along x, with a visible left
        ''' column whose UpElement(5) has the marka "ДУ2-400". Every other path reaches End Function
        ''' and returns the Boolean default, False.
        ''' </summary>
        Public Function Is_DP_Resh() As Boolean
            If Trubs.Count = 1 Then
                Dim Tr = Trubs(0)
                If Tr.AXE.base.x - Tr.AXE.x < 3.2 Then
                    If Tr.LColVis Then
                        Dim dt_ As DataColdec = Tr.dtColLeft
                        If Not dt_ Is Nothing Then
                            Dim cs_ = dt_.UpElement(5)
                            If Not cs_ Is Nothing Then
                                If cs_.Marka = "ДУ2-400" Then Return True
                            End If
                        End If
                    End If
                End If
            End If

        End Function
        ''' <summary>
        ''' Same test as Is_DP_Resh, but applied to the given Trassa instead of this one.
        ''' </summary>
        Public Function IsResh(ByVal Trs As Trassa) As Boolean
            If Trs.Trubs.Count = 1 Then
                Dim Tr = Trs.Trubs(0)
                If Tr.AXE.base.x - Tr.AXE.x < 3.2 Then
                    If Tr.LColVis Then
                        Dim dt_ As DataColdec = Tr.dtColLeft
                        If Not dt_ Is Nothing Then
                            Dim cs_ = dt_.UpElement(5)
                            If Not cs_ Is Nothing Then
                                If cs_.Marka = "ДУ2-400" Then Return True
                            End If
                        End If
                    End If
                End If
            End If
        End Function
        ''' <summary>
        ''' True when the chain of base links starting at AXE ends after one step.
        ''' </summary>
        Public Function IsOne() As Boolean
            Return AXE.base.base Is Nothing
        End Function

    End Class


End Namespace
