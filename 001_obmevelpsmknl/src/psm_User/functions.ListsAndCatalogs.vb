' Shared helpers for the functions partial class fall into three groups. The first sorts piket
' arrays and ObjPoverh collections in place by x coordinate, with swap helpers. The second does
' plan geometry: the height range along a chain of pikets and a segment midpoint. The third fills
' string lists for selectors, either with fixed options or with entries read from the global
' database and the active route in psm_Vars. Loaders that take the list ByRef behave differently:
' some append, some clear first, and some replace the caller's reference outright. Many catalog
' loaders swallow exceptions, so bad data or missing catalogs yield an empty or partial list
' rather than an error.
Imports System.IO
Imports System.Text
Imports obmevel.psm_knl.psm_uni_Sec
Imports psm_sys
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.Sec_Clsses
Imports System.Windows.Forms

Namespace psm_User
    Partial Public Class functions
        ''' <summary>
        ''' Hoare-style quicksort of ln between First and Last inclusive, ascending by x. The pivot
        ''' is the middle element, read before any swap. Example x = [3,1,2]: pivot 1, swap
        ''' positions 0 and 1 giving [1,3,2], then recurse on 1..2 with pivot 3, giving [1,2,3]. The
        ''' sort is not stable, so equal x values may change relative order.
        ''' </summary>
        Public Shared Sub SortLineX(ByRef ln As arrPikets, ByVal First As Integer, ByVal Last As Integer)
            Dim low As Integer = First
            Dim high As Integer = Last
            Dim pivot As piket = ln((First + Last) \ 2)
            Do
                ' Strict comparisons stop both scans on elements equal to the pivot. This keeps
                ' the scans within First..Last and lets equal elements be split between both
                ' halves.
                While ln(low).x < pivot.x
                    low = low + 1
                End While

                While ln(high).x > pivot.x
                    high = high - 1
                End While

                ' Swapping only while the indices have not crossed leaves everything left of low
                ' no greater than the pivot and everything right of high no smaller.
                If low <= high Then
                    ' Обменять элементы
                    SwapPiket(ln(low), ln(high))

                    ' Переходим к следующим элементам
                    low = low + 1
                    high = high - 1
                End If
            Loop While low <= high

            ' Сортируем левую и правую части
            If First < high Then
                ' When the loop ends, high < low, so First..high and low..Last are disjoint ranges
                ' that still need sorting.
                SortLineX(ln, First, high)
            End If

            If low < Last Then
                SortLineX(ln, low, Last)
            End If
        End Sub
        ''' <summary>
        ''' Same partition scheme as SortLineX, keyed on ProfPos.x. Any exception, such as a Nothing
        ''' ProfPos or an item without a position, is swallowed, so the collection can be left
        ''' partly sorted without any signal to the caller.
        ''' </summary>
        Public Shared Sub SortPovX(ByRef ln As ObjPoverhs, ByVal First As Integer, ByVal Last As Integer)
            Dim low As Integer = First
            Dim high As Integer = Last
            Dim pivot As ObjPoverh = ln((First + Last) \ 2)
            Try
                Do
                    While ln(low).ProfPos.x < pivot.ProfPos.x
                        low = low + 1
                    End While

                    While ln(high).ProfPos.x > pivot.ProfPos.x
                        high = high - 1
                    End While

                    If low <= high Then
                        ' Обменять элементы
                        SwapPov(ln(low), ln(high))

                        ' Переходим к следующим элементам
                        low = low + 1
                        high = high - 1
                    End If
                Loop While low <= high

                ' Сортируем левую и правую части
                If First < high Then
                    SortPovX(ln, First, high)
                End If

                If low < Last Then
                    SortPovX(ln, low, Last)
                End If
            Catch ex As Exception

            End Try

        End Sub
        ''' <summary>
        ''' Reverses the direction of the segment Ln→base. Because Ln is ByRef, the caller's
        ''' variable ends up on the former base, whose base becomes a copy of the original start.
        ''' The copy is taken before Ln is reassigned, since after that line the original start is
        ''' no longer reachable through Ln.
        ''' </summary>
        Public Shared Sub InvertCoordLine(ByRef Ln As piket)
            Dim tmp As piket = Ln.Copy(True)
            Ln = Ln.base
            Ln.base = tmp
        End Sub
        ''' <summary>
        ''' The ByRef parameters write the exchange back into whatever the caller passed, including
        ''' array or collection elements. That is how the sorts reorder ln without returning
        ''' anything.
        ''' </summary>
        Private Shared Sub SwapPiket(ByRef p1 As piket, ByRef p2 As piket)
            Dim tmp As piket = p1
            p1 = p2
            p2 = tmp
        End Sub
        Private Shared Sub SwapPov(ByRef p1 As ObjPoverh, ByRef p2 As ObjPoverh)
            Dim tmp As ObjPoverh = p1
            p1 = p2
            p2 = tmp
        End Sub
        ''' <summary>
        ''' Public counterpart of the private swaps for Trassa references.
        ''' </summary>
        Public Shared Sub SwapTrs(ByRef t1 As Trassa, ByRef t2 As Trassa)
            Dim tmp As Trassa = t1
            t1 = t2
            t2 = tmp
        End Sub
        ''' <summary>
        ''' Enumerates the chain starting at p, summing segment lengths and tracking the min and max
        ''' H1.H over each node and its base. Example: start 10, one node at 12 with base at 9, so
        ''' hMin 9 and hMax 12. A pipe axis at 13 on the active route then raises hMax to 13.
        ''' </summary>
        Public Shared Function GetRangeGroundBlack(p As piket) As piket
            Dim hMax As Double = p.H1.H
            Dim hMin As Double = p.H1.H
            Dim len As Double = 0.0
            p.Reset()
            ' MoveNext's return value is not checked. The loop ends only when reading Current
            ' throws, and then the totals gathered so far are kept.
            Do
                p.MoveNext()
                Try
                    len += p.Current.Len(Nothing)
                    hMax = Math.Max(hMax, p.Current.H1.H)
                    hMin = Math.Min(hMin, p.Current.H1.H)
                    hMax = Math.Max(hMax, p.Current.base.H1.H)
                    hMin = Math.Min(hMin, p.Current.base.H1.H)
                Catch ex As Exception
                    Exit Do
                End Try
            Loop
            ' The active route's pipe axes can only raise hMax, never lower hMin. This part is
            ' outside any Try, so a Nothing ActiveTrassa makes the call throw.
            With psm_Vars.ActiveTrassa.Trubs
                For i As Integer = 0 To .Count - 1
                    hMax = Math.Max(hMax, .Item(i).AXE.H1.H)
                    hMax = Math.Max(hMax, .Item(i).AXE.base.H1.H)
                Next
            End With

            ' The result packs the total length into the second coordinate, with 0 in the first,
            ' and the range into the two height descriptors, both labelled "не определен".
            Return New piket(0, len, New descrH(hMin, "не определен"), New descrH(hMax, "не определен"), Nothing, Nothing, "", False)
        End Function

        ''' <summary>
        ''' Plan midpoint of p and p.base: the smaller coordinate plus half the distance equals the
        ''' average. Example: p (2,8) and base (6,4) give (4,6). Heights are left Nothing, and the
        ''' function returns Nothing if p or its base is missing.
        ''' </summary>
        Public Shared Function psm_Get_Center_Line(p As piket) As piket
            Try
                Dim xMin As Double = Math.Min(p.x, p.base.x)
                Dim yMin As Double = Math.Min(p.y, p.base.y)
                Dim xLen As Double = Math.Abs(p.x - p.base.x) / 2
                Dim yLen As Double = Math.Abs(p.y - p.base.y) / 2
                Return New piket(xMin + xLen, yMin + yLen, Nothing, Nothing, Nothing, Nothing, "", False)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        '****************************** <S_TASK_PS2_DATAEDIT_GUIDE> ****************************************

        Public Shared Sub LOAD_EU(Byref str As List(Of String))
            ' The fixed option loaders below append to the list without clearing it, so calling
            ' one twice duplicates its entries.
            str.Add("ПРОЦЕНТ")
            str.Add("Промилле")
            str.Add("Безразмерно")
        End Sub

        Public Shared Sub LOAD_OUT_OTM(Byref str As List(Of String))
            str.Add("Вывод отметки без линии")
            str.Add("Вывод отметки с линией")
        End Sub

        Public Shared Sub LOAD_MAS_SEC(ByRef str As List(Of String))
            ' Scales are plain text in "1:N" form, listed from largest to smallest.
            str.AddRange(New String() {"1:1", "1:10", "1:15", "1:20", "1:25", "1:40", "1:50", "1:75", "1:100"})
        End Sub

        Public Shared Sub LOAD_MODE_PIKET_OUT_LIST(ByRef str As List(Of String))
            str.Add("Только отметка трубы")
            str.Add("Отметка сооружения в приоритете")
            str.Add("Отметка трубы (отм. сооружения)")
        End Sub

        Public Shared Sub LOAD_TYPE_CONNECTS(ByRef str As List(Of String))
            ' Thirteen connection types, with the "(ничего)" placeholder first.
            str.Add("(ничего)")
            str.Add("Заглушка")
            str.Add("Цокольный ввод")
            str.Add("Тройник с выводом 45°")
            str.Add("Тройник параллельный")
            str.Add("Дождеприемный колодец")
            str.Add("Магистральный колодец")
            str.Add("Жироуловитель")
            str.Add("Здание")
            str.Add("Пескоуловитель")
            str.Add("Камера")
            str.Add("ЛОС")
            str.Add("КНС")
        End Sub

        Public Shared Sub LOAD_YESNO(ByRef str As List(Of String))
            str.Add("Да")
            str.Add("Нет")
        End Sub

        Public Shared Sub LOAD_METHOD_LENS(ByRef str As List(Of String))
            str.Add("По плану")
            str.Add("По трубе")
        End Sub

        Public Shared Sub LOAD_SUB_TYPE_OBJ(ByRef str As List(Of String))
            str.Add("Здание")
            str.Add("Котлован")
            str.Add("ШРП")
        End Sub

        Public Shared Sub LOAD_CODE_PAGE(ByRef str As List(Of String))
            ' LOC_RUS and LOC_LTV come from the imported kernel modules.
            str.Add(LOC_RUS)
            str.Add(LOC_LTV)
        End Sub

        ''' <summary>
        ''' Returns Nothing when there is no active route; otherwise returns a list, possibly empty.
        ''' A route qualifies when its axis's last base point coincides in plan with the first point
        ''' of the active route's axis. The active route itself is excluded by axis ID.
        ''' </summary>
        Public Shared Function GET_LIST_CONN_PIKET() As List(Of String)
            If psm_Vars.ActiveTrassa Is Nothing Then Return Nothing
            Dim start As piket = psm_Vars.ActiveTrassa.AXE
            Dim Lst As New List(Of String)
            For Each t As Trassa In psm_Vars.PrTrasses
                If t.AXE.ID <> psm_Vars.ActiveTrassa.AXE.ID Then
                    Dim tmp As piket = t.AXE.Lastbase
                    If tmp.PntEqual2D(start, 0, 0) Then
                        Dim len_ As Double = t.Get_Len_Full
                        ' Entries look like "[ 042.4 ] name" for a full length of 42.37.
                        Lst.Add("[ " & Format(len_, "000.0") & " ] " & t.SolutionName)
                    End If
                End If
            Next
            Return Lst
        End Function
        ''' <summary>
        ''' With no active route, the default message is appended to the caller's list. Otherwise
        ''' the caller's reference is replaced by the new list and its previous contents are
        ''' dropped. If routes exist but none connect, the result is only "(не выбрана)", without
        ''' the default message.
        ''' </summary>
        Public Shared Sub COMM_GET_CONNECT_LEN_LIST(ByRef str As List(Of String))
            Dim str_default As String = "Нет подключаемых трасс"
            Dim tmp As List(Of String) = GET_LIST_CONN_PIKET()
            If tmp Is Nothing Then
                str.Add(str_default)
            Else
                str = tmp
            End If
            ' The "not chosen" entry is always last, whichever branch ran.
            str.Add("(не выбрана)")
        End Sub


        Public Shared Sub LOAD_FORMAT_UKLON(ByRef str As List(Of String))
            ' .NET custom numeric formats: "#0.0#" shows one or two decimals, so 1.5 gives "1.5"
            ' and 1.256 gives "1.26".
            str.Add("#0")
            str.Add("#0.#")
            str.Add("#0.0#")
            str.Add("#0.00")
            str.Add("#0.000")
            str.Add("#0.0000")
            str.Add("#0.000#")
        End Sub

        Public Shared Sub LOAD_FORMAT_POS_V(ByRef str As List(Of String))
            str.Add("#0")
            str.Add("#0.0")
            str.Add("#0.00")
            str.Add("#0.000")
        End Sub

        Public Shared Sub LOAD_FORMAT_OTMETKA(ByRef str As List(Of String))
            ' Leading zeros force at least two integer digits, so "00.00#" turns 5.1 into "05.10"
            ' and 5.1234 into "05.123".
            str.Add("00.00")
            str.Add("00.000")
            str.Add("00.00#")
            str.Add("000.00")
            str.Add("000.000")
            str.Add("000.00#")
            str.Add("#0.00")
            str.Add("#0.000")
            str.Add("#0.00#")
        End Sub

        ''' <summary>
        ''' Clears str, then finds the line of the tee-branch subcatalog whose first field equals
        ''' the third field of otv.Dmain_troinik. That line's second field, stripped of spaces and
        ''' "T", is an integer range such as "3-5". The range expands to T3, T4, T5, and every
        ''' pre-insulated pipe entry whose third field is one of those codes is added. If no line
        ''' matches, str stays empty. Parse errors end the work silently, keeping whatever has
        ''' already been added.
        ''' </summary>
        Public Shared Sub LOAD_PPU_OTV_DIAMETRS(ByRef str As List(Of String), ByRef otv As Troinik_otvetvlenie)
            str.Clear()

            Dim dbCat As psm_dbCatalog = Get_DB_Catalog_ByName("КАТАЛОГИ ЭЛЕМЕНТОВ ПРЕДИЗОЛИРОВАННЫХ ТРУБОПРОВОДОВ")
            ' The catalog and subcatalog lookups run before the Try, so failures there reach the
            ' caller.
            Dim str_ As String = Get_DB_SubCatalog_ByName("Тройниковые ответвления (90-45)", dbCat.RecordsCatalog)
            Dim lines() As String = str_.Split(vbLf)
            Try
                Dim DNmain As String = otv.Dmain_troinik
                Dim DNM As String = DNmain.Split(":")(2).Trim
                Dim DtrubList As New List(Of String)
                LOAD_LIST_TRUB_DIAMETRS_BYCATOLOGNAME(DtrubList, "Ст.тр.ППУ", False)
                For i As Integer = 0 To lines.Length - 1
                    Dim dna As String = lines(i).Split(":")(0)
                    If dna.Trim.ToUpper = DNM.Trim.ToUpper Then
                        Dim str_DIAS As String = lines(i).Split(":")(1).Replace(" ", "").Replace("T", "")
                        Dim diasMass() As String = str_DIAS.Split("-")
                        Dim DNList As New List(Of String)
                        Dim Start As Integer = CInt(diasMass(0).Trim)
                        Dim Stop_ As Integer = CInt(diasMass(1).Trim)
                        For di As Integer = Start To Stop_
                            DNList.Add("T" & di.ToString)
                        Next

                        ' Output follows the order of the pipe list, not the order of the range.
                        For ig As Integer = 0 To DtrubList.Count - 1
                            For ic As Integer = 0 To DNList.Count - 1
                                Dim TDia As String = DtrubList.Item(ig).Split(":")(2).Trim
                                If TDia.ToUpper = DNList.Item(ic).Trim.ToUpper Then
                                    If DtrubList(ig).Trim <> "" Then
                                        str.Add(DtrubList(ig))
                                    End If
                                    ' Leaving the inner loop after the first code match adds each
                                    ' pipe entry at most once.
                                    Exit For
                                End If
                            Next
                        Next
                        ' Only the first matching subcatalog line is used.
                        Exit Sub
                    End If
                Next
            Catch ex As Exception
            End Try

        End Sub

        Public Shared Sub LOAD_POSMODE(ByRef str As List(Of String))
            str.Add("снизу")
            str.Add("сверху")
            str.Add("сверху вниз")
        End Sub

        ''' <summary>
        ''' A chamber always gets "Открытая" and a route flagged IsGNB gets "Закрытая". Everything
        ''' else, including a pipe with no route, defaults to "Открытая".
        ''' </summary>
        Public Shared Function type_prokladky_AutoSelect(ByRef trb As Communic) As String
            If trb.IsKamera Then Return "Открытая"
            Dim hdub As Boolean = False
            If trb.MyTrassa IsNot Nothing Then
                If trb.MyTrassa.IsGNB = True Then
                    Return "Закрытая"
                End If
            End If
            Return "Открытая"
        End Function
        ''' <summary>
        ''' Replaces the caller's reference with the group list rather than appending to it. Only
        ''' the first Used_Materials entry of the wanted network type is examined. If that entry
        ''' lacks the requested root catalog group, str is left unchanged.
        ''' </summary>
        Public Shared Sub LOAD_MATERIAL(ByRef str As List(Of String), Optional AsSec As Boolean = False)
            If AsSec Then
                If psm_Vars.GlobalDB_ IsNot Nothing Then
                    For Each um As Used_Materials In psm_Vars.GlobalDB_.UsedMaterials
                        If um.CommNameType = "Теплосеть" Then
                            Dim gr As GroupeMater = um.ListMaters.Find(Function(x As GroupeMater) x.RootDB = "КАТАЛОГИ ТРУБ В ИЗОЛЯЦИИ")
                            If gr IsNot Nothing Then str = gr.list
                            Exit Sub
                        End If
                    Next
                End If
            Else
                ' The active route's network type takes precedence over the selector's
                ' ActiveSelType.
                Dim ACT_TYPECOMM As String = psm_Vars.ActiveSelType
                If psm_Vars.ActiveTrassa IsNot Nothing Then
                    ACT_TYPECOMM = psm_Vars.ActiveTrassa.TypeComm
                End If
                If psm_Vars.GlobalDB_ IsNot Nothing Then
                    For Each um As Used_Materials In psm_Vars.GlobalDB_.UsedMaterials
                        If um.CommNameType = ACT_TYPECOMM Then
                            Dim gr As GroupeMater = um.ListMaters.Find(Function(x As GroupeMater) x.RootDB = "КАТАЛОГИ ТРУБ")
                            If gr IsNot Nothing Then str = gr.list
                            Exit Sub
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same replacement behaviour, but the network type is given explicitly and Nothing entries
        ''' are tolerated.
        ''' </summary>
        Public Shared Sub LOAD_MATERIAL(ByRef str As List(Of String), TypeComm As String)
            If psm_Vars.GlobalDB_ Is Nothing Then Exit Sub
            If psm_Vars.GlobalDB_.UsedMaterials Is Nothing Then Exit Sub
            If TypeComm = "Теплосеть" Then
                For Each um As Used_Materials In psm_Vars.GlobalDB_.UsedMaterials
                    If um IsNot Nothing Then
                        If um.CommNameType <> TypeComm Then Continue For
                        If um.ListMaters IsNot Nothing Then
                            Try
                                Dim gr As GroupeMater = um.ListMaters.Find(Function(x As GroupeMater) x.RootDB = "КАТАЛОГИ ТРУБ В ИЗОЛЯЦИИ")
                                str = gr.list
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                    ' The first "Теплосеть" entry (or a Nothing entry) ends the search; str is left
                    ' as it was if that entry or its list is Nothing.
                    Exit Sub
                Next
            Else
                ' Unlike the heat-network branch, this branch skips Nothing entries and entries
                ' whose ListMaters is Nothing, and keeps searching. The first matching entry that
                ' has a ListMaters ends the search, whether or not the group was found.
                For Each um As Used_Materials In psm_Vars.GlobalDB_.UsedMaterials
                    If um Is Nothing Then Continue For
                    If um.CommNameType = TypeComm Then
                        If um.ListMaters IsNot Nothing Then
                            Dim gr As GroupeMater = um.ListMaters.Find(Function(x As GroupeMater) x.RootDB = "КАТАЛОГИ ТРУБ")
                            If gr IsNot Nothing Then
                                str = gr.list
                            End If
                            Exit Sub
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Reads one material per line from psm_Materials.txt under the server profile root, using
        ''' code page 1251. A missing file is created empty and yields an empty list, and I/O errors
        ''' also yield an empty list.
        ''' </summary>
        Public Shared Function sys_Load_Materials_() As List(Of String)
            Dim str As New List(Of String)
            Dim path As String = psm_Vars.psmSettings.ROOT_PROFIL_SERVER & "\DATABASE\psm_Materials.txt"
            Try
                If Not FileIO.FileSystem.FileExists(path) Then
                    FileIO.FileSystem.WriteAllText(path, String.Empty, False, Encoding.GetEncoding(1251))
                Else
                    Dim lines() As String = File.ReadAllLines(path, Encoding.GetEncoding(1251))
                    For i As Integer = 0 To lines.Length - 1
                        str.Add(lines(i))
                    Next
                End If
            Catch ex As Exception

            End Try
            Return str
        End Function
        ''' <summary>
        ''' Without Log_Pov, the caller's list is replaced by the choices "1" to "6". With it, "2"
        ''' is appended to the existing contents.
        ''' </summary>
        Public Shared Sub LOAD_U_TCOUNT(ByRef str As List(Of String), sec As psm_Universal_Sec)
            If Not sec.Log_Pov Then
                str = (New sValues(New String() {"1", "2", "3", "4", "5", "6"})).List
            Else
                str.Add("2")
            End If
        End Sub
        ''' <summary>
        ''' RecordsCatalog holds alternating pairs: even indices are element names and the following
        ''' odd index is their body text. If NamePPUELE is not found, idx stays 0 and the first
        ''' record's body is searched. The returned value is the whole first body line whose second
        ''' field numerically equals the project diameter, for example a line whose second field is
        ''' " 100 " for diameter 100.
        ''' </summary>
        Public Shared Function AutoSelect_PPU_ELE_byName_Catalog(db As psm_db, indexGlobalCatalog As Integer, NamePPUELE As String, trb As Communic) As String
            Dim dia As Integer = trb.GetProjectDia(False)
            Try
                Dim CurrentPPUELECatalog As psm_dbCatalog = psm_Vars.GlobalDB_.GetListGlobalCatalogs(indexGlobalCatalog)
                Dim idx As Integer = 0
                Dim tmp As String = ""
                For i As Integer = 0 To CurrentPPUELECatalog.RecordsCatalog.Count - 1 Step 2
                    tmp = CurrentPPUELECatalog.RecordsCatalog(i)
                    If tmp = NamePPUELE Then
                        idx = i
                        Exit For
                    End If
                Next
                Dim str As String = CurrentPPUELECatalog.RecordsCatalog(idx + 1)
                Dim lines() As String = str.Split(vbLf)
                ' A line with no second field, or a non-numeric one, throws and makes the whole
                ' call return Nothing, even if a later line would have matched.
                For j As Integer = 0 To lines.Count - 1
                    Dim mDN As String = lines(j).Split(":")(1).Trim
                    If CDbl(mDN) = dia Then
                        AutoSelect_PPU_ELE_byName_Catalog = lines(j)
                        Exit Function
                    End If
                Next
                CurrentPPUELECatalog = Nothing
                AutoSelect_PPU_ELE_byName_Catalog = Nothing
            Catch ex As Exception
                AutoSelect_PPU_ELE_byName_Catalog = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Collects the names at the even indices of the alternating name/body pairs. The result is
        ''' created before the Try, so a failure returns the names gathered so far rather than
        ''' Nothing.
        ''' </summary>
        Public Shared Function Load_PPU_ELE_Names_Catalog_From_psmDB(db As psm_db, indexGlobalCatalog As Integer) As List(Of String)
            Load_PPU_ELE_Names_Catalog_From_psmDB = New List(Of String)

            Try
                Dim CurrentPPUELECatalog As psm_dbCatalog = psm_Vars.GlobalDB_.GetListGlobalCatalogs(indexGlobalCatalog)
                For i As Integer = 0 To CurrentPPUELECatalog.RecordsCatalog.Count - 1 Step 2
                    Load_PPU_ELE_Names_Catalog_From_psmDB.Add(CurrentPPUELECatalog.RecordsCatalog(i))
                Next
                CurrentPPUELECatalog = Nothing
            Catch ex As Exception
            End Try

        End Function

        ''' <summary>
        ''' Builds a new list, copying entries rather than taking over a catalog list. The list is
        ''' empty when there is no active route. Network types are compared case-insensitively, and
        ''' every matching Used_Materials entry contributes. With asFutlar, only entries containing
        ''' "{фут}" are kept.
        ''' </summary>
        Public Shared Function LOAD_LIST_TRUB_CATALOG_BYNAME(asFutlar As Boolean) As List(Of String)
            Dim str As New List(Of String)
            Try
                If psm_Vars.ActiveTrassa Is Nothing Then Return str
                For Each um As Used_Materials In psm_Vars.GlobalDB_.UsedMaterials
                    If um.CommNameType.ToUpper = psm_Vars.ActiveTrassa.TypeComm.ToUpper Then
                        Dim gr As GroupeMater = um.ListMaters.Find(Function(x As GroupeMater) x.RootDB = "КАТАЛОГИ ТРУБ")
                        If gr IsNot Nothing Then
                            If asFutlar Then
                                For Each gr_ As String In gr.list
                                    If gr_.IndexOf("{фут}") = -1 Then Continue For
                                    str.Add(gr_)
                                Next
                            Else
                                For Each gr_ As String In gr.list
                                    str.Add(gr_)
                                Next
                            End If

                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
            Return str
        End Function

        Public Shared Sub LOAD_LIST_TRUB_DIAMETRS_BYCATOLOGNAME(ByRef str As List(Of String), catName As String, Full As Boolean)
            str.Clear()
            Try
                ' Creates the pipe catalog collection on first use, so later lookups by name have
                ' something to search.
                If psm_Vars.GlobalDB_.TrbCatalogs Is Nothing Then psm_Vars.GlobalDB_.TrbCatalogs = New TrubCtalogs(psm_Vars.GlobalDB_)
                Dim TrubCatalogExist As TrubCatalog = psm_Vars.GlobalDB_.TrbCatalogs.FindByName(catName)

                If Full Then
                    ' With Full set, str is filled with the catalogue's entries as they are.
                    str.AddRange(TrubCatalogExist.Dias)
                Else
                    ' Each entry is trimmed and reduced to at most its first three ":"-separated
                    ' fields, each trimmed. For example, " A : B : C : D " becomes "A:B:C".
                    For Each dia As String In TrubCatalogExist.Dias
                        Dim mass() As String = dia.Trim.Split(":")
                        If mass.Length = 1 Then
                            str.Add(dia.Trim)
                        End If
                        If mass.Length = 2 Then
                            str.Add(mass(0).Trim & ":" & mass(1).Trim)
                        End If
                        If mass.Length >= 3 Then
                            str.Add(mass(0).Trim & ":" & mass(1).Trim & ":" & mass(2).Trim)
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Clears the list, then keeps only non-blank entries whose every ":"-separated field
        ''' passes psm_sys.IsNumeric. Each accepted entry is first shown in a message box that waits
        ''' for OK. A missing catalog or collection leaves the list empty.
        ''' </summary>
        Public Shared Sub LOAD_LIST_PARAMS_RESERVUAR(ByRef ParamList As List(Of String), catName As String)
            ParamList.Clear()
            Try
                Dim TrubCatalogExist As TrubCatalog = psm_Vars.GlobalDB_.TrbCatalogs.FindByName(catName)

                For Each comm As String In TrubCatalogExist.Dias
                    Dim strtmp As String = comm.Trim
                    If Not strtmp = "" Then
                        Try
                            Dim mOfp() As String = comm.Split(":")
                            Dim textIsNumeric As Boolean = True
                            For Each s As String In mOfp
                                If Not psm_sys.IsNumeric(s) Then
                                    textIsNumeric = False
                                    Exit For
                                End If
                            Next
                            If textIsNumeric Then
                                psm_function_system.psm_Msg_Box("Add params = " & comm, MsgBoxStyle.OkOnly, "ПС Профиль")
                                ParamList.Add(comm)
                            End If
                        Catch ex As Exception
                        End Try

                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Like the diameter loader, but fields are not trimmed and the collection is not created
        ''' on demand. Short entries are handled by catching index errors: "A:B:C:D" gives "A:B:C",
        ''' "A:B" gives "A:B", and "A" is added as it stands.
        ''' </summary>
        Public Shared Sub LOAD_LIST_TELEPHONE_VALLEVO(ByRef str As List(Of String), catName As String, Full As Boolean)
            str.Clear()
            Try
                Dim TrubCatalogExist As TrubCatalog = psm_Vars.GlobalDB_.TrbCatalogs.FindByName(catName)

                If Full Then
                    str.AddRange(TrubCatalogExist.Dias)
                Else
                    For i As Integer = 0 To TrubCatalogExist.Dias.Count - 1
                        Dim mass() As String = TrubCatalogExist.Dias(i).Split(":")
                        Try
                            str.Add(mass(0) & ":" & mass(1) & ":" & mass(2))
                        Catch ex As Exception
                            Try
                                str.Add(mass(0) & ":" & mass(1))
                            Catch ex1 As Exception
                                str.Add(TrubCatalogExist.Dias(i))
                            End Try
                        End Try

                    Next
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Class
End Namespace
