' Holds the data types for drawing stamps and earthwork positions, plus small helpers used in
' calculations. OsnStamp carries the stamp text fields. osnStamps collects the stamps, serializes
' the whole collection to XML and writes it to RESOURCES\psm_sht.xml under the work path, while
' FromXmlString rebuilds a collection from such text. pos_Data groups the per-route sections
' pos_Transhea, pos_Razrabotka, pos_Zameshenie and two pos_Pokrytia, and reads its length from the
' Trassa it was built with. WorkZone fills its list from the global route list, SimpleComparer
' orders objects by a named property through reflection, and InfoConn formats level, diameter and
' height difference as text, using a dash for empty values.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.IO
Imports System.Globalization
Imports obmevel.psm_knl.sys_prFilter
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml.Serialization


Namespace psm_Kernel

    ''' <summary>
    ''' The DisplayName attribute gives each property the label it is shown under, and those labels
    ''' are numbered 01 to 13 after Name, so the labels, not the short property names, identify each
    ''' field.
    ''' </summary>
    <Serializable()>
    Public Class OsnStamp
        Inherits sys_filter_propertyBase

        ''' <summary>
        ''' A new stamp starts with this default name and is found under it by FindByName until
        ''' renamed. The leading space in the Name label sorts it ahead of the numbered labels
        ''' wherever labels are ordered alphabetically.
        ''' </summary>
        Private _N As String = "основной штамп"
        <DisplayName(" Имя"), Description("Имя штампа")>
        Public Property Name As String
            Get
                Return _N
            End Get
            Set(value As String)
                _N = value
            End Set
        End Property

        Private _f1 As String
        <DisplayName("01.Разработал:")>
        Public Property f1 As String
            Get
                Return _f1
            End Get
            Set(value As String)
                _f1 = value
            End Set
        End Property
        Private _f2 As String
        <DisplayName("02.Проверил:")>
        Public Property f2 As String
            Get
                Return _f2
            End Get
            Set(value As String)
                _f2 = value
            End Set
        End Property
        Private _f3 As String
        <DisplayName("03.Утвердил:")>
        Public Property f3 As String
            Get
                Return _f3
            End Get
            Set(value As String)
                _f3 = value
            End Set
        End Property
        Private _f4 As String
        <DisplayName("04.Нач.отдела(ГИП):")>
        Public Property f4 As String
            Get
                Return _f4
            End Get
            Set(value As String)
                _f4 = value
            End Set
        End Property
        Private _f5 As String
        <DisplayName("05.Норма контроль:")>
        Public Property f5 As String
            Get
                Return _f5
            End Get
            Set(value As String)
                _f5 = value
            End Set
        End Property

        Private _A As String
        <DisplayName("06.Номер документа:")>
        Public Property A As String
            Get
                Return _A
            End Get
            Set(value As String)
                _A = value
            End Set
        End Property
        Private _B As String
        <DisplayName("07.Объект:")>
        Public Property B As String
            Get
                Return _B
            End Get
            Set(value As String)
                _B = value
            End Set
        End Property
        Private _C As String
        <DisplayName("08.Название технолг.:")>
        Public Property Cf As String
            Get
                Return _C
            End Get
            Set(value As String)
                _C = value
            End Set
        End Property
        Private _D As String
        <DisplayName("09.Название чертежа:")>
        Public Property D As String
            Get
                Return _D
            End Get
            Set(value As String)
                _D = value
            End Set
        End Property
        Private _S As String
        <DisplayName("10.Стадия:")>
        Public Property Stadition As String
            Get
                Return _S
            End Get
            Set(value As String)
                _S = value
            End Set
        End Property
        Private _L As String
        <DisplayName("11.Лист:")>
        Public Property L As String
            Get
                Return _L
            End Get
            Set(value As String)
                _L = value
            End Set
        End Property
        Private _LL As String
        <DisplayName("12.Листов:")>
        Public Property LL As String
            Get
                Return _LL
            End Get
            Set(value As String)
                _LL = value
            End Set
        End Property
        Private _Firma As String
        <DisplayName("13.Организация:")>
        Public Property Firma As String
            Get
                Return _Firma
            End Get
            Set(value As String)
                _Firma = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Typed wrapper over CollectionBase's untyped List. XmlSerializer writes and reads the items
    ''' through the Add method and the default indexer, so both must keep their OsnStamp signatures.
    ''' </summary>
    <Serializable()>
    Public Class osnStamps
        Inherits CollectionBase

        Public Sub Add(ByVal item As OsnStamp)
            ' Any error raised by List.Add is skipped, so a failed add leaves the collection
            ' unchanged and gives no sign of it.
            On Error Resume Next
            Me.List.Add(item)
        End Sub
        Public Sub Insert(ByVal index As Integer, ByVal val As OsnStamp)
            ' Insert has no range check of its own, so an index outside 0..Count is left to the
            ' underlying list to reject.
            Me.List.Insert(index, val)
        End Sub
        Public Function FindByName(ByVal Name As String) As OsnStamp
            ' The query is deferred and only runs when ElementAt reads it. It matches on exact
            ' equality of Name.
            Dim FindImage = From OsnStamp In Me Where OsnStamp.Name = Name
            Try
                ' With no match, ElementAt throws and the catch turns that into Nothing, so
                ' callers must test the result. With duplicate names, the earliest stamp in the
                ' list wins.
                Return FindImage.ElementAt(0)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        Public Sub Remove(ByVal Index As Integer)
            ' Проверяем, чтобы не выйти за диапазон.
            If Index > Me.Count - 1 Or Index < 0 Then
                Throw New System.ArgumentOutOfRangeException("Индекс вне диапазона")
            Else
                Me.List.RemoveAt(Index)
            End If
        End Sub
        'доступ к элементам с помощью индекса
        Default Public Property Item(ByVal index As Integer) As OsnStamp
            Get
                ' An out-of-range index raises an error that is skipped, so the getter returns
                ' Nothing instead of throwing. The setter has no such guard.
                On Error Resume Next
                Return CType(Me.List(index), OsnStamp)
            End Get
            Set(ByVal val As OsnStamp)
                Me.List(index) = val
            End Set
        End Property

        Public Sub Save()
            ' The path is the folder returned by _sys_GetAppPathWork(True) plus a fixed relative
            ' part. The RESOURCES folder must already exist, because WriteAllText does not create
            ' folders.
            Dim _FileName As String = _sys_GetAppPathWork(True) & "\RESOURCES\psm_sht.xml"
            Try
                ' The whole file is replaced on each save and encoded with code page 1251, so
                ' readers must decode with the same code page. The XML declaration produced
                ' through a StringWriter still names UTF-16.
                System.IO.File.WriteAllText(_FileName, Me._ToxmlString, System.Text.Encoding.GetEncoding(1251))
            Catch ex As Exception
                ' Write failures are shown to the user and not rethrown, so callers cannot tell
                ' whether saving succeeded.
                psm_Msg_Box("Ошибка записи данных в файл " & _FileName & "." & vbCrLf &
                    ex.Message, MsgBoxStyle.OkOnly, "ПС Профиль")
            End Try
        End Sub

        Protected Function _ToxmlString() As String
            ' Serializes the collection as one root, writing each element from its public
            ' read-write properties.
            Dim serializer As New XmlSerializer(GetType(osnStamps))
            Dim sb As New StringBuilder
            Dim writer As New StringWriter(sb, CultureInfo.InvariantCulture)

            serializer.Serialize(writer, Me)
            Return sb.ToString()
        End Function
        ''' <summary>
        ''' Returns Nothing on any failure, including malformed XML or XML of another root type.
        ''' Both Try blocks swallow the exception, so the cause is never reported.
        ''' </summary>
        Public Shared Function FromXmlString(ByVal xmlStr As String) As osnStamps
            Try
                Dim serializer As New XmlSerializer(GetType(osnStamps))
                Dim sb As New StringBuilder
                Dim strReader As New StringReader(xmlStr)
                Try
                    Return DirectCast(serializer.Deserialize(strReader), osnStamps)
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
            Return Nothing
        End Function
    End Class

    Public Class WorkZone
        ''' <summary>
        ''' Nothing here clears this list, so each UpdateZones call appends one entry per route on
        ''' top of the results of earlier calls.
        ''' </summary>
        Public wzItems As New arrPikets
        ''' <summary>
        ''' Calls GET_REGION_W with the same workR for every route in the global route list, in list
        ''' order. If that list is Nothing, it does nothing.
        ''' </summary>
        Public Sub UpdateZones(workR As Double)
            If psm_Global.psm_Vars.PrTrasses Is Nothing Then Exit Sub
            Dim tlist As Trasses = psm_Global.psm_Vars.PrTrasses
            For ii = 0 To tlist.Count - 1
                Dim pk = tlist.Item(ii).GET_REGION_W(workR)
                wzItems.Add(pk)
            Next
            ' Setting the local variable to Nothing only drops this reference and leaves the
            ' global list untouched.
            tlist = Nothing
        End Sub

    End Class
    <Serializable()>
    Public Class pos_Data
        ''' <summary>
        ''' Excluded from XML so serialization does not descend into the route object. After XML is
        ''' read back, MyTrass is Nothing until it is set again.
        ''' </summary>
        <XmlIgnore>
        Public Property MyTrass As Trassa
        Public Property posName As String
        Public Property IndexToList As Integer
        ''' <summary>
        ''' Takes the length from Get_Len_Full and converts it with CInt, which rounds halves to
        ''' even, so 12.5 gives 12 and 13.5 gives 14. Any exception, including MyTrass being
        ''' Nothing, yields 0.
        ''' </summary>
        Public ReadOnly Property posLength As Integer
            Get
                Dim tx As Integer
                Try
                    tx = CInt(MyTrass.Get_Len_Full)
                Catch
                    tx = 0
                End Try
                Return tx
            End Get
        End Property
        ''' <summary>
        ''' The sub-objects are created along with each instance, so their properties can be set
        ''' without null checks.
        ''' </summary>
        Public Property Transhea As New pos_Transhea
        Public Property Razrabotka As New pos_Razrabotka
        Public Property Zameshenie As New pos_Zameshenie
        Public Property Pokrytia1 As New pos_Pokrytia
        Public Property Pokrytia2 As New pos_Pokrytia
        ''' <summary>
        ''' This is the only constructor, and it requires a route argument. If Nothing is passed,
        ''' posLength reports 0.
        ''' </summary>
        Public Sub New(_tr As Trassa)
            MyTrass = _tr
        End Sub
    End Class
    <Serializable()>
    Public Class pos_Transhea
        Public Property posHeight As Integer
        Public Property posW1 As Double
        Public Property posW2 As Double
        Public Property IsOtkos As Boolean
        Public Property posWniz As Double
        Public Property IsKotlovan As Boolean
        Public Property Zaraza As Double
    End Class
    <Serializable()>
    Public Class pos_Razrabotka
        Public Property Manual As Double
        Public Property WoterGrunt As Double
        Public Property TypeKreplania As String
    End Class
    <Serializable()>
    Public Class pos_Zameshenie
        Public Property Diam As Integer
        Public Property Mater As String
        Public Property Sec As Double
        Public Property SOsn As Double
        Public Property VKK As Double
        Public Property Pesok As Double
    End Class
    <Serializable()>
    Public Class pos_Pokrytia
        Public Property Trotuar As Double
        Public Property vProezd As Double
        Public Property Magistr As Double
        Public Property Gazon As Double

    End Class
    Public Class Selector_Trassa
        Private _CurrentSelectTrassa As String

        ''' <summary>
        ''' Conversion and editing of this string go through DynamicPropertyList, and the class
        ''' itself stores only the selected text.
        ''' </summary>
        <TypeConverter(GetType(DynamicPropertyList))>
        <Browsable(True), _
        DisplayName("Выбор трассы"), _
        Description("Выбор линии трассы для составной сети."), _
        Category(" Общие")>
        Public Property SelectUserTrassa As String
            Get
                Return _CurrentSelectTrassa
            End Get
            Set(value As String)
                _CurrentSelectTrassa = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Non-generic comparer for sorts that take an IComparer. It orders objects by the value of one
    ''' public property, read through reflection.
    ''' </summary>
    Public Class SimpleComparer
        Implements IComparer

        Private _propertyToSort As String
        Private _sortOrder As SortOrder

        Public Sub New(ByVal propertyToSort As String)
            Me.New(propertyToSort, SortOrder.Ascending)
        End Sub

        Public Sub New(ByVal propertyToSort As String, ByVal sortOrder As SortOrder)
            Me._propertyToSort = propertyToSort
            Me._sortOrder = sortOrder
        End Sub

        ''' <summary>
        ''' The property is looked up on _x's type and read from both arguments, so both must have
        ''' it; an unknown name gives a Nothing PropertyInfo and GetValue then throws. Values are
        ''' compared late-bound with = and &gt;, so their types must support those operators.
        ''' </summary>
        Public Function Compare(ByVal _x As Object, ByVal _y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim prop As PropertyInfo = _x.[GetType]().GetProperty(Me.PropertyToSort)
            ' With SortOrder.None every pair counts as equal, leaving the order to the sort
            ' algorithm. For example, ascending with x = 5 and y = 3 returns 1, placing x after y,
            ' while descending returns -1.
            If Me.SortOrder = SortOrder.None OrElse prop.GetValue(_x, Nothing) = prop.GetValue(_y, Nothing) Then
                Return 0
            ElseIf prop.GetValue(_x, Nothing) > prop.GetValue(_y, Nothing) Then
                Return If(Me.SortOrder = SortOrder.Ascending, 1, -1)
            Else
                Return If(Me.SortOrder = SortOrder.Ascending, -1, 1)
            End If
        End Function

        Public Property SortOrder() As SortOrder
            Get
                Return _sortOrder
            End Get
            Set(ByVal value As SortOrder)
                _sortOrder = value
            End Set
        End Property

        Public Property PropertyToSort() As String
            Get
                Return _propertyToSort
            End Get
            Set(ByVal value As String)
                _propertyToSort = value
            End Set
        End Property
    End Class
    Public Class GNB_Data
        Implements IDisposable
        Public Property Name As String
        Public Property Data As List(Of Double)
        Public Property DataZem As List(Of Integer)

        ''' <summary>
        ''' The parameterless form leaves Data and DataZem as Nothing. The named form creates Data
        ''' but not DataZem.
        ''' </summary>
        Public Sub New()

        End Sub
        Public Sub New(_Name As String)
            Name = _Name
            Data = New List(Of Double)
        End Sub
        Private disposedValue As Boolean ' Для определения избыточных вызовов

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Only sets disposedValue and releases nothing, so repeated Dispose calls have no
            ' further effect.
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' Этот код добавлен редактором Visual Basic для правильной реализации шаблона высвобождаемого класса.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Не изменяйте этот код. Разместите код очистки выше в методе Dispose(disposing As Boolean).
            Dispose(True)
            System.GC.SuppressFinalize(Me)
        End Sub

    End Class
    Public Class Svazka
        Public per1 As Communic
        Public per2 As Communic
        ''' <summary>
        ''' Stores both Communic references as given, with no check that they are distinct or
        ''' non-null.
        ''' </summary>
        Public Sub New(p1 As Communic, p2 As Communic)
            per1 = p1
            per2 = p2
        End Sub
    End Class
    Public Class ParamCalc
        Public flStartUklon As Boolean
        Public MinGL As Double
        Public t1 As Integer
        Public t2 As Integer
        Public StartUklon As Double
        Public modeUkl As Integer
        Public CamlcMode As Integer
        Public Perepad As Boolean
        Public PerepadH As Double
        Public NamePravilaUklonov As String
        ''' <summary>
        ''' Вспомогательные параметры расчета
        ''' </summary>
        ''' <param name="_t1">состояние трасс t1</param>
        ''' <param name="_t2">состояние трасс t2</param>
        ''' <param name="u1">стартовый уклон</param>
        ''' <param name="modeU">режим уклонов</param>
        ''' <param name="fl">тип стартового уклона: true - имя трубы ; false - нет трубы</param>
        Public Sub New(_t1 As Integer, _t2 As Integer, u1 As Double, modeU As Integer, fl As Boolean, minG As Double,
                       calcMd As Integer, Per As Boolean, PerH As Double, NamePr As String)
            ' Each argument is copied to one field: calcMd goes to CamlcMode and fl goes to
            ' flStartUklon.
            flStartUklon = fl
            t1 = _t1
            t2 = _t2
            modeUkl = modeU
            StartUklon = u1
            MinGL = minG
            CamlcMode = calcMd
            Perepad = Per
            PerepadH = PerH
            NamePravilaUklonov = NamePr
        End Sub
    End Class
    Public Class InfoConn
        Public otm As Double
        Public dia As Integer
        Public dh As Double
        Public Function Preset(val As Double, rnd As Integer) As String
            ' Any value below 0.001, including zero and negatives, prints as a dash. Otherwise the
            ' value is rounded to rnd decimals, so 2.3456 with rnd 2 gives "2,35".
            If val < 0.001 Then
                Return "-"
            Else
                ' The Replace makes a comma the separator whatever the current culture uses. Under
                ' a culture that already uses a comma, the text is unchanged.
                Return Math.Round(val, rnd).ToString.Replace(".", ",")
            End If
        End Function
        Public Function PresetInt(val As Integer) As String
            ' Only zero prints as a dash; negative diameters print as numbers.
            If val = 0 Then
                Return "-"
            Else
                Return val.ToString
            End If
        End Function
        Public Function PresentDia() As String
            Return PresetInt(dia)
        End Function
        Public Function PresentdH(rnd As Integer) As String
            Return Preset(dh, rnd)
        End Function
        Public Function Presentlot(rnd As Integer) As String
            Return Preset(otm, rnd)
        End Function
        ''' <summary>
        ''' dh stays 0, shown as a dash, until this runs. For example, otm 102.50 and minLot 100.20
        ''' give dh close to 2.30, and PresentdH(2) rounds off the floating-point residue to "2,3";
        ''' a negative result also prints as a dash.
        ''' </summary>
        Public Sub CalcDh(minLot As Double)
            dh = otm - minLot
        End Sub
        Public Sub New(lot As Double, d As Integer, rnd As Integer)
            ' The level is rounded once here, so otm already holds the rounded value that CalcDh
            ' later uses. The constructor does not set dh.
            otm = Math.Round(lot, rnd)
            dia = d
        End Sub
    End Class
End Namespace
