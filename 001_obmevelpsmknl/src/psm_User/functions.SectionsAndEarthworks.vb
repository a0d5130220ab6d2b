' Shared helpers of the functions class for cross-sections, pipe geometry and works-volume
' reports. Sections are kept in two libraries, the project one (psm_Vars.psm_lib) and the template
' one (psm_Vars.psm_lib_remote). The add, copy and move commands first check the name with
' CanAddSec and then hand the section to COMM_SEC_POST, which appends it, rebuilds both tree roots
' and saves the library. The volume report sorts its rows by _NameCol with SortLineV, folds
' adjacent duplicates, and appends a total row summed with pos_V_plus. The rest computes arc radii
' from chord geometry, standard bend angles, maximum profile elevation and drawing-unit text
' width.
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.Math
Imports System.Xml.Serialization
Imports obmevel.psm_knl.Sec_Clsses
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_uni_Sec
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_pos_classes

Namespace psm_User
    Partial Public Class functions

        ''' <summary>
        ''' Text width comes from Graphics.MeasureString in the main form's gkfnt font, divided by
        ''' mas_Global to turn it into drawing units. With no main form, or if measuring throws, the
        ''' function returns its default of 0.
        ''' </summary>
        Public Shared Function GetLenText(ByVal c As Communic, ByVal gr As Graphics) As Double

            Dim strt As String = c.Profil_Comment(True, Nothing)
            If psm_acad_Global.Fmain_ IsNot Nothing Then
                Try
                    GetLenText = gr.MeasureString(strt, psm_acad_Global.Fmain_.gkfnt).Width / psm_acad_Global.Fmain_.mas_Global
                Catch ex As Exception
                End Try
            End If
        End Function
        ''' <summary>
        ''' Tries the standard angles in array order and accepts Ang when it lies within ±POS_ERR,
        ''' bounds included; the first match wins and its supplement 180 - std is returned. Example:
        ''' stds {90, 45}, POS_ERR 3, Ang 47 fails 87..93, matches 42..48 and returns 135. Returns 0
        ''' when nothing matches.
        ''' </summary>
        Public Shared Function Select_Standard_Otvod_(ByVal POS_ERR As Integer, ByVal Ang As Double, ByVal stds() As Integer) As Integer
            For i As Integer = 0 To stds.Length - 1
                If Ang >= stds(i) - POS_ERR And Ang <= stds(i) + POS_ERR Then
                    Return 180 - stds(i)
                End If
            Next
            Return 0
        End Function
        Public Shared Function PointInPolygone(ByVal poly As piket, ByVal p As piket) As Boolean


        End Function
        ''' <summary>
        ''' Перегружаем в Universal section
        ''' </summary>
        ''' <param name="xmlStr"></param>
        ''' <remarks></remarks>
        Public Shared Function FromXML_SEC(ByVal xmlStr As String) As psm_Universal_Sec
            ' Any failure, such as malformed XML, is swallowed, and the caller gets Nothing.
            Try
                Dim x As New XmlSerializer(GetType(psm_Universal_Sec))
                Dim f As New StringReader(xmlStr)

                ' Deserialize returns Object, which is converted implicitly to psm_Universal_Sec
                ' on return.
                Return x.Deserialize(f)
            Catch ex As Exception
            End Try

            Return Nothing
        End Function
        Public Shared Function ActiveTrassaE() As Trassa
            ' Returns the globally active route, or Nothing when none is set.
            If psm_Vars.ActiveTrassa Is Nothing Then
                Return Nothing
            End If

            If psm_acad_Global.Fmain_ IsNot Nothing Then

            End If

            Return psm_Vars.ActiveTrassa
        End Function
        Public Shared Function pos_Val_standart(ByVal val As Double) As Double
            ' Format produces a string using the format_posV pattern, and the implicit conversion
            ' back to Double rounds the value to that display precision. For example, with a
            ' pattern of "0.00", 1.236 becomes 1.24. Both directions use the current culture.
            Return Format(val, psm_Vars.psmSettings.format_posV)
        End Function
        ''' <summary>
        ''' складываем расчет линии в линию вывода
        ''' </summary>
        ''' <param name="VSource"></param>
        ''' <param name="VDest"></param>
        ''' <remarks></remarks>
        Public Shared Sub pos_V_plus(ByVal VSource As pos_VData, ByRef VDest As pos_VData)

            ' Each addend is rounded before it is added, so the destination holds the sum of
            ' rounded values, not the rounded sum.
            VDest._V_VG += pos_Val_standart(VSource.V_VG)
            VDest._V_ZP += pos_Val_standart(VSource.V_ZP)
        End Sub
        ''' <summary>
        ''' отчет по объемам работ по трассам (трассам проектирования)
        ''' </summary>
        ''' <param name="Trss"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function POS_CALC_V_COLODED_ALL(ByVal Trss As Trasses) As List(Of pos_VData)

            '-----------Объем колодцев
            If psm_Vars.psmSettings.POS_Tabl_Out = "Нет" Then Return Nothing

            Dim W_ As New List(Of pos_VData)
            Dim _km As Double = 0

            ' Analys becomes the totals row, appended after all the other rows.
            Dim Analys As New pos_VData(New Data_Kreplenie(_km, Nothing, Nothing, 0, 0))

            ' The range is built as the text "1,N", where N is PrTrasses.Count, and is then parsed
            ' back into the 0-based bounds 0..N-1, which are applied to Trss. With N = 3 the loop
            ' visits 0..2. With N = 0 the bounds are 0..-1 and the loop does not run.
            Dim s_between As String = "1," & psm_Vars.PrTrasses.Count.ToString
            Dim dt() As String = s_between.Split(",")
            Dim s_Start As Integer = 0
            Dim s_Finish As Integer = Trss.Count - 1
            Try
                s_Start = CInt(dt(0)) - 1
                s_Finish = CInt(dt(1)) - 1

            Catch ex As Exception
                ' If parsing fails, the list is returned without a totals row.
                Return W_
            End Try

            For i As Integer = s_Start To s_Finish

                Dim trs As Trassa = Trss.Item(i)
                If trs IsNot Nothing Then
                    If trs.Trubs IsNot Nothing Then
                        With trs.Trubs
                            For jj As Integer = 0 To .Count - 1
                                For jk As Integer = 0 To 1

                                    Dim i2 As Integer = 0


                                Next
                            Next
                        End With
                    End If
                End If
            Next

            ' Sorting places rows with equal _NameCol next to each other, which the duplicate pass
            ' below depends on.
            If W_.Count > 0 Then SortLineV(W_, 0, W_.Count - 1)
            Dim _IsDoub As Boolean = False
            For i As Integer = 0 To W_.Count - 2
                '------Проверяем на дубликат главных коллекторов
                Dim V1 As pos_VData = W_(i)
                Dim V2 As pos_VData = W_(i + 1)
                ' For adjacent rows with the same name, the earlier row's V_ZP moves from VG into
                ' ZP of the later row. Example: V1.V_ZP = 2, V2 VG = 10 and ZP = 3 give V2 VG = 8
                ' and ZP = 5, and ConnectCount rises by 1. A run of three equal rows folds forward
                ' into the last one.
                If V1._NameCol = V2._NameCol Then
                    V2._V_VG -= pos_Val_standart(V1.V_ZP)
                    V2._V_ZP += pos_Val_standart(V1.V_ZP)
                    V2.ConnectCount += 1
                    V1.isRemove = True
                    _IsDoub = True
                Else
                    If _IsDoub Then

                    End If
                    _IsDoub = False
                End If
            Next

            ' Marked rows are removed from the end backwards, so removal does not shift the
            ' indices still to be visited.
            For i As Integer = W_.Count - 1 To 0 Step -1
                If W_(i).isRemove Then
                    W_.RemoveAt(i)
                End If

            Next
            ' The totals row sums only the rows that survived the merge. It is added last, so it
            ' is always the final element, even when no rows remain.
            For i As Integer = 0 To W_.Count - 1
                Dim v As pos_VData = W_(i)
                pos_V_plus(v, Analys)

            Next
            W_.Add(Analys)

            Return W_
        End Function
        ''' <summary>
        ''' Recursive Hoare-style quicksort of ln over the inclusive range First..Last, ordered by
        ''' _NameCol with VB string comparison. The pivot is the middle element, and First and Last
        ''' must be valid indices; the caller only sorts a non-empty list.
        ''' </summary>
        Public Shared Sub SortLineV(ByRef ln As List(Of pos_VData), ByVal First As Integer, ByVal Last As Integer)
            Dim I, J As Integer
            I = First
            J = Last
            Dim m As pos_VData = ln((First + Last) \ 2)
            Do
LabSort:        While (ln(I)._NameCol < m._NameCol)
                    I = I + 1
                End While
LabSort2:       While (ln(J)._NameCol > m._NameCol)
                    J = J - 1
                End While

                If (I <= J) Then
                    ' ln(I) is an indexer property passed ByRef, so VB copies the values in and
                    ' writes the swapped values back into the list.
                    Swap_pos_VData(ln(I), ln(J))
                    I = I + 1
                    J = J - 1
                End If

            Loop Until I > J
LabSortcc:
            If First < J Then SortLineV(ln, First, J)
            If I < Last Then SortLineV(ln, I, Last)
        End Sub
        Private Shared Sub Swap_pos_VData(ByRef v1 As pos_VData, ByRef v2 As pos_VData)
            Dim VTemp As pos_VData = v1
            v1 = v2
            v2 = VTemp
        End Sub
        ''' <summary>
        ''' Maps the communication type to a well-chamber catalog. Household and pressure sewers
        ''' share cat_cols(2), and storm sewer and drainage share cat_cols(1). The first chamber
        ''' whose TypeCol matches tVallevo, trimmed and compared without regard to case, is
        ''' returned. An unknown type, no match or any exception gives Nothing.
        ''' </summary>
        Public Shared Function select_psm_vallevoBytypeCol(ByVal tVallevo As String, ByVal typeComm As String) As psm_Vallevo
            Try
                Dim cat As ColodCatalog = Nothing

                If typeComm = "Телефонная канализация" Then cat = psm_Vars.db_Vallevo_catalogTEL
                If typeComm = "Кабельная канализация" Then cat = psm_Vars.db_Vallevo_catalogKKN
                '-----------------------------------Поиск в ЛОКАЛЬНОМ каталоге
                If typeComm = "Водопровод" Then cat = psm_Vars.cat_cols(0)
                If typeComm = "Бытовая канализация" Then cat = psm_Vars.cat_cols(2)
                If typeComm = "Дождевая канализация" Or typeComm = "Дренаж" Then cat = psm_Vars.cat_cols(1)
                If typeComm = "Напорная канализация" Then cat = psm_Vars.cat_cols(2)

                If cat IsNot Nothing Then
                    For Each col In cat.Colods
                        If col.TypeCol.Trim.ToUpper = tVallevo.Trim.ToUpper Then
                            Return col
                        End If
                    Next
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try

        End Function


        ''' <summary>
        ''' Максимальная отметка профиля по трассе
        ''' </summary>
        ''' <param name="trs"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Max_HPiket_Profil_ByTrassa(ByVal trs As Trassa) As Double
            ' The result starts at the HErrVAl value and grows only when a larger elevation is
            ' found.
            If trs Is Nothing Then Return psm_function_system.HErrVAl()
            Dim H As Double = psm_function_system.HErrVAl()

            With trs.allredLines
                For ii As Integer = 0 To .Count - 1
                    Try
                        Dim h1 As Double = .Item(ii).H1.H
                        Dim h2 As Double = .Item(ii).base.H1.H
                        ' Red-line points count only when both ends lie strictly between -100 and
                        ' 2000; a failure reading an item skips just that item.
                        If h1 < 2000 And h1 > -100 And (h2 < 2000 And h2 > -100) Then
                            H = max(H, max(h1, h2))
                        End If
                    Catch ex As Exception
                    End Try

                Next
            End With
            With trs.Trubs
                For ii As Integer = 0 To .Count - 1
                    ' Pipe axis elevations are not range-filtered and are not wrapped in Try, so
                    ' an error here leaves the function.
                    H = max(H, max(.Item(ii).AXE.H1.H, .Item(ii).AXE.base.H1.H))
                Next
            End With

            Return H
        End Function

        Public Shared Sub COMM_ADD_CFGSEC(ByVal _Name As String)
            ' Adds to the project library with no name check, unlike the COMM_SEC_* commands, then
            ' refreshes the tree.
            Dim secNew As New psm_Universal_Sec(_Name)
            psm_Vars.psm_lib.Secs.Add(secNew)

            COMM_RELOAD_SEC_TREE()
        End Sub
        Public Shared Sub COMM_RELOAD_SEC_TREE()
            If psm_acad_Global.Fmain_ Is Nothing Then Exit Sub
            ' Gets or creates the root node by key, then clears and refills it. Each child's key
            ' is its index in Secs as text, so the whole list is rebuilt rather than patched. ndr
            ' is late-bound as Object.
            Dim ndr As Object = psm_acad_Global.Fmain_.Forms_CreateOrGetRoot("SEC_KEY", "Поперечники проекта", "sec.bmp")

            ndr.Nodes.Clear()
            If psm_Vars.psm_lib Is Nothing Then
                Exit Sub
            End If

            For i As Integer = 0 To psm_Vars.psm_lib.Secs.Count - 1
                Dim NewNodeSec As TreeNode = ndr.Nodes.Add(i.ToString,
                                               psm_Vars.psm_lib.Secs(i).Name, "sec.bmp", "sec.bmp")
                SetNodeImage(NewNodeSec, "sec.bmp")
            Next
            ' The template-library root is refreshed each time as well.
            COMM_RELOAD_SEC_TREE_REMOTE()
        End Sub

        Public Shared Sub COMM_RELOAD_SEC_TREE_REMOTE()
            If psm_acad_Global.Fmain_ Is Nothing Then Exit Sub
            ' Same rebuild as COMM_RELOAD_SEC_TREE, but for the template library under the key
            ' SEC_KEY_REMOTE.
            Dim ndr As Object = psm_acad_Global.Fmain_.Forms_CreateOrGetRoot("SEC_KEY_REMOTE", "Шаблоны поперечников", "sec.bmp")

            ndr.Nodes.Clear()
            If psm_Vars.psm_lib_remote Is Nothing Then
                Exit Sub
            End If
            For i As Integer = 0 To psm_Vars.psm_lib_remote.Secs.Count - 1
                Dim NewNodeSec As TreeNode = ndr.Nodes.Add(i.ToString,                                                             'НЕ МЕНЯТЬ !!!!!!!!!!!!!!
                                               psm_Vars.psm_lib_remote.Secs(i).Name, "sec.bmp", "sec.bmp")
                SetNodeImage(NewNodeSec, "sec.bmp")
            Next


        End Sub
        Public Shared Function CanAddSec(ByVal Dest As Libs, ByVal NewName As String) As Boolean
            CanAddSec = True
            For Each nd As psm_Universal_Sec In Dest.Secs
                ' Names are compared trimmed and case-insensitively. On a duplicate, the user sees
                ' a message box and gets False.
                If nd.Name.ToUpper.Trim = NewName.ToUpper.Trim Then
                    CanAddSec = False
                    Exit For
                End If
            Next
            If Not CanAddSec Then
                psm_function_system.psm_Msg_Box("Сечение с таким именем уже есть!", MsgBoxStyle.OkOnly, "ПС Профиль")
                Return False
            End If
            Return CanAddSec
        End Function
        Public Shared Sub COMM_SEC_POST(ByVal NewSec As psm_Universal_Sec,
                                       ByRef lb As Libs, ByVal SaveDWG As Boolean)

            ' Without the main form nothing is added or saved.
            If psm_acad_Global.Fmain_ Is Nothing Then Exit Sub
            lb.Secs.Add(NewSec)

            COMM_RELOAD_SEC_TREE()
            ' Root captions are updated with current counts, so both libraries must be loaded.
            psm_acad_Global.Fmain_.EditText_Node("SEC_KEY", "Поперечники проекта", psm_Vars.psm_lib.Secs.Count)
            psm_acad_Global.Fmain_.EditText_Node("SEC_KEY_REMOTE", "Шаблоны поперечников", psm_Vars.psm_lib_remote.Secs.Count)
            '--сортируем
            psm_acad_Global.Fmain_.dTree.Nodes.Clear()
            Try
                psm_acad_Global.Fmain_.MoveNode(psm_acad_Global.Fmain_.dTree, "SEC_KEY")

            Catch ex As Exception
            End Try
            Try
                psm_acad_Global.Fmain_.MoveNode(psm_acad_Global.Fmain_.dTree, "SEC_KEY_REMOTE")

            Catch ex As Exception
            End Try

            ' The SaveDWG flag selects saving into the drawing or to the local disk.
            If SaveDWG = True Then
                lb.SaveLocalDWG()
            Else
                lb.SaveLocalDisk()
            End If
        End Sub
        Public Shared Sub COMM_SEC_MOVE(ByVal Source As Libs,
                                       ByRef lb As Libs,
                                       ByVal CopyAddName As String, ByVal SaveDWG As Boolean)

            Dim NewSec As psm_Universal_Sec = Nothing
            Try
                ' Copies the section at ActiveSecIndex in Source and appends the suffix to its
                ' name. A bad index leaves NewSec as Nothing, and the method exits silently.
                NewSec = Source.Secs.Item(psm_Vars.ActiveSecIndex).Copy
                NewSec.Name += CopyAddName
            Catch ex As Exception

            End Try

            If NewSec Is Nothing Then Exit Sub
            If Not CanAddSec(lb, NewSec.Name) Then Exit Sub
            COMM_SEC_POST(NewSec, lb, SaveDWG)

        End Sub
        Public Shared Sub COMM_SEC_ADD_COPY(ByRef Lb As Libs,
                                            ByVal CopyAddName As String, ByVal SaveDWG As Boolean)
            Dim SecNew As psm_Universal_Sec = Nothing
            Try

                ' Same as COMM_SEC_MOVE but within one library. A failure here is shown to the
                ' user rather than ignored.
                SecNew = Lb.Secs.Item(psm_Vars.ActiveSecIndex).Copy

                SecNew.Name += CopyAddName

            Catch ex As Exception
                psm_function_system.psm_Msg_Box("Ошибка 51" & vbCrLf &
                    ex.Message, MsgBoxStyle.OkOnly, "ПС Профиль")
            End Try

            If SecNew Is Nothing Then Exit Sub
            If Not CanAddSec(Lb, SecNew.Name) Then Exit Sub
            COMM_SEC_POST(SecNew, Lb, SaveDWG)

        End Sub
        Public Shared Sub COMM_SEC_ADD_CNEW(ByRef Lb As Libs, ByVal SaveDWG As Boolean, ByVal NewName As String)

            ' Creates an empty section with the given name, which still has to pass the
            ' duplicate-name check.
            Dim SecNew As New psm_Universal_Sec
            SecNew.Name = NewName

            If SecNew Is Nothing Then Exit Sub
            If Not CanAddSec(Lb, SecNew.Name) Then Exit Sub
            COMM_SEC_POST(SecNew, Lb, SaveDWG)

        End Sub
        ''' <summary>
        ''' Создаем удаленную коллекцию (вернем ее как результат при FALSE)- при копировании можно заменять
        ''' </summary>
        ''' <param name="trs"></param>
        ''' <param name="msg"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Get_remote_secFrom_trassa(ByVal trs As Trassa, ByRef msg As String) As SecUserCollection

            ' For any type other than "Теплосеть" the result is an empty collection. Otherwise it
            ' gathers each pipe's prSecSt and the route's prdefSec that are not found by name in
            ' the project library, adding each name once. An exception keeps whatever was
            ' collected so far.
            Get_remote_secFrom_trassa = New SecUserCollection
            If trs.TypeComm <> "Теплосеть" Then
                Exit Function
            End If

            Dim secTrs As psm_Universal_Sec
            Try
                With trs.Trubs

                    For i As Integer = 0 To .Count - 1
                        '-----Добавляем сечения трубопроводов которых нет в локальной библиотеке н коллекции
                        secTrs = .Item(i).prSecSt
                        If secTrs IsNot Nothing Then
                            Dim fnd As psm_Universal_Sec = psm_Vars.psm_lib.Secs.FindByName(secTrs.Name)
                            If fnd Is Nothing Then
                                '---------Ищем в промежуточной коллекции
                                If Get_remote_secFrom_trassa.Count > 0 Then
                                    Dim findNew As psm_Universal_Sec = Get_remote_secFrom_trassa.FindByName(secTrs.Name)
                                    If findNew Is Nothing Then Get_remote_secFrom_trassa.Add(secTrs)
                                Else
                                    Get_remote_secFrom_trassa.Add(secTrs)
                                End If
                            End If
                        End If

                    Next
                    '----Чехол прямо в трассе
                    If trs.prdefSec IsNot Nothing Then
                        Dim fnd As psm_Universal_Sec = psm_Vars.psm_lib.Secs.FindByName(trs.prdefSec.Name)
                        If fnd Is Nothing Then
                            '---------Ищем в промежуточной коллекции
                            If Get_remote_secFrom_trassa.Count > 0 Then
                                Dim findNew As psm_Universal_Sec = Get_remote_secFrom_trassa.FindByName(trs.prdefSec.Name)
                                If findNew Is Nothing Then Get_remote_secFrom_trassa.Add(trs.prdefSec)
                            Else
                                Get_remote_secFrom_trassa.Add(trs.prdefSec)
                            End If
                        End If
                    End If
                End With
            Catch ex As Exception
            End Try
            msg = ""
            For i As Integer = 0 To Get_remote_secFrom_trassa.Count - 1
                msg += Get_remote_secFrom_trassa.Item(i).Name & vbCrLf
            Next
            If msg = "" Then Exit Function
            ' Appending a marker and then replacing newline plus marker removes only the final
            ' CRLF, so "A\r\nB\r\n" becomes "A\r\nB".
            msg += "EndStr"
            msg = msg.Replace(vbCrLf & "EndStr", "")
        End Function
        ''' <summary>
        ''' Находим радиус по двум точкам и центру
        ''' </summary>
        ''' <param name="p1"></param>
        ''' <param name="p2"></param>
        ''' <param name="p3"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Calc_R_by_2Chords(ByVal p1 As piket, ByVal p2 As piket, ByVal p3 As piket)
            ' a is the distance from p1 to p2, b is half the chord p1–p3, and h = √(a² − b²) is
            ' the sagitta. The sagitta formula r = (h² + b²)/(2h) gives the radius. Example: a = 5
            ' and b = 4 give h = 3 and r = 25/6 ≈ 4.17.
            Dim a As Double = Sqrt((p1.x - p2.x) * (p1.x - p2.x) + (p1.y - p2.y) * (p1.y - p2.y))
            Dim b As Double = Sqrt((p1.x - p3.x) * (p1.x - p3.x) + (p1.y - p3.y) * (p1.y - p3.y)) / 2D
            Dim h As Double = Sqrt(a * a - b * b)

            ' A sagitta of 0.01 or less means the points are nearly collinear and is reported as
            ' -1.
            If h <= 0.01 Then Return -1
            Try
                Return ((h * h + b * b) / (2 * h))
            Catch ex As Exception
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Находим радиус по углу
        ''' </summary>
        ''' <param name="Ang"></param>
        ''' <param name="Lmin"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Calc_R_ByAngel(ByVal Ang As Double, ByVal Lmin As Double) As Double
            Dim Aa As Double = Ang * PI / 180D
            ' By the law of cosines, Lxx is the chord between two points at distance Lmin on
            ' either side of an angle Ang. The same sagitta formula as in Calc_R_by_2Chords then
            ' gives the radius. Example: Ang = 60 and Lmin = 10 give Lxx = 10, a = 5, h ≈ 8.66 and
            ' r ≈ 5.77. Ang = 180 gives h = 0 and returns -1.
            Dim Lxx As Double = Sqrt(2 * Lmin * Lmin * (1 - Cos(Aa)))
            Dim a As Double = Lxx / 2D
            Dim h As Double = Sqrt(Lmin * Lmin - a * a)

            If h <= 0.01 Then Return -1D
            Try
                Return ((h * h + a * a) / (2 * h))
            Catch ex As Exception
                Return -1D
            End Try

        End Function

        ''' <summary>
        ''' Отдаем границу данных
        ''' </summary>
        ''' <param name="c"></param>
        ''' <param name="exist"></param>
        ''' <param name="mode"></param>
        ''' <param name="prX_k"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetZone_(ByVal c As Communic, ByVal exist As Boolean, ByVal mode As String, ByVal prX_k As Double) As piket
            ' The mode text "по конструкции" becomes a Boolean flag. prX_k is used only for the
            ' projected zone.
            If exist Then
                Return c.ExHZone(mode = "по конструкции")
            Else
                Return c.prHZone(prX_k, mode = "по конструкции")
            End If


        End Function
    End Class
End Namespace
