' Presents one pipe-network segment, the Communic held in EditObj, as typed and categorized
' properties for a Windows Forms property grid, and turns edits made in the grid back into changes
' on that segment. Most properties read and write the segment directly. Several getters fill in a
' default on first read and store it on the segment, so just displaying the grid can change data.
' Elevation, slope and depth setters also move the ends of neighbouring segments or the route's
' end pickets, then reassign the grid's SelectedObjects so every row is read again. Boolean flags
' computed from the route's TypeComm are the names given to DynamicPropertyFilterAttribute, which
' ties each row to the network type.
Imports System.ComponentModel
Imports System.Windows.Forms.Control
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.sys_prFilter

Namespace psm_Kernel



    ''' <summary>
    ''' Inherits its filtering behaviour from sys_filter_propertyBase. Each public row carries
    ''' DisplayName, Category and Description for the grid, and DynamicPropertyList type converters
    ''' supply the drop-down values for string rows. The Browsable(False) Boolean properties are not
    ''' rows themselves; they are the flags that the filter attributes on other rows name.
    ''' </summary>
    <Serializable()> Public Class EditorCommunic : Inherits sys_filter_propertyBase

        ''' <summary>
        ''' The segment that every property reads and writes. Getters dereference it without
        ''' checking for Nothing, except the Try-wrapped flag properties, which return False when
        ''' anything in the chain is missing.
        ''' </summary>
        Dim EditObj As Communic

        ''' <summary>
        ''' EditObj must be assigned before the two GetNameSec calls, because GetNameSec reads the
        ''' segment's prSecEn. Both section fields start from the same name.
        ''' </summary>
        Public Sub New(ByRef Obj As Communic)
            EditObj = Obj
            _PRSEC = GetNameSec()
            _PRSEC_ALL = GetNameSec()
        End Sub


        ''' <summary>
        ''' Read-only view of psmDataBeam as it is stored on the segment, with no formatting applied
        ''' here.
        ''' </summary>
        <System.ComponentModel.DisplayName("Монолитная балка")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        <System.ComponentModel.Description("Данные конструкции монолитной балки")>
        Public ReadOnly Property strBeam As String
            Get
                Return EditObj.psmDataBeam
            End Get
        End Property
        ''' <summary>
        ''' Both basin rows are read-only. This one returns Bassein_Area and the next returns
        ''' Bassein_Area_ONE; neither getter computes anything itself.
        ''' </summary>
        <System.ComponentModel.DisplayName("Бассейн(сумм), га")>
        <System.ComponentModel.Description("Площадь бассейна сбора жидкости в участок, га")>
        <System.ComponentModel.Category("Гидравлика")>
        Public ReadOnly Property BasseinArea As Double
            Get
                Return EditObj.Bassein_Area
            End Get
        End Property
        <System.ComponentModel.DisplayName("Бассейн, га")>
        <System.ComponentModel.Description("Площадь бассейна сбора жидкости в локально для участока, га")>
        <System.ComponentModel.Category("Гидравлика")>
        Public ReadOnly Property BasseinArea_ONE As Double
            Get
                Return EditObj.Bassein_Area_ONE
            End Get
        End Property

        ''' <summary>
        ''' Every read calls MAX_GLUB on the segment and stores the result in MaxGL before returning
        ''' it. The segment's MaxGL is therefore refreshed whenever the grid draws this row, and
        ''' other code reading MaxGL sees the value from the last time this row was displayed.
        ''' </summary>
        <System.ComponentModel.DisplayName("Глубина макс.")>
        <System.ComponentModel.Description("Максимальная глубина до верха трубы на учатке, м")>
        <System.ComponentModel.Category(" Общие")>
        Public ReadOnly Property ShowMAX_GLUB As String
            Get
                Dim AllMaxGL As String
                AllMaxGL = EditObj.MAX_GLUB()
                EditObj.MaxGL = AllMaxGL
                Return AllMaxGL
            End Get
        End Property
        ''' <summary>
        ''' Direct pass-through of the segment's ShowPipe flag; nothing else is updated when it
        ''' changes.
        ''' </summary>
        <System.ComponentModel.DisplayName("Рисовать")>
        <System.ComponentModel.Description("Устанавливает, следует ли рисовать трубу на участке")>
        <System.ComponentModel.Category(" Общие")>
        Public Property ShowPipe As Boolean
            Get
                Return EditObj.ShowPipe

            End Get
            Set(value As Boolean)
                EditObj.ShowPipe = value
            End Set
        End Property

        ''' <summary>
        ''' Filtered on ShowAutoCalc, which is True on gravity-flow routes. The allowed texts come
        ''' from the DynamicPropertyList converter and are stored on the segment without a check
        ''' here.
        ''' </summary>
        <System.ComponentModel.DisplayName("Лоток у борта")>
        <System.ComponentModel.Description("Определят тип лотка для расчета объемов материала")>
        <System.ComponentModel.Category(" Общие")>
        <System.ComponentModel.TypeConverter(GetType(DynamicPropertyList))>
        <DynamicPropertyFilterAttribute("ShowAutoCalc", "True")>
        Public Property AsBorderLotok As String
            Get
                Return EditObj.AsBorderLotok
            End Get
            Set(value As String)
                EditObj.AsBorderLotok = value
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the text exactly as it was last accepted (sDists), not a string
        ''' rebuilt from the parsed dists list, so any spacing the user typed is kept on display.
        ''' </summary>
        <System.ComponentModel.DisplayName("Между трубами")>
        <System.ComponentModel.Description("Расстояния между осями труб, мм " + vbCrLf +
                                           " Примеры ввода:" + vbCrLf +
                                           "   800 - для двух труб;" + vbCrLf +
                                           "   350 500 - для трёх труб. и.т.д.")>
        <System.ComponentModel.Category(" Сечение")>
        Public Property DistTrb As String
            Get
                Return EditObj.sDists
            End Get
            Set(ByVal value As String)
                ' The text is checked on a scratch list first. dists and sDists only change
                ' when at least one integer was found.
                Dim parsedDists As List(Of Integer) = Nothing
                ' Example: "350 500" yields dists {350, 500} and sDists "350 500". "abc" yields no
                ' integers, so both stored values stay as they were.
                If isValidVals(value, " ", parsedDists) Then
                    EditObj.dists = parsedDists
                    EditObj.sDists = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Fills vals with the integers found in s, split on sep, and returns True when at least
        ''' one was found. vals is created if it is Nothing and cleared otherwise, so contents from
        ''' before the call never reach the result.
        ''' </summary>
        Private Function isValidVals(ByVal s As String, ByVal sep As String, ByRef vals As List(Of Integer))
            ' Runs of three and then two spaces are collapsed, so "350   500" becomes "350 500".
            ' Longer runs can still leave double spaces, which split into empty pieces; IsNumeric
            ' rejects empty text, so those pieces are skipped.
            s = s.Replace("   ", " ")
            s = s.Replace("  ", " ")
            If vals Is Nothing Then
                vals = New List(Of Integer)
            Else
                vals.Clear()
            End If
            Try
                For Each item As String In s.Split(sep)
                    ' IsNumeric accepts text that Integer.Parse rejects, such as 99999999999,
                    ' which is beyond the Integer range. Such a piece throws and moves control to
                    ' the Catch block. Any non-numeric piece, such as a unit suffix, is silently
                    ' ignored.
                    If IsNumeric(item) Then
                        vals.Add(Integer.Parse(item))
                    End If
                Next
                Return vals.Count > 0
            Catch ex As Exception
                ' In the Catch path the whole trimmed text is tested as one number. If it is not
                ' numeric, False is returned and DistTrb keeps its previous dists and sDists.
                If IsNumeric(s.Trim) Then
                    vals.Add(Integer.Parse(s.Trim))
                    Return vals.Count > 0
                Else
                    Return False
                End If
            End Try
        End Function

#Region "  Паспорт участка  "

        ''' <summary>
        ''' Wall thickness, filtered on isPro. When no thickness is stored yet, the getter derives
        ''' it from the diameter and SDR and writes it back, so the derived value becomes stored
        ''' data the first time the row is displayed.
        ''' </summary>
        <System.ComponentModel.DisplayName("Стенка трубы")>
        <System.ComponentModel.Description("Толщина стенки трубы, в миллиметрах.")>
        <System.ComponentModel.Category("Геометрия")>
        <DynamicPropertyFilterAttribute("isPro", "True")>
        Public Property wTrb As String
            Get
                If EditObj.wTrb = 0 Then
                    ' The small threshold keeps the division away from a zero SDR. Example:
                    ' Dia_project 160 and wSDR 16 give a quotient of 10, which is formatted with
                    ' "0.0" before it is stored as the thickness.
                    If EditObj.wSDR > 0.000000001 Then
                        EditObj.wTrb = StdVal_ToString(EditObj.Dia_project / EditObj.wSDR, "0.0")
                    End If
                End If
                Return StdVal_ToString(EditObj.wTrb, "0.#")
            End Get
            Set(ByVal value As String)
                ' Parsed through StdVal_SetHval straight into the segment's wTrb; the text is not
                ' compared with the diameter or SDR.
                StdVal_SetHval(value, EditObj.wTrb, False, True)
            End Set
        End Property
        ''' <summary>
        ''' Hidden from the grid but still readable by code. The wTrb getter reads EditObj.wSDR
        ''' directly, so the gas-route default set below only takes effect there after this property
        ''' has been read at least once.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        <System.ComponentModel.DisplayName("SDR")>
        <System.ComponentModel.Description("Коэффициент. Отношение диаметра трубы Dia к толище стенки s трубы (Dia/s)")>
        <System.ComponentModel.Category("Геометрия")>
        <DynamicPropertyFilterAttribute("isPro", "True")>
        Public Property wSDR As Double
            Get
                If EditObj.MyTrassa IsNot Nothing Then
                    ' On a route whose TypeComm is "Газопровод", an unset (zero) SDR is replaced
                    ' by 17.6 and stored. Other route types, or a segment with no route, return
                    ' the stored value unchanged, which may be zero.
                    If EditObj.MyTrassa.TypeComm = "Газопровод" And EditObj.wSDR = 0 Then EditObj.wSDR = 17.6
                End If
                Return EditObj.wSDR
            End Get
            Set(ByVal value As Double)
                EditObj.wSDR = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Flag for the Dia row. It is True only when the segment is not electrical, telephone or
        ''' cable, is not a chamber, and is not on a "Теплосеть" route.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property IsVisDia As Boolean
            Get
                Try
                    ' VB And does not short-circuit, so every operand is evaluated. A Nothing
                    ' MyTrassa therefore throws even when an earlier operand is already False, and
                    ' the Catch turns that into False.
                    Return Not IsEle And Not EditObj.IsKamera And EditObj.MyTrassa.TypeComm <> "Теплосеть" And Not IsTel
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Project flag used by the isPro filters on the wall, slope angle, trench width, bedding
        ''' and picket rows. A failure while reading it gives False.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property isPro As Boolean
            Get
                Try
                    Return EditObj.IsProject
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

#Region "  Геометрия канала  "

        ''' <summary>
        ''' Created lazily on first read from the current segment and then kept, so later reads
        ''' return the same object. Assigning Nothing makes the next read build a fresh one.
        ''' </summary>
        Dim _KG As Kanal_Geometric
        <System.ComponentModel.DisplayName("Геометрия канала")>
        <System.ComponentModel.Category("Геометрия")>
        <System.ComponentModel.Description("Данные положения канала")>
        <DynamicPropertyFilterAttribute("IsTPS", "True")>
        Public Property gDataKanal As Kanal_Geometric
            Get
                If _KG Is Nothing Then _KG = New Kanal_Geometric(EditObj)
                Return _KG
            End Get
            Set(ByVal value As Kanal_Geometric)
                _KG = value
            End Set
        End Property
        ''' <summary>
        ''' Slope angle in whole degrees, kept between 30 and 90 by the setter. The getter fills a
        ''' default only when the stored value is 0: 76 for a "Телефонная канализация" route, 90
        ''' when reading the route throws, and otherwise the 0 is returned unchanged.
        ''' </summary>
        <System.ComponentModel.DisplayName("Угол откоса")>
        <System.ComponentModel.Category("Для ПОС")>
        <System.ComponentModel.Description("Угол откоса (в градусах от 90-30)")>
        <DynamicPropertyFilterAttribute("isPro", "True")>
        Public Property pos_Ugol_otkosa As Integer
            Get
                If EditObj.pos_Ugol_otkosa = 0 Then
                    Try
                        If _MyTrassa.TypeComm = "Телефонная канализация" Then
                            EditObj.pos_Ugol_otkosa = 76
                        End If
                    Catch ex As Exception : EditObj.pos_Ugol_otkosa = 90
                    End Try
                End If
                Return EditObj.pos_Ugol_otkosa
            End Get
            Set(ByVal value As Integer)
                ' Clamping example: 120 is stored as 90 and 10 is stored as 30.
                If value < 30 Then value = 30
                If value > 90 Then value = 90
                EditObj.pos_Ugol_otkosa = Math.Abs(value)
            End Set
        End Property

        ''' <summary>
        ''' Recomputes the default trench bottom width for telephone blocks from the horizontal pipe
        ''' count and the block height, using a fixed 20 mm gap between pipes and 100 mm on each
        ''' side. Changing HBLOCK_ZAZOR does not call this method, because the gap used here is the
        ''' constant and not TEL_H_BLOCK_ZAZOR.
        ''' </summary>
        Public Sub Tel_Set_Def_WTranshei()
            Dim gp = 20
            Dim countT = Me.tel_Count_trub_gorizontal
            Dim userStraj = 100
            Dim H = Me.HBLOCK
            ' Example: 3 pipes with a 110 mm block give 3*110 + 2*20 + 2*100 = 570 mm. With one
            ' pipe the gap term is 0, and the horizontal count setter never lets the count fall
            ' below 1.
            EditObj.pos_width_trashei = countT * H + (countT - 1) * gp + userStraj * 2
            ' Writes the same value again through this class's own setter, which stores it on the
            ' segment unchanged.
            Me.pos_width_trashei = EditObj.pos_width_trashei
        End Sub

        ''' <summary>
        ''' A stored 0 counts as unset. The getter replaces it with 960 and stores that, so 0 is
        ''' never read back through this row.
        ''' </summary>
        <System.ComponentModel.DisplayName("Ширина низа, мм.")>
        <System.ComponentModel.Category("Для ПОС")>
        <System.ComponentModel.Description("Ширина низа траншеи, мм.")>
        <DynamicPropertyFilterAttribute("isPro", "True")>
        Public Property pos_width_trashei As Integer
            Get
                If EditObj.pos_width_trashei = 0 Then
                    EditObj.pos_width_trashei = 960
                End If
                Return EditObj.pos_width_trashei
            End Get
            Set(ByVal value As Integer)
                EditObj.pos_width_trashei = value
            End Set
        End Property

#End Region
#Region "  пропсы участка  "
        ''' <summary>
        ''' The sand and concrete bedding heights are stored unchanged in the segment's Podsypka and
        ''' Betonka. No range is enforced here.
        ''' </summary>
        <System.ComponentModel.DisplayName("Подготовка песком, мм.")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        <System.ComponentModel.Description("Высота слоя песчанной подготовки, мм.")>
        <DynamicPropertyFilterAttribute("isPro", "True")>
        Public Property ShowPodgotovka_pesok As Integer
            Get
                Return EditObj.Podsypka
            End Get
            Set(value As Integer)
                EditObj.Podsypka = value
            End Set
        End Property

        <System.ComponentModel.DisplayName("Подготовка бетоном, мм.")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        <System.ComponentModel.Description("Высота слоя бетонной подготовки, мм.")>
        <DynamicPropertyFilterAttribute("isPro", "True")>
        Public Property ShowPodgotovka_beton As Integer
            Get
                Return EditObj.Betonka
            End Get
            Set(value As Integer)
                EditObj.Betonka = value
            End Set
        End Property


        <System.ComponentModel.DisplayName("ПИКЕТ")>
        <System.ComponentModel.Category("Оформление")>
        <System.ComponentModel.Description("Текст комментария для пикета")>
        <DynamicPropertyFilterAttribute("isPro", "True")>
        Public Property PiketString() As String
            Get
                Return EditObj.Piket_String
            End Get
            Set(ByVal Value As String)
                EditObj.Piket_String = Value
            End Set
        End Property

#End Region
#Region "  Прокладка и крепления  "

        ''' <summary>
        ''' The three laying rows store the chosen text directly. The DynamicPropertyList converter
        ''' supplies the choices, and nothing here checks that the stored text is one of them.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Тип прокладки")>
        <System.ComponentModel.Description("Тип прокладки участка сети")>
        <System.ComponentModel.Category("Прокладка и крепления")>
        <System.ComponentModel.TypeConverter(GetType(DynamicPropertyList))>
        Public Property TrbTypeProkl() As String
            Get
                Return EditObj.TrbTypeProkl
            End Get
            Set(value As String)
                EditObj.TrbTypeProkl = value
            End Set
        End Property
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Тип укладки")>
        <System.ComponentModel.Description("Тип укладки участка сети")>
        <System.ComponentModel.Category("Прокладка и крепления")>
        <System.ComponentModel.TypeConverter(GetType(DynamicPropertyList))>
        Public Property TrbTypeUkl() As String
            Get
                Return EditObj.TrbTypeUkl
            End Get
            Set(value As String)
                EditObj.TrbTypeUkl = value
            End Set
        End Property
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Способ прокладки")>
        <System.ComponentModel.Description("Способ (метод) прокладки участка сети")>
        <System.ComponentModel.Category("Прокладка и крепления")>
        <System.ComponentModel.TypeConverter(GetType(DynamicPropertyList))>
        Public Property TrbMtdProkl() As String
            Get
                Return EditObj.TrbMethodProkl
            End Get
            Set(value As String)
                EditObj.TrbMethodProkl = value
            End Set
        End Property

#End Region
#Region " Геометрия "

        Private _strProjDia As String = ""

        ''' <summary>
        ''' Shown as "diameter:wall" or "diameter:wall:presentation", the same colon format that
        ''' SETTER_DIA parses, so a value copied from the row can be entered again. Example:
        ''' Dia_project 160, sw 9.5 and no Presentation_Dia give "160:9.5".
        ''' </summary>
        <System.ComponentModel.DisplayName("Диаметр")>
        <System.ComponentModel.Description("Диаметр трубы, мм.")>
        <System.ComponentModel.Category("Геометрия")>
        <DynamicPropertyFilterAttribute("IsVisDia", "True")>
        <System.ComponentModel.TypeConverter(GetType(DynamicPropertyList))>
        Public Property Dia As String
            Get
                If EditObj.Presentation_Dia <> "" Then
                    Return EditObj.Dia_project & ":" & EditObj.sw & ":" & EditObj.Presentation_Dia
                Else
                    Return EditObj.Dia_project & ":" & EditObj.sw
                End If
            End Get
            Set(value As String)
                SETTER_DIA(value)
            End Set
        End Property
        ''' <summary>
        ''' Parses the colon-separated diameter text. The first part becomes Dia_project, the
        ''' presentation text is derived from the full input, and the second part becomes sw. This
        ''' order matters: an input without a colon fails only when the second part is read, after
        ''' Dia_project has already been set.
        ''' </summary>
        Public Sub SETTER_DIA(ByVal value As String)
            Try
                Dim xval() As String = value.Split(":")
                EditObj.Dia_project = CInt(xval(0).Trim)
                If EditObj.MyTrassa IsNot Nothing Then
                    ' On "Теплосеть" routes no presentation text is kept. For gravity routes that
                    ' also pass isNVK, Correction_Lotok receives the raw text before the
                    ' presentation text is set.
                    If EditObj.MyTrassa.TypeComm = "Теплосеть" Then
                        EditObj.Presentation_Dia = ""
                    Else
                        Dim isNvkSamotek As Boolean = EditObj.MyTrassa.IsSamotek(False) And EditObj.MyTrassa.isNVK()
                        If isNvkSamotek Then EditObj.Correction_Lotok(value)
                        EditObj.Presentation_Dia = SetPresentationDia(value)
                    End If
                Else
                    EditObj.Presentation_Dia = SetPresentationDia(value)
                End If

                ' For the input "200" there is no second part, so this line throws. The Catch then
                ' sets Dia_project to 200 again and clears Presentation_Dia, leaving sw as it was.
                EditObj.sw = _CDBL(xval(1))
            Catch ex As Exception
                ' An input that is neither colon-separated nor numeric fails at the first CInt, so
                ' Dia_project keeps its value, but Presentation_Dia is still cleared.
                If IsNumeric(value.Trim) Then
                    EditObj.Dia_project = CInt(value)
                End If
                EditObj.Presentation_Dia = ""
            End Try
        End Sub
        ''' <summary>
        ''' True for the "Сеть электроснабжения от 110 кВ" route type and also for every type that
        ''' IsTel accepts. Telephone and cable segments therefore get the HELE height row as well as
        ''' their block rows.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property IsEle As Boolean
            Get
                Try
                    Return EditObj.MyTrassa.TypeComm = "Сеть электроснабжения от 110 кВ" Or IsTel
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Telephone and cable ducts share this one flag. It filters the block height, gap, row
        ''' count and pipe count rows.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property IsTel As Boolean
            Get
                Try
                    Return EditObj.MyTrassa.TypeComm = "Телефонная канализация" Or EditObj.MyTrassa.TypeComm = "Кабельная канализация"
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Heat-network flag for segments that are not chambers. It filters the channel geometry
        ''' row and the two section-list rows.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property IsTPS As Boolean
            Get
                Try
                    Return EditObj.MyTrassa.TypeComm = "Теплосеть" And Not EditObj.IsKamera
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Height of one block line. Setting it first recalculates Dia_project from the block
        ''' layout and then the default trench width, so any trench width typed earlier is
        ''' overwritten.
        ''' </summary>
        <System.ComponentModel.Category("Геометрия")>
        <System.ComponentModel.DisplayName("Высота линии")>
        <System.ComponentModel.Description("Высота одной линии блока, мм.")>
        <DynamicPropertyFilterAttribute("IsTel", "True")>
        Public Property HBLOCK() As Integer
            Get
                Return EditObj.TEL_H_BLOCK
            End Get
            Set(ByVal Value As Integer)
                EditObj.TEL_H_BLOCK = Value
                SetProjDia_for_telephone()
                Tel_Set_Def_WTranshei()
            End Set
        End Property
        ''' <summary>
        ''' Stores the total block height as Dia_project. Every row, projected or existing,
        ''' contributes one block height, and one gap separates each pair of neighbouring rows.
        ''' Existing counts are taken as absolute values, so a negative existing count adds rows
        ''' just as a positive one does.
        ''' </summary>
        Public Sub SetProjDia_for_telephone()
            Dim allCount As Integer = EditObj.Tel_Proj_HCount + Math.Abs(EditObj.Tel_Exist_HCount)
            ' Example: block 110, gap 20, 2 projected rows and an existing count of -1 give 110*2
            ' + 110*1 + 20*(3-1) = 370.
            EditObj.Dia_project = EditObj.TEL_H_BLOCK * EditObj.Tel_Proj_HCount + EditObj.TEL_H_BLOCK * Math.Abs(EditObj.Tel_Exist_HCount) + EditObj.TEL_H_BLOCK_ZAZOR * (allCount - 1)
        End Sub
        ''' <summary>
        ''' Changing the gap only recalculates Dia_project; the trench width keeps its previous
        ''' value.
        ''' </summary>
        <System.ComponentModel.Category("Геометрия")>
        <System.ComponentModel.DisplayName("Между трубами")>
        <System.ComponentModel.Description("Расстояние (по вертикали) между трубами блока, мм.")>
        <DynamicPropertyFilterAttribute("IsTel", "True")>
        Public Property HBLOCK_ZAZOR() As Integer
            Get
                Return EditObj.TEL_H_BLOCK_ZAZOR
            End Get
            Set(ByVal Value As Integer)
                EditObj.TEL_H_BLOCK_ZAZOR = Value
                SetProjDia_for_telephone()
            End Set
        End Property


        ''' <summary>
        ''' The existing and projected row counts both call SetProjDia_for_telephone on each change,
        ''' so Dia_project is recomputed from the latest counts.
        ''' </summary>
        <System.ComponentModel.Category("Геометрия")>
        <System.ComponentModel.DisplayName("Кол-во сущ.")>
        <System.ComponentModel.Description("Количество существующих рядов (по вертикали)")>
        <DynamicPropertyFilterAttribute("IsTel", "True")>
        Public Property HtCountExist() As Integer
            Get
                Return EditObj.Tel_Exist_HCount
            End Get
            Set(ByVal Value As Integer)
                EditObj.Tel_Exist_HCount = Value
                SetProjDia_for_telephone()
            End Set
        End Property

        <System.ComponentModel.Category("Геометрия")>
        <System.ComponentModel.DisplayName("Кол-во пр.")>
        <System.ComponentModel.Description("Количество проектируемых рядов (по вертикали)")>
        <DynamicPropertyFilterAttribute("IsTel", "True")>
        Public Property HtCountProj() As Integer
            Get
                Return EditObj.Tel_Proj_HCount
            End Get
            Set(ByVal Value As Integer)
                EditObj.Tel_Proj_HCount = Value
                SetProjDia_for_telephone()
            End Set
        End Property

        ''' <summary>
        ''' Horizontal count of projected pipes. Zero or negative input is stored as 1, and the
        ''' default trench width is recomputed immediately after.
        ''' </summary>
        <System.ComponentModel.Category("Геометрия")>
        <System.ComponentModel.DisplayName("Кол-во пр. по ширине")>
        <System.ComponentModel.Description("Количество проектируемых труб (по горизонтали)")>
        <DynamicPropertyFilterAttribute("IsTel", "True")>
        Public Property tel_Count_trub_gorizontal() As Integer
            Get
                Return EditObj.tel_Count_trub_gorizontal
            End Get
            Set(ByVal Value As Integer)
                If Value <= 0 Then Value = 1
                EditObj.tel_Count_trub_gorizontal = Value
                Tel_Set_Def_WTranshei()
            End Set
        End Property

        ''' <summary>
        ''' Total pipe count. Only positive values are stored; any other input is dropped without
        ''' notice and the old count is kept. Unlike the other block rows, this one triggers no
        ''' recalculation.
        ''' </summary>
        <System.ComponentModel.Category("Геометрия")>
        <System.ComponentModel.DisplayName("Кол-во труб всего")>
        <System.ComponentModel.Description("Количество труб в сечении")>
        <DynamicPropertyFilterAttribute("IsTel", "True")>
        Public Property tel_Count_trub_ALL() As Integer
            Get
                Return EditObj.tel_Count_trub_ALL
            End Get
            Set(ByVal Value As Integer)
                If Value > 0 Then EditObj.tel_Count_trub_ALL = Value
            End Set
        End Property

        ''' <summary>
        ''' HELE and KamH are two views of the same Dia_project value, offered under different
        ''' filters (IsEle and IsKam). Editing either one changes the diameter seen by every other
        ''' row that reads Dia_project.
        ''' </summary>
        <System.ComponentModel.Category("Геометрия")>
        <System.ComponentModel.DisplayName("Высота")>
        <System.ComponentModel.Description("Высота канала или блока сети, мм.")>
        <DynamicPropertyFilterAttribute("IsEle", "True")>
        Public Property HELE() As Integer
            Get
                Return EditObj.Dia_project
            End Get
            Set(ByVal Value As Integer)
                EditObj.Dia_project = Value
            End Set
        End Property

        ''' <summary>
        ''' Chamber flag; a failure while reading it gives False. Most geometry rows use it with the
        ''' value "False", so they apply to pipes and not to chambers.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property IsKam As Boolean
            Get
                Try
                    Return EditObj.IsKamera
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        <System.ComponentModel.Category("Геометрия")>
        <System.ComponentModel.DisplayName("Высота")>
        <System.ComponentModel.Description("Высота камеры, мм.")>
        <DynamicPropertyFilterAttribute("IsKam", "True")>
        Public Property KamH() As Integer
            Get
                Return EditObj.Dia_project
            End Get
            Set(ByVal Value As Integer)
                EditObj.Dia_project = Value
            End Set
        End Property
        ''' <summary>
        ''' Bottom elevation of a chamber, stored in AXE.H2. Both accessors create H2 from H1's
        ''' elevation when it is absent, so the first read reports H1's height and leaves a stored
        ''' H2 behind.
        ''' </summary>
        <System.ComponentModel.Category("Геометрия")>
        <System.ComponentModel.DisplayName("Отм низа")>
        <System.ComponentModel.Description("Отметка низа камеры, м.")>
        <DynamicPropertyFilterAttribute("IsKam", "True")>
        Property KamHNiz() As String
            Get
                If (EditObj.AXE.H2 Is Nothing) Then
                    EditObj.AXE.H2 = New descrH(EditObj.AXE.H1.H, "не определен")
                End If
                Return StdVal_ToString(EditObj.AXE.H2.H, F_PIK_PR())
            End Get
            Set(ByVal value As String)
                If (EditObj.AXE.H2 Is Nothing) Then
                    EditObj.AXE.H2 = New descrH(EditObj.AXE.H1.H, "не определен")
                End If
                StdVal_SetHval(value, EditObj.AXE.H2.H, True, True)
            End Set
        End Property


        ''' <summary>
        ''' Shorthand for the segment's route, used by the depth rows. It may return Nothing, and
        ''' those rows absorb the resulting exception in their Try blocks.
        ''' </summary>
        Public Function _MyTrassa() As Trassa
            Return EditObj.MyTrassa
        End Function
        ''' <summary>
        ''' Offset between the route's marked elevation and the pipe axis, used by the depth rows.
        ''' Only "Газопровод" and "Водопровод" routes get a non-zero value: minus the project radius
        ''' when Type_Otm is "лоток" or "низ", and plus the radius when it is "верх". Every other
        ''' case, and any exception, gives 0. Example: a water route with "низ" and radius 0.05
        ''' gives -0.05.
        ''' </summary>
        Public Function GetRadiusForSetValH() As Double
            Dim znakMin As Boolean = False
            Dim minR As Double = 0
            Try
                znakMin = (EditObj.MyTrassa.TypeComm = "Газопровод" Or EditObj.MyTrassa.TypeComm = "Водопровод")
                If znakMin Then
                    If EditObj.MyTrassa.Type_Otm = "лоток" Or
                       EditObj.MyTrassa.Type_Otm = "низ" Then
                        minR = -EditObj.GetProjectRadius()
                    ElseIf EditObj.MyTrassa.Type_Otm = "верх" Then
                        minR = EditObj.GetProjectRadius()
                    End If
                End If
            Catch ex As Exception

            End Try
            Return minR
        End Function

        <System.Xml.Serialization.XmlIgnore>
        <System.ComponentModel.DisplayName("Заложение слева")>
        <System.ComponentModel.Description("Величина заложения участка сети слева от существующей (преимущественно от планируемой) земли, м.")>
        <System.ComponentModel.Category("Геометрия")>
        <DynamicPropertyFilterAttribute("IsKam", "False")>
        Public Property ZalLeft() As String
            Get
                Try
                    Dim minR = GetRadiusForSetValH()

                    Dim aXelf = EditObj.AXE.x
                    Dim msx = _MyTrassa.ms.x

                    Dim pLeft = _MyTrassa.RelefLines(0).pGetCurrentH(aXelf * msx, False)
                    Dim pLeftRed = _MyTrassa.GetRedZemPiket(aXelf * msx)

                    ' A point exactly at a boundary may not be found, so each source is sampled
                    ' again 0.01 further back along the route.
                    If pLeft Is Nothing Then
                        pLeft = _MyTrassa.RelefLines(0).pGetCurrentH(aXelf * msx - 0.01, False)
                    End If
                    If pLeftRed Is Nothing Then
                        pLeftRed = _MyTrassa.GetRedZemPiket(aXelf * msx - 0.01)
                    End If

                    ' Example: red ground 120.50, left axis 118.30, offset 0 and SelectSWmetrs 0
                    ' give "2.20".
                    If Not (pLeftRed Is Nothing) Then
                        Return StdVal_ToString(pLeftRed.H1.H - EditObj.AXE.H1.H - minR - EditObj.SelectSWmetrs, "#0.00")
                    End If

                    If Not pLeft Is Nothing Then
                        Return StdVal_ToString(pLeft.H1.H - EditObj.AXE.H1.H - minR - EditObj.SelectSWmetrs, "#0.00")
                    End If

                    Return "0"
                Catch ex As Exception
                    Return "0"
                End Try

            End Get
            Set(ByVal Value As String)
                SET_ZAL_LEFT(Value)
            End Set
        End Property
        ''' <summary>
        ''' Inverse of ZalLeft. The entered depth is subtracted from the ground height at the left
        ''' end, and the result is written through the HLeft setter. The new elevation is therefore
        ''' converted by SetVal_OtmetkaByType and propagated to neighbours exactly as a typed
        ''' elevation would be.
        ''' </summary>
        Public Sub SET_ZAL_LEFT(ByVal value As String)
            Try
                Dim minR = GetRadiusForSetValH()

                Dim aXelf = EditObj.AXE.x
                Dim msx = _MyTrassa.ms.x

                Dim pLeft = _MyTrassa.RelefLines(0).pGetCurrentH(aXelf * msx, False)
                Dim pLeftRed = _MyTrassa.GetRedZemPiket(aXelf * msx)

                If pLeft Is Nothing Then
                    pLeft = _MyTrassa.RelefLines(0).pGetCurrentH(aXelf * msx - 0.01, False)
                End If
                If pLeftRed Is Nothing Then
                    pLeftRed = _MyTrassa.GetRedZemPiket(aXelf * msx - 0.01)
                End If
                Dim pOBJ As piket
                pOBJ = Nothing
                ' Order matters here: the relief point is taken first and the red-ground point
                ' overrides it, which matches the preference used by the ZalLeft getter.
                If Not pLeft Is Nothing Then
                    pOBJ = pLeft
                End If

                If Not (pLeftRed Is Nothing) Then
                    pOBJ = pLeftRed
                End If
                Dim valMet As Double = 0
                StdVal_SetHval(value, valMet, True, True)
                ' If no ground point was found, pOBJ is Nothing and this line throws. The empty
                ' Catch then leaves every elevation as it was, so the edit has no effect and no
                ' message is shown.
                Dim pZEM As Double = pOBJ.H1.H - valMet
                Dim newXVal As Double
                StdVal_SetHval(pZEM, newXVal, True, True)
                Dim descrx As descrH
                descrx = New descrH(newXVal, "не определен")
                ' Example: ground 120.50 and an entered depth of 2.20 give 118.30, which is
                ' formatted with "#.00" and then parsed again by HLeft.
                Me.HLeft = descrx.FH(True, "#.00")
            Catch ex As Exception
            End Try
        End Sub


        ''' <summary>
        ''' Same calculation as ZalLeft but at the right end, using AXE.base for both the position
        ''' and the axis elevation. The fallback sample is still taken 0.01 back along the route.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore>
        <System.ComponentModel.DisplayName("Заложение справа")>
        <System.ComponentModel.Description("Величина заложения участка сети справа от существующей (преимущественно от планируемой) земли, м.")>
        <System.ComponentModel.Category("Геометрия")>
        <DynamicPropertyFilterAttribute("IsKam", "False")>
        Public Property ZalRight() As String
            Get
                Try
                    Dim minR = GetRadiusForSetValH()

                    Dim aXelf = EditObj.AXE.base.x
                    Dim msx = _MyTrassa.ms.x

                    Dim pLeft = _MyTrassa.RelefLines(0).pGetCurrentH(aXelf * msx, False)
                    Dim pLeftRed = _MyTrassa.GetRedZemPiket(aXelf * msx)

                    If pLeft Is Nothing Then
                        pLeft = _MyTrassa.RelefLines(0).pGetCurrentH(aXelf * msx - 0.01, False)
                    End If
                    If pLeftRed Is Nothing Then
                        pLeftRed = _MyTrassa.GetRedZemPiket(aXelf * msx - 0.01)
                    End If

                    If Not (pLeftRed Is Nothing) Then
                        Return StdVal_ToString(pLeftRed.H1.H - EditObj.AXE.base.H1.H - minR - EditObj.SelectSWmetrs, "#0.00")
                    End If

                    If Not pLeft Is Nothing Then
                        Return StdVal_ToString(pLeft.H1.H - EditObj.AXE.base.H1.H - minR - EditObj.SelectSWmetrs, "#0.00")
                    End If

                    Return "0"
                Catch ex As Exception
                    Return "0"
                End Try

            End Get
            Set(ByVal Value As String)
                SET_ZAL_RIGHT(Value)
            End Set
        End Property

        ''' <summary>
        ''' Right-end counterpart of SET_ZAL_LEFT. It holds the ground height in a descrH and
        ''' finishes through the HRight setter. A missing ground point again makes the edit do
        ''' nothing.
        ''' </summary>
        Public Sub SET_ZAL_RIGHT(ByVal value As String)
            Try
                Dim minR = GetRadiusForSetValH()

                Dim aXelf = EditObj.AXE.base.x
                Dim msx = _MyTrassa.ms.x

                Dim pLeft = _MyTrassa.RelefLines(0).pGetCurrentH(aXelf * msx, False)
                Dim pLeftRed = _MyTrassa.GetRedZemPiket(aXelf * msx)

                If pLeft Is Nothing Then
                    pLeft = _MyTrassa.RelefLines(0).pGetCurrentH(aXelf * msx - 0.01, False)
                End If
                If pLeftRed Is Nothing Then
                    pLeftRed = _MyTrassa.GetRedZemPiket(aXelf * msx - 0.01)
                End If
                Dim pDox As descrH
                pDox = Nothing
                If Not pLeft Is Nothing Then
                    pDox = New descrH(pLeft.H1.H, "не определен")
                End If


                ' Red ground overrides the relief point when both exist.
                If Not (pLeftRed Is Nothing) Then
                    pDox = New descrH(pLeftRed.H1.H, "не определен")
                End If
                Dim valMet As Double = 0
                StdVal_SetHval(value, valMet, True, True)
                Dim pZEM As Double = pDox.H - valMet

                Dim newXVal As Double
                StdVal_SetHval(pZEM, newXVal, True, True)
                Dim descrx As descrH
                descrx = New descrH(newXVal, "не определен")
                Me.HRight = descrx.FH(True, "#.00")
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Converts an elevation typed in the route's marking convention into the stored axis
        ''' elevation, using the project radius. A bottom mark ("низ") is raised by the radius, a
        ''' top mark ("верх") is lowered by it, and any other mark is kept as entered.
        ''' </summary>
        Private Function SetVal_OtmetkaByType(ByVal str_val As String) As Double
            Dim val As Double
            StdVal_SetHval(str_val, val, True, True)
            Try
                Dim Trassa = EditObj.MyTrassa
                Dim R As Double = EditObj.GetProjectRadius()
                ' Example: Type_Otm "низ", radius 0.08 and input 100.00 give 100.08. If the route
                ' or the radius cannot be read, the parsed value is returned unchanged.
                If (Trassa.Type_Otm = "низ") Then
                    Return val + R
                ElseIf (Trassa.Type_Otm = "верх") Then
                    Return val - R
                Else
                    Return val
                End If
            Catch ex As Exception
                Return val
            End Try
        End Function

        ''' <summary>
        ''' Left-end elevation in the route's marking convention. The getter adds SelectSWmetrs to
        ''' GetVal_OtmetkaByType(False). The setter converts with SetVal_OtmetkaByType and subtracts
        ''' SelectSWmetrs before storing AXE.H1.H.
        ''' </summary>
        <System.ComponentModel.DisplayName("Отм. слева")>
        <System.ComponentModel.Description("Отметка слева, м.")>
        <System.ComponentModel.Category("Геометрия")>
        <DynamicPropertyFilterAttribute("IsKam", "False")>
        Public Property HLeft() As String
            Get
                Dim p = EditObj.GetVal_OtmetkaByType(False)
                Return StdVal_ToString(p + EditObj.SelectSWmetrs, F_PIK_PR())
            End Get
            Set(ByVal value As String)
                'Если тип не самотек,то выставляем отметку справа если не было соединения "БЕЗ ККС"   
                Dim oldHLeft As Double = EditObj.AXE.H1.H
                Dim AXEH1 As Double = SetVal_OtmetkaByType(value)
                EditObj.AXE.H1.H = AXEH1 - EditObj.SelectSWmetrs
                Dim peredN = EditObj.GetPrevTrb(1)
                ' With no previous segment this is the route's first point, so the elevation is
                ' copied into TrassaPiket.x and the segment data is saved. Otherwise the previous
                ' segment's right end follows only on non-gravity routes where no LV_Trb link
                ' exists.
                If peredN Is Nothing Then
                    EditObj.MyTrassa.TrassaPiket.x = EditObj.AXE.H1.H
                    _MyTrassa.SaveLocal_Data_Segments(False, False, True)
                Else
                    'Вперед не выставляем, если было соединение или любой БЕЗ ККС.
                    If EditObj.MyTrassa.IsSamotek(False) = False And EditObj.LV_Trb Is Nothing Then
                        peredN.AXE.base.H1.H = EditObj.AXE.H1.H
                    End If

                End If
                ' A linked LV_Trb always receives the new elevation at its right end, whatever the
                ' route type, so linked ends stay equal.
                If Not EditObj.LV_Trb Is Nothing Then EditObj.LV_Trb.AXE.base.H1.H = EditObj.AXE.H1.H
                ' Reassigning the same selection makes the property grid read every row again,
                ' which shows the changed neighbour values and the recomputed depths.
                If Not (Fmain_ Is Nothing) Then
                    Fmain_.PropObj.SelectedObjects = Fmain_.EditorObjs
                End If
            End Set
        End Property
        ''' <summary>
        ''' Mirror of HLeft for the right end. It stores AXE.base.H1.H, writes TrassaPiket.y on the
        ''' last segment, moves the next segment's start on non-gravity routes without an RV_Trb
        ''' link, and always updates a linked RV_Trb.
        ''' </summary>
        <System.ComponentModel.DisplayName("Отм. справа")>
        <System.ComponentModel.Description("Отметка справа, м.")>
        <System.ComponentModel.Category("Геометрия")>
        <DynamicPropertyFilterAttribute("IsKam", "False")>
        Public Property HRight() As String
            Get
                Dim p = EditObj.GetVal_OtmetkaByType(True)
                Return StdVal_ToString(p + EditObj.SelectSWmetrs, F_PIK_PR())
            End Get
            Set(ByVal value As String)
                Dim AXEH1 As Double = SetVal_OtmetkaByType(value)
                EditObj.AXE.base.H1.H = AXEH1 - EditObj.SelectSWmetrs
                Dim nextN = EditObj.GetNextTrb(1)


                If nextN Is Nothing Then
                    EditObj.MyTrassa.TrassaPiket.y = EditObj.AXE.base.H1.H
                    _MyTrassa.SaveLocal_Data_Segments(False, False, True)
                Else
                    If EditObj.MyTrassa.IsSamotek(False) = False And EditObj.RV_Trb Is Nothing Then
                        nextN.AXE.H1.H = EditObj.AXE.base.H1.H
                    End If
                End If
                If Not EditObj.RV_Trb Is Nothing Then
                    EditObj.RV_Trb.AXE.H1.H = EditObj.AXE.base.H1.H
                End If
                If Not (Fmain_ Is Nothing) Then
                    Fmain_.PropObj.SelectedObjects = Fmain_.EditorObjs
                End If
            End Set
        End Property

        ''' <summary>
        ''' Slope of the segment. The setter keeps the end named by FixatorSize fixed and moves the
        ''' other end by slope times Dist(False). Neighbours then follow by the same rules as HLeft
        ''' and HRight, widened by the auto-levelling choice.
        ''' </summary>
        <System.ComponentModel.DisplayName("Уклон")>
        <System.ComponentModel.Description("Уклон трубы")>
        <System.ComponentModel.Category("Геометрия")>
        <DynamicPropertyFilterAttribute("IsKam", "False")>
        Public Property Uklon() As String
            Get

                Return StdVal_ToString(EditObj.func_Uklon(), F_UKL)
            End Get
            Set(ByVal Value As String)

                Dim ukl As Double
                StdVal_SetHval(Value, ukl, True, True)
                ' Example with the left end fixed: H1 100.00, slope 0.005 and Dist 40 put the
                ' right end at 100.20. With the right end fixed, the same numbers put the left end
                ' at 99.80.
                If FixatorSize = "слева" Then
                    EditObj.AXE.base.H1.H = EditObj.AXE.H1.H + ukl * EditObj.Dist(False)
                    If Not EditObj.RV_Trb Is Nothing Then
                        EditObj.RV_Trb.AXE.H1.H = EditObj.AXE.base.H1.H
                    End If
                    Dim nextN = EditObj.GetNextTrb(1)

                    ' On the last segment the new right elevation goes to TrassaPiket.y. Otherwise
                    ' the next segment's start follows when there is no RV_Trb link and the route
                    ' is non-gravity or auto-levelling is "Да". On gravity routes with "Да" it
                    ' also follows when such a link exists.
                    If nextN Is Nothing Then
                        EditObj.MyTrassa.TrassaPiket.y = EditObj.AXE.base.H1.H
                    Else
                        'Вперед не выставляем, если было соединение или любой БЕЗ ККС.
                        If (EditObj.MyTrassa.IsSamotek(False) = False Or FixatorAutoCalc = "Да") And
                                EditObj.RV_Trb Is Nothing Then
                            nextN.AXE.H1.H = EditObj.AXE.base.H1.H
                        End If
                        If (EditObj.MyTrassa.IsSamotek(False) = True And FixatorAutoCalc = "Да") Then
                            nextN.AXE.H1.H = EditObj.AXE.base.H1.H
                        End If

                    End If

                Else
                    EditObj.AXE.H1.H = EditObj.AXE.base.H1.H - ukl * EditObj.Dist(False)
                    If Not EditObj.LV_Trb Is Nothing Then
                        EditObj.LV_Trb.AXE.base.H1.H = EditObj.AXE.H1.H
                    End If
                    ' Right-fixed branch. On the first segment the new left elevation goes to
                    ' TrassaPiket.x. Otherwise the previous segment's end follows under the same
                    ' conditions that the left-fixed branch uses for the next segment.
                    Dim peredN = EditObj.GetPrevTrb(1)
                    If peredN Is Nothing Then
                        'Первый участок то выставляем отметку первой точки 
                        EditObj.MyTrassa.TrassaPiket.x = EditObj.AXE.H1.H

                    Else
                        'Вперед не выставляем, если было соединение или любой БЕЗ ККС.
                        If (EditObj.MyTrassa.IsSamotek(False) = False Or FixatorAutoCalc = "Да") And
                                EditObj.LV_Trb Is Nothing Then
                            peredN.AXE.base.H1.H = EditObj.AXE.H1.H
                        End If
                        If EditObj.MyTrassa.IsSamotek(False) = True And FixatorAutoCalc = "Да" Then
                            peredN.AXE.base.H1.H = EditObj.AXE.H1.H
                        End If
                    End If
                End If
                If Not (Fmain_ Is Nothing) Then
                    Fmain_.PropObj.SelectedObjects = Fmain_.EditorObjs
                End If

            End Set
        End Property
        ''' <summary>
        ''' Selects which end Uklon keeps fixed. The value is held in FixatorSize rather than on the
        ''' segment, and it defaults to "слева" the first time it is read.
        ''' </summary>
        <System.ComponentModel.DisplayName("Фиксатор")>
        <System.ComponentModel.Description("Указывает, с какой стороны необходимо зафиксировать отметку для изменения уклона участка.")>
        <System.ComponentModel.TypeConverter(GetType(DynamicPropertyList))>
        <System.ComponentModel.Category(" Общие")>
        <DynamicPropertyFilterAttribute("IsKam", "False")>
        Public Property FixatorPiket As String
            Get
                If (FixatorSize Is Nothing) Then
                    FixatorSize = "слева"
                End If
                Return FixatorSize
            End Get
            Set(value As String)
                ' After a change, the project selector is refreshed and the grid is reloaded. When
                ' no editor objects are selected, the grid falls back to the active route's
                ' editor.
                FixatorSize = value
                If Not (Fmain_ Is Nothing) Then
                    Fmain_.Project_Selector_Set()
                    If (Fmain_.EditorObjs Is Nothing) Then
                        Fmain_.PropObj.SelectedObject = psm_User.functions.ActiveTrassaE()
                    Else
                        Fmain_.PropObj.SelectedObjects = Fmain_.EditorObjs
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' True on gravity-flow routes. It filters the border tray, beam auto-calculation and
        ''' auto-levelling rows. A missing route gives False.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property ShowAutoCalc As Boolean
            Get
                Try
                    Return EditObj.MyTrassa.IsSamotek(False)
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Stores the chosen text on the segment unchanged; no beam is recalculated here.
        ''' </summary>
        <System.ComponentModel.DisplayName("Автовычисл. балки")>
        <System.ComponentModel.Description("Указывает, следует ли автоматически вычислять контрукцию балки и блоков ФБС на участке самотечной сети Д 100-200 мм.")>
        <System.ComponentModel.TypeConverter(GetType(DynamicPropertyList))>
        <System.ComponentModel.Category(" Общие")>
        <DynamicPropertyFilterAttribute("ShowAutoCalc", "True")>
        Property AutoCalcBeam() As String
            Get
                Return EditObj.AutoCalcBeam
            End Get
            Set(ByVal Value As String)
                EditObj.AutoCalcBeam = Value
            End Set
        End Property
        ''' <summary>
        ''' Auto-levelling choice read by the Uklon setter. It is kept in FixatorAutoCalc and
        ''' defaults to "Нет"; only the exact text "Да" enables the extra neighbour updates there.
        ''' </summary>
        <System.ComponentModel.DisplayName("Автовыравнивание")>
        <System.ComponentModel.Description("Указывает, следует ли приравнивать отметки участков фиксированной стороны. при изменении уклона.")>
        <System.ComponentModel.TypeConverter(GetType(DynamicPropertyList))>
        <System.ComponentModel.Category(" Общие")>
        <DynamicPropertyFilterAttribute("ShowAutoCalc", "True")>
        Public Property AutoCalcPiket As String
            Get
                If (FixatorAutoCalc Is Nothing) Then
                    FixatorAutoCalc = "Нет"
                End If
                Return FixatorAutoCalc
            End Get
            Set(value As String)
                FixatorAutoCalc = value
                If Not (Fmain_ Is Nothing) Then
                    If (Fmain_.EditorObjs Is Nothing) Then
                        Fmain_.PropObj.SelectedObject = psm_User.functions.ActiveTrassaE()
                    Else
                        Fmain_.PropObj.SelectedObjects = Fmain_.EditorObjs
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' The material is chosen from a DynamicPropertyList and stored on the segment as text.
        ''' </summary>
        <System.ComponentModel.DisplayName("Материал")>
        <System.ComponentModel.Description("Материал из которого изготавливается труба (Имя каталога труб из базы данных).")>
        <System.ComponentModel.TypeConverter(GetType(DynamicPropertyList))>
        <System.ComponentModel.Category(" Общие")>
        <DynamicPropertyFilterAttribute("IsKam", "False")>
        Public Property Mater() As String
            Get
                Return EditObj.Mater
            End Get
            Set(ByVal Value As String)
                If Me.IsKam Then
                    EditObj.Mater = ""
                End If
                EditObj.Mater = Value
            End Set
        End Property


#End Region

#Region " Дополнительные объекты "
        ''' <summary>
        ''' The plate and insulation rows are filtered on these flags, which are True only while the
        ''' segment already holds the corresponding object.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property IsVisPlit As Boolean
            Get
                Return EditObj.Plita IsNot Nothing
            End Get
        End Property
        <Browsable(False)>
        Public ReadOnly Property IsVisTep As Boolean
            Get
                Return EditObj.TpIzo IsNot Nothing
            End Get
        End Property
        <System.ComponentModel.DisplayName("Плиты")>
        <System.ComponentModel.Description("Железобетонные плиты")>
        <DynamicPropertyFilterAttribute("IsVisPlit", "True")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        Public Property Plita() As Plit
            Get
                Return EditObj.Plita
            End Get
            Set(ByVal Value As Plit)
                EditObj.Plita = Value
            End Set
        End Property
        <System.ComponentModel.DisplayName("Теплоизоляция")>
        <System.ComponentModel.Description("Теплоизоляционный блок")>
        <DynamicPropertyFilterAttribute("IsVisTep", "True")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        Public Property Teplo() As TeploIzo
            Get
                Return EditObj.TpIzo
            End Get
            Set(ByVal Value As TeploIzo)
                EditObj.TpIzo = Value
            End Set
        End Property

        ''' <summary>
        ''' Gives the constructor the cross-section name: the segment's prSecEn name when present,
        ''' otherwise an empty string. If reading the segment throws, the route's default section
        ''' name is tried, and any further failure gives an empty string.
        ''' </summary>
        Private Function GetNameSec() As String
            Try
                If EditObj IsNot Nothing Then
                    If EditObj.prSecEn IsNot Nothing Then
                        Return EditObj.prSecEn.Name
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            Catch ex As Exception
                Try
                    Return EditObj.MyTrassa.prdefSec.Name
                Catch ex1 As Exception : Return ""
                End Try
            End Try
        End Function
        ''' <summary>
        ''' Both section rows store the chosen name and pass it to ObjAcCmd.COMM_SET_SEC_TRUBA. The
        ''' last argument is False for this route's list and True for the full library list.
        ''' </summary>
        <System.ComponentModel.DisplayName("Сечения этой сети")>
        <System.ComponentModel.Description("Список имен поперечных сечений, ранее выбранных для участков проектируемой сети.")>
        <System.ComponentModel.TypeConverter(GetType(DynamicPropertyList))>
        <DynamicPropertyFilterAttribute("IsTPS", "True")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        Public Property PR_SEC_LOCAL_LIST() As String
            Get
                Return _PRSEC
            End Get
            Set(ByVal Value As String)
                _PRSEC = Value
                ObjAcCmd.COMM_SET_SEC_TRUBA(EditObj, Value, False)
            End Set
        End Property
        <System.ComponentModel.DisplayName("Все сечения")>
        <System.ComponentModel.Description("Полный список имен поперечных сечений в из библиотеки.")>
        <System.ComponentModel.TypeConverter(GetType(DynamicPropertyList))>
        <DynamicPropertyFilterAttribute("IsTPS", "True")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        Public Property PR_SEC_ALL_LIST() As String
            Get
                Return _PRSEC_ALL
            End Get
            Set(ByVal Value As String)
                _PRSEC_ALL = Value
                ObjAcCmd.COMM_SET_SEC_TRUBA(EditObj, Value, True)
            End Set
        End Property
        ''' <summary>
        ''' These initializers run before the constructor body assigns EditObj, so GetNameSec sees
        ''' Nothing here; the constructor then fills both section fields from the segment.
        ''' </summary>
        Private _PRSEC As String = GetNameSec()
        Private _PRSEC_ALL As String = GetNameSec()
        ''' <summary>
        ''' Route types that may carry a casing, a storage tank or a sleeve; the three rows further
        ''' below are filtered on this flag.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property IsVisFut As Boolean
            Get
                Try
                    Dim tp = EditObj.MyTrassa.TypeComm
                    Return tp = "Газопровод" Or tp = "Водопровод" Or _
                    tp = "Дождевая канализация" Or tp = "Дренаж" Or tp = "Бытовая канализация" Or
                    tp = "Сеть электроснабжения от 110 кВ" Or
                    tp = "Телефонная канализация" Or tp = "Напорная канализация" Or tp = "Кабельная канализация"
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' VB evaluates And before Or, so LColVis matters only for "Водопровод" and "Напорная
        ''' канализация". For the other listed types the flag is True whatever LColVis holds.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property IsLeftVisCol As Boolean
            Get
                Dim typeK = EditObj.MyTrassa.TypeComm
                Return (EditObj.LColVis = True And typeK = "Водопровод") Or
                       (typeK = "Дождевая канализация" Or typeK = "Дренаж" Or
                       typeK = "Бытовая канализация" Or typeK = "Телефонная канализация" Or typeK = "Кабельная канализация" Or typeK = "Теплосеть" Or
                       typeK = "Напорная канализация" And EditObj.LColVis = True)
            End Get
        End Property
        ''' <summary>
        ''' Same rule for the right well, using RColVis.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property IsRightVisCol As Boolean
            Get
                Dim typeK = EditObj.MyTrassa.TypeComm
                Return (EditObj.RColVis = True And typeK = "Водопровод") Or
                       (typeK = "Дождевая канализация" Or typeK = "Дренаж" Or
                       typeK = "Бытовая канализация" Or typeK = "Телефонная канализация" Or typeK = "Кабельная канализация" Or typeK = "Теплосеть" Or
                        typeK = "Напорная канализация" And EditObj.RColVis = True)
            End Get
        End Property
        ''' <summary>
        ''' Gas-only flag that filters the control tube row; a missing route gives False.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property ISGAZ As Boolean
            Get
                Try
                    Return EditObj.MyTrassa.TypeComm = "Газопровод"
                Catch ex As Exception
                    Return False
                End Try

            End Get
        End Property
        ''' <summary>
        ''' True for gas or heat-network routes; it filters the symbolic crane row.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property ISGAZ_TPS As Boolean
            Get
                Try
                    Return EditObj.MyTrassa.TypeComm = "Газопровод" Or EditObj.MyTrassa.TypeComm = "Теплосеть"
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property IS_TPS As Boolean
            Get
                Try
                    Return EditObj.MyTrassa.TypeComm = "Теплосеть"
                Catch ex As Exception
                    Return False
                End Try

            End Get
        End Property
        ''' <summary>
        ''' True for rain sewer, domestic sewer and drainage routes; it filters the hydraulic data
        ''' row.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property ISVodKan As Boolean
            Get
                Try
                    Return EditObj.MyTrassa.TypeComm = "Дождевая канализация" Or EditObj.MyTrassa.TypeComm = "Бытовая канализация" Or EditObj.MyTrassa.TypeComm = "Дренаж"
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Read-only here, so the segment's qDef object itself cannot be replaced from this row.
        ''' </summary>
        <System.ComponentModel.DisplayName("Гидравл. хар-ки")>
        <System.ComponentModel.Description("Данные гидравлических характеристик")>
        <DynamicPropertyFilterAttribute("ISVodKan", "True")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        Public ReadOnly Property Q_DEF As Q_definition
            Get
                Return EditObj.qDef
            End Get
        End Property
        <System.ComponentModel.DisplayName("Футляр")>
        <System.ComponentModel.Description("Данные проектируемого футляра")>
        <DynamicPropertyFilterAttribute("IsVisFut", "True")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        Public Property PR_FUTLAR() As psmFutlar
            Get
                Return EditObj.prFut
            End Get
            Set(ByVal Value As psmFutlar)
                EditObj.prFut = Value

            End Set
        End Property
        <System.ComponentModel.DisplayName("Накопительная емкость")>
        <System.ComponentModel.Description("Параметры накопительной емкости")>
        <DynamicPropertyFilterAttribute("IsVisFut", "True")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        Public Property PR_EMKOST() As psmEmkost
            Get
                Return EditObj.prEmk
            End Get
            Set(ByVal Value As psmEmkost)
                EditObj.prEmk = Value

            End Set
        End Property
        ''' <summary>
        ''' The sleeve uses the same psmFutlar type as the casing row but is stored separately, in
        ''' prOboyma.
        ''' </summary>
        <System.ComponentModel.DisplayName("Обойма")>
        <System.ComponentModel.Description("Данные проектируемой обоймы")>
        <DynamicPropertyFilterAttribute("IsVisFut", "True")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        Public Property PR_OBOYMA() As psmFutlar
            Get
                Return EditObj.prOboyma
            End Get
            Set(ByVal Value As psmFutlar)
                EditObj.prOboyma = Value

            End Set
        End Property

        ''' <summary>
        ''' Every row from here to the end of the class is XmlIgnore, so it is left out when this
        ''' adapter is serialized to XML.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        <System.ComponentModel.DisplayName("Контрольная трубка")>
        <System.ComponentModel.Description("Данные для контрольной трубки")>
        <DynamicPropertyFilterAttribute("ISGAZ", "True")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        Public Property eContTRb() As ControlTruba
            Get
                Return EditObj.TrbControl
            End Get
            Set(ByVal Value As ControlTruba)
                EditObj.TrbControl = Value
            End Set
        End Property
        ''' <summary>
        ''' This row has no filter attribute, so it is offered for every route type.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        <System.ComponentModel.DisplayName("Тройниковое ответвление")>
        <System.ComponentModel.Description("Тройниковое ответвление в ППУ изоляции для спускников ТС")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        Public Property eTroinicTRb() As Troinik_otvetvlenie
            Get
                Return EditObj.Troynic
            End Get
            Set(ByVal Value As Troinik_otvetvlenie)
                EditObj.Troynic = Value
            End Set
        End Property
        <System.Xml.Serialization.XmlIgnore()>
        <System.ComponentModel.DisplayName("Кран типовой")>
        <System.ComponentModel.Description("Данные размещения крана типового по справочнику")>
        <DynamicPropertyFilterAttribute("ISTPS", "True")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        Public Property PPU_Kran() As Kran_PPU
            Get
                Return EditObj.trb_Kran_PPU
            End Get
            Set(ByVal Value As Kran_PPU)
                EditObj.trb_Kran_PPU = Value
            End Set
        End Property
        ''' <summary>
        ''' Stored in Kran but typed ControlTruba, the same type as the control tube row.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        <System.ComponentModel.DisplayName("Кран усл.об.")>
        <System.ComponentModel.Description("Данные размещения крана условным обозначением")>
        <DynamicPropertyFilterAttribute("ISGAZ_TPS", "True")>
        <System.ComponentModel.Category("Дополнительные объекты")>
        Public Property eKran() As ControlTruba
            Get
                Return EditObj.Kran
            End Get
            Set(ByVal Value As ControlTruba)
                EditObj.Kran = Value
            End Set
        End Property

#End Region

#Region " Данные колодцев "

        ''' <summary>
        ''' Each read wraps the segment and its left well data in a new EditorVallevo. The setter
        ''' keeps only the wrapped EditObj from the value it receives.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        <System.ComponentModel.DisplayName("Колодец слева")>
        <System.ComponentModel.Description("Данные колодца слева от участка")>
        <DynamicPropertyFilterAttribute("IsLeftVisCol", "True")>
        <System.ComponentModel.Category("Колодцы участка")>
        Public Property eDtColLeft() As EditorVallevo
            Get
                Return New EditorVallevo(EditObj, EditObj.dtColLeft)
            End Get
            Set(ByVal Value As EditorVallevo)
                EditObj.dtColLeft = Value.EditObj
            End Set
        End Property
        ''' <summary>
        ''' A segment's right well is the next segment's left well. When a next segment exists, its
        ''' dtColLeft is shown and written, so both segments edit one record. Only the last segment
        ''' uses its own dtColRight.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        <System.ComponentModel.DisplayName("Колодец справа")>
        <System.ComponentModel.Description("Данные колодца справа от участка")>
        <DynamicPropertyFilterAttribute("IsRightVisCol", "True")>
        <System.ComponentModel.Category("Колодцы участка")>
        Public Property eDtColRight() As EditorVallevo
            Get
                Dim nextT = EditObj.GetNextTrb(1)
                If Not nextT Is Nothing Then
                    Return New EditorVallevo(nextT, nextT.dtColLeft)
                End If
                Return New EditorVallevo(EditObj, EditObj.dtColRight)
            End Get
            Set(ByVal Value As EditorVallevo)
                Dim nextT = EditObj.GetNextTrb(1)
                If Not nextT Is Nothing Then
                    nextT.dtColLeft = Value.EditObj
                    ' Leaving here means dtColRight is never written for a segment that has a next
                    ' segment.
                    Exit Property
                End If
                EditObj.dtColRight = Value.EditObj
            End Set
        End Property

#End Region
        ''' <summary>
        ''' Offset of the horizontal dimension lines from the reference horizon, stored on the
        ''' segment unchanged.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        <System.ComponentModel.DisplayName("Высота привязок")>
        <System.ComponentModel.Description("Устанавливает, сколько нужно отступить от условного " + vbCrLf +
                                           "горизонта для размещения горизонтальных привязок на участке сети")>
        <System.ComponentModel.Category(" Общие")>
        Property HPriv As Double
            Get
                Return EditObj.HPriv
            End Get
            Set(value As Double)
                EditObj.HPriv = value
            End Set
        End Property
    End Class
End Namespace
