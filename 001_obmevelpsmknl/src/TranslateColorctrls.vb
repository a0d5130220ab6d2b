' Translates Windows Forms control text through a dictionary stored in an XML file, and adds a
' property-grid converter that orders properties by attribute. INIT_DICT must run first to fill
' the shared Dict from the file or start it empty. psm_Translate uses a text as its own key; an
' unseen text is added with placeholders and the file is rewritten. ScanControls walks a control
' tree depth-first and hands each control to Control_Translate, which picks the text properties to
' replace by control type. PropertySort ranks properties through PropertyOrderPair by
' PropertyOrderAttribute order, then by name.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Serialization


Module Translate


    ''' <summary>
    ''' Nothing until INIT_DICT runs; until then psm_Translate fails inside its Try and returns the
    ''' key unchanged.
    ''' </summary>
    Public Dict As psm_Dict_Data

    Public Function fn() As String

        fn = obmevel.psm_knl.psm_function_system._sys_GetAppPathWork(True) + "\RESOURCES\dict.xml"
    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object; each value array holds one string per
    ''' language index, starting from index 1.
    ''' </summary>
    Public Function psm_Translate(ByVal key As String)

        Try

            Dim langIndx = psm_Global.psm_Vars.LangIndex


            If Dict.dict.ContainsKey(key) Then
                ' Index 0 returns the key itself and other indexes shift down by one, e.g.
                ' LangIndex 3 reads element 2, "Ukr_val" for a fresh entry; an index past the
                ' array ends in the Catch.
                If (langIndx = 0) Then Return key Else Return Dict.dict.Item(key)(langIndx - 1)
            Else


                Dim Arr = {"Eng_Val", "Litva_Val", "Ukr_val", "De_Val"}
                Dict.dict.Add(key, Arr)
                ' Each unseen text rewrites the whole file, so a form with five new texts writes
                ' it five times.
                Save()
                ' The key is already saved here with a placeholder for each language; this call
                ' returns the key itself.
                Return key

            End If


        Catch ex As Exception

        End Try

        ' Reached after any exception in the Try, such as Dict still being Nothing or an
        ' out-of-range language index.
        Return key

    End Function


    Sub Save()

        '<Init>
        Dim writer As XmlSerializer = New XmlSerializer(GetType(psm_Dict_Data))
        Dim sb As New StringBuilder
        Dim sw As New StringWriter(sb, System.Globalization.CultureInfo.InvariantCulture)

        ' Outside the Try, so a serialization exception reaches the caller; only the file write is
        ' guarded.
        writer.Serialize(sw, obmevel.psm_knl.Translate.Dict)

        Try
            ' A failed write is ignored: Dict in memory keeps its new entries while the file does
            ' not.
            IO.File.WriteAllText(obmevel.psm_knl.Translate.fn, sb.ToString)

        Catch ex As Exception

        End Try

        '</Init>

    End Sub

    ''' <summary>
    ''' Returns Nothing on any failure, such as a missing file or malformed XML, leaving the
    ''' fallback to INIT_DICT.
    ''' </summary>
    Public Function Load() As psm_Dict_Data
        Dim rdr As String
        Try

            rdr = IO.File.ReadAllText(obmevel.psm_knl.Translate.fn)

            '<Init>
            Dim reader As XmlSerializer = New XmlSerializer(GetType(psm_Dict_Data))

            Dim sr = New IO.StringReader(rdr)

            ' получаем объект из файла 
            Load = reader.Deserialize(sr)


            '</Init>

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    Public Sub INIT_DICT()

        '<Init>
        Dict = Load()
        ' A new psm_Dict_Data has neither backing field set, so dict reads Nothing and the next
        ' check always assigns an empty dictionary.
        If Dict Is Nothing Then
            Dict = New psm_Dict_Data
            If Dict.dict Is Nothing Then Dict.dict = New Dictionary(Of String, String())
        End If

        '</Init>

    End Sub


    ''' <summary>
    ''' Обходим  все  контролы на текущей форме и переводим 
    ''' </summary>
    Public Sub ScanControls(par As Object)

        ' par is late-bound, so any object with HasChildren and Controls works; each child is
        ' translated before its own children, and children of a NO_TRANSLATE control are still
        ' visited.
        If par.HasChildren Then
            For Each _cnt As Control In par.Controls
                Control_Translate(_cnt)
                ScanControls(_cnt)
            Next
        End If


    End Sub

    ''' <summary>
    ''' Переводим текст для реконизируемых контролов 
    ''' </summary>
    Public Sub Control_Translate(cnt As Object)

        ' cnt must be a Control or the cast throws; any Tag whose ToString gives NO_TRANSLATE opts
        ' the control out.
        If CType(cnt, Control).Tag IsNot Nothing Then
            If (CType(cnt, Control).Tag.ToString = "NO_TRANSLATE") Then Exit Sub
        End If


        ' TabControls
        If TypeOf cnt Is TabControl Then
            Dim tct As TabControl = CType(cnt, TabControl)
            For Each tp As TabPage In tct.TabPages
                tp.Text = psm_Translate(tp.Text)
            Next
            tct = Nothing
            Exit Sub
        End If

        ' labels
        If TypeOf cnt Is Label AndAlso Not TypeOf cnt Is LinkLabel Then
            Dim lbl As Label = CType(cnt, Label)
            lbl.Text = psm_Translate(lbl.Text)
            lbl = Nothing
            Exit Sub
        End If

        ' checkbox
        If TypeOf cnt Is CheckBox Then
            Dim chk As CheckBox = CType(cnt, CheckBox)
            chk.Text = psm_Translate(chk.Text)
            chk = Nothing
            Exit Sub
        End If

        'Button 
        If TypeOf cnt Is Button Then
            Dim btn As Button = CType(cnt, Button)
            btn.Text = psm_Translate(btn.Text)
            btn = Nothing
            Exit Sub
        End If


        'TextBox 
        If TypeOf cnt Is TextBox Then
            Exit Sub
        End If

        'LinkLabel 
        If TypeOf cnt Is LinkLabel Then
            Exit Sub
        End If

        'GroupBox 
        If TypeOf cnt Is GroupBox Then
            Dim gr As GroupBox = CType(cnt, GroupBox)
            gr.Text = psm_Translate(gr.Text)
            gr = Nothing
            Exit Sub
        End If

        'Status Strip
        If TypeOf cnt Is StatusStrip Then
            Dim sss As StatusStrip = CType(cnt, StatusStrip)

            sss = Nothing
            Exit Sub
        End If

        'progress 
        If TypeOf cnt Is ProgressBar Then
            Exit Sub
        End If

        ' ToolStrips
        If TypeOf cnt Is ToolStrip Then
            ' An exception ends the walk over the remaining items and is dropped.
            Try

                Dim tSpb As ToolStrip = CType(cnt, ToolStrip)
                For Each Btn As Object In tSpb.Items
                    ' The four item tests don't overlap, so each item changes at most once; split
                    ' buttons get their tooltip and the text of their first-level menu items only.
                    If TypeOf Btn Is ToolStripSplitButton Then
                        Dim tsiButton As ToolStripSplitButton = CType(Btn, ToolStripSplitButton)
                        tsiButton.ToolTipText = psm_Translate(tsiButton.ToolTipText)

                        For Each miMenuItem As Object In tsiButton.DropDownItems
                            If TypeOf miMenuItem Is ToolStripMenuItem Then
                                Dim tsmiMenuItem As ToolStripMenuItem = CType(miMenuItem, ToolStripMenuItem)
                                miMenuItem.Text = psm_Translate(tsmiMenuItem.Text)
                                tsmiMenuItem = Nothing
                            End If
                        Next
                    End If

                    If TypeOf Btn Is ToolStripButton Then
                        Dim tsbButton As ToolStripButton = CType(Btn, ToolStripButton)
                        tsbButton.ToolTipText = psm_Translate(tsbButton.ToolTipText)
                        tsbButton = Nothing
                    End If

                    If TypeOf Btn Is ToolStripTextBox Then
                        Dim tsbButton As ToolStripTextBox = CType(Btn, ToolStripTextBox)
                        tsbButton.ToolTipText = psm_Translate(tsbButton.ToolTipText)
                        ' Whatever the box holds when scanned becomes a lookup key, and it is
                        ' added to the dictionary if new.
                        tsbButton.Text = psm_Translate(tsbButton.Text)
                        tsbButton = Nothing
                    End If

                    If TypeOf Btn Is ToolStripLabel Then
                        Dim tsbButton As ToolStripLabel = CType(Btn, ToolStripLabel)
                        tsbButton.ToolTipText = psm_Translate(tsbButton.ToolTipText)
                        tsbButton = Nothing
                    End If

                Next
            Catch ex As Exception

            End Try


            Exit Sub
        End If

        'ListBox
        If TypeOf cnt Is ListBox Then

            Exit Sub
        End If

        'TreeView
        If TypeOf cnt Is TreeView Then

            Exit Sub
        End If

        'ComboBox
        If TypeOf cnt Is ComboBox Then

            Exit Sub
        End If


        ' radio
        If TypeOf cnt Is RadioButton Then
            Dim btn As RadioButton = CType(cnt, RadioButton)
            btn.Text = psm_Translate(btn.Text)
            btn = Nothing
            Exit Sub
        End If

        ' ToolStripMenuItem
        If TypeOf cnt Is ToolStripMenuItem Then
            Exit Sub
        End If
        If TypeOf cnt Is ContextMenuStrip Then

        End If


    End Sub

End Module


''' <summary>
''' Stored in XML as an Elements list of Element items, each with Key and Other; one of the two
''' fields below holds the data at a time, and the properties convert between them.
''' </summary>
<Serializable()>
Public Class psm_Dict_Data

    Private _dict As Dictionary(Of String, String())
    Private _elements As List(Of KeyValueElement)

    ''' <summary>
    ''' XmlSerializer cannot write a Dictionary, so it is ignored here and SerializableDictionary
    ''' stands in for it.
    ''' </summary>
    <XmlIgnore>
    Public Property dict As Dictionary(Of String, String())
        Get
            ' Entries read from the file become the dictionary on first use.
            If _dict Is Nothing AndAlso _elements IsNot Nothing Then
                _dict = _elements.ToDictionary(Function(x) x.Key, Function(x) x.Other)
                _elements = Nothing
            End If
            Return _dict
        End Get
        Set
            _dict = Value
            _elements = Nothing
        End Set
    End Property

    <XmlArray(ElementName:="Elements")>
    <XmlArrayItem(ElementName:="Element")>
    Public Property SerializableDictionary As List(Of KeyValueElement)
        Get
            ' Before dict exists, the reader fills one held list that dict is later built from.
            ' Otherwise each read builds a new list, so changes to that list do not reach dict.
            If _dict Is Nothing Then
                If _elements Is Nothing Then _elements = New List(Of KeyValueElement)
                Return _elements
            End If
            ' The new elements share the dictionary's arrays rather than copies, so editing the
            ' contents of an element's Other changes dict.
            Return _dict.Select(Function(x) New KeyValueElement() With {.Key = x.Key, .Other = x.Value}).ToList()
        End Get
        Set
            ' Duplicate keys in the list make ToDictionary throw.
            dict = Value.ToDictionary(Function(x) x.Key, Function(x) x.Other)
        End Set
    End Property


End Class

' Тип элемента  словаря 
<Serializable()>
Public Class KeyValueElement

    Public Property Key As String



    ''' <summary>
    ''' Read by psm_Translate at index LangIndex - 1.
    ''' </summary>
    Public Property Other As String()
End Class


''' <summary>
''' Lets a property grid expand an object and list its properties in PropertyOrderAttribute order.
''' </summary>
Public Class PropertySort
    Inherits ExpandableObjectConverter

    Public Overrides Function GetPropertiesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overrides Function GetProperties(ByVal context As ITypeDescriptorContext, _
    ByVal value As Object, ByVal attributes() As Attribute) As PropertyDescriptorCollection
        Dim pdc As PropertyDescriptorCollection = TypeDescriptor.GetProperties(value, attributes)
        Dim orderPairs As New ArrayList

        Dim prop As PropertyDescriptor
        ' Properties without the attribute rank as 0, before positive orders: A(2), B(none), C(1)
        ' list as B, C, A.
        For Each prop In pdc
            Dim attr As Attribute = prop.Attributes(GetType(PropertyOrderAttribute))
            If Not attr Is Nothing Then
                Dim poa As PropertyOrderAttribute = attr
                orderPairs.Add(New PropertyOrderPair(prop.Name, poa.Order))
            Else
                orderPairs.Add(New PropertyOrderPair(prop.Name, 0))
            End If
        Next
        orderPairs.Sort()

        Dim propertyNames As New ArrayList
        Dim pair As PropertyOrderPair
        For Each pair In orderPairs
            propertyNames.Add(pair.Name)
        Next

        ' Every name in pdc is in the list, so Sort follows the ranking exactly.
        Return pdc.Sort(DirectCast(propertyNames.ToArray(GetType(String)), String()))
    End Function
End Class

<AttributeUsage(AttributeTargets.Property)> _
Public Class PropertyOrderAttribute
    Inherits Attribute
    Private _order As Integer
    Public Sub New(ByVal order As Integer)
        _order = order
    End Sub

    Public ReadOnly Property Order() As Integer
        Get
            Return _order
        End Get
    End Property
End Class

Public Class PropertyOrderPair
    Implements IComparable

    Private _order As Integer
    Private _name As String

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public Sub New(ByVal name As String, ByVal order As Integer)
        _order = order
        _name = name
    End Sub

    ''' <summary>
    ''' Sorts ascending by order, breaking ties with culture-sensitive String.Compare on names; obj
    ''' must be a PropertyOrderPair or DirectCast throws.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim otherOrder As Integer = (DirectCast(obj, PropertyOrderPair))._order
        If otherOrder = _order Then
            Dim otherName As String = (DirectCast(obj, PropertyOrderPair))._name
            Return String.Compare(_name, otherName)
        ElseIf otherOrder > _order Then
            Return -1
        Else
            Return 1
        End If
    End Function
End Class
