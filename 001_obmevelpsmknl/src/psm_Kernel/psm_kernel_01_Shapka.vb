' Keeps named profile-table headers (Shap) in a CollectionBase list (Shaps) that round-trips
' through XmlSerializer to a string or to a file in a chosen code page. It also provides a small
' string list with a default value (sValues), and exposes one well record (DataColdec) to a
' PropertyGrid through EditorVallevo. Most of the logic sits in the editor's setters. Elevations
' are in metres and sizes in millimetres, so each setter converts with /1000 or *1000 and
' re-derives the dependent top, bottom, height, clearance and neck depth so they stay consistent.
' In most setters that branch on IsCustomVallevo, a catalogue well keeps height plus slab and
' moves its other end, while a custom well keeps its other end and changes its height. Diameter
' changes are checked against the lengths of the neighbouring segments before they are applied.
Imports System.ComponentModel
Imports obmevel.psm_knl.Sec_Clsses
Imports obmevel.psm_knl.psm_Global

Namespace psm_Kernel
    ''' <summary>
    ''' A named header holding one range piket and two Pikets collections; GetStringByKey searches
    ''' the Strings collection by id.
    ''' </summary>
    <Serializable()> Public Class Shap
        ''' <summary>
        ''' NonSerialized only affects field-based serialization; the XmlSerializer used by Shaps
        ''' reads and writes the public properties instead.
        ''' </summary>
        <NonSerialized()> Private _shName As String
        <NonSerialized()> Private _Range As piket
        ''' <summary>
        ''' The backing fields are typed Object but start as Pikets instances, so a new Shap hands
        ''' out non-null collections from its typed properties.
        ''' </summary>
        <NonSerialized()> Private _ImObjs As Object = New Pikets()
        <NonSerialized()> Private _Strs As Object = New Pikets()

        Sub New()
        End Sub

        Sub New(_name As String)
            _shName = _name
        End Sub

        <ComponentModel.Browsable(False)>
        Public Property Range As piket
            Get
                Return _Range
            End Get
            Set(ByVal value As piket)
                _Range = value
            End Set
        End Property
        <ComponentModel.DisplayName("Имя")>
        <ComponentModel.Description("Наименования шапки профильной таблицы")>
        Public Property Name As String
            Get
                Return _shName
            End Get
            Set(ByVal value As String)
                ' Blank or whitespace-only names are ignored and the old name is kept; VB Trim of
                ' Nothing yields an empty string, so Nothing is ignored as well.
                If Trim(value) <> "" Then
                    _shName = value
                End If
            End Set
        End Property

        <ComponentModel.Browsable(False)>
        Public Property ImageObjs As Pikets
            Get
                Return _ImObjs
            End Get
            Set(ByVal value As Pikets)
                _ImObjs = value
            End Set
        End Property

        <ComponentModel.Browsable(False)>
        Public Property Strings As Pikets
            Get
                Return _Strs
            End Get
            Set(ByVal value As Pikets)
                _Strs = value
            End Set
        End Property

        Function GetStringByKey(Key As String) As piket
            ' Delegates straight to Pikets.FindById; whatever that returns for an unknown key is
            ' passed back unchanged.
            GetStringByKey = Strings.FindById(Key)
        End Function
    End Class


    <Serializable()> Public Class Shaps
        Inherits CollectionBase

        Public Function dialogInfo() As CustomCollection
            ' Only the item count and the tag "shp" go into the CustomCollection; no Shap items
            ' are copied.
            dialogInfo = New CustomCollection(Me.Count, "shp", False, "")
        End Function

        Public Sub Add(ByVal item As Shap)
            ' Any error raised by List.Add is swallowed, so a failed add leaves the list unchanged
            ' with no signal to the caller.
            On Error Resume Next
            List.Add(item)
        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal val As Shap)
            List.Insert(index, val)
        End Sub

        Public Function FindByName(Name As String) As Shap
            ' The query runs late-bound over the non-generic list; when names are duplicated, the
            ' first match in list order wins.
            Dim dat = From Shapka In Me Where Shapka.Name = Name
            Try
                ' ElementAt(0) throws on an empty result, and the Catch turns "not found" into
                ' Nothing.
                FindByName = dat.ElementAt(0)
            Catch ex As Exception
                FindByName = Nothing
            End Try
        End Function
        Public Sub Remove(ByVal Index As Integer)

            ' Valid indices are 0 to Count-1; with Count 3, index 3 or -1 raises the exception.
            If Index > Count - 1 Or Index < 0 Then

                Throw New ArgumentOutOfRangeException("Индекс вне диапазона")

            Else
                List.RemoveAt(Index)
            End If
        End Sub
        Default Public Property Item(ByVal index As Integer) As Shap
            Get
                ' On a bad index, Return fails, execution resumes past it and the getter returns
                ' Nothing instead of throwing the way Remove does.
                On Error Resume Next
                Return CType(List(index), Shap)
            End Get
            Set(ByVal Value As Shap)
                List(index) = Value
            End Set
        End Property

        Public Shared Function FromXmlString(ByVal xmlStr As String) As Shaps
            ' Any failure, such as malformed XML or a different root element, ends in Nothing
            ' rather than an exception, so callers must check the result.
            Try
                Dim mySerializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(Shaps))
                Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
                Dim sr As System.IO.StringReader = New System.IO.StringReader(xmlStr)
                Try
                    Return CType(mySerializer.Deserialize(sr), Shaps)
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try

            Return Nothing
        End Function

        Protected Function Shap_ToxmlString() As String
            ' XmlSerializer writes a CollectionBase through its Item indexer and rebuilds it
            ' through Add, so the XML shape depends on those two members.
            Dim mySerializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(Shaps))
            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
            ' Invariant culture keeps numbers written the same way whatever the user's locale is.
            Dim sr As System.IO.StringWriter = New System.IO.StringWriter(sb, System.Globalization.CultureInfo.InvariantCulture)
            mySerializer.Serialize(sr, Me)
            Return sb.ToString()
        End Function

        Public Sub SavetoXML(ByVal xmlFileName As String)
            Try
                ' Code page 1251 applies when no settings object exists; otherwise the settings
                ' choose the encoding used to write the file.
                Dim CodePage As Integer = 1251
                If psm_Vars.psmSettings IsNot Nothing Then CodePage = psm_Vars.psmSettings.getCodePage()
                IO.File.WriteAllText(xmlFileName, Shap_ToxmlString, System.Text.Encoding.GetEncoding(CodePage))
            Catch ex As Exception
                ' Write errors are shown to the user in a message box and are not rethrown, so the
                ' caller cannot tell the save failed.
                psm_function_system.psm_Msg_Box("Ошибка записи данных в файл " & xmlFileName & "." & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "ПС Профиль")
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Holds a list of strings plus a default value taken from the first constructor argument.
    ''' </summary>
    <Serializable()>
    Public Class sValues
        Private _defVal As String
        ''' <summary>
        ''' Declared as Object, so the Add call in the constructor is late-bound.
        ''' </summary>
        Private _List As Object = New Generic.List(Of String)()
        ''' <summary>
        ''' The setter keeps nothing; the default is set only by the constructor.
        ''' </summary>
        Public Property DefVal() As String
            Get
                Return _defVal
            End Get
            Set(ByVal value As String)
            End Set
        End Property

        Public Property List As Generic.List(Of String)
            Get
                Return _List
            End Get
            Set(ByVal value As Generic.List(Of String))
                _List = value
            End Set
        End Property

        Sub New(ParamArray vals() As String)
            Try
                For i As Integer = 0 To vals.Length - 1
                    _List.Add(vals(i))
                Next
                ' New sValues("a", "b") gives DefVal "a"; with no arguments List(0) throws, and
                ' the Catch leaves an empty list with DefVal Nothing.
                _defVal = List(0)
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Wraps one DataColdec well for a PropertyGrid; each property reads or writes EditObj and
    ''' recomputes the linked dimensions.
    ''' </summary>
    <System.ComponentModel.TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))>
    Public Class EditorVallevo
        Inherits sys_filter_propertyBase
        Public MainObj As Communic
        Public EditObj As DataColdec

        Sub New(ByVal _mainObj As Communic, ByRef obj As DataColdec)
            MainObj = _mainObj
            EditObj = obj
        End Sub

        Overrides Public Function ToString() As String
            ' An empty string keeps the expandable grid row from showing a summary text next to
            ' the well.
            Return ""
        End Function

        ''' <summary>
        ''' The numeric prefixes fix the display order because the grid sorts properties by name;
        ''' the leading space in " Общие" sorts that category ahead of "Геометрия".
        ''' </summary>
        <DisplayName("01 Номер")>
        <Description("Номер колода")>
        <Category(" Общие")>
        Public ReadOnly Property e_Num() As String
            Get
                Return EditObj.Col_Number
            End Get
        End Property

        <ComponentModel.DisplayName("02 Тип")>
        <ComponentModel.Description("Тип (марка) колодца или индивидуальный колодец")>
        <Category("Геометрия")>
        <ComponentModel.TypeConverter(GetType(sys_prFilter.DynamicPropertyList))>
        Public Property euTypeCol As String
            Get
                Return EditObj.typeCol_
            End Get
            Set(value As String)
                ' The catalogue entry is looked up by the type name together with the active
                ' route's communication type.
                Dim m_vallevo = obmevel.psm_knl.psm_User.functions.select_psm_vallevoBytypeCol(value, psm_Vars.ActiveTrassa.TypeComm)
                If m_vallevo IsNot Nothing Then
                    'Если габариты колодца соответствуют типу, то назначаем новый тип
                    If SetDiaCol(m_vallevo.GabaritCol.x, True) Then
                        ' Type and catalogue height change only when the catalogue diameter fits
                        ' both neighbouring segments; otherwise SetDiaCol has already shown its
                        ' error and the old type stays.
                        EditObj.typeCol_ = value
                        EditObj.cH = m_vallevo.GabaritCol.H1.H
                    End If
                Else
                    MsgBox("Нет элемента колодца")
                End If
            End Set
        End Property
        <ComponentModel.DisplayName("03 Отм. верх")>
        <ComponentModel.Description("Отметка верха крышки колодца, м.")>
        <Category("Геометрия")>
        Public Property eVerh() As String
            Get
                ' Shown with the elevation format returned by F_PIK_PR.
                Return psm_function_system.StdVal_ToString(EditObj.cVerh, psm_Vars.F_PIK_PR())
            End Get
            Set(ByVal value As String)
                ' DoError set to True means the value is accepted, and the message below fires
                ' when it stays False. The string value is compared with numbers through implicit
                ' conversion. With Ymax 99.00 and a 200 mm slab, the top must exceed 99.20; a
                ' catalogue well also needs top minus height below Ymin.
                Dim DoError As Boolean = False
                If EditObj.IsCustomVallevo() Then
                    DoError = (value > (EditObj.Ymax() + EditObj.HPlit / 1000))
                Else
                    DoError = ((value > (EditObj.Ymax() + EditObj.HPlit / 1000)) And
                           ((value - (EditObj.cH / 1000))) < EditObj.Ymin())
                End If

                If Not DoError Then
                    psm_function_system.psm_Msg_Box("Неверное значение отметки верха", MsgBoxStyle.OkOnly, "ПС Профиль")
                Else
                    ' StdVal_SetHval decides whether cVerh is written, and the derived values are
                    ' recomputed only when it returns True.
                    If psm_function_system.StdVal_SetHval(value, EditObj.cVerh, True, True) Then
                        ' For a custom well the bottom stays put and the height follows the new
                        ' top. For a catalogue well the height is kept and the bottom moves with
                        ' the top. Example: top 100.50 with cH 2000 and slab 200 gives bottom 98.30.
                        If EditObj.IsCustomVallevo() Then
                            EditObj.cH = CInt(CDbl((value - EditObj.cDno)) * 1000)
                            ' Neck depth is ground level (Hzem0.H1.H) minus the new top, converted
                            ' to millimetres.
                            EditObj.Hgorlovina = CInt((EditObj.Hzem0.H1.H - value) * CDbl(1000))
                        Else
                            EditObj.cDno = value - (EditObj.cH + EditObj.HPlit) / 1000
                            ' Clearance is recomputed because the bottom moved while Ymin did not.
                            EditObj.cZazor = CInt(((EditObj.Ymin() - EditObj.cDno) * 1000))
                            EditObj.Hgorlovina = CInt((EditObj.Hzem0.H1.H - value) * CDbl(1000))
                        End If
                    End If
                End If
            End Set
        End Property
        <ComponentModel.DisplayName("04 Отм. низ")>
        <ComponentModel.Description("Отметка дна колодца, м.")>
        <Category("Геометрия")>
        Public Property eDno() As String
            Get
                Return psm_function_system.StdVal_ToString(EditObj.cDno, psm_Vars.F_PIK_PR())
            End Get
            Set(ByVal value As String)
                ' Same accept flag as in eVerh: a custom bottom must be at or below Ymin, and a
                ' catalogue bottom plus its height must also rise above Ymax minus the slab.
                Dim DoError As Boolean = False
                If EditObj.IsCustomVallevo() Then
                    DoError = (value <= EditObj.Ymin())
                Else
                    DoError = ((value <= EditObj.Ymin()) And (value + EditObj.cH / 1000) > (EditObj.Ymax() - EditObj.HPlit / 1000))
                End If
                If Not DoError Then
                    psm_function_system.psm_Msg_Box("Неверное значение отметки низа", MsgBoxStyle.OkOnly, "ПС Профиль")
                Else
                    If psm_function_system.StdVal_SetHval(value, EditObj.cDno, True, True) Then
                        If EditObj.IsCustomVallevo() Then
                            EditObj.cH = CInt((EditObj.cVerh - value) * 1000)
                            ' With Ymin 98.50 and a bottom of 98.30, the clearance becomes 200 mm.
                            EditObj.cZazor = CInt((EditObj.Ymin() - value) * 1000)
                        Else
                            EditObj.cVerh = value + ((EditObj.cH + EditObj.HPlit) / 1000)
                            EditObj.cZazor = CInt((EditObj.Ymin() - value) * 1000)
                            EditObj.Hgorlovina = CInt((EditObj.Hzem0.H1.H - EditObj.cVerh) * 1000)
                        End If
                        ' After a bottom edit is accepted, the fix flag is set to "Да".
                        EditObj.FixedDno = "Да"
                    End If
                End If
            End Set
        End Property
        <ComponentModel.DisplayName("05 Фикс.")>
        <ComponentModel.Description("Фиксатор отметки дна колодца")>
        <ComponentModel.TypeConverter(GetType(sys_prFilter.DynamicPropertyList))>
        <Category("Геометрия")>
        Public Property eFixedDno() As String
            Get
                Return EditObj.FixedDno
            End Get
            Set(ByVal value As String)
                EditObj.FixedDno = value
            End Set
        End Property

        ''' <summary>
        ''' Half the neighbour's diameter plus half the new diameter (mm to m through /2000) must be
        ''' strictly shorter than the segment length from Dist(False). For diameters of 1500 and
        ''' 2000, that is 0.75 + 1.00 = 1.75 m. No segment passes at once, and a missing well on
        ''' that side counts as zero.
        ''' </summary>
        Function CanSetDia(Trb As Communic, asRight As Boolean, DiaSet As Integer) As Boolean
            If Trb Is Nothing Then Return True
            Dim M As Double = Trb.Dist(False)
            Dim col As DataColdec = Trb.GET_VALLEVO(asRight)
            Dim Dia As Double = 0
            If col IsNot Nothing Then
                Dia = col.cDia / 2000
            End If
            Dim setVal As Double = Dia + (DiaSet / 2000)
            CanSetDia = (setVal < M) 'Возвращаем True - если успешно
        End Function

        Function SetDiaCol(value As Integer, withMsg As Boolean) As Boolean
            ' And evaluates both checks; cDia changes only when both neighbouring segments allow
            ' it.
            If (CanSetDia(EditObj._LeftTrb, False, value) And CanSetDia(EditObj._RightTrb, True, value)) Then
                EditObj.cDia = value
                Return True
            Else
                If withMsg Then psm_function_system.psm_Msg_Box("Ошибка 192 Превышен допустимый габарит колодца." & vbCrLf &
                                                        "Габарит колодца не должен быть больше длины соседнего участка.", MsgBoxStyle.OkOnly, "ПС Профиль")
                Return False
            End If
        End Function

        <DisplayName("06 Диаметр, мм")>
        <Description("Диаметр колодца, мм.")>
        <Category("Геометрия")>
        Public Property eDia() As Integer
            Get
                Return EditObj.cDia
            End Get
            Set(ByVal value As Integer)
                ' The Boolean result is dropped; a rejected diameter keeps the old value after the
                ' message.
                SetDiaCol(value, True)
            End Set
        End Property

        <DisplayName("07 Горлов. глуб., мм")>
        <Description("Глубина до плиты перекрытия колодца, мм.")>
        <Category("Геометрия")>
        Public Property eHgorlovina() As Integer
            Get
                ' The value -1 means "not set yet". Reading fills in the settings default and
                ' moves the top to ground minus that depth, so this getter can change the well. A
                ' negative default leaves -1 in place.
                If (EditObj.Hgorlovina = -1) Then
                    If psm_Vars.psmSettings IsNot Nothing Then
                        If psm_Vars.psmSettings.def_H_GOLOV >= 0 Then
                            EditObj.Hgorlovina = psm_Vars.psmSettings.def_H_GOLOV
                            Dim H As Integer = psm_Vars.psmSettings.def_H_GOLOV
                            EditObj.cVerh = EditObj.Hzem0.H1.H - (H / 1000)
                        End If
                    End If
                End If
                Return EditObj.Hgorlovina
            End Get
            Set(ByVal value As Integer)
                If Not IsNumeric(value) Then Exit Property

                Dim _trass = EditObj.GetTrassa()
                Dim isBlockKabKanaliz As Boolean = False
                If _trass IsNot Nothing Then isBlockKabKanaliz = _trass.isBlockKabKanaliz()
                ' Accepted when the resulting top stays above Ymax plus the slab and the depth is
                ' non-negative; block cable-canal routes skip the check. Ground 101.00 and 500 mm
                ' give a top of 100.50. Rejected values are dropped without a message.
                Dim res As Boolean = (((EditObj.Hzem0.H1.H - (value / 1000)) > (EditObj.Ymax() + EditObj.HPlit / 1000)) And (value >= 0)) Or isBlockKabKanaliz

                If res Then
                    EditObj.Hgorlovina = value
                    If EditObj.IsCustomVallevo() Then
                        ' For a custom well only the top moves; in the catalogue branch the bottom
                        ' follows, keeping cH plus HPlit below the top.
                        EditObj.cVerh = EditObj.Hzem0.H1.H - value / 1000
                    Else
                        EditObj.cVerh = EditObj.Hzem0.H1.H - value / 1000
                        EditObj.cDno = EditObj.cVerh - (EditObj.cH + EditObj.HPlit) / 1000
                    End If
                End If
            End Set
        End Property

        <DisplayName("08 Горлов. диаметр,  мм")>
        <Description("Диаметр горловины колодца, мм.")>
        <Category("Геометрия")>
        Public Property eWgorlovina() As Integer
            Get
                Return EditObj.Wgorlovina
            End Get
            Set(ByVal value As Integer)
                EditObj.Wgorlovina = value
            End Set
        End Property

        <DisplayName("09 Высота, мм")>
        <Description("Высота колодца (от дна до верха перекрытия), мм.")>
        <Category("Геометрия")>
        Public Property eCH() As Integer
            Get
                ' A zero height is replaced by 780 for telephone canal wells, so reading this
                ' property can write to the well.
                If EditObj.cH = 0 And EditObj.GetTypeComm() = "Телефонная канализация" Then EditObj.cH = 780
                Return EditObj.cH
            End Get
            Set(ByVal value As Integer)
                EditObj.cH = value
                ' The bottom stays put while the top and neck depth follow; the Double depth is
                ' converted to Integer on assignment.
                EditObj.cVerh = EditObj.cDno + ((value + EditObj.HPlit) / 1000)
                EditObj.Hgorlovina = (EditObj.Hzem0.H1.H - EditObj.cVerh) * 1000
            End Set
        End Property
        <DisplayName("10 До дна, мм")>
        <Description("Расстояние от низа сети до дна колодца, мм.")>
        <Category("Геометрия")>
        Public Property eRaz() As Integer
            Get
                Return EditObj.cZazor
            End Get
            Set(ByVal value As Integer)
                ' The sign is dropped, so -300 and 300 are treated the same.
                value = Math.Abs(value)
                If EditObj.GetTypeComm() = "Телефонная канализация" Then
                    EditObj.cZazor = value
                    Try
                        ' For telephone canal the bottom stays. The right pipe's axis is set to
                        ' bottom plus clearance plus its project diameter. Any error, for example
                        ' a missing right pipe, is ignored, and the clearance is still stored.
                        EditObj._RightTrb.AXE.H1.H = EditObj.cDno + (EditObj.cZazor / 1000) + (EditObj._RightTrb.GetProjectDia(False) / 1000)
                    Catch ex As Exception

                    End Try
                Else
                    If EditObj.IsCustomVallevo Then
                        EditObj.cZazor = value
                        ' Bottom equals Ymin minus clearance: Ymin 98.50 and 300 give 98.20. A
                        ' custom well keeps its top, so its height grows. A catalogue well with cH
                        ' 2000 and slab 200 gets a top of 100.40.
                        EditObj.cDno = EditObj.Ymin() - (EditObj.cZazor / 1000)
                        EditObj.cH = CInt((EditObj.cVerh - EditObj.cDno) * 1000)
                    Else
                        EditObj.cZazor = value
                        EditObj.cDno = EditObj.Ymin() - (EditObj.cZazor / 1000)
                        EditObj.cVerh = EditObj.cDno + (EditObj.cH + EditObj.HPlit) / 1000
                    End If
                End If
            End Set
        End Property

        <DisplayName("11 Плита, мм")>
        <Description("Высота плиты перекрытия, мм")>
        <Category(" Общие")>
        Public Property HPlit() As Integer
            Get
                Return EditObj.HPlit
            End Get
            Set(ByVal value As Integer)
                ' The sign is dropped; bottom and height stay, while the top and neck depth follow
                ' the new slab thickness.
                value = Math.Abs(value)
                EditObj.HPlit = value
                EditObj.cVerh = EditObj.cDno + (EditObj.cH + value) / 1000
                EditObj.Hgorlovina = (EditObj.Hzem0.H1.H - EditObj.cVerh) * 1000
            End Set
        End Property

        <DisplayName("12 Статус")>
        <Description("Статус колодца")>
        <Category(" Общие")>
        <ComponentModel.TypeConverter(GetType(sys_prFilter.DynamicPropertyList))>
        Public Property eStatus() As String
            Get
                Return EditObj.Status
            End Get
            Set(ByVal value As String)
                EditObj.Status = value
            End Set
        End Property

        <Browsable(True)>
        <DisplayName("13 Обетонирование")>
        <Description("Дополнительное укрепление колодца")>
        <ComponentModel.TypeConverter(GetType(sys_prFilter.DynamicPropertyList))>
        Public Property Obetonirovanie() As String
            Get
                Return EditObj.Obetonirovanie
            End Get
            Set(ByVal value As String)
                EditObj.Obetonirovanie = value
            End Set
        End Property

        <Browsable(True)>
        <DisplayName("14 Тип покрытия")>
        <Description("Место установки люка")>
        <ComponentModel.TypeConverter(GetType(sys_prFilter.DynamicPropertyList))>
        Public Property Pokrytie() As String
            Get
                Return EditObj.Pokrytie
            End Get
            Set(ByVal value As String)
                EditObj.Pokrytie = value
            End Set
        End Property

        <Browsable(True)>
        <DisplayName("15 Тип основания")>
        <Description("Тип основания под колодец")>
        <ComponentModel.TypeConverter(GetType(sys_prFilter.DynamicPropertyList))>
        Public Property Osnovanie() As String
            Get
                Return EditObj.Osnovanie
            End Get
            Set(ByVal value As String)
                EditObj.Osnovanie = value
            End Set
        End Property

        <Browsable(True)>
        <DisplayName("16 Поворот, градусы")>
        <Description("Поворот крышки колодца для крышки со смещением, в градусах (0..360). " & vbCrLf &
                     "Дата создания: 2024.08.23")>
        Public Property Rotate() As Double
            Get
                Return EditObj.AngelPlan
            End Get
            Set(ByVal value As Double)
                Try
                    ' Only values from 0 up to but not including 360 are stored; 360 and negative
                    ' values are ignored, with no wrap-around.
                    If value >= 0 And value < 360 Then
                        EditObj.AngelPlan = value
                    End If
                Catch ex As Exception

                End Try
            End Set
        End Property

        <Browsable(True)>
        <DisplayName("17 Размеры днища, колодца")>
        <Description("Размеры днища, колодца, в мм. Форматы ввода данных: ДхШхВ, или Д:В (Создано от 2025.04.09)")>
        Public Property Ed_Gabarit_Dno() As String
            Get
                Return EditObj.Gabarit_Dno
            End Get
            Set(ByVal value As String)
                ' Stored exactly as typed; the input formats in the description are neither parsed
                ' nor checked here.
                EditObj.Gabarit_Dno = value
            End Set
        End Property

    End Class


End Namespace
