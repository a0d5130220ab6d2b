' Holds profile communication items in a serializable CollectionBase. Add, Insert and Item are
' typed, but the queries walk the items as Object and use late binding. Items can be ordered by
' profile X and then grouped by neighbour distance. They can be filtered by an X interval, by a
' menu criterion or by a similarity-settings string, and looked up by ID or by X position. The
' collection also round-trips through XML. Both selection methods set Selected on the items they
' return as a side effect, and SelectedReset clears the flag across the collection.
Imports System.Text
Imports System.IO
Imports System.Xml.Serialization
Imports System.Globalization
Imports obmevel.psm_knl.psm_User

Namespace psm_Kernel
    <Serializable()>
    Public Class Communics
        Inherits CollectionBase

        ''' <summary>
        ''' Copies the items into a plain list and sorts ascending by ProfPos.x. OrderBy is stable,
        ''' so items with equal X keep their collection order. GroupeComms expects input sorted this
        ''' way.
        ''' </summary>
        Public Function SortXPos() As List(Of Communic)
            Dim lst_communics As New List(Of Communic)
            For Each comm As Communic In Me
                lst_communics.Add(comm)
            Next
            Return lst_communics.OrderBy(Function(n) n.ProfPos.x).ToList
        End Function
        ''' <summary>
        ''' Splits an X-sorted list into runs where each neighbour is closer than len*k. Example:
        ''' len=10, k=0.5 gives a threshold of 5. For X 0,3,10,12 the result is [0,3] and [10,12]. A
        ''' gap of exactly 5 starts a new group because the test is strict. An empty input skips the
        ''' loop and returns an empty list.
        ''' </summary>
        Public Shared Function GroupeComms(sort As List(Of Communic), len As Double, k As Double) As List(Of List(Of Communic))
            Dim lst_ret = New List(Of List(Of Communic))
            If sort.Count = 1 Then
                Dim l = New List(Of Communic)
                l.Add(sort(0))
                lst_ret.Add(l)
            Else
                Dim l = New List(Of Communic)
                For i As Integer = 0 To sort.Count - 2
                    ' A new group is seeded with the current item only when the previous group was
                    ' just closed.
                    If l.Count = 0 Then l.Add(sort(i))
                    If sort(i + 1).ProfPos.x - sort(i).ProfPos.x < len * k Then
                        l.Add(sort(i + 1))
                    Else
                        lst_ret.Add(l)
                        l = New List(Of Communic)
                        ' A lone last item after a gap would never be seeded by the loop, so it is
                        ' added here. For X 0,10 the result is [0] and [10].
                        If i = sort.Count - 2 Then
                            l.Add(sort(i + 1))
                        End If
                    End If
                Next
                If l.Count > 0 Then lst_ret.Add(l)
            End If
            Return lst_ret
        End Function

        ''' <summary>
        ''' The checks are joined with Or, not OrElse, so all four are evaluated for every item. An
        ''' item is kept if x1 or x2 falls in its own axis interval, or if its axis x or base x
        ''' falls in the p1 span.
        ''' </summary>
        Public Function GetTrubsInInterval_X1_X2(x1 As Double, x2 As Double) As List(Of Object)
            Dim lst_trubs = From itm As Object In Me
            ' p1 gets a second point at x2 through Add, and its InIntervalX is then used to test
            ' the item's axis ends.
            Dim p1 = New piket(x1, 0)
            p1.Add(New piket(x2, 0))
            Return lst_trubs.ToList.FindAll(Function(itm) itm.AXE.InIntervalX(x1) Or itm.AXE.InIntervalX(x2) Or p1.InIntervalX(itm.AXE.x) Or p1.InIntervalX(itm.AXE.base.x))
        End Function
        ''' <summary>
        ''' Applies one filter picked by the menu name against the reference item t. An unmatched
        ''' name leaves every item in the list, so all of them get marked selected.
        ''' </summary>
        Public Function SelectSpecial(name As String, t As Communic) As List(Of Object)
            Dim lst_communics As List(Of Object) = (From itm As Object In Me).ToList
            If name = "MENU_SELECT_SPEC_D_MAX" Then lst_communics = lst_communics.FindAll(Function(x) x.GetProjectDia > t.GetProjectDia(False))
            If name = "MENU_SELECT_SPEC_D_MIN" Then lst_communics = lst_communics.FindAll(Function(x) x.GetProjectDia < t.GetProjectDia(False))
            If name = "MENU_SELECT_SPEC_PIK_H" Then lst_communics = lst_communics.FindAll(Function(x) x.MaxH > t.MaxH)
            If name = "MENU_SELECT_SPEC_PIK_L" Then lst_communics = lst_communics.FindAll(Function(x) x.MinH < t.MinH)
            If name = "MENU_SELECT_SPEC_ZAL_H" Then lst_communics = lst_communics.FindAll(Function(x) x.MinZal < t.MinZal)
            If name = "MENU_SELECT_SPEC_ZAL_L" Then lst_communics = lst_communics.FindAll(Function(x) x.MaxZal > t.MaxZaL)
            If name = "MENU_SELECT_SPEC_LEN_L" Then lst_communics = lst_communics.FindAll(Function(x) x.Dist < t.Dist(False))
            If name = "MENU_SELECT_SPEC_LEN_H" Then lst_communics = lst_communics.FindAll(Function(x) x.Dist > t.Dist(False))
            If name = "MENU_SELECT_SPEC_COL_D" Then
                lst_communics = lst_communics.FindAll(Function(x) x.dtColLeft IsNot Nothing)
                ' Items without dtColLeft are dropped in the line above first, so the cDia
                ' comparison here never dereferences Nothing.
                lst_communics = lst_communics.FindAll(Function(x) x.dtColLeft.cDia = t.dtColLeft.cDia)
            End If
            If name = "MENU_SELECT_SPEC_FUT_A" Then lst_communics = lst_communics.FindAll(Function(x) ISPRFUT(x))
            If name = "MENU_SELECT_SPEC_OBO_A" Then lst_communics = lst_communics.FindAll(Function(x) ISPROBOYMA(x))
            ' t is cleared first, but if t passes its own filter the loop below marks it selected
            ' again.
            t.Selected = False
            If lst_communics IsNot Nothing Then
                For Each itm As Communic In lst_communics
                    itm.Selected = True
                Next
                Return lst_communics.FindAll(Function(x) x.Selected)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Each character of the settings string switches on one criterion when it is "1". Indexes
        ''' up to 12 are read, hence the 13-character minimum. The filters are cumulative, so each
        ''' FindAll narrows the previous result. Matching items are only set Selected; others are
        ''' not cleared.
        ''' </summary>
        Public Function SelectSimilar(t As Communic) As List(Of Object)
            Dim r = psm_Global.psm_Vars.psmSettings.ParamsSimilar.Trim
            If r.Length < 13 Then
                psm_Msg_Box("Нужно настроить параметры подобия", MsgBoxStyle.OkOnly, "ПС Профиль")
                Return Nothing
            End If
            Dim lst_communics As List(Of Object) = (From itm As Object In Me).ToList
            ' For types other than heating networks, diameter, sw and material are compared
            ' directly. Heating networks compare through the section object from GetSecObj
            ' instead.
            If t.MyTrassa.TypeComm <> "Теплосеть" Then
                If r(0) = "1" Then lst_communics = lst_communics.FindAll(Function(x) x.GetProjectDia = t.GetProjectDia(False))
                If r(1) = "1" Then lst_communics = lst_communics.FindAll(Function(x) x.sw = t.sw)
                If r(2) = "1" Then lst_communics = lst_communics.FindAll(Function(x) x.Mater = t.Mater)
            Else
                Dim s = t.GetSecObj
                If s IsNot Nothing Then
                    ' Items lacking a section object are removed before any filter dereferences
                    ' GetSecObj.
                    lst_communics = lst_communics.FindAll(Function(x) x.GetSecObj IsNot Nothing)
                    If r(0) = "1" Then lst_communics = lst_communics.FindAll(Function(x) x.GetProjectDia = t.GetProjectDia(False))
                    If r(2) = "1" Then lst_communics = lst_communics.FindAll(Function(x) x.GetSecObj.GetNainMaterialCatalogName = s.GetNainMaterialCatalogName)
                End If
            End If
            ' Slopes are compared as strings in the configured display format, so values that
            ' round to the same text count as equal.
            If r(4) = "1" Then
                Dim u As String = Format(t.func_Uklon, psm_Global.psm_Vars.psmSettings.format_uklon)
                lst_communics = lst_communics.FindAll(Function(x) Format(x.func_Uklon, psm_Global.psm_Vars.psmSettings.format_uklon) = u)
            End If
            If r(5) = "1" Then
                If t.MyTrassa.TypeComm = "Теплосеть" Then
                    Dim s = t.GetSecObj
                    If s IsNot Nothing Then
                        lst_communics = lst_communics.FindAll(Function(x) x.GetSecObj IsNot Nothing)
                        ' Because of the null filter just above, uTCount is only read from items
                        ' that have a section object.
                        lst_communics = lst_communics.FindAll(Function(x) x.GetSecObj.uTCount = t.GetSecObj.uTCount)
                    End If
                Else
                    ' Low-current routes compare the total cable-tube count; other routes compare
                    ' GetTrbCount.
                    If t.MyTrassa.isSlabotochka Then
                        lst_communics = lst_communics.FindAll(Function(x) x.tel_Count_trub_ALL = t.tel_Count_trub_ALL)
                    Else
                        lst_communics = lst_communics.FindAll(Function(x) x.GetTrbCount = t.GetTrbCount)
                    End If
                End If
            End If
            If t.MyTrassa.TypeComm <> "Теплосеть" Then
                If t.prFut IsNot Nothing Then
                    ' Casing criteria (6 to 9) apply only when t has a casing with positive GetDF.
                    ' Once that holds, items without such a casing are excluded whether or not any
                    ' of those flags is set.
                    If t.prFut.GetDF > 0 Then
                        lst_communics = lst_communics.FindAll(Function(x) x.prFut IsNot Nothing)
                        lst_communics = lst_communics.FindAll(Function(x) x.prFut.GetDF > 0)
                        If r(6) = "1" Then lst_communics = lst_communics.FindAll(Function(x) x.prFut.GetDF = t.prFut.GetDF)
                        If r(7) = "1" Then lst_communics = lst_communics.FindAll(Function(x) x.prFut.futMater = t.prFut.futMater)
                        If r(8) = "1" Then lst_communics = lst_communics.FindAll(Function(x) x.prFut.LY = t.prFut.LY And x.prFut.RY = t.prFut.RY)
                        If r(9) = "1" Then
                            If t.MyTrassa.TypeComm = "Газопровод" Then
                                If t.TrbControl IsNot Nothing Then
                                    ' AndAlso guards the null TrbControl before ShowObj is read.
                                    ' The check applies only to gas pipelines where t has a
                                    ' control element.
                                    lst_communics = lst_communics.FindAll(Function(x) x.TrbControl IsNot Nothing AndAlso x.TrbControl.ShowObj = t.TrbControl.ShowObj)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            If t.MyTrassa.TypeComm <> "Теплосеть" Then
                If t.prOboyma IsNot Nothing Then
                    ' When t has a casing frame, items without one are excluded even if flag 10 is
                    ' off.
                    lst_communics = lst_communics.FindAll(Function(x) x.prOboyma IsNot Nothing)
                    If r(10) = "1" Then lst_communics = lst_communics.FindAll(Function(x) x.prOboyma.ObSize.x = t.prOboyma.ObSize.x And x.prOboyma.ObSize.y = t.prOboyma.ObSize.y)
                End If
            End If
            If t.MyTrassa.TypeComm = "Теплосеть" Then
                Dim s = t.GetSecObj
                If s IsNot Nothing Then
                    lst_communics = lst_communics.FindAll(Function(x) x.GetSecObj IsNot Nothing)
                    lst_communics = lst_communics.FindAll(Function(x) x.GetSecObj.Log_AnyKanal IsNot Nothing)
                    ' Flag 11 matches the channel on either its Log_KanOp or its Log_KanZap value,
                    ' not necessarily both.
                    If r(11) = "1" Then lst_communics = lst_communics.FindAll(Function(x) x.GetSecObj.Log_KanOp = s.Log_KanOp Or
                                                                                           x.GetSecObj.Log_KanZap = s.Log_KanZap)
                End If
            End If
            If t.MyTrassa.TypeComm = "Теплосеть" Then
                Dim s = t.GetSecObj
                If s IsNot Nothing Then
                    lst_communics = lst_communics.FindAll(Function(x) x.GetSecObj IsNot Nothing)
                    If r(12) = "1" Then lst_communics = lst_communics.FindAll(Function(x) x.GetSecObj.Osnovanie.h = s.Osnovanie.h And
                                                                                           x.GetSecObj.Osnovanie.hmonolit = s.Osnovanie.hmonolit And
                                                                                           x.GetSecObj.Osnovanie.hCh = s.Osnovanie.hCh And
                                                                                           x.GetSecObj.Osnovanie.hpesok = s.Osnovanie.hpesok)
                End If
            Else
                ' For non-heating types, flag 12 compares the bedding and base values directly
                ' instead of the four base-layer heights.
                If r(12) = "1" Then lst_communics = lst_communics.FindAll(Function(x) x.Podsypka = t.Podsypka And x.Osnovanie = t.Osnovanie)
            End If
            If lst_communics IsNot Nothing Then
                For Each itm As Communic In lst_communics
                    itm.Selected = True
                Next
                Return lst_communics
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns the first item whose AXE.x times k equals x, both rounded to 4 decimals.
        ''' Example: AXE.x=12.5 with k=2 matches x=25.00003. When nothing matches, ElementAt(0)
        ''' throws, and the catch turns that into Nothing.
        ''' </summary>
        Public Function FindByXpos(x As Double, k As Double) As Communic
            Dim wd As IEnumerable(Of Object)
            wd = (From Communic As Object In Me Where Math.Round(Communic.AXE.x * k, 4) = Math.Round(x, 4))
            Try
                Return wd.ElementAt(0)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        Public Function dialogInfo() As CustomCollection
            Return New CustomCollection(Count, "cmm")
        End Function

        Public Sub SelectedReset()
            For i As Integer = 0 To Me.Count - 1
                Me.Item(i).Selected = False
            Next
        End Sub

        ''' <summary>
        ''' On Error Resume Next makes any failure of List.Add silent, so the item is simply not
        ''' added.
        ''' </summary>
        Public Sub Add(item As Communic)
            On Error Resume Next
            Me.List.Add(item)
        End Sub
        Public Sub Insert(index As Integer, val As Communic)
            Me.List.Insert(index, val)
        End Sub

        ''' <summary>
        ''' Out-of-range indexes are rejected before RemoveAt, with a Russian message passed as the
        ''' exception argument.
        ''' </summary>
        Public Sub Remove(Index As Integer)
            If Index > Count - 1 Or Index < 0 Then Throw New ArgumentOutOfRangeException("Индекс вне диапазона")
            List.RemoveAt(Index)
        End Sub

        Default Public Property Item(index As Integer) As Communic
            Get
                ' With On Error Resume Next, a failing read such as a bad index returns Nothing
                ' instead of throwing.
                On Error Resume Next
                Return List(index)
            End Get
            Set(value As Communic)
                List(index) = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the first item whose AXE.ID equals h_ID, or Nothing if there is none.
        ''' </summary>
        Public Function FindByHandelID(h_ID As String) As Communic
            Dim wd As IEnumerable(Of Object)
            wd = (From Communic As Object In Me Where Communic.AXE.ID = h_ID)
            Try
                Return wd.ElementAt(0)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Searches first in the requested mode. If a non-project search finds nothing, it retries
        ''' in project mode. X must match exactly. In non-project calls, including after that
        ''' fallback, the first X match is returned. Project calls also require HZ.H to equal
        ''' ProfPos.H1.H.
        ''' </summary>
        Public Function FindByHandelIDs_ByX(h_ID As String, isProj As Boolean, TrassaSeftID As String, ProfPosX As Double, HZ As descrH) As Communic
            Dim ms = FindByHandelIDs(h_ID, isProj, TrassaSeftID)
            If ms Is Nothing Then
                If isProj = False Then
                    ms = FindByHandelIDs(h_ID, True, TrassaSeftID)
                End If
            End If
            If ms IsNot Nothing Then
                For Each msk As Communic In ms
                    If msk IsNot Nothing Then
                        If ProfPosX = msk.ProfPos.x Then
                            If isProj = False Then Return msk
                            ' And does not short-circuit, but it only tests the two references for
                            ' Nothing here. The .H values are read inside, after both are known to
                            ' be set.
                            If msk.ProfPos.H1 IsNot Nothing And HZ IsNot Nothing Then
                                If HZ.H = msk.ProfPos.H1.H Then Return msk
                            End If
                        End If
                    End If
                Next
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Returns a new Communics of the matches, or Nothing when there are none or a late-bound
        ''' access throws. Items marked autoFutlar are always excluded, and so are IDs equal to
        ''' TrassaSeftID.
        ''' </summary>
        Public Function FindByHandelIDs(h_ID As String, isProj As Boolean, TrassaSeftID As String) As Communics
            Dim wd As IEnumerable(Of Object)
            If isProj Then
                ' The filter runs in two stages because And evaluates both sides. Items with a
                ' null myTrassa are removed first, so the next query can read myTrassa.AXE.ID.
                wd = (From Communic As Object In Me Where Communic.myTrassa IsNot Nothing And Not Communic.autoFutlar)
                Dim lst_Communics As New Communics
                Try
                    For Each fnd In wd.ToArray
                        lst_Communics.Add(fnd)
                    Next
                Catch ex As Exception
                    Return Nothing
                End Try
                wd = (From Communic As Object In lst_Communics Where Communic.myTrassa.AXE.ID = h_ID And Communic.myTrassa.AXE.ID <> TrassaSeftID)
                Try
                    Dim TrbFind = New Communics
                    For Each fnd In wd.ToList
                        TrbFind.Add(fnd)
                    Next
                    If TrbFind.Count = 0 Then Return Nothing
                    Return TrbFind
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                ' In non-project mode the item's own AXE.ID is compared, not its route's.
                wd = (From Communic As Object In Me Where Communic.AXE.ID = h_ID And Not Communic.autoFutlar And Communic.AXE.ID <> TrassaSeftID)
                Try
                    Dim TrbFind = New Communics
                    For Each fnd In wd.ToArray
                        TrbFind.Add(fnd)
                    Next
                    If TrbFind.Count = 0 Then Return Nothing
                    Return TrbFind
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        End Function
        Public Function XmlToString() As String
            Dim sr As New XmlSerializer(GetType(Communics))
            Dim _StringBuilder As New StringBuilder
            ' The invariant culture keeps the numbers written by the serializer independent of the
            ' machine's regional settings.
            Dim stringWriterB As New StringWriter(_StringBuilder, CultureInfo.InvariantCulture)
            sr.Serialize(stringWriterB, Me)
            Return _StringBuilder.ToString
        End Function
        Public Function Save(FileName As String) As Boolean
            Try
                ' Writes the XML in code page 1251, the Windows Cyrillic encoding. Any I/O or
                ' serialization error gives False instead of an exception.
                System.IO.File.WriteAllText(FileName, XmlToString, System.Text.Encoding.GetEncoding(1251))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Any deserialization failure yields Nothing, so callers must check the result before use.
        ''' </summary>
        Public Shared Function FromXmlString(ByVal xmlStr As String) As Communics
            Try
                Dim sr As New XmlSerializer(GetType(Communics))
                Dim _StringBuilder As New StringBuilder
                Dim stringReadB As New StringReader(xmlStr)
                Try
                    Return sr.Deserialize(stringReadB)
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
