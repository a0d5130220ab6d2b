' Keeps per-user usage statistics: a user name, a tag and one EveDay record per day of use, each
' holding a time stamp and 100 event counters. SetEveDay appends a record when IsNextDAY judges
' the last one to be from an earlier day, then stamps the last record with the current time.
' GetLastDay returns that record, creating one when the array is missing or empty. Save serializes
' the object with XmlSerializer and writes it in code page 1251 to the user's statistics folder,
' falling back to the application work path.
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports System.Globalization
Imports obmevel.psm_knl.psm_function_system

Namespace userStat
    <System.Serializable>
    Public Class UserStatistic
        Private _tag As String

        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                _tag = value
            End Set
        End Property

        Private _UserName As String

        Public Property UserName As String
            Get
                Return _UserName
            End Get
            Set(value As String)
                _UserName = value
            End Set
        End Property

        ''' <summary>
        ''' One element per day in order of use; the last element is the current day.
        ''' </summary>
        Private _DataEvent As EveDay()

        Public Property DataEvent As EveDay()
            Get
                Return _DataEvent
            End Get
            Set(value As EveDay())
                _DataEvent = value
            End Set
        End Property

        Public Function GetLastDay() As EveDay
            Try
                ' A missing array throws NullReferenceException and an empty one throws
                ' IndexOutOfRangeException. Either is caught and replaced by a single record dated
                ' now.
                Return _DataEvent(_DataEvent.Length - 1)
            Catch ex As Exception
                ReDim Me._DataEvent(0)
                Me._DataEvent(0) = New EveDay

                Me._DataEvent(0).EveData = Now
                Return _DataEvent(0)
            End Try
        End Function

        Public Sub SaveDataVersion()
            Dim path As String = psm_knl.psm_Global.psm_Vars.psmSettings.GET_PATH_CURRENT_USER_FOR_STAT & "\psm_version.txt"
            Try
                File.WriteAllText(path, psm_sys.DATA_MAKE, System.Text.Encoding.GetEncoding(1251))
            Catch ex As Exception
            End Try
        End Sub

        Public Sub Save()
            Dim path As String = psm_knl.psm_Global.psm_Vars.psmSettings.GET_PATH_CURRENT_USER_FOR_STAT & "\psm_stat.xml"
            Try
                ' If the write fails, for example because the folder is missing, the same text is
                ' written to the work path instead. A second failure is swallowed.
                File.WriteAllText(path, _ToxmlString, System.Text.Encoding.GetEncoding(1251))
            Catch ex As Exception
                path = _sys_GetAppPathWork(True) & "\psm_stat.xml"
                Try
                    File.WriteAllText(path, _ToxmlString, System.Text.Encoding.GetEncoding(1251))
                Catch exE As Exception
                End Try
            End Try
        End Sub

        Public Sub SetEveDay()
            If _DataEvent Is Nothing Then
                ReDim Me._DataEvent(0)
                DataEvent(0) = New EveDay
            Else
                Try
                    If IsNextDAY(_DataEvent(_DataEvent.Length - 1).EveData) Then
                        ' Grows the array by one. With three records the upper bound becomes 3,
                        ' giving four, and Preserve keeps the existing ones.
                        ReDim Preserve _DataEvent(_DataEvent.Length)
                        _DataEvent(_DataEvent.Length - 1) = New EveDay
                    End If
                Catch ex As Exception
                    ' An empty array makes the index -1 above throw, and it is reset here to one
                    ' record.
                    ReDim Me._DataEvent(0)
                    DataEvent(0) = New EveDay
                End Try
            End If
            ' Runs on every path, so repeated calls on the same day only move the last record's
            ' time forward.
            _DataEvent(_DataEvent.Length - 1).EveData = Now
        End Sub

        ''' <summary>
        ''' Month and day are compared first. The year is checked when the current month is
        ''' the same as or earlier than the month of dt.
        ''' </summary>
        Public Function IsNextDAY(ByVal dt As DateTime) As Boolean
            Dim res As Boolean
            Dim _dt As Date = Now
            If _dt.Month = dt.Month Then
                ' In the same month, a later day, or the same day in a later year, counts as a new
                ' day.
                res = (_dt.Day > dt.Day) OrElse (_dt.Year > dt.Year)
            ElseIf _dt.Month > dt.Month Then
                ' A later month counts as a new day without checking the year.
                res = True
            Else
                ' When the current month is earlier than dt's month, only a later year gives True;
                ' otherwise res keeps its default False.
                If _dt.Year > dt.Year Then
                    res = True
                End If
            End If
            Return res
        End Function

        Protected Function _ToxmlString() As String
            ' XmlSerializer writes the public properties Tag, UserName and DataEvent, and for each
            ' EveDay its EveData and Counts.
            Dim s As New XmlSerializer(GetType(UserStatistic))
            Dim ms As StringBuilder = New StringBuilder()
            Dim tw As TextWriter = New StringWriter(ms, CultureInfo.InvariantCulture)

            s.Serialize(tw, Me)

            Return ms.ToString
        End Function

    End Class

    <System.Serializable>
    Public Class EveDay
        Private _Time As DateTime
        ''' <summary>
        ''' One counter per event code, indexed by the code itself.
        ''' </summary>
        Private _Counts As Integer()

        ''' <summary>
        ''' Sums every counter; with the array built by New, that totals codes 0 to 99.
        ''' </summary>
        Public Function GetCountAllEvent() As Integer
            Dim c As Integer = 0
            For i As Integer = 0 To _Counts.Length - 1
                c = c + _Counts(i)
            Next
            Return c
        End Function

        ''' <summary>
        ''' code must lie within the array, 0 to 99 for a record built by New; any other code throws
        ''' IndexOutOfRangeException, as AddEve does.
        ''' </summary>
        Public Function GetCountCodeEvent(ByVal code As Integer) As Integer
            Return _Counts(code)
        End Function

        Public Property EveData As DateTime
            Get
                Return _Time
            End Get
            Set(value As DateTime)
                _Time = value
            End Set
        End Property

        Public Property Counts As Integer()
            Get
                Return _Counts
            End Get
            Set(value As Integer())
                _Counts = value
            End Set
        End Property

        Public Sub New()
            ' Upper bound 99 gives 100 counters for codes 0 to 99, all starting at zero.
            _Counts = New Integer(99) {}

        End Sub

        Public Sub AddEve(ByVal codeCom As Integer)
            _Counts(codeCom) += 1
        End Sub

    End Class

End Namespace
