' The Trassa partial class holds route-level operations for a utility profile: grouping routes of
' one network type that meet at an axis point, building the black-ground relief profile, rounding
' and summing pipe lengths, tying crossings to pipes, reversing pipe direction, computing and
' painting cover-depth strips, pulling heights from stored 3D data, and averaging depth over an
' interval. Most methods read this route's pipes (Trubs), crossings (Pereses), relief lines and
' shared state in psm_Vars. CALC_BLACK_ZEM fills RelefLines. Calc_Zalojenie and MakeLine_Zem_BLK
' read RelefLines(0). Calc_Zalojenie fills pz, which draw_Zalojenie then paints. Editing methods
' end by calling SaveLocal_Data_Segments or SaveLocal_MainData to persist what they changed.
Imports obmevel.psm_knl.psm_Global
Imports System.IO
Imports System.ComponentModel
Imports System.Drawing
Imports obmevel.psm_knl.psm_pos_classes

Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase

    ''' <summary>
    ''' Routes of the same TypeComm linked to this one through a shared axis point; kept out of XML.
    ''' In the second branch of CreateGRP the field is set to another route's list object, so both
    ''' routes then see every later change to that one list.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()>
    Public MyGrp As List(Of Trassa)

    ''' <summary>
    ''' The branch depends on whether the axis has a node after AXE.base. If it has, the method
    ''' collects every other IsOne route of the same TypeComm whose AXE.base point equals, in x and
    ''' y exactly, any vertex of this axis. If it has not, the method looks for a route that is not
    ''' IsOne and has this route's AXE.base point among its vertices, then adopts that route's
    ''' group.
    ''' </summary>
    Public Sub CreateGRP()
        If MyGrp Is Nothing Or Me.AXE.base.base Is Nothing Then
            ' A route that joins another's group below starts from a list of its own, so the
            ' list it had joined is not cleared.
            MyGrp = New List(Of Trassa)
        Else
            ' The list is cleared in place, so any other route that holds the same list object
            ' also sees it emptied before the refill.
            MyGrp.Clear()
        End If

        If Me.AXE.base.base IsNot Nothing Then
            For Each tr As Trassa In psm_Vars.PrTrasses
                ' Routes are told apart by axis ID, so this route is never added to its own group.
                If tr.AXE.ID = Me.AXE.ID Then Continue For
                If tr.TypeComm = Me.TypeComm Then
                    If tr.IsOne Then
                        Me.AXE.Reset()
                        While Me.AXE.MoveNext
                            If tr.AXE.base.x = Me.AXE.Current.x And _
                                tr.AXE.base.y = Me.AXE.Current.y Then
                                'find axe
                                MyGrp.Add(tr)
                            End If
                        End While
                    End If
                End If
            Next
        Else
            For Each tr As Trassa In psm_Vars.PrTrasses
                If tr.AXE.ID = Me.AXE.ID Then Continue For
                If tr.TypeComm = Me.TypeComm Then
                    If Not tr.IsOne Then
                        tr.AXE.Reset()
                        While tr.AXE.MoveNext
                            If Me.AXE.base.x = tr.AXE.Current.x And _
                                Me.AXE.base.y = tr.AXE.Current.y Then
                                'find axe
                                MyGrp = tr.MyGrp
                                ' In Visual Basic, Exit For leaves the enclosing For Each and not
                                ' only the While. The search therefore stops at the first matching
                                ' route, and only that route's group is shared.
                                Exit For
                            End If
                        End While

                    End If
                End If
            Next
        End If


    End Sub

    <System.ComponentModel.Browsable(True), _
    DisplayName("Разработчик"), Description("Разработчик проекта")> _
        Public Property DeveloperOrg() As String
        Get
            Return _DeveloperOrg
        End Get
        Set(ByVal value As String)
            _DeveloperOrg = value
        End Set
    End Property


    ''' <summary>
    ''' Runtime-only flag, hidden from the property grid and from XML.
    ''' </summary>
    <System.ComponentModel.Browsable(False), _
         System.Xml.Serialization.XmlIgnore()> _
         Public Property SelectTree() As Boolean
        Get
            Return _SelectTree
        End Get
        Set(ByVal value As Boolean)
            _SelectTree = value
        End Set
    End Property
    ''' <summary>
    ''' Walks the axis one segment at a time while keeping the running chainage in Len. For each
    ''' segment it cuts the lines that SelectTrgsForLine picks for it and builds a black-ground
    ''' piece at the current chainage. It projects the segment and its base into profile coordinates
    ''' at scale ms and stores the patched result in that piket's ProfLines. After every piket has
    ''' its ProfLines, UnionLines joins the pieces over the whole axis and Profil_CorrectH_Zaplatka_
    ''' adjusts the heights.
    ''' </summary>
    Public Sub CALC_BLACK_ZEM()

        Dim Len As Double = 0


        Me.AXE.Reset()
        While Me.AXE.MoveNext
            Dim seg = Me.AXE.GetCurrentSegment()

            'segment
            Dim trg = psm_User.functions.SelectTrgsForLine(seg, 0)
            Dim ls = seg.GetLines(trg)

            ' Len is read before it is advanced, so each piece starts at its segment's start
            ' chainage. For segments 10 and 15 long, the first piece starts at 0 and the second at
            ' 10.
            Dim blackitem = psm_User.functions.Make_Profil_BlackGround(Me.AXE, _
                                                Len, _
                                                Me.AXE.Current, _
                                       ls, Me.ms)

            Dim segmnet = Me.AXE.PlanToProfil(Me.ms, _
                                                Len, Me.AXE.Current, _
                                                seg.Copy(True), Nothing, 0)
            Dim base = Me.AXE.PlanToProfil(Me.ms, _
                                                            Len, Me.AXE.Current, _
                                                            seg.base.Copy(True), Nothing, 0)

            If Me.AXE.Current.isArcPiket Then
                Dim cnt = trg.Count - 1
                For j = 0 To cnt

                Next
            End If

            If Me.AXE.Current IsNot Nothing Then
                Len += Me.AXE.Current.Len(Nothing)
            End If


            Me.AXE.Current.ProfLines = psm_User.functions.Profil_Ground_InsertZaplatka_(segmnet, _
                                                                                        base, _
                                                                                        blackitem)

        End While

        Dim rs = psm_User.functions.UnionLines(Me.AXE)

        psm_User.functions.Profil_CorrectH_Zaplatka_(rs)

        ' The unioned profile replaces the route's earlier one (readers take RelefLines(0)).
        Me.RelefLines.Clear()
        Me.RelefLines.Add(rs)

    End Sub


    ''' <summary>
    ''' A route with no PublicFile, or whose file is missing, is always treated as updatable.
    ''' </summary>
    Public Function CanUpdate() As Boolean
        If Me.PublicFile Is Nothing Then Return True
        If Not File.Exists(Me.PublicFile) Then Return True
        Dim dt As DateTime = File.GetCreationTime(PublicFile)
        Dim dtM As DateTime = File.GetLastWriteTime(PublicFile)

        ' Returns True when the file is newer than EditDateFile by either creation or write time,
        ' and records the later of the two so an unchanged file is not reported again.
        Dim res = DateTime.Compare(dt, Me.EditDateFile) > 0 Or DateTime.Compare(dtM, Me.EditDateFile) > 0
        ' Example: EditDateFile is 10:00, the file was created at 09:00 and written at 11:00. The
        ' result is True and EditDateFile becomes 11:00, so the next call returns False until the
        ' file changes again.
        If res Then Me.EditDateFile = If(DateTime.Compare(dt, dtM) > 0, dt, dtM)
        Return res
    End Function

    ''' <summary>
    ''' Not serialized, so after a reload it starts at DateTime.MinValue, and the first CanUpdate on
    ''' an existing file returns True.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()>
    Public EditDateFile As DateTime


    ''' <summary>
    ''' Adds LocalDist rounded according to the Oforml_RND setting. Only three setting strings are
    ''' recognised; any other value adds nothing. Math.Round rounds halves to even, so with the 0.1
    ''' setting, 2.25 adds 2.2.
    ''' </summary>
    Public Sub ADD_ROUND_LEN(ByVal LocalDist As Double, ByRef AddRoundLen As Double)
        If psm_Vars.psmSettings.Oforml_RND = "до 0.5 м." Then AddRoundLen += psm_function_system.NUM_ROUND_TYPE(LocalDist)
        If psm_Vars.psmSettings.Oforml_RND = "до 0.1 м." Then AddRoundLen += Math.Round(LocalDist, 1)
        If psm_Vars.psmSettings.Oforml_RND = "до 0.01 м." Then AddRoundLen += Math.Round(LocalDist, 2)
    End Sub

    ''' <summary>
    ''' Same rounding as ADD_ROUND_LEN, but returns the value. An unrecognised setting returns 0.
    ''' </summary>
    Public Function ROUND_LEN(ByVal LocalDist As Double) As Double
        Dim AddRoundLen As Double = 0
        If psm_Vars.psmSettings.Oforml_RND = "до 0.5 м." Then AddRoundLen = psm_function_system.NUM_ROUND_TYPE(LocalDist)
        If psm_Vars.psmSettings.Oforml_RND = "до 0.1 м." Then AddRoundLen = Math.Round(LocalDist, 1)
        If psm_Vars.psmSettings.Oforml_RND = "до 0.01 м." Then AddRoundLen = Math.Round(LocalDist, 2)
        Return AddRoundLen
    End Function
    ''' <summary>
    ''' Sums the rounded lengths of the pipes from trb1 to trb2 inclusive, following GetNextTrb(1).
    ''' Each length is rounded before it is added. With the 0.1 setting, two pipes of 1.04 give 1.0
    ''' + 1.0 = 2.0, not the 2.1 that rounding 2.08 would give. If trb2 is never reached, the walk
    ''' ends at the end of the chain with every pipe from trb1 onward counted.
    ''' </summary>
    Public Function LEN_T1_T2(ByVal trb1 As Communic, ByVal trb2 As Communic) As Double
        Dim Len As Double = 0

        If trb1.AXE.x = trb2.AXE.x Then
            ADD_ROUND_LEN(trb1.Dist(False), Len)
            Return Len
        End If

        Dim t1 As Communic = trb1
        Dim t2 As Communic = trb2

        Do
            Dim dist As Double = t1.Dist(False)
            ADD_ROUND_LEN(dist, Len)
            t1 = t1.GetNextTrb(1)
            If t1 IsNot Nothing Then
                ' Pipes are matched by equal start x, not by object identity.
                If t2.AXE.x = t1.AXE.x Then
                    ADD_ROUND_LEN(t2.Dist(False), Len)
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop
        Return Len
    End Function

    ''' <summary>
    ''' Rebuilds each pipe's sorted list of tie points in profile units. The list holds the pipe's
    ''' start and the x of each crossing that falls on the pipe. The crossing's profile x is divided
    ''' by ms.x to find the pipe in plan units. Example: ms.x = 2, a pipe from 10 to 30, and a
    ''' crossing at profile x 40. Plan x is 20, so the pipe is found and its list becomes 20 (10 ×
    ''' 2) and 40.
    ''' </summary>
    Public Sub CalcPrivazki()
        For i = 0 To Me.Trubs.Count - 1
            Me.Trubs(i).Privazki = New List(Of Double)
        Next
        ' The lists are reset before this check, so a route without crossings ends with every
        ' pipe's list empty, and pipes that no crossing hits stay empty too.
        If Me.Pereses Is Nothing Then Return
        Dim ms1 = Me.ms.x
        For Each p As Communic In Me.Pereses
            Dim Tr As Communic = GetMyTrb(p.ProfPos.x / ms1)
            If Tr IsNot Nothing Then
                If Tr.Privazki.Count = 0 Then
                    Tr.Privazki.Add(Tr.AXE.x * ms1) 'начало трубы
                End If
                Tr.Privazki.Add(p.ProfPos.x)
            End If
        Next

        For Each Tr As Communic In Me.Trubs
            Tr.Privazki.Sort()
        Next
    End Sub

    ''' <summary>
    ''' Returns the first pipe whose span from AXE.x to AXE.base.x, shrunk by 0.3 at both ends,
    ''' strictly contains x. For a pipe from 10 to 20, x = 10.2 gives Nothing and x = 10.5 gives the
    ''' pipe. Points at or near a joint belong to no pipe.
    ''' </summary>
    Public Function GetMyTrb(ByVal x As Double) As Communic
        Dim dOffs = 0.3

        For Each Tr As Communic In Me.Trubs
            If x > Tr.AXE.x + dOffs And x < Tr.AXE.base.x - dOffs Then
                Return Tr
            End If
        Next

        Return Nothing
    End Function
    ''' <summary>
    ''' Finds the highest height, rounded to 2 decimals, over every inner list of pos_zems. It sets
    ''' Hmax to pos_pnts at the same inner index j. Strict &gt; keeps the first of equal maxima.
    ''' With pos_zems Nothing or empty, it returns Single.MinValue and leaves Hmax unchanged.
    ''' </summary>
    Public Function Max_HL(ByRef Hmax As piket) As Double
        Dim H As Double = Single.MinValue
        If Me.pos_zems Is Nothing Then Return H
        For i = 0 To Me.pos_zems.Count - 1
            Dim Item = Me.pos_zems(i)
            For j = 0 To Item.Count - 1
                If Math.Round(Item(j).H, 2) > H Then
                    H = Math.Round(Item(j).H, 2)
                    Hmax = Me.pos_pnts(j)
                End If
            Next
        Next

        Return H
    End Function
    ''' <summary>
    ''' Compares case-insensitively through ToUpper. An empty array gives False.
    ''' </summary>
    Public Function IsNetWorkType(ByVal arr() As String) As Boolean

        For Each item In arr
            If Me.TypeComm.ToUpper = item.ToUpper Then
                Return True
            End If

        Next

        Return False


    End Function

    ''' <summary>
    ''' Takes the higher of the black-ground top (RangeBlackGround.H2.H) and the highest axis piket,
    ''' then returns the absolute distance from _UGor. Example: _UGor 100, HBlack 107.4, HAxe 106
    ''' gives H3 = 107.4. The difference -7.4 becomes -7 through CLng, and the result is 7.
    ''' </summary>
    Public Function CountMaxLevels() As Integer
        Dim H2 As Double = Me.ms.y
        Dim HBlack As Double = Me.RangeBlackGround.H2.H
        Dim HAxe As Double = psm_User.functions.Max_HPiket_Profil_ByTrassa(Me)

        Dim H3 As Double = HBlack
        If HAxe > HBlack Then H3 = HAxe

        Return CInt(Math.Abs(CLng(Me._UGor - H3)))
    End Function

    ''' <summary>
    ''' Sets fixed starting values on the first pipe: both columns visible, a set diameter, the
    ''' given depth and slope, and a vallevo type. It picks the material by plan length and sets
    ''' _UGor only when UG is not the HErrVAl sentinel. Trubs must hold at least one pipe.
    ''' </summary>
    Public Sub RESH_INIT(ByVal UG As Double, ByVal initH As Double, ByVal initUklon As Double)
        Dim Communic As Communic = Me.Trubs(0)
        Dim isGas As Boolean = False
        Communic.LColVis = True
        Communic.RColVis = True

        Communic.SETTER_DIA("315 : 22,0 : d 315")

        ' Segment data is saved before each of the depth and slope setters runs, and again at the
        ' end.
        Me.SaveLocal_Data_Segments(True, False, False)
        Communic.SET_VAL_ZAL(initH, isGas)

        Me.SaveLocal_Data_Segments(True, False, False)
        Communic.SET_VAL_UKLON(initUklon, isGas)

        Communic.SET_TYPE_VALLEVO("ДК-30", isGas)

        If Not FindVallevo(Communic.dtColRight, Nothing) Then
            Communic.SET_TYPE_VALLEVO("ДКСУ-1", True)
        End If

        Dim MatTrb As String = "Труба полимерная со структурированной стенкой DN/ОD SN8 ГОСТ Р 54475-2011"
        ' The threshold is strict: a PlanLen of exactly 2.3 keeps the SN8 string, and 2.31
        ' switches to SN16.
        If Communic.PlanLen > 2.3 Then
            MatTrb = "Труба полимерная со структурированной стенкой DN/ОD SN16 ГОСТ Р 54475-2011"
        End If

        Communic.Mater = MatTrb

        ' Passing HErrVAl() as UG keeps the current _UGor.
        If UG <> psm_function_system.HErrVAl() Then
            Me._UGor = UG
        End If

        Me.SaveLocal_Data_Segments(True, False, False)
    End Sub
    ''' <summary>
    ''' Declared without an As clause, so it returns Object holding a Boolean. tTrs is only tested
    ''' for Nothing, and either argument being Nothing gives False.
    ''' </summary>
    Public Function FindVallevo(ByVal EditCol As DataColdec, ByVal tTrs As List(Of Trassa))
        If tTrs Is Nothing Then Return False
        If EditCol Is Nothing Then Return False
        Return Me.ANALIZE_VALLEVO_MATERIALS(EditCol)
    End Function

    ''' <summary>
    ''' Reverses the route: new position cnt takes a copy of old pipe i counted from the end, with
    ''' start and end heights, start and end x, and left and right column visibility swapped. With 3
    ''' pipes, new 0, 1 and 2 come from old 2, 1 and 0. Any exception is reported as error 809 in a
    ''' message box, and whatever was already changed stays changed.
    ''' </summary>
    Public Sub PipeInvert()
        Try
            Dim cnt = 0
            ' The snapshot is needed because Me.Trubs(cnt) is overwritten while old pipes are
            ' still read. Without it, the second half of the loop would read pipes that were
            ' already reversed.
            Dim trs = trsCopy()
            For i = Me.Trubs.Count - 1 To 0 Step -1
                Me.Trubs(cnt) = trs.Trubs(i).Copy
                Me.Trubs(cnt).AXE.H1 = trs.Trubs(i).AXE.base.H1
                Me.Trubs(cnt).AXE.base.H1 = trs.Trubs(i).AXE.H1
                Me.Trubs(cnt).AXE.x = trs.Trubs(i).AXE.base.x
                Me.Trubs(cnt).AXE.base.x = trs.Trubs(i).AXE.x
                Me.Trubs(cnt).LColVis = trs.Trubs(i).RColVis
                Me.Trubs(cnt).RColVis = trs.Trubs(i).LColVis

                ' Only routes of this TypeComm carry prSecSt over from the snapshot.
                If Me.TypeComm = "Теплосеть" Then
                    Me.Trubs(cnt).prSecSt = trs.Trubs(i).prSecSt
                End If
                cnt += 1
            Next

            ' y gets the old first pipe's start height, which is now the new last pipe's end. x
            ' gets the old last pipe's end height, which is now the new first pipe's start.
            Me.TrassaPiket.y = trs.Trubs(0).AXE.H1.H
            Me.TrassaPiket.x = trs.Trubs(Me.Trubs.Count - 1).AXE.base.H1.H

            Me.SaveLocal_MainData()

            Me.SaveLocal_Data_Segments(False, False, False)

        Catch ex As Exception
            psm_function_system.psm_Msg_Box("Ошибка 809. В функции изменения направления трассы" & vbNewLine & ex.Message, MsgBoxStyle.OkOnly, "ПС Профиль")
        End Try

    End Sub

    Public Sub Pipe_Clear() 'Очистка расширенных данных труб ACAD
        psm_acad_Global.ObjAcfNet.acadnet_Project_XRec_Crear(Me)
    End Sub

    ''' <summary>
    ''' Exact, case-sensitive match, unlike IsNetWorkType.
    ''' </summary>
    Public Function isCanVallevo() As Boolean
        Dim colDec = psm_Vars.GetListTypeNetWork_used_vallevo

        For Each mat As String In colDec
            If Me.TypeComm = mat Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Among Poverhes marked IsCotlovan, it picks the one with the smallest and the one with the
    ''' largest profile x. It returns True only when these are two different objects; a single pit
    ''' gives min = max and so False. When min or max is Nothing, the function returns the Boolean
    ''' default, False.
    ''' </summary>
    Public Function GetMaxAndMinKotlovan(ByRef max As ObjPoverh, ByRef min As ObjPoverh) As Boolean
        Dim maxX As Double = Double.MinValue
        Dim minX As Double = Double.MaxValue

        For Each Pov As ObjPoverh In Me.Poverhes
            If Not Pov.IsCotlovan Then Continue For
            If Pov.ProfPos.x < minX Then
                minX = Pov.ProfPos.x
                min = Pov
            End If

            If Pov.ProfPos.x > maxX Then
                maxX = Pov.ProfPos.x
                max = Pov
            End If
        Next

        If min IsNot Nothing And max IsNot Nothing Then
            Return Not max.Equals(min)
        Else
        End If
    End Function
    ''' <summary>
    ''' Returns the enumeration position of TypeComm in the set, or -1 when it is absent.
    ''' </summary>
    Public Function CanAdd(ByRef tNames As HashSet(Of String)) As Integer
        For i = 0 To tNames.Count - 1
            If tNames(i) = Me.TypeComm Then Return i
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Not created in this file; Find_Svazka adds to it, so it must be set before that call.
    ''' </summary>
    Private _SvjazkaPeres As List(Of Svazka)

    <System.ComponentModel.Browsable(False), _
        System.Xml.Serialization.XmlIgnore()> _
         Public Property SvjazkaPeres() As List(Of Svazka)
        Get
            Return Me._SvjazkaPeres
        End Get
        Set(ByVal value As List(Of Svazka))
            Me._SvjazkaPeres = value
        End Set
    End Property

    ''' <summary>
    ''' Searches the crossings of t, or of the active route when t is Nothing. It looks for one with
    ''' the same axis ID as AddPer whose plan crossing point differs from AddPer's in both x and y.
    ''' Both points must lie on ProjPlanLine. The first such pair is added to this route's
    ''' SvjazkaPeres. Points (5,7) and (5,9) share x, so they are not linked.
    ''' </summary>
    Public Sub Find_Svazka(ByVal ProjPlanLine As piket, _
                ByVal AddPer As Communic, Optional ByVal t As Trassa = Nothing)
        Dim trResult As Trassa = psm_Vars.ActiveTrassa
        If t IsNot Nothing Then
            trResult = t
        End If

        If trResult Is Nothing Then Return

        For Each cm As Communic In trResult.Pereses
            If cm.AXE.ID = AddPer.AXE.ID Then
                If Not cm.CrossPlan.x = AddPer.CrossPlan.x And Not cm.CrossPlan.y = AddPer.CrossPlan.y Then
                    If ProjPlanLine.InLine(New piket(AddPer.CrossPlan.x, AddPer.CrossPlan.y, Nothing, Nothing, Nothing, Nothing, "", False), Nothing, 0) And _
                            ProjPlanLine.InLine(New piket(cm.CrossPlan.x, cm.CrossPlan.y, Nothing, Nothing, Nothing, Nothing, "", False), Nothing, 0) Then
                        Me.SvjazkaPeres.Add(New Svazka(cm, AddPer))
                        Exit For
                    End If
                End If
            End If
        Next

    End Sub


    Public Sub ResetDrawDia()
        For Each tr As Communic In Me.Trubs
            tr.DrawDia = -1
        Next
    End Sub

#Region "ЗАЛОЖЕНИЕ"


    ''' <summary>
    ''' Builds one coloured strip for each segment of RelefLines(0). A strip is BrhSignal when any
    ''' pipe's zone top at the segment's start or end rises above ground minus the control depth,
    ''' and BrhZal otherwise. The control value is divided by 1000: 1200 gives 1.2. Ground 150.0
    ''' gives a limit of 148.8, and a zone top of 149.0 makes the strip a signal.
    ''' </summary>
    Public Sub Calc_Zalojenie()
        If Me.HZalojenieControl <= 0 Then Return
        Dim hz As Double = Me.HZalojenieControl / 1000

#Region "painting"

        Dim zal = False

        If Me.RelefLines Is Nothing Then Return
        Dim rs As piket = Nothing

        ' An empty RelefLines makes the indexer throw; this catch turns that into a quiet return.
        Try
            rs = Me.RelefLines(0)
        Catch ex As Exception
            Return
        End Try

        If rs Is Nothing Then Return
        rs.Reset()
        ' pz is cleared only after every early return has passed, so an early return leaves the
        ' previous strips in place.
        Me.pz.Clear()

        While rs.MoveNext
            Dim x(1) As Single
            Dim y(1) As Single
            zal = False

            x(0) = rs.Current.x
            y(0) = rs.Current.H1.H

            x(1) = rs.Current.base.x
            y(1) = rs.Current.base.H1.H

            ' An exception while testing one segment drops that segment's strip and leaves a gap.
            Try
                For Each t As Communic In Me.Trubs
                    ' A pipe with no zone at the segment start is skipped entirely, including the
                    ' end-point test that is nested inside this check.
                    Dim Zone = t.prHZone(rs.Current.x, True)
                    If Zone IsNot Nothing Then
                        Dim lim As Double = rs.Current.H1.H - hz
                        If Zone.H2.H > lim Then
                            zal = True
                            Exit For
                        End If
                        'from base
                        If rs.Current.base IsNot Nothing Then
                            Dim lim2 As Double = psm_function_system.HErrVAl()
                            If rs.Current.base IsNot Nothing Then
                                lim2 = rs.Current.base.H1.H - hz
                            End If
                            Dim Zone2 = t.prHZone(rs.Current.base.x, True)
                            If Zone2 IsNot Nothing Then
                                If Zone2.H2.H > lim2 Then
                                    zal = True
                                    Exit For
                                End If
                            End If
                        End If

                    End If
                Next
                Dim xy(1) As PointF
                xy(0) = New PointF(x(0), y(0))
                xy(1) = New PointF(x(1), y(1))

                Me.pz.Add(New psm_Global.RegionColor(xy, IIf(zal, psm_Vars.BrhSignal, psm_Vars.BrhZal)))
            Catch ex As Exception
            End Try



        End While
#End Region

    End Sub

    ''' <summary>
    ''' Maps each strip to screen coordinates: x = centre + x × mas_Global, and y = centre − y × ky
    ''' × mas_Global, since screen y grows downward. It fills a quadrilateral from the ground line
    ''' down by hz × ky × mas_Global. Example: centre (100,500), ky 10, mas 1, point (20,30), hz 1.2
    ''' give x 120, top 200 and bottom 212. Conversion to Integer rounds halves to even.
    ''' </summary>
    Public Sub draw_Zalojenie(ByRef gr As Graphics, ByVal ky As Double, _
                              ByVal mas_Global As Double, ByVal PntCentr As Point)
        If Me.pz Is Nothing Then Return
        Dim hz As Double = Me.HZalojenieControl / 1000
        For Each pzv In Me.pz

            Dim x(1) As Integer
            Dim y(1) As Integer
            Dim hf(1) As Integer

            x(0) = PntCentr.X + pzv.pz(0).X * mas_Global
            x(1) = PntCentr.X + pzv.pz(1).X * mas_Global
            y(0) = PntCentr.Y - pzv.pz(0).Y * ky * mas_Global
            y(1) = PntCentr.Y - pzv.pz(1).Y * ky * mas_Global

            hf(0) = y(0) + hz * ky * mas_Global
            hf(1) = y(1) + hz * ky * mas_Global


            Dim xy(3) As Point
            xy(0) = New Point(x(0), y(0))
            xy(1) = New Point(x(1), y(1))

            xy(2) = New Point(x(1), hf(1))
            xy(3) = New Point(x(0), hf(0))

            gr.FillPolygon(pzv.abrush, xy)

        Next

    End Sub
#End Region

  
    ''' <summary>
    ''' Returns the first non-empty TRS_INFO entry whose trsHandle equals this axis ID.
    ''' </summary>
    Public Function fp3d() As psm_Global.Trsinfo
        If psm_Vars.TRS_INFO Is Nothing Then Return Nothing
        For Each bd As psm_Global.Trsinfo In psm_Vars.TRS_INFO
            If bd IsNot Nothing Then
                If bd.trsHandle = Me.AXE.ID Then Return bd
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The slot is set to Nothing rather than removed, so other entries keep their indices; fp3d
    ''' skips such slots.
    ''' </summary>
    Public Sub fp3d_reset()
        If psm_Vars.TRS_INFO Is Nothing Then Return
        For i = 0 To psm_Vars.TRS_INFO.Count - 1
            If psm_Vars.TRS_INFO(i) IsNot Nothing Then
                If psm_Vars.TRS_INFO(i).trsHandle = Me.AXE.ID Then
                    psm_Vars.TRS_INFO(i) = Nothing
                    Exit For
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Walks the stored p3d chain in step with the pipes. The cursor advances only when a pipe's
    ''' plan segment start and end match the current stored segment exactly in 2D, and the stored
    ''' heights are then copied. A pipe that does not match leaves the cursor where it is, so a
    ''' later pipe can still match. An exception ends the loop, but the save still runs.
    ''' </summary>
    Public Sub load_from_p3d()
        If Me.Trubs Is Nothing Then Return
        Dim fp = fp3d()
        If fp Is Nothing Then Return
        fp.p3d.Reset()
        ' Places the cursor on the first stored segment before matching begins.
        fp.p3d.MoveNext()
        For Each tr As Communic In Me.Trubs
            Dim pcr = tr.AXE.PlanSegment
            Try
                If pcr.PntEqual2D(fp.p3d.Current, 0, 0) And pcr.base.PntEqual2D(fp.p3d.Current.base, 0, 0) Then
                    tr.AXE.H1 = New descrH(fp.p3d.Current.H1.H, "не определен")
                    tr.AXE.base.H1 = New descrH(fp.p3d.Current.base.H1.H, "не определен")
                    fp.p3d.MoveNext()
                End If

            Catch ex As Exception
                Exit For
            End Try
        Next

        Me.SaveLocal_Data_Segments(True, False, False)
    End Sub

    ''' <summary>
    ''' Collects the non-Nothing results of add_Next_Pnt for each index of allingLines. When
    ''' allingLines is Nothing, the result is an empty list.
    ''' </summary>
    Public Function MakeLine_Zem_ING(ByVal dH As Double) As List(Of piket)
        Dim res As New List(Of piket)
        If Me.allingLines IsNot Nothing Then
            For i = 0 To Me.allingLines.Count - 1
                Dim ln = psm_User.functions.add_Next_Pnt(i, Me.allingLines, dH)
                If ln IsNot Nothing Then
                    res.Add(ln)
                End If
            Next
        End If

        Return res
    End Function

    ''' <summary>
    ''' Builds one copy of the relief line RelefLines(0) for each offset in dH, lowered by that
    ''' offset. It then adds the same list once for each pipe, so Levels gets references to one
    ''' shared list. For dH {0.5, 1.0} and 3 pipes, Levels gains 3 entries, each holding the same 2
    ''' lines. Levels must not be Nothing.
    ''' </summary>
    Public Sub MakeLine_Zem_BLK(ByVal dH() As Double, ByRef Levels As List(Of List(Of piket)))

        If Me.RelefLines Is Nothing Then Return
        Dim pz As piket = Me.RelefLines(0)

        Dim rs As New List(Of piket)

        For Each Hd As Double In dH
            Dim temp As piket = Nothing
            pz.Reset()
            While pz.MoveNext
                If temp Is Nothing Then
                    temp = New piket(pz.Current.x, pz.Current.H1.H - Hd, Nothing, Nothing, Nothing, Nothing, "", False)
                Else
                    temp.Add(New piket(pz.Current.x, pz.Current.H1.H - Hd, Nothing, Nothing, Nothing, Nothing, "", False))
                End If

            End While

            temp.Add(New piket(pz.Current.x, pz.Current.H1.H - Hd, Nothing, Nothing, Nothing, Nothing, "", False))
            rs.Add(temp)
        Next
        For Each t As Communic In Me.Trubs
            Levels.Add(rs)

        Next
    End Sub

    ''' <summary>
    ''' Builds the trench-bottom polyline in profile units (x × ms.x). The first pipe without a
    ''' predecessor starts res, so iteration must reach that pipe first. Where a pipe's trench level
    ''' equals the level at the previous pipe's end, a single point is added. Otherwise three points
    ''' form a step centred on the joint. Its half-width is 0.5 × ms, plus cDia/2000 × ms when the
    ''' left column is visible. After a pipe with no successor, its end point is added.
    ''' </summary>
    Public Function MakeLine_Transhea() As piket
        Dim ms = Me.ms.x
        Dim res As piket = Nothing
        For Each t As Communic In Me.Trubs

            Dim transh As Double = psm_User.functions.psm_GetNizTranshei(t, False, False, False)
            Dim NewTrbX As Double = t.AXE.x * ms
            Dim PrevT As Communic = t.GetPrevTrb(1)
            If PrevT IsNot Nothing Then
                Dim prevTrans As Double = psm_User.functions.psm_GetNizTranshei(PrevT, True, False, False)
                If prevTrans = transh Then
                    res.Add(New piket(NewTrbX, transh, Nothing, Nothing, Nothing, Nothing, "", False))
                Else
                    Dim offset As Double = 0.5 * ms
                    If t.IsColVis(False) Then
                        offset += ((t.dtColLeft.cDia / 2000) * ms)
                    End If

                    ' Example: ms 1, joint at 50, previous level 98.0, new level 97.5, no column.
                    ' The points are (49.5,98.0), (49.5,97.5) and (50.5,97.5), so the drop comes
                    ' first. When the level rises, the flat part comes first.
                    If prevTrans > transh Then
                        res.Add(New piket(NewTrbX - offset, prevTrans, Nothing, Nothing, Nothing, Nothing, "", False))
                        res.Add(New piket(NewTrbX - offset, transh, Nothing, Nothing, Nothing, Nothing, "", False))
                        res.Add(New piket(NewTrbX + offset, transh, Nothing, Nothing, Nothing, Nothing, "", False))
                    Else
                        res.Add(New piket(NewTrbX - offset, prevTrans, Nothing, Nothing, Nothing, Nothing, "", False))
                        res.Add(New piket(NewTrbX + offset, prevTrans, Nothing, Nothing, Nothing, Nothing, "", False))
                        res.Add(New piket(NewTrbX + offset, transh, Nothing, Nothing, Nothing, Nothing, "", False))
                    End If

                End If
            Else
                res = New piket(NewTrbX, transh, Nothing, Nothing, Nothing, Nothing, "", False)
            End If

            If t.GetNextTrb(1) Is Nothing Then
                Dim transh2 = psm_User.functions.psm_GetNizTranshei(t, True, False, False)
                Dim NextTrbX As Double = t.AXE.base.x * ms
                res.Add(New piket(NextTrbX, transh2, Nothing, Nothing, Nothing, Nothing, "", False))
            End If

        Next

        Return res


    End Function


    <System.Xml.Serialization.XmlIgnore()> _
    <System.ComponentModel.Browsable(False)> _
    Public Property pos_uch() As List(Of POS_UCHASTOK)
        Get
            Return _pos_uch
        End Get
        Set(ByVal value As List(Of POS_UCHASTOK))
            _pos_uch = value
        End Set
    End Property
    Dim _pos_uch As List(Of POS_UCHASTOK)
    ''' <summary>
    ''' For each pipe whose span contains x1 (both ends inclusive), it samples from x1 in steps of
    ''' ScanH while x stays ≤ x2, using that pipe's axis throughout. x1 10, x2 12 and step 1 give
    ''' samples at 10, 11 and 12. The return value is the mean of (ground − axis + DH2). OtmSr is
    ''' the mean of (axis − DH2), and HZem is the first ground height found.
    ''' </summary>
    Public Function MidHFromInterval(ByVal x1 As Double, ByVal x2 As Double, _
                        ByVal ScanH As Double, ByVal codeZem As Integer, _
                           ByRef OtmSr As Double, ByRef HZem As Double, ByVal forLast As Boolean) As Double
        HZem = -999
        Dim IT_NUM As Integer = 0

        Dim otmsum_str As String = 0
        Dim hsum_str As String = 0
        For Each Tr As Communic In Me.Trubs
            Dim x As Double = x1
            If x >= Tr.AXE.x And x <= Tr.AXE.base.x Then
                While True
                    ' Only the last pipe passes forLast on to pGetCurrentH.
                    Dim z1 As Boolean = (Tr.GetNextTrb(1) Is Nothing And forLast)
                    Dim pAxe As piket = Tr.AXE.pGetCurrentH(x, z1)
                    Dim pZem As piket = Me.GetIngZemPiket(x * ms.x)

                    If pZem IsNot Nothing And pAxe IsNot Nothing Then

                        If pZem.H1 IsNot Nothing And pAxe.H1 IsNot Nothing Then
                            ' HZem stays -999 when no sample has both heights.
                            If HZem = -999 Then
                                HZem = pZem.H1.H
                            End If

                            Dim otm As Double = pZem.H1.H - pAxe.H1.H
                            otm += Tr.DH2()
                            otmsum_str += otm
                            hsum_str += pAxe.H1.H - Tr.DH2()
                            IT_NUM += 1
                        End If

                    End If

                    x += ScanH
                    If x > x2 Then
                        Exit While
                    End If
                End While

            End If
        Next
        OtmSr = hsum_str / IT_NUM
        Return otmsum_str / IT_NUM

    End Function


    ''' <summary>
    ''' Bands of Hsr: below 3 → 0, [3, 3.6) → 1, [3.6, 4.1) → 2, [4.1, 4.6) → 3, [4.6, 5) → 4, [5,
    ''' 6) → 5, and 6 or more → 6. Example: 4.1 gives 3. NaN matches no band and returns the Integer
    ''' default, 0.
    ''' </summary>
    Public Function SelectTypePOS(ByVal Hsr As Double) As Integer
        If Hsr < 3 Then
            Return 0
        ElseIf Hsr >= 3 And Hsr < 3.6 Then
            Return 1
        ElseIf Hsr >= 3.6 And Hsr < 4.1 Then
            Return 2

        ElseIf Hsr >= 4.1 And Hsr < 4.6 Then
            Return 3

        ElseIf Hsr >= 4.6 And Hsr < 5 Then
            Return 4

        ElseIf Hsr >= 5 And Hsr < 6 Then
            Return 5
        ElseIf Hsr >= 6 Then
            Return 6

        End If


    End Function
    <System.Xml.Serialization.XmlIgnore()> _
    <System.ComponentModel.Browsable(False)> _
    Public Property pos_zems() As List(Of List(Of piket))
        Get
            Return _pos_zems
        End Get
        Set(ByVal value As List(Of List(Of piket)))
            _pos_zems = value
        End Set
    End Property
    Dim _pos_zems As List(Of List(Of piket))

    ''' <summary>
    ''' Max_HL reads pos_pnts(j) for inner index j of pos_zems, so these two are expected to line up
    ''' by index.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
   <System.ComponentModel.Browsable(False)> _
    Public Property pos_pnts() As arrPikets
        Get
            Return _pos_pnts
        End Get
        Set(ByVal value As arrPikets)
            _pos_pnts = value
        End Set
    End Property
    Dim _pos_pnts As arrPikets

End Class
End Namespace
