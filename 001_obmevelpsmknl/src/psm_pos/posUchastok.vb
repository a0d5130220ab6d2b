' Describes one characteristic section of a POS project as properties grouped by category for a
' property grid: general sizes, fastening, designed objects, excavation, backfill and surface
' coverings. Length, width and depth are kept as text but are accepted only when numeric, and
' uV_all multiplies them into a volume. Covering data lives in nested POK_ADD_DATA objects that
' the grid shows as expandable rows, and each section is tied to its profile point through
' ProfilAXE, set by posTrassa.POS_CALC.
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Global
Imports System.Globalization
Imports System.ComponentModel

Namespace psm_pos
<Serializable()>
Public Class posUchastok
    Inherits sys_filter_propertyBase

    ''' <summary>
    ''' Three decimals for the computed volume; the decimal separator follows the current culture.
    ''' </summary>
    Const FORMAT_POS = "#0.000"
    ''' <summary>
    ''' Captions that match the Category names used on the properties below.
    ''' </summary>
    Const CD_POS_EXS_OBJ = "Сущ. объекты"
    Const CD_POS_PRO_OBJ = "Пр. объекты"
    Const CD_POS_KREPL = "Крепления"
    Const CD_RAZR_GRUNT = "Разр. грунта"
    Const CD_ZASPKA = "Засыпка"
    Const CD_POKR = "Покрытия"

    Dim _uName As String
    Dim _uLen As String
    Dim _uWidth As String
    Dim _uSredZal As String
    Dim _uV_All As String

    Dim _pAxe As piket
    Dim _uKreplSposob As String
    ''' <summary>
    ''' The nested objects start as Nothing because New does not create them, so the grid shows them
    ''' empty until they are assigned.
    ''' </summary>
    Dim _uKreplAdd As KREPL_ADD_DATA

    Dim _uProjSecSize As String
    Dim _uProjMat As String
    Dim _uProjVKol As String
    Dim _uProjSSoor As String
    Dim _uProjSOsn As String
    Dim _uRGManual As String
    Dim _uRGMokr As String
    Dim _uRGAddParam As RG_ADD_DATA
    Dim _uZasPesok As String
    Dim _uZasGruntMestn As String

    Dim _uPokrRazbor As POK_ADD_DATA
    Dim _uPokrVost As POK_ADD_DATA

    Sub New()

    End Sub

    ''' <summary>
    ''' Hidden from the property grid, since it holds the link to the starting profile point rather
    ''' than user input.
    ''' </summary>
    <Browsable(False)>
    Public Property ProfilAXE As piket
        Get
            Return _pAxe
        End Get
        Set(value As piket)
            _pAxe = value
        End Set
    End Property

    <DisplayName("Наименование")>
    <Description("Наименование или номер характерного участка")>
    <Category(" Общие")>
    Public Property uName As String
        Get
            Return _uName
        End Get
        Set(value As String)
            _uName = value
        End Set
    End Property


#Region "Общие"

    <DisplayName("Длина, м.")>
    <Description("Длина характерного участка, м.")>
    <Category(" Общие")>
    Public Property uLen As String
        Get
            Return _uLen
        End Get
        Set(value As String)
            ' Both '.' and ',' are mapped to the current decimal separator only for the IsNumeric
            ' check; the text is stored as typed. Example: under a comma culture "1.5" becomes
            ' "1,5", passes, and "1.5" is kept. Non-numeric input is ignored without an error.
            Dim s As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator()
            If IsNumeric(value.Replace(".", s).Replace(",", s)) Then _uLen = value
        End Set
    End Property

    <DisplayName("Глубина, м.")>
    <Description("Усредненная глубина участка, м.")>
    <Category(" Общие")>
    Public Property uSredZal As String

        Get
            Return _uSredZal
        End Get
        Set(value As String)
            ' Same check as uLen: the depth is stored only if it reads as a number.
            Dim s As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator()
            If IsNumeric(value.Replace(".", s).Replace(",", s)) Then _uSredZal = value
        End Set
    End Property

    <DisplayName("Ширина, м.")>
    <Description("Ширина участка, м.")>
    <Category(" Общие")>
    Public Property uWidth As String
        Get
            Return _uWidth
        End Get
        Set(value As String)
            ' Same check as uLen, applied to the width.
            Dim s As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator()
            If IsNumeric(value.Replace(".", s).Replace(",", s)) Then _uWidth = value
        End Set
    End Property

    <DisplayName("Объем, м3.")>
    <Description("Ширина участка, м3.")>
    <Category(" Общие")>
    Public ReadOnly Property uV_all As String
        Get
            ' Volume = width × length × depth after the separators are normalised, e.g. 2 × 10 ×
            ' 1.5 = 30, shown as "30.000". If any of the three is unset or fails to convert, the
            ' exception is caught and zero is shown.
            Dim vvv As Double = 0.0
            Dim s As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator()
            Try
                vvv = CDbl(_uWidth.Replace(".", s).Replace(",", s)) *
                            CDbl(_uLen.Replace(".", s).Replace(",", s)) *
                                CDbl(_uSredZal.Replace(".", s).Replace(",", s))
            Catch ex As Exception
            End Try
            Return Format(vvv, FORMAT_POS)
        End Get
    End Property

#End Region
    '-------------- Крепления --------------------------------------------------

    <DisplayName("Способ")>
    <Description("Способ крепления")>
    <Category("Крепления")>
    Public Property uKreplSposob As String
        Get
            Return _uKreplSposob
        End Get
        Set(value As String)
            _uKreplSposob = value
        End Set
    End Property

    <DisplayName("Дополнительно")>
    <Description("Расширенные параметры для креплений")>
    <Category("Крепления")>
    Public Property uKreplAdd As KREPL_ADD_DATA
        Get
            Return _uKreplAdd
        End Get
        Set(value As KREPL_ADD_DATA)
            _uKreplAdd = value
        End Set
    End Property

    '-------------- end Крепления ----------------------------------------------
    '-------------- Проектируемые объекты --------------------------------------
    <DisplayName("Размеры, мм.")>
    <Description("Размеры (мм.) поперечника проектируемого линейного сооружения трубы, канала (формат ввода: A или (AхB) или (A,B)")>
    <Category("Пр. объекты")>
    Public Property uProjSecSize As String
        Get
            ' Stored verbatim; the A, AxB or A,B format named in the description is not parsed
            ' here.
            Return _uProjSecSize
        End Get
        Set(value As String)
            _uProjSecSize = value
        End Set
    End Property
    <DisplayName("Материал")>
    <Description("Материал проектируемой трубы")>
    <Category("Пр. объекты")>
    Public Property uProjMat As String
        Get
            Return _uProjMat
        End Get
        Set(value As String)
            _uProjMat = value
        End Set
    End Property
    <DisplayName("Объем колодцев")>
    <Description("Объем проектируемых колодцев, м3")>
    <Category("Пр. объекты")>
    Public Property uProjVKol As String
        Get
            Return _uProjVKol
        End Get
        Set(value As String)
            ' Like the other design-object fields, any text is accepted; only the three general
            ' size fields are checked for numbers.
            _uProjVKol = value
        End Set
    End Property
    <DisplayName("Площ. сооруж., м2")>
    <Description("Площадь дополнительного сооружения, м2")>
    <Category("Пр. объекты")>
    Public Property uProjSSoor As String
        Get
            Return _uProjSSoor
        End Get
        Set(value As String)
            _uProjSSoor = value
        End Set
    End Property
    <DisplayName("Площ. основания, м2")>
    <Description("Площадь основания, м2")>
    <Category("Пр. объекты")>
    Public Property uProjSOsn As String
        Get
            Return _uProjSOsn
        End Get
        Set(value As String)
            _uProjSOsn = value
        End Set
    End Property

    '-------------- end Проект объекты -----------------------------------------

    <DisplayName("Ручная, %")>
    <Description("Процент ручной разработки грунта")>
    <Category("Разр. грунта")>
    Public Property uRGManual As String
        Get
            ' Percentages are stored as text without numeric or range checks.
            Return _uRGManual
        End Get
        Set(value As String)
            _uRGManual = value
        End Set
    End Property
    <DisplayName("Мокрый грунт, %")>
    <Description("Процент мокрого грунта")>
    <Category("Разр. грунта")>
    Public Property uRGMokr As String
        Get
            Return _uRGMokr
        End Get
        Set(value As String)
            _uRGMokr = value
        End Set
    End Property
    <DisplayName("Дополнительно")>
    <Description("Дополнительные параметры")>
    <Category("Разр. грунта")>
    Public Property uRGAddParam As RG_ADD_DATA
        Get
            Return _uRGAddParam
        End Get
        Set(value As RG_ADD_DATA)
            _uRGAddParam = value
        End Set
    End Property

    '-------------- end Разработка грунта-----------------------------------------
    <DisplayName("Песком, %")>
    <Description("Процент засыпки песком")>
    <Category("Засыпка")>
    Public Property uZasPesok As String
        Get
            ' Nothing ties the sand and local-soil percentages to a total of 100.
            Return _uZasPesok
        End Get
        Set(value As String)
            _uZasPesok = value
        End Set
    End Property
    <DisplayName("Грунтом местн., %")>
    <Description("Процент засыпки местным грунтом")>
    <Category("Засыпка")>
    Public Property uZasGruntMestn As String
        Get
            Return _uZasGruntMestn
        End Get
        Set(value As String)
            _uZasGruntMestn = value
        End Set
    End Property
    '-------------- end Засыпка----------------------------------------------
    <DisplayName("Разбор")>
    <Description("Данные для разбора покрытия")>
    <Category("Покрытия")>
    Public Property uPokrRazbor As POK_ADD_DATA
        Get
            ' Removal and restoration use separate POK_ADD_DATA instances, so their lengths are
            ' edited independently.
            Return _uPokrRazbor
        End Get
        Set(value As POK_ADD_DATA)
            _uPokrRazbor = value
        End Set
    End Property
    <DisplayName("Восстановление")>
    <Description("Данные для восстановления покрытия")>
    <Category("Покрытия")>
    Public Property uPokrVost As POK_ADD_DATA
        Get
            Return _uPokrVost
        End Get
        Set(value As POK_ADD_DATA)
            _uPokrVost = value
        End Set
    End Property
    '-------------- end Покрытие----------------------------------------------

End Class
''' <summary>
''' Serializable is needed because posUchastok, itself marked Serializable, holds instances of this
''' class in its fields. ExpandableObjectConverter lets the grid unfold an instance into its own
''' length properties.
''' </summary>
<Serializable()>
<TypeConverter(GetType(ExpandableObjectConverter))>
Public Class POK_ADD_DATA
    Inherits sys_filter_propertyBase
    ''' <summary>
    ''' Lengths in metres for each covering type; as Doubles they read 0 until edited.
    ''' </summary>
    Dim _upokTrotar As Double
    Dim _upokDvor As Double
    Dim _upokStreet As Double
    Dim _upokRaion As Double
    Dim _pokCustom As POK_CUSTOM


    ''' <summary>
    ''' Returns an empty string so the collapsed row in the grid shows no text instead of the type
    ''' name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ""
    End Function
    Sub New()

    End Sub

    <DisplayName("Тротуар, м.")>
    <Description("Длина тротуарного покрытия, м.")>
    Public Property upokTrotuar As Double
        Get
            Return _upokTrotar
        End Get
        Set(value As Double)
            _upokTrotar = value
        End Set

    End Property

    <DisplayName("Дворы, м.")>
    <Description("Длина покрытий внутриквартальных проездов, м.")>
    Public Property upokDvor As Double
        Get
            Return _upokDvor
        End Get
        Set(value As Double)
            _upokDvor = value
        End Set

    End Property
    <DisplayName("Улицы, м.")>
    <Description("Длина покрытий улиц жилой застройки")>
    Public Property upokStreet As Double
        Get
            Return _upokStreet
        End Get
        Set(value As Double)
            _upokStreet = value
        End Set

    End Property
    <DisplayName("Магистрали, м.")>
    <Description("Магистральные улицы районного значения")>
    Public Property upokRaion As Double
        Get
            Return _upokRaion
        End Get
        Set(value As Double)
            _upokRaion = value
        End Set

    End Property
    ''' <summary>
    ''' Starts as Nothing, like the other nested objects, until a value is assigned.
    ''' </summary>
    <DisplayName("Другое")>
    <Description("Покрытие индивидуальное, м.")>
    Public Property PokCustom As POK_CUSTOM
        Get
            Return _pokCustom
        End Get
        Set(value As POK_CUSTOM)
            _pokCustom = value
        End Set

    End Property

End Class
' ---------------------------- end POS ----------------------------
End Namespace
