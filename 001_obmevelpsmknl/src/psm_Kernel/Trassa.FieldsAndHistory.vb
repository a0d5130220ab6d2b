' Holds the state of a route (Trassa) and the steps that recompute it, save it and reset it after
' edits. SaveLocal_Data_Segments recalculates the route and writes it to the drawing record. It
' can also push connected routes through the same save, and it writes the active route back into
' the global list. UpdateTypeComm resets section, plate and column data for the current _TypeComm,
' then calls SaveLocal_MainData and either a profile refresh or the segment save plus ESKIZ_CALC.
' The undo and redo helpers find this route's stack in the global history lists by deserializing
' each stack's top entry and comparing AXE.ID. Errors from the UI form Fmain_ and from the global
' lists are mostly caught and ignored.
Option Strict Off
Imports System.Xml.Serialization
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_pos_classes
Imports obmevel.psm_knl.psm_uni_Sec
Imports System.Drawing
Imports System.ComponentModel

Namespace psm_Kernel
    Partial Public Class Trassa
        Inherits sys_filter_propertyBase
        Public _SHAPKA_W As Double = 0
        Public _SHAPKA_H As Double = 0
        <XmlIgnore()> Public pz As New List(Of RegionColor)
        <XmlIgnore()> Public PosContolrH As Double() = {3, 3.6, 4.1, 4.6, 5, 6}
        Private Cnt_Trb As Integer = 1
        Private dst_Trb As String = ""
        Private _HZalojenieControl As Integer = HErrVAl()
        Private _perLock As String = "Нет"
        Private _Zaglushka As String = "Нет"
        Private _typeConnect As String = "Как патрубок"
        Public isNotFirstCalc As Boolean = False
        Public SetEdit As System.Int16 = 0
        Public RangeBlackGround As piket
        Public TrassaPiket As piket = New piket()
        Public OldTypeComm As String
        Public AXE As piket
        Public _UGor As Double
        Public _Uklon As Double = 0
        Public ms As piket
        Public RelefLines As New arrPikets()
        Public HarPnts As New arrPikets()
        <XmlIgnore()> Public HarPntsZem As New arrPikets()
        ''' <summary>
        ''' The value is picked once, when the object is built, from TypeComm: 420 for "Сеть
        ''' электроснабжения от 110 кВ", 110 for "Газопровод" and 150 for any other type.
        ''' UpdateTypeComm in this file does not change it.
        ''' </summary>
        Public _globalDia As Integer = IIf(TypeComm = "Сеть электроснабжения от 110 кВ", 420, IIf(TypeComm = "Газопровод", 110, 150))
        <NonSerialized(), XmlIgnore()> Public _StatImg As New StatusImageProfil()
        Public SelectIndexPrTruba As Integer = -1
        Public CanSelectPeresID As String = "-1"
        Public GetEditPeresID As String = "-1"
        <XmlIgnore()> Public Arch_Settings As String = ""
        Private _cols As New Communics()
        Private _invertMake As String = "Прямое"
        Private _OutShap As String = "слева"
        Private _pereses As New Communics()
        Private _povs As New ObjPoverhs()
        ''' <summary>
        ''' The default depends on the global shape library at construction time, so an object built
        ''' before the library loads gets "(не выбрано)".
        ''' </summary>
        Private _ShapName As String = GetDefaultShapName()
        Private _trbs As New Communics()
        ''' <summary>
        ''' While the type keeps this default, acad_SelectColor falls through and returns 0.
        ''' </summary>
        Private _TypeComm As String = "(не установлен)"
        Private _xmlRL As New Pikets()
        Public _MaxZemVal As Double = 0
        Private _Edit_dobavkaLEN As String = ""
#If AXESVER Then
#Else
        ''' <summary>
        ''' This field exists only when AXESVER is not defined.
        ''' </summary>
        Private _Server_Lock As String = "Нет"
#End If
        Private SolName As String = ""
        Private _Type_Otm As String = ""
        Private _purp As String = "нет данных"
        Private gnbPik As New piket()
        Private _gnbGlobalDia As Integer = 110
        Public _GNBHag As Double = 1
        Private _WorkR As Double = 3
        Private _gnbtCount As Integer = 1
        Public _INDEX_PIK As String = "-1"
        Public gnbSelectIndex As Integer = 0
        Public ControlSPnt As New arrPikets()

        Private _LstInd As Integer

        ''' <summary>
        ''' It has no As clause, so under Option Strict Off the field is typed Object and holds the
        ''' list through late binding.
        ''' </summary>
        <XmlIgnore()> Public Para_TrnOtvs = New List(Of ParaTrn)

        ''' <summary>
        ''' A class-level Dim is a private field. It backs POS_DATA, which exists only in the
        ''' non-AXESVER build, but the field exists in both builds.
        ''' </summary>
        Dim _POS_DATA As psm_pos_classes.POS_UCHASTOK

        ''' <summary>
        ''' Calc_Zalojenie always runs first. When the main form is loading from the EXE, the method
        ''' stops right after it and skips the position recalculation, the drawing-record save,
        ''' ResetDrawDia, the connected routes and the write-back to the global list. In the AXESVER
        ''' build only RECALC_VALLEVO and the steps after the drawing save run.
        ''' </summary>
        Public Sub SaveLocal_Data_Segments(WithHistory As Boolean, WithStatistic As Boolean, isConnZ As Boolean)
#If AXESVER Then
#Else
            Calc_Zalojenie()
            '-- для себя пересчет полей
            If Fmain_ IsNot Nothing Then If Fmain_.FromExeLoad Then Exit Sub

            If Fmain_ IsNot Nothing Then
                If Fmain_.pos_show_butt.Checked Then
                    If CurrPOS_uch IsNot Nothing Then
                        POS_CALC_V(CurrPOS_uch)

#Region "-- думаю это неверный код, но мне не хватило духу удалить его - но в теории его использовать не должно - т.к. если возникла ошибка, то надо ее исправлять а не скрывать"
                        If CurrPOS_uch Is Nothing Then Exit Sub
                        POS_DATA._pos_v = CurrPOS_uch._pos_v
                        POS_DATA._pos_vkreplenie = CurrPOS_uch._pos_vkreplenie
                        Fmain_.POS_Props.SelectedObject = POS_DATA
                        Fmain_.POS_Props.ExpandAllGridItems()
#End Region
                    End If
                End If
            End If
#End If
            ' This runs before the drawing-record save, so the record stores the values it has
            ' just recomputed.
            RECALC_VALLEVO(Me)
#If AXESVER Then
#Else
            ObjAcfNet.acadnet_Project_XRec_Save(Me, WithHistory, WithStatistic)
#End If
            ResetDrawDia()
            If psmSettings.MagnitZ Then
                If IsNapor() And isConnZ Then
                    ' Connected routes are saved with isConnZ False, so the cascade stops after
                    ' one level and cannot bounce back to this route or go on to their own
                    ' connections.
                    For Each itmTrss In ConnectionZ()
                        itmTrss.SaveLocal_MainData()
                        itmTrss.SaveLocal_Data_Segments(True, False, False)
                    Next
                End If
            End If
            ' Slot ActiveTrassaIndex of PrTrasses receives ActiveTrassa. Any exception, such as an
            ' index outside the list, is dropped so the save itself still counts as done.
            Try
                '-- а тут контрольное сохранение
                psm_Global.psm_Vars.PrTrasses(psm_Global.psm_Vars.ActiveTrassaIndex) = ActiveTrassa
            Catch ex As Exception

            End Try
        End Sub

        Public Sub SaveXML(xmlFileName As String, ziptext As Boolean)
            Try
                If ziptext Then
                    ' The XML text from XmlToString_Trassa is compressed and then written as a
                    ' string in code page 1251, the same encoding the uncompressed branch uses.
                    Dim fl As String = psm_u_data.StringExtension.GZipCompress(XmlToString_Trassa(), IO.Compression.CompressionMode.Compress,
                                                                               System.Text.Encoding.GetEncoding(1251))
                    ' With compression on, ".XML" in any case becomes ".PSL", so "route.xml" is
                    ' written as "route.PSL"; the folders keep their case. A name without ".XML"
                    ' keeps its path, so the compressed text can overwrite the file at that path.
                    Dim fname As String = Replace(xmlFileName, ".XML", ".PSL", Compare:=CompareMethod.Text)
                    IO.File.WriteAllText(fname, fl, System.Text.Encoding.GetEncoding(1251))
                Else
                    IO.File.WriteAllText(xmlFileName, XmlToString_Trassa(), System.Text.Encoding.GetEncoding(1251))
                End If
            Catch ex As Exception
                ' Write errors are reported to the user with a message and are not passed on to
                ' callers.
                psm_Msg_Box("Ошибка записи данных в файл " & xmlFileName & "." & vbCrLf & ex.Message, vbOKOnly, "ПС Профиль")
            End Try
        End Sub

        ''' <summary>
        ''' The late-bound comparison returns True only for a non-empty value. For an empty string,
        ''' or when the comparison throws, control reaches End Function and the function returns the
        ''' Boolean default False.
        ''' </summary>
        Private Function IsValid(sou As Object) As Boolean
            Try
                If sou <> "" Then Return True
            Catch
            End Try
        End Function

        ''' <summary>
        ''' Clearing runs over every pipe first. The form refresh comes last, and any failure there,
        ''' including an unset Fmain_, is ignored.
        ''' </summary>
        Public Sub ResetSelected()
            For i As Integer = 0 To Trubs.Count - 1
                Trubs(i).Selected = False
            Next
            Try
                Fmain_.SetShowSelect()
            Catch ex As Exception

            End Try
        End Sub
        Public Sub TrbSelectAll()
            With Trubs
                For i As Integer = 0 To .Count - 1
                    .Item(i).Selected = True
                Next
            End With
            Try
                Fmain_.SetShowSelect()
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' UpdateTypeComm calls this after a confirmed type change so that plate and insulation
        ''' choices made for the old type do not carry over.
        ''' </summary>
        Public Sub ResetPlits()
            For i As Integer = 0 To Trubs.Count - 1
                Trubs(i).Plita = Nothing
                Trubs(i).TpIzo = Nothing
            Next
        End Sub
        ''' <summary>
        ''' UpdateTypeComm calls this only when the current type is "Сеть электроснабжения от 110
        ''' кВ".
        ''' </summary>
        Public Sub ResetStoak()
            For i As Integer = 0 To Trubs.Count - 1
                Trubs(i).LV_Trb = Nothing
                Trubs(i).RV_Trb = Nothing
            Next
        End Sub

        Private Sub ResetAllKamera()
            Try
                With Trubs
                    For Cnt As Integer = 0 To .Count - 1
                        .Item(Cnt).IsKamera = False
                    Next
                End With
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' The caller must already have put the new type in _TypeComm and the previous one in
        ''' OldTypeComm. If the user declines, _TypeComm is restored, but the steps after the If
        ''' still run for the restored type. Bedding, marking, column visibility and the save all
        ''' follow either way.
        ''' </summary>
        Public Sub UpdateTypeComm(withMsg As Boolean)
            Dim Rslt As Boolean = True
            If withMsg Then
                Rslt = sys_msgWarnYesNo("Изменить тип проектируемой сети?")
            End If

            If Rslt Then
                ResetSecData()
                ResetPlits()
                If _TypeComm = "Сеть электроснабжения от 110 кВ" Then ResetStoak()
#If AXESVER Then
#Else
                If Fmain_ Is Nothing Then
                    ObjAcfNet.acadnet_Primitive_SetColor(AXE.ID, acad_SelectColor, Nothing)
                Else
                    If Not Fmain_.FromEXELoad Then
                        ObjAcfNet.acadnet_Primitive_SetColor(AXE.ID, acad_SelectColor, Nothing)
                    End If
                End If
#End If
            Else
                _TypeComm = OldTypeComm
            End If
            ' For example, "Газопровод" passes psmSettings.podgotovka_pesok_default to
            ' podsypka_Init, and every other type passes 0.
            Dim iPodgDef As Integer = IIf(_TypeComm = "Газопровод", psmSettings.podgotovka_pesok_default, 0)
            podsypka_Init(iPodgDef)

            ' _Type_Otm starts as "ось". Self-flow types keep it. "Сеть электроснабжения от 110
            ' кВ" and pressure types other than "Теплосеть" get "низ".
            _Type_Otm = "ось"
            If IsSamotek(False) Then
                If isBlockKabKanaliz() Then
                    _Type_Otm = "ось"
                End If
                Try
                    ' With an empty Trubs the index Count - 1 is -1 and throws. The Catch skips
                    ' the loop, and there are no pipes to update anyway.
                    Trubs(Trubs.Count - 1).RColVis = True
                    'эту строку сделал для запрета вывода ячеек контроля на коллектора
                    For i As Integer = 0 To Trubs.Count - 1
                        Trubs(i).RColVis = True
                        Trubs(i).LColVis = True
                    Next
                Catch
                End Try
            End If
            ' For pressure networks and the 110 kV network, both control columns are hidden on
            ' each pipe.
            If IsNapor() Or _TypeComm = "Сеть электроснабжения от 110 кВ" Then
                If _TypeComm = "Сеть электроснабжения от 110 кВ" Then
                    _Type_Otm = "низ"
                Else
                    If _TypeComm <> "Теплосеть" Then _Type_Otm = "низ"
                End If
                Try
                    For Cnt As Integer = 0 To Trubs.Count - 1
                        Trubs(Cnt).RColVis = False
                        Trubs(Cnt).LColVis = False
                    Next Cnt
                Catch
                End Try
            End If

            ' The test is on the current _TypeComm, so these links are also cleared when a
            ' declined change restores a 110 kV type.
            If _TypeComm = "Сеть электроснабжения от 110 кВ" Then
                Try
                    For Cnt As Integer = 0 To Trubs.Count - 1
                        Trubs(Cnt).RV_Trb = Nothing
                        Trubs(Cnt).LV_Trb = Nothing
                    Next Cnt
                Catch
                End Try
            End If
            Try
                ResetAllKamera()
            Catch
            End Try
            SaveLocal_MainData()
            ' For GNB routes ms.x is set to 1 and only the profile is refreshed. Other routes save
            ' their segments with history and recompute the sketch.
            If IsGNB() Then
                ms.x = 1
                If Fmain_ IsNot Nothing Then
                    Fmain_.COMM_REFRESH_PROFIL(True)
                End If
            Else
                SaveLocal_Data_Segments(True, False, False)
                ESKIZ_CALC(False, False, False, False)
            End If
        End Sub

        ''' <summary>
        ''' The in-memory section data is cleared first. The default-section drawing record is
        ''' cleared only when there is no main form or the form is not loading from the EXE. During
        ''' an EXE load, the drawing is left untouched.
        ''' </summary>
        Public Sub ResetSecData()
            prdefSec = Nothing
            With Trubs
                For Cnt As Integer = 0 To .Count - 1
                    .Item(Cnt).prSecSt = Nothing
                    .Item(Cnt).prSecEn = Nothing
                Next
            End With
#If AXESVER Then
#Else
            If Fmain_ Is Nothing Then
                ObjAcfNet.acadnet_Project_Xrec_DefaultSec_Clear(Me)
                Exit Sub
            End If
            If Not Fmain_.FromEXELoad Then
                ObjAcfNet.acadnet_Project_Xrec_DefaultSec_Clear(Me)
                Exit Sub
            End If
#End If
        End Sub

        ''' <summary>
        ''' Maps seven network types to the color number passed to acadnet_Primitive_SetColor for
        ''' AXE.ID. For example, "Водопровод" gives 5. Any other type, including "Газопровод",
        ''' reaches End Function and returns 0, the same value as "Лотковый водосбор".
        ''' </summary>
        Public Function acad_SelectColor() As Int32
            If TypeComm = "Бытовая канализация" Then Return 16
            If TypeComm = "Водопровод" Then Return 5
            If TypeComm = "Напорная канализация" Then Return 14
            If TypeComm = "Лотковый водосбор" Then Return 0
            If TypeComm = "Дождевая канализация" Then Return 30
            If TypeComm = "Дренаж" Then Return 40
            If TypeComm = "Теплосеть" Then Return 3
        End Function

        ''' <summary>
        ''' Any exception while reading the library list, such as an unset list, gives the same
        ''' result as an empty library.
        ''' </summary>
        Public Function GetDefaultShapName() As String
            Try
                If psm_Global.psm_Vars.Libs_Shaps.Count = 0 Then
                    Return "(не выбрано)"
                Else
                    Return psmSettings.Def_ShapkaName
                End If
            Catch
                Return "(не выбрано)"
            End Try
        End Function

        <Browsable(False)>
        Public Property ListIndex As Integer
            Get
                Return _LstInd
            End Get
            Set(value As Integer)
                _LstInd = value
            End Set
        End Property


#Region "POS"
#If AXESVER Then
#Else
        ''' <summary>
        ''' The property is hidden from the property grid and from XML serialization.
        ''' SaveLocal_Data_Segments fills it and shows it in POS_Props.
        ''' </summary>
        <BrowsableAttribute(False), XmlIgnoreAttribute()>
        Public Property POS_DATA As POS_UCHASTOK
            Get
                Return _POS_DATA
            End Get
            Set(value As POS_UCHASTOK)
                _POS_DATA = value
            End Set
        End Property
#End If
        Public Sub pos_calc_V_all()
        End Sub
#End Region

        ''' <summary>
        ''' Only _UGor and AXE are set here. Every other field keeps its declared initializer.
        ''' </summary>
        Public Sub New(__Ugor As Double, _typeComm As Integer, _AXE As piket)
            _UGor = __Ugor
            AXE = _AXE
        End Sub

        ''' <summary>
        ''' XmlSerializer needs a public parameterless constructor to rebuild routes from XML.
        ''' StringToTrs uses that path in the history lookups below.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Enumerating a Stack starts at its most recently pushed item, so each stack is judged by
        ''' its newest entry. Empty stacks are skipped. Every check deserializes a whole route, and
        ''' any exception ends the search with Nothing.
        ''' </summary>
        Public Function GetMyEditHistory() As Stack
            Try
                For Each hsStk As Stack In psm_Global.psm_Vars.PrEditHistoryTrubs
                    Dim r As IEnumerator = hsStk.GetEnumerator
                    r.Reset()
                    If Not r.MoveNext() Then Continue For
                    Dim tr1 As Trassa = StringToTrs(r.Current)
                    If tr1.AXE.ID = AXE.ID Then Return hsStk
                Next
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Only the first matching stack is emptied. The Stack object stays in PrEditHistoryTrubs,
        ''' so later GetMyEditHistory calls skip it as empty.
        ''' </summary>
        Public Sub Reset_MyEditHistory()
            Try
                With psm_Global.psm_Vars.PrEditHistoryTrubs
                    For ind As Integer = 0 To .Count - 1
                        Dim r As IEnumerator = .Item(ind).GetEnumerator
                        r.Reset()
                        If Not r.MoveNext() Then Continue For
                        Dim tr1 As Trassa = StringToTrs(r.Current)
                        If tr1.AXE.ID = AXE.ID Then
                            .Item(ind).Clear()
                            Exit Sub
                        End If
                    Next
                End With
            Catch
            End Try
        End Sub
        ''' <summary>
        ''' Matching works as in GetMyEditHistory, on PrEditRedoHistory. The first matching stack is
        ''' emptied in place, and exceptions are ignored.
        ''' </summary>
        Public Sub Reset_MyRedoList()
            Try
                For Each hsStk As Stack In psm_Global.psm_Vars.PrEditRedoHistory
                    Dim r As IEnumerator = hsStk.GetEnumerator
                    r.Reset()
                    If Not r.MoveNext() Then Continue For
                    Dim tr1 As Trassa = StringToTrs(r.Current)
                    If tr1.AXE.ID = AXE.ID Then
                        hsStk.Clear()
                        hsStk = Nothing
                        Exit Sub
                    End If
                Next
            Catch
            End Try
        End Sub

        Public Function GetMyRedoList() As Stack
            Try
                For Each hsStk As Stack In psm_Global.psm_Vars.PrEditRedoHistory
                    Dim r As IEnumerator = hsStk.GetEnumerator
                    r.Reset()
                    If Not r.MoveNext() Then Continue For
                    Dim tr1 As Trassa = StringToTrs(r.Current)
                    If tr1.AXE.ID = AXE.ID Then Return hsStk
                Next
            Catch
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Both X and the segment ends are rounded to four decimals before comparing, so X =
        ''' 12.00004 matches a segment ending at 12. The first segment whose x to base.x range holds
        ''' X is returned, and Nothing is returned when none does.
        ''' </summary>
        Public Function Profil_GetPiketByX(X As Double, AsRed As Boolean) As piket
            Dim pr As piket = RelefLines(0)
            pr.Reset()
            While pr.MoveNext
                Dim RndCount As Integer = 4
                If Math.Round(X, RndCount) >= Math.Round(pr.Current.x, RndCount) And Math.Round(X, RndCount) <= Math.Round(pr.Current.base.x, RndCount) Then
                    '-- интересно что предшествует этому участку
                    Return pr.Current
                End If
            End While
            GetRedZem(X)
            Return Nothing
        End Function

        ''' <summary>
        ''' A coordinate of exactly zero counts as unset and gets the ground height minus 1.2. For
        ''' example, H = 150.0 gives 148.8. Non-zero values are kept.
        ''' </summary>
        Public Sub ESKIZ_SET_DEFAULT_H1_H2(DefaultZal As Double)
            If Me.TrassaPiket.x = 0 Then Me.TrassaPiket.x = (RangeBlackGround.H1.H - 1.2)
            If Me.TrassaPiket.y = 0 Then Me.TrassaPiket.y = RangeBlackGround.H1.H - 1.2
        End Sub

        ''' <summary>
        ''' y is x plus _Uklon / ms.x times RangeBlackGround.y. For example, x = 148.8, _Uklon = 5,
        ''' ms.x = 1000 and RangeBlackGround.y = 40 give 148.8 + 0.005 * 40 = 149.0. The sketch is
        ''' then recomputed with that end fixed.
        ''' </summary>
        Public Sub ESKIZ_CALC_BY_UKLON()
            Dim ii As Double = RangeBlackGround.y
            Me.TrassaPiket.y = Me.TrassaPiket.x + Me._Uklon / Me.ms.x * ii
            Me.ESKIZ_CALC(True, False, False, False)
        End Sub

        ''' <summary>
        ''' Returns the index of the first old pipe whose plan segment EqualLine matches with
        ''' argument 3. It returns -1 when none match or OldTrbs is empty.
        ''' </summary>
        Public Function Analize_Trubs_Coord(planSeg As piket, OldTrbs As Communics, ismsg As Boolean) As Integer
            For i As Integer = 0 To OldTrbs.Count - 1
                If planSeg.EqualLine(OldTrbs(i).AXE.PlanSegment, 3, ismsg) Then
                    Return i
                End If
            Next
            Return -1
        End Function

    End Class
End Namespace
