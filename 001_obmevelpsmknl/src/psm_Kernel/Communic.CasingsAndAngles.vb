' Part of the Communic segment class covering depths, neighbour-aware joint elevations, trench and
' casing sizes, bend angles and a few property-grid fields. Many methods parse space-separated
' text: sDists holds axis-to-axis distances, FDia holds case diameters. Replace2SpaceTo1,
' GetFutDiams and GetTrbDistans turn those strings into lists that GetWidthTrubsAxes and
' SummRadiusLeftAndRigth use for plan widths. Left/right methods read AXE for the start and
' AXE.base for the end, and use GetPrevTrb(1) and GetNextTrb(1) to reach neighbouring segments. A
' setter changes the route's TrassaPiket only when no neighbour exists on that side.
Namespace psm_Kernel
Partial Public Class Communic

    Inherits sys_filter_propertyBase


    ''' <summary>
    ''' Sets the axis elevation at one end from a depth h below the ground surface: asRight picks
    ''' AXE.base, otherwise AXE. Surface height comes from the first relief line and from the
    ''' red-ground piket at the scaled station. If nothing is found exactly there, each is retried
    ''' 0.01 earlier. When both are found, the red-ground piket wins because it is assigned last.
    ''' With no relief lines, or any error, the method returns unchanged.
    ''' </summary>
    Public Sub SET_VAL_ZAL(ByVal h As Double, asRight As Boolean)

        Dim v As Double

        Dim p As piket = Nothing
        Try
            Dim dStepX As Double = Me.MyTrassa.ms.x
            Dim std_X = IIf(asRight, Me.AXE.base.x, Me.AXE.x)
            If Global.obmevel.psm_knl.psm_Global.psm_Vars.ActiveTrassa.RelefLines.Count > 0 Then
                Dim a = Global.obmevel.psm_knl.psm_Global.psm_Vars.ActiveTrassa.RelefLines(0).pGetCurrentH(std_X * dStepX, False)
                Dim b = Global.obmevel.psm_knl.psm_Global.psm_Vars.ActiveTrassa.GetRedZemPiket(std_X * dStepX)
                If a Is Nothing Then a = Global.obmevel.psm_knl.psm_Global.psm_Vars.ActiveTrassa.RelefLines(0).pGetCurrentH(std_X * dStepX - 0.01, False)
                If b Is Nothing Then b = Global.obmevel.psm_knl.psm_Global.psm_Vars.ActiveTrassa.GetRedZemPiket(std_X * dStepX - 0.01)
                If a IsNot Nothing Then p = a
                If b IsNot Nothing Then p = b

            Else
                Return
            End If
        Catch ex As Exception
            Return
        End Try

        Dim dia As Double = 0

        If Me.MyTrassa IsNot Nothing Then
            ' For a trassa where both IsSamotek(False) and isNVK() hold, sw/1000 is also taken off
            ' the elevation. Example: surface 150.00, h 2.0, sw 300 gives wZal = 150 - 2 - 0.3 =
            ' 147.7.
            If Me.MyTrassa.IsSamotek(False) And Me.MyTrassa.isNVK() Then dia = Me.sw / 1000
        End If

        If p Is Nothing Then Return
        Dim super = p.H1.H
        Dim wZal = (super - h - dia)
        Try

            If asRight Then
                psm_function_system.StdVal_SetHval(wZal, v, False, True)
                Me.AXE.base.H1.H = v
                Dim PREV_TRB = Me.GetNextTrb(1)
                ' A segment with no neighbour on this side is the route's endpoint, so the result
                ' is also copied into TrassaPiket (y for the end, x for the start) and saved.
                If PREV_TRB Is Nothing Then
                    Me.MyTrassa.TrassaPiket.y = v
                    Me.MyTrassa.SaveLocal_MainData()
                End If
            Else
                psm_function_system.StdVal_SetHval(wZal, v, False, True)
                Me.AXE.H1.H = v
                Dim PREV_TRB = Me.GetPrevTrb(1)
                If PREV_TRB Is Nothing Then
                    Me.MyTrassa.TrassaPiket.x = v
                    Me.MyTrassa.SaveLocal_MainData()
                End If
            End If

        Catch ex As Exception
            MsgBox("Ошибка 114:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Applies the column type only when IsColVis reports a column at that end, which also counts a
    ''' neighbour's column.
    ''' </summary>
    Public Sub SET_TYPE_VALLEVO(TypeCol As String, asRight As Boolean)

        If asRight Then
            If Me.IsColVis(asRight) Then Me.GetRightCol.typeCol_ = TypeCol
        Else
            If Me.IsColVis(asRight) Then Me.dtColLeft.typeCol_ = TypeCol
        End If

    End Sub

    Public Sub SET_UKLON(u As Double, asRight As Boolean)
        Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the contour data packed into a piket and fills the concrete and sand base volumes by
    ''' reference. For "Теплосеть" routes with a section object, Set_gidroIzol_Axis computes all
    ''' four values, and its pikets are chained onto the first one. Otherwise a_pes_bk and a_Trb_bk
    ''' are left untouched.
    ''' </summary>
    Public Function psm_konstruction_getContur(ByRef v_osn_bet As Double, ByRef v_osn_pes As Double, ByRef a_pes_bk As Double, ByRef a_Trb_bk As Double) As piket

        Dim secObj As Object = Me.GetSecObj()

        If MyTrassa.TypeComm <> "Теплосеть" Then secObj = Nothing
        'Дирекция Теплоснабжения
        If secObj IsNot Nothing Then
            Dim mass = secObj.Set_gidroIzol_Axis(1, 1, True, v_osn_bet, v_osn_pes, a_pes_bk, a_Trb_bk)
            If mass IsNot Nothing Then

                Dim p As piket = mass(0)
                For Each pp As piket In mass
                    If pp IsNot p Then p.Add(pp)
                Next
                Return p
            Else
                Return Nothing
            End If
        Else 'Обывательские теплосети
            ' Default is half the project diameter in metres. A positive prFut.GetDF() replaces
            ' it, and k_maket becomes the distance count plus one.
            Dim DF_maket As Double = GetProjectDia(False) / 2000
            Dim k_maket As Integer = 1

            If prFut IsNot Nothing Then
                Dim DF As Integer = prFut.GetDF()
                If DF > 0 Then
                    DF_maket = DF
                End If
                If Not dists Is Nothing Then k_maket = dists.Count + 1
            End If

            Dim w As Integer = 1

            ' Each base layer is 200 mm wider than the one above. Example: GabaritW 600, Betonka
            ' 100, Podsypka 150 gives concrete 0.8*0.1 = 0.08 and sand 1.0*0.15 = 0.15. Without
            ' concrete, the sand width would be 0.8.
            Dim DREV As Integer = GabaritW()
            If Me.Betonka > 0 Then
                Dim r_Bet = (DREV + w * 200) / 1000
                v_osn_bet = r_Bet * (Betonka / 1000)
                w += 1
            End If

            If Me.Podsypka > 0 Then
                Dim r_Bet = (DREV + w * 200) / 1000
                v_osn_pes = r_Bet * (Podsypka / 1000)
            End If

            ' Packing of the result: x holds the sand volume, y the concrete volume, H1 the
            ' diameter value and H2 the count.
            Return New piket(v_osn_pes, v_osn_bet, New descrH(DF_maket, "не определен"), New descrH(k_maket, "не определен"), Nothing, Nothing)

        End If

    End Function

    ''' <summary>
    ''' Builds a two-point line of trench-bottom heights from AXE.x to AXE.base.x and interpolates
    ''' it at X.
    ''' </summary>
    Public Function NizTrnByX(ByVal X As Double) As piket

        Dim _dt = obmevel.psm_knl.psm_User.Functions.psm_GetNizTranshei(Me, False, False, False)
        Dim _dt_base = obmevel.psm_knl.psm_User.Functions.psm_GetNizTranshei(Me, True, False, False)
        Dim pp As New piket(AXE.x, 0, New descrH(_dt, "не определен"))
        pp.Add(New piket(AXE.base.x, 0, New descrH(_dt_base, "не определен")))
        Return pp.pGetCurrentH(X, False)
    End Function

    <System.ComponentModel.Browsable(False)>
    Public Property ShowPipe As Boolean
        Get
            Return Me._hp
        End Get
        Set(value As Boolean)
            Me._hp = value
        End Set
    End Property

    ''' <summary>
    ''' Produces one tab-separated row with a material count per slot, with "-" for zero. A
    ''' material's slot is the total size of all earlier groups plus its position in its own group.
    ''' Example: groups of sizes 3 and 2, marka second in group 2, gives slot 3+1 = 4. The array has
    ''' MaxLen+1 slots.
    ''' </summary>
    Public Function Create_Record_Data_Col_dynamic(isRight As Boolean, grp() As DT_GRP_COL_TAB, MaxLen As Integer) As String

        Dim dtColodc As DataColdec = IIf(isRight, Me.dtColRight, Me.dtColLeft)

        Dim gr_ob(MaxLen) As Integer

        For Each ob In dtColodc.Materials
            Dim index_Gr As Integer = 0
            Dim index_Grp As Integer = 0
            For grp_ind As Integer = 0 To grp.Length - 1
                index_Grp = grp(grp_ind).hs.ToList.IndexOf(ob.Marka)
                If index_Grp <> -1 Then
                    For Gr_ind As Integer = 0 To grp_ind - 1
                        index_Gr += (grp(Gr_ind).hs.Count)
                    Next
                    Exit For
                End If
            Next
            gr_ob(index_Gr + index_Grp) += 1
        Next

        Dim retStr As String = ""
        Dim count As Integer = 0
        For Each Val As Integer In gr_ob
            Dim s As String = IIf(Val = 0, "-", Val.ToString)
            retStr &= s
            If count < gr_ob.Length - 1 Then retStr &= vbTab
            count += 1
        Next
        Return retStr

    End Function


    ''' <summary>
    ''' Finds the lowest tray level at a joint, starting from this segment's end plus sw/1000. If
    ''' the neighbouring segment's joint axis is below that value, the neighbour's elevation plus
    ''' its own sw/1000 is used instead. With asDno, the column's cZazor in mm is subtracted.
    ''' </summary>
    Public Function GET_MIN_LOTOK(asRight As Boolean, asDno As Boolean) As Double

        Dim c_dia As Double = AXE.H1.H + Me.sw / 1000

        If asRight Then

            c_dia = Me.AXE.base.H1.H + Me.sw / 1000
            Dim next_trb = Me.GetNextTrb(1)
            If next_trb IsNot Nothing Then
                If next_trb.AXE.H1.H < c_dia Then c_dia = next_trb.AXE.H1.H + next_trb.sw / 1000
            Else
                c_dia = Me.AXE.base.H1.H + Me.sw / 1000
            End If
        Else

            Dim prev_trb = Me.GetPrevTrb(1)
            If prev_trb IsNot Nothing Then
                If prev_trb.AXE.base.H1.H < c_dia Then c_dia = prev_trb.AXE.base.H1.H + prev_trb.sw / 1000
            End If
        End If

        Dim zzl As Double = 0
        If asDno Then

            Dim c_dt As DataColdec = IIf(asRight, Me.dtColRight, Me.dtColLeft)
            If c_dt IsNot Nothing Then
                zzl = c_dt.cZazor / 1000
            End If

        End If

        Return c_dia - zzl

    End Function

    ''' <summary>
    ''' Returns "" for Nothing, then trims and repeats the replacement until no double space is
    ''' left, so runs of any length collapse to one space.
    ''' </summary>
    Public Function Replace2SpaceTo1(s As String) As String
        Dim strRet As String

        If s Is Nothing Then Return ""

        strRet = s.Trim
        While strRet.IndexOf("  ") <> -1

            strRet = strRet.Replace("  ", " ")
        End While
        Return strRet
    End Function

    ''' <summary>
    ''' Counts pipes as numeric tokens in sDists plus one. For example, "500 500" gives 3, while
    ''' empty text, "0" or a parse error gives 1.
    ''' </summary>
    Public Function GetTrbCount() As Integer

        Dim ret As Integer = 1

        Dim st As String = Replace2SpaceTo1(Me.sDists)

        If st = "" Then
            Return 1
        ElseIf st = "0" Then
            Return 1
        End If
        Try
            Dim mst = st.Split(" ")
            For Each t As String In mst
                If IsNumeric(t) Then
                    ret += 1
                End If
            Next

        Catch ex As Exception
            Return 1
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Counts case tokens. Both the Cyrillic Х and the Latin X act as a size separator, so "530X8
    ''' 530X8" gives 2. Empty text or "0" gives 1, an error gives 0. Unlike GetFutDiams callers,
    ''' commas are not turned into spaces here.
    ''' </summary>
    Public Function GetFutCount(DF As String) As Integer

        Dim ret As Integer = 0

        Try
            DF = Me.Replace2SpaceTo1(DF).ToUpper
            DF = DF.Replace("Х", ":")
            DF = DF.Replace("X", ":")
            If DF = "" Then
                Return 1
            ElseIf DF = "0" Then
                Return 1
            End If

            Dim DF_MASS = DF.Split(" ")
            For Each f As String In DF_MASS
                If IsNumeric(f.Split(":")(0)) Then
                    ret += 1
                End If
            Next
        Catch ex As Exception
            Return 0
        End Try
        Return ret

    End Function

    ''' <summary>
    ''' Turns commas into spaces in the _sdists field itself before splitting, then collects the
    ''' integer tokens. Errors leave a partial or empty list.
    ''' </summary>
    Public Function GetTrbDistans() As List(Of Integer)

        Dim ret As New List(Of Integer)

        Try
            Dim st As String = _sdists
            _sdists = _sdists.Replace(",", " ")
            _sdists = Replace2SpaceTo1(sDists)
            Dim mass As String() = _sdists.Split(" ")

            For Each t As String In mass
                If IsNumeric(t.Trim) Then
                    ret.Add(CInt(t.Trim))
                End If
            Next
        Catch ex As Exception

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' True only when FDia yields exactly one case diameter. Empty text makes GetFutDiams return
    ''' Nothing, and the resulting error ends in False.
    ''' </summary>
    Public Function isParentExistFutlar() As Boolean

        Try

            Dim DF As String = Me.FDia.Replace(",", " ")
            DF = Me.Replace2SpaceTo1(DF).ToUpper

            Dim c_DIs = GetFutDiams(DF)

            Dim c = c_DIs.Count

            Return c = 1

        Catch ex As Exception
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns the plan width in mm and sets rMax (the larger outer radius) by reference. The
    ''' distance sum is the base value. With a single distance, and cases allowed, it becomes
    ''' (cases-1)*distance, so FDia "530 530 530" with distance 400 gives 800.
    ''' </summary>
    Public Function GetWidthTrubsAxes(ByRef rMax As Double, OnlyTrb As Boolean) As Integer

        Dim r As Integer = 0
        Dim dists = GetTrbDistans()

        For Each dist As Integer In dists
            r += dist
        Next

        If dists.Count = 1 And OnlyTrb = False Then

            Try
                Dim strFut As String = Me.Replace2SpaceTo1(FDia).ToUpper
                strFut = strFut.Replace(",", " ").Trim

                Dim futCount As Integer = GetFutDiams(strFut).Count
                If futCount > 0 Then
                    r = (futCount - 1) * dists(0)
                End If

            Catch ex As Exception

            End Try

        End If

        ' For existing networks, the distance sum is multiplied by the number of comma-separated
        ' DiaS_peres entries minus one. Outer radii and inner diameters are then added, and rMax
        ' is converted to metres. Project segments take the width from prOboyma, or from the
        ' section's PLAN_W on "Теплосеть" routes.
        If Not Me.IsProject Then

            Dim c_CoutTrub As Integer = 0
            Try
                c_CoutTrub = Me.DiaS_peres.Split(",").Count - 1
            Catch ex As Exception
            End Try
            r = r * c_CoutTrub
            Dim inDia_i As Integer = 0
            r = r + SummRadiusLeftAndRigth(rMax, inDia_i, OnlyTrb)
            r = r + inDia_i
            rMax = rMax / 1000
        Else

            If Me.MyTrbProfil IsNot Nothing Then
                If Me.prOboyma IsNot Nothing Then
                    If Me.prOboyma.ObSize().x > 0 Then
                        r = Me.prOboyma.ObSize().x
                    End If
                End If

                If Me.MyTrassa.TypeComm = "Теплосеть" Then
                    Dim c_sec As psm_uni_Sec.psm_Universal_Sec = Me.MyTrbProfil.GetSecObj
                    If c_sec IsNot Nothing Then
                        r = c_sec.PLAN_W(True)
                    End If

                End If

            End If

        End If

        Return r

    End Function

    ''' <summary>
    ''' Returns the half-diameters of the first and last pipe, adds every middle diameter to inDia,
    ''' and sets rMax to the larger half. Example [530, 426, 325]: 265 + 162 (Integer rounding of
    ''' 162.5 goes to even), inDia +426, rMax 265. FDia is used first, unless onlyTrb is set, and
    ''' the existing-pipe list is the fallback.
    ''' </summary>
    Public Function SummRadiusLeftAndRigth(ByRef rMax As Integer, ByRef inDia As Integer, onlyTrb As Boolean) As Double

        Dim rDiam = 0

        If onlyTrb = False Then
            Try
                Dim FTR As String = Me.FDia.Replace(",", " ")
                FTR = Me.Replace2SpaceTo1(FTR).ToUpper
                Dim prDia As List(Of Integer) = GetFutDiams(FTR)
                Dim rR As Integer = prDia(0) / 2
                Dim lR As Integer = prDia(prDia.Count - 1) / 2
                For I% = 1 To prDia.Count - 2
                    inDia += prDia(I%)
                Next
                rDiam = rR + lR
                rMax = Math.Max(rR, lR)
            Catch ex As Exception
            End Try
        End If

        ' Reached when onlyTrb is set, FDia failed, or FDia gave a zero sum. A failure here
        ' returns 0.
        If rDiam = 0 Then
            Dim prDia As List(Of Integer) = Get_Exist_Trubs_Int(False, 0)
            Try
                Dim rR As Integer = prDia(0) / 2
                Dim lR As Integer = prDia(prDia.Count - 1) / 2
                For I% = 1 To prDia.Count - 2
                    inDia += prDia(I%)
                Next
                rDiam = rR + lR
                rMax = Math.Max(rR, lR)

            Catch ex As Exception
                Return 0
            End Try
        End If

        Return rDiam

    End Function

    ''' <summary>
    ''' Returns the leading number of each token, so "530X8" gives 530. Returns Nothing, not an
    ''' empty list, for empty text, "0" or an error, so callers must handle Nothing.
    ''' </summary>
    Public Function GetFutDiams(DF As String) As List(Of Integer)

        Dim res As New List(Of Integer)

        Try
            DF = Me.Replace2SpaceTo1(DF).ToUpper
            DF = DF.Replace("Х", ":")
            DF = DF.Replace("X", ":")
            If DF = "" Then
                Return Nothing
            ElseIf DF = "0" Then
                Return Nothing
            End If

            Dim DF_MASS = DF.Split(" ")
            For Each Fu As String In DF_MASS
                If IsNumeric(Fu.Split(":")(0)) Then
                    res.Add(CInt(Fu.Split(":")(0)))
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Total height in metres: case diameter when non-zero, otherwise project diameter, plus sand
    ''' and concrete thicknesses in mm.
    ''' </summary>
    Public Function DH2() As Double
        Dim dia As Double = Me.GetProjectDia(False)
        Dim dia_F = Me.GetFUTLARDia

        If dia_F <> 0 Then
            dia = dia_F
        End If

        Return (dia + Me.Podsypka + Me.Betonka) / 1000

    End Function

    ''' <summary>
    ''' Channel floor elevation at the chosen end: axis elevation minus the section's Fniz in mm and
    ''' the project radius, plus that side's DH correction. Without a section, no Fniz is taken off.
    ''' sec is only read.
    ''' </summary>
    Public Function GetOtmPolaKanala(right As Boolean, ByRef sec As psm_uni_Sec.psm_Universal_Sec) As Double

        If right Then

            Dim Radius As Double = Me.GetProjectRadius()
            Dim h_Sec As Double = 0
            If sec IsNot Nothing Then
                h_Sec = sec.Fniz() / 1000
            End If

            Return Me.GetActualAXE.base.H1.H - h_Sec - Radius + Me.DHRight

        Else

            Dim Radius As Double = Me.GetProjectRadius()
            Dim h_Sec As Double = 0
            If sec IsNot Nothing Then
                h_Sec = sec.Fniz() / 1000
            End If

            Return Me.GetActualAXE.H1.H - h_Sec - Radius + Me.DHLeft


        End If

    End Function


    ''' <summary>
    ''' False when no section is set yet. Otherwise compares SecType, so NewSec must not be Nothing.
    ''' </summary>
    Public Function IsChangetypeSec(NewSec As psm_uni_Sec.psm_Universal_Sec) As Boolean

        If Me.prSecSt Is Nothing Then
            Return False
        Else
            Return Me.prSecSt.SecType <> NewSec.SecType
        End If

    End Function


    ''' <summary>
    ''' Spacer distance from a table keyed by the exact project diameter, with separate tables for
    ''' steel and other materials. A non-zero substring result counts as steel. Diameters not listed
    ''' get 6.5. Steel 140 falls in the 127-159 range and gets 5.
    ''' </summary>
    Public Function Get_Auto_Dist_Spacer() As Double

        Dim dia = _dia_proj
        Dim isSteel As Integer = psm_function_system.Str_FindSubStr(_mater, "Сталь", True, 0)
        Dim res = 6.5

        If isSteel Then

            If dia >= 102 And dia <= 127 Then
                Return 6
            ElseIf dia > 127 And dia < 159 Then
                Return 5
            ElseIf dia = 159 Then
                Return 5.5
            ElseIf dia = 168 Then
                Return 4
            ElseIf dia = 219 Or dia = 530 Then
                Return 3.5
            ElseIf dia = 273 Or dia = 630 Or dia = 720 Then
                Return 3
            ElseIf dia = 1020 Or dia = 1220 Or dia = 1420 Then
                Return 5
            ElseIf dia = 325 Or dia = 377 Or dia = 426 Or dia = 820 Then
                Return 4
            End If

        Else

            If dia = 63 Then
                Return 7.5
            ElseIf dia = 75 Or dia = 90 Then
                Return 7
            ElseIf dia = 110 Or dia = 160 Or dia = 180 Or dia = 200 Or dia = 225 Then
                Return 6

            ElseIf dia = 250 Then
                Return 5.5
            ElseIf dia = 280 Or dia = 315 Or dia = 355 Then
                Return 5
            ElseIf dia = 400 Or dia = 500 Then
                Return 4.5
            End If

        End If
        Return res

    End Function

    ''' <summary>
    ''' Divides the length between case end offsets LX and RX (mm) by the spacer spacing LenSpace.
    ''' Spacing must be positive and shorter than the segment, otherwise the count is 0. Example:
    ''' length 10, LX+RX 1000, LenSpace 2000 gives 4.5, rounded to 4. A count of 1 is raised to 2.
    ''' </summary>
    Public Function Get_Spacer_Count() As Integer

        If prFut Is Nothing Then Return 0

        Dim openSpace As Double = prFut.LenSpace / 1000
        Dim Lomanaya = Me.Dist(False) - (prFut.LX + prFut.RX) / 1000

        Dim count_spacer = 0
        If openSpace > 0 And openSpace < Me.Dist(False) Then
            count_spacer = Lomanaya / openSpace
        End If

        If count_spacer = 1 Then count_spacer += 1

        Return count_spacer

    End Function

    ''' <summary>
    ''' Vertical bend angle in degrees against the previous segment, taken from one point of the
    ''' previous start and the current start-to-end line, as 180 minus the helper's radian result.
    ''' Without a previous segment it returns 0.
    ''' </summary>
    Public Function getAngelFromProfil() As Double

        Dim pr_trb = GetPrevTrb(1)

        If pr_trb IsNot Nothing Then

            Dim _px As New piket(pr_trb.AXE.x, pr_trb.AXE.H1.H)
            Dim _px2 As New piket(Me.AXE.x, Me.AXE.H1.H)
            _px2.Add(New piket(Me.AXE.base.x, Me.AXE.base.H1.H))
            Dim retAng = 180 - psm_User.Functions.PSM_COMM_GET_ANGEL(_px, _px2) * 180 / Math.PI
            Return retAng
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Snaps the profile angle to a standard bend (90 excluded) only when LV_Trb is not set.
    ''' </summary>
    Public Function Get_Angel_From_Profil_Std() As Integer

        If Me.LV_Trb Is Nothing Then
            Dim ang = getAngelFromProfil()
            If ang <> 0 Then Return Select_std_Ugol_for_otvod(ang, False)
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Plan bend against the previous segment. RetAng gets the raw 180-|angle| degrees rounded to
    ''' Integer, and the return is the standard bend with 90 allowed.
    ''' </summary>
    Public Function Get_Angel_From_Plan_Std(ByRef RetAng As Integer) As Integer

        Dim pr_trb = GetPrevTrb(1)

        If pr_trb IsNot Nothing Then

            Dim p1 As piket = pr_trb.AXE.PlanSegment
            Dim p2 As piket = Me.AXE.PlanSegment


            Dim AngY As Double

            AngY = (180 - Math.Abs(psm_acad_Global.ObjAcCmd.COMM_GET_ANGEL(p1, p2) * 180 / Math.PI))

            RetAng = (AngY)

            If AngY <> 0 Then Return Me.Select_std_Ugol_for_otvod(AngY, True)

        End If
        Return 0

    End Function

    ''' <summary>
    ''' Snaps Ang to a standard bend within the ANGEL_DOPUSK tolerance. Steel, or any diameter below
    ''' DIAM_FOR_OTVOD, uses 150/135/120. Larger non-steel pipes also get 169, 165 and 158.
    ''' include_90 adds 90.
    ''' </summary>
    Public Function Select_std_Ugol_for_otvod(Ang As Double, include_90 As Boolean) As Integer

        Dim dopusk As Double = (psm_Global.psm_Vars.psmSettings.ANGEL_DOPUSK)
        Dim MassStd As Integer() = IIf(include_90, {90, 150, 135, 120}, {150, 135, 120})

        If psm_function_system.Str_FindSubStr(Me.Mater, "Сталь", True, 0) Then

            Return psm_User.Functions.Select_Standard_Otvod_(dopusk, Ang, MassStd)

        Else


            If Me.GetProjectDia(False) < psm_Global.psm_Vars.psmSettings.DIAM_FOR_OTVOD Then
                Return psm_User.Functions.Select_Standard_Otvod_(dopusk, Ang, MassStd)
            Else
                Dim MassStd_2 As Integer() = IIf(include_90, {169, 165, 158, 150, 135, 120, 90}, {169, 165, 158, 150, 135, 120})
                Return psm_User.Functions.Select_Standard_Otvod_(dopusk, Ang, MassStd_2)
            End If


        End If


    End Function

    ''' <summary>
    ''' A column counts as visible at an end when this segment flags it or the neighbour flags it at
    ''' the shared joint.
    ''' </summary>
    Public Function IsColVis(Optional right As Boolean = True) As Boolean

        If right Then

            Dim next_trb = Me.GetNextTrb(1)

            Dim c_col As Boolean = False

            If next_trb IsNot Nothing Then

                c_col = next_trb.LColVis
            End If

            Return RColVis Or c_col

        Else

            Dim prev_trb = Me.GetPrevTrb(1)
            Dim c_col As Boolean = False

            If prev_trb IsNot Nothing Then
                c_col = prev_trb.RColVis
            End If

            Return Me.LColVis Or c_col

        End If

    End Function


    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property GET_X() As String
        Get
            ' The fourteen zero-padded integer digits make the text sort like the number for
            ' non-negative positions.
            Return Format(Me.ProfPos.x, "00000000000000.###")
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property IDObjPlan_elemVallevo() As String
        Get
            Return Me.ID_pan_col
        End Get
        Set(ByVal value As String)
            Me.ID_pan_col = value
        End Set
    End Property

    ''' <summary>
    ''' ID_pan_col holds two ids separated by ":". Last reads the rotation of the block after the
    ''' colon and returns 0 on any error. Otherwise it uses the part before the colon.
    ''' </summary>
    Public Function GetAngelVallevo(Last As Boolean) As Double

        If Last Then
            Try

                Return psm_acad_Global.ObjAcfNet.acadnet_primitive_BlockRef_GetRotation(Me.ID_pan_col.Split(":")(1))

            Catch ex As Exception
                Return 0
            End Try
        Else
            Dim strHashID = ""
            Try
                strHashID = Me.ID_pan_col.Split(":")(0)
            Catch
                strHashID = Me.ID_pan_col
            End Try

            Return psm_acad_Global.ObjAcfNet.acadnet_primitive_BlockRef_GetRotation(strHashID)
        End If

    End Function


    ''' <summary>
    ''' Length formatted to two decimals. Its visibility in the grid is tied to IsPOS through
    ''' DynamicPropertyFilter, like the two properties below.
    ''' </summary>
    <System.ComponentModel.DisplayNameAttribute("Длина, м."),
  System.ComponentModel.CategoryAttribute("Геометрия"),
  System.ComponentModel.DescriptionAttribute("Длина участка, в метрах."),
  obmevel.psm_knl.sys_prFilter.DynamicPropertyFilter("IsPOS", "True")>
    Public ReadOnly Property pos_Len() As String
        Get
            Return Format(Me.AXE.Len(Nothing), "##0.00")
        End Get
    End Property

    <System.ComponentModel.DisplayNameAttribute("Участок"),
 System.ComponentModel.CategoryAttribute("Геометрия"),
 System.ComponentModel.DescriptionAttribute("Наименование участка"),
 obmevel.psm_knl.sys_prFilter.DynamicPropertyFilter("IsPOS", "True")>
    Public Property pos_Name() As String
        Get
            Return Me.AXE.Name
        End Get
        Set(ByVal value As String)
            Me.AXE.Name = value
        End Set
    End Property

    <System.ComponentModel.DisplayNameAttribute("Ширина, м."),
  System.ComponentModel.CategoryAttribute("Геометрия"),
  System.ComponentModel.DescriptionAttribute("Ширина траншеи по низу, в метрах."),
  obmevel.psm_knl.sys_prFilter.DynamicPropertyFilter("IsPOS", "True")>
    Public Property pos_Width() As Double
        Get
            Return Me._pos_w
        End Get
        Set(ByVal value As Double)
            Me._pos_w = value
        End Set
    End Property

End Class
End Namespace
