' Converts stored text back into route data: an XML string is deserialized into a Trasses
' collection, and a packed string is turned back into text through the string GZipCompress
' extension.
Option Strict Off
Option Explicit On
Imports System.Drawing.Design
Imports System.Xml.Serialization
Imports System.Text
Imports obmevel.psm_knl.sys_prFilter
Imports psm_u_data.StringExtension

Namespace psm_Kernel
Public Module TRS_FUNC
    Public Function XmlToTrasses(xmlstr As String) As Trasses
        Try
            Dim ser As New XmlSerializer(GetType(Trasses))
            Dim sb As New StringBuilder
            Dim reader As New IO.StringReader(xmlstr)
            XmlToTrasses = ser.Deserialize(reader)
        Catch ex As Exception
            ' Malformed or mismatched XML gives Nothing instead of an exception, so callers must
            ' check the result.
            XmlToTrasses = Nothing
        End Try
    End Function

    Public Function from_ZIP(zipstr As String) As String
        from_ZIP = Nothing
        If zipstr IsNot Nothing Then
            ' The call passes Decompress mode and the Windows-1251 code page to the extension; a
            ' Nothing input returns Nothing without calling it.
            from_ZIP = zipstr.GZipCompress(IO.Compression.CompressionMode.Decompress, Text.Encoding.GetEncoding(1251))
        Else
            Exit Function
        End If

    End Function
End Module
End Namespace
