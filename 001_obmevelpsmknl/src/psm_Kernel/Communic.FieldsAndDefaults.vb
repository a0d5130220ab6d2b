' Holds the state of one network pipe segment (a Communic) and the helpers that turn that state
' into elevations, depths, diameters, material quantities and export rows. Most results are read
' from the AXE piket, whose start end is AXE and whose far end is AXE.base, and from the owning
' MyTrassa, which supplies the network type, the scale ms.x, the relief lines and the neighbouring
' pipes. Positions in trassa units are multiplied by ms.x before relief lookups, and absolute
' positions are divided by it before comparing them with AXE. Diameter strings have the form
' "dia:sw" and are parsed by SETTER_DIA and SetterSW.
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_pos_classes
Imports obmevel.psm_knl.psm_Global.psm_Vars
Imports obmevel.psm_knl.psm_uni_Sec
Imports psmUsr = obmevel.psm_knl.psm_User.functions
Namespace psm_Kernel


    <Serializable>
    Partial Public Class Communic
        Inherits sys_filter_propertyBase

        ''' <summary>
        ''' Fields marked XmlIgnore are left out of XML serialization, and fields marked
        ''' Browsable(False) are hidden from property grids; the remaining public fields take part
        ''' in both.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore>
        Public MaxGL As String
        <System.ComponentModel.Browsable(False)>
        Public psmDataBeam As String
        Public AutoCalcBeam As String
        <System.Xml.Serialization.XmlIgnore>
        Public SecExist As psm_cfunc.NetWork_Sec
        <System.ComponentModel.Browsable(False)>
        Public tDibega As Double
        ''' <summary>
        ''' Backing field of Sherhov; it stays 0 until a value strictly between 0 and 1 is assigned.
        ''' </summary>
        Private _Sherh As Double
        <System.ComponentModel.Browsable(False)>
        Public Bassein_ID As String
        <System.ComponentModel.Browsable(False)>
        Public Bassein_Area As Double
        Public Bassein_Area_ONE As Double
        <System.ComponentModel.Browsable(False)>
        <System.Xml.Serialization.XmlIgnore>
        Public typeOtm1 As String
        <System.ComponentModel.Browsable(False)>
        <System.Xml.Serialization.XmlIgnore>
        Public typeOtm2 As String
        Private _AsBorderLotok As String
        <System.Xml.Serialization.XmlIgnore>
        Public Privazki As List(Of Double)
        <System.Xml.Serialization.XmlIgnore>
        Public vti As Info_V
        <System.Xml.Serialization.XmlIgnore>
        Public vfi As Info_V
        Private _hPriv As Double
        Public IsGreenOK As Boolean
        Private _hp As Boolean
        <System.Xml.Serialization.XmlIgnore>
        Public IsLeft_Vallevo_Change As Boolean
        <System.Xml.Serialization.XmlIgnore>
        Public IsRight_Vallevo_Change As Boolean
        <System.Xml.Serialization.XmlIgnore>
        Public dists As List(Of Integer)
        Private _sdists As String
        Private ID_pan_col As String
        <System.Xml.Serialization.XmlIgnore>
        Public cmmNext As Communic
        <System.Xml.Serialization.XmlIgnore>
        Public MyCrossSigment As piket
        <System.Xml.Serialization.XmlIgnore>
        Public MyTrbProfil As Communic
        <System.Xml.Serialization.XmlIgnore>
        Public CrossPik As piket
        Private _pos_w As Double
        <System.Xml.Serialization.XmlIgnore>
        Public POS_V As pos_VData
        <System.Xml.Serialization.XmlIgnore>
        Public FL_IS_REMOTE As Boolean
        <System.Xml.Serialization.XmlIgnore>
        Public Osnovanie As String
        <System.Xml.Serialization.XmlIgnore>
        Public autoFutlar As Object
        <System.Xml.Serialization.XmlIgnore>
        Public autofutlar_len As Object
        <System.Xml.Serialization.XmlIgnore>
        Public autoComment As String
        <System.Xml.Serialization.XmlIgnore>
        Public SourceForCopy As Boolean
        <System.Xml.Serialization.XmlIgnore>
        Public fillKommText As Boolean
        ''' <summary>
        ''' Marked both NonSerialized and XmlIgnore, so this field is left out of binary and XML
        ''' serialization alike.
        ''' </summary>
        <NonSerialized>
        <System.Xml.Serialization.XmlIgnore>
        Public offData As profil_per_offset
        <System.Xml.Serialization.XmlIgnore>
        Public fdyReal As Double
        Public AXE As piket
        Public _FullName As String
        Public _specif As String
        Private _IsKabel As Boolean
        Private _IsTruba As Boolean
        Private _IsKanal As Boolean
        Private _IsTel As Boolean
        Private _IsRect As Boolean
        Public _Zal As Double
        Private _Dia As String
        Private _Sec As Object
        Private _ProfPos As piket
        Private _TK As String
        Private _planLen As Double
        Private _StartPos As Double
        Public LV_Trb As Communic
        Public RV_Trb As Communic
        <System.Xml.Serialization.XmlIgnore>
        Public CrossPlan As Point3d
        <System.Xml.Serialization.XmlIgnore>
        Public pH1H2 As piket
        Private _pos_width_transhei As Integer
        Private _CmmAdd As Boolean
        Private _kranPPU As Kran_PPU
        Private _Troynic As Troinik_otvetvlenie
        Private _Kran As ControlTruba
        Private _dtColLeft As DataColdec
        Private _dtColRight As DataColdec
        Private _ContTrubka As ControlTruba
        Private _IsLock As Boolean
        Private _LeftColVisible As Boolean
        Private _RightColVisible As Boolean
        <System.Xml.Serialization.XmlIgnore>
        Public IndexColl As Integer
        <System.Xml.Serialization.XmlIgnore>
        Public MyTrassa As Trassa
        <System.Xml.Serialization.XmlIgnore>
        Public EditColtrol As Object
        <System.Xml.Serialization.XmlIgnore>
        Private _elePLITA As Plit
        <System.Xml.Serialization.XmlIgnore>
        Private _tpIzo As TeploIzo
        <System.Xml.Serialization.XmlIgnore>
        Private _prFut As psmFutlar
        <System.Xml.Serialization.XmlIgnore>
        Private _prEmk As psmEmkost
        Private _Visible As Boolean
        Private _prOboyma As psmFutlar
        Private _qdef As Q_definition
        <System.Xml.Serialization.XmlIgnore>
        Public BuferSec As psm_Universal_Sec
        <System.Xml.Serialization.XmlIgnore>
        Public BuferDia As Integer
        <System.Xml.Serialization.XmlIgnore>
        Public BuferSw As Double
        <System.Xml.Serialization.XmlIgnore>
        Public BuferMater As String
        <System.Xml.Serialization.XmlIgnore>
        Public BuferPresentDia As String
        <System.Xml.Serialization.XmlIgnore>
        Public GetBuff As Boolean
        Private _prSecSt As psm_Universal_Sec
        Private _prSecEn As psm_Universal_Sec
        Private _IS_ANG As Boolean
        Private _UG_POV As String
        Private _UG_POV_NUM As Integer
        Private _UK_KANAL As Double
        Private _KANAL_OTM_LEFT As Otmetka
        Private _KANAL_OTM_RIGHT As Otmetka
        Private _PP_LEFT As String
        Private _PP_RIGHT As String
        Private _color As Integer
        <System.Xml.Serialization.XmlIgnore>
        Public DrawColor As System.Drawing.Color
        <System.Xml.Serialization.XmlIgnore>
        Public _Selected As Boolean
        Public futlar As Communic
        ''' <summary>
        ''' Typed as Object, but every new instance starts with a fresh Gabarit here.
        ''' </summary>
        Private _gb As Object = New Gabarit
        Private _EditPikets As Boolean
        Public _EH1 As Otmetka
        Public _EH2 As Otmetka
        Public _EHt1 As Otmetka
        Public _EHt2 As Otmetka
        <System.Xml.Serialization.XmlIgnore>
        Public BLK_RED_ZEM As piket
        Private _HKabelEdit As Boolean
        Private _isKam As Boolean
        Private dddraw As Integer
        Private _cSt As psm_constants.CStatus
        Private _Dias_peres As String
        Private Const MAX_DIA As Integer = 10000
        Private Const MIN_DIA As Integer = 15
        Private _Fdia As String
        Private _Shit As SemplGabarit
        Private _FutDY As Integer
        Private _dia_proj As Integer
        Private _sw As Double
        Private _PikString As String
        Private _Tel_Proj_HCount As Integer
        Private _Tel_Exist_HCount As Integer
        Private _TEL_H_BLOCK As Integer
        Private _TEL_H_BLOCK_ZAZOR As Integer
        Private _tel_Count_trub_gorizontal As Integer
        Private _tel_Count_trub_ALL As Integer
        Private _mater As String
        Public Buf_TrbTypeProkl As String
        Private _trbTYpeProkl As String
        Private _trbMtdProkl As String
        Private _trbTypeUkl As String
        Private _podsypka As Integer
        Private _betonka As Integer
        Private _libSec As String
        Private _Hpol As Integer
        Private _Hbet As Integer
        <System.Xml.Serialization.XmlIgnore>
        Public AngCross As Double
        Private _wTrb As Double
        Private _SDR As Double
        Private _trbDist As Integer
        <System.Xml.Serialization.XmlIgnore>
        Private _reds As Object

        ''' <summary>
        ''' Gives the span between the first and last block of a horizontal row as (count - 1) *
        ''' (block + gap); for example 3 pipes with block 100 and gap 20 give 240, and a single pipe
        ''' gives 0.
        ''' </summary>
        Function Tel_Proj_Width() As Integer

            Return (tel_Count_trub_gorizontal - 1) * (TEL_H_BLOCK + TEL_H_BLOCK_ZAZOR)

        End Function

        ''' <summary>
        ''' Uses the same formula over the projected vertical count _Tel_Proj_HCount, read straight
        ''' from the field.
        ''' </summary>
        Function Tel_Proj_Height() As Integer

            Return (_Tel_Proj_HCount - 1) * (TEL_H_BLOCK + TEL_H_BLOCK_ZAZOR)

        End Function

        ''' <summary>
        ''' Builds a two-height piket whose label depends on the network type, taking heights from
        ''' the piket returned by AXE.Copy(False) rather than from AXE itself. The checks run in
        ''' order: pressure lines without TS first, then heat network, then gravity lines, and
        ''' otherwise the raw axis height. Only the first match applies.
        ''' </summary>
        Public Function Present_Otmetka_Value() As piket
            Dim tr = MyTrassa
            Dim dia = Me.GetProjectDia(False)
            Dim cAxe = AXE.Copy(False)
            If tr.IsNapor_WithOut_TS() Then


                ' The project diameter divided by 1000 is added to both ends; for example H1
                ' 100.000 with diameter 500 gives 100.500.
                Return New piket( _
                                  0, 0, New descrH(cAxe.H1.H + dia / 1000, "в.тр."), New descrH(cAxe.base.H1.H + dia / 1000, "в.тр."), Nothing, Nothing, "", False)
            ElseIf tr.TypeComm = "Теплосеть" Then


                Return New piket( _
                                  0, 0, New descrH(cAxe.H1.H, "о.тр."), New descrH(cAxe.base.H1.H, "о.тр."), Nothing, Nothing, "", False)
            ElseIf tr.IsSamotek(True) Then


                ' Gravity lines add sw / 1000 instead of the diameter; for example sw 20 raises
                ' both ends by 0.02.
                Return New piket( _
                                  0, 0, New descrH(cAxe.H1.H + sw / 1000, "лот."), New descrH(cAxe.base.H1.H + sw / 1000, "лот."), Nothing, Nothing, "", False)
            Else
                Return New piket( _
                                  0, 0, New descrH(cAxe.H1.H, "н.тр."), New descrH(cAxe.base.H1.H, "н.тр."), Nothing, Nothing, "", False)

            End If
        End Function

        ''' <summary>
        ''' Returns the axis height labelled "о.тр." at both ends. Heat networks use the stored
        ''' height as it stands, and other types add half the diameter / 1000. With asFut the
        ''' casing's LY / 1000 is added as well; for example H1 98.2, diameter 400 and LY 100 give
        ''' 98.2 + 0.2 + 0.1 = 98.5.
        ''' </summary>
        Public Function Present_Otmetka_Axis_Value(asFut As Boolean) As piket
            Dim tr = MyTrassa
            Dim dia = Me.GetProjectDia(False)
            Dim cAxe = AXE.Copy(False)

            Dim dFut As Double = 0
            Dim dFutBase As Double = 0

            If asFut Then
                ' prFut is dereferenced only when asFut is True, so callers passing True need a
                ' casing assigned.
                dFut = prFut.LY / 1000
                dFutBase = prFut.LY / 1000
            End If

            If tr.TypeComm = "Теплосеть" Then


                Return New piket( _
                                  0, 0, New descrH(cAxe.H1.H + dFut, "о.тр."), New descrH(cAxe.base.H1.H + dFutBase, "о.тр."), Nothing, Nothing, "", False)
            Else


                Return New piket( _
                                  0, 0, New descrH(cAxe.H1.H + (dia / 2 / 1000) + dFut, "о.тр."), New descrH(cAxe.base.H1.H + (dia / 2 / 1000) + dFutBase, "о.тр."), Nothing, Nothing, "", False)
            End If
        End Function

        ''' <summary>
        ''' The four helpers below compare the start and far ends, using heights for MaxH/MinH and
        ''' cover depths from ZAL_L/ZAL_R for MaxZaL/MinZal.
        ''' </summary>
        Function MaxH() As Double
            Return Math.Max(AXE.H1.H, AXE.base.H1.H)
        End Function

        Function MinH() As Double
            Return Math.Min(AXE.H1.H, AXE.base.H1.H)
        End Function

        Function MaxZaL() As Double
            Return Math.Max(ZAL_L(), ZAL_R())
        End Function

        Function MinZal() As Double
            Return Math.Min(ZAL_L(), ZAL_R())
        End Function

        ''' <summary>
        ''' Gives the height correction the depth helpers subtract. Only gas and water lines get a
        ''' value: minus the project radius for "лоток" or "низ", plus it for "верх", and 0 for any
        ''' other mark type. Other networks get 0, and any exception, such as a missing MyTrassa,
        ''' also yields 0.
        ''' </summary>
        Public Function GetRadiusForSetValH() As Double
            Dim isNetwork As Boolean = False
            Dim betweenH As Double = 0
            Try
                isNetwork = MyTrassa.TypeComm = "Газопровод" Or MyTrassa.TypeComm = "Водопровод"
                If isNetwork Then
                    If MyTrassa.Type_Otm = "лоток" Or MyTrassa.Type_Otm = "низ" Then
                        betweenH = -GetProjectRadius()
                    ElseIf MyTrassa.Type_Otm = "верх" Then
                        betweenH = GetProjectRadius()
                    End If
                End If
            Catch ex As Exception

            End Try
            Return betweenH
        End Function

        ''' <summary>
        ''' Computes cover depth at the start end as surface height minus pipe height minus the
        ''' radius correction minus SelectSWmetrs(). A piket from GetRedZemPiket takes precedence
        ''' over the first relief line. For example, surface 120.0, H1 117.5, br -0.25 and
        ''' SelectSWmetrs 0.01 give 120 - 117.5 + 0.25 - 0.01 = 2.74.
        ''' </summary>
        Function ZAL_L() As Double
            Try
                Dim br As Double = GetRadiusForSetValH()
                Dim x = AXE.x
                Dim xAbs = MyTrassa.ms.x
                ' Lookups need an absolute position, so the trassa-unit x is multiplied by ms.x.
                Dim xr1 = MyTrassa.RelefLines(0).pGetCurrentH(x * xAbs, False)
                Dim xr2 = MyTrassa.GetRedZemPiket(x * xAbs)
                ' When nothing is found exactly at x, one retry is made 0.01 before it, for
                ' example at the very end of a line.
                If xr1 Is Nothing Then xr1 = MyTrassa.RelefLines(0).pGetCurrentH(x * xAbs - 0.01, False)
                If xr2 Is Nothing Then xr2 = MyTrassa.GetRedZemPiket(x * xAbs - 0.01)

                If Not xr2 Is Nothing Then
                    Return xr2.H1.H - AXE.H1.H - br - Me.SelectSWmetrs()
                ElseIf Not xr1 Is Nothing Then
                    Return xr1.H1.H - AXE.H1.H - br - Me.SelectSWmetrs()
                Else
                    ' Missing surface data and any exception both produce 0, so callers cannot
                    ' tell either case from a real zero depth.
                    Return 0
                End If
            Catch ex As Exception
                Return 0

            End Try
        End Function

        ''' <summary>
        ''' Mirrors ZAL_L for the far end, using AXE.base for both the position and the pipe height.
        ''' </summary>
        Function ZAL_R() As Double
            Try
                Dim br As Double = GetRadiusForSetValH()
                Dim x = AXE.base.x
                Dim xAbs = MyTrassa.ms.x
                Dim xr1 = MyTrassa.RelefLines(0).pGetCurrentH(x * xAbs, False)
                Dim xr2 = MyTrassa.GetRedZemPiket(x * xAbs)
                If xr1 Is Nothing Then xr1 = MyTrassa.RelefLines(0).pGetCurrentH(x * xAbs - 0.01, False)
                If xr2 Is Nothing Then xr2 = MyTrassa.GetRedZemPiket(x * xAbs - 0.01)

                If Not xr2 Is Nothing Then
                    Return xr2.H1.H - AXE.base.H1.H - br - Me.SelectSWmetrs()
                ElseIf Not xr1 Is Nothing Then
                    Return xr1.H1.H - AXE.base.H1.H - br - Me.SelectSWmetrs()
                Else
                    Return 0
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Upper-cases the material and strips spaces before searching, so "Ст. тр." matches
        ''' "СТ.ТР."; a Mater of Nothing raises an exception here.
        ''' </summary>
        Public Function IsSteelByNameMater() As Boolean
            Dim NameMater = Mater.ToUpper.Replace(" ", "")
            Return Not NameMater.IndexOf("СТ.ТР.") = -1 Or Not NameMater.IndexOf("СТАЛЬ") = -1
        End Function

        ''' <summary>
        ''' True only when neighbours at offset 1 exist on both sides; both lookups always run
        ''' because And does not short-circuit.
        ''' </summary>
        Public Function Not_First_Or_Last() As Boolean
            Return GetPrevTrb(1) IsNot Nothing And GetNextTrb(1) IsNot Nothing

        End Function

        ''' <summary>
        ''' Produces a label only when UG_POV is not "0" and the output setting is "Да"; otherwise
        ''' it returns an empty string and leaves NumUg unchanged. NumUg is incremented only when a
        ''' label is produced, so a counter shared across pipes numbers them in sequence. For
        ''' example, NumUg 3 gives "УП3 …" and leaves 4. With numbering off, a space takes the
        ''' number's place.
        ''' </summary>
        Public Function str_Plan_Ugol(ByRef NumUg As Integer) As String

            If UG_POV <> "0" Then
                If psmSettings.Oforml_OUT_UGOL = "Да" Then
                    Dim NumUgStr = CStr(IIf(psmSettings.Oforml_NumUgol = "Да", NumUg.ToString, " "))
                    NumUg = NumUg + 1
                    Return "УП" & NumUgStr & " " & UG_POV_F_PIKET()
                End If
            End If
            Return ""

        End Function

        ''' <summary>
        ''' True for the two inactive statuses; SelectPeres repeats the same test inline to skip
        ''' such crossings.
        ''' </summary>
        Public Function isStatusCorss() As Boolean
            Return CStatus = psm_constants.CStatus.Бездействующая Or _
                          CStatus = psm_constants.CStatus.Демонтируемая
        End Function
        ''' <summary>
        ''' Converts the crossing's absolute ProfPos.x into trs units, finds the pipe of trs
        ''' covering that x, and returns the point interpolated on its axis. It returns Nothing when
        ''' no pipe covers x.
        ''' </summary>
        Public Function GetPiketXPeres(ByRef trs As Trassa) As piket
            Dim ms_x = trs.ms.x
            Dim x = ProfPos.x / ms_x
            Dim ct = trs.GetTrubaByX(x)
            If Not ct Is Nothing Then Return ct.AXE.pGetCurrentH(x, False)
            Return Nothing
        End Function

        ''' <summary>
        ''' Copies the material, takes the diameter string as EditorCommunic formats it for the
        ''' template, then applies the template's default slope without the flag set.
        ''' </summary>
        Public Sub SetDefaultData_DiaAndUklon(Template As Communic)
            Mater = Template.Mater
            Dim defEditComm As New EditorCommunic(Template)
            SETTER_DIA(defEditComm.Dia)
            SET_UKLON(Template.defautUklon(), False)

        End Sub
        ''' <summary>
        ''' Reciprocal of the project diameter; for example a diameter of 200 gives 0.005, and a
        ''' diameter of 0 gives Double infinity rather than an exception.
        ''' </summary>
        Public Function defautUklon() As Double
            Return (1 / GetProjectDia(False))
        End Function

        <System.ComponentModel.Browsable(False)>
        Property Sherhov As Double
            Get
                Return _Sherh
            End Get
            Set(value As Double)
                ' Values outside the open range (0, 1) are ignored silently and the previous value
                ' is kept.
                If value > 0 And value < 1 Then
                    _Sherh = value
                End If

            End Set
        End Property
        ''' <summary>
        ''' Sets this pipe's start height to the template's far-end height so the new pipe continues
        ''' from it, then copies the template's slope. The H2 variants below do the opposite,
        ''' matching this pipe's far end to the template's start. The Lot and Shel variants are
        ''' identical in this code.
        ''' </summary>
        Public Sub SetDefaultData_H1Lot(Template As Communic)
            Dim uklon As Double = 0.0
            Dim defEditComm As New EditorCommunic(Template)

            AXE.H1.H = Template.AXE.base.H1.H
            SET_UKLON(Template.func_Uklon(), False)
        End Sub
        Public Sub SetDefaultData_H2Lot(Template As Communic)
            Dim uklon As Double = 0.0
            Dim defEditComm As New EditorCommunic(Template)

            AXE.base.H1.H = Template.AXE.H1.H
            SET_UKLON(Template.func_Uklon(), False)
        End Sub

        Public Sub SetDefaultData_H1Shel(Template As Communic)
            Dim uklon As Double = 0.0
            Dim defEditComm As New EditorCommunic(Template)

            AXE.H1.H = Template.AXE.base.H1.H
            SET_UKLON(Template.func_Uklon(), False)
        End Sub
        Public Sub SetDefaultData_H2Shel(Template As Communic)
            Dim uklon As Double = 0.0
            Dim defEditComm As New EditorCommunic(Template)
            AXE.base.H1.H = Template.AXE.H1.H
            SET_UKLON(Template.func_Uklon(), False)
        End Sub

        ''' <summary>
        ''' Expects "dia:sw" and stores the trimmed second part in sw, returning a boxed True. A
        ''' value without a colon, text that does not parse, or Nothing ends in False with sw
        ''' unchanged.
        ''' </summary>
        Function SetterSW(s As String) As Object
            Try
                Dim arr() = s.Split(":"c)
                sw = _CDBL(arr(1).Trim())
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Shifts both ends by the change in sw / 1000, so H + sw / 1000 (the figure
        ''' Present_Otmetka_Value shows for gravity lines) stays the same. For example, sw going
        ''' from 10 to 20 lowers both ends by 0.01.
        ''' </summary>
        Sub Correction_Lotok(NewDia As String)
            Dim oldsw = sw
            If SetterSW(NewDia) Then
                Dim hCorrection = (sw - oldsw) / 1000
                AXE.H1.H -= hCorrection
                AXE.base.H1.H -= hCorrection
            End If
        End Sub

        ''' <summary>
        ''' Parses "dia:sw": the first part always sets Dia_project. Heat networks get an empty
        ''' presentation. Gravity NVK lines go through Correction_Lotok, which assigns sw itself, so
        ''' sw is not assigned a second time. Everything else takes sw from the second part.
        ''' </summary>
        Sub SETTER_DIA(value As String)
            Try
                Dim arr() = value.Split(":"c)
                Dia_project = CInt(arr(0).Trim)
                Dim isSamotekNVK = False
                If MyTrassa IsNot Nothing Then
                    If MyTrassa.TypeComm = "Теплосеть" Then
                        Presentation_Dia = ""
                    Else
                        isSamotekNVK = MyTrassa.IsSamotek(False) And MyTrassa.isNVK()
                        If isSamotekNVK Then
                            Correction_Lotok(value)
                        End If
                        Presentation_Dia = psm_Global.psm_Vars.SetPresentationDia(value)
                    End If
                Else
                    Presentation_Dia = psm_Global.psm_Vars.SetPresentationDia(value)
                End If
                If isSamotekNVK = False Then
                    sw = _CDBL(arr(1))
                End If
            Catch
                ' A plain number such as "500" reaches this point after Dia_project is already
                ' set, because arr(1) is missing. The diameter is kept, the presentation is
                ' cleared and sw is left untouched.
                If psm_sys.IsNumeric(value.Trim) Then Dia_project = CInt(value)
                Presentation_Dia = ""
            End Try
        End Sub

        ''' <summary>
        ''' Выставить следующий диаметр в каталоге от текущего
        ''' </summary>
        Public Function Select_And_SetNextDia() As String
            ' Loads the catalogue list for the current material, finds the entry whose diameter
            ' part equals the current project diameter, and applies the following entry through
            ' SETTER_DIA. The current diameter is read once before the loop. If the match is the
            ' last entry, lst(i + 1) throws and the loop stops with the diameter unchanged. Every
            ' path returns an empty string, so callers see the result only through the changed
            ' diameter.
            Dim newDia As String = ""
            Dim lst As New List(Of String)

            Try

                psmUsr.LOAD_LIST_TRUB_DIAMETRS_BYCATOLOGNAME(lst, Me.Mater, False)

                If lst.Count > 0 Then

                    Dim geDia = Me.GetProjectDia(False).ToString.Trim

                    For i = 0 To lst.Count - 1

                        If geDia = lst(i).Split(":"c)(0).Trim Then
                            Try
                                newDia = lst(i + 1).Trim
                                SETTER_DIA(newDia)
                            Catch
                                Exit For
                            End Try

                        End If
                    Next
                End If

                Return ""

            Catch
                Return ""

            End Try
        End Function

        ''' <summary>
        ''' Диаметр как граница лотка
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public Property AsBorderLotok As String
            Get
                ' Stored as free text; LotokMaterial treats only "Да" as the border case.
                Return _AsBorderLotok
            End Get
            Set(value As String)
                _AsBorderLotok = value
            End Set
        End Property

        ''' <summary>
        ''' Returns quantities only for the material "ЛОТОК" (trimmed and case-insensitive) and
        ''' Nothing otherwise. Most values scale with LL, the trassa-unit length AXE.base.x - AXE.x.
        ''' The border flag chooses between the paired coefficients. For example, LL 10 with the
        ''' border flag gives v_suhsms 0.1, s_bimtum 3.4 and v_sheben 0.9.
        ''' </summary>
        Function LotokMaterial() As DataMareialLotok
            Dim AsBorderLotok = Me.AsBorderLotok = "Да"
            If Mater.ToUpper.Trim <> "ЛОТОК" Then
                Return Nothing
            Else
                Dim mtrData As New DataMareialLotok
                Dim dia = GetProjectDia(False)
                Dim LL = AXE.base.x - AXE.x

                ' The PU values are fixed and not scaled by length. They are set only when the
                ' right column is visible and its type is "ПУ".
                If RColVis Then
                    If GetRightCol().typeCol_.ToUpper.Trim = "ПУ" Then
                        mtrData.v_betonPU = 0.07
                        mtrData.v_shebenPU = 0.1
                    End If
                End If
                'v_suhsms
                mtrData.v_suhsms = LL * 0.01
                If AsBorderLotok Then
                    mtrData.s_bimtum = LL * 0.34
                Else
                    mtrData.s_bimtum = LL * 0.78
                End If

                'v_sheben
                mtrData.v_sheben = LL * 0.09

                ' v_beton is taken from the table only when the diameter exactly equals an entry;
                ' for example diameter 550 with border and LL 10 gives 0.28 * 10 = 2.8. Other
                ' diameters leave v_beton at its default.
                Dim DiaTable = {450, 550, 650, 750}
                Dim valTableBord = {0.24, 0.28, 0.32, 0.36}
                Dim valTableS = {0.23, 0.27, 0.3, 0.34}
                For i = 0 To DiaTable.Length - 1
                    If dia = DiaTable(i) Then

                        If AsBorderLotok Then
                            mtrData.v_beton = valTableBord(i) * LL
                        Else
                            mtrData.v_beton = valTableS(i) * LL
                        End If

                        Exit For
                    End If
                Next

                Return mtrData
            End If

        End Function
        ''' <summary>
        ''' Compares both plan-segment ends by exact floating equality in the same direction, so the
        ''' same segment drawn in reverse returns False.
        ''' </summary>
        Function IsLine(c As Communic) As Boolean
            Dim AXE1 = c.AXE.PlanSegment
            Dim AXE2 = AXE.PlanSegment
            Return AXE1.x = AXE2.x And AXE1.y = AXE2.y And AXE1.base.x = AXE2.base.x And AXE1.base.y = AXE2.base.y

        End Function

        ''' <summary>
        ''' Subtracts half of each adjacent column's cDia / 1000 from the pipe length; for example
        ''' length 20 with cDia 1000 at both ends gives 20 - 0.5 - 0.5 = 19.
        ''' </summary>
        Function LenForFut() As Double
            Dim LeftD As Double = 0
            Dim RightD As Double = 0
            Dim cLeft = GET_VALLEVO(False)
            Dim cRight = GET_VALLEVO(True)
            If Not cLeft Is Nothing Then
                LeftD = (cLeft.cDia / 2000)
            End If
            If Not cRight Is Nothing Then
                RightD = (cRight.cDia / 2000)
            End If
            Return AXE.base.x - AXE.x - LeftD - RightD
        End Function
        ''' <summary>
        ''' True only for a pipe shorter than LenCRitical (3.2 by default) whose visible left column
        ''' has an element at UpElement(5) with Marka "ДУ2-400".
        ''' </summary>
        Function IsResh_UCH(Optional ByVal LenCRitical As Double = 3.2) As Boolean
            If AXE.base.x - AXE.x < LenCRitical Then
                If LColVis Then
                    Dim cLeft = dtColLeft
                    If Not cLeft Is Nothing Then
                        Dim eDU2400 = cLeft.UpElement(5)
                        If Not eDU2400 Is Nothing Then
                            If eDU2400.Marka = "ДУ2-400" Then
                                Return True
                            End If
                        End If
                    End If
                End If

            End If
            Return False
        End Function
        ''' <summary>
        ''' The left side returns this pipe's own left column when it is visible. The right side
        ''' prefers the next pipe's left column, so two consecutive pipes resolve to the same
        ''' object, and falls back to dtColRight only when there is no next pipe. A hidden column
        ''' gives Nothing.
        ''' </summary>
        Function GET_VALLEVO(asRight As Boolean) As DataColdec
            If asRight Then
                If RColVis Then
                    Dim nextCom = GetNextTrb(1)
                    If Not nextCom Is Nothing Then
                        Return nextCom.dtColLeft
                    Else
                        Return dtColRight
                    End If
                Else
                    Return Nothing
                End If
            Else
                If LColVis Then
                    Return dtColLeft
                Else
                    Return Nothing
                End If

            End If

        End Function
        ''' <summary>
        ''' Falls back to the end piket's NameHar1 when no column is visible at that side.
        ''' </summary>
        Function GET_VALLEVO_OR_POINT_NAME(asRight As Boolean) As String
            Dim cc = GET_VALLEVO(asRight)
            If Not cc Is Nothing Then Return cc.Col_Number
            If asRight Then Return AXE.base.NameHar1()
            Return AXE.NameHar1()
        End Function
        ''' <summary>
        ''' True when the column at either end reports the marker, with the left end checked first.
        ''' </summary>
        Function IS_PU(Optional markerName As String = "ПУ") As Boolean
            Dim cLef = GET_VALLEVO(False)
            Dim cRight = GET_VALLEVO(True)
            If Not cLef Is Nothing Then
                If cLef.IS_PU(markerName) Then Return True
            End If

            If Not cRight Is Nothing Then
                If cRight.IS_PU(markerName) Then Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Returns 0 unless IsFDia(). Otherwise it takes the trassa length between this pipe's own
        ''' ends, subtracts half the cDia / 1000 of each visible column, and rounds with
        ''' NUM_ROUND_TYPE. The right column comes from GetRightCol rather than dtColRight.
        ''' </summary>
        Function GET_LEN_FUTLAR() As Double
            If Not IsFDia() Then
                Return 0
            Else
                Dim LCdia_m As Double = 0
                Dim RCdia_m As Double = 0
                If IsColVis(False) Then LCdia_m = dtColLeft.cDia / 2000
                If IsColVis(True) Then RCdia_m = GetRightCol().cDia / 2000
                Return NUM_ROUND_TYPE(MyTrassa.LEN_T1_T2(Me, Me) - RCdia_m - LCdia_m)
            End If
        End Function
        ''' <summary>
        ''' Returns Nothing when there is no trassa or crossing list, and otherwise a list that may
        ''' be empty. A crossing is kept when it is not inactive and its position ProfPos.x / ms.x
        ''' lies strictly inside the span shrunk by dx at both ends. For example, a span of 10 to 30
        ''' with dx 1 keeps a crossing at 15 but not one at 10.5.
        ''' </summary>
        Function SelectPeres(dx As Double) As List(Of Communic)
            If MyTrassa Is Nothing Then Return Nothing
            If MyTrassa.Pereses Is Nothing Then Return Nothing
            Dim l As New List(Of Communic)
            Dim Xabs = MyTrassa.ms.x
            For Each c As Communic In MyTrassa.Pereses
                Dim b = c.CStatus = psm_constants.CStatus.Бездействующая Or _
                        c.CStatus = psm_constants.CStatus.Демонтируемая
                If b = False Then
                    Dim xx = c.ProfPos.x / Xabs
                    If xx > AXE.x + dx And xx < AXE.base.x - dx Then
                        l.Add(c)
                    End If
                End If
            Next
            Return l
        End Function

        ''' <summary>
        ''' Builds one tab-separated row: end name, ground level, network top, second end name and
        ''' solution name. Right selects the far end. Numeric names are zero-padded to six digits,
        ''' so "1" becomes "000001". Decimal points become commas and carriage returns are removed.
        ''' </summary>
        Function RecDataTrub(Right As Boolean) As String
            ' 000001 	АРТ-35446 	2.380	25,35	Диаметр 800 мм

            Dim pk As piket
            pk = IIf(Right, AXE.base, AXE)


            Dim TrbName As String = pk.NameHar1().Trim
            Dim tN As Integer = 0
            If Int32.TryParse(TrbName, tN) Then
                TrbName = Format(tN, "000000")
            End If


            Dim PostName As String = pk.NameHar2().Trim
            Dim vdp = Format(psmUsr.psm_GetVerhSeti(Me, Right), F_PIK_PR()).Replace(".", ",")
            Return CStr(TrbName & vbTab & Get_BlkZem_Format(Right) & vbTab & vdp & vbTab & PostName & vbTab & MyTrassa.SolutionName).Replace(vbCr, "").Trim
        End Function

        ''' <summary>
        ''' Returns the first relief line's piket at the chosen end. If the relief list is empty it
        ''' is calculated first. The 0.01 retry applies only to the far end. Nothing results when
        ''' the trassa or its relief list is missing or when the lookup throws.
        ''' </summary>
        Function Get_BlkZem(right As Boolean) As piket
            Dim tr = MyTrassa
            If tr Is Nothing Then Return Nothing
            Dim lzr As piket = Nothing
            If Not tr.RelefLines Is Nothing Then
                If tr.RelefLines.Count = 0 Then tr.CALC_BLACK_ZEM()
                Dim Xabs = tr.ms.x
                Dim x As Double = IIf(right, AXE.base.x * Xabs, AXE.x * Xabs)
                Try
                    Dim rLn = tr.RelefLines(0)
                    If Not rLn Is Nothing Then lzr = rLn.pGetCurrentH(x, False)
                    If lzr Is Nothing And right Then lzr = rLn.pGetCurrentH(x - 0.01, False)
                Catch
                End Try
            End If

            Return lzr
        End Function
        ''' <summary>
        ''' "нет значения" replaces the height when no ground piket is found; otherwise the height
        ''' is formatted with a decimal comma.
        ''' </summary>
        Function Get_BlkZem_Format(right As Boolean) As String
            Dim p = Get_BlkZem(right)
            If p Is Nothing Then Return "нет значения"
            Return Format(p.H1.H, F_PIK_PR()).Replace(".", ",")
        End Function

        <System.ComponentModel.Browsable(False)>
        Property HPriv As Double
            Get
                Return _hPriv
            End Get
            Set(value As Double)
                _hPriv = value
            End Set
        End Property

        ''' <summary>
        ''' Scans ActiveTrassa rather than MyTrassa and takes the first pipe whose span contains x,
        ''' ends included. A boundary shared by two pipes therefore goes to the earlier pipe in list
        ''' order. XRm receives that pipe's far end in absolute units, and the zone is looked up at
        ''' the absolute x.
        ''' </summary>
        Private Function GetHprByX(x As Double, ByRef XRm As Double) As piket
            Dim ms_x = ActiveTrassa.ms.x
            For Each c As Communic In ActiveTrassa.Trubs
                If x >= c.AXE.x And x <= c.AXE.base.x Then
                    XRm = c.AXE.base.x * ms_x
                    Return psmUsr.GetZone_(c, False, psmSettings.Oforml_ControlMode, x * ms_x)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Keeps one end fixed and moves the other by uklon * Dist(False). With asRight the start
        ''' is recomputed from the far end; otherwise the far end is recomputed from the start. For
        ''' example, H1 100, uklon 0.005 and distance 40 give a far-end height of 100.2.
        ''' </summary>
        Public Sub SET_VAL_UKLON(uklon As Double, asRight As Boolean)
            If asRight Then
                AXE.H1.H = AXE.base.H1.H - uklon * Dist(False)
            Else
                AXE.base.H1.H = AXE.H1.H + uklon * Dist(False)
            End If
        End Sub

    End Class
End Namespace
