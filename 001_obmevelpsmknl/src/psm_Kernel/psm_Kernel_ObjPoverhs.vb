Imports System.Drawing

Namespace psm_Kernel

    <Serializable()> Public Class Historys
        Inherits System.Collections.CollectionBase

        Public Sub Add(ByVal item As Stack)
            ' Any error from List.Add is swallowed, so a failed add leaves Count unchanged and
            ' raises nothing.
            On Error Resume Next
            List.Add(item)
        End Sub

        Public Sub Remove(ByVal Index As Integer)
            ' Valid indexes are 0..Count-1; on an empty collection every index throws.
            If Index > Count - 1 Or Index < 0 Then
                Throw New _
                 ArgumentOutOfRangeException("Индекс вне диапазона")
            End If
            List.RemoveAt(Index)
        End Sub

        Default Public Property Item(ByVal index As Integer) As Stack
            Get
                ' Returns Nothing alike for an empty slot, an index outside 0..Count-1 and an
                ' entry that is not a Stack, so callers cannot tell these cases apart.
                Try
                    If List.Item(index) IsNot Nothing Then
                        Return CType(List.Item(index), Stack)
                    Else
                        Return Nothing
                    End If
                Catch ex As Exception
                    Return Nothing
                End Try

            End Get
            Set(ByVal Value As Stack)
                ' There is no range check here; a bad index throws from the underlying list.
                List.Item(index) = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Наименование и параметры объекта поверхности
    ''' </summary>
    <Serializable()> Public Class ObjPoverh
        Inherits sys_filter_propertyBase
        Public AXE As piket 'профиль, к которому привязан объект отображения
        Public _TypeObj As String 'Тип объекта отображения - опора,здание,дорога
        Public _SubTypeObj As String
        Private _ProfPos As piket
        Public PovRight As String ' оглавление поверх слева
        Public PntRight As psm_point2d 'точка привязки поверх слева
        Public PovLeft As String ' оглавление поверх справа
        Public PntLeft As psm_point2d 'точка привязки справа
        Public MyTruba As Communic 'Коллектор- труба

        '======== для опоры ================
        Private _opNum As String 'номер на схеме
        Private _opStartNum As Integer = -1 'номер от которого начать разметку опор
        Private _opH As Integer              'Размер опоры в мм поперек оси объекта
        Private _opL As Integer              'размер опоры в мм вдоль оси объекта
        Private _opMode As String = "Вручную, от заданной точки" 'вид расстановки
        Private _opDist As Integer            'расстояние сврехустанавливаемой опношения к базовой точке вставки ( вдоль оси объекта )
        Private _opCountCreate As Integer = 1 'количество создаваемых опор
        Private _opCreateble As Boolean       'отображать как не диалоговое
        Private _opEditor As Boolean          'отображать как диалоговое окно
        Private _HSt As String = "<Не определен>"
        ''' <summary>
        ''' Высота надземной части здания в метрах
        ''' </summary>
        Private _HH As Double = 3  'Высота надземной части в метрах
        ''' <summary>
        ''' Высота подземной части здания в метрах
        ''' </summary>
        Private _H_Podval As Double = 1 'высота подземной части в метрах
        Private _ZdEtazhCount As Integer = 0

        Private _ZdEtH As Double = 3 'высота этажа
        Private _ZdMat As String ' здание, матриал
        Private _Zd_Type As String ' здание,тип
        Private _Zd_H As Double 'здание, высота

        ''' <summary>
        ''' Возвращает истину, если объект является котлованом
        ''' </summary>
        Public Function IsCotlovan() As Boolean
            ' Name.ToUpper throws NullReferenceException when _TypeObj is Nothing, as it is after
            ' the parameterless constructor.
            If Me.Name.ToUpper = "Котлован".ToUpper Then Return True Else Return False
        End Function

        ''' <summary>
        ''' Возвращает профиль для отрисовки на схеме
        ''' </summary>
        <ComponentModel.Browsable(False)> Public Property ProfPos As piket
            Get
                Return _ProfPos
            End Get
            Set(value As piket)
                _ProfPos = value
            End Set
        End Property
        ''' <summary>
        ''' Возвращает наименование объекта
        ''' </summary>
        <ComponentModel.Browsable(False)> Public ReadOnly Property Name As String
            Get
                Return _TypeObj
            End Get
        End Property

        ''' <summary>
        ''' Возвращает и задает подтип создаваемого объекта
        ''' </summary>
        <ComponentModel.DisplayName("Тип")> <ComponentModel.Description("Тип объекта")> <ComponentModel.Category(" Общие")> <ComponentModel.TypeConverter(GetType(sys_prFilter.DynamicPropertyList))> Public Property SubTypeObj As String
            Get
                Return _SubTypeObj
            End Get
            Set(value As String)
                _SubTypeObj = value
            End Set
        End Property
        ''' <summary>
        ''' XmlSerializer needs this public parameterless constructor to rebuild the object in Copy.
        ''' It leaves _TypeObj Nothing.
        ''' </summary>
        Sub New()

        End Sub
        ''' <summary>
        ''' Инициализирует класс объекта 
        ''' </summary>
        ''' <param name="_axe">Ось сети</param>
        ''' <param name="_Name">Наименование объекта</param>
        ''' <param name="myTrb">Коллектор- труба</param>
        Public Sub New(ByVal _axe As piket, ByVal _Name As String, ByVal myTrb As Communic, _subType As String)
            AXE = _axe
            _TypeObj = _Name
            MyTruba = myTrb
            _SubTypeObj = _subType
        End Sub
        ''' <summary>
        ''' Создает новый объект согласно заданному типу
        ''' </summary>
        Public Sub New(ByVal _Name As String, ByVal aopH As Integer, ByVal aopL As Integer, _subType As String)
            ' AXE and MyTruba stay Nothing with this constructor, so FindById skips such an
            ' item.
            _opH = aopH
            _opL = aopL
            _TypeObj = _Name
            _SubTypeObj = _subType
        End Sub
        ''' <summary>
        ''' Провеодит дубликацию объекта меднными и возвращает дубликат
        ''' </summary>
        Public Function Copy() As ObjPoverh
            ' The copy is a new object graph: AXE, ProfPos and MyTruba are rebuilt from XML rather
            ' than shared with the source. Any serialization failure makes Copy return Nothing, so
            ' callers must check for it.
            Try

                ' XmlSerializer writes only public fields and public read/write properties. The
                ' XmlIgnore members opStartNum, opCountCreate and opCreateble therefore come back
                ' at their initial values (-1, 1, False). The read-only Name is restored only
                ' through the public _TypeObj field.
                Dim serializer As New Xml.Serialization.XmlSerializer(GetType(ObjPoverh))

                ' вместо файла используем TextWriter
                Dim writer As New System.Text.StringBuilder
                Dim swriter As New System.IO.StringWriter(writer, Globalization.CultureInfo.InvariantCulture)
                ' Deserialization runs the property setters. Hpodval, floor count and floor height
                ' go through their checks again, and Zd_H may be recomputed from floors times
                ' floor height.
                Dim p As ObjPoverh

                ' сериализуем в XML
                serializer.Serialize(swriter, Me)

                ' теперь надо их считать...
                Dim reader As New IO.StringReader(writer.ToString)

                ' используем XmlSerializer, предоставляемый .NET, вместо создания 
                ' собственного форматера
                p = CType(serializer.Deserialize(reader), ObjPoverh)
                Return p

            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        'далее описаны параметры объекта опора первого компонента
        <ComponentModel.DisplayName("Номер")> <ComponentModel.Description("Номер опоры")> <sys_prFilter.DynamicPropertyFilter("opEditor", "True")> <ComponentModel.Category(" Общие")> Public Property opNum() As String
            Get
                Return Me._opNum
            End Get
            Set(ByVal Value As String)
                Me._opNum = Value
            End Set
        End Property
        <Xml.Serialization.XmlIgnore()> <ComponentModel.DisplayName("Начать с номера")> <ComponentModel.Description("Указывает с какого номера начать нумеровать опоры")> <sys_prFilter.DynamicPropertyFilter("Name", "Опора")> <ComponentModel.Category(" Общие")> Public Property opStartNum As Integer
            Get
                Return Me._opStartNum
            End Get
            Set(ByVal Value As Integer)
                ' Zero and negative values are all stored as -1, the value the field starts with;
                ' e.g. 0 → -1, 5 → 5.
                If Value <= 0 Then Value = -1
                Me._opStartNum = Value
            End Set
        End Property
        <ComponentModel.DisplayName("Размер поперёк, мм.")> <ComponentModel.Description("Размер опоры поперек оси сети, мм.")> <sys_prFilter.DynamicPropertyFilter("opCreateble", "True")> <ComponentModel.Category("Геометрия")> Property opH() As Integer
            Get
                Return Me._opH
            End Get
            Set(ByVal Value As Integer)
                Me._opH = Value
            End Set
        End Property
        <ComponentModel.DisplayName("Размер вдоль, мм.")> <ComponentModel.Description("Размер опоры вдоль оси сети, мм.")> <sys_prFilter.DynamicPropertyFilter("Name", "Опора")> <ComponentModel.Category("Геометрия")> Property opL() As Integer
            Get
                Return Me._opL
            End Get
            Set(ByVal Value As Integer)
                Me._opL = Value
            End Set
        End Property
        <ComponentModel.DisplayName("Способ размещения")> <ComponentModel.Description("Способ размещения опор")> <sys_prFilter.DynamicPropertyFilter("Name", "Опора")> <ComponentModel.Category(" Общие")> <ComponentModel.TypeConverter(GetType(sys_prFilter.DynamicPropertyList))> Property opMode() As String
            Get
                Return Me._opMode
            End Get
            Set(ByVal Value As String)
                Me._opMode = Value
            End Set
        End Property
        <ComponentModel.DisplayName("Дистанция, мм.")> <ComponentModel.Description("Указывает на какое расстояние (в мм.) сместить объект от точки вставки вдоль оси сети")> <sys_prFilter.DynamicPropertyFilter("opCreateble", "True")> <ComponentModel.Category("Геометрия")> Property opDist() As Integer
            Get
                Return Me._opDist
            End Get
            Set(ByVal Value As Integer)
                Me._opDist = Value
            End Set
        End Property
        <Xml.Serialization.XmlIgnore()> <ComponentModel.DisplayName("Количество")> <ComponentModel.Description("Количество создаваемых опор")> <sys_prFilter.DynamicPropertyFilter("opCreateble", "True")> <ComponentModel.Category(" Общие")> Property opCountCreate() As Integer
            Get
                Return Me._opCountCreate
            End Get
            Set(ByVal Value As Integer)
                Me._opCountCreate = Value
            End Set
        End Property
        <ComponentModel.Browsable(False)> <Xml.Serialization.XmlIgnore()> Property opCreateble() As Boolean
            Get
                ' True only for a support ("Опора") with the flag set. opEditor is the reverse for
                ' supports, and for every other object both are False. The grid shows opNum in
                ' editor mode and opH, opDist and opCountCreate in create mode, so a support shows
                ' exactly one of these groups.
                Return Me._opCreateble And Me.Name = "Опора"
            End Get
            Set(ByVal Value As Boolean)
                Me._opCreateble = Value
            End Set
        End Property
        <ComponentModel.Browsable(False)> <Xml.Serialization.XmlIgnore()> ReadOnly Property opEditor() As Boolean
            Get
                ' VB string = treats Nothing as "", so an object without a type gives False here
                ' instead of throwing.
                Return Not Me._opCreateble And Me.Name = "Опора"
            End Get
        End Property
        <ComponentModel.DisplayName("Статус")> <ComponentModel.TypeConverter(GetType(sys_prFilter.DynamicPropertyList))> <sys_prFilter.DynamicPropertyFilter("Name", "Здание")> <ComponentModel.Category(" Общие")> Public Property HStatus As String
            Get
                Return Me._HSt
            End Get
            Set(ByVal Value As String)
                _HSt = Value

            End Set
        End Property
        <ComponentModel.Browsable(False)> Public ReadOnly Property Soor As Boolean
            Get
                ' An unset or empty subtype falls back to the type name. Only Здание and Котлован
                ' count, whether by name or by subtype.
                If SubTypeObj = "" Then
                    If Name = "Здание" Or Name = "Котлован" Then Return True Else Return False
                Else
                    If SubTypeObj = "Котлован" Or SubTypeObj = "Здание" Then Return True
                End If
                Return False
            End Get
        End Property
        <ComponentModel.Browsable(False)> Public ReadOnly Property SoorAny As Boolean
            Get
                ' Any non-empty subtype counts here, so SoorAny is True whenever Soor is. HH and
                ' Zd_Mater (SoorAny) can show while the other building fields (Soor) stay hidden.
                If SubTypeObj = "" Then
                    If Name = "Здание" Or Name = "Котлован" Then Return True Else Return False
                Else
                    Return True
                End If
            End Get
        End Property
        <ComponentModel.DisplayName("Высота надзем.")> <ComponentModel.Description("Высота, надземной части сооружения, в метрах.")> <sys_prFilter.DynamicPropertyFilter("SoorAny", "True")> <ComponentModel.Category("Геометрия")> Public Property HH() As Double
            Get
                Return Me._HH
            End Get
            Set(ByVal Value As Double)
                Try
                    ' Unlike Hpodval, any value is stored here, zero and negative included.
                    Me._HH = Value
                Catch ex As Exception

                End Try
            End Set
        End Property
        <ComponentModel.DisplayName("01. Высота подзем.")> <ComponentModel.Description("Высота подземной части сооружения, в метрах")> <sys_prFilter.DynamicPropertyFilter("Soor", "True")> <ComponentModel.Category("Геометрия")> Public Property Hpodval() As Double
            Get
                Return Me._H_Podval
            End Get
            Set(ByVal Value As Double)
                Try
                    ' Zero and negative values are silently dropped, and the previous depth
                    ' (initially 1) remains.
                    If Value > 0 Then Me._H_Podval = Value
                Catch ex As Exception

                End Try
            End Set
        End Property
        <ComponentModel.DisplayName("02. Этажей")> <ComponentModel.Description("Количество этажей здания")> <sys_prFilter.DynamicPropertyFilter("Soor", "True")> <ComponentModel.Category("Геометрия")> Public Property Zd_EtazhCount As Double
            Get
                Return Me._ZdEtazhCount
            End Get
            Set(ByVal Value As Double)
                Try
                    ' Zero and negative counts are ignored. The Integer field gets Value rounded
                    ' to even (2.5 → 2, 3.5 → 4), while _Zd_H uses Value itself: 4 floors at 3 m
                    ' gives 12. A value beyond Integer range throws on assignment and is
                    ' swallowed, leaving both fields unchanged.
                    If Value > 0 Then
                        _ZdEtazhCount = Value
                        _Zd_H = Value * _ZdEtH
                    End If
                Catch ex As Exception

                End Try
            End Set
        End Property
        <ComponentModel.DisplayName("03. Высота этажа")> <ComponentModel.Description("Условная высота одного этажа здания в метрах")> <sys_prFilter.DynamicPropertyFilter("Soor", "True")> <ComponentModel.Category("Геометрия")> Public Property Zd_Height As Double
            Get
                Return Me._ZdEtH
            End Get
            Set(ByVal Value As Double)
                Try
                    ' Zero and negative heights are ignored. Otherwise _Zd_H is rebuilt from the
                    ' stored floor count, e.g. 5 floors × 2.8 = 14. With the initial count of 0,
                    ' the height stays 0.
                    If Value > 0 Then
                        Me._ZdEtH = Value
                        _Zd_H = Value * _ZdEtazhCount
                    End If
                Catch ex As Exception

                End Try
            End Set
        End Property

        <ComponentModel.DisplayName("04. Материал")> <ComponentModel.Description("Материал или марка сооружения")> <sys_prFilter.DynamicPropertyFilter("SoorAny", "True")> <ComponentModel.Category("Геометрия")> Public Property Zd_Mater() As String
            Get
                Return Me._ZdMat
            End Get
            Set(ByVal Value As String)
                Me._ZdMat = Value
            End Set
        End Property
        <ComponentModel.DisplayName("05. Тип")> <ComponentModel.Description("Тип здания")> <sys_prFilter.DynamicPropertyFilter("Soor", "True")> <ComponentModel.Category("Геометрия")> Public Property Zd_Type() As String
            Get
                ' The getter writes "<Нет>" back into the field when it is Nothing or blank.
                ' Reading it, including during serialization in Copy, therefore changes stored
                ' state.
                If Me._Zd_Type Is Nothing Then
                    Me._Zd_Type = "<Нет>"

                Else
                    If Me._Zd_Type.Trim = "" Then Me._Zd_Type = "<Нет>"

                End If
                Return Me._Zd_Type
            End Get
            Set(ByVal Value As String)
                Me._Zd_Type = Value
            End Set
        End Property
        <ComponentModel.DisplayName("06. Высота")> <ComponentModel.Description("Высота сооружения")> <sys_prFilter.DynamicPropertyFilter("Soor", "True")> <ComponentModel.Category("Геометрия")> Public Property Zd_H() As Double
            Get
                Return Me._Zd_H
            End Get
            Set(ByVal Value As Double)
                ' A value set here holds only until Zd_EtazhCount or Zd_Height is next set, which
                ' overwrites it with count × floor height.
                Me._Zd_H = Value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Коллекция объектов надповерхности
    ''' </summary>
    <Serializable()> Public Class ObjPoverhs
        Inherits System.Collections.CollectionBase
        Public Sub New()

        End Sub
        Public Function dialogInfo() As CustomCollection
            Return New CustomCollection(Me.Count, "pov", False, "")
        End Function
        Public Sub Add(ByVal item As ObjPoverh)
            ' Errors are swallowed, so an item can silently fail to be added.
            On Error Resume Next
            List.Add(item)
        End Sub
        Public Sub Insert(index As Integer, val As ObjPoverh)
            ' Index may equal Count to append; anything outside 0..Count throws from the
            ' underlying list.
            List.Insert(index, val)
        End Sub
        Public Sub Remove(ByVal Index As Integer)
            If Index > Count - 1 Or Index < 0 Then
                Throw New _
                 ArgumentOutOfRangeException("Индекс вне диапазона")
            End If
            List.RemoveAt(Index)
        End Sub

        Default Public Property Item(ByVal index As Integer) As ObjPoverh
            Get
                ' Any error, such as a bad index, makes the getter return Nothing instead of
                ' throwing.
                On Error Resume Next
                Return CType(List.Item(index), ObjPoverh)
            End Get
            Set(ByVal Value As ObjPoverh)
                List.Item(index) = Value
            End Set
        End Property
        Public Function FindById(ByVal id As String) As ObjPoverh
            ' The query is late-bound and lazy, so it only runs inside ElementAt. An item whose
            ' AXE is Nothing is skipped. With several matches, the first in list order wins.
            Dim resultQ = From ObjPoverh In Me.Cast(Of Object)() Where ObjPoverh.AXE IsNot Nothing AndAlso ObjPoverh.AXE.ID = id
            Try
                Return resultQ.ElementAt(0)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

    End Class
    <Serializable()> Public Class Vallevo_Izdelie
        Public Property ColumnIndex As Integer 'GridRowColumnIndex с нуля
        Public Property ParentMarka As String
        Public Property Forma As Integer
        Public Property Marka As String
        ''' <summary>
        ''' X is the diameter or width and Y the height, both in mm. The calculations divide by 1000
        ''' for metres and by 2000 for a radius.
        ''' </summary>
        Public Property Gabarit As Point

        ''' <summary>
        ''' возвращает true если изделие является плитой перекрытия
        ''' </summary>
        Public Function isPP() As Boolean
            ' Forms 2 and 4 also count for isOUE, together with 5.
            Return Forma = 2 Or Forma = 4 'плита 


        End Function
        Public Function IsRect() As Boolean
            Return Marka = "ОП-1д" Or Marka = "ДУ2-400"
        End Function
        ''' <summary>
        ''' Площадь раствора в Метрах
        ''' </summary>
        Public Function SRastvor() As Double
            Dim S As Double
            S = 0
            ' The ring lies between inner diameter Gabarit.X and the outer diameter from
            ' SelectOutDia, both in mm; /2000 gives the radius in metres. For Gabarit.X 1000:
            ' π(0.58² − 0.5²) ≈ 0.271 m². A diameter not listed in SelectOutDia gives 0.
            If Forma = 0 Or Forma = 9 Or Forma = 2 Or Forma = 4 Then
                Dim rout = Me.Gabarit.X / 2000.00 '<-- H1
                Dim rhole = Me.SelectOutDia / 2000 'ля выбора диаметра стенка  2 слоя раствор
                Dim Sing = Math.PI * rout * rout
                Dim SHingOuter = Math.PI * rhole * rhole
                S = SHingOuter - Sing


            End If
            If Forma = 5 Then 'если ОУЕ
                ' Wall thickness is 0.08 m. Rectangular marks use a fixed 0.4 × 0.8 m section:
                ' 0.32 − 0.32 × 0.72 = 0.0896 m². Round ones with Gabarit.X 1000 give π(0.5² −
                ' 0.42²) ≈ 0.231 m². Forms other than 0, 2, 4, 5 and 9 return 0.
                Dim WallWaf = 0.08
                If Me.IsRect Then
                    Dim arh = 0.4
                    Dim brw = 0.8
                    S = arh * brw - (arh - WallWaf) * (brw - WallWaf)
                Else
                    Dim rout = Me.Gabarit.X / 2000.00 '<-- H1
                    Dim rIn = rout - WallWaf
                    Dim Sin = Math.PI * rIn * rIn

                    Dim Souter = Math.PI * rout * rout

                    S = Souter - Sin
                End If

            End If
            Return S
        End Function
        ''' <summary>
        ''' Площадь Дна колодца в метрах
        ''' </summary>
        ''' <param name="Shov">Зазор между дном и трубами, мм</param>
        ''' <param name="CalcOutDia">Если истина, то вычисляется диаметр по методике, если ложь тогда по значению поля Dia в тех же метрах, если zero тогда диаметр равняется ширине</param>
        Public Function Area(ByVal DifA As Double, ByVal mode As Integer, Optional ByVal Shov As Integer = 10, Optional ByVal CalcOutDia As Boolean = True)
            ' Gabarit is in mm; h is the height plus the Shov gap, in metres.
            Dim h = (Gabarit.Y + Shov) / 1000 'согласно обоим чертежам высота крышки соответствует размерам дна
            Dim dia = Gabarit.X / 1000
            If CalcOutDia Then dia = SelectOutDia() / 1000
            Dim r = dia / 2

            Dim sBok = h * 2 * Math.PI * r
            Dim s = sBok

            ' mode 0 adds top and bottom discs to the side, mode 2 keeps only one disc, and any
            ' other mode keeps only the side. For Gabarit (1000, 590), Shov 10, CalcOutDia True: r
            ' 0.58, h 0.6, side ≈ 2.187, mode 0 ≈ 4.300 and mode 2 ≈ 1.057 m². Each is reduced by
            ' DifA with no floor at zero.
            If mode = 0 Then 'для форм 0,6 для расчета толщины стенок дна в 5-ю форму войдет Ширина в с зазором виду чертежа
                Dim sDno = Math.PI * r * r
                Dim sKrishki = 2 * sDno
                s += sKrishki

            End If
            If mode = 2 Then
                Dim sdno = Math.PI * r * r
                s = sdno
            End If
            Return s - DifA
        End Function
        ''' <summary>
        ''' Выбираем площадь по типовой Марке
        ''' </summary>
        Public Function SelectAreaByName()
            ' Matching on Marka is exact and case-sensitive, and unlisted marks give 0. The first
            ' two use π·D² with D = Gabarit.X in metres, e.g. 700 → π·0.49 ≈ 1.539.
            If Me.Marka = "ЛЧ С (В125)" Then
                Return Math.PI * (Gabarit.X / 1000) * (Gabarit.X / 1000) 'см таблицу колодцов
            ElseIf Marka = "К-1А" Then
                Return Math.PI * (Gabarit.X / 1000) * (Gabarit.X / 1000) 'см таблицу колодцов
            ElseIf Marka = "ДУ2-400" Then
                Return 0.4 * 0.8
            ElseIf Marka = "ОП-1д" Then
                Return (Gabarit.X / 1000) * (Gabarit.X / 1000) 'см таблицу колодцов
            ElseIf Marka = "ОП-1k" Then
                Return (Gabarit.X / 1000) * (Gabarit.X / 1000) 'см таблицу колодцов
            Else
                Return 0
            End If
        End Function
        Public Function SelectOutDia() As Integer
            Dim D = Gabarit.X
            ' Maps listed inner diameters to outer ones in mm (1000 → 1160); any other value comes
            ' back unchanged.
            If D = 700 Then
                Return 840
            ElseIf D = 800 Then
                Return 960
            ElseIf D = 1000 Then
                Return 1160
            ElseIf D = 1200 Then
                Return 1360
            ElseIf D = 1500 Then
                Return 1680
            ElseIf D = 2000 Then
                Return 2200
            ElseIf D = 2500 Then
                Return 2700
            Else
                Return D
            End If
        End Function
        ''' <summary>
        ''' Принимает на вход массив типо материалов элементов и если такой материал есть тогда вернет ИСТИНА
        ''' </summary>
        Public Function isCriteriaMaterial(ByVal frms() As Integer) As Boolean
            ' An empty array gives False; a Nothing array throws.
            For Each itm In frms
                If Me.Forma = itm Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Возвращает TRUE если данное загруженное в промеж.базу изделие является ГОРЛОВИНОЙ
        ''' </summary>
        Public Function isGorlRing() As Boolean
            Return isCriteriaMaterial(New Integer() {9})

        End Function

        ''' <summary>
        ''' Возвращает TRUE если ОУЕ плита
        ''' </summary>
        Public Function isOUE() As Boolean
            Return isCriteriaMaterial(New Integer() {2, 4, 5})
        End Function
        ''' <summary>
        ''' То же что и аналогичная по нагрузке, но здесь раз с проверкой существования или по нулям, то по строке
        ''' </summary>
        ''' <param name="sfrms">Входная строка разделенная ; с номерами форм изделий</param>
        Public Function isCriteriaMaterial(ByVal sfrms As String, ByVal delim As String) As Boolean
            ' Only the first character of delim acts as separator. Pieces that do not parse as
            ' Integer are skipped, and surrounding spaces are allowed, so "1; 5" matches forms 1
            ' and 5.
            Dim strf = sfrms.Split(delim)
            For Each itm In strf
                Dim si As Integer = -1
                If Integer.TryParse(itm, si) Then
                    If Me.Forma = si Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' id уникальный в пределах рамки
        ''' </summary>
        Public Property DrawOrder As Integer
        ''' <summary>
        ''' Порядок для учета нескольких изделий для одного одного для формирования сортировки по аналогии со открытой траншеей
        ''' </summary>
        Public Property AddOrder As Integer
        Public ReadOnly Property indexDraw_And_Add As Integer
            Get
                ' Sort key is DrawOrder × 100 + AddOrder, e.g. 3 and 2 → 302. It stays unique only
                ' while AddOrder is within 0..99: (3, 100) and (4, 0) both give 400.
                Return Me.DrawOrder * 100 + AddOrder
            End Get
        End Property
        Public Sub New(ByVal _F As Integer, ByVal _Marka As String, ByVal _Gabarit As Point, ByVal _drwOrder As Integer, ByVal _Addorder As Integer, ByVal _ParentMarka As String, dataL As String)
            Forma = _F
            Marka = _Marka
            Gabarit = _Gabarit
            DrawOrder = _drwOrder
            AddOrder = _Addorder
            ParentMarka = _ParentMarka
            DataLot = dataL
        End Sub
        ''' <summary>
        ''' Высота лотка и расстояние до верха объекта от точки вставки
        ''' </summary>
        Public Property DataLot As String
        ''' <summary>
        ''' Set only by Select_LOT_H1_H2 and excluded from XML, so it is 0 after construction or
        ''' deserialization.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> Public Property H2Lot As Integer
        ''' <summary>
        ''' На входе h-высота поднимаемой части лотка, d- диаметр внутренний для расчета вернем High Low
        ''' </summary>
        ''' <param name="data">Строка с входными данными H2; H1 Высоты от которых будет расчитываться высоты лотка</param>
        ''' <param name="h">--Высота изделия в метрах</param>
        ''' <param name="Dia"> Внутренний диаметр в мм.-- Если внутренний диаметр равен отрицательному значению или нулю, то он равен ширине</param>
        Function Select_LOT_H1_H2(ByVal data As String, ByVal h As Double, ByVal Dia As Integer) As Point
            ' data needs at least two ';'-separated parts, else strs(1) throws; only the first two
            ' are read. For example, "t+5;d" with h 2.0 and Dia 700 gives (450, 700) and H2Lot
            ' 700.
            Dim strs = data.Split(";")
            Dim h1 = getVal(strs(0), h, Dia)
            Dim h2 = getVal(strs(1), h, Dia)
            H2Lot = h2
            Select_LOT_H1_H2 = New Point(h1, h2)
        End Function
        Private Function SelectH_t(ByVal h As Double) As Integer
            ' h below 0.7 returns 0. The ranges are half-open, so 1.5 gives 400 and 3.0 gives 500.
            SelectH_t = 0
            If h >= 0.7 And h < 1.5 Then Return 300
            If h >= 1.5 And h < 3.0 Then Return 400
            If h >= 3.0 Then Return 500
        End Function
        ''' <summary>
        ''' Определяет, что данное изделие является стеновым кольцом
        ''' </summary>
        Public Function isBodyElem() As Boolean
            Return Forma = 0 Or Forma = 6 Or Forma = 8
        End Function
        ''' <summary>
        ''' Определяет, что данное изделие кольцо-камера
        ''' </summary>
        Public Function isBodyKamera() As Boolean
            ' Covers forms 0, 1, 4, 6, 7 and 8.
            Return isBodyElem() Or Forma = 1 Or Forma = 4 Or Forma = 7 Or Forma = 8
        End Function
        Private Function getVal(ByVal s As String, ByVal h As Double, ByVal d As Integer) As Integer
            Dim i As Integer
            Try
                ' A plain integer is multiplied by 10 ("12" → 120). The other accepted forms are
                ' "d", "t+N", "N+r" and "N-r". Anything else returns 0, and a non-numeric N throws
                ' out of the Catch.
                i = Integer.Parse(s) * 10
            Catch ex As Exception
                If s = "d" Then Return d

                If s.IndexOf("+") <> -1 Then
                    Dim strs2 = s.Split("+")
                    If strs2(0) = "t" Then
                        Return SelectH_t(h) + Integer.Parse(strs2(1)) * 10
                    End If
                    If strs2(1) = "r" Then
                        ' d / 2 is a Double, and the sum is rounded to even when returned as
                        ' Integer: "0+r" with d 701 gives 350.
                        Return Integer.Parse(strs2(0)) * 10 + d / 2
                    End If
                End If

                If s.IndexOf("-") <> -1 Then
                    Dim strs2 = s.Split("-")
                    If strs2(1) = "r" Then Return Integer.Parse(strs2(0)) * 10 - d / 2

                End If

            End Try
            Return i

        End Function
        ''' <summary>
        ''' Required by XmlSerializer. With the defaults (Forma 0, Marka Nothing, Gabarit (0, 0)),
        ''' SRastvor and SelectAreaByName return 0.
        ''' </summary>
        Public Sub New()
        End Sub
    End Class
End Namespace
