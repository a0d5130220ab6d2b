' Kernel data types: named table groups, a lookup of which requested communication types occur
' among the project trasses, drawing-sheet formats with frame drawing, default lookup
' dictionaries, product and elevation property objects, and the base 2D point. Most classes only
' hold data. The ones with behaviour are AddTabs, ESKD_LIST drawing and sizing, the dictionary
' defaults, the Otmetka setters with Active_ExComm, the Sherh range check and the point
' formatting. Otmetka rebuilds its descrH on every edit, so that descriptor always mirrors the
' current value and type.
Imports System.ComponentModel
Imports System.Drawing
Imports obmevel.psm_knl.sys_prFilter
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_acad_Global


Namespace psm_Kernel
Public Class Col_Tabs
    Public cTabs As List(Of COL_TAB)
    ''' <summary>
    ''' Declared with upper bound 6, so it has seven slots matched one to one with the seven names
    ''' in the constructor; changing either size requires changing the other.
    ''' </summary>
    Public GrpColum(6) As DT_GRP_COL_TAB

    Sub New()
        cTabs = New List(Of COL_TAB)
        Dim Names As String() = {"Днище", "Рабочая часть", "Перекрытия", "Горловина", "Лестница", "Опорно-укрывные элементы", "Люк"}
        For i As Integer = 0 To GrpColum.Length - 1
            GrpColum(i) = New DT_GRP_COL_TAB(Names(i))
        Next

    End Sub
End Class

Public Class functional
    ''' <summary>
    ''' Returns the distinct entries of types that match the TypeComm of at least one trasse in
    ''' psm_Vars.PrTrasses, skipping empty strings. For example, types {"A", "", "B"} with trasses
    ''' of types "B", "B" and "C" yields {"B"}.
    ''' </summary>
    Public Shared Function AddTabs(ByRef types() As String) As HashSet(Of String)
        Dim hs As New HashSet(Of String)
        For Each tr In psm_Vars.PrTrasses
            For Each t In types
                If t <> "" Then
                    If tr.TypeComm = t Then
                        hs.Add(t)
                        ' Stops scanning types for this trasse after the first match; the HashSet
                        ' absorbs repeats across trasses.
                        Exit For
                    End If
                End If
            Next
        Next
        Return hs
    End Function
End Class



<Serializable()>
Public Class ESKD_STAMP
    Public Sub New()

    End Sub
    Public Sub draw(ByVal pos As piket)

    End Sub
End Class
<Serializable()>
Public Class ESKD_LIST
    Property stamp As New ESKD_STAMP
    Property format As FORMATS = Nothing
    Property orient As ORIENT
    Public Sub New()

    End Sub
    Public Sub New(f As FORMATS, o As ORIENT, stmp As ESKD_STAMP)
        format = f
        orient = o
        stamp = stmp
    End Sub
    ''' <summary>
    ''' Draws the sheet frame at pos scaled by m, then a 185 by 55 block anchored at the frame's
    ''' bottom-right corner. For the fallback size of 297 by 210 and m = 1, that block starts at
    ''' pos.x + 112, pos.y + 155. Any exception while drawing ends the method without propagating.
    ''' </summary>
    Public Sub draw(ByVal pos As piket, ByRef gr As Drawing.Graphics, ByVal m As Double)
        Try
            Dim forsize As piket = FORMAT_SIZE()

            Using framePen As New Pen(Brushes.Black, 2)
                gr.DrawRectangle(framePen, New Rectangle(pos.x, pos.y, forsize.x * m, forsize.y * m))
                gr.DrawRectangle(framePen, New Rectangle(pos.x + (forsize.x - 185) * m, pos.y + (forsize.y - 55) * m, 185 * m, 55 * m))
            End Using
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' A3 to A0 return fixed landscape sizes before orient is checked. Only the fallback size of
    ''' 297 by 210 is turned, to 210 by 297, when orient is KNIGA.
    ''' </summary>
    Public Function FORMAT_SIZE() As piket
        Dim out As New piket(297, 210, Nothing, Nothing, Nothing, Nothing, "", False)
        If format = psm_constants.FORMATS.A3 Then Return New piket(420, 297, Nothing, Nothing, Nothing, Nothing, "", False)
        If format = psm_constants.FORMATS.A2 Then Return New piket(594, 420, Nothing, Nothing, Nothing, Nothing, "", False)
        If format = psm_constants.FORMATS.A1 Then Return New piket(840, 594, Nothing, Nothing, Nothing, Nothing, "", False)
        If format = psm_constants.FORMATS.A0 Then Return New piket(1189, 840, Nothing, Nothing, Nothing, Nothing, "", False)
        If orient = psm_constants.ORIENT.KNIGA Then Return New piket(out.y, out.x, Nothing, Nothing, Nothing, Nothing, "", False)
        Return out
    End Function
End Class
Public Class Izd_Gabarit
    Public Property Dia1 As String
    Public Property Dia2 As String
End Class

<Serializable()>
Public Class psmDict
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Copies the arguments in order; the parameterless constructor leaves Data as Nothing.
    ''' </summary>
    Public Sub New(ParamArray List As String())
        Data = New List(Of String)
        For Each itm In List
            Data.Add(itm)
        Next
    End Sub
    Public Property Data As List(Of String)
End Class

<Serializable()>
Public Class psmDictonaries

    Public Property Items As List(Of psmDict)
    ''' <summary>
    ''' Items is always Nothing at this point in a new instance, so every construction fills in the
    ''' default lists.
    ''' </summary>
    Public Sub New()
        If Items Is Nothing Then
            Items = New List(Of psmDict)
            Generate_defaul_Dictonaries()
        End If
    End Sub
    Sub Generate_defaul_Dictonaries()

        ' Lists are appended in a fixed order, so each one keeps the same position in Items.
        ' Entries in the fifth to seventh lists pack three colon-separated values that use a comma
        ' as decimal separator.
        Items.Add(New psmDict({"Сталь", "Чугун", "Бетон", "Полиэтилен", "Керамика", "Пластик", "полипропилен", "смешанный"}))
        Items.Add(New psmDict({"11", "22", "30", "45", "60", "90"}))
        Items.Add(New psmDict({"Трубы стальные прямошевные", "25", "32", "45", "57", "76", "89", "108", "133", "159", "219", "273", "325", "377", "426", "530", "630", "720", "820", "920", "1020", "1220", "1420"}))
        Items.Add(New psmDict({"63", "110", "160", "180", "200", "225", "250", "315", "400"}))
        Items.Add(New psmDict({"65:81:6,7", "80:98:7,2", "100:118:7,5", "125:144:7,9", "150:170:8,3", "200:222:9,2", "250:274:10", "300:326:10,8", "350:378:11,7", "400:429:12,5", "500:532:14,2", "600:635:15,8", "700:738:17,5", "800:842:19,2", "900:945:20,6", "1000:1048:22,5"}))
        Items.Add(New psmDict({"65:81:7,4", "80:98:7,9", "100:118:8,3", "125:144:8,7", "150:170:9,2", "200:222:10,1", "250:274:11", "300:326:11,9", "350:378:12,8", "400:429:13,8", "500:532:15,6", "600:635:17,4", "700:738:19,3", "800:842:21,1", "900:945:22,3", "1000:1048:24,8"}))
        Items.Add(New psmDict({"65:81:8", "80:98:8,6", "100:118:9", "125:144:9,5", "150:170:10", "200:222:11", "250:274:12", "300:326:13", "350:378:14", "400:429:15", "500:532:17", "600:635:19", "700:738:21", "800:842:23", "900:945:25", "1000:1048:27"}))
        Items.Add(New psmDict({"ГОСТ 10704-91* [Трубы стальные электросварные прямошовные]",
                               "ГОСТ 50838-2009 [Трубы из полиэтилена для газопроводов]",
                               "ГОСТ 17375-2001 [Отводы крутоизогнутые сталь] ",
                               "ГОСТ 17376-2001 [Тройники сталь]",
                               "ГОСТ 17378-2001 [Переходы сталь]",
                               "ГОСТ 17379-2001 [Бесшевные приварные заглушки]",
                               "ГОСТ 17380-2001 [Бесшевные приварные заглушки, отводы, тройники, пререходы]",
                               "ГОСТ 30732-2006 [Фасонные изделия в ППУ изоляции для подземной прокладки теплосети]",
                               "ГОСТ 8731-87(группа В) [Трубы стальные бесшевные горячедеформированные] ",
                               "ТУ 2248-009-73011750-2009 [Соединение неразъемное]",
                               "ТУ 2248-007-83855058-2014  [Трубы полипропиленовые гофриров. двуслойные]",
                               "ГОСТ 10705-80 [Трубы стальные электросварные]",
                               "ГОСТ 9583-75* [Трубы чугунные напорные]",
                               "КШГ 71.112 [Кран шаровой]",
                               "ТУ 2248-009-73011750-2009 [фасонина ПЭ для газа (тройники, отводы, переход, заглушки...)]",
                               "ТУ 2291-034-00203803-2005 [спейсеры для стали]",
                               "ТУ 2291-034-00203803-2005 [спейсеры для полиэтилена]"}))
        Items.Add(New psmDict({"ГОСТ 1050-2013 [Сталь 20]"}))
        Items.Add(New psmDict({"ООО Мосфлоулайн", "ООО СМИТ-Ярцево", "Очаковский ЖБИ"}))
        Items.Add(New psmDict({"м", "м2", "м3", "шт.", "кг", "т", "шт/м"}))
        Items.Add(New psmDict({"Труба", "Переход", "Отвод", "Тройник", "Кран", "Задвижка", "Заглушка", "неразъемное соединение", "Муфта", "Z-элемент", "Тройниковое ответвление"}))
    End Sub
End Class
Public Class Izdelie
    Public Property Izd_Name As String
    Public Property Izd_GOST_TY As String
    Public Property Mater_GOST_TY As String
    ''' <summary>
    ''' Declared without a type, so it holds Object.
    ''' </summary>
    Public Property IszManufactura

    ''' <summary>
    ''' New products default to the unit "м".
    ''' </summary>
    Dim ed_izm As String = "м"
    <DisplayName("Ед. изм."), Description("Единица измерения"), TypeConverter(GetType(DynamicPropertyList))>
    Public Property IszEdIzm As String
        Get
            Return ed_izm
        End Get
        Set(value As String)
            ed_izm = value
        End Set
    End Property
End Class


<Serializable()>
<TypeConverter(GetType(ExpandableObjectConverter))>
Public Class Otmetka
    Inherits sys_filter_propertyBase
    Private _val As Double

    Private _typ As String
    Public medescrH As descrH
    Public forOnlyTrub As Boolean

    <DisplayName("Высота"), Description("Высота, м.")>
    Public Property Val As String
        Get
            ' Shows _val formatted by StdVal_ToString with the F_PIK_() pattern; the setter parses
            ' the text through StdVal_SetHval into _val.
            Return StdVal_ToString(_val, F_PIK_())
        End Get
        Set(value As String)
            StdVal_SetHval(value, _val, True, True)
            ' Each edit of Val or oType replaces medescrH with a new descrH built from the current
            ' _val and _typ. A handler registered on the previous descrH is therefore not carried
            ' over, since the new one starts with none.
            medescrH = New descrH(_val, _typ)
        End Set
    End Property
    <DisplayName("Тип"), Description("Тип отметки"), TypeConverter(GetType(DynamicPropertyList))>
    Public Property oType As String
        Get
            Return _typ
        End Get
        Set(value As String)
            ' Input is converted by TypePiket_LIT_TO_RUS before it is stored.
            _typ = TypePiket_LIT_TO_RUS(value)
            medescrH = New descrH(_val, _typ)
        End Set
    End Property

    ''' <summary>
    ''' With no Fmain_, returns LastEditComm, which may be Nothing. With Fmain_ hidden and
    ''' LastEditComm set, returns LastEditComm. Otherwise, for an active trassa whose index is not
    ''' -1, returns GetEditComm when GetEditPeresID is not "-1", else Nothing. With no active trassa
    ''' or an index of -1, returns ActiveExComm.
    ''' </summary>
    Function Active_ExComm() As Communic


        If Fmain_ IsNot Nothing Then
            If LastEditComm IsNot Nothing And Not Fmain_.Visible Then Return LastEditComm
        Else
            Return LastEditComm
        End If

        If ActiveTrassa IsNot Nothing And ActiveTrassaIndex <> -1 Then
            If ActiveTrassa.GetEditPeresID <> "-1" Then Return ActiveTrassa.GetEditComm
        Else
            Return ActiveExComm
        End If
        Return Nothing
    End Function
    Public Overrides Function ToString() As String
        Return ""
    End Function
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Stores dH as given rather than building one from nval and ntype.
    ''' </summary>
    Public Sub New(nval As Double, ntype As String, dH As descrH, _forOnlyTrb As Boolean)
        forOnlyTrub = _forOnlyTrb
        _val = nval
        _typ = ntype
        medescrH = dH
    End Sub
End Class

Public Class COL_TAB
    Public color As Integer
    Public tName As String
    Public Recs As List(Of String)
    Public Sub New(n As String)
        tName = n
        Recs = New List(Of String)
    End Sub
End Class
Public Class DT_GRP_COL_TAB
    Public Name As String
    ''' <summary>
    ''' A HashSet, so a repeated entry in a group is kept once.
    ''' </summary>
    Public hs As HashSet(Of String)
    Sub New(_Name As String)
        Name = _Name
        hs = New HashSet(Of String)
    End Sub
End Class


Public Class PamIzdelie
    Sub New(_mPlan As String, _mProf As String, comms As List(Of String), mat As String, Sherh As Double)
        MarkaPlan = _mPlan
        MarkaProfil = _mProf
        typeComm = comms
        Mater = mat
        Me.Sherh = Sherh
    End Sub

    Public Property MarkaPlan As String
    Public Property MarkaProfil As String
    Public Property typeComm As List(Of String)
    Public Property Mater As String

    Private _Sherh As Double
    Public Property Sherh As Double
        Get
            Return _Sherh
        End Get
        Set(value As Double)
            ' Values outside (0, 100] are ignored and the previous value stays. The constructor
            ' goes through this setter, so passing 0 or 150 leaves Sherh at 0.
            If value <= 0 Or value > 100 Then Return
            _Sherh = value
        End Set
    End Property

End Class

<Serializable()>
Public Class psm_point2d
    ''' <summary>
    ''' _H1, _H2 and mode are excluded from XML serialization, so of the public members only x and y
    ''' are written.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public _H1 As String = "нет значения"
    <Xml.Serialization.XmlIgnore>
    Public _H2 As String = ""
    Public Const F_PIK As String = "000.00"
    Private px As Double
    Private py As Double

    Public Property x As Double
        Get
            Return px
        End Get
        Set(ByVal value As Double)
            px = value
        End Set
    End Property
    Public Property y As Double
        Get
            Return py
        End Get
        Set(ByVal value As Double)
            py = value
        End Set
    End Property
    ''' <summary>
    ''' Formats with the current culture and then replaces a comma with a dot, so 5.5 with F_PIK
    ''' gives "005.50" under either decimal mark.
    ''' </summary>
    Public Function FX(Optional ByVal Frm As String = F_PIK) As String
        Return Replace(Format(px, Frm), ",", ".")
    End Function
    Public Function FY(Optional ByVal frm As String = F_PIK) As String
        Return Replace(Format(py, frm), ",", ".")
    End Function

    <Xml.Serialization.XmlIgnore>
    Public mode As Boolean 'false - usual, true - roundPIKET
    Public Sub New()

    End Sub
    Public Sub New(ByVal newx As Double, ByVal newy As Double)
        px = newx
        py = newy
    End Sub

End Class


End Namespace
