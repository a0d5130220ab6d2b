Option Strict Off
Option Explicit On
Imports obmevel.psm_knl.psm_Kernel
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Linq
Imports System.Text

Namespace psm_Kernel
''' <summary>
''' Набор пикетов
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class Pikets
    Inherits CollectionBase

    ''' <summary>
    ''' Возвращает коллекцию дополнительный информации для текущей коллекции
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function dialogInfo() As CustomCollection
        ' An empty source makes SoureceFile derive the file name from the active document, and
        ' "opsm" is the extension it puts on that name.
        dialogInfo = New CustomCollection(Count, "opsm", True, "")
    End Function
    ''' <summary>
    ''' Добавление пикета в набор
    ''' </summary>
    ''' <param name="item">Пикет</param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal item As piket)
        ' Any failure while adding is ignored, so the caller is never told that an item was not
        ' stored.
        On Error Resume Next

        List.Add(item)
    End Sub
    ''' <summary>
    ''' Вставка пикета в набор
    ''' </summary>
    ''' <param name="index">индекс</param>
    ''' <param name="val"></param>
    ''' <remarks></remarks>
    Public Overloads Sub Insert(ByVal index As Integer, ByVal val As piket)

        List.Insert(index, val)
    End Sub
    ''' <summary>
    ''' Возвращает все пикеты содержащиеся в заданных координатах
    ''' </summary>
    ''' <param name="r">Координаты</param>
    ''' <returns>Массив пикетов</returns>
    ''' <remarks></remarks>
    Public Function GetByRange(ByVal r As piket) As arrPikets
        ' Both bounds are inclusive: r.x and r.y are the lower corner and r.base holds the upper
        ' one. The query only runs at ToArray, so errors raised while it runs are caught there.
        Dim c = From Piket In Me Where Piket.x >= r.x And Piket.x <= r.base.x _
                And Piket.y >= r.y And Piket.y <= r.base.y

        Try
            Dim p = c.ToArray

            If p Is Nothing Then Return Nothing

            Dim ap As New arrPikets

            ' When nothing matches, the result is an empty arrPikets, not Nothing.
            For i = 0 To p.Length - 1
                ap.Add(p(i))
            Next

            Return ap
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function FindById(id As String) As piket
        Dim c = From piket In Me Where piket.id = id
        Try
            ' With duplicate ids, the first match in list order wins. When there is no match,
            ' ElementAt throws and the caller gets Nothing.
            Return c.ElementAt(0)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Удаление пикете из набора
    ''' </summary>
    ''' <param name="Index">Позиция пикета в наборе</param>
    ''' <remarks></remarks>
    Public Sub Remove(ByVal Index As Integer)
        ' Проверка правильности индекса вне зависимости
        ' от того, находится ли объект в заданной позиции
        If (Index > Count - 1) Or (Index < 0) Then
            Throw New ArgumentOutOfRangeException("Индекс вне диапазона")
        Else
            List.RemoveAt(Index)
        End If
    End Sub
    ''' <summary>
    ''' Возвращает или задает пикет по его индексу
    ''' </summary>
    ''' <param name="index">Индекс</param>
    ''' <value>пикет</value>
    ''' <returns>пикет</returns>
    ''' <remarks></remarks>
    Default Public Property Item(ByVal index As Integer) As piket
        Get
            ' Errors are swallowed here, so a bad index gives Nothing instead of an exception.
            On Error Resume Next
            Item = CType(List.Item(index), piket)
        End Get
        Set(ByVal Value As piket)

            List.Item(index) = Value
        End Set
    End Property
    ''' <summary>
    ''' Преобразование набора в строку XML
    ''' </summary>
    ''' <returns>Строка данных в формате XML</returns>
    ''' <remarks></remarks>
    Public Function XmlToString() As String
        Dim ser As New XmlSerializer(GetType(Pikets))
        Dim sb As New StringBuilder
        ' Invariant culture keeps numbers in the XML independent of the user's regional settings.
        Dim writer As New IO.StringWriter(sb, System.Globalization.CultureInfo.InvariantCulture)
        ser.Serialize(writer, Me)
        XmlToString = sb.ToString

    End Function
End Class
End Namespace
