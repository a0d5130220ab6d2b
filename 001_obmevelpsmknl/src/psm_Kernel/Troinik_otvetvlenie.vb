Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace psm_Kernel
<Serializable()>
<TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))>
Public Class Troinik_otvetvlenie
    Inherits sys_filter_propertyBase
    ''' <summary>
    ''' These fields are not serialized and must be restored by the caller after loading.
    ''' </summary>
    <XmlIgnoreAttribute()> Public Dmain As Integer '  диаметр магистрального трубопровода          
    <XmlIgnoreAttribute()> Public DSlave As Integer '  диаметр ответвления
    <XmlIgnoreAttribute()> Public Color As Integer '  цвет слоя в который будет помещен тройник
    <XmlIgnoreAttribute()> Private _MyObj As Communic '  объект, к которому могут быть привязаны элементы (потомки класса (distance))
    <XmlIgnoreAttribute()> Private _AXE As piket  'ось в которую будет помещен тройник- линия или polyline

    <XmlIgnoreAttribute()> Public CurrOtmH As Double = psm_function_system.HErrVAl   'текущая отметка линии готового трубопровода, если сохраняется старая отметка, то HERrVAl
    <XmlIgnoreAttribute()> Public Trb_master As Communic ' объект главного трубопровода
    <XmlIgnoreAttribute()> Public Trb_slave As Communic ' объект трубопровода ответвления

    Private _position_log As String '  размещение ответвления слева или справа
    Private _MasterMode As Boolean '  mode=true - нажат чекбокс добавления магистрали и добавление в режиме добавления магистрали,
    Private _DataStroka As String
    Private _otv_Vis As String = "Нет"
    Private _Dmain_troinik As String = ""
    Private _D_otv As String '  диаметр ответвления
    Private _Lmain As Integer '  длина трубопровода
    Private _L_otv As Integer '  длина ответвления


    Sub Save()
        ' Any failure while writing the extended data is swallowed, so Save never throws.
        Try
            psm_acad_Global.ObjAcfPPU.acadnet_PPU_Troinik_SetXdata(Me)
        Catch ex As Exception
        End Try
    End Sub

    <Browsable(False)>
    Public Property AXE As piket
        Get
            Return _AXE
        End Get
        Set(value As piket)
            _AXE = value
        End Set
    End Property
    Sub New()
    End Sub

    ''' <summary>
    ''' Fields are assigned directly, so no catalog lookup runs and the given lengths are kept.
    ''' </summary>
    Sub New(MyObj As Communic, aDmain As String, aLmain As Integer, aOtvLen As Integer, master_mode As Boolean)
        _MyObj = MyObj
        _Dmain_troinik = aDmain
        _Lmain = aLmain
        _L_otv = aOtvLen
        _MasterMode = master_mode
    End Sub

    <System.ComponentModel.DisplayName("Размещение")>
    <Description("Способ размещения объекта")>
    <TypeConverterAttribute(GetType(sys_prFilter.DynamicPropertyList))>
    Public Property PositionLog As String '  размещение ответвления слева или справа
        Get
            Return _position_log
        End Get
        Set(value As String)
            _position_log = value
        End Set
    End Property


    <XmlIgnoreAttribute()>
    <Browsable(False)>
    Public Property MasterMode As Boolean
        Get
            Return _MasterMode
        End Get
        Set(value As Boolean)
            _MasterMode = value
        End Set
    End Property

    <XmlIgnoreAttribute()>
    <Browsable(False)>
    Public Property DataStroka As String
        Get
            Return _DataStroka
        End Get
        Set(value As String)
            _DataStroka = value
        End Set
    End Property


    <System.ComponentModel.DisplayName("1 Показать")>
    <Description("Устанавливает, следует ли рисовать объект")>
    <TypeConverterAttribute(GetType(sys_prFilter.DynamicPropertyList))>
    Public Property Otv_Vis As String
        Get
            Return _otv_Vis
        End Get
        Set(value As String)
            _otv_Vis = value
        End Set
    End Property


    <System.ComponentModel.DisplayName("2 Диаметр трубы, мм.")>
    <Description("Диаметр магистральной трубы, мм.")>
    <TypeConverterAttribute(GetType(sys_prFilter.DynamicPropertyList))>
    Public Property Dmain_troinik As String
        Get
            Return _Dmain_troinik
        End Get
        Set(value As String)
            ' Order matters: the value is stored first because the diameter list is loaded from
            ' this object; taking its first entry runs the branch length lookup, then the pipe
            ' length is looked up. Any failure keeps whatever was set before it.
            Try
                _Dmain_troinik = value
                Dim _list As New List(Of String)
                psm_User.functions.LOAD_PPU_OTV_DIAMETRS(_list, Me)
                If (_list.Count > 0) Then Me.D_otv_list = _list(0)

                SET_TROINIK_LEN_MAGISTRAL()

            Catch ex As Exception
            End Try

        End Set
    End Property
    ''' <summary>
    ''' Catalog lines are colon-separated: field 0 tee diameter, field 1 branch diameter range,
    ''' field 2 pipe length, fields 3 onward one branch length per diameter in that range. The
    ''' catalog lookups sit outside the Try, so their failures reach the caller.
    ''' </summary>
    Sub SET_TROINIK_LEN_MAGISTRAL()
        '*** ОПРЕДЕЛЯЕМ ДЛИНУ ЭЛЕМЕНТА В СПРАВОЧНИКЕ ************************
        Dim _cat As psm_dbCatalog, _sub_cat As String, StP() As String
        _cat = psm_User.functions.Get_DB_Catalog_ByName("КАТАЛОГИ ЭЛЕМЕНТОВ ПРЕДИЗОЛИРОВАННЫХ ТРУБОПРОВОДОВ")
        _sub_cat = psm_User.functions.Get_DB_SubCatalog_ByName("Тройниковые ответвления (90-45)", _cat.RecordsCatalog)
        StP = _sub_cat.Split(Chr(10))
        Try
            ' The tee diameter is the third colon field of the selected value; a value with fewer
            ' fields throws and Lmain is left unchanged.
            Dim d1 As String = Me._Dmain_troinik, d2 As String = d1.Split(CChar(":"))(2) 'выбираем диаметр тройника, например, 57x3     
            For i As Integer = 0 To StP.Length - 1
                Dim sss As String = StP(i).Split(CChar(":"))(0)  'диаметр в начале строки каталога, например, 57x3
                ' если диаметр в каталоге совпадает с выбранным диаметром начальным в данной строке, то выбираем длины для всех отводов, соответствующих Д-входного трубопровода
                If sss.Trim.ToUpper = d2.Trim.ToUpper Then
                    Me.Lmain = CInt(StP(i).Split(CChar(":"))(2).Trim)
                    Return
                End If
            Next
        Catch ex As Exception
        End Try
        '*** --- ******************** --- ************************
    End Sub
    <System.ComponentModel.DisplayName("3 Диаметр отв.")>
    <Description("Диаметр ответвления, мм.")>
    <TypeConverterAttribute(GetType(sys_prFilter.DynamicPropertyList))>
    Public Property D_otv_list As String
        Get
            Return _D_otv
        End Get
        Set(value As String)
            _D_otv = value
            SET_TROINIK_LEN_OTVOD()
        End Set
    End Property
    Sub SET_TROINIK_LEN_OTVOD()
        '*** ОПРЕДЕЛЯЕМ ДЛИНУ ЭЛЕМЕНТА В СПРАВОЧНИКЕ ************************
        Dim _cat As psm_dbCatalog, _sub_cat As String, StP() As String
        _cat = psm_User.functions.Get_DB_Catalog_ByName("КАТАЛОГИ ЭЛЕМЕНТОВ ПРЕДИЗОЛИРОВАННЫХ ТРУБОПРОВОДОВ")
        _sub_cat = psm_User.functions.Get_DB_SubCatalog_ByName("Тройниковые ответвления (90-45)", _cat.RecordsCatalog)
        StP = _sub_cat.Split(Chr(10))
        Try
            Dim d1 As String = Me._Dmain_troinik, d2 As String = d1.Split(CChar(":"))(2) 'выбираем диаметр тройника, например, 57x3       
            For i As Integer = 0 To StP.Length - 1
                Dim sss As String = StP(i).Split(CChar(":"))(0)  'диаметр в начале строки каталога
                ' если диаметр в каталоге совпадает с выбранным диаметром начальным в данной строке, то выбираем длины для всех отводов, соответствующих Д-входного трубопровода
                If sss.Trim.ToUpper = d2.Trim.ToUpper Then
                    ' Spaces and "T" are stripped before splitting the range on "-".
                    Dim strD As String = StP(i).Split(CChar(":"))(1).Replace(" ", "").Replace("T", "")   ' берем диапазон диаметров 165-318
                    Dim DD As String() = strD.Split(CChar("-"))  'массив диаметров отвода из строки 165-318
                    Dim chk_diam As String 'текущий выбранный диаметр отвода, например, 273
                    Dim chk_diam_direct As New List(Of String)
                    chk_diam = Me.D_otv_list.Split(CChar(":"))(2).Replace("T", "")  'получаем строку диаметров из комбобокса высоты отвода 114:114х4
                    Dim d_start As Integer = CInt(DD(0).Trim), d_end As Integer   'меняем 165-318 на целые начальные и конечные диаметры из строки
                    d_end = CInt(DD(1).Trim)
                    For direct As Integer = d_start To d_end
                        If direct = CInt(chk_diam.Trim) Then
                            ' The branch length column is offset from the range start. Example:
                            ' range 165-318, branch 273 gives field 273 - 165 + 3 = 111. A branch
                            ' outside the range leaves the length unchanged.
                            Dim iz As Integer = (direct - CInt(DD(0))) + 3
                            _L_otv = CInt(StP(i).Split(CChar(":"))(iz).Trim)
                        End If
                    Next
                    ' Stops at the first matching tee line even when no branch diameter matched.
                    Return
                End If
            Next
        Catch ex As Exception
        End Try
        '*** --- ******************** --- ************************
    End Sub

    <System.ComponentModel.DisplayName("5 Длина трубы, мм.")>
    <Description("Длина трубы, мм.")>
    Public Property Lmain As Integer
        Get
            Return _Lmain
        End Get
        Set(value As Integer)
            _Lmain = value
        End Set
    End Property


    <System.ComponentModel.DisplayName("4 Длина ответвления., мм.")>
    <Description("длина ответвляемой трубы, мм.")>
    Public Property L_otv As Integer
        Get
            Return _L_otv
        End Get
        Set(value As Integer)
            _L_otv = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return ""
    End Function

End Class
End Namespace
