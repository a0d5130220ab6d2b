Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_uni_Sec
Imports Kernel = obmevel.psm_knl.psm_Kernel

Namespace psm_User
    Partial Public Class functions

        ''' <summary>
        ''' Communic из строки XmlToString. При ошибке возвращается Nothing, а текст ошибки
        ''' попадает в s.
        ''' </summary>
        Public Shared Function PrComm_xmlFromString(ByVal xmlStr As String, ByRef s As String) As Communic
            Try
                Dim x As New XmlSerializer(GetType(Communic))
                Dim f As New StringReader(xmlStr)
                Return CType(x.Deserialize(f), Communic)
            Catch ex As Exception
                s = ex.Message
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Статистика пользователя из строки UserStatistic._ToxmlString; Nothing при ошибке.
        ''' </summary>
        Public Shared Function FromXmlUseStat(ByVal xmlStr As String) As userStat.UserStatistic
            Try
                Dim x As New XmlSerializer(GetType(userStat.UserStatistic))
                Dim f As New StringReader(xmlStr)
                Return CType(x.Deserialize(f), userStat.UserStatistic)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Зона сечения теплосети (Hzone) на конце участка (right - правый конец); Nothing, если
        ''' участок не теплосети, сечения нет или зона не найдена.
        ''' </summary>
        Private Shared Function TeplosetZone(ByVal c As Communic, ByVal right As Boolean) As piket
            Try
                If c.MyTrassa.TypeComm = "Теплосеть" Then
                    Dim sec As psm_Universal_Sec = c.GetSecObj
                    If sec IsNot Nothing Then Return sec.Hzone(IIf(right, c.AXE.base.x, c.AXE.x), c)
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Верх сети на конце участка (right - правый конец), м. Для теплосети с сечением это верх
        ''' зоны сечения (Hzone: потолок канала или верх трубы в грунте) и он сдвигается вместе с
        ''' DHLeft/DHRight; иначе - ось трубы плюс радиус.
        ''' </summary>
        Public Shared Function psm_GetVerhSeti(ByVal c As Communic, ByVal right As Boolean) As Double
            Dim z As piket = TeplosetZone(c, right)
            If z IsNot Nothing Then Return z.H2.H
            Dim h As Double = IIf(right, c.AXE.base.H1.H, c.AXE.H1.H)
            Return h + c.GetProjectRadius
        End Function

        ''' <summary>
        ''' Низ траншеи на конце участка (right - правый конец), м. Для теплосети с сечением это низ
        ''' зоны сечения (Hzone); иначе - низ трубы (или футляра) минус подсыпка и бетонная
        ''' подготовка, мм. bezPodsypki / bezBetonki не вычитают соответствующий слой.
        ''' </summary>
        Public Shared Function psm_GetNizTranshei(ByVal c As Communic, ByVal right As Boolean, ByVal bezPodsypki As Boolean, ByVal bezBetonki As Boolean) As Double
            Dim z As piket = TeplosetZone(c, right)
            If z IsNot Nothing Then Return z.H1.H
            Dim h As Double = IIf(right, c.AXE.base.H1.H, c.AXE.H1.H)
            Dim r As Double = c.GetProjectRadius
            Dim rFut As Double = c.GetFUTLARDia / 2000
            If rFut > r Then r = rFut
            h -= r
            If Not bezPodsypki Then h -= c.Podsypka / 1000
            If Not bezBetonki Then h -= c.Betonka / 1000
            Return h
        End Function

        ''' <summary>
        ''' Линия i из lines, опущенная на dH (как MakeLine_Zem_BLK для рельефа: x и отметка в y);
        ''' в конец добавляется первая точка следующей линии, чтобы участки смыкались. Nothing,
        ''' если линии нет.
        ''' </summary>
        Public Shared Function add_Next_Pnt(ByVal i As Integer, ByVal lines As List(Of piket), ByVal dH As Double) As piket
            If lines Is Nothing Then Return Nothing
            If i < 0 Or i > lines.Count - 1 Then Return Nothing
            Dim pz As piket = lines(i)
            If pz Is Nothing Then Return Nothing
            Dim res As piket = Nothing
            pz.Reset()
            While pz.MoveNext
                If res Is Nothing Then
                    res = New piket(pz.Current.x, pz.Current.H1.H - dH, Nothing, Nothing, Nothing, Nothing, "", False)
                Else
                    res.Add(New piket(pz.Current.x, pz.Current.H1.H - dH, Nothing, Nothing, Nothing, Nothing, "", False))
                End If
            End While
            If res Is Nothing Then Return Nothing
            res.Add(New piket(pz.Current.x, pz.Current.H1.H - dH, Nothing, Nothing, Nothing, Nothing, "", False))
            If i < lines.Count - 1 Then
                Dim nx As piket = lines(i + 1)
                If nx IsNot Nothing Then res.Add(New piket(nx.x, nx.H1.H - dH, Nothing, Nothing, Nothing, Nothing, "", False))
            End If
            Return res
        End Function

        ''' <summary>
        ''' Картинка узла дерева по ключу ImageList главного окна (как peresLock в Trassa).
        ''' </summary>
        Public Shared Sub SetNodeImage(ByVal nd As TreeNode, ByVal key As String)
            If nd Is Nothing Then Exit Sub
            nd.ImageKey = key
            nd.SelectedImageKey = key
            nd.StateImageKey = key
        End Sub

        ''' <summary>
        ''' Пересечение с каналом: ProfPos несет отметку канала (H1) и отметку трубы в канале (H2),
        ''' по ним строится подпись (Profil_Comment).
        ''' </summary>
        Public Shared Sub peres_add_Ascopy_toProfil_forKanal(RelLine As Kernel.piket,
                                                             comm As Kernel.Communic,
                                                             posX As Kernel.piket,
                                                             pKanal As Kernel.piket,
                                                             MasterLine As Kernel.piket,
                                                             PlanModel As piket,
                                                             cPnt As piket,
                                                             trs As Kernel.Trassa,
                                                             Optional ang As Double = -1)
            Try
                Dim c As Kernel.Communic = comm.Copy
                If c Is Nothing Then Exit Sub
                c.autoFutlar = comm.autoFutlar
                c.autoComment = comm.autoComment
                Dim ExStr As Kernel.piket = RelLine.pGethProfil(posX)
                c.MyTrassa = comm.MyTrassa
                c.ProfPos = New Kernel.piket(posX.x, ExStr.H1.H, New Kernel.descrH(pKanal.H1.H, pKanal.H1.type), New Kernel.descrH(pKanal.H2.H, pKanal.H2.type))
                c.AngCross = ang
                ADD_PERES(trs, c, c.ProfPos.x, MasterLine, cPnt)
            Catch ex As Exception
            End Try
        End Sub

    End Class
End Namespace
