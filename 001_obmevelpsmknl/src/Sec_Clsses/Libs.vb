' Keeps a library of psm_Universal_Sec sections in a typed collection, lets callers search it, and
' saves it to or loads it from XML. SecUserCollection holds the sections and filters them by name,
' type, diameter range or pipe count. Libs wraps one SecUserCollection and converts it to and from
' XML. The same XML can be written to a resources file next to the work path. SecKanal holds
' channel settings edited in a property grid and reads and changes its owning section (MySec) when
' inner sizes are set.
Imports obmevel.psm_knl.psm_uni_Sec
Imports System.Globalization
Imports System.ComponentModel

Namespace Sec_Clsses

    ''' <summary>
    ''' Typed list over CollectionBase. XmlSerializer depends on its public Add(psm_Universal_Sec)
    ''' and its integer Default Item to write and rebuild the elements, so removing or retyping
    ''' either one breaks the XML round trip in Libs.
    ''' </summary>
    <Serializable()> _
 Public Class SecUserCollection : Inherits CollectionBase

        ''' <summary>
        ''' Copies the element references into a new List in index order. Changing the returned list
        ''' does not change the collection.
        ''' </summary>
        Public Function ToList() As List(Of psm_Universal_Sec)
            Dim res As New List(Of psm_Universal_Sec)
            For Each obj As psm_Universal_Sec In Me
                res.Add(obj)
            Next
            Return res
        End Function

        ''' <summary>
        ''' Builds a CustomCollection from the current element count, with empty strings and False
        ''' for the other arguments.
        ''' </summary>
        Public Function dialogInfo() As psm_Kernel.CustomCollection
            Return New psm_Kernel.CustomCollection(Me.Count, "", False, "")
        End Function


        ''' <summary>
        ''' On Error Resume Next means any exception from List.Add is ignored, and the item is
        ''' simply not added.
        ''' </summary>
        Public Sub Add(ByVal item As psm_uni_Sec.psm_Universal_Sec)
            On Error Resume Next
            List.Add(item)
        End Sub

        ''' <summary>
        ''' Has no range guard of its own, so an index outside 0..Count is left for IList.Insert to
        ''' reject.
        ''' </summary>
        Public Sub Insert(ByVal index As Integer, ByVal val As psm_uni_Sec.psm_Universal_Sec)
            List.Insert(index, val)
        End Sub

        ''' <summary>
        ''' Matches names without regard to case by comparing ToUpper forms, and returns the first
        ''' match in collection order.
        ''' </summary>
        Public Function FindByName(ByVal Name As String) As psm_uni_Sec.psm_Universal_Sec

            Dim res As psm_Universal_Sec
            ' The query is deferred and only runs at ElementAt inside the Try. Errors raised while
            ' matching are therefore caught as well.
            Dim ser = From psm_Universal_Sec In Me
            Where psm_Universal_Sec.Name.ToString.ToUpper = Name.ToUpper

            ' When nothing matches, ElementAt(0) throws, and the result becomes Nothing instead of
            ' an exception.
            Try
                res = ser.ElementAt(0)
            Catch ex As Exception
                res = Nothing
            End Try

            Return res

        End Function

        ' Возвращает выборку из всех сечений по типу
        Public Function SelectFrom(ByVal SecType As String, ByVal Tcount As Integer, ByVal Dmin As Integer, ByVal Dmax As Integer) As Collection
            ' точка входа
            ' проверка на заданность диаметров 
            ' и выбор по стратегии
            Try

                Dim res As New Collection
                Dim ser As IEnumerable(Of psm_Universal_Sec)

                ' Diameter mode needs both bounds to be positive and strictly ordered. Dmin=100
                ' and Dmax=500 keeps sections with MaxD from 100 to 500 inclusive, while
                ' Dmin=Dmax=200 falls through to the other branches.
                Dim Mode_Diam_Fit As Boolean = Dmin > 0 And Dmax > 0 And Dmin < Dmax
                ' Asks for sections "на опорах". The diameter check above is tested first, so a
                ' valid diameter range still wins over this branch.
                Dim isKaNaOporah = Str_FindSubStr(SecType, "на опорах", True)
                If Mode_Diam_Fit Then
                    ser = From SC As psm_Universal_Sec In Me
                          Where Str_FindSubStr(SC.SecType, SecType, True) And SC.MaxD >= Dmin And SC.MaxD <= Dmax
                          Select SC

                    ' Copies the matches into a VB Collection, which is 1-based for callers. If
                    ' there are no matches, the result is an empty Collection rather than Nothing.
                    For i As Integer = 0 To ser.Count - 1
                        res.Add(ser.ElementAt(i))

                    Next

                ElseIf isKaNaOporah Then


                    ' Pipe count and diameter are not used here. Any section whose type matches
                    ' SecType, or contains "Коллек", is included.
                    ser = From SC As psm_Universal_Sec In Me
                          Where Str_FindSubStr(SC.SecType, SecType, True) Or Str_FindSubStr(SC.SecType, "Коллек", True)
                          Select SC

                    ' по сравнению с предыдущим в этом условии 
                    ' при показе каналов на опорах не надо учитывать размер сечения;
                    ' а в предыдущем наоборот;
                    For i As Integer = 0 To ser.Count - 1
                        res.Add(ser.ElementAt(i))

                    Next

                Else

                    ' Matches the type and compares uTCount with Tcount as text. Tcount=0 turns
                    ' the count filter off, while Tcount=2 keeps only sections whose uTCount
                    ' equals "2".
                    ser = From SC As psm_Universal_Sec In Me
                          Where Str_FindSubStr(SC.SecType, SecType, True) And (SC.uTCount = Tcount.ToString Or Tcount = 0)
                          Select SC


                    For i As Integer = 0 To ser.Count - 1
                        res.Add(ser.ElementAt(i))

                    Next
                End If

                ' Nothing is returned only when an exception is raised during filtering. An empty
                ' selection still gives an empty Collection.
                Return res
            Catch ex As Exception
                Return Nothing

            End Try

        End Function


        ''' <summary>
        ''' Rejects indexes outside 0..Count-1 with ArgumentOutOfRangeException before calling
        ''' RemoveAt.
        ''' </summary>
        Public Sub Remove(ByVal Index As Integer)
            If Index > Count - 1 Or Index < 0 Then
                Throw New ArgumentOutOfRangeException("Индекс вне диапазона")
            Else
                List.RemoveAt(Index)
            End If
        End Sub
        ''' <summary>
        ''' Default indexer, used by XmlSerializer when it writes the collection.
        ''' </summary>
        Default Public Property Item(ByVal index As Integer) As psm_Universal_Sec
            Get
                ' Because errors are ignored, an out-of-range index returns Nothing instead of
                ' throwing. The setter has no such guard.
                On Error Resume Next
                Return List.Item(index)
            End Get
            Set(ByVal Value As psm_Universal_Sec)
                List.Item(index) = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Root object for XML persistence. Secs is the public state that XmlSerializer writes and
    ''' reads.
    ''' </summary>
    <Serializable()> _
 Public Class Libs




        ''' <summary>
        ''' Declared without a type, so this field is Object. The Secs property supplies the
        ''' SecUserCollection typing.
        ''' </summary>
        Private _Secs = New SecUserCollection

        ''' <summary>
        ''' The setter replaces the whole collection reference without copying it.
        ''' </summary>
        Public Property Secs() As SecUserCollection
            Get
                Return _Secs
            End Get
            Set(ByVal m_title As SecUserCollection)
                _Secs = m_title
            End Set
        End Property


        <System.ComponentModel.DisplayName("Хранение"), _
        System.ComponentModel.Description("Имя файла в котором хранятся данные конструкции сечений")> _
        Public ReadOnly Property FileName() As String
            Get

                ' The file sits under the work path returned by _sys_GetAppPathWork(True), as
                ' RESOURCES\psm_sec.xml. SaveLocalDisk writes to this path.
                Return psm_function_system._sys_GetAppPathWork(True) & "\RESOURCES\" & "psm_sec" & ".xml"
            End Get
        End Property

        ''' <summary>
        ''' Builds the same RESOURCES\psm_sec.xml name under the current user's statistics path.
        ''' </summary>
        Public ReadOnly Property fileNameRemote() As String
            Get

                Dim res As String

                ' If the settings chain cannot be read, the property returns an empty string
                ' instead of throwing.
                Try
                    Dim res_s As String
                    res_s = psm_Global.psm_Vars.psmSettings.GET_PATH_CURRENT_USER_FOR_STAT & "\RESOURCES\" & "psm_sec" & ".xml"

                    res = psm_Global.psm_Vars.psmSettings.GET_PATH_CURRENT_USER_FOR_STAT & "\RESOURCES\" & "psm_sec" & ".xml"
                Catch ex As Exception
                    res = ""
                End Try

                Return res
            End Get
        End Property

        Public Sub SaveLocalDWG()
            ObjAcCmd.COMM_XREC_SAVE_SECS_SOLUTION(Me)
        End Sub

        Public Sub SaveLocalDisk()
            ' Records statistic code 50 before writing. This happens even when the write later
            ' fails.
            ObjAcCmd.COMM_STATISTIC_ADD(50)

            Try
                ' Written as Windows-1251. Any failure is passed on to the caller.
                IO.File.WriteAllText(FileName, _ToxmlString(), System.Text.Encoding.GetEncoding(1251))
            Catch ex As Exception
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Builds a new Libs from XML produced by _ToxmlString. Malformed or mismatched XML gives
        ''' Nothing instead of an exception.
        ''' </summary>
        Public Shared Function FromXmlString(ByVal xmlStr As String) As Libs
            Try
                Dim xmlSerializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(Libs))
                Dim tReader As IO.StringReader = New IO.StringReader(xmlStr)
                ' Deserialization needs the parameterless constructors of Libs and of the element
                ' types.
                Dim Libs As Libs = CType(xmlSerializer.Deserialize(tReader), Libs)
                tReader.Close()
                Return Libs
            Catch ex As Exception
                ' Because errors are turned into Nothing here, callers must check for Nothing.
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Serializes the whole object, including Secs, into an in-memory string. Unlike
        ''' FromXmlString, exceptions are not caught here.
        ''' </summary>
        Public Function _ToxmlString() As String
            Dim xmlSerializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(Libs))
            Dim sBuilder As New System.Text.StringBuilder()
            ' Uses the invariant culture so that numbers are written the same way whatever the
            ' machine's locale.
            Dim tWriter As New IO.StringWriter(sBuilder, CultureInfo.InvariantCulture)
            xmlSerializer.Serialize(tWriter, Me)
            Dim xmlString As String = sBuilder.ToString()
            Return xmlString
        End Function


    End Class

    ''' <summary>
    ''' Channel settings shown in a property grid through ExpandableObjectConverter and the
    ''' DynamicPropertyFilter attributes. Several setters read or change the owning section held in
    ''' MySec.
    ''' </summary>
    <Serializable(), TypeConverter(GetType(ExpandableObjectConverter))> _
    Public Class SecKanal
        Inherits sys_filter_propertyBase

        ''' <summary>
        ''' Back reference to the owning section. It is left out of the XML, so after loading it
        ''' must be set again through the constructor or SetMySec. Until then, the setters that use
        ''' it do nothing, because their Try blocks catch the failure.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> Public MySec As psm_Universal_Sec

        ''' <summary>
        ''' Public field, so XmlSerializer writes it directly.
        ''' </summary>
        Public vgIzol As Integer = 30
        ''' <summary>
        ''' Backing value for HiGidro. The property is shown only while GidroYesNo is "Да".
        ''' </summary>
        <NonSerialized()> Private _vSecGidro As Integer = 0
        Private _GidroYesNo As String = "Да"
        ''' <summary>
        ''' Default status is the DefVal of the _SecStats list. It runs as a field initializer,
        ''' before any constructor body.
        ''' </summary>
        <NonSerialized()> Private _vSecStats As String = _SecStats().DefVal

        ''' <summary>
        ''' The default text matches neither of the values tested by isVisInW or isVisInH. Both
        ''' inner sizes therefore start as computed, read-only values.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> Private _FixInSize As String = "привязать ширину и высоту"
        <Xml.Serialization.XmlIgnore()> Private _InW As Integer = 0
        <Xml.Serialization.XmlIgnore()> Private _InН As Integer = 0

        ''' <summary>
        ''' Exposed as the string property Kw, which accepts numeric text only.
        ''' </summary>
        <NonSerialized()> Private _w As Integer = 200 'ширина стенки пиксели
        Private _Hpol As Integer = 250 'выстркта пола

        ''' <summary>
        ''' Parsed slab dimensions. w1 and h1 come from the first number in each "Ш=" and "В=" part,
        ''' and w0 and h0 come from the optional number after ':'.
        ''' </summary>
        Public Structure PER
            Public w0 As Integer
            Public w1 As Integer
            Public h0 As Integer
            Public h1 As Integer
            ''' <summary>
            ''' Changes this instance and returns a copy of it. "КП-21 (Ш=2500:2100; В=240:190)"
            ''' gives w1=2500, w0=2100, h1=240 and h0=190.
            ''' </summary>
            Public Function init(ByVal kHper As String) As PER

                ' Takes the text after the first '(' and then removes ')', "Ш=" and "В=". The
                ' remaining "2500:2100; 240:190" is split at ';' into width and height parts.
                Dim sPars As String = kHper.Split("("c)(1)
                sPars = Replace(sPars, ")", "")

                sPars = Replace(sPars, "Ш=", "")
                sPars = Replace(sPars, "В=", "")

                ' A string with no '(' or no ';' makes the indexing throw. That exception reaches
                ' the caller, because only the w0 and h0 reads are guarded.
                Dim sW_PRel As String = sPars.Split(";"c)(0)
                Dim sH_PRel As String = sPars.Split(";"c)(1)

                ' These values are required, so there is no fallback for them.
                w1 = CType(sW_PRel.Split(":"c)(0), Integer)
                h1 = CType(sH_PRel.Split(":"c)(0), Integer)

                ' When no ':' is present, as in "ВП-16-6 (Ш=1610; В=160)", the index [1] throws.
                ' w0 and h0 then become 0, while w1=1610 and h1=160.
                Try
                    w0 = CType(sW_PRel.Split(":"c)(1), Integer)
                Catch ex As Exception
                    w0 = 0
                End Try

                Try
                    h0 = CType(sH_PRel.Split(":"c)(1), Integer)

                Catch ex As Exception
                    h0 = 0
                End Try

                Return Me
            End Function

        End Structure
        ''' <summary>
        ''' Holder structure whose init call fills _HPER. It is not persisted.
        ''' </summary>
        <NonSerialized(), Xml.Serialization.XmlIgnore()> Private initPer As PER
        ''' <summary>
        ''' Must stay declared before _HPER. Field initializers run in textual order, and _HPER
        ''' parses this string.
        ''' </summary>
        Private _SPER As String = pPers().DefVal
        ''' <summary>
        ''' Built from the default slab string when the object is created. It is not serialized.
        ''' </summary>
        <NonSerialized(), Xml.Serialization.XmlIgnore()> Private _HPER As PER = initPer.init(_SPER)
        ''' <summary>
        ''' Default 2000. Koll_Diametr reads and writes this value unchanged.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> Private _Koll_R As Integer = 2000     ' радиус сечения коллектора

        ''' <summary>
        ''' Parameterless constructor needed by XmlSerializer. It leaves MySec as Nothing.
        ''' </summary>
        Sub New()

        End Sub

        Sub New(ByVal _mysec As psm_Universal_Sec)

            MySec = _mysec

        End Sub
        ''' <summary>
        ''' Sets MySec again after loading or copying, so that the size setters can reach the
        ''' section.
        ''' </summary>
        Public Sub SetMySec(ByVal _MyS As psm_uni_Sec.psm_Universal_Sec)
            MySec = _MyS
        End Sub

#Region "GIDRO"
        ''' <summary>
        ''' Shown in the grid only while GidroYesNo equals "Да".
        ''' </summary>
        <System.ComponentModel.DisplayName("Изоляция(высота)"), _
         System.ComponentModel.Description("Высота гидроизоляции по стенкам канала сети, мм.Если = 0, то по всей высоте стенки канала"), _
         sys_prFilter.DynamicPropertyFilter("GidroYesNo", "Да")> Public Property HiGidro() As Integer

            Get

                Return _vSecGidro

            End Get
            Set(ByVal m_title As Integer)
                _vSecGidro = m_title


            End Set
        End Property

        ''' <summary>
        ''' Its value controls whether HiGidro is shown through the filter attribute above.
        ''' </summary>
        <System.ComponentModel.DisplayName("изоляция"), _
         System.ComponentModel.Description("Высота гидроизоляции по стенкам канала сети, мм.Если = 0, то по всей высоте стенки канала"), _
         TypeConverter(GetType(sys_prFilter.DynamicPropertyList))> Public Property GidroYesNo() As String

            Get

                Return _GidroYesNo

            End Get
            Set(ByVal m_title As String)

                _GidroYesNo = m_title

            End Set
        End Property
#End Region
#Region "STATUS"

        ''' <summary>
        ''' Returns a new two-value list on each call. Its DefVal supplies the starting status.
        ''' </summary>
        Public Function _SecStats() As psm_Kernel.sValues

            Return New psm_Kernel.sValues(New String() {"Проектируемый", "Существующий"})

        End Function

        ''' <summary>
        ''' Stores any string as given, with no check against the _SecStats values.
        ''' </summary>
        <System.ComponentModel.DisplayName("Статус"), _
       System.ComponentModel.Description("Статус канала сети."), TypeConverter(GetType(sys_prFilter.DynamicPropertyList))> Public Property secStatus() As String

            Get
                Return _vSecStats
            End Get
            Set(ByVal m_title As String)

                _vSecStats = m_title
            End Set
        End Property

#End Region
#Region "FIX INSIZE"

        ''' <summary>
        ''' Stores the new mode and then calls GET_INNER_SIZE_KANAL, so that a width that has become
        ''' computed is recalculated into _InW right away.
        ''' </summary>
        <System.ComponentModel.DisplayName(" Привязка размеров"), _
 System.ComponentModel.Description("Способ привязки внутренних размеров канала к расстояниям между трубами. Если установить значение ""не привязывать"", то внутренную высоту и ширину канала можно задать."), _
TypeConverter(GetType(sys_prFilter.DynamicPropertyList))> Public Property FixInSize() As String

            Get

                Return _FixInSize

            End Get
            Set(ByVal pv_title As String)
                _FixInSize = pv_title
                ' During XML loading, MySec is still Nothing. The recalculation then fails
                ' silently and _InW keeps its previous value.
                Try
                    GET_INNER_SIZE_KANAL(MySec)
                Catch ex As Exception

                End Try


            End Set
        End Property

        ''' <summary>
        ''' Filter source. InW is editable for "не привязывать" or "привязать по высоте"; otherwise
        ''' the read-only sInW is shown instead.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property isVisInW As Boolean
            Get
                Return FixInSize = "не привязывать" Or FixInSize = "привязать по высоте"
            End Get
        End Property
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property isVisInH As Boolean
            Get
                Return FixInSize = "не привязывать" Or FixInSize = "привязать по ширине"
            End Get
        End Property

        Public Function GET_INNER_SIZE_KANAL(ByVal sec As psm_uni_Sec.psm_Universal_Sec) As psm_Kernel.psm_point2d
            Dim W As Integer = _InW
            Dim H As Integer = _InН

            Try
                With sec
                    ' When the width is bound, the stored width is replaced by a value computed
                    ' from the pipe spacing.
                    If Not isVisInW Then
                        'привязать по высоте
                        ' рассчитать ширину
                        W = 0
                        ' Adds every pipe's DIST_AXE.Right and then the last pipe's DIST_AXE.Left.
                        ' With Right values of 300 and 400 and a last Left of 250, W becomes 950.
                        Dim TRBS = .GetArrayTrub
                        ' Loops over uTCount pipes. If the array is shorter than that, an
                        ' exception makes the method return (0,0) and leave _InW unchanged.
                        For i As Integer = 0 To .uTCount - 1
                            W += TRBS(i).DIST_AXE.Right
                            If i = .uTCount - 1 Then
                                W += TRBS(i).DIST_AXE.Left
                            End If
                        Next
                        ' Stored only after the loop finishes, so sInW then shows the computed
                        ' width.
                        _InW = W

                    End If
                    If Not isVisInH Then
                        'привязать по Ширине
                        ' рассчитать высоту
                    End If

                End With


                Return New psm_Kernel.psm_point2d(W, H)

            Catch ex As Exception

                Return New psm_Kernel.psm_point2d(0, 0)

            End Try

        End Function

        ''' <summary>
        ''' Editable form of the inner width. It is paired with the read-only sInW through opposite
        ''' filter values.
        ''' </summary>
        <sys_prFilter.DynamicPropertyFilter("isVisInW", "True"), _
         System.ComponentModel.DisplayName("внутр. ширина"), _
        System.ComponentModel.Description("Ширина внутри канала, мм.")> Public Property InW() As Integer
            Get
                Return _InW

            End Get
            Set(ByVal pv_title As Integer)
                _InW = pv_title

                ' Reads the mode from MySec.GKanal, not from this object. Both must agree before
                ' the pipe gaps are changed.
                Try
                    Dim s As String = MySec.GKanal.FixInSize

                    ' Spreads the free space equally across the two outer gaps, keeping the pipe
                    ' widths and the inner gaps as they are.
                    If s = "не привязывать" Or s = "привязать по высоте" Then

                        ' Необходимо задать правое расстояние 
                        ' центральной трубы
                        Dim w As Integer = 0 ' суммарная ширина труб центральных
                        Dim trbs = MySec.GetArrayTrub

                        ' w adds every pipe's trbD(1) and every inner DIST.Right, leaving out the
                        ' last pipe's.
                        For i As Integer = 0 To trbs.Length - 1
                            w += trbs(i).trbD(1)

                            If i < (trbs.Length - 1) Then
                                w += trbs(i).DIST.Right
                            End If
                        Next

                        ' Integer division truncates. With InW=1500, pipe values 300 and 400 and
                        ' an inner gap of 200, w=900 and each outer gap becomes 300. InW=1501
                        ' gives 300 as well.
                        Dim dHalf As Integer = (_InW - w) \ 2
                        trbs(0).DIST.Left = dHalf
                        trbs(trbs.Length - 1).DIST.Right = dHalf

                    End If

                Catch ex As Exception

                End Try


            End Set
        End Property

        ''' <summary>
        ''' Editable form of the inner height, shown only when isVisInH is True.
        ''' </summary>
        <sys_prFilter.DynamicPropertyFilter("isVisInH", "True"), _
        System.ComponentModel.DisplayName("внутр. высота"), _
       System.ComponentModel.Description("Высота внутри канала, мм.")> Public Property InН() As Integer
            Get
                Return _InН

            End Get
            Set(ByVal pv_title As Integer)
                _InН = pv_title

                Try

                    Dim s As String = MySec.GKanal.FixInSize

                    ' Uses the modes in which the height is free, which are the same modes that
                    ' make isVisInH true.
                    If s = "не привязывать" Or s = "привязать по ширине" Then

                        ' при закрепленной высоте !!!!
                        Dim hTop As Double = MySec.GetverhTRB
                        ' Sets the section's Verh to the inner height minus GetverhTRB scaled by
                        ' 1000. InН=1200 with GetverhTRB=0.8 gives Verh=400.
                        MySec.Verh = _InН - hTop * 1000

                    End If
                Catch ex As Exception

                End Try


            End Set
        End Property


        ''' <summary>
        ''' Read-only display of the stored width, shown when the width is computed.
        ''' </summary>
        <sys_prFilter.DynamicPropertyFilter("isVisInW", "False"), _
     System.ComponentModel.DisplayName("внутр. ширина"), _
    System.ComponentModel.Description("Ширина внутри канала, мм.")> Public ReadOnly Property sInW() As Integer
            Get
                Return _InW
            End Get

        End Property

        <sys_prFilter.DynamicPropertyFilter("isVisInH", "False"), _
        System.ComponentModel.DisplayName("внутр. высота"), _
       System.ComponentModel.Description("Высота внутри канала, мм.")> Public ReadOnly Property sInН() As Integer
            Get
                Return _InН

            End Get

        End Property
#End Region

#Region "W; Hpol"

        ''' <summary>
        ''' String wrapper over an integer. Non-numeric input is ignored, and "12.5" passes
        ''' IsNumeric but is stored as 12, because CType rounds to even.
        ''' </summary>
        <System.ComponentModel.DisplayName("Стенка"), _
             System.ComponentModel.Description("Ширина стенки канала мм.")> Public Property Kw() As String

            Get

                Return _w

            End Get
            Set(ByVal m_title As String)
                ' Without this check, CType would throw on text such as "abc".
                If IsNumeric(m_title) Then
                    _w = CType(m_title, Integer)
                End If

            End Set
        End Property

        ''' <summary>
        ''' Same numeric-text rule as Kw, applied to the floor height.
        ''' </summary>
        <System.ComponentModel.DisplayName("Пол"), _
             System.ComponentModel.Description("Высота пола канала, мм.")> Public Property KHpol() As String

            Get
                Return _Hpol
            End Get
            Set(ByVal m_title As String)
                If IsNumeric(m_title) Then
                    _Hpol = CType(m_title, Integer)
                End If
            End Set
        End Property
#End Region

#Region "kollektor"

        ''' <summary>
        ''' True only when MySec.SecType is exactly "Коллектор Круг.сеч.". Without a section it is
        ''' False, which hides Koll_Diametr.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore(), System.ComponentModel.Browsable(False)>
        Public ReadOnly Property IsCirKollektor() As Boolean

            Get
                If MySec IsNot Nothing Then
                    Return MySec.SecType = "Коллектор Круг.сеч."
                Else
                    Return False
                End If

            End Get

        End Property
        ''' <summary>
        ''' Shown only for circular collectors, through the IsCirKollektor filter.
        ''' </summary>
        <System.ComponentModel.DisplayName("Диаметр коллектора, мм."), _
                     System.ComponentModel.Description("Внешний диаметр сооружения коллектора, мм."), _
                                  sys_prFilter.DynamicPropertyFilter("IsCirKollektor", "True")> Public Property Koll_Diametr() As Integer

            Get


                Return _Koll_R

            End Get
            Set(ByVal m_title As Integer)

                _Koll_R = m_title


            End Set
        End Property

#End Region

#Region "PER"

        ''' <summary>
        ''' Hidden from the grid. The setter ignores the fields of the value passed in, because init
        ''' overwrites all four from _SPER.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public Property kHPER() As PER

            Get
                Return _HPER

            End Get
            Set(ByVal m_title As PER)
                ' init runs on the copy passed in and fills all four fields from the current slab
                ' string.
                _HPER = m_title.init(_SPER)

            End Set
        End Property


        ''' <summary>
        ''' Choosing a slab string here is the only way to change the parsed dimensions.
        ''' </summary>
        <System.ComponentModel.DisplayName("Перекрытие"), _
            System.ComponentModel.Description("Список типовых плит перекрытия канала, мм."), _
         TypeConverter(GetType(sys_prFilter.DynamicPropertyList))> Public Property sHPER() As String

            Get


                Return _SPER

            End Get
            Set(ByVal m_title As String)

                _SPER = m_title
                ' Parses the new string. Assigning kHPER on the next line parses the same string
                ' again, with the same result.
                _HPER = initPer.init(m_title)
                kHPER = _HPER


            End Set
        End Property

        ''' <summary>
        ''' Choices for sHPER. Each entry follows the "name (Ш=a[:b]; В=c[:d])" form that PER.init
        ''' expects.
        ''' </summary>
        Public Function pPers() As psm_Kernel.sValues
            Return New psm_Kernel.sValues(New String() {"Без плиты (Ш=0; В=0)", _
   "КП-21 (Ш=2500:2100; В=240:190)", _
    "КП-25 (Ш=2900:2500; В=240:190)", _
    "КП-30 (Ш=3400:3000; В=260:210)", _
    "КП-36 (Ш=4000:3600; В=280:230)", _
    "КП-42 (Ш=4600:4200; В=300:250)", _
    "ДПО-14 (Ш=4800:4400; В=360:310)", _
    "ДПО-15 (Ш=5400:5000); В=450:400)", _
  "ВП-16-6 (Ш=1610; В=160)", _
    "ВП-19-6 (Ш=1910; В=160)", _
    "ВП-22-6 (Ш=2210; В=160)", _
    "ВП-25-12 (Ш=2520; В=220)", _
    "ВП-28-12 (Ш=2820; В=220)", _
    "ВП-31-12 (Ш=3130; В=260)", _
    "ВП-34-12 (Ш=3430; В=260)", _
    "ВП-37-12 (Ш=3740; В=320)", _
    "ВП-40-12 (Ш=4040; В=320)", _
    "ВП-43-12 (Ш=4300; В=360)", _
    "ВП-46-12 (Ш=4600; В=360)", _
    "ВП-55-6 (Ш=5500; В=400)", _
    "ВП-49-6 (Ш=4900; В=360)", _
   "В4B3 (Ш=750; В=60)", _
    "В6B3 (Ш=950; В=70)", _
    "В8B3 (Ш=1150; В=90)", _
    "В10B3 (Ш=1400; В=100)", _
    "В12B3 (Ш=1600; В=120)", _
    "В16B3 (Ш=2000; В=160)"})


        End Function

#End Region


        ''' <summary>
        ''' Joins a fixed "2x" prefix, the wall width, the floor height and the slab string. With
        ''' the default wall and floor values and slab "ВП-16-6 (Ш=1610; В=160)", this gives
        ''' "2x200;250;ВП-16-6 (Ш=1610; В=160)".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return 2 & "x" & _w & ";" & _Hpol & ";" & _SPER


        End Function

    End Class

End Namespace
