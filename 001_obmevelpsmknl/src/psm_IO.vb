' Binary and compressed I/O helpers for survey points. GZipCompress turns a string into Base64
' GZip text and back. LoadPnt and WritePnt read and write one point record in the same field
' order: X, Y, first height, optional second height, optional length-prefixed ID. LoadAsPnt reads
' records that carry both optional fields until LoadPnt returns Nothing, and appends them to
' psm_Vars.mggtPiketsAll. A record reads back correctly only when the reader uses the same choice
' of optional fields as the writer.
Imports System.IO
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global
Imports System.IO.Compression
Imports System.Text

Public Class psm_IO
    ''' <summary>
    ''' Compress mode encodes s, GZips it and returns Base64; decompress mode reverses those steps,
    ''' so both directions need the same encoding.
    ''' </summary>
    Shared Function GZipCompress(s As String, mode As CompressionMode, encoding As System.Text.Encoding) As String

        If (mode = CompressionMode.Compress) Then
            Dim compressMS As New MemoryStream
            Dim cGZ As New GZipStream(compressMS, mode)
            '------------------------------------------------------------------
            Dim R As New MemoryStream(encoding.GetBytes(s))
            R.CopyTo(cGZ)
            ' Close flushes the final GZip block and footer into compressMS; ToArray still works
            ' on the closed MemoryStream.
            cGZ.Close()
            Return Convert.ToBase64String(compressMS.ToArray)
        Else
            Dim decompressMS As New MemoryStream
            Dim r As New MemoryStream(Convert.FromBase64String(s))
            Dim cGZ As New GZipStream(r, mode)
            cGZ.CopyTo(decompressMS)
            Return encoding.GetString(decompressMS.ToArray)
        End If

        '-------
    End Function

    Sub New()
        k = 0
    End Sub
    Private k As Integer
    ''' <summary>
    ''' Shell with Wait set to True blocks the caller until the started process exits.
    ''' </summary>
    Public Shared Sub PDF_OPEN(ByVal f As String)
        Shell(f, AppWinStyle.NormalFocus, True)
    End Sub

    Public Shared Sub LoadAsPnt(ByVal FileName As String, k As Integer)
        Dim fs As New FileStream(FileName, FileMode.OpenOrCreate, FileAccess.Read)
        Dim h As piket
        Dim br As New BinaryReader(fs)
        ' End of file and a malformed trailing record both come back from LoadPnt as Nothing,
        ' which ends the loop.
        Do
            h = LoadPnt(br, True, True, k)
            If h Is Nothing Then Exit Do
            psm_Vars.mggtPiketsAll.Add(h)
        Loop
        fs.Close()
    End Sub

    ''' <summary>
    ''' Reads one record. A missing second height stays Double.MinValue, and any read error, end of
    ''' stream included, returns Nothing instead of throwing.
    ''' </summary>
    Public Shared Function LoadPnt(br As BinaryReader, withH2 As Boolean, withID As Boolean, k As Integer) As piket
        LoadPnt = Nothing
        Try
            Dim X As Double = br.ReadDouble
            Dim Y As Double = br.ReadDouble
            Dim h1 As Double = br.ReadDouble
            Dim h2 As Double = Double.MinValue
            If withH2 Then h2 = br.ReadDouble

            Dim ID As String = ""
            If withID Then
                Dim L As Integer = br.ReadInt32()
                Dim byteID() As Byte = br.ReadBytes(L)
                ' Each ID byte is mapped to one character with Chr.
                For i As Integer = 0 To L - 1
                    ID &= Chr(byteID(i))
                Next
            End If
            Dim pnt As piket = Nothing
            If withH2 Then
                pnt = New piket(X, Y, New descrH(h1, "не определен"), New descrH(h2, "не определен"), Nothing, Nothing, "", False)
            Else
                pnt = New piket(X, Y, New descrH(h1, "не определен"), Nothing, Nothing, Nothing, "", False)
            End If
            pnt.ID = ID


            Return pnt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Sub WritePnt(BR As BinaryWriter, p As piket, withH2 As Boolean, WithID As String, withTrgOnly As Boolean)
        'DOUBLE		ПЛАНОВАЯ КООРДИНАТА ПИКЕТА ПО X;
        'DOUBLE		ПЛАНОВАЯ КООРДИНАТА ПИКЕТА ПО Y;
        'DOUBLE		ИЗМЕРЕННАЯ ОТМЕТКА ВЕРХНЕЙ ТОЧКИ КОММУНИКАЦИИ;
        BR.Write(p.x)
        BR.Write(p.y)
        ' If reading H1 throws, Double.MinValue is written instead, so the record keeps its fixed
        ' layout.
        Try
            BR.Write(p.H1.H)
        Catch ex As Exception
            BR.Write(Double.MinValue)
        End Try


        'DOUBLE		ИЗМЕРЕННАЯ ОТМЕТКА ЛОТКА;
        If withH2 Then
            Try
                BR.Write(p.H2.H)
            Catch ex As Exception
                BR.Write(Double.MinValue)
            End Try
        End If
        Try
            ' With withTrgOnly, ID_trg is written unless WithID is "-1". In that case no ID field
            ' follows, and the record must be read with withID False. Otherwise WithID itself is
            ' stored.
            If withTrgOnly Then
                If WithID <> "-1" Then
                    ' The prefix is the character count while LoadPnt reads that many bytes, so
                    ' the two agree when Encoding.Default gives one byte per character.
                    BR.Write(p.ID_trg.Length)
                    Dim Byt() As Byte = Encoding.Default.GetBytes(p.ID_trg)
                    BR.Write(Byt)
                End If
            Else
                BR.Write(WithID.Length)
                Dim Byt() As Byte = Encoding.Default.GetBytes(WithID)
                BR.Write(Byt)
            End If
        Catch ex As Exception
        End Try
    End Sub


End Class
