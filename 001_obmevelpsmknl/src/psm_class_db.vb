' Describes a catalog database kept as XML: psm_db holds lists of used materials and a list of
' named psm_dbCatalog objects, each with a flat list of strings. CreateDefaultCatalogs seeds one
' catalog per DictData entry, psmdb_load_category_to_list shows their names in a TreeView,
' SaveToFile writes the XML text from _ToxmlString, and FromXmlString rebuilds an object from such
' text. Global_List must be set, through CreateDefaultCatalogs or GetListGlobalCatalogs, before
' the TreeView is filled, because the fill reads its Count. TrbCatalogs is left out of the XML and
' rebuilt from the database after each successful save.
Imports obmevel.psm_knl.Sec_Clsses
Imports System.Text
Imports System.Xml.Serialization
Imports System.IO

''' <summary>
''' Класс содержащий информацию о используемых в проекте материалах.
''' </summary>
<Serializable()> _
Public Class Used_Materials
    ''' <summary>
    ''' Наименование используемого элемента в программе AutoCAD
    ''' </summary>
    Public CommNameType As String
    ''' <summary>
    ''' Набор материалов используемых в проекте
    ''' </summary>
    Public ListMaters As List(Of GroupeMater)
    ''' <summary>
    ''' Инициализация пустого объекта
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Инициализация объекта Used_Materials
    ''' </summary>
    ''' <param name="Maters">Список элементов </param>
    ''' <param name="Nametype">Наименование элемента в программе AutoCAD</param>
    Public Sub New(ByVal Maters As List(Of GroupeMater), ByVal Nametype As String)
        ' The caller's list is stored by reference, so later changes to it show up here.
        ListMaters = Maters
        CommNameType = Nametype
    End Sub
End Class
<Serializable()>
Public Class GroupeMater
    Public RootDB As String
    Public list As List(Of String)

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to create instances while reading.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal lst As List(Of String), ByVal Root As String)
        RootDB = Root
        list = lst
    End Sub
End Class
''' <summary>
''' Базовая класс для хранения базы данных в xml формате 
''' </summary>
<Serializable()> _
Public Class psm_db
    ''' <summary>
    ''' Массив используемых материалов в чертеже AutoCAD 
    ''' </summary>
    ''' <remarks>Отвечает за корректное перенеисение и сохранение информации о применяемых материалах в процессе использования программы</remarks>
    Public Property UsedMaterials() As List(Of Used_Materials)
    ''' <summary>
    ''' Основной каталог изделий не сохровяющийся в базе, используется для создания
    ''' дополнительных каталогов к нему.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    <System.ComponentModel.BrowsableAttribute(False)>
    Public Property TrbCatalogs() As TrubCtalogs
        Get
            Return _TrbCatalogs
        End Get
        Set(ByVal value As TrubCtalogs)
            _TrbCatalogs = value
        End Set
    End Property
    <System.NonSerialized()>
    <XmlIgnore()>
    Dim _TrbCatalogs As TrubCtalogs
    ''' <summary>
    ''' Private field, so it reaches the XML only through the public GetListGlobalCatalogs property,
    ''' which has both get and set.
    ''' </summary>
    Dim Global_List As List(Of psm_dbCatalog)

    ''' <summary>
    ''' Cловарь используемых переменных
    ''' </summary>
    Public Shared DictData() As String = {"КАТАЛОГИ ТРУБ", _
                                          "КАТАЛОГИ ТРУБ В ИЗОЛЯЦИИ", _
                                           "КАТАЛОГИ ЭЛЕМЕНТОВ ПРЕДИЗОЛИРОВАННЫХ ТРУБОПРОВОДОВ", _
                                           "КАТАЛОГИ ПОПЕРЕЧНИКОВ", _
                                           "КАТАЛОГИ МАТЕРИАЛОВ", _
                                           "ТИПЫ ПОКРЫТИЙ", _
                                           "ТИПЫ ПРОКЛАДКИ СЕТЕЙ", _
                                           "ТИПЫ ОСНОВАНИЙ", _
                                           "ПЛИТЫ ПЕРЕКРЫТИЙ", _
                                           "ЭЛЕМЕНТЫ ДЛЯ КОЛОДЦЕВ", _
                                           "КАНАЛЫ", _
                                           "АРМАТУРА ЗАПОРНАЯ", _
                                           "РЕЗЕРВУАРЫ"}
    ''' <summary>
    ''' Базовая конструктор 
    ''' </summary>
    Public Sub New()

    End Sub
    Public Property GetListGlobalCatalogs() As List(Of psm_dbCatalog)
        Get
            Return Global_List
        End Get
        Set(ByVal value As List(Of psm_dbCatalog))
            Global_List = value
        End Set
    End Property
    ''' <summary>
    ''' Clears the tree, then adds one root node per catalog, each with the same key and with imgNum
    ''' as both image and selected image. Throws if Global_List is still Nothing.
    ''' </summary>
    Public Sub psmdb_load_category_to_list(ByVal key_category As String, ByRef tree As System.Windows.Forms.TreeView, _
                                           ByVal imgNum As Int32)
        With tree
            .Nodes.Clear()
            Dim len As Int32 = Global_List.Count - 1
            For Ind = 0 To len
                .Nodes.Add(key_category, Global_List(Ind).Name, imgNum, imgNum)
            Next
        End With

    End Sub
    Public Sub CreateDefaultCatalogs()
        ' Appends to an existing list rather than replacing it, so a second call adds another 13
        ' catalogs, duplicate names included.
        If Global_List Is Nothing Then Global_List = New List(Of psm_dbCatalog)
        Dim len As Int32 = DictData.Count - 1
        For i = 0 To len
            Dim newCatalog As psm_dbCatalog = New psm_dbCatalog(DictData(i))
            Global_List.Add(newCatalog)
        Next
    End Sub


    ''' <summary>
    ''' Yields Nothing when the text is not valid psm_db XML, since both Try blocks swallow the
    ''' exception.
    ''' </summary>
    Public Shared Function FromXmlString(ByVal xmlStr As String) As psm_db
        Try
            Dim ser As XmlSerializer = New XmlSerializer(GetType(psm_db))
            Dim sb As StringBuilder = New StringBuilder
            Dim reader As New StringReader(xmlStr)
            Try
                Dim newClass As psm_db = ser.Deserialize(reader)
                Return newClass
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Writes with Windows code page 1251. TrbCatalogs is rebuilt only after the write succeeds, so
    ''' a failed save keeps the previous catalogs. On failure a message box shows the file name and
    ''' error, and False is returned.
    ''' </summary>
    Public Function SaveToFile(ByVal FileName As String) As Boolean
        Try
            File.WriteAllText(FileName, _ToxmlString, System.Text.Encoding.GetEncoding(1251))
            TrbCatalogs = New TrubCtalogs(Me)
            Return True
        Catch ex As Exception
            psm_Msg_Box("Ошибка записи данных в файл " & FileName & "." & vbNewLine & ex.Message, _
                        MsgBoxStyle.OkOnly, "ПС Профиль")
        End Try
        Return False
    End Function
    Protected Function _ToxmlString() As String
        Dim ser As XmlSerializer = New XmlSerializer(GetType(psm_db))
        Dim sb As StringBuilder = New StringBuilder
        ' InvariantCulture keeps number and date formatting in the XML independent of the
        ' machine's regional settings.
        Dim writer As New StringWriter(sb, System.Globalization.CultureInfo.InvariantCulture)
        ser.Serialize(writer, Me)
        Return sb.ToString
    End Function
End Class
<Serializable()>
Public Class psm_dbCatalog

    Dim _Name As String
    Dim _recordsCatlog As List(Of String)

    Public Sub New()

    End Sub
    Public Sub New(ByVal _Name As String)
        Me.Name = _Name
    End Sub
    ''' <summary>
    ''' Records are kept as pairs: a catalog name followed by its default data. For records
    ''' {"A","x"}, AddCatalog(" B ","y") trims to "B", finds no match, and leaves {"A","x","B","y"},
    ''' returning True. Returns False for a name that is empty after trimming or already present.
    ''' </summary>
    Public Function AddCatalog(ByVal NameCatalog As String, ByVal defListData As String) As Boolean
        NameCatalog = NameCatalog.Trim()
        If NameCatalog <> "" Then
            With RecordsCatalog
                ' IndexOf searches the whole list, so data entries are matched as well as names.
                Dim ind As Int32 = .IndexOf(NameCatalog)
                If ind = -1 Then
                    .Add(NameCatalog)
                    .Add(defListData)
                    Return True
                End If
            End With
        End If
        Return False
    End Function

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property RecordsCatalog() As List(Of String)
        Get
            ' Creates the list on first read, so this getter never returns Nothing; AddCatalog
            ' relies on this.
            If _recordsCatlog Is Nothing Then _recordsCatlog = New List(Of String)
            Return _recordsCatlog
        End Get
        Set(ByVal value As List(Of String))
            _recordsCatlog = value
        End Set
    End Property
End Class
