' Keeps the project's routes (Trassa) as a typed CollectionBase and builds well lists from them.
' GET_DATABASE_VALLEVO_ALL rebuilds the global psm_Vars.DataBaseVallevo from this collection's
' unlocked routes and links each well to its neighbouring pipes. SELECT_DATABASE_VALLEVO only
' filters that global list, so it depends on the rebuild having run. getBaseVallevo builds a
' separate list from the global PrTrasses through AddColAdd, keeping one well per number. The
' remaining members serialise the collection to compressed XML, reset route metadata, sum lengths
' and look routes up.
Imports psm_u_data
Imports System.ComponentModel
Imports obmevel.psm_knl.psm_Kernel

Namespace psm_Kernel
<Serializable()>
Public Class Trasses
    Inherits CollectionBase

    Public ActiveIndex As Integer = -1

    ''' <summary>
    ''' Set only by the Boolean constructor; dialogInfo uses it to choose its caption.
    ''' </summary>
    Private IsServer As Boolean 'Наличие функций работы с сервером
    ''' <summary>Добавление колодца в Базу Колодцев</summary>
    Public Sub AddColToDataBase(ByVal col As DataColdec)

        ' Wells numbered "!" never enter the base.
        If col.Col_Number = "!" Then Exit Sub

        ' Wells are keyed by number alone, so the first well met with a given number stays and
        ' later ones are dropped.
        Dim FindCol = psm_Global.psm_Vars.DataBaseVallevo.Find(Function(x) x.Col_Number = col.Col_Number) ' поиск по имени в базе Колодцев.
        If FindCol Is Nothing Then
            psm_Global.psm_Vars.DataBaseVallevo.Add(col)
        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>Получаем базовую коллекцию колодцев</summary>
    ''' <remarks>Используется при покрытии в СО</remarks>
    Public Sub GET_DATABASE_VALLEVO_ALL()

        ' The base is cleared and rebuilt on each call rather than appended to.
        If psm_Global.psm_Vars.DataBaseVallevo Is Nothing Then psm_Global.psm_Vars.DataBaseVallevo = New List(Of DataColdec)
        psm_Global.psm_Vars.DataBaseVallevo.Clear()

        ' Only routes whose peresLock is exactly "Нет" are collected.
        For Each trss As Trassa In Me

            'Разорванную трассу пропускаем
            If trss.peresLock <> "Нет" Then Continue For

            For Each trb As Communic In trss.Trubs

                ' Each pipe contributes its left well with links to itself and to the previous
                ' pipe, so a well shared by two consecutive pipes is linked and added once, from
                ' the later pipe.
                If trb.IsColVis(False) Then
                    trb.dtColLeft._RightTrb = trb
                    trb.dtColLeft._LeftTrb = trb.GetPrevTrb(1)
                    AddColToDataBase(trb.dtColLeft)
                End If
                ' Only the last pipe adds its right well, which no following pipe would add as a
                ' left well.
                If trb.IsLast Then
                    If trb.IsColVis(True) Then
                        trb.dtColRight._LeftTrb = trb
                        AddColToDataBase(trb.dtColRight)
                    End If
                End If

            Next

        Next

    End Sub

    Public Function SELECT_DATABASE_VALLEVO(ByVal TypeNetwork As String, isResh As Boolean,
                                            ByVal Magistral As Boolean) As List(Of DataColdec)

        ' Network type is matched case-sensitively against the well's own route.
        Dim res = psm_Global.psm_Vars.DataBaseVallevo.FindAll(Function(x) x.GetTrassa().TypeComm = TypeNetwork)

        ' isResh True and Magistral False keeps only is_RESH_DK wells, the opposite pair keeps
        ' only the others, and equal flags leave the list unfiltered.
        If isResh And Not Magistral Then res = res.FindAll(Function(x) x.is_RESH_DK())
        If Not isResh And Magistral Then res = res.FindAll(Function(x) Not x.is_RESH_DK())

        Return res

    End Function

    ''' <summary>Используется в getBaseVallevo</summary>
    Public Function AddColAdd(ByVal ColAdd As DataColdec, ByRef base As List(Of DataColdec),
                               ByVal ignoreName As String, ByVal ColType As Integer)

        ' Returns False when the well is missing, has a blank number, contains ignoreName or fails
        ' the ColType filter.
        If ColAdd Is Nothing Then Return False
        If ColAdd.Col_Number.Trim = "" Then Return False

        ' Matched against the upper-cased well number, so ignoreName must already be upper case,
        ' as getBaseVallevo passes it.
        If ignoreName <> "" Then
            If ColAdd.Col_Number.ToUpper.IndexOf(ignoreName) <> -1 Then Return False
        End If

        Dim is_resh = True
        ' ColType 0 accepts every well, 1 only is_RESH_DK wells, 2 only the others; any other
        ' value passes like 0.
        If ColType <> 0 Then
            If ColType = 1 Then is_resh = ColAdd.is_RESH_DK()
            If ColType = 2 Then is_resh = Not ColAdd.is_RESH_DK()
            If Not is_resh Then Return False
        End If

        ' A number already present in base is not added a second time.
        If base.Count > 0 Then
            Dim FindCol = base.Find(Function(x) x.Col_Number = ColAdd.Col_Number)
            If FindCol Is Nothing Then
                base.Add(ColAdd)
                Return True
            End If
        Else
            base.Add(ColAdd)
        End If

        Return is_resh

    End Function

    '### Получаем набор колодцев по типу трассы и типу колодцев ####
    Public Function getBaseVallevo(ByVal FilterTypeTrassa As String,
                                   ByVal FilterTypeColods As Integer,
                                   ByVal IgnoreName As String) As List(Of DataColdec)

        Dim res As New List(Of DataColdec)
        Dim ignoreUp = IgnoreName.ToUpper()

        ' Walks the global PrTrasses, not this collection, and ignores peresLock.
        For Each tr As Trassa In psm_Global.psm_Vars.PrTrasses

            ' Network type is compared case-insensitively here, unlike SELECT_DATABASE_VALLEVO.
            If tr.TypeComm.ToUpper <> FilterTypeTrassa.ToUpper Then Continue For

            Dim is_OK = True
            ' Type 2 also drops whole routes flagged Is_DP_Resh before their wells are read.
            If FilterTypeColods = 2 Then is_OK = Not tr.Is_DP_Resh
            If Not is_OK Then Continue For

            For Each trb As Communic In tr.Trubs

                Dim d_col As DataColdec = trb.GET_VALLEVO(False)
                Dim d_col_r As DataColdec = trb.GET_VALLEVO(True)

                ' Both ends of every pipe are offered; for pipes A (wells 1,2) and B (wells 2,3)
                ' the result is 1, 2, 3, because well 2 is rejected as a duplicate the second
                ' time.
                AddColAdd(d_col, res, ignoreUp, FilterTypeColods)
                AddColAdd(d_col_r, res, ignoreUp, FilterTypeColods)

            Next

        Next

        Return res

    End Function

    ''' <summary>
    ''' Clears publication and author data on every non-null route and saves each locally,
    ''' optionally deleting its published file first.
    ''' </summary>
    Public Sub RESET_TRASSES(ByVal WithDeteleFile As Boolean)

        For Each tr As Trassa In Me
            If tr Is Nothing Then Continue For
            Dim fn = tr.PublicFile
            If WithDeteleFile Then
                ' A failed delete is ignored so the reset still runs.
                Try
                    IO.File.Delete(fn)
                Catch ex As Exception
                End Try
            End If
            tr.PublicFile = ""
            tr.ZakName = ""
            tr.AutorName = "автор без имени "
            tr.AutoUpdate = "Не обновлять"

            ' A failed save is ignored and the loop moves on to the next route.
            Try
                tr.SaveLocal_MainData()
            Catch ex As Exception
            End Try

        Next
    End Sub


    ''' <summary>
    ''' Returns Nothing if serialisation fails for any reason, which To_ZIP and
    ''' Send_To_Loacal_Server treat as failure.
    ''' </summary>
    Public Function XmlToString_Trasses() As String
        Try
            Dim xmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(Trasses))
            Dim sb = New System.Text.StringBuilder()
            Dim tw As New IO.StringWriter(sb, System.Globalization.CultureInfo.InvariantCulture)
            xmlSerializer.Serialize(tw, Me)
            Return sb.ToString
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function To_ZIP() As String
        Dim res = XmlToString_Trasses()
        If Not res Is Nothing Then
            ' Code page 1251 is passed as the text encoding for compression.
            res = res.GZipCompress(IO.Compression.CompressionMode.Compress, System.Text.Encoding.GetEncoding(1251))
        End If
        Return res
    End Function

    ''' <summary>
    ''' Returns False when serialisation or writing fails, the latter with a message box; otherwise
    ''' reports whether the file now exists.
    ''' </summary>
    Public Function Send_To_Loacal_Server(ByVal fn As String) As Boolean
        Dim strzip = To_ZIP()
        If strzip Is Nothing Then Return False
        Try
            IO.File.WriteAllText(fn, strzip)
        Catch ex As Exception
            MsgBox("Ошибка 98." & ex.Message)
            Return False
        End Try
        Return IO.File.Exists(fn)
    End Function

    ''' <summary>
    ''' For types {"ВК", "", "ТС"} and unlocked routes only of type "ВК", returns {"ВК"}; empty
    ''' entries and locked routes are skipped.
    ''' </summary>
    Public Function AddTabs(ByRef types() As String) As HashSet(Of String)

        Dim typeSet As New HashSet(Of String)()
        For Each trass As Trassa In Me
            If trass.peresLock <> "Нет" Then Continue For

            For Each t In types
                If t = "" Then Continue For
                If trass.TypeComm = t Then
                    typeSet.Add(t)
                    Exit For
                End If
            Next

        Next
        Return typeSet
    End Function

    ''' <summary>
    ''' Holds the value of the last Get_LenAll call made with an empty type.
    ''' </summary>
    <DisplayName("Общая длина сетей, м.")>
    Public ReadOnly Property LEN_ALL As Double

    Public Function Get_LenAll(ByVal _TypeComm As String) As Double

        Dim len As Double = 0
        For i = 0 To Count - 1
            If Me.Item(i).TypeComm = _TypeComm Or _TypeComm = "" Then

                len = len + Me.Item(i).Get_Len_Full
            End If
        Next
        ' Only the all-types total is cached; a call for one type, e.g. "ВК", returns its length
        ' but leaves LEN_ALL unchanged.
        If _TypeComm = "" Then _LEN_ALL = len

        Return len

    End Function

    Public Function dialogInfo() As CustomCollection

        ' IsServer adds the "Сервер проектов" caption; otherwise the caption is empty.
        If IsServer Then
            Return New CustomCollection(Me.Count, "trs", False, "Сервер проектов")
        Else
            Return New CustomCollection(Me.Count, "trs", False, "")
        End If

    End Function

    Public Function ToList() As List(Of Trassa)

        Dim res As New List(Of Trassa)
        For Each item As Trassa In Me
            res.Add(item)
        Next

        Return res
    End Function

    Public Function FindById(ByVal id As String) As Trassa
        ' Routes without an AXE are skipped; when several match, the first in list order is
        ' returned, and no match gives Nothing.
        Dim query = From Trassa In Me Where Trassa.AXE IsNot Nothing AndAlso Trassa.AXE.ID = id
        Try
            Return query(0)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function FindByType(ByVal Type As String) As List(Of Trassa)

        Return Me.ToList().FindAll(Function(x) x.TypeComm = Type)

    End Function

    Public Function FindByName(ByVal Name As String) As Trassa
        Dim query = From Trassa In Me Where Trassa.SolutionName = Name
        Try
            Return query(0)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function FindByIndexPIKET(ByVal IndexPiket As String) As Trassa
        Dim query = From Trassa In Me Where Trassa.INDEX_PIK = IndexPiket
        Try
            Return query(0)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes only the first route without an AXE; callers must repeat the call to remove them
    ''' all.
    ''' </summary>
    Public Sub RemoveAxe_IsNothing()
        For i = 0 To Count - 1
            Dim itm As Trassa = Me.Item(i)
            If itm.AXE Is Nothing Then
                ' Leaving right after the removal matters because the loop bound was fixed before
                ' the list shrank.
                Me.Remove(i)
                Exit Sub
            End If
        Next

    End Sub

    Public Sub Add(item As Trassa)
        ' Any error from the underlying list is swallowed, so a failed add is silent.
        On Error Resume Next
        Me.List.Add(item)
    End Sub


    Public Sub Insert(ByVal index As Integer, val As Trassa)
        Me.List.Insert(index, val)
    End Sub

    Public Sub Remove(ByVal Index As Integer)
        ' Valid indices are 0 to Count - 1.
        If Index > Count - 1 Or Index < 0 Then
            Throw New System.ArgumentOutOfRangeException("Индекс вне диапазона")
        Else
            Me.List.RemoveAt(Index)
        End If
    End Sub

    Default Public Property Item(ByVal index As Integer) As Trassa
        Get
            ' Out-of-range indices, null entries and items that are not Trassa all return Nothing
            ' instead of throwing.
            Try
                If Not List.Item(index) Is Nothing Then
                    Return DirectCast(List.Item(index), Trassa)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal value As Trassa)
            ' A route put back in its own place leaves the list as it is, so a loop over the routes can save them.
            If List.Item(index) IsNot value Then List.Item(index) = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor; IsServer stays False.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal isserv As Boolean)
        IsServer = isserv
    End Sub

End Class
End Namespace
