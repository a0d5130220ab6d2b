' Defines catalogs read from text records: sized items with a mass (psm_Vallevo), grouped by
' ColodCatalog, and named lists of pipe size strings (TrubCatalog), kept in the TrubCtalogs
' collection. ColodCatalog parses colon-separated lines into items and drops lines that fail to
' parse. TrubCtalogs fills itself from a psm_db in its constructor, reading global catalog 1, then
' 0, then 11. Each catalog is stored as alternating name and newline-separated entry records, and
' built-in lists are used when catalog 1 or 0 is empty or fails to load. Catalogs are then reached
' by index or by exact name.
Option Strict Off
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global
Imports System.Xml.Serialization

Namespace Sec_Clsses
    <Serializable()>
    Public Class psm_Vallevo
        Public Property GabaritCol As psm_Kernel.piket 'габарит в мм
        Public Property TypeCol As String
        ''' <summary>
        ''' Stays 0 when the constructor of ColodCatalog cannot read a mass from the line.
        ''' </summary>
        Public Property massa As Integer 'масса Кг.
        Sub New()
        End Sub

        ReadOnly Property F_V_VALLEVO() As Double
            Get
                ' Each of the three dimensions is divided by 1000 before multiplying, turning
                ' millimetres into metres, so the result is in cubic metres; for example 1000 by
                ' 800 with a third dimension of 2000 gives 1 * 0.8 * 2 = 1.6.
                Return (GabaritCol.x / 1000) * (GabaritCol.y / 1000) * (Me.GabaritCol.H1.H / 1000)
            End Get
        End Property
    End Class

    <Serializable()>
    Public Class TrubCatalog
        Private _Name As String
        ''' <summary>
        ''' Typed Object, but every assignment in this class stores a List(Of String); the Dias
        ''' property hands it out through an implicit conversion that Option Strict Off allows.
        ''' </summary>
        Private _Dias As Object

        Sub New()
            _Dias = New List(Of String)
        End Sub

        Sub New(ByVal newName As String, ByVal _Listdias As List(Of String))
            _Dias = New List(Of String)
            _Name = newName
            ' The caller's list object itself is kept, not a copy, so later changes to it show up
            ' in this catalog; the list made just above is discarded.
            _Dias = _Listdias
        End Sub
        Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Public Property Dias() As List(Of String)
            Get
                Return _Dias
            End Get
            Set(ByVal value As List(Of String))
                _Dias = value
            End Set
        End Property


    End Class

    <Serializable()>
    Public Class ColodCatalog
        Private _NameCatalog As String
        Private _Cols As List(Of psm_Vallevo)
        ''' <summary>
        ''' Element 0 of _data is skipped and each later line becomes one item. For the two named
        ''' TypeComm values a line reads type:x:y:height with an optional fifth mass field, so
        ''' "A:1000:800:600:150" gives x 1000, y 800, height 600 and mass 150; a missing or
        ''' non-numeric size field makes the outer Catch drop the line silently.
        ''' </summary>
        Sub New(ByVal newName As String, ByVal _data() As String, ByVal TypeComm As String)
            _Cols = New List(Of psm_Vallevo)
            _NameCatalog = newName

            For i As Integer = 1 To _data.Length - 1
                Try
                    Dim subdata As String = _data(i)
                    Dim col As New psm_Vallevo
                    Dim lin() As String = subdata.Split(":")
                    ' The type text is kept untrimmed, while the numeric fields are trimmed before
                    ' conversion.
                    col.TypeCol = lin(0)

                    If TypeComm = "Телефонная канализация" Or TypeComm = "Кабельная канализация" Then
                        col.GabaritCol = New psm_Kernel.piket(CInt(lin(1).Trim), CInt(lin(2).Trim), New descrH(CInt(lin(3).Trim)))

                        ' Mass is optional: a four-field line or a non-numeric value leaves massa
                        ' at 0 and the item is still added.
                        Try
                            col.massa = CInt(lin(4).Trim)
                        Catch ex As Exception

                        End Try

                    Else
                        ' Other types give one size, used for both x and y, as type:size:height. A
                        ' bad line here shows a message and the item is not added.
                        Try
                            col.GabaritCol = New psm_Kernel.piket(CInt(lin(1).Trim), CInt(lin(1).Trim), New descrH(CInt(lin(2).Trim)))
                        Catch ex As Exception
                            MsgBox("Ошибка 652: " & ex.Message & " len = " & lin.Length)
                            Continue For
                        End Try
                    End If

                    _Cols.Add(col)
                Catch ex As Exception

                End Try
            Next
        End Sub

        Public Overloads Property Colods() As List(Of psm_Vallevo)
            Get
                Return _Cols
            End Get
            Set(ByVal value As List(Of psm_Vallevo))
                _Cols = value
            End Set
        End Property

    End Class

    Public Class TrubCtalogs
        Inherits CollectionBase


        ''' <summary>
        ''' Order matters. CreateDefaultTrub_Catalogs clears the whole collection, so when catalog 0
        ''' has to be defaulted, the insulation catalogs added just before are put back in front.
        ''' Reservoir catalogs from index 11 are appended last and stay either way.
        ''' </summary>
        Sub New(ByVal DB As psm_db)

            ' Insulation catalogs come first, from global catalog 1 or from the built-in set when
            ' that catalog is empty or loading throws; a null DB throws inside the loader and so
            ' also lands on the built-in set.
            If Load_TrubsCatalog_From_psmDB(DB, 1) = False Then CreateDefaultTrub_IZO_Catalogs()
            ' Snapshot of the current contents, needed because the default path below clears the
            ' whole collection.
            Dim izo As New List(Of TrubCatalog)
            For Each c As TrubCatalog In List
                izo.Add(c)
            Next
            ' Entries a failed load added before throwing are wiped too, since the default path
            ' clears everything before the snapshot is reinserted at indexes 0 upward in its
            ' original order.
            If Load_TrubsCatalog_From_psmDB(DB, 0) = False Then
                CreateDefaultTrub_Catalogs()
                For k As Integer = 0 To izo.Count - 1
                    Insert(k, izo(k))
                Next
            End If

            ' Its Boolean result is ignored, so a missing or empty catalog 11 simply adds nothing.
            psm_database_Laod_Reservuar(DB, 11)


        End Sub

        ''' <summary>
        ''' Even indexes hold catalog names and the following odd index holds that catalog's entries
        ''' separated by line feeds. For records {"A", "x" + LF + LF + "y", "B"} the loop runs for i
        ''' = 1 only, giving catalog A with entries x and y; a trailing name without data is
        ''' ignored. Returns False for a null db, a missing or empty catalog, or any exception;
        ''' catalogs added before an exception stay.
        ''' </summary>
        Public Function psm_database_Laod_Reservuar(db As psm_db, indexGlobalCatalog As Integer) As Boolean
            Try
                If db Is Nothing Then Return False
                If db.GetListGlobalCatalogs(indexGlobalCatalog) Is Nothing Then Return False
                Dim obj As psm_dbCatalog = db.GetListGlobalCatalogs(indexGlobalCatalog)
                If obj.RecordsCatalog.Count = 0 Then Return False
                Dim ld As Integer

                ld = obj.RecordsCatalog.Count - 1

                For i = 1 To ld Step 2
                    Dim Listdias As List(Of String) = New List(Of String)
                    Dim s As String = obj.RecordsCatalog(i)

                    Dim words As String() = s.Split(vbLf)
                    For j As Integer = 0 To words.Count - 1
                        ' Only whitespace-only entries are dropped; kept entries are not trimmed,
                        ' so surrounding spaces or a carriage return stay part of the string.
                        If words(j).Trim <> "" Then Listdias.Add(words(j))
                    Next

                    Add(New TrubCatalog(obj.RecordsCatalog(i - 1), Listdias))
                Next

                obj = Nothing
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same record layout and parsing as psm_database_Laod_Reservuar, but without the null
        ''' checks: a null DB or a missing catalog throws inside the Try and gives False.
        ''' </summary>
        Function Load_TrubsCatalog_From_psmDB(DB As psm_db, indexGlobalCatalog As Integer) As Boolean
            Try
                Dim GlobCAt As psm_dbCatalog = DB.GetListGlobalCatalogs(indexGlobalCatalog)

                If GlobCAt.RecordsCatalog.Count = 0 Then Return False
                Dim ld As Integer

                ld = GlobCAt.RecordsCatalog.Count - 1
                For i = 1 To ld Step 2
                    Dim Listdias As List(Of String) = New List(Of String)
                    Dim s As String = GlobCAt.RecordsCatalog(i)

                    Dim words As String() = s.Split(vbLf)
                    For j As Integer = 0 To words.Count - 1
                        If words(j).Trim <> "" Then Listdias.Add(words(j))
                    Next


                    Add(New TrubCatalog(GlobCAt.RecordsCatalog(i - 1), Listdias))
                Next

                GlobCAt = Nothing
                Return True

            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Clear removes every catalog already present, which is why the constructor reinserts the
        ''' insulation catalogs after calling this.
        ''' </summary>
        Private Sub CreateDefaultTrub_Catalogs()
            Me.Clear()

            Dim DESEPT_DIAS() As String = {"325х6", "426х7", "530х8", "630х8", "820х10", "920х12", "1020х14", "1220х14"}

            Dim DEFULT_DIAS() As String = {"57х3.5", "76х4", "89х4", "108х4", "133х4", "159х4.5", "219х5", "273х5", "325х6", "426х7", "530х7", "630х8"}
            Dim DEFULT_DIAS_TRUB_CHUG() As String = {"100", "150", "200", "250", "300", "350", "400", "500", "600", "700", "800", "900", "1000"}

            Dim zpObj As sValues = New sValues(DESEPT_DIAS)
            Add(New TrubCatalog("Ст.тр.(ГОСТ 10704-91) {фут}", zpObj.List))

            zpObj = New sValues(DEFULT_DIAS)

            Add(New TrubCatalog("Ст.тр.(ГОСТ 10704-91)", zpObj.List))
            zpObj = New sValues(DEFULT_DIAS_TRUB_CHUG)
            Add(New TrubCatalog("Тр.чуг.(ТУ 1461-037-50254094-2008)", zpObj.List))

        End Sub

        ''' <summary>
        ''' Also clears first. Each entry is two numbers joined by a colon, stored as one string.
        ''' </summary>
        Private Sub CreateDefaultTrub_IZO_Catalogs()
            Me.Clear()
            Dim arr() As String
            arr = {"45:125", "57:125", "76:140", "89:160", "108:180", "133:225", "159:250", "219:315", "273:400", "325:450", "426:560", "530:710", "630:800", "720:900", "820:1000", "920:1100", "1020:1200", "1220:1425", "1420:1600"}

            Dim zpObj As sValues = New sValues(arr)
            Add(New TrubCatalog("Ст.тр.ППУ", zpObj.List))

            arr = {"57:157", "76:176", "89:249", "108:268", "133:293", "159:319", "219:379", "273:463", "325:515", "426:616", "530:740", "630:810", "720:900", "820:1000", "920:1100", "1020:1200", "1220:1420", "1420:1620"}
            zpObj = New sValues(arr)
            Add(New TrubCatalog("Ст.тр.МВ,а/ц.корка", zpObj.List))

            arr = {"57:197", "76:197", "89:229", "108:248", "133:273", "159:299", "219:359", "273:433", "325:485", "426:586", "530:710", "630:810", "720:900", "820:1000", "920:1100", "1020:1200", "1220:1420", "1420:1620"}
            zpObj = New sValues(arr)
            Add(New TrubCatalog("Ст.тр.МВ,оцинковка", zpObj.List))
            '===============================Касафлекс=========================
            arr = {"55:110", "66:125", "86:140", "109:160", "143:200"}
            Add(New TrubCatalog("Касафлекс", New sValues(arr).List))

            '=========================Изопрофлекс================================

            arr = {"50:90", "63:100", "75:110", "90:110", "90:125", "110:145", "140:180", "160:200"}
            Add(New TrubCatalog("Изопрофлекс", New sValues(arr).List))
            '=========================Изопрофлекс-115А================================
            arr = {"50:100", "63:110", "75:125", "90:145", "110:160", "125:180", "140:200", "160:225"}

            Add(New TrubCatalog("Изопрофлекс-115А", New sValues(arr).List))
        End Sub
        ''' <summary>
        ''' Copies the array element by element into a new list, keeping order.
        ''' </summary>
        Private Function SetListFromArray(ByVal ar() As String) As List(Of String)
            Dim lst As List(Of String) = New List(Of String)
            For i As Integer = 0 To ar.Length - 1
                lst.Add(ar(i))
            Next
            Return lst

        End Function

        Public Function dialogInfo() As CustomCollection
            Return New CustomCollection(Count, "", False, "")
        End Function
        ''' <summary>
        ''' On Error Resume Next makes any failure of the add silent, so a caller cannot tell
        ''' whether the item went in.
        ''' </summary>
        Public Sub Add(ByVal item As TrubCatalog)
            On Error Resume Next
            List.Add(item)
        End Sub
        Public Sub Insert(ByVal index As Integer, ByVal val As TrubCatalog)
            ' Unlike Add, an index outside 0 to Count throws here.
            List.Insert(index, val)
        End Sub

        Public Sub Remove(ByVal Index As Integer)
            ' Valid indexes are 0 to Count - 1; anything else throws before the list is touched.
            If (Index > (Count - 1)) Or (Index < 0) Then Throw New ArgumentOutOfRangeException("Индекс вне диапазона")

            List.RemoveAt(Index)
        End Sub
        Default Public Property Item(ByVal index As Integer) As TrubCatalog
            Get
                ' A bad index does not throw in the getter: the error is skipped and Nothing is
                ' returned. The setter has no such guard.
                On Error Resume Next
                Return CType(List(index), TrubCatalog)
            End Get
            Set(ByVal value As TrubCatalog)
                List(index) = value
            End Set
        End Property
        Public Function FindByName(ByVal _Name As String) As TrubCatalog
            ' The range variable is named TrubCatalog but is typed Object, so Name is resolved
            ' late-bound under Option Strict Off.
            Dim objItem As IEnumerable(Of Object) = From TrubCatalog In Me Where TrubCatalog.Name = _Name
            Try
                ' Returns the first catalog in collection order whose name is exactly equal; when
                ' none matches, ElementAt throws and Nothing is returned.
                Return objItem.ElementAt(0)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

    End Class

End Namespace
