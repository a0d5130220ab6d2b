' Extends the network-section class Communic with derived values: laying type, pipe designation,
' bedding layers, pipe wall, SDR and section size. Most of them read the route's communication
' type (MyTrassa.TypeComm) and the section object from GetSecObj, and fall back to backing fields
' when either is absent. Several getters write into their backing fields (Podsypka, Betonka, wTrb,
' wSDR), so reading a property can change stored state. The GB and LibSec setters keep the
' gabarit, the section label and Sec.Size in step, converting millimetres to metres. arrPikets is
' a list of points or triangles that filters them by rectangle and ID, saves them through psm_IO,
' and reloads triangles three points at a time, optionally keeping only those near a given range.
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports obmevel.psm_knl.psm_uni_Sec
Imports obmevel.psm_knl.sys_prFilter
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_function_system
Imports obmevel.psm_knl.psm_User.functions


Namespace psm_Kernel

    Partial Public Class Communic
        Inherits sys_filter_propertyBase


        'Добавил характеристики сечений

        Public Function MGE_LayingType_AutoSelect() As String
            ' Checks run in priority order: camera, then a prFut with positive GetDF, then
            ' prOboyma, then the section flags for heat networks; anything else gets the default
            ' held in camera ("бесканальный"). For example, a heat network whose section has
            ' Log_Grunt false and Log_KanOp true gives "в полупроходном канале"; if Log_Grunt were
            ' also true, "бесканальный" would win because it is tested first.
            Dim camera As String = "бесканальный"
            If IsKamera Then Return "в камере"
            If Not prFut Is Nothing AndAlso prFut.GetDF > 0 Then Return "в футляре"
            If Not Me.prOboyma Is Nothing Then
                ' Both ObSize components must be positive; a zero in either falls through to the
                ' later checks.
                If Me.prOboyma.ObSize.x > 0 And Me.prOboyma.ObSize.y > 0 Then Return "в ж/б обойме"
            End If
            Dim bIsteploset As Boolean = False
            If Not Me.MyTrassa Is Nothing Then
                bIsteploset = Me.MyTrassa.TypeComm = "Теплосеть"
            End If

            ' The section flags are consulted only for a "Теплосеть" route; any other type, or a
            ' missing section object, returns the default.
            If bIsteploset Then
                Dim S As psm_Universal_Sec = Me.GetSecObj
                If Not S Is Nothing Then
                    If S.Log_Grunt = True Then Return "бесканальный"
                    If S.Log_KanOp = True Then Return "в полупроходном канале"
                    If S.Log_KanZap = True Then Return "в непроходном канале"
                    If S.Log_Pov = True Then Return "бесканальный"
                End If
            End If
            Return camera
        End Function


        ''' <summary>
        ''' Maps the route's communication type to a short network code; several types share a code,
        ''' and an unknown type or missing route gives an empty string.
        ''' </summary>
        Public ReadOnly Property PipeFunction As String
            Get
                If Me.MyTrassa Is Nothing Then Return ""
                Select Case Me.MyTrassa.TypeComm
                    Case "Водопровод"
                        Return "В1"
                    Case "Дождевая канализация"
                        Return "K2"
                    Case "Бытовая канализация", "Напорная канализация"
                        Return "K1"
                    Case "Теплосеть"
                        Return "T"
                    Case "Газопровод", "Проект ГНБ (газопровод)"
                        Return "Г"
                    Case "Телефонная канализация"
                        Return "CC"
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        ''' <summary>
        ''' The getter never reads _Dia: it returns maxDia_peres, so a value assigned here is not
        ''' what the next read returns.
        ''' </summary>
        <Browsable(False)> _
        Public Property Dia_peres As Integer
            Get
                Return maxDia_peres()
            End Get
            Set(ByVal vl As Integer)
                _Dia = vl
            End Set
        End Property
        ''' <summary>
        ''' For heat networks outside a camera, every read replaces _podsypka with the section's
        ''' Osnovanie.hpesok when a section exists, so a value set through the setter does not
        ''' survive. Inside a camera the stored value is kept. For other route types a zero value on
        ''' a block cable-duct route is filled once from psmSettings.podgotovka_pesok_default and
        ''' then stays. Without a route the stored value is returned untouched.
        ''' </summary>
        <Browsable(False)> _
        Public Property Podsypka As Integer
            Get
                If Not Me.MyTrassa Is Nothing Then
                    If Me.IsTeploset Then
                        Dim S As psm_Universal_Sec = Me.GetSecObj
                        If Not Me.IsKamera Then
                            If Not S Is Nothing Then _podsypka = S.Osnovanie.hpesok
                        Else
                            Return Me._podsypka
                        End If
                    Else
                        If Me._podsypka = 0 Then
                            If Me.MyTrassa.isBlockKabKanaliz Then
                                If Not psmSettings Is Nothing Then
                                    Me._podsypka = psmSettings.podgotovka_pesok_default
                                End If
                            End If
                        End If
                    End If
                End If
                Return Me._podsypka
            End Get
            Set(ByVal vl As Integer)
                _podsypka = vl
            End Set
        End Property
        ''' <summary>
        ''' Same pattern as Podsypka, taking Osnovanie.hCh for heat networks outside a camera and
        ''' podgotovka_beton_default for zero values on block cable-duct routes.
        ''' </summary>
        <Browsable(False)> _
        Public Property Betonka As Integer
            Get
                If Not Me.MyTrassa Is Nothing Then
                    If Me.IsTeploset Then
                        Dim S As psm_Universal_Sec = Me.GetSecObj
                        If Not Me.IsKamera Then
                            If Not S Is Nothing Then _betonka = S.Osnovanie.hCh
                        Else
                            Return Me._betonka
                        End If
                    Else
                        If Me._betonka = 0 Then
                            If Me.MyTrassa.isBlockKabKanaliz Then
                                If Not psmSettings Is Nothing Then
                                    Me._betonka = psmSettings.podgotovka_beton_default
                                End If
                            End If
                        End If
                    End If
                End If
                Return _betonka
            End Get
            Set(ByVal vl As Integer)
                _betonka = vl
            End Set
        End Property


        ''' <summary>
        ''' Exact string comparison on the route type; with no route the answer is False.
        ''' </summary>
        Public Function IsTeploset() As Boolean
            If Not Me.MyTrassa Is Nothing Then Return Me.MyTrassa.TypeComm = "Теплосеть"
            Return False
        End Function
        ''' <summary>
        ''' Returns Osnovanie.h for a heat network with a section object, otherwise 0.
        ''' </summary>
        Public Function GetHBeton() As Integer
            If Me.IsTeploset Then
                Dim S As psm_Universal_Sec = GetSecObj()
                If S IsNot Nothing Then Return S.Osnovanie.h
            End If
            Return 0
        End Function
        ''' <summary>
        ''' Reads Osnovanie.hCh, the same source Betonka uses for heat networks.
        ''' </summary>
        Public Function GetHGravel() As Integer
            If Me.IsTeploset Then
                Dim S As psm_Universal_Sec = GetSecObj()
                If S IsNot Nothing Then Return S.Osnovanie.hCh
            End If
            Return 0
        End Function


        ''' <summary>
        ''' An existing section (SecExist) takes precedence through its SecH. Otherwise the
        ''' comma-separated _Dias_peres is scanned for its largest numeric entry, skipping
        ''' non-numeric ones. For example, "100, 219,abc" gives 219, and an empty string gives 0.
        ''' Any exception, such as _Dias_peres being Nothing so Split fails, returns 150.
        ''' </summary>
        Public Function maxDia_peres() As Integer
            If Not SecExist Is Nothing Then Return SecExist.SecH()
            Try
                Dim maxdia As Integer = 0
                Dim ss As String() = Me._Dias_peres.Split(",")
                For i As Integer = 0 To ss.Length - 1
                    If IsNumeric(ss(i).Trim) Then maxdia = Math.Max(maxdia, CInt(ss(i)))
                Next
                Return maxdia
            Catch ex As Exception
                Return 150
            End Try
        End Function
        ''' <summary>
        ''' Drives the DynamicPropertyFilter on GB; the non-short-circuit Or evaluates all three
        ''' members.
        ''' </summary>
        <Browsable(False), XmlIgnore()> _
        Public ReadOnly Property IsKanOrIsTel As Boolean
            Get
                Return Me.isKanal Or Me.isTelph Or Me.isRect
            End Get
        End Property


        <DisplayName("Габариты"), Category("Геометрия"), Description("Габариты поперечного сечения (в миллиметрах),по которым будет рисоваться сечение сети в профиле."), _
        DynamicPropertyFilter("IsKanOrIsTel", "True")>
        Public Property GB As Gabarit
            Get
                ' Width and height are compared as text with "0"; if either matches, a Gabarit
                ' built from the current Sec size is returned without being stored.
                If Me._gb.w = "0" Or Me._gb.h = "0" Then
                    Return New Gabarit(Me._Sec.Size())
                Else
                    Try
                        ' A gabarit that FindTypeSec does not recognise among typical sections
                        ' relabels the section "индивидуальный"; lookup errors are ignored and the
                        ' gabarit is still returned.
                        If Not psm_User.functions.FindTypeSec(Me._gb) Then _libSec = "индивидуальный"
                    Catch ex As Exception
                    End Try
                    Return Me._gb
                End If
            End Get
            Set(ByVal value As Gabarit)
                Me._gb = value
                Try
                    ' Millimetres become metres here: a gabarit of 1200 by 800 sets Sec.Size to
                    ' 1.2 by 0.8. A conversion failure leaves Sec.Size unchanged while _gb already
                    ' holds the new value.
                    Me._Sec.Size = New piket(value.w / 1000, value.h / 1000)
                Catch ex As Exception
                End Try
            End Set
        End Property
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property isRECT_OR_TEL As Boolean
            Get
                ' Reads the fields _IsTel and _IsRect directly; this is the visibility filter for
                ' LibSec.
                Return _IsTel Or _IsRect
            End Get
        End Property

        <TypeConverter(GetType(DynamicPropertyList)), DisplayName("Типы сечений"), _
Category("Геометрия"), Description("Набор типовых сечений сети ШxВ, мм."), _
DynamicPropertyFilter("isRECT_OR_TEL", "True")>
        Public Property LibSec As String
            Get
                Return Me._libSec
            End Get
            Set(ByVal value As String)
                ' Labels are accepted only for rectangular or telephone sections; for any other
                ' section the label is cleared.
                If Me.isRECT_OR_TEL Then
                    Me._libSec = value
                    Try
                        ' Takes the text inside the first parentheses and splits it on "x" into
                        ' width and height in millimetres. For example, a label ending in
                        ' (600x400) sets Sec.Size to 0.6 by 0.4 m. Assigning GB afterwards runs
                        ' the GB setter as well. On a malformed label the exception is swallowed
                        ' after _libSec is already stored, so the label changes but the size does
                        ' not.
                        Dim a As String = Replace(value.Split("(")(1), ")", "")
                        Me.Sec.Size = New piket(psm_function_system._CDBL(a.Split("x")(0)) / 1000, psm_function_system._CDBL(a.Split("x")(1)) / 1000)
                        Me.GB = New Gabarit(New psm_point2d(Me.Sec.Size.x, Me.Sec.Size.y))
                    Catch ex As Exception
                    End Try
                Else
                    Me._libSec = ""
                End If
            End Set
        End Property

        'Добавил храктеристики сечений            
        <DisplayName("Высота пола"), Description("Высота пола канала, в миллиметрах."), Category("Геометрия"), _
       DynamicPropertyFilter("isKanal", "True")>
        Public Property HPol As Integer
            Get
                Return Me._Hpol
            End Get
            Set(ByVal value As Integer)
                Me._Hpol = value
            End Set
        End Property


        <DisplayName("Высота подготовки"), Description("Высота слоя щебня или бетона под канал, в мм."), Category("Геометрия"), _
        DynamicPropertyFilter("isKanal", "True")>
        Public Property HBet As Integer
            Get
                Return Me._Hbet
            End Get
            Set(ByVal value As Integer)
                Me._Hbet = value
            End Set
        End Property

        <DisplayName("Стенка трубы"), Description("Толщина стенки трубы, в мм."), Category("Геометрия"), _
             System.ComponentModel.Browsable(False)>
        Public Property wTrb As Double
            Get
                ' While SDR is nonzero, every read recomputes the wall as Dia_project / SDR and
                ' stores it, for example 110 / 11 = 10; a value set directly survives only while
                ' SDR is 0.
                If Me._SDR <> 0 Then _wTrb = Me.Dia_project / _SDR
                Return Me._wTrb
            End Get
            Set(ByVal value As Double)
                Me._wTrb = value
            End Set
        End Property

        <DisplayName("SDR"), Description("Коэффициент. Отношение диаметра трубы Dia к толщине стенки s трубы"), _
           Category("Геометрия"), System.ComponentModel.Browsable(False)>
        Public Property wSDR As Double
            Get
                If Me.MyTrassa IsNot Nothing Then
                    ' A gas pipeline with no SDR gets 17.6 stored on first read; a 110 mm pipe
                    ' then reads a wall of 6.25 through wTrb.
                    If Me.MyTrassa.TypeComm = "Газопровод" And Me._SDR = 0 Then _SDR = 17.6
                End If
                Return Me._SDR
            End Get
            Set(ByVal value As Double)
                Me._SDR = value
            End Set
        End Property

        ''' <summary>
        ''' Shown in the property grid only when CountTrb equals 2.
        ''' </summary>
        <DisplayName("Дистанция"), Description("Дистанция между трубами, в миллиметрах."), _
            Category("Геометрия"), _
            DynamicPropertyFilter("CountTrb", "2")>
        Public Property trbDist As Integer
            Get
                Return Me._trbDist
            End Get
            Set(ByVal value As Integer)
                Me._trbDist = value
            End Set
        End Property
        ''' <summary>
        ''' Repeats Dia_peres once per pipe in Sec.tCount, comma-joined; three pipes of 219 give
        ''' "219,219,219".
        ''' </summary>
        Public Function GetdefaultDias() As String
            Dim rrr As String = ""
            For i As Integer = 0 To Me.Sec.tCount - 1
                rrr = rrr + Me.Dia_peres.ToString + ","
            Next
            Try
                ' Drops the trailing comma. With tCount 0 the string is empty, Mid gets a negative
                ' length and throws, and the catch leaves "" as the result.
                rrr = Mid(rrr, 1, rrr.Length - 1)
            Catch ex As Exception
            End Try
            Return rrr
        End Function
        <DisplayName("Кол-во труб"), Description("Количество труб в сечении сети"), Browsable(False)>
        <DynamicPropertyFilter("isTruba", "True"), Category(" Общие")> Public Property CountTrb As Integer
            Get
                ' A nonzero tCount is returned; if reading Sec throws, the result is 1; if tCount
                ' is 0, the property falls through and yields 0, the Integer default.
                Try
                    If Me.Sec.tCount <> 0 Then Return Me.Sec.tCount
                Catch ex As Exception
                    Return 1
                End Try
            End Get
            Set(ByVal value As Integer)
                Try
                    ' Counts above 12 reset the pipe count to 1; they are not capped at 12.
                    If value > 12 Then
                        Me.Sec.tCount = 1
                    Else
                        Me.Sec.tCount = value
                    End If
                Catch ex As Exception
                End Try
            End Set
        End Property

        <Browsable(False)> _
        Public Property mnlReds As arrPikets
            Get
                Return Me._reds
            End Get
            Set(ByVal vl As arrPikets)
                Me._reds = vl
            End Set
        End Property
        ''' <summary>
        ''' Converts the angle between this pipe's plan segment and the next pipe's (GetNextTrb(1))
        ''' from radians to degrees; any exception along the way yields 180.
        ''' </summary>
        Public Function UGOL() As Double
            Try
                Dim p1 As piket
                Dim p2 As piket
                p1 = Me.AXE.PlanSegment
                p2 = Me.GetNextTrb(1).AXE.PlanSegment
                Dim uu = ObjAcCmd.COMM_GET_ANGEL(p1, p2) * 180 / Math.PI
                Return uu
            Catch ex As Exception
                Return 180
            End Try
        End Function
    End Class
    ''' <summary>
    ''' Serializable list of piket. Rectangles are stored with x,y as one corner and Base as the
    ''' opposite corner. Triangles keep their other two vertices in Base and Base.Base.
    ''' </summary>
    <Serializable()> _
    Public Class arrPikets
        Inherits List(Of piket)
        Private _CE As Integer
        <Browsable(False)>
        Public Property CountErrPik As Integer
            Get
                Return Me._CE
            End Get
            Set(ByVal value As Integer)
                Me._CE = value
            End Set
        End Property
        ''' <summary>
        ''' Counts the points whose Is_OK_H1_H2(True) check fails and stores the count in
        ''' CountErrPik; the list itself is not changed.
        ''' </summary>
        Public Sub Select_HErrors()
            Dim pred_HErrors As Predicate(Of piket) = Function(x As piket)
                                                          Return x.Is_OK_H1_H2(True) = False
                                                      End Function
            Dim ErrorsList As List(Of piket) = FindAll(pred_HErrors)
            Me.CountErrPik = ErrorsList.Count
        End Sub

        ''' <summary>
        ''' Adds the item only if Contains (piket equality) does not already find it; an empty list
        ''' takes the item directly.
        ''' </summary>
        Public Overloads Sub Add(ByRef item As piket, ByVal unicum As Boolean)
            If Me.Count > 0 Then
                If Not Contains(item) Then MyBase.Add(item)
            Else
                MyBase.Add(item)
            End If
        End Sub

        Public Function MaxH() As Double
            ' Starting from Double.MinValue means an empty list returns that value, so callers
            ' need to check Count first.
            Dim Hmax As Double = Double.MinValue
            For Each pnt As piket In Me
                Hmax = Math.Max(hmax, pnt.H1.H)
            Next
            Return Hmax
        End Function

        Public Function dialogInfo() As CustomCollection
            Return New CustomCollection(Me.Count, "tpsm")
        End Function

        Public Sub RemoveByIndex(ByVal index As Integer)
            RemoveAt(index)
        End Sub
        ''' <summary>
        ''' The bounds are inclusive, with pRect.x,y as the lower corner and pRect.Base as the upper
        ''' corner. For pRect (0,0) with Base (10,5), the point (10,5) is kept and (10.1,2) is not.
        ''' Reversed corners match nothing. The Do loop copies matches with ElementAt until the
        ''' index runs past the end, and the resulting exception ends the loop.
        ''' </summary>
        Public Function GetByRect(ByVal pRect As piket) As arrPikets
            Try
                Dim filterList As IEnumerable(Of piket) =
                      From piket As piket In Me Where piket.x >= pRect.x And piket.x <= pRect.Base.x And piket.y >= pRect.y And piket.y <= pRect.Base.y
                Dim ResultList As New arrPikets
                Dim i As Integer = 0
                Do
                    Try
                        Dim p As piket = filterList.ElementAt(i)
                        ResultList.Add(p)
                        i += 1
                    Catch ex As Exception
                        Exit Do
                    End Try
                Loop
                Return ResultList
            Catch ex As Exception

            End Try

        End Function
        ''' <summary>
        ''' Returns the first point with the given ID; when none matches, ElementAt throws and the
        ''' result is Nothing.
        ''' </summary>
        Public Function FindById(ByVal id As String) As piket
            Try
                Dim filterList As IEnumerable(Of piket) = From piket As piket In Me Where piket.ID = id
                Return filterList.ElementAt(0)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns the first three points in list order whose ID equals any of the three arguments,
        ''' not ordered as id1, id2, id3. Duplicate IDs in the list can fill all three slots from
        ''' one ID. Fewer than three matches gives Nothing.
        ''' </summary>
        Public Function FindBy3Id_(ByVal id1 As String, ByVal id2 As String, ByVal id3 As String) As arrPikets
            Try
                Dim filterList As IEnumerable(Of piket) = From piket As piket In Me Where piket.ID = id1 Or piket.ID = id2 Or piket.ID = id3
                Dim ll As New arrPikets
                If filterList Is Nothing Then Return Nothing
                If filterList.Count >= 3 Then
                    ll.Add(filterList.ElementAt(0))
                    ll.Add(filterList.ElementAt(1))
                    ll.Add(filterList.ElementAt(2))
                    Return ll
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns True for a new file; for an existing file the user confirms the overwrite, and
        ''' any answer other than Yes returns False.
        ''' </summary>
        Public Function CanSaveFile(ByVal FileName As String) As Boolean
            If FileIO.FileSystem.FileExists(FileName) Then
                If psm_Msg_Box("Файл с именем " & FileName & " уже существует. Заменить его?", MsgBoxStyle.YesNo, "ПС Профиль") = MsgBoxResult.Yes Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        End Function
        ''' <summary>
        ''' FileMode.Create truncates an existing file; each point is written with its own ID.
        ''' </summary>
        Public Sub SaveAsPiket(ByVal FileName As String)
            If Me.CanSaveFile(FileName) Then
                Using BW As New System.IO.BinaryWriter(System.IO.File.Open(FileName, System.IO.FileMode.Create))
                    For Each p As piket In Me
                        psm_IO.WritePnt(BW, p, True, p.ID, False)
                    Next
                End Using
            End If
        End Sub
        ''' <summary>
        ''' Each triangle is written as three records: the first vertex carries ID_trg, and Base and
        ''' Base.Base carry "-1". LoadAsTrg reads the file back in the same groups of three.
        ''' </summary>
        Public Sub SaveAsTrg(ByVal FileName As String)
            If Me.CanSaveFile(FileName) Then
                Using BW As New System.IO.BinaryWriter(System.IO.File.Open(FileName, System.IO.FileMode.Create))
                    For Each p As piket In Me
                        psm_IO.WritePnt(BW, p, False, p.ID_trg, True)
                        psm_IO.WritePnt(BW, p.Base, False, "-1", True)
                        psm_IO.WritePnt(BW, p.Base.Base, False, "-1", True)
                    Next
                End Using
            End If
        End Sub

        ''' <summary>
        ''' True if any vertex lies in rect; a triangle that crosses rect with all three vertices
        ''' outside gives False, which TrgInRect_01 handles by comparing bounding rectangles
        ''' instead.
        ''' </summary>
        Public Function TrgInRect(ByVal trg As piket, ByVal rect As piket) As Boolean
            If rect.InRect(trg) Then Return True
            If rect.InRect(trg.Base) Then Return True
            If rect.InRect(trg.Base.Base) Then Return True
            Return False
        End Function
        Public Function TrgInRect_01(ByVal trg As piket, ByVal rect As piket) As Boolean
            Dim pp As piket = trg.ClientRect(1)
            Try
                Return Me.IntersectRect(pp, rect)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns the overlap of the two corner-defined rectangles, for example (0,0)-(10,10) and
        ''' (5,5)-(20,20) give a 5 by 5 rectangle at (5,5); RectangleF.Empty means no overlap.
        ''' </summary>
        Public Function IsUnionRect(ByVal R1 As piket, ByVal R2 As piket) As RectangleF
            Dim r3 As New RectangleF(New PointF(R1.x, R1.y), New SizeF(R1.Base.x - R1.x, R1.Base.y - R1.y))
            Dim r4 As New RectangleF(New PointF(R2.x, R2.y), New SizeF(R2.Base.x - R2.x, R2.Base.y - R2.y))
            Return RectangleF.Intersect(r3, r4)
        End Function
        Public Function IntersectRect(ByVal R1 As piket, ByVal R2 As piket) As Boolean
            Dim r3 As New RectangleF(New PointF(R1.x, R1.y), New SizeF(R1.Base.x - R1.x, R1.Base.y - R1.y))
            Dim r4 As New RectangleF(New PointF(R2.x, R2.y), New SizeF(R2.Base.x - R2.x, R2.Base.y - R2.y))
            ' RectangleF.IntersectsWith uses strict comparisons, so rectangles that only share an
            ' edge count as not intersecting.
            Return r3.IntersectsWith(r4)
        End Function
        Public Sub LoadAsTrg(ByVal FileName As String, ByVal Range As piket, ByVal indexBlock As Integer)
            Dim FRD As System.IO.FileStream
            Try
                FRD = New System.IO.FileStream(FileName, IO.FileMode.OpenOrCreate, IO.FileAccess.Read)
            Catch ex As Exception
                psm_Msg_Box("Не могу открыть файл с треугольниками " & FileName, MsgBoxStyle.OkOnly, "ПС Профиль")
                Exit Sub
            End Try
            Dim FR As New System.IO.BinaryReader(FRD)
            Dim iTrg As Integer = 0
            Dim bLoadAll As Boolean = True
            Try
                ' bLoadAll becomes True when TRG_LOAD_MODE is "Нет", and True is also kept if
                ' reading the settings throws; in that state a given Range filters the triangles.
                bLoadAll = psmSettings.TRG_LOAD_MODE = "Нет"
            Catch ex As Exception

            End Try
            Do

                Try
                    ' Reads one triangle as three consecutive points, with only the first read
                    ' flagged as carrying the ID, mirroring SaveAsTrg.
                    Dim p As piket() = {psm_IO.LoadPnt(FR, False, True, iTrg), psm_IO.LoadPnt(FR, False, False, iTrg), psm_IO.LoadPnt(FR, False, False, iTrg)}
                    ' An incomplete triplet, or any read exception at the end of the stream, ends
                    ' loading; triangles are appended to the existing items.
                    If p(0) IsNot Nothing And p(1) IsNot Nothing And p(2) IsNot Nothing Then
                        Dim tTtg As New piket
                        tTtg = tTtg.CreateTreang(p(0), p(1), p(2))
                        tTtg.MyTrgBlock = indexBlock

                        Dim iNeedLoad As Boolean = True
                        If bLoadAll = True Then
                            If Not Range Is Nothing Then
                                ' Keeps only triangles whose client rectangle meets Range; with no
                                ' Range, or with bLoadAll False, every triangle is kept.
                                iNeedLoad = TrgInRect_01(tTtg, Range)
                            End If
                        End If
                        If iNeedLoad Then
                            ' Each kept triangle is tagged with the file's block index and takes
                            ' its ID from the first vertex.
                            tTtg.ID_trg = p(0).ID
                            MyBase.Add(tTtg)
                        End If
                    Else
                        Exit Do
                    End If
                Catch ex As Exception
                    Exit Do
                End Try

            Loop
            FRD.Close()

        End Sub
        ''' <summary>
        ''' Slope in percent from the previous point to this one; for (0,10) to (50,9), DY is -1 and
        ''' DX is 50, giving -2. Index 0 and vertical steps return 0, and an index out of range
        ''' throws.
        ''' </summary>
        Public Function gnb_GetProcent(ByVal index As Integer) As Double
            If index = 0 Then Return 0
            Dim DY As Double = Me.Item(index).y - Me.Item(index - 1).y
            Dim DX As Double = Me.Item(index).x - Me.Item(index - 1).x
            If DX = 0 Then Return 0
            Try
                Return DY / DX * 100
            Catch ex As Exception
                Return 0
            End Try

        End Function
        ''' <summary>
        ''' Appends every element, including duplicates, without the Contains check the Add overload
        ''' applies.
        ''' </summary>
        Public Sub AddFromArray(arr() As piket)
            AddRange(arr)
        End Sub
    End Class

End Namespace
