' Models one cross-section of a pipe run for a property grid. It holds up to six pipe objects, a
' channel, a base, and the section type string that picks the branches in the geometry methods.
' GetArrayTrub is the hub: it returns the active pipes with the highest number first, so pipe
' number n sits at index uTCount − n. That rule drives every lookup of the main pipe through
' MainNumberTrub. Geometry methods combine the pipes' DIST and DIST_AXE distances with channel and
' base sizes in millimetres, then turn results into metres for areas, drawing extents and profile
' levels. MaxD writes TrubIndexMaxD and PLAN_W rewrites each pipe's gCentr, so code that reads
' those values, such as Range, depends on those calls having run.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.sys_prFilter
Imports obmevel.psm_knl.psm_User

Namespace psm_uni_Sec
<Serializable()> _
Public Class psm_Universal_Sec
    Inherits sys_filter_propertyBase

    ''' <summary>
    ''' Returns the CATALOG of the main pipe. GetIndexTrubMainD turns the pipe number into an array
    ''' index because GetArrayTrub is reversed; with 3 pipes and main pipe 1, the index is 2, which
    ''' holds Truba1.
    ''' </summary>
    Public Function GetNainMaterialCatalogName() As String
        Dim ind = GetIndexTrubMainD()
        Dim strb = Me.GetArrayTrub
        Return strb(ind).CATALOG
    End Function
    ''' <summary>
    ''' Builds a readable description: a laying phrase chosen by section type, then the given
    ''' intervals, the pipe summary from GET_INFO_TRUBS, and NumSecList in parentheses. For
    ''' collector and other types no branch matches, so the text starts directly with the intervals
    ''' part.
    ''' </summary>
    Public Function USER_DECRIPTION_SEC(ByVal Intervals As String) As String
        Dim s = ""
        If Log_AnyKanal Then
            s = "Прокладка "
            ' A KHpol of zero selects the block-channel wording and skips the size text; any other
            ' value goes on to the monolithic or tray wording and the size suffix.
            If CInt(GKanal.KHpol) = 0 Then
                s = s & " в сборном канале из блоков ФБС с засыпкой песком"
            Else
                ' Log_KanZap and Log_KanOp test SecType for different exact strings, so at most
                ' one of these two phrases is added, and the tray phrase is added only when
                ' neither matches.
                If Log_KanZap() Then s = s & " в монолитном канале с засыпкой песком"
                If Log_KanOp() Then s = s & " в монолитном канале на скользящих опорах"

                If Log_KanOp() = False And Log_KanZap() = False Then s = s & " в сборном лотковом канале"

                ' Inner size is InН×InW in metres; the outer height adds KHpol and kHPER.h1, and
                ' the outer width adds Kw on both sides. Example: InН 1200, InW 1500, KHpol 100,
                ' h1 150, Kw 120 gives "1.2х1.5 м (наружный размер 1.45х1.74м)".
                s = s & " внутренним разм. " & GKanal.InН / 1000 & "х" & GKanal.InW / 1000 & " м (наружный размер " & (GKanal.InН / 1000 + CInt(GKanal.KHpol) / 1000 + GKanal.kHPER.h1 / 1000).ToString & "х" & ((GKanal.InW + 2 * CInt(GKanal.Kw)) / 1000).ToString & "м)"
            End If
        ElseIf Log_Grunt Then
            s = "Бесканальная прокладка на"
            ' With no Osnovanie object, the description keeps only the opening phrase and no base
            ' wording.
            If Not Osnovanie Is Nothing Then
                If Osnovanie.OnovanieOnlyPesok Then
                    s = s & " песчаном"
                Else
                    ' hmonolit is checked before hCh, so when both are non-zero only the
                    ' monolithic wording appears.
                    If Osnovanie.hmonolit <> 0 Then
                        s = s & " монолитном ж/б "
                    ElseIf Osnovanie.hCh <> 0 Then
                        s = s & " щебенночном "
                    End If
                End If
                s = s & " основание"
                ' The concrete-preparation phrase depends only on a positive Osnovanie.h,
                ' independent of which base wording was chosen above.
                If Osnovanie.h > 0 Then s &= " c бетонной подготовкой"
            End If

        ElseIf Log_Pov() Then
            s = "Наземная прокладка на скользящих опорах"
        End If

        s = s & " (" & Intervals & ") "
        s = s & "Трубы: " & GET_INFO_TRUBS()
        s = s & "(" & NumSecList & ")"
        Return s
    End Function
    ''' <summary>
    ''' Run-length encodes the EDIT_DIAMETR values of the pipes in array order (highest pipe number
    ''' first). Example: diameters 219, 219, 159 give "2Дн219; 1Дн159; ". It reads strb(0), so it
    ''' needs GetArrayTrub to return at least one pipe.
    ''' </summary>
    Public Function GET_INFO_TRUBS() As String
        Dim s = ""
        Dim strb = Me.GetArrayTrub
        Dim d1 As String = strb(0).EDIT_DIAMETR
        Dim d2 As String = strb(0).EDIT_DIAMETR
        Dim CountTrb As Integer = 1

        ' Equal consecutive diameters are grouped, and the last group is added after the loop.
        For i = 1 To uTCount - 1
            If d1 = strb(i).EDIT_DIAMETR And d2 = strb(i).EDIT_DIAMETR Then
                CountTrb += 1
            Else
                s = s & CountTrb.ToString & "Дн" & d1 & "; "
                CountTrb = 1

                Try
                    d1 = strb(i).EDIT_DIAMETR
                    d2 = strb(i).EDIT_DIAMETR
                Catch ex As Exception
                    Exit For
                End Try
            End If
        Next
        s = s & CountTrb.ToString & "Дн" & d1 & "; "
        Return s
    End Function
    ''' <summary>
    ''' Sand layer area in square metres for channel types; every other type returns 0. Width is
    ''' GetKanW(0) plus Osnovanie.w once for a positive h and once more for a positive hCh. Example:
    ''' GetKanW 2000, w 100, both positive, hpesok 150 gives 2.2 × 0.15 = 0.33.
    ''' </summary>
    Public Function S_pesok_osnovanie() As Double
        If Osnovanie.hpesok <= 0 Then Return 0
        If Log_AnyKanal Then
            Dim qw = GetKanW(0)
            If Osnovanie.h > 0 Then qw += Osnovanie.w
            If Osnovanie.hCh > 0 Then qw += Osnovanie.w
            Return qw / 1000 * (Osnovanie.hpesok / 1000)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Returns the outline polyline above a waterproofed channel and reports areas through the
    ''' ByRef arguments. Ground and surface types fill a_pes_bk and a_trb_bk and return Nothing. A
    ''' channel whose GidroYesNo is not "Да", and any other type, returns an empty list.
    ''' </summary>
    Public Function Set_gidroIzol_Axis(ByVal km As Double, _
                    ByVal wg As Integer, Optional ByVal OnlyHkanal As Boolean = False,
                    Optional ByRef a_osn_bet As Double = 0, Optional ByRef a_osn_pes As Double = 0,
                    Optional ByRef a_pes_bk As Double = 0, Optional ByRef a_trb_bk As Double = 0) As List(Of piket)
        With Me
            Dim osn As New List(Of piket)
            ' wadd_Stenky2 stays 0 in this method, so every coordinate that adds it keeps its
            ' value.
            Dim wadd_Stenky2 As Integer = 0
            Dim strb = .GetArrayTrub
            Dim dmax As Double = 0
            Dim SsredTrb As Double = 0
            ' Every pipe adds to SsredTrb and dmax.
            ' Despite its name, dmax holds the largest radius in metres.
            For i = 0 To .uTCount - 1
                Dim rtr = strb(i).trbD() / 2000
                ' SsredTrb sums the pipe cross-section areas in square metres; two 500 mm pipes
                ' give 2 × π × 0.25² ≈ 0.393.
                SsredTrb += Math.PI * rtr * rtr
                dmax = Math.Max(dmax, rtr)
            Next
            If .Log_Beskanal Then
                ' Fill width is PLAN_W plus the first pipe's right distance and the last pipe's
                ' left distance. The bottom layer uses Fniz, and the upper layer spans Verh plus
                ' the largest radius minus the pipe areas. Example: width 2.0 m, Fniz 300, Verh
                ' 300, radius 0.25 gives 0.6 + (1.1 − 0.393) ≈ 1.307.
                Dim LeftTMid = strb(0).DIST.Right / 1000
                Dim RihTmid = strb(.uTCount - 1).DIST.Left / 1000
                Dim L_Mid = .PLAN_W / 1000
                L_Mid += LeftTMid + RihTmid
                Dim F_pesbk = L_Mid * (.Fniz / 1000)
                Dim F_pesvr = L_Mid * (.Verh / 1000 + dmax) - SsredTrb
                a_pes_bk = F_pesbk + F_pesvr
                a_trb_bk = SsredTrb
                Return Nothing
            End If
            If .Log_AnyKanal Then

                With .GKanal

                    If .GidroYesNo = "Да" Then
                        Dim qw = GetKanW(0)
                        ' When the channel's inner width is set directly (isVisInW), InW replaces
                        ' the width summed from the pipes.
                        If Me.GKanal.isVisInW And Me.Log_AnyKanal Then qw = GKanal.InW
                        ' Only the filled channel reports sand and pipe areas; the supports
                        ' channel leaves those ByRef outputs unchanged.
                        If Me.Log_KanZap Then
                            Dim F_pesbk = qw / 1000 * (Me.Fniz / 1000)
                            Dim F_pesvr = qw / 1000 * (Me.Verh / 1000 + dmax) - SsredTrb
                            a_pes_bk = F_pesbk + F_pesvr
                            a_trb_bk = SsredTrb
                        End If

                        ' Although named mindmid, this ends as the largest trbD of all pipes
                        ' because each step takes Math.Max.
                        Dim mindmid As Double = strb(0).trbD()
                        For i = 1 To Me.uTCount - 1
                            mindmid = Math.Max(mindmid, strb(i).trbD())
                        Next


                        ' Xbeg and Xend lie Kw outside the inner width on each side, scaled by km.
                        ' Example: km 10, Kw 100, qw 1500 gives −10 and 160, with pwMidle at 75.
                        Dim Xbeg = -.Kw / km - wadd_Stenky2
                        Dim Xend = (qw + .Kw + wadd_Stenky2) / km
                        Dim pwMidle = Xbeg + (Xend - Xbeg) / 2
                        Dim dh = .HiGidro / km + wadd_Stenky2
                        ' With OnlyHkanal, dh is 0, so Y1 becomes 0 and the outline starts at the
                        ' base line instead of HiGidro below H1.
                        If OnlyHkanal Then dh = 0

                        ' GetverhTRB returns metres; multiplying by 1000 brings it back to
                        ' millimetres.
                        Dim HUp = Me.GetverhTRB * 1000
                        Dim HdnGl1 As Double = IIf(Me.Log_KanOp, 0, -Me.Fniz / km)

                        ' On supports, the reference height is the highest pipe top from
                        ' GetverhTRB; otherwise it is the largest diameter over km. Both then add
                        ' Fverh(False) over km.
                        Dim H1 As Double = IIf(Me.Log_KanOp, HUp + Me.Fverh(False) / km - wadd_Stenky2, mindmid / km + Me.Fverh(False) / km - wadd_Stenky2)
                        Dim Y1 = IIf(dh > 0, H1 - dh, 0)
                        Dim QW1 = (qw + 2 * .Kw) / km
                        Dim QW2 = .kHPER.w1 / km
                        ' Dw compares the kHPER.w1 width with the outer channel width and picks
                        ' the shape. A positive Dw steps out at H1 before rising by H2. A negative
                        ' Dw slopes inward from Xbeg and Xend up to H1 + H2. Zero goes straight to
                        ' the top.
                        Dim Dw = (QW2 - QW1)

                        ' HY is the crown rise added only at the midpoint, 0.003 times half of w1
                        ' times km; w1 2000 and km 10 give 30.
                        Dim HY = 0.003 * (.kHPER.w1 / 2 * km)
                        Dim H2 = .kHPER.h1 / km
                        ' The outline opens at (Xbeg, Y1) and is closed by (Xend, Y1) below, so
                        ' the points run left to right over the top.
                        osn.Add(New piket(Xbeg, Y1))
                        If Dw > 0 Then
                            osn.Add(New piket(Xbeg, H1))
                            osn.Add(New piket(Xbeg - Dw / 2 + wadd_Stenky2, H1))
                            osn.Add(New piket(Xbeg - Dw / 2 + wadd_Stenky2, H1 + H2 + 2 * wadd_Stenky2))
                            osn.Add(New piket(pwMidle, H1 + H2 + HY + 2 * wadd_Stenky2))
                            osn.Add(New piket(Xend + Dw / 2 - wadd_Stenky2, H1 + H2 + 2 * wadd_Stenky2))
                            osn.Add(New piket(Xend + Dw / 2 - wadd_Stenky2, H1))
                            osn.Add(New piket(Xend, H1))
                        ElseIf Dw < 0 Then
                            osn.Add(New piket(Xbeg, H1 + wadd_Stenky2))
                            osn.Add(New piket(Xbeg - Dw / 2, H1 + H2 + 2 * wadd_Stenky2))
                            osn.Add(New piket(pwMidle, H1 + H2 + HY + 2 * wadd_Stenky2))
                            osn.Add(New piket(Xend + Dw / 2, H1 + H2 + 2 * wadd_Stenky2))
                            osn.Add(New piket(Xend, H1 + wadd_Stenky2))

                        Else
                            osn.Add(New piket(Xbeg, H1 + H2 + 2 * wadd_Stenky2))
                            osn.Add(New piket(pwMidle, H1 + H2 + HY + 2 * wadd_Stenky2))
                            osn.Add(New piket(Xend, H1 + H2 + 2 * wadd_Stenky2))
                        End If

                        osn.Add(New piket(Xend, Y1))
                        ' Extends the outline down through the base layers. Left points are
                        ' inserted at the front and right points appended at the end, so the list
                        ' stays one path from bottom left to bottom right. The start level sits
                        ' Niz + KHpol (filled) or Fniz + KHpol (supports) below zero, over km.
                        If OnlyHkanal Then
                            Dim ss = 100
                            Dim ylevel = 0.0
                            If Me.Log_KanZap Then ylevel -= (Me.Niz + CInt(Me.GKanal.KHpol)) / km
                            If Me.Log_KanOp Then ylevel -= (Me.Fniz + CInt(Me.GKanal.KHpol)) / km
                            osn.Add(New piket(Xend, ylevel))
                            osn.Insert(0, New piket(Xbeg, ylevel))

                            ' Each base layer steps outward by iaas × ss beyond the channel on
                            ' both sides. Its area is (2·iaas·ss + Xend − Xbeg)/1000 ×
                            ' thickness/1000. Example: span 1700, iaas 1, thickness 100 gives 1.9
                            ' × 0.1 = 0.19.
                            Dim iaas = 1
                            If Not Me.Osnovanie Is Nothing Then
                                If Me.Osnovanie.h > 0 Then
                                    osn.Add(New piket(Xend + iaas * ss, ylevel))
                                    osn.Insert(0, New piket(Xbeg - iaas * ss, ylevel))
                                    ylevel = ylevel - Me.Osnovanie.h / km
                                    osn.Add(New piket(Xend + ss, ylevel))
                                    osn.Insert(0, New piket(Xbeg - iaas * ss, ylevel))
                                    Dim l = 2 * iaas * ss + (Xend - Xbeg)
                                    Dim ww = Me.Osnovanie.h / 1000
                                    a_osn_bet = l / 1000 * ww
                                End If
                                ' The crushed-stone area is added into a_osn_bet, the same output
                                ' as the concrete layer. iaas rises only for present hCh and
                                ' hpesok layers, so the sand step is 2·ss without crushed stone
                                ' and 3·ss with it.
                                If Me.Osnovanie.hCh > 0 Then
                                    iaas += 1
                                    osn.Add(New piket(Xend + iaas * ss, ylevel))
                                    osn.Insert(0, New piket(Xbeg - iaas * ss, ylevel))
                                    ylevel = ylevel - Me.Osnovanie.hCh / km
                                    osn.Add(New piket(Xend + iaas * ss, ylevel))
                                    osn.Insert(0, New piket(Xbeg - iaas * ss, ylevel))
                                    Dim ll = 2 * iaas * ss + (Xend - Xbeg)
                                    Dim ww = Me.Osnovanie.hCh / 1000
                                    a_osn_bet += ll / 1000 * ww
                                End If
                                If Me.Osnovanie.hpesok > 0 Then
                                    iaas += 1
                                    osn.Add(New piket(Xend + iaas * ss, ylevel))
                                    osn.Insert(0, New piket(Xbeg - iaas * ss, ylevel))
                                    ylevel = ylevel - Me.Osnovanie.hpesok / km
                                    osn.Add(New piket(Xend + iaas * ss, ylevel))
                                    osn.Insert(0, New piket(Xbeg - iaas * ss, ylevel))

                                    Dim l = 2 * iaas * ss + (Xend - Xbeg)
                                    Dim ww = Me.Osnovanie.hpesok / 1000
                                    a_osn_pes = l / 1000 * ww
                                End If
                            End If
                        End If
                    End If
                End With
            End If
            Return osn
        End With
    End Function

#Region "PropertySync"

    ''' <summary>
    ''' Hidden from the grid and excluded from XML; USER_DECRIPTION_SEC appends it in parentheses.
    ''' </summary>
    <Browsable(False), System.Xml.Serialization.XmlIgnore()> _
    Public Property NumSecList As Integer = 0

    <Browsable(False), System.Xml.Serialization.XmlIgnore()> _
    Public Property SHeader As String = ""

#End Region

#Region "shared"

    ''' <summary>
    ''' The Log_* predicates, VisOsn and the grid filters compare SecType with these exact texts,
    ''' trailing periods included, so renaming an entry here breaks those comparisons. _secType
    ''' takes its default from DefVal, which works because this field is declared and initialised
    ''' first.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
    Public SecTypes = New sValues({"в грунте.", _
                           "в канале засыпном.", _
                           "в канале на опорах.", _
                           "на поверхности на ФБС.", _
                           "Коллектор Круг.сеч.", _
                           "Коллектор Прям.сеч.", "Кабельная линия", "В обойме"})
    ''' <summary>
    ''' Counts the items equal to d in a 1-based Collection and removes them, walking backwards so a
    ''' removal does not shift indexes still to be visited. Example: {"219","219","159"} with d 219
    ''' returns 2 and leaves {"159"}; a second call for 219 returns 0. Any failure of the whole loop
    ''' returns 0.
    ''' </summary>
    Private Function GetCountLoacal(ByVal d As Integer, ByRef coll As Collection) As Integer
        Try
            Dim cnt As Integer = 0
            Dim c = coll.Count
            For i = c To 1 Step -1
                Try
                    If coll.Item(i) = d Then
                        cnt += 1
                        coll.Remove(i)
                    End If
                Catch
                End Try
            Next
            Return cnt
        Catch
            Return 0
        End Try


    End Function

#End Region

#Region "properties_my_Universal"
    ''' <summary>
    ''' Scale denominator; the default 20 reads as "1:20" in masOutShow.
    ''' </summary>
    Private _masOut As Integer = 20
    Private _masOutS As String
    Private TrubIndexMaxD As Integer = 1
    <Browsable(False)> Public Property masOut As Integer
        Get
            Return _masOut
        End Get
        Set(value As Integer)
            _masOut = value
        End Set
    End Property
    ''' <summary>
    ''' Shows the scale as "1:n". The setter takes the part after the colon, so "1:50" stores 50;
    ''' text without a colon or with a non-numeric part throws inside the Try and leaves the scale
    ''' unchanged.
    ''' </summary>
    <Xml.Serialization.XmlIgnore, DisplayName("Масштаб"), Category(" Общие"), TypeConverter(GetType(DynamicPropertyList))> Public Property masOutShow As String
        Get
            Return "1:" & _masOut.ToString
        End Get
        Set(value As String)
            Try
                _masOut = value.Split(":")(1)
            Catch ex As Exception

            End Try

        End Set
    End Property

    Private _Sim As String
    ''' <summary>
    ''' An empty stored value reads as "Да" and is written back, so the default sticks after the
    ''' first read.
    ''' </summary>
    <DisplayName("Симметричность"), Description("Устанавливает симметричность конструкции, при задании размеров слева/справа"), Category("Размеры для труб"), TypeConverter(GetType(DynamicPropertyList)), DynamicPropertyFilter("isKollektor", "False")> Public Property Simetric() As String
        Get
            If _Sim = "" Then _Sim = "Да"
            Return _Sim
        End Get
        Set(ByVal Value As String)
            _Sim = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a spec such as "d=2x219+159" followed by the casing text. Each diameter's first
    ''' occurrence receives its full count from GetCountLoacal and later duplicates receive 0, so
    ''' each diameter is listed once.
    ''' </summary>
    Public Function Get_Sec_Specif(Optional ByVal DiaSimbol As String = "d=") As String
        Dim ttrubs() = GetArrayTrub()
        Dim col As New Collection
        Dim specif = ""
        For i = 0 To ttrubs.Length - 1
            col.Add(ttrubs(i).trbD(0, True).ToString)
        Next
        Dim Diam As New Collection
        For i1 = 0 To ttrubs.Length - 1
            Diam.Add(ttrubs(i1).trbD(0, True).ToString)
        Next
        Dim iDiam(5) As Integer
        For i = 0 To ttrubs.Length - 1
            iDiam(i) = CStr(GetCountLoacal(Diam.Item(i + 1), col)) & "+"
        Next

        ' Entries with count 0 are skipped, including unfilled slots of iDiam. Walking backwards
        ' lists Truba1 first. Example: Truba1 219, Truba2 219, Truba3 159 give counts [1, 2, 0]
        ' and the text "2x219+159+".
        For i = iDiam.Length - 1 To 0 Step -1
            If iDiam(i) = 1 Then specif = specif & Diam.Item(i + 1) & "+"
            If iDiam(i) > 1 Then specif = specif & iDiam(i) & "x" & Diam.Item(i + 1) & "+"
        Next
        specif = DiaSimbol & specif
        Try
            ' Mid drops the trailing "+"; the Catch returns "" when the text cannot be cut.
            Return Mid(specif, 1, specif.Length - 1) & Me.Get_Sec_Specif_AsFUTLAR
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same counting as Get_Sec_Specif, but it uses trbD(1, False) and only pipes with a positive
    ''' FUT_DIAMETR. Each entry gets its own "d=" and a non-empty result is prefixed with " в
    ''' футляре ". An empty result makes Mid get length −1, which throws, so the Catch returns "".
    ''' </summary>
    Public Function Get_Sec_Specif_AsFUTLAR() As String
        Dim ttrubs() = GetArrayTrub()
        Dim col As New Collection
        Dim specif = ""

        For i = 0 To ttrubs.Length - 1
            col.Add(ttrubs(i).trbD(1, False).ToString)
        Next
        Dim Diam As New Collection
        For i1 = 0 To ttrubs.Length - 1
            Diam.Add(ttrubs(i1).trbD(1, False).ToString)
        Next
        Dim iDiam(5) As Integer
        For i = 0 To ttrubs.Length - 1
            iDiam(i) = CStr(GetCountLoacal(Diam.Item(i + 1), col)) & "+"
        Next


        For i = iDiam.Length - 1 To 0 Step -1
            Try
                ' Indexes past the pipe array throw here and are skipped by the Catch, so only
                ' real pipes contribute.
                If ttrubs(i).FUT_DIAMETR > 0 Then
                    If iDiam(i) = 1 Then specif = specif & "d=" & Diam.Item(i + 1) & "+"
                    If iDiam(i) > 1 Then specif = specif & "d=" & iDiam(i) & "x" & Diam.Item(i + 1) & "+"
                End If
            Catch ex As Exception

            End Try
        Next
        If specif <> "" Then
            specif = " в футляре " & specif
        End If
        Try
            Return Mid(specif, 1, specif.Length - 1)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the drawing extent in metres as a line from (−xniz, −Hniz) to (xvpr, yvpr). Hniz
    ''' adds Fniz, KHpol for channels and Osnovanie.h. A "Да" waterproofing adds 0.03 to the
    ''' channel's left margin.
    ''' </summary>
    Public Function Range() As piket
        Dim xvpr As Double = 0
        Dim yvpr As Double = 0
        Dim xniz As Double = 0
        Dim strb() = Me.GetArrayTrub
        Dim Hniz As Double = Fniz() / 1000
        Dim gch As Double = IIf(Me.GKanal.GidroYesNo = "Да", 0.03, 0)
        If Log_AnyKanal Then Hniz += CInt(Me.GKanal.KHpol) / 1000
        Hniz += CInt(Me.Osnovanie.h) / 1000
        If Log_AnyKanal Then xniz = CInt(Me.GKanal.Kw) / 1000 + gch
        If GKanal.isVisInW And Log_AnyKanal Then
            xvpr = GKanal.InW / 1000 + xniz
            If CInt(Osnovanie.w) > 0 Then xvpr += 2 * CInt(Osnovanie.w) / 1000
            ' MaxD is called here for its value, but it also rewrites TrubIndexMaxD as a side
            ' effect.
            yvpr = Me.Fverh(False) + 2 * MaxD() + Fniz() + GKanal.kHPER.h0 + Me.GKanal.kHPER.h1
            yvpr = yvpr / 1000
        ElseIf Log_AnyKanal And (Not GKanal.isVisInW) Then
            Try
                ' This reads the last pipe's gCentr, which PLAN_W sets. If it fails, the Catch
                ' rebuilds the width from the pipes' right distances plus the margin on both
                ' sides.
                xvpr = strb(uTCount - 1).gCentr.x / 1000 + strb(uTCount - 1).DIST_AXE.Right / 1000 + xniz
            Catch
                For i = 0 To strb.Length - 1
                    xvpr += strb(i).DIST_AXE.Right / 1000
                Next
                xvpr += 2 * xniz
            End Try
            If CInt(Osnovanie.w) > 0 Then xvpr += 2 * CInt(Osnovanie.w) / 1000
            yvpr = Fverh(False) + 2 * MaxD() + Fniz() + GKanal.kHPER.h0 + GKanal.kHPER.h1
            yvpr = yvpr / 1000
        ElseIf Log_Beskanal Then
            ' For trenches, the left margin is the height times the cosine of the wall angle; with
            ' StenUgol 60 and height 1.5 m, xniz is 0.75 m.
            Dim tangen = Math.Tan((Math.PI / 2) - StenUgol * Math.PI / 180)
            yvpr = Fverh(False) + 2 * MaxD() + Fniz()
            yvpr = yvpr / 1000
            Dim alf = Math.PI * StenUgol / 180
            xniz = yvpr * Math.Cos(alf)
            Try
                xvpr = strb(uTCount - 1).gCentr.x / 1000 + strb(uTCount - 1).DIST_AXE.Right / 1000 + xniz
            Catch
                For i = 0 To strb.Length - 1
                    xvpr += strb(i).DIST_AXE.Right / 1000
                Next
                xvpr += 2 * xniz
            End Try
        End If
        Return functions.MakeLine(New piket(-xniz, -Hniz), New piket(xvpr, yvpr))
    End Function
    ''' <summary>
    ''' Channel width in millimetres. Collectors use Koll_Diametr. Otherwise it sums each pipe's
    ''' DIST.Left and trbD plus the last pipe's DIST.Right, then adds the argument. Example: two 500
    ''' mm pipes with 250 gaps give 250 + 500 + 250 + 500 + 250 = 1750.
    ''' </summary>
    Public Function GetKanW(ByVal wadd_Stenky2 As Integer) As Integer
        Dim kw = 0
        If Me.isKollektor Then
            kw = GKanal.Koll_Diametr
        Else
            Dim strb() = Me.GetArrayTrub
            For j = 0 To strb.Length - 1
                kw += CInt(strb(j).DIST.Left + strb(j).trbD)
                If j = strb.Length - 1 Then kw += strb(j).DIST.Right
            Next
        End If
        Return kw + wadd_Stenky2
    End Function
    ''' <summary>
    ''' With onlyTrb, it returns the axis span: the sum of DIST_AXE.Right over all pipes but the
    ''' last. Otherwise it first reassigns every pipe's gCentr along x from the first pipe's
    ''' DIST_AXE.Left; Left 400 and Rights 600 put centres at 400 and 1000. It then returns the
    ''' width for the section type, or 0 for collector and other types.
    ''' </summary>
    Public Function PLAN_W(Optional ByVal onlyTrb As Boolean = False) As Integer
        Dim strb = Me.GetArrayTrub
        If onlyTrb Then
            Dim r = 0
            For i = 0 To uTCount - 2
                r += strb(i).DIST_AXE.Right
            Next
            Return r
        End If
        Dim ppx As Double = strb(0).DIST_AXE.Left
        For i = 0 To uTCount - 1
            strb(i).gCentr = New piket(ppx, 0)
            ppx += strb(i).DIST_AXE.Right
        Next
        Dim lt = 0
        Dim qw = 0
        Dim tend = uTCount - 1
        If Log_AnyKanal Then qw = GKanal.Kw
        If Log_Beskanal Then
            ' Trenchless width runs from the outer edge of the first pipe to the outer edge of the
            ' last, using trbD(1, False) halves around the centre span.
            lt = strb(0).trbD(1, False) / 2 + (strb(tend).gCentr.x - strb(0).gCentr.x) + strb(tend).trbD(1, False) / 2
        Else
            If GKanal.isVisInW And Log_AnyKanal Then
                lt = GKanal.InW + 2 * qw
            ElseIf Log_AnyKanal And (Not GKanal.isVisInW) Then
                lt = strb(tend).gCentr.x + strb(tend).DIST_AXE.Right + 2 * qw
            End If
        End If


        Return lt
    End Function

#End Region

#Region "tyeName"

    ''' <summary>
    ''' Each predicate is an exact comparison of SecType with one entry of SecTypes.
    ''' </summary>
    Public Function Log_KanZap() As Boolean
        Return Me.SecType = "в канале засыпном."
    End Function
    Public Function Log_KanOp() As Boolean
        Return Me.SecType = "в канале на опорах."
    End Function
    Public Function Log_Pov() As Boolean
        Return Me.SecType = "на поверхности на ФБС."
    End Function
    Public Function Log_Koll_Round() As Boolean
        Return Me.SecType = "Коллектор Круг.сеч."
    End Function
    Public Function Log_Koll_Rect() As Boolean
        Return Me.SecType = "Коллектор Прям.сеч."
    End Function
    <Browsable(False)> Public ReadOnly Property Log_Grunt() As Boolean
        Get
            Return Me.SecType = "в грунте."
        End Get
    End Property
    ''' <summary>
    ''' Covers both the ground and the surface types; both share the trenchless geometry branches.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property Log_Beskanal() As Boolean
        Get
            Return Me.SecType = "в грунте." Or Me.SecType = "на поверхности на ФБС."
        End Get
    End Property
    <Browsable(False)> Public ReadOnly Property Log_KanZapOrGrunt() As Boolean
        Get
            Return Log_Grunt() Or Log_KanZap()
        End Get
    End Property
    ''' <summary>
    ''' Covers only the filled and supports channels; collector types are not included.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property Log_AnyKanal() As Boolean
        Get
            Return Log_KanZap() Or Log_KanOp()
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Gives the name with the scale, for example "none [1:20]" for a new unnamed section.
    ''' </summary>
    Public Shadows Function ToString() As String
        Return Name & " [1:" & masOut & "]"
    End Function
    ''' <summary>
    ''' Serialises the public read/write members through XmlSerializer into a string with invariant
    ''' culture, so numbers use "." whatever the user's locale; XmlIgnore members are left out.
    ''' </summary>
    Public Function XmlToString() As String
        Dim ser = New XmlSerializer(GetType(psm_Universal_Sec))
        Dim _sbuilder = New Text.StringBuilder
        Dim swriter = New IO.StringWriter(_sbuilder, System.Globalization.CultureInfo.InvariantCulture)
        ser.Serialize(swriter, Me)
        Return _sbuilder.ToString
    End Function
    ''' <summary>
    ''' Deep copy by XML round trip. Deserialising runs the parameterless constructor and the public
    ''' setters, so the setter work in SecType and uTCount also runs on the copy. The copy is
    ''' Nothing when deserialisation fails.
    ''' </summary>
    Public Function Copy() As psm_Universal_Sec
        Dim cpax = XmlToString()
        Return FromXmlString(cpax)
    End Function
    Private Function FromXmlString(ByVal xmlStr As String) As psm_Universal_Sec
        Try
            Dim xmlDeSer = New XmlSerializer(GetType(psm_Universal_Sec))
            Dim _sbuilder = New Text.StringBuilder
            Dim sreader = New IO.StringReader(xmlStr)
            Return xmlDeSer.Deserialize(sreader)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    <Xml.Serialization.XmlIgnore(), Browsable(False)> _
    Public ReadOnly Property Size() As Drawing.Point
        Get
            Dim szW = 0, szH = 0
            ' Unlike GetArrayTrub, this walks the fields in Truba1 to Truba6 order, summing left
            ' plus right and top plus bottom axis distances for the first _Tcount pipes.
            Dim truby = {_SecTrb1, _SecTrb2, _SecTrb3, _SecTrb4, _SecTrb5, _SecTrb6}
            For i = 0 To CInt(Me._Tcount) - 1
                szW += truby(i).DIST_AXE.Left + truby(i).DIST_AXE.Right
                szH += truby(i).DIST_AXE.Top + truby(i).DIST_AXE.Bottom
            Next
            Return New Drawing.Point(szW, szH)
        End Get
    End Property
    Public Function MinD() As Integer
        Dim mn As Integer = Integer.MaxValue
        Dim strb() = GetArrayTrub()
        For i = 0 To strb.Length - 1
            mn = Math.Min(mn, strb(i).trbD())
        Next
        Return mn
    End Function
    ''' <summary>
    ''' The strict comparison keeps the first index on ties. TrubIndexMaxD is an array index, which
    ''' Get_DEFAULT_NumberTrubMAXD turns back into a pipe number.
    ''' </summary>
    Public Function MaxD() As Integer
        Dim mx As Integer = 0
        Dim strb() = GetArrayTrub()
        For i = 0 To strb.Length - 1
            If strb(i).trbD() > mx Then
                TrubIndexMaxD = i
                mx = strb(i).trbD()
            End If
        Next
        Return mx
    End Function

    Private _Name As String = "none"
    Private _GrName As String = ""

    <DisplayName("Имя"), Description("Имя сечения"), Category(" Общие")> Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    <DisplayName("Имя группы"), Category(" Общие"), TypeConverter(GetType(DynamicPropertyList))> Public Property GroupeSecName() As String
        Get
            Return _GrName
        End Get
        Set(ByVal Value As String)
            _GrName = Value
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> Private _StenaUgol As Integer = CInt("60")
    ''' <summary>
    ''' Values outside 30 to 90 are ignored and the previous angle stays; the default is 60.
    ''' </summary>
    <Category(" Общие"), DisplayName("Угол накл."), Description("Угол наклона стенки траншеи.(30-90 гр.)"), DynamicPropertyFilter("Log_Grunt", "True")> Public Property StenUgol() As Integer
        Get
            Return _StenaUgol
        End Get
        Set(ByVal Value As Integer)
            If Value >= 30 And Value <= 90 Then _StenaUgol = Value
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> Private _Tcount As String
    ''' <summary>
    ''' The count is stored as text; an empty value reads as "1". The setter stores the value first,
    ''' then asks all six pipes to rebuild their distances; failures there are swallowed with the
    ''' new count kept.
    ''' </summary>
    <DisplayName("Количество труб"), Description("Количество труб в сечении"), Category(" Общие"), TypeConverter(GetType(DynamicPropertyList)), DynamicPropertyFilter("isKollektor", "False")> Public Property uTCount() As String
        Get
            If Not _Tcount = "" Then Return _Tcount
            Return "1"
        End Get
        Set(ByVal Value As String)
            Try
                _Tcount = Value
                Truba1.UpdateDist()
                Truba2.UpdateDist()
                Truba3.UpdateDist()
                Truba4.UpdateDist()
                Truba5.UpdateDist()
                Truba6.UpdateDist()
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private _secTypeosn As String = "песок"
    <DisplayName("Тип основ."), Description("Тип основания"), Category(" Общие"), TypeConverter(GetType(DynamicPropertyList))> Public Property TOSN() As String
        Get
            Return _secTypeosn

        End Get
        Set(ByVal Value As String)
            _secTypeosn = Value
        End Set
    End Property

    Private _GOST_TU As String = ""
    <DisplayName("Размер и материал труб"), Description("Для заполнения поля в профильной таблице "), Category(" Общие"), Editor(GetType(myClassEditor), GetType(Drawing.Design.UITypeEditor))> Public Property GTU() As String
        Get
            Return _GOST_TU

        End Get
        Set(ByVal Value As String)
            _GOST_TU = Value
        End Set
    End Property

    Private _secType As String = CStr(Me.SecTypes.DefVal)
    <DisplayName("Тип"), Description("Тип сечения. Характеризует прокладку сети"), Category(" Общие"), TypeConverter(GetType(DynamicPropertyList))> Public Property SecType() As String
        Get
            Return _secType
        End Get
        Set(ByVal Value As String)
            ' The defaults written into each pipe's DIST below do not stay: UpdateDist rebuilds
            ' DIST from DIST_AXE at once, so the pipes keep the distances their axis values hold.
            ' Exceptions are swallowed, and the type stays changed even if the pipe update fails.
            _secType = Value
            Try
                ' The surface type forces two pipes by writing _Tcount directly, bypassing the
                ' uTCount setter, and then picks each pipe's default catalog entry.
                If Value = "на поверхности на ФБС." Then
                    _Tcount = 2
                    Truba1.DIST.SetSize(300, 0, 0, 0)
                    Truba2.DIST.SetSize(0, 0, 300, 0)
                End If


                Dim trbs() As SecTruba = {Me.Truba1, Truba2, Truba3, Truba4, Truba4, Truba5, Truba6}
                If Value = "на поверхности на ФБС." Then
                    For Each trb In trbs
                        trb.SelectDefKatalogTrub(Me)
                    Next
                End If

                Verh = _nadt
                For Each truba In trbs
                    truba.DIST.SetSize(250, Verh, 250, 300)
                    truba.UpdateDist()
                    truba.UpdateAxeDist()
                Next

            Catch
            End Try
        End Set
    End Property
    Private _blokFBS As Object = New Sec_Clsses.FBS()
    <DisplayName("ФБС"), Description("Характерные размеры ФБС"), Category("Размеры"), DynamicPropertyFilter("SecType", "на поверхности на ФБС.")> Public Property BlockFBS() As Sec_Clsses.FBS
        Get
            Return CType(_blokFBS, Sec_Clsses.FBS)
        End Get
        Set(ByVal Value As Sec_Clsses.FBS)
            _blokFBS = Value
        End Set
    End Property
    ''' <summary>
    ''' The channel is created bound to this section. The setter rebinds any replacement through
    ''' SetMySec, so a deserialised channel also points back here.
    ''' </summary>
    Private _Kanal As Object = New Sec_Clsses.SecKanal(Me)
    <DisplayName("Канал"), Description("Параметры описания канала"), Category("Канал"), DynamicPropertyFilter("SecType", "в канале на опорах.,в канале засыпном.,Коллектор Круг.сеч.,Коллектор Прям.сеч.")> Public Property GKanal() As Sec_Clsses.SecKanal
        Get
            Return CType(_Kanal, Sec_Clsses.SecKanal)
        End Get
        Set(ByVal Value As Sec_Clsses.SecKanal)
            Value.SetMySec(Me)
            _Kanal = Value
        End Set
    End Property
    ''' <summary>
    ''' Drives the grid filter on Osnovanie. The base is shown for ground and "В обойме", and for
    ''' both channel types only when GKanal.secStatus is "Проектируемый".
    ''' </summary>
    <Browsable(False), System.Xml.Serialization.XmlIgnore()> _
      Public ReadOnly Property VisOsn() As Boolean
        Get
            Dim newSec = Me.GKanal.secStatus = "Проектируемый"
            Return Me.SecType = "в грунте." Or Me.SecType = "В обойме" Or (Me.SecType = "в канале на опорах." And newSec) Or (Me.SecType = "в канале засыпном." And newSec)
        End Get
    End Property
    Private _osn As Object = New Sec_Clsses.OsnGabarit(New psm_point2d(0, 0))
    <DisplayName("Основание"), Description("Характерные размеры для основания, мм."), Category("Размеры общие"), DynamicPropertyFilter("VisOsn", "True")> Public Property Osnovanie() As Sec_Clsses.OsnGabarit
        Get
            Return CType(_osn, Sec_Clsses.OsnGabarit)
        End Get
        Set(ByVal Value As Sec_Clsses.OsnGabarit)
            _osn = Value
        End Set
    End Property
    <Xml.Serialization.XmlIgnore()> Private _pods As Integer = 300
    <DisplayName("под трубами"), Description("Высота слоя подсыпки основания под трубы, мм."), DynamicPropertyFilter("SecType", "в канале засыпном.,в грунте.,на поверхности на ФБС."), Category("Размеры общие")> Public Property Niz() As Integer
        Get
            Return _pods
        End Get
        Set(ByVal Value As Integer)
            ' Negative values are ignored; zero is accepted.
            If Value < 0 Then Exit Property
            _pods = Value
        End Set
    End Property

    <Browsable(False)> Public ReadOnly Property isKollektor() As Boolean
        Get
            Return Me.SecType = "Коллектор Круг.сеч." Or Me.SecType = "Коллектор Прям.сеч."
        End Get
    End Property
    Private _mainNum As String
    ''' <summary>
    ''' The pipe number, as text, whose levels set the profile; uTCount − MainNumberTrub converts it
    ''' to an index in GetArrayTrub.
    ''' </summary>
    <DisplayName("Нить задающ."), Description("Номер трубы по которой задаются отметки в профиле."), Category(" Общие"), TypeConverter(GetType(DynamicPropertyList)), DynamicPropertyFilter("isKollektor", "False")> Public Property MainNumberTrub As String
        Get

            Return _mainNum
        End Get
        Set(ByVal Value As String)
            _mainNum = Value
        End Set
    End Property
    ''' <summary>
    ''' Lists "1" to the pipe count, the choices offered for MainNumberTrub.
    ''' </summary>
    Public Function GetVisibleList() As List(Of String)
        Dim lins As New List(Of String)
        Dim ttrubs() = GetArrayTrub()
        For i = 0 To ttrubs.Length - 1
            lins.Add((i + 1).ToString)
        Next
        Return lins
    End Function
    ''' <summary>
    ''' MaxD stores the array index of the widest pipe, and uTCount - index turns it back into a
    ''' pipe number. For example, with 3 pipes and the widest at index 0 (Truba3), the result is 3.
    ''' If _Tcount is empty, uTCount reads as 1 and the result is 1.
    ''' </summary>
    Public Function Get_DEFAULT_NumberTrubMAXD() As Integer
        Me.MaxD()
        Try
            Return CInt(Me.uTCount) - TrubIndexMaxD
        Catch ex As Exception
            Return 1
        End Try

    End Function
    ''' <summary>
    ''' Same maximum as MaxD but without touching TrubIndexMaxD; starting from Integer.MinValue, an
    ''' empty array would return that value.
    ''' </summary>
    Public Function GetMaxDia() As Integer
        Dim trubMasiv() = GetArrayTrub()
        Dim ltr = Integer.MinValue
        For i = 0 To trubMasiv.Length - 1
            ltr = Math.Max(ltr, trubMasiv(i).trbD())
        Next
        Return ltr
    End Function
    Public Function GetIndexTrubMainD() As Integer
        ' Array index of the main pipe; with 4 pipes and main pipe 2 the index is 2, which holds
        ' Truba2.
        Return Me.uTCount - Me._mainNum
    End Function
    ''' <summary>
    ''' Returns in metres the largest DIST_AXE.Bottom plus half diameter over all pipes. The half
    ''' diameter is stored as Integer, so 219/2 rounds to even, giving 110; with Bottom 600 that
    ''' pipe yields 0.71.
    ''' </summary>
    Public Function GetverhTRB() As Double
        Dim trubMasiv() = GetArrayTrub()
        Dim dh As Double = Double.MinValue
        For i = 0 To trubMasiv.Length - 1
            Dim ppu = psm_function_system.Str_FindSubStr(trubMasiv(i).CATALOG, "ППУ", True)
            Dim y1 = trubMasiv(i).DIST_AXE.Bottom
            Dim y2 As Integer = trubMasiv(i).trbD() / 2
            dh = Math.Max(dh, (y1 + y2) / 1000)
        Next
        Return dh
    End Function
    ''' <summary>
    ''' For a supports channel in profile mode, it returns the highest pipe top minus the main
    ''' diameter and the main pipe's DIST.Bottom, plus Verh; a failure leaves the function's default
    ''' 0. Otherwise Verh is clamped at zero. A filled channel in profile mode adds GetMaxDia minus
    ''' the main diameter: max 530, main 426 and Verh 300 give 404.
    ''' </summary>
    Public Function Fverh(ByVal forProfil As Boolean) As Integer
        If Log_KanOp() And forProfil Then
            Dim trubMasiv() = GetArrayTrub()
            Try
                Dim y0 As Integer = GetverhTRB() * 1000
                Dim btop = trubMasiv(Me.uTCount - Me.MainNumberTrub).DIST.Bottom
                Dim d = GetMainDIA(False)
                Return y0 - d - btop + Me.Verh
            Catch ex As Exception
            End Try
        Else
            Dim nadt As Integer = 0
            If _nadt > 0 Then nadt = _nadt

            If Log_KanZap() And forProfil Then
                Return Me.GetMaxDia - Me.GetMainDIA(False) + nadt
            Else
                Return nadt
            End If
        End If

    End Function
    ''' <summary>
    ''' On supports the bottom gap is the main pipe's DIST.Bottom, with 0 as the function default if
    ''' that lookup fails; every other type uses Niz.
    ''' </summary>
    Public Function Fniz() As Integer
        If Log_KanOp() Then
            Dim trubMasiv() = GetArrayTrub()
            Try
                Return trubMasiv(Me.uTCount - Me.MainNumberTrub).DIST.Bottom
            Catch
            End Try
        Else
            Return _pods
        End If
    End Function
    <Xml.Serialization.XmlIgnore()> Private _nadt As Integer = 300
    <DisplayName("над трубами"), Description("Расстояние от верха трубы до потолка канала или верха насыпного слоя, мм."), DynamicPropertyFilter("SecType", "в канале засыпном.,в грунте.,в канале на опорах."), Category("Размеры общие")> Public Property Verh() As Integer
        Get
            Return _nadt
        End Get
        Set(ByVal Value As Integer)
            ' No range check here; Fverh treats a negative value as zero.
            _nadt = Value
        End Set
    End Property


    Private _SecTrb1 As SecTruba
    ''' <summary>
    ''' Each pipe setter binds the pipe to this section through MySec, so pipes created by XML
    ''' deserialisation also get their owner.
    ''' </summary>
    <DisplayName(" Труба 1"), Description("Размеры и расстояния для трубопроводной линии."), Category("Размеры для труб"), DynamicPropertyFilter("isKollektor", "False")> Public Property Truba1() As SecTruba
        Get
            Return _SecTrb1
        End Get
        Set(ByVal Value As SecTruba)
            Value.MySec = Me
            _SecTrb1 = Value
        End Set
    End Property
    Private _SecTrb2 As SecTruba
    ''' <summary>
    ''' Pipes 2 to 6 appear in the grid only while uTCount is one of the listed counts.
    ''' </summary>
    <DisplayName(" Труба 2"), Description("Размеры и расстояния для трубопроводной линии."), Category("Размеры для труб"), DynamicPropertyFilter("uTCount", "2,3,4,5,6")> Public Property Truba2() As SecTruba
        Get
            Return _SecTrb2
        End Get
        Set(ByVal Value As SecTruba)
            Value.MySec = Me
            _SecTrb2 = Value
        End Set
    End Property
    Private _SecTrb3 As SecTruba
    <DisplayName(" Труба 3"), Description("Размеры и расстояния для трубопроводной линии."), Category("Размеры для труб"), DynamicPropertyFilter("uTCount", "3,4,5,6")> Public Property Truba3() As SecTruba
        Get
            Return _SecTrb3
        End Get
        Set(ByVal Value As SecTruba)
            Value.MySec = Me
            _SecTrb3 = Value
        End Set
    End Property

    Private _SecTrb4 As SecTruba
    <DisplayName(" Труба 4"), Description("Размеры и расстояния для трубопроводной линии."), Category("Размеры для труб"), DynamicPropertyFilter("uTCount", "4,5,6")> Public Property Truba4() As SecTruba
        Get
            Return _SecTrb4
        End Get
        Set(ByVal Value As SecTruba)
            Value.MySec = Me
            _SecTrb4 = Value
        End Set
    End Property

    Private _SecTrb5 As SecTruba
    <DisplayName(" Труба 5"), Description("Размеры и расстояния для трубопроводной линии."), Category("Размеры для труб"), DynamicPropertyFilter("uTCount", "5,6")> Public Property Truba5() As SecTruba
        Get
            Return _SecTrb5
        End Get
        Set(ByVal Value As SecTruba)
            Value.MySec = Me
            _SecTrb5 = Value
        End Set
    End Property
    Private _SecTrb6 As SecTruba
    <DisplayName(" Труба 6"), Description("Размеры и расстояния для трубопроводной линии."), Category("Размеры для труб"), DynamicPropertyFilter("uTCount", "6")> Public Property Truba6() As SecTruba
        Get
            Return _SecTrb6
        End Get
        Set(ByVal Value As SecTruba)
            Value.MySec = Me
            _SecTrb6 = Value
        End Set
    End Property


#Region "operations"
    ''' <summary>
    ''' Collectors return Koll_Diametr whatever AsFutlar says. A NumTrb other than −1 is an array
    ''' index read with trbD(Izolacia, False). Otherwise the main pipe is read with Not AsFutlar as
    ''' the second argument. Any failure falls back to MaxD.
    ''' </summary>
    Public Function GetMainDIA(ByVal AsFutlar As Boolean, Optional ByVal Izolacia As Integer = 1, Optional ByVal NumTrb As Integer = -1) As Integer
        Try
            If Me.isKollektor Then
                If AsFutlar Then
                    Return Me.GKanal.Koll_Diametr
                Else
                    Return Me.GKanal.Koll_Diametr
                End If
            Else
                Dim trubMasiv() = GetArrayTrub()
                If Not NumTrb = -1 Then
                    Return trubMasiv(NumTrb).trbD(Izolacia, False)
                Else
                    Return trubMasiv(Me.uTCount - Me.MainNumberTrub).trbD(Izolacia, Not AsFutlar)
                End If

            End If
        Catch ex As Exception
            Return MaxD()
        End Try
    End Function
    ''' <summary>
    ''' Ground sections only: it returns the most negative and the most positive dhFut in H1 and H2.
    ''' If only one side occurs, both take it: −50, 0, 80 give (−50, 80), while 0 and 80 give (80,
    ''' 80). Other types and failures return zeros.
    ''' </summary>
    Public Function GetMinMaxOffsetFut() As piket
        Try
            Dim trubMasiv() = GetArrayTrub()
            If Me.Log_Grunt Then
                Dim minf = 0
                Dim maxf = 0
                For Each trb In trubMasiv
                    If trb.dhFut < 0 Then minf = Math.Min(minf, trb.dhFut)
                    If trb.dhFut > 0 Then maxf = Math.Max(maxf, trb.dhFut)
                Next
                If minf = 0 Then
                    maxf = maxf
                    minf = maxf
                End If
                If maxf = 0 Then
                    maxf = minf
                    minf = minf
                End If
                Return New piket(0, 0, New psm_Kernel.descrH(minf, "не определен"), New psm_Kernel.descrH(maxf, "не определен"))
            End If
        Catch

        End Try
        Return New piket(0, 0, New psm_Kernel.descrH(0, "не определен"), New psm_Kernel.descrH(0, "не определен"))
    End Function

    ''' <summary>
    ''' Ground sections return the main pipe's FUT_DIAMETR; other types reach the end and return the
    ''' Integer default 0, as a failure does.
    ''' </summary>
    Public Function GetMain_FUT_DIA() As Integer
        Try
            Dim trubMasiv() = GetArrayTrub()
            If Me.Log_Grunt Then
                Return trubMasiv(Me.uTCount - Me.MainNumberTrub).FUT_DIAMETR
            End If
        Catch
            Return 0
        End Try
    End Function

#End Region

    ''' <summary>
    ''' XmlSerializer uses this parameterless constructor, so deserialised sections also get their
    ''' pipes and neighbour links.
    ''' </summary>
    Sub New()
        MY_INIT()
    End Sub
    Sub New(ByVal NewName As String)
        Me._Name = NewName
        MY_INIT()
    End Sub
    ''' <summary>
    ''' Creates only missing pipes, then links neighbours. PrevTrb points to the next higher number
    ''' and NextTrb to the next lower, so Truba1 gets no NextTrb and Truba6 no PrevTrb.
    ''' </summary>
    Private Sub MY_INIT()
        If Truba1 Is Nothing Then Truba1 = New SecTruba(1, Me)
        If Truba2 Is Nothing Then Truba2 = New SecTruba(2, Me)
        If Truba3 Is Nothing Then Truba3 = New SecTruba(3, Me)
        If Truba4 Is Nothing Then Truba4 = New SecTruba(4, Me)
        If Truba5 Is Nothing Then Truba5 = New SecTruba(5, Me)
        If Truba6 Is Nothing Then Truba6 = New SecTruba(6, Me)

        Truba1.PrevTrb = Truba2
        Truba2.PrevTrb = Truba3
        Truba2.NextTrb = Truba1
        Truba3.PrevTrb = Truba4
        Truba3.NextTrb = Truba2
        Truba4.PrevTrb = Truba5
        Truba4.NextTrb = Truba3
        Truba5.PrevTrb = Truba6
        Truba5.NextTrb = Truba4
        Truba6.NextTrb = Truba5
    End Sub
    ''' <summary>
    ''' True when a higher-numbered pipe exists at the current count; with 3 pipes, Truba2 gives
    ''' True and Truba3 False. A number outside 1 to 6 returns the default False.
    ''' </summary>
    Public Function GetVisiblePrev(ByVal trb As SecTruba) As Boolean

        If trb.Num = 1 Then
            Return Me.uTCount > 1
        ElseIf trb.Num = 2 Then
            Return Me.uTCount > 2
        ElseIf trb.Num = 3 Then
            Return Me.uTCount > 3
        ElseIf trb.Num = 4 Then
            Return Me.uTCount > 4
        ElseIf trb.Num = 5 Then
            Return Me.uTCount > 5
        ElseIf trb.Num = 6 Then
            Return False
        End If
    End Function
    ''' <summary>
    ''' Inner height in millimetres: largest diameter plus the profile-mode gaps above and below.
    ''' </summary>
    Public Function InHeight() As Integer
        Return GetMaxDia() + Me.Fverh(True) + Fniz()
    End Function
    ''' <summary>
    ''' Vertical zone at station x for communication c, returned as bottom H1 and top H2 in metres.
    ''' With K_FREEZE_ non-zero and kanalAXE present, the start and base levels come from kanalAXE.
    ''' The level at x is read by pGetCurrentH from a two-point line between AXE.x and AXE.base.x
    ''' with DHLeft and DHRight added. Types other than channel or ground return Nothing.
    ''' </summary>
    Public Function Hzone(ByVal x As Double, ByVal c As Communic) As piket
        Dim cxAxe = c.AXE.Copy(False)
        If c.K_FREEZE_ <> 0 Then
            If Not c.kanalAXE Is Nothing Then
                cxAxe.H1 = c.kanalAXE.H1
                cxAxe.base.H1 = c.kanalAXE.base.H1
            End If
        End If
        Dim lvl = cxAxe.H1.H + c.DHLeft
        Dim lvl2 = cxAxe.base.H1.H + c.DHRight

        Dim ll As New piket(c.AXE.x, 0, New descrH(lvl, c.AXE.H1.type))
        ll.Add(New piket(c.AXE.base.x, 0, New descrH(lvl2, c.AXE.H1.type)))

        Dim pk = ll.pGetCurrentH(x)
        Dim r_c = c.GetProjectRadius


        If pk Is Nothing Then Return Nothing

        Dim result As piket = Nothing
        If psm_function_system.Str_FindSubStr(Me.SecType, "в канале", True) Then
            result = New piket(x, 0)
            ' For channels, the zone grows by the radius plus the top and bottom structure. Level
            ' 100.00, radius 0.25, Fverh 300 and h1 200 give a top of 100.75.
            result.H2 = New descrH(pk.H1.H + r_c + (Me.Fverh(True) + Me.GKanal.kHPER.h1) / 1000, "не определен")
            result.H1 = New descrH(pk.H1.H - r_c - (Me.Fniz() + CDbl(Me.GKanal.KHpol)) / 1000, "не определен")

        ElseIf psm_function_system.Str_FindSubStr(Me.SecType, "в грунте", True) Then
            ' In ground, a casing radius replaces the pipe radius when positive, and the casing
            ' offsets from GetMinMaxOffsetFut shift both limits.
            Dim rfut = c.GetFUTLARDia / 2000
            If rfut > 0 Then r_c = rfut
            result = New piket(x, 0)
            Dim mnmx = Me.GetMinMaxOffsetFut
            result.H1 = New descrH(pk.H1.H - r_c + mnmx.H1.H / 1000, "не определен")
            result.H2 = New descrH(pk.H1.H + r_c + mnmx.H2.H / 1000, "не определен")
        End If
        Dim mnh = Me.Osnovanie.hmonolit / 1000
        ' A monolithic base lowers the bottom further; in ground, the layer under the pipes is
        ' subtracted as well.
        If mnh > 0 AndAlso Not result Is Nothing Then
            If psm_function_system.Str_FindSubStr(Me.SecType, "в грунте", True) Then
                result.H1.H -= Me.Fniz / 1000
            End If
            result.H1.H -= mnh
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the active pipes with the highest number first, so index = count − number. Counts
    ''' outside 1 to 6 return Nothing, and callers that index the result then fail.
    ''' </summary>
    Public Function GetArrayTrub() As SecTruba()
        If Me.uTCount = 1 Then
            Return {Me.Truba1}
        ElseIf Me.uTCount = 2 Then
            Return {Me.Truba2, Me.Truba1}
        ElseIf Me.uTCount = 3 Then
            Return {Me.Truba3, Me.Truba2, Me.Truba1}
        ElseIf Me.uTCount = 4 Then
            Return {Me.Truba4, Me.Truba3, Me.Truba2, Me.Truba1}
        ElseIf Me.uTCount = 5 Then
            Return {Me.Truba5, Me.Truba4, Me.Truba3, Me.Truba2, Me.Truba1}
        ElseIf Me.uTCount = 6 Then
            Return {Me.Truba6, Me.Truba5, Me.Truba4, Me.Truba3, Me.Truba2, Me.Truba1}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Only Truba1 has no lower-numbered neighbour, so every other pipe returns True.
    ''' </summary>
    Public Function GetVisibleNext(ByVal trb As SecTruba) As Boolean
        If trb.Num = 1 Then
            Return False
        Else
            Return True
        End If
    End Function


End Class
End Namespace
