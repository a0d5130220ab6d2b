' Builds the text label for a crossing utility on a longitudinal profile and computes the vertical
' band that the utility occupies there; it also holds the property accessors that a property grid
' uses for this object. Profil_Comment picks a reference elevation and type word from ProfPos
' according to project-versus-existing state and utility kind, then joins name, specification,
' casing and clip text, elevation, an optional second elevation, a status prefix and an optional
' piket number. ExHZone returns a piket whose H1 and H2 are the bottom and top elevations in
' metres, and with withMaxSize it widens them by casing, clip, shield, foundation or beam sizes.
' Both read ProfPos, so it must be set before either is called.
Imports System.ComponentModel
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_Global.psm_Vars
Imports obmevel.psm_knl.psm_User

Namespace psm_Kernel
Partial Public Class Communic
    Inherits sys_filter_propertyBase


    <System.ComponentModel.Browsable(False)> Public Property ProfPosTextX As Double

    ''' <summary>
    ''' The result has the form "[piket ]status Name Specif+casing+clip TypeElevation[ H2]", and all
    ''' text fragments go through World_Lang with the locale flag ts.
    ''' </summary>
    Function Profil_Comment(WithDString As Boolean, trs As Trassa) As String
        ' atx is filled only for a project item with a trassa, and it is read only in the
        ' horizontal directional drilling (IsGNB) branch to choose between the top and the bottom
        ' of the bore.
        Dim atx As piket = Nothing
        If trs IsNot Nothing Then
            If IsProject Then

                atx = GetPiketXPeres(trs)
            End If
        End If
        ' ts becomes "LITVA" when the code page contains "1257", and is otherwise empty.
        Dim ts As String = "" : If psmSettings IsNot Nothing Then If psmSettings.CodePage.ToUpper.IndexOf("1257") <> -1 Then ts = "LITVA"
        Dim htm As descrH = Nothing
        ' Under this drawing style the label is only the name (translated for project items), so
        ' no elevation or specification is added.
        If psmSettings.Oforml_STYLE_PERES = "По ГОСТ 21.704-2011" Then
            If IsProject Then
                Return Me.CommProjNameTranslate
            Else
                Return Name
            End If
        End If
        If IsProject Then
            If isProjectKabel() Then
                htm = New descrH(ProfPos.H1.H, "")
                Name = World_Lang("Пр.", ts) & World_Lang("КЛ", ts)
            ElseIf isProjectKanal() Then
                ' A channel keeps ProfPos.H1 with its own type; if ProjectSpecif throws, Specif
                ' keeps its previous value.
                htm = ProfPos.H1
                Name = World_Lang("Пр.", ts) & World_Lang("ТС", ts)

                Try
                    Specif = ProjectSpecif()

                Catch ex As Exception

                End Try

            ElseIf isProjectTeleph() Then
                htm = New descrH(ProfPos.H1.H, "")
                Name = World_Lang("Пр.", ts) & World_Lang("СС", ts)
                Specif = ""
            ElseIf IsProjectKKN() Then
                htm = New descrH(ProfPos.H1.H, "")
                Name = World_Lang("Пр.", ts) & World_Lang("Каб.кан.", ts)
                Specif = ""
            Else
                Try


                    ' These Ifs are independent, so the last matching TypeComm wins, and an
                    ' unlisted type leaves Name unchanged; lot starts as "лот." and becomes
                    ' "о.тр." for pressure pipes, but it is used only by the final Else below.
                    Dim Prname As String = World_Lang("Пр.", ts)
                    Dim lot As String = World_Lang("лот.", ts)
                    If MyTrassa.TypeComm = "Дождевая канализация" Then Name = Prname & World_Lang("К2", ts)
                    If MyTrassa.TypeComm = "Дренаж" Then Name = Prname & World_Lang("Д.", ts)
                    If MyTrassa.TypeComm = "Бытовая канализация" Then Name = Prname & World_Lang("K1", ts)
                    If MyTrassa.TypeComm = "Лотковый водосбор" Then Name = Prname & World_Lang("ЛВ", ts)
                    If MyTrassa.IsNapor Then lot = World_Lang("о.тр.", ts)
                    If MyTrassa.TypeComm = "Водопровод" Then Name = Prname & World_Lang("В1", ts)
                    If MyTrassa.TypeComm = "Газопровод" Then Name = Prname & World_Lang("Г", ts)
                    If MyTrassa.TypeComm = "Напорная канализация" Then Name = Prname & World_Lang("КН", ts)
                    If MyTrassa.TypeComm = "Сеть СО2" Then Name = Prname & World_Lang("СО2", ts)
                    If MyTrassa.TypeComm = "Азотопровод" Then Name = Prname & World_Lang("Азот", ts)
                    If MyTrassa.TypeComm = "Проект ГНБ (кабель)" Then Name = Prname & World_Lang("ГНБ", ts)
                    If MyTrassa.TypeComm = "Проект ГНБ (НК)" Then Name = Prname & World_Lang("ГНБ(НК)", ts)
                    If MyTrassa.TypeComm = "Проект ГНБ (В1)" Then Name = Prname & World_Lang("ГНБ(В1)", ts)
                    If MyTrassa.TypeComm = "Проект ГНБ (газопровод)" Then Name = Prname & World_Lang("ГНБ(газ)", ts)

                    If MyTrassa.TypeComm = "Нефтепровод" Then Name = Prname & World_Lang("Нефтепр.", ts)
                    If MyTrassa.TypeComm = "Теплосеть" Then

                        Name = Prname & World_Lang("ТС", ts)

                        Specif = ProjectSpecif()
                    Else
                        Specif = ShowDiam(False)
                    End If


                    ' Dia_project is in millimetres, so dividing by 2000 gives the half-diameter
                    ' in metres and ProfPos.H1.H is treated as the pipe axis; for example, Dia 400
                    ' on axis 10.00 gives mc 0.2, so a water pipe is labelled at 9.80 as the pipe
                    ' bottom, and a gravity sewer is labelled at 9.80 plus SelectSWmetrs.
                    If MyTrassa.TypeComm = "Дождевая канализация" Or MyTrassa.TypeComm = "Дренаж" Then
                        Dim mc As Double = Dia_project / 2000
                        htm = New descrH(ProfPos.H1.H - mc + SelectSWmetrs, World_Lang("лот.", ts))
                    ElseIf MyTrassa.TypeComm = "Водопровод" Then
                        Dim mc As Double = Dia_project / 2000
                        htm = New descrH(ProfPos.H1.H - mc, World_Lang("н.тр.", ts))
                    ElseIf MyTrassa.TypeComm = "Бытовая канализация" Then
                        Dim mc As Double = Dia_project / 2000
                        htm = New descrH(ProfPos.H1.H - mc + SelectSWmetrs, World_Lang("лот.", ts))
                    ElseIf MyTrassa.IsGAZ Then
                        Dim mc As Double = Dia_project / 2000
                        htm = New descrH(ProfPos.H1.H + mc, World_Lang("в.тр", ts))
                    ElseIf MyTrassa.TypeComm = "Напорная канализация" Then
                        Dim mc As Double = Dia_project / 2000
                        htm = New descrH(ProfPos.H1.H - mc, World_Lang("н.тр.", ts))
                    ElseIf MyTrassa.IsGNB Then
                        Dim mc As Double = MyTrassa.gnbGlobalDia / 2000
                        htm = New descrH(ProfPos.H1.H + mc, World_Lang("в.скв.", ts))
                        If atx IsNot Nothing Then
                            Dim htm2 = atx.H1.H
                            If ProfPos.H1.H > htm2 Then htm = New descrH(ProfPos.H1.H - mc, World_Lang("н.скв.", ts))
                        End If
                    Else
                        htm = New descrH(ProfPos.H1.H, lot)
                    End If
                Catch ex As Exception
                    ' Any failure gives elevation 0 with the marker text "не определен", which is
                    ' later stripped from the final string.
                    htm = New descrH(0, "не определен")
                End Try
            End If
        Else
            If autoFutlar Then
            End If
            If isKanal Then
                ' For an existing channel, the elevation is recomputed from the axis descriptor,
                ' the height, GB.h and the HPol and HBet values.
                Dim hostH As Double = SetVal_Original_Kanal(AXE.H1, ProfPos.H1.H, GB.h, HPol, HBet)
                htm = New descrH(hostH, AXE.H1.type)
            Else
                If isKabel Or isTelph Then
                    Dim hsize As Double = 0
                    If isTelph Then
                        Try
                            ' GB.h is in millimetres; a telephone label sits GB.h/1000 below the
                            ' axis height, and hsize stays 0 if reading GB fails.
                            hsize = GB.h / 1000
                        Catch ex As Exception

                        End Try
                    End If
                    htm = New descrH(ProfPos.H1.H - hsize, "")

                ElseIf isRect Then

                    Dim hsize As Double = 0
                    ' "в.к." makes hsize negative, so the label rises by half the height; "н.к."
                    ' and "лот." lower it. With GB.h 600 and H 5.00, these give 5.30 and 4.70.
                    If AXE.H1.type = "в.к." Then
                        hsize = -GB.h / 2000
                    ElseIf AXE.H1.type = "н.к." Or AXE.H1.type = "лот." Then
                        hsize = (GB.h) / 2000
                    End If
                    htm = New descrH(ProfPos.H1.H - hsize, AXE.H1.type)
                Else

                    ' Other pipes default to the axis as "о.тр."; when HKabelEditPiket is False
                    ' and the axis type differs from it, the elevation moves up by half of
                    ' maxDia_peres for "в.тр." and down for any other type.
                    htm = New descrH(ProfPos.H1.H, World_Lang("о.тр.", ts))
                    If HKabelEditPiket = False Then
                        If AXE.H1.type <> "о.тр." Then
                            If AXE.H1.type = "в.тр." Then
                                htm = New descrH(ProfPos.H1.H + maxDia_peres() / 2000, AXE.H1.type)
                            Else
                                htm = New descrH(ProfPos.H1.H - maxDia_peres() / 2000, AXE.H1.type)
                            End If
                        Else
                            htm = New descrH(ProfPos.H1.H, World_Lang("о.тр.", ts))
                        End If
                    End If
                End If


            End If

        End If
        Dim Pik As String = ""
        Dim HComm As String = ""
        Try
            ' Telephone lines and low-voltage cables use a fixed two-decimal format, while other
            ' kinds use F_PIK_(); the decimal point is then shown as a comma.
            Dim ppp As String = IIf(isTelph Or (isKabel And Not IsHiKabel), "##0.00", F_PIK_())
            If IsProjectKKN() Then ppp = F_PIK_()
            Dim v As String = StdVal_ToString(htm.H, ppp)
            v = v.Replace(".", ",")
            Dim types As String = World_Lang(htm.type, ts)
            ' A cable channel (KKN) is always labelled with "в.тр.", whatever htm.type is.
            If IsProjectKKN() Then types = World_Lang("в.тр.", ts)
            Pik = types & v


        Catch ex As Exception

        End Try
        Dim SpecifH As String = Specif
        ' GetProjectDia is called here only for its effect, since its result is discarded.
        GetProjectDia(False)
        SpecifH = SpecifH & PresentFutlarPeres()
        SpecifH = SpecifH & PresentOboymaPeres()
        If IsProjectKKN() Then
            ' A second elevation is appended only when ProfPos.H2 exists; a cable channel uses
            ' "н.тр." and other kinds use H2's own type word.
            If ProfPos.H2 IsNot Nothing Then HComm = " " & World_Lang("н.тр.", ts) & ProfPos.H2.FH(True, "#.00")
        Else
            If ProfPos.H2 IsNot Nothing Then HComm = " " & ProfPos.H2.type & ProfPos.H2.FH(True, "#.00")
        End If

        Dim cm As String = Name.Trim & " " & SpecifH & " " & Pik & HComm

        ' The text is normalised: "ё" becomes "е", control characters 1 to 31 are removed, and the
        ' undefined marker is deleted.
        cm = cm.Replace("ё", "е")
        For anum As Integer = 1 To 31
            cm = Replace(cm, Chr(anum), "")
        Next
        cm = Replace(cm, "не определен", "")
        Dim qw As String = ""
        ' Project, dismantled, inactive and under-construction statuses get a prefix; any other
        ' status leaves qw empty, and the leading space this adds is trimmed at the end.
        If CStatus = psm_constants.CStatus.Проектируемая Then
            qw = World_Lang("Пр.", ts)
        ElseIf CStatus = psm_constants.CStatus.Демонтируемая Then
            qw = World_Lang("Дем.", ts)
        ElseIf CStatus = psm_constants.CStatus.Бездействующая Then
            qw = World_Lang("БД.", ts)
        ElseIf CStatus = psm_constants.CStatus.Строящаяся Then
            qw = World_Lang("Стр.", ts)
        End If
        cm = qw & " " & cm
        Dim lnum As String = ""
        ' The piket number is prepended only when the setting is "Да"; it is computed from the
        ' profile x divided by the trassa's x scale plus dobavkaLEN, and commas are changed to
        ' dots.
        If psmSettings.OutPerPiket_txt = "Да" Then
            If ActiveTrassa IsNot Nothing Then
                lnum = get_StandartPikNum_ByLen(ActiveTrassa, "", (ProfPos.x / ActiveTrassa.ms.x) + ActiveTrassa.dobavkaLEN, False, 0, False) & " "
                lnum = lnum.Replace(",", ".")
                ' When the number contains "^", only the first and third pieces are kept and the
                ' middle one is dropped.
                If lnum.IndexOf("^") <> -1 Then
                    Dim nm = lnum.Split("^")
                    lnum = nm(0) & nm(2)
                End If
            End If

        End If


        ' Only cm is trimmed, so lnum keeps its trailing space as a separator.
        Return lnum & cm.Trim
    End Function

    ''' <summary>
    ''' This value is stored in _TK, and the grid filter shows it only when isKabel is "True".
    ''' </summary>
    <System.ComponentModel.TypeConverterAttribute(GetType(psm_knl.sys_prFilter.DynamicPropertyList)), System.ComponentModel.DisplayName("Тип сети"), System.ComponentModel.Category(" Общие"), System.ComponentModel.Description("Тип электросети"), psm_knl.sys_prFilter.DynamicPropertyFilter("isKabel", "True")> Public Property KabelType As String
        Get
            Return _TK
        End Get
        Set(ByVal value As String)
            _TK = value
        End Set
    End Property
    ''' <summary>
    ''' The comparison ignores case; the result decides the elevation format in Profil_Comment.
    ''' </summary>
    Function IsHiKabel() As Boolean
        Return KabelType.ToUpper = "Высокого напряжения".ToUpper
    End Function
    <System.ComponentModel.Browsable(False)> ReadOnly Property StartPos As Double
        Get
            Return AXE.x
        End Get
    End Property
    <System.ComponentModel.Browsable(False)> Public Property PlanLen As Double
        Get
            Return _planLen
        End Get
        Set(ByVal value As Double)
            _planLen = value

        End Set
    End Property


    <System.ComponentModel.Browsable(False)> Public Property ProfPos As piket
        Get
            Return Me._ProfPos
        End Get
        Set(ByVal value As piket)
            Me._ProfPos = value
        End Set
    End Property
    ''' <summary>
    ''' A stored colour of 0 or 256 is reported as 7, and any other value is returned as stored.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property acadColor As Integer
        Get
            Dim outColor As Integer
            If _color = 0 Or _color = 256 Then outColor = 7 Else outColor = _color
            acadColor = outColor
        End Get
        Set(ByVal value As Integer)
            ' Setting the colour also updates DrawColor through acad_convert_color.
            DrawColor = acad_convert_color(value)
            _color = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    <System.ComponentModel.Browsable(False)>
    Public Property Selected() As Boolean
        Get
            Selected = _Selected
        End Get
        Set(value As Boolean)
            ' A locked object cannot be selected, but it can always be deselected.
            If value = True And isLock Then Exit Property
            _Selected = value
        End Set
    End Property

    <Browsable(False)> Public Property EditPikets As Boolean
        Get
            Return _EditPikets
        End Get
        Set(value As Boolean)
            _EditPikets = value
        End Set
    End Property
    ''' <summary>
    ''' These flags come in pairs for edit mode (EditPikets True) and display mode; cables are
    ''' excluded from the elevation pair, and telephone lines are also excluded in edit mode.
    ''' </summary>
    <Browsable(False)> ReadOnly Property VisibleEH As Boolean
        Get
            Return Not isKabel And Me.EditPikets And Not isTelph
        End Get
    End Property

    <Browsable(False)> ReadOnly Property VisibleEHt As Boolean
        Get
            Return isKanal And Me.EditPikets
        End Get
    End Property

    <Browsable(False)> ReadOnly Property VisibleH As Boolean
        Get
            Return Not isKabel And Me.EditPikets = False
        End Get
    End Property
    <Browsable(False)> ReadOnly Property VisibleHt As Boolean
        Get
            Return isKanal And Me.EditPikets = False
        End Get
    End Property

    ''' <summary>
    ''' The result is in millimetres: Dia_peres for pipes, the section height times 1000 for
    ''' telephone lines, and 0 for any other kind.
    ''' </summary>
    Function GetHSize() As Integer
        Dim rz As Integer = 0
        If isTruba Then
            rz = Dia_peres
        ElseIf isTelph Then
            rz = Sec.Size.y * 1000
        End If
        Return rz
    End Function

    ''' <summary>
    ''' H1 is the lower bound and H2 the upper; for a pipe with Dia_peres 500 on axis 10.00 and no
    ''' extras, the band is 9.75 to 10.25.
    ''' </summary>
    Function ExHZone(withMaxSize As Boolean) As piket
        Dim rz As piket = Nothing
        If isKabel Then
            Dim prsize As Double = 0
            ' A cable band runs upward from its elevation by the project diameter, and has zero
            ' height when it is not a project item.
            If IsProject Then prsize = GetProjectDia(False) / 1000
            rz = New piket(0, 0, New descrH(ProfPos.H1.H, ProfPos.H1.type), New descrH(ProfPos.H1.H + prsize, "не определен"), Nothing, Nothing, "", False)
        ElseIf isTruba Then
            Dim tmh As Double = ProfPos.H1.H
            Dim prSize As Double = Dia_peres / 2000
            ' When withMaxSize is set, casing, then clip, then shield each replace the centre
            ' offset and half-size, so the last one present wins.
            If prFut IsNot Nothing And withMaxSize Then If prFut.GetDF > 0 Then tmh = ProfPos.H1.H + prFut.LY / 1000 : prSize = prFut.GetDF / 2000
            If prOboyma IsNot Nothing And withMaxSize Then If prOboyma.ObSize.y > 0 Then tmh = ProfPos.H1.H + prOboyma.LY / 1000 : prSize = prOboyma.ObSize.y / 2
            If Shit IsNot Nothing And withMaxSize Then If Shit.h > 0 Then tmh = ProfPos.H1.H + FDY / 1000 : prSize = Shit.h / 2000
            Dim uplay As Double = 0
            If IsProject Then
                Dim uniSec As psm_uni_Sec.psm_Universal_Sec = GetSecObj()

                If uniSec IsNot Nothing Then
                    ' A foundation with positive hmonolit extends the bottom by (Niz +
                    ' hmonolit)/1000.
                    Dim osnovH As Integer = uniSec.Osnovanie.hmonolit
                    If osnovH > 0 Then
                        uplay = (uniSec.Niz + osnovH) / 1000
                    End If
                End If
            End If

            rz = New piket(0, 0, New descrH(tmh - prSize - uplay, "не определен"), New descrH(tmh + prSize, "не определен"), Nothing, Nothing, "", False)
        ElseIf isKanal Then
            Dim tmh As Double = ProfPos.H1.H
            Dim hs As Double = 0
            Try
                ' A channel band runs upward from its elevation by the section height, falling
                ' back to GB.h/1000 if reading the section throws.
                hs = Sec.Size.y
            Catch ex As Exception
                hs = GB.h / 1000
            End Try

            rz = New piket(0, 0, New descrH(tmh, "не определен"), New descrH(tmh + hs, "не определен"), Nothing, Nothing, "", False)
        ElseIf isTelph Then
            Dim tmh As Double = ProfPos.H1.H
            ' For a telephone line the elevation is the top, and the band extends downward.
            Dim hs As Double = Sec.Size.y
            rz = New piket(0, 0, New descrH(tmh - hs, "не определен"), New descrH(tmh, "не определен"), Nothing, Nothing, "", False)
        ElseIf isRect Then
            Dim tmh As Double = ProfPos.H1.H
            Dim hs As Double = 0
            Try
                hs = Sec.Size.y
            Catch ex As Exception
                hs = GB.h / 1000
            End Try
            rz = New piket(0, 0, New descrH(tmh - hs / 2, "не определен"), New descrH(tmh + hs / 2, "не определен"), Nothing, Nothing, "", False)

        End If
        ' The widened band is re-centred on the midpoint of the base band; FDiaMax and the clip
        ' return at once, while a casing alone may still be overridden below.
        If withMaxSize Then
            If IsFDia() Then
                Dim hth As Double = Math.Min(rz.H1.H, rz.H2.H) + (Math.Abs(rz.H1.H - rz.H2.H) / 2)
                If FDiaMax() > 0 Then Return New piket(0, 0, New descrH(hth - FDiaMax() / 2000 + FDY / 1000, "не определен"), New descrH(hth + FDiaMax() / 2000 + FDY / 1000, "не определен"), Nothing, Nothing, "", False)
            End If

            Dim fudia As Double = 0
            If prFut IsNot Nothing Then
                Dim hth As Double = Math.Min(rz.H1.H, rz.H2.H) + (Math.Abs(rz.H1.H - rz.H2.H) / 2)
                fudia = prFut.GetDF / 2000
                If fudia > 0 Then rz = New piket(0, 0, New descrH(hth - fudia, "не определен"), New descrH(hth + fudia, "не определен"), Nothing, Nothing, "", False)

            End If
            If prOboyma IsNot Nothing Then
                ' The clip half-size competes with the casing half-diameter, and the larger one is
                ' used.
                fudia = Math.Max(fudia, prOboyma.ObSize.y / 2)
                Dim hth As Double = Math.Min(rz.H1.H, rz.H2.H) + (Math.Abs(rz.H1.H - rz.H2.H) / 2)
                If fudia > 0 Then Return New piket(0, 0, New descrH(hth - fudia, "не определен"), New descrH(hth + fudia, "не определен"), Nothing, Nothing, "", False)
            End If

            If IsProject Then
                Dim fl_Dia = GetFUTLARDia() / 2000
                If fl_Dia > 0 Then
                    Dim upd As piket = offsetUPDW()
                    Dim pk = ProfPos.H1.H
                    ' offsetUPDW supplies millimetre offsets that shift the bottom and top of the
                    ' casing separately.
                    Return New piket(0, 0, New descrH(pk - fl_Dia + upd.H1.H / 1000, "не определен"), New descrH(pk + fl_Dia + upd.H2.H / 1000, "не определен"), Nothing, Nothing, "", False)

                End If
            End If

            Dim beams As Double = 0
            If IsProject Then
                If psmDataBeam <> "" Then
                    Dim bH As Double = 0
                    Try
                        ' The third colon-separated field of psmDataBeam is read as millimetres;
                        ' the bottom drops by 0.15 m plus that value, so "x:y:300" lowers H1 by
                        ' 0.45, and a parse failure lowers it by 0.15 only.
                        bH = CInt(psmDataBeam.Split(":")(2)) / 1000
                    Catch ex As Exception

                    End Try
                    beams = 0.15 + bH
                    rz.H1.H -= beams
                End If
            End If

        End If
        Return rz
    End Function
End Class
End Namespace
