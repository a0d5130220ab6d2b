' Holds the property-grid face and helper logic of a network route object: the Browsable,
' DisplayName, Category and Description attributes decide which members the grid shows and under
' which group, while the getters derive heights, scale numbers, names and colors from the pipe
' list Trubs, the scale point ms, TrassaPiket and the drawing objects. Several members key off the
' TypeComm string through exact comparisons, so the same type names recur in the color tables, the
' default height type and the type predicates. Option Strict Off matters here, because numbers and
' strings are converted implicitly between String properties and Integer or Double values, as in
' masx, SetDef_MS(500) and HEndEx = SetY.
Option Strict Off
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_uni_Sec
Imports obmevel.psm_knl.sys_prFilter

Namespace psm_Kernel

    Partial Public Class Trassa
        Inherits sys_filter_propertyBase

        '------------------ переменные для профиля трассы------------------



        '_________________________________ показывает имя публикации_______________________________________________________________
        <ComponentModel.Browsable(True)> _
<System.ComponentModel.DisplayName("04. Размещение")> _
<System.ComponentModel.Description("Имя файла, в котором, хранятся данные публикации сети.")> _
<System.ComponentModel.Category("Публикация")> _
        Public ReadOnly Property ShowDiaPublicFile() As String
            Get
                ' Returns the raw backing field, which may be empty, whereas PublicFile
                ' substitutes "нет данных" for a value that fails IsValid.
                Return _pubFile
            End Get
        End Property

        <System.ComponentModel.Browsable(True)> _
<System.ComponentModel.DisplayName("03. id-ячейки")> _
<System.ComponentModel.Description("Уникальный номер ячейки публикации сети")> _
<System.ComponentModel.Category("Публикация")> _
        Public ReadOnly Property IDName() As String
            Get
                ' Any exception from ObjAcfNet, including one thrown because the object is
                ' Nothing, yields an empty string, so the grid always gets a value.
                Try
                    Return ObjAcfNet.GET_GUID_FILE_PLAN
                Catch ex As Exception
                    Return ""
                End Try

            End Get

        End Property

        ''' <summary>
        ''' Scans allredLines, keeping those whose x differs from kX, and asks each one for its
        ''' height at kX through pGetCurrentH. The result is the larger of HErrVAl and every H1.H
        ''' obtained. When allredLines is missing, or no line returns a section, the result is
        ''' HErrVAl itself.
        ''' </summary>
        Public Function GetRedHMaxByX(ByVal kX As Double) As Double
            If allredLines Is Nothing Then Return HErrVAl()
            Dim rls = allredLines.FindAll(Function(Item) Item.x <> kX)
            If rls Is Nothing Then Return HErrVAl()

            ' Starting at HErrVAl means a height below it can never win, and with nothing found
            ' the start value is returned unchanged.
            Dim mx As Double = HErrVAl
            For Each aRed In rls
                Dim _sp = aRed.pGetCurrentH(kX, False)
                If Not _sp Is Nothing Then
                    mx = Math.Max(_sp.H1.H, mx)
                End If
            Next
            Return mx
        End Function
        ''' <summary>
        ''' Builds a file path from the folder given by sys_SetPublicPath plus a name of the form
        ''' PR_&lt;index&gt;_&lt;year&gt;_&lt;month&gt;_&lt;day&gt;_&lt;hour&gt;_&lt;minute&gt;_&lt;second&gt;.PSL,
        ''' using the current local time. Two calls with the same index within one second produce
        ''' the same name.
        ''' </summary>
        Public Function SetPublicFile(ByVal LOCAL_ZAK As String, _
                          ByVal activeDWGFile As String, ByVal index As String) As String

            Dim file As String
            Dim _dt As Date = Now
            ' Zero-padding keeps the pieces fixed-width, so the names sort in time order as plain
            ' text.
            file = Format(_dt.Year, "0000") & "_" & Format(_dt.Month, "00") & _
        "_" & Format(_dt.Day, "00") & "_" & Format(_dt.Hour, "00") & _
        "_" & Format(_dt.Minute, "00") & "_" & Format(_dt.Second, "00")
            Dim PPATH As String

            PPATH = sys_SetPublicPath(LOCAL_ZAK, activeDWGFile)
            Return PPATH & "\" & "PR_" & index & "_" & file & ".PSL"
        End Function

        ''' <summary>
        ''' Not shown in the grid. Its value is one of the two switches that make color use the
        ''' fixed table by TypeComm instead of the drawing's own color.
        ''' </summary>
        <ComponentModel.Browsable(False)> _
        Public Property RemoteSolution() As Boolean
            Get
                Return _remSol
            End Get
            Set(ByVal value As Boolean)
                _remSol = value
            End Set
        End Property
        ' '' ''______________________________________ цвет трассы_____________________________________________
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property color() As Integer
            Get
                ' The fixed table applies only when Fmain_ exists and either RemoteSolution is set
                ' or SloyPos is checked. In every other case, and for a TypeComm not listed, the
                ' color is read from the drawing entity of AXE by its ID. Any exception on the way
                ' returns 6.
                Try
                    If Not Fmain_ Is Nothing Then
                        ' VB's Or evaluates both sides, which is harmless here because Fmain_ was
                        ' checked just above.
                        If RemoteSolution Or Fmain_.SloyPos.Checked Then
                            If TypeComm = "Водопровод" Then
                                Return 5
                            ElseIf TypeComm = "Напорная канализация" Then
                                Return 14
                            ElseIf TypeComm = "Дождевая канализация" Then
                                Return 30
                            ElseIf TypeComm = "Дренаж" Then
                                Return 40
                            ElseIf TypeComm = "Теплосеть" Then
                                Return 3
                            ElseIf TypeComm = "Бытовая канализация" Then
                                Return 16
                            ElseIf TypeComm = "Сеть электроснабжения от 110 кВ" Then
                                Return 1

                            ElseIf TypeComm = "Газопровод" Then
                                Return 24
                            ElseIf TypeComm = "Проект ГНБ (кабель)" Then
                                Return 0
                            ElseIf TypeComm = "Проект ГНБ (НК)" Then
                                Return 14
                            ElseIf TypeComm = "Проект ГНБ (В1)" Then
                                Return 5
                            ElseIf TypeComm = "Проект ГНБ (газопровод)" Then
                                Return 0

                            ElseIf TypeComm = "Кабельная канализация" Then
                                Return 14
                            ElseIf TypeComm = "Коллектор" Then
                                Return 30
                            ElseIf TypeComm = "Телефонная канализация" Then
                                Return 84
                            ElseIf TypeComm = "Азотопровод" Then
                                Return 106
                            ElseIf TypeComm = "Сеть СО2" Then
                                Return 4

                            End If
                        End If
                    End If


                    ' Reached both when the fixed table is switched off and when TypeComm matched
                    ' none of its entries.
                    Return ObjAcfNet.acadnet_primitive_GetcolorIndexByHandle(AXE.ID)
                Catch ex As Exception
                    Return 6
                End Try

            End Get
        End Property
        ''' <summary>
        ''' Same TypeComm-to-integer table as the color property, but unconditional and with 6 for
        ''' unlisted types. The two tables are kept separately, so a type added to one is not known
        ''' to the other.
        ''' </summary>
        Public Function Set_Color() As Integer
            If TypeComm = "Водопровод" Then
                Return 5
            ElseIf TypeComm = "Напорная канализация" Then
                Return 14
            ElseIf TypeComm = "Дождевая канализация" Then
                Return 30
            ElseIf TypeComm = "Дренаж" Then
                Return 40
            ElseIf TypeComm = "Теплосеть" Then
                Return 3
            ElseIf TypeComm = "Бытовая канализация" Then
                Return 16
            ElseIf TypeComm = "Сеть электроснабжения от 110 кВ" Then
                Return 1

            ElseIf TypeComm = "Газопровод" Then
                Return 24
            ElseIf TypeComm = "Проект ГНБ (кабель)" Then
                Return 0
            ElseIf TypeComm = "Проект ГНБ (НК)" Then
                Return 14
            ElseIf TypeComm = "Проект ГНБ (В1)" Then
                Return 5
            ElseIf TypeComm = "Проект ГНБ (газопровод)" Then
                Return 0

            ElseIf TypeComm = "Кабельная канализация" Then
                Return 14
            ElseIf TypeComm = "Коллектор" Then
                Return 30
            ElseIf TypeComm = "Телефонная канализация" Then
                Return 84
            ElseIf TypeComm = "Азотопровод" Then
                Return 106
            ElseIf TypeComm = "Сеть СО2" Then
                Return 4
            End If

            Return 6

        End Function

        ' '' ''________________________________ коллекция трасс внутри коммуник _______________________
        <Xml.Serialization.XmlIgnore>
        <ComponentModel.Browsable(False)> _
        Public Property cols() As Communics
            Get
                Return _cols
            End Get
            Set(ByVal value As Communics)
                _cols = value
            End Set

        End Property
        '' ''__________________________________ файл с последними изменениями _______________________________
        <ComponentModel.Browsable(False)> _
         <Xml.Serialization.XmlIgnore()> _
        Public Property flLastEdit() As String
            Get
                Return _flLastEdit
            End Get
            Set(ByVal value As String)
                _flLastEdit = value
            End Set
        End Property
        '' ''____________________________ общий диаметр трасс (по всем згрузкам______________________
        <ComponentModel.DisplayName("Общий диаметр")> _
        <ComponentModel.Category("Геометрия")> _
       <System.ComponentModel.Description("Общий диаметр (в миллиметрах) по всем участкам проектируемой сети.")> _
       <ComponentModel.Browsable(False)> _
        Public Property GlobalDia() As Integer
            Get
                Return _globalDia
            End Get
            Set(ByVal value As Integer)
                _globalDia = value
            End Set

        End Property

        '' ''_____________________________________ отметка выхода трассы _________________________
        <ComponentModel.Browsable(True)> _
        <ComponentModel.DisplayName("Отметка справа")> _
    <ComponentModel.Category("Геометрия")> _
<System.ComponentModel.Description("Значение отметки проектируемой сети справа (в метрах). Соответствует типу отметки проектируемой сети. Например, 134.09лот. означает, что сеть проектируется по лотку.")> _
        Public Property HEnd() As String
            Get
                ' FY formats the y of TrassaPiket with the given pattern. The right-hand height is
                ' therefore kept in TrassaPiket.y and the left-hand one in TrassaPiket.x.
                Return TrassaPiket.FY("000.00")

            End Get
            Set(ByVal value As String)
                ' The typed text goes through StdVal_SetHval into TrassaPiket.y. The command panel
                ' is then refreshed only when it exists, so setting the value without a panel
                ' still works.
                StdVal_SetHval(value, TrassaPiket.y, True, True)
                If Not ObjAcCmdPanel Is Nothing Then
                    ObjAcCmdPanel.COMM_GREEN_HOLE()
                End If
            End Set
        End Property
        <ComponentModel.Browsable(True)> _
          <ComponentModel.DisplayName("Подкл. справа")> _
        <ComponentModel.Category("Геометрия")> _
           <System.ComponentModel.Description("Отметка подключения справа (в метрах).")> _
        <DynamicPropertyFilter("IsExEnd", "True")> _
        Public Property HEndEx() As String
            Get
                ' An empty _HEndEx means no override: the value then comes from the base height of
                ' the last pipe, formatted "#.00".
                If _HEndEx = "" Then
                    Try
                        ' With an empty Trubs the index becomes -1 and throws, and that case, like
                        ' a missing AXE, falls back to "000.00".
                        Return Trubs(Trubs.Count - 1).AXE.base.H1.FH(True, "#.00")
                    Catch ex As Exception
                        Return "000.00"
                    End Try

                Else
                    Return _HEndEx
                End If
            End Get
            Set(ByVal value As String)
                ' Non-numeric input is silently dropped, which also means an empty string cannot
                ' clear an override once one has been stored.
                If IsNumeric(value) Then
                    _HEndEx = value
                End If
            End Set
        End Property

        '' ''_____________________________________ отметка входа трассы _________________________
        <ComponentModel.Browsable(True)> _
          <ComponentModel.DisplayName("Отметка cлева")> _
        <ComponentModel.Category("Геометрия")> _
   <System.ComponentModel.Description("Значение отметки проектируемой сети слева (в метрах). Соответствует типу отметки проектируемой сети. Например, 134.09лот. означает, что сеть проектируется по лотку.")> _
        Public Property HStart() As String
            Get
                ' FX reads TrassaPiket.x, the left end, mirroring HEnd's use of y.
                Return TrassaPiket.FX("000.00")
            End Get
            Set(ByVal value As String)

                StdVal_SetHval(value, TrassaPiket.x, True, True)

                If Not ObjAcCmdPanel Is Nothing Then
                    ObjAcCmdPanel.COMM_GREEN_HOLE()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Shifts every GNB control point so that the first point lands on NewVal, then rebuilds
        ''' the pipes from the points. A zero coordinate in NewVal leaves that axis unshifted.
        ''' Example: the first point is at (10, 20) and NewVal is (15, 0), so the offset is (5, 0)
        ''' and all points move 5 in x only.
        ''' </summary>
        Public Sub gnb_OffSetControlPnts(ByVal NewVal As piket)
            ' Routes that are not GNB are left untouched.
            If IsGNB = False Then Exit Sub
            Dim _OffSetX As Double = 0
            Dim _offSetY As Double = 0
            If NewVal.x <> 0 Then
                ' ControlSPnt must hold at least one point whenever a coordinate is non-zero,
                ' because the offset is measured from index 0.
                _OffSetX = NewVal.x - ControlSPnt(0).x
            End If
            If NewVal.y <> 0 Then
                _offSetY = NewVal.y - ControlSPnt(0).y
            End If
            For i = 0 To ControlSPnt.Count - 1
                ControlSPnt(i).x += _OffSetX
                ControlSPnt(i).y += _offSetY
            Next
            ' Runs after all points have moved, so the pipes are built from the final positions.
            GNB_SET_TRUBS_FROM_CONTROLPNTS()
        End Sub
        <ComponentModel.Browsable(True)> _
       <ComponentModel.DisplayName("Подкл. cлева")> _
     <ComponentModel.Category("Геометрия")> _
      <DynamicPropertyFilter("IsExStart", "True")> _
     <System.ComponentModel.Description("Отметка подключения слева (в метрах).")> _
        Public Property HStartEx() As String
            Get
                ' When no override is stored, the value comes from the first pipe's own AXE.H1,
                ' while HEndEx reads AXE.base.H1 of the last pipe.
                If _HStartEx = "" Then
                    Try
                        ' An empty Trubs or a missing AXE throws here and falls back to "000.00".
                        Return Trubs(0).AXE.H1.FH(True, "#.00")
                    Catch ex As Exception
                        Return "000.00"
                    End Try

                Else
                    Return _HStartEx
                End If
            End Get
            Set(ByVal value As String)
                ' As in HEndEx, only numeric text is stored, and anything else leaves the previous
                ' override in place.
                If IsNumeric(value) Then
                    _HStartEx = value
                End If
            End Set
        End Property

        <ComponentModel.Browsable(False)> _
              Public ReadOnly Property IsExEnd() As Boolean
            Get
                Try
                    ' True when the last pipe has an RV_Trb attached. With an empty Trubs the
                    ' index -1 throws and the result is False. The filter attribute on HEndEx
                    ' names this property.
                    Return Trubs(Trubs.Count - 1).RV_Trb Is Nothing = False
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        <ComponentModel.Browsable(False)> _
         Public ReadOnly Property IsExStart() As Boolean
            Get
                Try
                    ' Same test as IsExEnd, but for LV_Trb on the first pipe. HStartEx's filter
                    ' names this property.
                    Return Trubs(0).LV_Trb Is Nothing = False
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Hidden from the grid, but the setter keeps MakeInvertMode in step with the text.
        ''' </summary>
        <ComponentModel.Browsable(False)> _
         <ComponentModel.DisplayName("Направление")> _
 <ComponentModel.Category("Оформление")> _
  <System.ComponentModel.Description("Указывает в каком направлении сети будет построен профиль" & vbCrLf & "Прямое - направление соответствует первоначальному направлению полилинии.")> _
        <ComponentModel.TypeConverter(GetType(DynamicPropertyList))> _
        Public Property InvertMake() As String
            Get
                Return _invertMake
            End Get
            Set(ByVal value As String)
                _invertMake = value
                ' Only the exact text "Прямое" gives mode 0, and any other string, including an
                ' empty one, gives 1.
                If InvertMake = "Прямое" Then
                    MakeInvertMode = 0
                Else
                    MakeInvertMode = 1
                End If
            End Set
        End Property
        ''' <summary>
        ''' ms stores each scale as 100 divided by the scale number, so 500 is held as 0.2 and 1000
        ''' as 0.1. When ms is Nothing it is created from psmSettings.Mash_X (0.2 when there are no
        ''' settings) with y = 1, which is vertical scale 100, and anything but a numeric val comes
        ''' back as that derived scale. Otherwise anything but a numeric val comes back as 500. A
        ''' numeric val comes back through CInt.
        ''' </summary>
        Private Function SetDef_MS(ByVal val As String) As Integer
            If ms Is Nothing Then
                Dim sV = 0.2
                If Not psmSettings Is Nothing Then
                    ' The settings value is a scale number, so it is turned into the stored ratio
                    ' with 100 / number, the same conversion masx uses.
                    sV = 100 / CInt(psmSettings.Mash_X)
                End If
                ms = New piket(sV, 1, Nothing, Nothing, Nothing, Nothing, "", False)
                Return If(IsNumeric(val), CInt(val), 100 / ms.x)
            Else
                ' A stored ratio of 20 would read back as scale 5 in masx, and resetting it to 0.2
                ' makes it read 500 instead.
                If ms.x = 20 Then ms.x = 0.2
                If IsNumeric(val) Then Return CInt(val) Else Return 500
            End If
        End Function
        <ComponentModel.Browsable(True)> _
        <ComponentModel.TypeConverter(GetType(DynamicPropertyList))> _
           <ComponentModel.DisplayName("Масштаб гор.")> _
         <ComponentModel.Category("Оформление")> _
          <System.ComponentModel.Description("Номер горизонтального масштаба построения профиля)")> _
         Public Property masx() As String
            Get
                ' The call only makes sure ms exists, and its return value is discarded. Example:
                ' ms.x = 0.2 gives 100 / 0.2 = 500.
                SetDef_MS(500)
                Return 100 / ms.x
            End Get
            Set(ByVal value As String)
                ' Numeric text passes through CInt, and anything else becomes the default from
                ' SetDef_MS, so the horizontal scale is always overwritten. Example: "1000" gives
                ' ms.x = 0.1.
                value = SetDef_MS(value)
                ms.x = 100 / (CInt(value))
            End Set
        End Property
        <ComponentModel.Browsable(True)> _
                <ComponentModel.TypeConverter(GetType(DynamicPropertyList))> _
          <ComponentModel.DisplayName("Масштаб верт.")> _
        <ComponentModel.Category("Оформление")> _
         <System.ComponentModel.Description("Номер вертикального масштаба построения профиля)")> _
        Public Property masy() As String
            Get
                SetDef_MS(500)
                Return 100 / ms.y
            End Get
            Set(ByVal value As String)
                ' Unlike masx, non-numeric input here only creates ms when it is missing, and it
                ' leaves ms.y unchanged.
                SetDef_MS(value)
                If IsNumeric(value) Then
                    ms.y = 100 / (CInt(value))
                End If
            End Set
        End Property

        '______________________ возвращает информацию о шапке________________________
        <ComponentModel.Browsable(False)> _
                Public ReadOnly Property MyShapka() As Shap
            Get
                ' The first library heading whose name matches ShapkaName, through Str_FindSubStr
                ' with mode 3, wins. As a side effect the getter stores that heading's width and
                ' height in _SHAPKA_W and _SHAPKA_H.
                For i As Integer = 0 To Libs_Shaps.Count - 1
                    If Str_FindSubStr(ShapkaName, Libs_Shaps(i).Name, True, 3) = True Then
                        With Libs_Shaps(i).Range
                            ' Extents are absolute differences between the range point and its
                            ' base, so the order of the corners does not matter. Example: range
                            ' (120, 40) with base (20, 10) gives W 100 and H 30.
                            _SHAPKA_W = Math.Abs(.x - .base.x)
                            _SHAPKA_H = Math.Abs(.y - .base.y)
                        End With
                        Return Libs_Shaps(i)
                    End If
                Next
                ' When nothing matches, _SHAPKA_W and _SHAPKA_H keep their previous values.
                Return Nothing
            End Get
        End Property

        ''_______________________________ смещения текстов при построении профильной таблицы______________
        <ComponentModel.Browsable(False)> _
              Public Property offSets() As CLSOFFSETS
            Get
                Return _OFS
            End Get
            Set(ByVal value As CLSOFFSETS)
                _OFS = value
            End Set
        End Property
        <ComponentModel.TypeConverter(GetType(DynamicPropertyList))> _
          <ComponentModel.DisplayName("Печать шапки")> _
        <ComponentModel.Category("Оформление")> _
         <System.ComponentModel.Description("Указывает, с какой стороны печатать шапку профильной таблицы")> _
        Public Property OutShapka() As String
            Get
                Return _OutShap
            End Get
            Set(ByVal value As String)
                _OutShap = value

            End Set
        End Property
        ' '' '' вся информация по пересечениям.(Объекты класса grn_pers)
        ' '' ''_____________________________________________________________
        <ComponentModel.Browsable(False)> _
        <Xml.Serialization.XmlIgnore> _
        Public Property Pereses() As Communics
            Get
                Return _pereses
            End Get
            Set(ByVal value As Communics)
                _pereses = value
            End Set
        End Property

        ''_______________________________________________________________
        <ComponentModel.Browsable(False)> _
        <Xml.Serialization.XmlIgnore> _
        Public Property Poverhes() As ObjPoverhs
            Get
                Return _povs
            End Get
            Set(ByVal value As ObjPoverhs)
                _povs = value
            End Set
        End Property
        ' ''''__________________________________________________
        <ComponentModel.Browsable(False)> _
        Public Property prdefSec() As psm_Universal_Sec
            Get
                Return _defprSec
            End Get
            Set(ByVal value As psm_Universal_Sec)
                _defprSec = value
            End Set
        End Property
        <ComponentModel.Browsable(False)> _
        Public Property PublicFile() As String
            Get
                ' The grid shows a fixed placeholder text instead of an invalid or empty name,
                ' while ShowDiaPublicFile returns the field as it is.
                If IsValid(_pubFile) Then
                    Return _pubFile
                Else

                    Return "нет данных"
                End If
            End Get
            Set(ByVal value As String)
                _pubFile = value
            End Set
        End Property
        <ComponentModel.Browsable(False)> _
        Public Property PublicLastDateTime() As Date
            Get
                Return _lastPubTime

            End Get
            Set(ByVal value As Date)
                _lastPubTime = value

            End Set
        End Property

        <ComponentModel.Browsable(False)> _
         Public Property PublicSolutionName() As String
            Get
                Return _Pname
            End Get
            Set(ByVal value As String)
                _Pname = value
            End Set
        End Property
        ' ''______________________________________________________________
        <ComponentModel.Browsable(True)> _
            <ComponentModel.TypeConverter(GetType(DynamicPropertyList))> _
         <ComponentModel.DisplayName("Шапка")> _
       <ComponentModel.Category("Оформление")> _
        <System.ComponentModel.Description("Наименование шапки для профильной таблицы")> _
        Public Property ShapkaName() As String
            Get
                Return _ShapName
            End Get
            Set(ByVal value As String)
                _ShapName = value

            End Set
        End Property
        '' ''___________________________________________________
        <ComponentModel.Browsable(True)> _
        <ComponentModel.DisplayName("01 Имя")> _
        <ComponentModel.Category(" Общие")> _
      <System.ComponentModel.Description("Наименование проектируемой сети. Задается по имени слоя в котором находится объект оси сети.")> _
        Public Property SolutionName() As String
            Get
                ' A Nothing layer name is normalized to an empty string, so the comparisons below
                ' cannot fail on Nothing.
                If acadSloy Is Nothing Then acadSloy = ""
                Dim _ac = acadSloy
                Try
                    ' With no stored layer, the layer is read from the drawing for AXE. Any
                    ' failure, such as AXE being Nothing, falls back to PublicSolutionName.
                    If _ac = "" Then
                        Dim _psmT = AXE

                        _ac = ObjAcfNet.acadnet_Primitive_GetLayerName(_psmT.ID, acad_Db)
                    End If
                Catch ex As Exception
                    _ac = PublicSolutionName
                End Try
                ' Only routes on layer "_ТС_ОСЬ" get a SolName-based name, and every other layer
                ' name is returned as the name itself. This also means the setter's value shows up
                ' only for that layer.
                If _ac = "_ТС_ОСЬ" Then
                    If SolName.Trim <> "" Then
                        Return SolName
                    Else
                        ' Generates "Ось сети N" with the lowest N, counting from 1, that no other
                        ' route in PrTrasses uses, comparing trimmed, upper-cased names. Example:
                        ' if others hold "Ось сети 1" and "Ось сети 2", the result is "Ось сети
                        ' 3".
                        Dim _no = 1
                        SolName = "Ось сети " & _no
                        Dim _found = True
                        ' The whole list is rescanned after each bump, because the new name may
                        ' collide with a route that was already passed.
                        Do While _found
                        _found = False
                        For Each aTrs As Trassa In PrTrasses
                            ' Skipping the route with the same AXE.ID keeps this route from
                            ' colliding with its own name.
                            If aTrs.AXE.ID <> AXE.ID Then
                                If SolName.Trim.ToUpper = aTrs.SolName.Trim.ToUpper Then
                                    _no += 1
                                    SolName = "Ось сети " & _no
                                    _found = True

                                End If

                            End If
                        Next
                        Loop
                        ' The generated name was written to SolName, so later reads return it
                        ' without searching again.
                        Return SolName
                    End If

                Else
                    Return _ac
                End If
            End Get
            Set(ByVal value As String)
                SolName = value

            End Set
        End Property
        '' ''___________________________________________________
        <ComponentModel.Browsable(False)> _
          Public Property GrName() As String
            Get
                Return _GRName
            End Get
            Set(ByVal value As String)
                _GRName = value
            End Set
        End Property
        ''' <summary>
        ''' список труб
        ''' </summary>
        <ComponentModel.Browsable(False)> _
         Public Property Trubs() As Communics
            Get
                Return _trbs
            End Get
            Set(ByVal value As Communics)
                _trbs = value
            End Set
        End Property

        ''' <summary>
        ''' Default height type by network type: gas and water pipelines give "верх", pressure sewer
        ''' gives "низ", and everything else gives "ось".
        ''' </summary>
        Private Function SelectDefTypeOtm() As String
            If TypeComm = "Газопровод" Then
                Return "верх"
            ElseIf TypeComm = "Водопровод" Then
                Return "верх"
            ElseIf TypeComm = "Напорная канализация" Then
                Return "низ"
            Else
                Return "ось"
            End If
        End Function

        ''' <summary>
        ''' Attaches a right-hand connection to the last pipe only when it has none yet, so repeated
        ''' calls do not replace an existing one. Trubs must not be empty, because the index Count -
        ''' 1 is used outside any Try.
        ''' </summary>
        Public Sub SET_GAZ_VVOD_RIGHT(ByVal SetY As Double, ByVal diavvod As String)
            Dim aTrb = Trubs(Trubs.Count - 1)

            If aTrb.RV_Trb Is Nothing Then
                ' The section's first point sits at the last pipe's base x and carries that pipe's
                ' base height.
                Dim _int_secV = New piket(aTrb.AXE.base.x, 0, aTrb.AXE.base.H1, Nothing, Nothing, Nothing, "", False)
                ' SetY becomes text through the Option Strict Off conversion, and being numeric it
                ' passes HEndEx's setter. The second point then reads it back as its height.
                HEndEx = SetY
                _int_secV.Add(New piket(aTrb.AXE.base.x, 0, New descrH(HEndEx, "не определен"), Nothing, Nothing, Nothing, "", False))
                aTrb.RV_Trb = New Communic(_int_secV, "")
                ' The diameter is applied through EditorCommunic to the new connection right after
                ' it is created.
                Dim editor = New EditorCommunic(aTrb.RV_Trb)
                editor.SETTER_DIA(diavvod)
            End If

        End Sub

        '' ''________________________________________________________________
        <ComponentModel.TypeConverter(GetType(DynamicPropertyList))> _
         <ComponentModel.Browsable(True)> _
         <ComponentModel.DisplayName("04 Тип отметки")> _
        <ComponentModel.Category(" Общие")> _
         <System.ComponentModel.Description("Тип отметки сети для участков труб.")> _
        Public Property Type_Otm() As String
            Get
                ' The default is filled in lazily on the first read and then kept, so a later
                ' change of TypeComm does not change an already stored height type.
                If _Type_Otm = "" Then _Type_Otm = SelectDefTypeOtm()
                Return _Type_Otm
            End Get
            Set(ByVal value As String)
                _Type_Otm = value

            End Set
        End Property
        <ComponentModel.Browsable(False)> _
          Public ReadOnly Property IS2Comm() As Boolean
            Get
                ' True for the heating network type or for any GNB route.
                Return (TypeComm = "Теплосеть") Or IsGNB
            End Get

        End Property

        '' ''____________________________________________________
        Public Function IsNVKTel() As Boolean
            ' Combines the two exact-match groups below, so a type outside both lists gives False.
            Return isNVK() Or isSlabotochka()
        End Function
        Public Function isNVK() As Boolean
            Return TypeComm = "Водопровод" Or TypeComm = "Напорная канализация" Or _
                   TypeComm = "Бытовая канализация" Or _
                    TypeComm = "Дождевая канализация" Or TypeComm = "Дренаж"
        End Function
        Public Function isSlabotochka() As Boolean
            Return TypeComm = "Телефонная канализация" Or TypeComm = "Кабельная канализация"
        End Function
        '' ''__________________________________________________________
        <ComponentModel.Browsable(False)> _
   Public ReadOnly Property IsGAZ() As Boolean
            Get
                ' Unlike the exact TypeComm comparisons elsewhere, this check goes through
                ' Str_FindSubStr with mode 0.
                Return Str_FindSubStr(TypeComm, "Газопровод", True, 0)
            End Get

        End Property
    End Class

End Namespace
