' Part of Trassa: draws paired tees and hatched bedding layers, builds the list of distinct
' sections found on the items of Trubs, steps to neighbouring items from the selected index,
' reverses the stored heights, and fills a default Podsypka. Drawing goes through the late-bound
' Fmain_ in psm_acad_Global and is skipped when that form is not set. Sections are matched by name
' against the library psm_vars.psm_lib to copy their masOut. The neighbour lookups and the height
' reversal all index into Trubs.
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_uni_Sec


Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase

    'Рабочая переменная точки привязки

    'Рабочая переменная индекса поиска

    ''' <summary>
    ''' Рисование тройника с об путрубком
    ''' </summary>
    ''' <param name="para"></param>
    ''' <param name="gr"></param>
    ''' <param name="BasePnt"></param>
    ''' <param name="m"></param>
    Public Sub picture_draw_Para_troinik_otv(ByVal para As psm_Global.ParaTrn, ByVal gr As System.Drawing.Graphics,
                                             ByVal BasePnt As System.Drawing.Point, ByVal m As Double)

        ' The same local is passed to the first call and then as the last argument of the second,
        ' so the calls must stay in this order for the second one to receive whatever the local
        ' holds after the first.
        Dim _TrnBasePoint2 As Double = 0
        picture_draw_One_troinik_otv(para.X0, para.Trn1, gr, BasePnt, m, False, para.trsSlave, _TrnBasePoint2, 0)

        picture_draw_One_troinik_otv(para.X0, para.Trn2, gr, BasePnt, m, True, para.trsSlave, 0, _TrnBasePoint2)
    End Sub

    ''' <summary>
    ''' Draw podsypka sloi
    ''' </summary>
    ''' <param name="gr"></param>
    ''' <param name="x1"></param>
    ''' <param name="x2"></param>
    ''' <param name="trbAxe_"></param>
    ''' <param name="realR"></param>
    ''' <param name="BasePnt"></param>
    ''' <param name="m"></param>
    ''' <param name="Hpods"></param>
    ''' <param name="HPlita"></param>
    ''' <param name="_Y1"></param>
    ''' <param name="_Y2"></param>
    Public Sub Pictute_draw_podsypka(ByVal gr As System.Drawing.Graphics,
                                     ByVal x1 As Double, ByVal x2 As Double,
                                     ByVal trbAxe_ As obmevel.psm_knl.psm_Kernel.piket,
                                     ByVal realR As Double,
                                     ByVal BasePnt As System.Drawing.Point, ByVal m As Double,
                                     ByVal Hpods As Double,
                                     ByVal HPlita As Double,
                                     ByVal _Y1 As Double,
                                     ByVal _Y2 As Double,
                                     ByVal _Color As Integer,
                                     ByVal hs As System.Drawing.Drawing2D.HatchStyle,
                                     ByVal withdwnLine As Boolean)
        ' A zero or negative bedding height draws nothing.
        If Hpods <= 0 Then Return

        ' Every x is multiplied by ms.x and every height by ms.y.
        Dim __X1 As Double = ms.x
        Dim __Y1 As Double = ms.y


        ' The top edge sits HPlita below each end height and realR below that, and the polygon
        ' runs Hpods further down. Example: _Y1=1000, HPlita=100, realR=200 and Hpods=150 put the
        ' left edge from 700 down to 550 before scaling.
        Dim _HcurrY1 = _Y1 - HPlita
        Dim _HcurrY2 = _Y2 - HPlita
        Dim _P1 As New piket(x1 * __X1, (_HcurrY1 - realR) * __Y1)
        _P1.Add(New piket(x1 * __X1, (_HcurrY1 - realR - Hpods) * __Y1))
        _P1.Add(New piket(x2 * __X1, (_HcurrY2 - realR - Hpods) * __Y1))
        _P1.Add(New piket(x2 * __X1, (_HcurrY2 - realR) * __Y1))
        ' Without the main form nothing is drawn; hs and _Color go to its hatched polygon fill.
        If psm_acad_Global.Fmain_ IsNot Nothing Then
            psm_acad_Global.Fmain_._DrawStrihovkaPolygon(_P1, hs, gr, _Color, False, False)

            'nanosecernie
            If withdwnLine Then
                ' Draws an optional line along the top edge of the layer in colour 7.
                psm_acad_Global.Fmain_._DrawLine(_P1.x, (_HcurrY1 - realR) * __Y1, _P1.base.base.x, (_HcurrY2 - realR) * __Y1, 7, gr, Nothing)
            End If
        End If
    End Sub

#Region "OXXOXOOXOXXOOOXXOOXOOXOOXOOXXOOOXXOOOXXOOXOOXOOXOOXXOOOXXOOOXXOOXOOXOOXOOXXOOOXXOOOXXOOXOOXOOXOOXXOOOXXOOO"
    ''' <summary>
    ''' Простая функция полчения списка секций
    ''' </summary>
    ''' <returns></returns>
    Public Function GetSecsColl() As List(Of psm_Universal_Sec)
        Dim res As New List(Of psm_Universal_Sec)

        Dim cnt As Integer = 0

        ' Items flagged IsKamera and items with no section object are skipped.
        For Each _tr As Communic In Trubs
            If Not _tr.IsKamera Then
                Dim _Sec As psm_Universal_Sec = _tr.GetSecObj
                If _Sec IsNot Nothing Then
                    ' Names are compared case-insensitively, so the first section of each name
                    ' wins: "A", "a" and "B" give two entries.
                    Dim contin As Boolean = True
                    If res.Count > 0 Then
                        For Each _ch In res
                            If _ch.Name.ToUpper = _Sec.Name.ToUpper Then
                                contin = False
                                Exit For
                            End If
                        Next
                    End If
                    If contin Then
                        ' NumSecList numbers the kept sections from 1 in order of first
                        ' appearance, so A=1 and B=2 in the example above.
                        cnt = cnt + 1
                        ' When the library holds a section of the same name, its masOut replaces
                        ' the one on the object returned by GetSecObj, which is changed in place.
                        Dim _SecFromCol As psm_Universal_Sec = psm_User.functions.SelectSecByName(psm_vars.psm_lib, _Sec.Name)
                        If _SecFromCol IsNot Nothing Then
                            _Sec.masOut = _SecFromCol.masOut
                        End If
                        _Sec.NumSecList = cnt
                        res.Add(_Sec)
                    End If
                End If
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' The function go to Sections in current Trassa
    ''' </summary>
    Public Function GetSecsList() As List(Of String)
        'look for sections in Con Trass
        Dim secs As List(Of psm_Universal_Sec) = GetSecsColl()

        Dim res As New List(Of String)

        ' Only the copy loop is guarded: an exception inside GetSecsColl reaches the caller, while
        ' an exception during copying returns the names gathered so far.
        Try

            For Each _s In secs
                res.Add(_s.Name)
            Next

        Catch ex As Exception

        End Try

        Return res
    End Function

#End Region

 
#Region "ROXXOXOO PREV - NEXT"

    ''' <summary>
    ''' Получение предыдущего объекта
    ''' </summary>
    ''' <returns></returns>
    Public Function GetPrevObj(ByVal count As Integer) As Communic
        ' The index is SelectIndexPrTruba minus count, and any exception, such as an index outside
        ' Trubs, yields Nothing. Example: with index 0 selected, count 1 gives Nothing.
        Try
            Return Me.Trubs(Me.SelectIndexPrTruba - count)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Получение следующего объекта
    ''' </summary>
    ''' <returns></returns>
    Public Function GetNextObj(ByVal count As Integer) As Communic
        ' Mirrors GetPrevObj with the offset added, so an index past the end also yields Nothing.
        Try
            Return Me.Trubs(Me.SelectIndexPrTruba + count)
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region "RORXXORXOXXXOOXOOXXOOXOOXXOOXXOOOXXOOOXXOOOOXXOOOOXX"

    ''' <summary>
    ''' Инвертирование координат
    ''' </summary>
    Public Sub Invert_CoordsTrubs()

        ' Gathers the heights from the last item to the first, base height before own height, into
        ' a 1-based Collection: for items T0 and T1 it holds T1.base, T1, T0.base, T0.
        Dim _colls As New Collection
        For i = Me.Trubs.Count - 1 To 0 Step -1
            _colls.Add(_CDBL(Me.Trubs(i).AXE.base.H1.H))
            _colls.Add(_CDBL(Me.Trubs(i).AXE.H1.H))
        Next

        ' ESKIZ_CALC runs between capture and write-back, so any of these heights that it sets are
        ' replaced by the captured ones.
        Me.ESKIZ_CALC(True, False, False, False)

        ' Item i takes entries 2i+1 and 2i+2, which reverses the order and swaps each item's two
        ' ends: T0 gets T1's old base height as its own height and T1's old own height as its base
        ' height.
        For i = 0 To Me.Trubs.Count - 1
            Me.Trubs.Item(i).AXE.H1.H = _colls(2 * i + 1)
            Me.Trubs.Item(i).AXE.base.H1.H = _colls(2 * i + 2)
        Next

        ' Needs at least one item, because otherwise _colls(1) throws. Here x takes the old last
        ' item's base height and y the old first item's own height.
        Me.TrassaPiket.x = _colls(1)
        Me.TrassaPiket.y = _colls(_colls.Count)

    End Sub

    ''' <summary>
    ''' Инициализация значений для части, а неопределенным присваиваем основное
    ''' </summary>
    Public Sub podsypka_Init(ByVal val As Integer)
        ' Items with no prFut, or whose prFut.GetDF is 0, get val; every other item keeps its
        ' Podsypka.
        For i = 0 To Me.Trubs.Count - 1
            If Me.Trubs.Item(i).prFut Is Nothing Then
                Me.Trubs.Item(i).Podsypka = val
            Else
                If Not Me.Trubs.Item(i).prFut.GetDF = 0 Then
                    Continue For
                End If
                Me.Trubs.Item(i).Podsypka = val
            End If
        Next
    End Sub

#End Region

End Class
End Namespace
