Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports obmevel.psm_knl
Imports obmevel.psm_knl.psm_Kernel
Imports Xunit

''' <summary>
''' The kernel's settings job: SETTINGS\psm_stt.xml in the work folder, code page 1251, read by
''' sys_Load_Settings through Settings.FromXmlString.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub Shipped_settings_file_loads_with_the_values_it_holds()
        ' The file name is appended directly, so the folder path from CreatePathSett must end in a
        ' separator.
        Dim fn As String = psm_function_system.CreatePathSett() & "psm_stt.xml"
        Dim xml As String = File.ReadAllText(fn, Encoding.GetEncoding(1251))

        ' The same XML is read twice, once directly and once through the kernel's loader, and both
        ' results must match the file.
        Dim direct As Settings = Settings.FromXmlString(xml)
        Dim loaded As Settings = psm_function_system.sys_Load_Settings("1")
        Assert.NotNull(direct)
        Assert.NotNull(loaded)

        Dim n As Integer = 0
        ' Every top-level element must have a Settings property of the same name. Elements with
        ' children, and List(Of Integer) or Dicts properties, are compared by their count of child
        ' elements, not by their text.
        For Each el As XElement In XDocument.Parse(xml).Root.Elements()
            Dim p = GetType(Settings).GetProperty(el.Name.LocalName)
            Assert.True(p IsNot Nothing, "no Settings property for <" & el.Name.LocalName & ">")
            Dim expected As Object = el.Value
            If el.HasElements Or p.PropertyType Is GetType(List(Of Integer)) Or p.PropertyType Is GetType(obmevel.Dicts) Then
                expected = el.Elements.Count
            End If
            Assert.Equal(expected, AsXmlText(p.GetValue(direct)))
            Assert.Equal(expected, AsXmlText(p.GetValue(loaded)))
            n += 1
        Next
        ' More than 100 matched elements shows the file did not load nearly empty.
        Assert.True(n > 100, "the shipped file holds " & n & " settings")

        ' what the kernel reads from them
        Assert.Equal(1251, loaded.GetCodePage())
        Assert.Equal("Россия (1251)", loaded.CodePage)
        Assert.Equal(-999.0, loaded.BAD_VAL)
        Assert.Equal("до 0.1 м.", loaded.Oforml_RND)
        Assert.Equal(System.Drawing.Color.White.ToArgb, loaded.FoneBackColor.ToArgb)
    End Sub

    ''' <summary>
    ''' A property value is turned into the form the file holds. Nothing becomes "", a collection
    ''' becomes its count, and Boolean, Double and Integer go through XmlConvert, so 0.5 gives "0.5"
    ''' whatever the current culture. Any other value uses ToString.
    ''' </summary>
    Private Shared Function AsXmlText(ByVal v As Object) As Object
        If v Is Nothing Then Return ""
        If TypeOf v Is ICollection Then Return CType(v, ICollection).Count
        If TypeOf v Is Boolean Then Return XmlConvert.ToString(CBool(v))
        If TypeOf v Is Double Then Return XmlConvert.ToString(CDbl(v))
        If TypeOf v Is Integer Then Return XmlConvert.ToString(CInt(v))
        Return v.ToString
    End Function
End Class
