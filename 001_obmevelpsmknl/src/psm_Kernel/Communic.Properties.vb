' Extends the partial class Communic with geometry, copying, diameter lookup and the properties
' shown in a property grid for one network object (a cable, pipe, channel or telecom line).
' GetPlanRegion_ByAXE turns the AXE plan segment into a closed rectangle of points. Copy and
' XmlToString serialize the object with XmlSerializer. GetProjectDia resolves the working diameter
' from MyTrassa, Dia_project, a cached DrawDia or the telecom block counts, and NominalDiam and
' GetProjectRadius build on it. Several pieces of state are shared: DiaS_peres and sDists both
' rebuild SecExist from the two strings together, and the Dia_project and Mater setters both
' refresh prFut.LenSpace.
Option Explicit On
Imports obmevel.psm_knl.psm_uni_Sec
Imports System.Drawing
Namespace psm_Kernel
Partial Public Class Communic
Inherits sys_filter_propertyBase

    ''' <summary>
    ''' Returns a closed polygon around AXE.PlanSegment, or Nothing when there is no segment. The
    ''' half-width r is Get_Dist_AXE(1) divided by 2000. The corners are the segment ends offset
    ''' along the perpendiculars a+π/2 and a−π/2. When ml is positive, each end is first pushed
    ''' outward by ml along the segment. Example: segment (0,0) with Base (10,0), r=1 and ml=2 gives
    ''' (-2,1), (-2,-1), (12,-1), (12,1) and then (-2,1) again.
    ''' </summary>
    Function GetPlanRegion_ByAXE(ByVal p As piket, ml As Integer) As piket
        Dim axl = AXE.PlanSegment
        If Not axl Is Nothing Then


            Dim a, r As Double
            a = 0
            ' Example: Get_Dist_AXE(1)=3000 gives r=1.5, so the region is 3 wide in total.
            r = Get_Dist_AXE(1) / 2000
            Dim p1 = Math.PI / 2
            With axl

                Try
                    ' Gives the direction from the segment point (X,Y) towards Base. If this call
                    ' fails, a stays 0 and the rectangle is laid along the X axis.
                    a = Math.Atan2(.Base.Y - .Y, .Base.X - .X)
                Catch ex As Exception

                End Try
                If ml > 0 Then

                    Dim p2, ps, pb As piket
                    ' ps steps back from (X,Y), away from Base, by ml. pb steps past Base by ml.
                    ' Together they lengthen the rectangle at both ends.
                    ps = New piket(.X - (ml * Math.Cos(a)), .Y - (ml * Math.Sin(a)))
                    pb = New piket(.Base.X + (ml * Math.Cos(a)), .Base.Y + (ml * Math.Sin(a)))

                    ' p2 itself is the first corner and the rest are appended to it. The corner
                    ' order (left of start, right of start, right of end, left of end) walks round
                    ' the rectangle without crossing itself.
                    p2 = New piket(ps.X + (r * Math.Cos(a + p1)), ps.Y + (r * Math.Sin(a + p1)))

                    p2.Add(New piket(ps.X + (r * Math.Cos(a - p1)), ps.Y + (r * Math.Sin(a - p1))))
                    p2.Add(New piket(pb.X + (r * Math.Cos(a - p1)), pb.Y + (r * Math.Sin(a - p1))))
                    p2.Add(New piket(pb.X + (r * Math.Cos(a + p1)), pb.Y + (r * Math.Sin(a + p1))))
                    ' Repeating the first corner closes the ring, so consumers get the first point
                    ' as the last point too.
                    p2.Add(New piket(p2.X, p2.Y))

                    Return p2

                Else

                    ' Same corner order as the ml>0 branch, but built on the unextended segment
                    ' ends.
                    Dim cc As New piket(.X + (r * Math.Cos(a + p1)), .Y + (r * Math.Sin(a + p1)))
                    cc.Add(New piket(.X + (r * Math.Cos(a - p1)), .Y + (r * Math.Sin(a - p1))))
                    cc.Add(New piket(.Base.X + (r * Math.Cos(a - p1)), .Base.Y + (r * Math.Sin(a - p1))))
                    cc.Add(New piket(.Base.X + (r * Math.Cos(a + p1)), .Base.Y + (r * Math.Sin(a + p1))))
                    cc.Add(New piket(cc.X, cc.Y)) 'repit first 

                    Return cc
                End If
            End With
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Checks the type flags in a fixed order and returns the label for the first one set. If both
    ''' _IsKabel and _IsTruba are true, the cable label wins. With no flag set, the generic network
    ''' label is returned.
    ''' </summary>
    Function GetNameByType()
        If _IsKabel Then

            Return "Kабель"
        ElseIf _IsTruba Then
            Return "Труба"
        ElseIf _IsKanal Then
            Return "Канал"
        ElseIf _IsTel Then
            Return "Сеть связи"
        Else
            Return "Сеть"
        End If

    End Function

        ''' <summary>
        ''' Makes a deep copy by serializing Me to XML and deserializing that text into a new
        ''' instance. typeOtm1 and typeOtm2 are then assigned directly, so the copy carries the
        ''' source values for them whatever the XML round trip produced. On any failure it shows a
        ''' message box and an InputBox holding the XML text (or the exception text), then returns
        ''' Nothing. Callers must therefore handle a Nothing result.
        ''' </summary>
        Function Copy() As Communic
        Dim source As String = ""
        Try

            Dim xmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(Communic))

            ' Create the XmlSerializer object and serialize the object.
            Dim builder As System.Text.StringBuilder = New System.Text.StringBuilder()
            ' The invariant culture keeps numbers in the XML formatted the same way whatever the
            ' user's regional settings are.
            Dim textWriter As New System.IO.StringWriter(builder, System.Globalization.CultureInfo.InvariantCulture)

            xmlSerializer.Serialize(textWriter, Me)
            source = builder.ToString

            Dim stringreader As New System.IO.StringReader(source)
            Dim novyy As Communic = xmlSerializer.Deserialize(stringreader)
            novyy.typeOtm1 = Me.typeOtm1
            novyy.typeOtm2 = Me.typeOtm2



            Return novyy
        Catch ex As Exception
            psm_function_system.psm_Msg_Box("error copy communic " + vbCr + ex.Message, MsgBoxStyle.OkOnly, "ПС Профиль")
            ' source is still empty when serialization itself failed, so the InputBox then shows
            ' the exception details instead.
            If source = "" Then source = ex.ToString()
            InputBox("", "", source)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Uses the same serialization as Copy but stops at the XML text. On error it shows a message
    ''' and returns Nothing.
    ''' </summary>
    Function XmlToString() As String
        Dim res As String
        Try

            Dim xmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(Communic))
            Dim builder As System.Text.StringBuilder = New System.Text.StringBuilder()
            Dim textWriter As New System.IO.StringWriter(builder, System.Globalization.CultureInfo.InvariantCulture)
            xmlSerializer.Serialize(textWriter, Me)
            res = builder.ToString

        Catch ex As Exception
            MsgBox("err copy communic = " + ex.Message)
            res = Nothing
        End Try
        Return res

    End Function
#Region "Properties"

#Region "Browsable(False)"

    ''' <summary>
    ''' The is* properties wrap the same backing fields that GetNameByType, isSoft and
    ''' isKanalOrTruba read directly. Setting one flag doesn't clear the others, so several can be
    ''' true at once.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property isKabel As Boolean
        Get
            Return Me._IsKabel
        End Get
        Set(value As Boolean)
            Me._IsKabel = value
        End Set
    End Property
    <System.ComponentModel.Browsable(False)> Public Property isTelph As Boolean
        Get
            Return Me._IsTel
        End Get
        Set(value As Boolean)
            Me._IsTel = value
        End Set
    End Property
    <System.ComponentModel.Browsable(False)> Public Property isRect As Boolean
        Get
            Return Me._IsRect
        End Get
        Set(value As Boolean)
            Me._IsRect = value
        End Set
    End Property


    <System.ComponentModel.Browsable(False)> Public Property HKabelEditPiket As Boolean
        Get
            Return Me._HKabelEdit
        End Get
        Set(value As Boolean)
            Me._HKabelEdit = value
        End Set
    End Property

    ''' <summary>
    ''' True when either the cable flag or the telecom flag is set. isTruba_or_isSoft builds on
    ''' this.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public ReadOnly Property isSoft As Boolean
        Get
            Return _IsKabel Or _IsTel
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> Public Property isTruba As Boolean
        Get
            Return Me._IsTruba
        End Get
        Set(value As Boolean)
            Me._IsTruba = value
        End Set
    End Property
    <System.ComponentModel.Browsable(False)> Public Property isKanal As Boolean
        Get
            Return Me._IsKanal
        End Get
        Set(value As Boolean)
            Me._IsKanal = value
        End Set
    End Property
    ''' <summary>
    ''' When MyTrassa is Nothing, reading TypeComm raises, and the Catch turns that into False. The
    ''' Piket_String filter depends on this value.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public ReadOnly Property IsPrGaz As Boolean
        Get
            Try
                Return MyTrassa.TypeComm = "Газопровод"
            Catch ex As Exception
                Return False
            End Try
        End Get

    End Property

    <System.ComponentModel.Browsable(False)> Public Property IsKamera As Boolean
        Get
            Return Me._isKam
        End Get
        Set(value As Boolean)
            Me._isKam = value
        End Set
    End Property

    <System.ComponentModel.DisplayName("Имя")>
   <System.ComponentModel.Description("Наименование сети в строке комментария ""пересечки"" в профиле")>
    <System.ComponentModel.Category(" Общие")>
    <sys_prFilter.DynamicPropertyFilter("IsPOS", "False")>
    Public Property Name As String
        Get
            Return _FullName
        End Get
        Set(value As String)
            _FullName = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the text after the first "$0$" marker, or the input unchanged when there is none.
    ''' The parameter hides the field of the same name, so only the local copy changes. Example:
    ''' "ab$0$cd" has the marker at i=3, and Mid(s, 6, 7-3-2) gives "cd". A Nothing argument makes
    ''' .Length raise, which is caught, and Nothing is returned.
    ''' </summary>
    Public Function AUTOZAM_SPEC(_FullName As String) As String
        Try
            Dim idx = _FullName.Length
            ' Near the end of the string, Mid returns fewer than three characters rather than
            ' raising, so the loop can safely run to the full length.
            For i = 1 To idx
                If Mid(_FullName, i, 3) = "$0$" Then
                    _FullName = Mid(_FullName, i + 3, _FullName.Length - i - 2)
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try

        Return _FullName
    End Function
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property isTruba_or_isSoft As Boolean
        Get
            ' Drives the visibility filter of Zal.
            Return isSoft Or isTruba
        End Get
    End Property

    <System.ComponentModel.DisplayName("Описание")>
    <System.ComponentModel.Description("Описание конструкции сети в поперечном сечении." + vbNewLine + " Примеры:" + vbNewLine + """2к""" +
                                       "2 кабеля в сечении сети;""" + "d=2x400""" + "2 трубопровода c условным диаметром 400 мм. " + vbNewLine +
                                       "(Для оси дорог Тип покрытия:наименование а.д. или улицы, например так: А:ул. Лесная)")>
    <System.ComponentModel.Category(" Общие")>
    Public Property Specif As String
        Get
            Return _specif
        End Get
        Set(value As String)
            _specif = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> Public Property Sec() As obmevel.psm_knl.psm_Kernel.descrS
        Get
            Return _Sec
        End Get
        Set(value As obmevel.psm_knl.psm_Kernel.descrS)
            Try
                _Sec = value
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Drives the visibility filter of DiaS_peres.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public ReadOnly Property isKanalOrTruba As Boolean
        Get
            Return _IsTruba Or isKanal
        End Get
    End Property

    ''' <summary>
    ''' Uses the function name as its result variable. The result starts as MyTrassa.GlobalDia and
    ''' is returned as-is for a camera. Otherwise the main diameter of the trassa's prdefSec
    ''' overrides it, and then that of this object's own prSecSt, so the last non-Nothing source
    ''' wins. There is no exception handling, so a Nothing MyTrassa raises on the first line.
    ''' </summary>
    Function Get_project_Ppu_Dia() As Integer
        Get_project_Ppu_Dia = MyTrassa.GlobalDia
        If IsKamera Then
            Return Get_project_Ppu_Dia
        End If

        If Not MyTrassa.prdefSec Is Nothing Then
            Get_project_Ppu_Dia = MyTrassa.prdefSec.GetMainDIA(False, 0, -1)

        End If

        If Not _prSecSt Is Nothing Then
            Get_project_Ppu_Dia = prSecSt.GetMainDIA(False, 0, -1)
        End If

    End Function
    ''' <summary>
    ''' The value -1 means "not yet computed". GetProjectDia fills it from the section object the
    ''' first time and reads the cached value after that.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property DrawDia As Integer
        Get
            Return dddraw
        End Get
        Set(value As Integer)
            dddraw = value
        End Set
    End Property
    Function SelectDU() As Integer

    End Function
    ''' <summary>
    ''' The working diameter. du always ends up as Dia_project before the branches, because it is
    ''' replaced by Dia_project whenever the two differ. For "Теплосеть", a non-camera object uses
    ''' the cached DrawDia, computing it from GetSecObj (or 150 when there is none) on first use.
    ''' Other trassas return the stacked block height for block canalization, or gnbGlobalDia for
    ''' GNB. Any exception falls back to Dia_project.
    ''' </summary>
    Function GetProjectDia(Optional AsDU = False) As Integer
        Try
            Dim du As Integer = MyTrassa.GlobalDia
            If Not Dia_project = du Then

                du = Dia_project
            End If

            If MyTrassa.TypeComm = "Теплосеть" Then


                If Not IsKamera Then
                    If DrawDia = -1 Then
                        Dim ss = GetSecObj()
                        If Not ss Is Nothing Then
                            du = ss.GetMainDIA(False, 1, -1)
                        Else
                            du = 150
                        End If
                        DrawDia = du
                    Else
                        du = DrawDia
                    End If

                End If
            Else
                If MyTrassa.isBlockKabKanaliz Then
                    Dim tel_cnt = Math.Abs(Tel_Exist_HCount) + Tel_Proj_HCount
                    ' Stacked height of telecom blocks plus the gaps between them. Math.Abs lets a
                    ' negative existing count still count. Example: exist=-2, proj=1, block=90,
                    ' gap=10 gives tel_cnt=3 and 3*90+2*10=290.
                    Return (tel_cnt * TEL_H_BLOCK) + ((tel_cnt - 1) * TEL_H_BLOCK_ZAZOR)
                End If
                If MyTrassa.IsGNB Then
                    Return MyTrassa.gnbGlobalDia
                End If

            End If
            Return du
        Catch ex As Exception
            Return Dia_project
        End Try


    End Function


    ''' <summary>
    ''' Converts an outside diameter to a nominal bore through a table of exact matches. The input
    ''' is GetProjectDia, or TEL_H_BLOCK for current block canalization, or prFut.GetDF() (0 without
    ''' prFut) when asFut is set. GetProjectDia returns an Integer, so the table entries with
    ''' fractions can only match through the prFut.GetDF branch.
    ''' </summary>
    Function NominalDiam(asFut As Boolean) As Integer
        Dim d As Double = GetProjectDia()
        If Not asFut Then
            If Not MyTrassa Is Nothing Then
                If MyTrassa.isBlockKabKanaliz Then
                    d = TEL_H_BLOCK
                End If
            End If
        End If


        If asFut Then
            If Not prFut Is Nothing Then
                d = prFut.GetDF()
            Else
                d = 0
            End If
        End If
        ' The comparisons use exact Double equality. For example, 219.1 maps to 200, but 219.05
        ' matches nothing and falls through unchanged.
        If d = 17.2 Then
            Return 10
        ElseIf d = 17 Then
            Return 10
        ElseIf d = 16 Then
            Return 10
        ElseIf d = 21.3 Then : Return 15
        ElseIf d = 20 Then : Return 15
        ElseIf d = 26.9 Then : Return 25
        ElseIf d = 26.8 Then : Return 25
        ElseIf d = 26 Then : Return 25

        ElseIf d = 25 Then : Return 25
        ElseIf d = 33.7 Then : Return 25
        ElseIf d = 33.5 Then : Return 25
        ElseIf d = 32 Then : Return 25

        ElseIf d = 42.4 Then : Return 32
        ElseIf d = 42.3 Then : Return 32
        ElseIf d = 42 Then : Return 32
        ElseIf d = 40 Then : Return 32

        ElseIf d = 48.3 Then : Return 40
        ElseIf d = 48 Then : Return 40
        ElseIf d = 45 Then : Return 40
        ElseIf d = 50 Then : Return 40

        ElseIf d = 60.3 Then : Return 50
        ElseIf d = 60 Then : Return 50
        ElseIf d = 57 Then : Return 50
        ElseIf d = 63 Then : Return 50

        ElseIf d = 76.1 Then : Return 65
        ElseIf d = 75.5 Then : Return 65
        ElseIf d = 76 Then : Return 65
        ElseIf d = 75 Then : Return 65

        ElseIf d = 88.9 Then : Return 80
        ElseIf d = 88.5 Then : Return 80
        ElseIf d = 89 Then : Return 80
        ElseIf d = 90 Then : Return 80

        ElseIf d = 101.6 Then : Return 90
        ElseIf d = 101.3 Then : Return 90
        ElseIf d = 102 Then : Return 90
        ElseIf d = 110 Then : Return 90

        ElseIf d = 114.3 Then : Return 100
        ElseIf d = 114 Then : Return 100
        ElseIf d = 108 Then : Return 100

        ElseIf d = 118 Then : Return 100
        ElseIf d = 125 Then : Return 100

        ElseIf d = 139.7 Then : Return 125
        ElseIf d = 140 Then : Return 125
        ElseIf d = 133 Then : Return 125

        ElseIf d = 168.3 Then : Return 150
        ElseIf d = 165 Then : Return 150
        ElseIf d = 159 Then : Return 150

        ElseIf d = 160 Then : Return 150
        ElseIf d = 219.1 Then : Return 200
        ElseIf d = 219 Then : Return 200

        ElseIf d = 225 Then : Return 200
        ElseIf d = 244.5 Then : Return 225
        ElseIf d = 245 Then : Return 225
        ElseIf d = 250 Then : Return 225

        ElseIf d = 273 Then : Return 250
        ElseIf d = 280 Then : Return 250
        ElseIf d = 323.9 Then : Return 300
        ElseIf d = 325 Then : Return 300
        ElseIf d = 315 Then : Return 300

        ElseIf d = 406.4 Then : Return 400
        ElseIf d = 426 Then : Return 400
        ElseIf d = 400 Then : Return 400

        ElseIf d = 508 Then : Return 500
        ElseIf d = 530 Then : Return 500
        ElseIf d = 500 Then : Return 500


        ElseIf d = 609.6 Then : Return 600
        ElseIf d = 630 Then : Return 600


        ElseIf d = 812.8 Then : Return 800
        ElseIf d = 820 Then : Return 800
        ElseIf d = 800 Then : Return 800

        ElseIf d = 1016 Then : Return 1000
        ElseIf d = 1020 Then : Return 1000
        ElseIf d = 1000 Then : Return 1000
        ElseIf d = 1219.2 Then : Return 1200
        ElseIf d = 1220 Then : Return 1200

        ElseIf d = 1200 Then : Return 1200
        Else
            ' A value not in the table is returned as itself, converted to Integer. For example,
            ' 150 stays 150.
            Return d
        End If

    End Function

    ''' <summary>
    ''' When there is no section object, returns a zero offset whose two descrH parts are labelled
    ''' as undefined. Callers therefore always receive a piket, never Nothing.
    ''' </summary>
    Public Function offsetUPDW() As piket
        Dim sf = GetSecObj()
        If sf Is Nothing Then
            Return New piket(0.0, 0.0, New descrH(0, "не определен"), New descrH(0, "не определен"))
        Else
            Return sf.GetMinMaxOffsetFut()
        End If

    End Function

    ''' <summary>
    ''' Returns 0 without a section object. Otherwise the main casing diameter is rounded with CInt.
    ''' </summary>
    Function GetFUTLARDia() As Integer
        Dim sf = GetSecObj()
        If sf Is Nothing Then
            Return 0
        Else
            Return CInt(sf.GetMain_FUT_DIA())
        End If



    End Function

    ''' <summary>
    ''' Converts the diameter to a radius divided by 1000, rounded to three decimals. Example: 150
    ''' gives 0.075.
    ''' </summary>
    Function GetProjectRadius() As Double
        Dim del = GetProjectDia()

        Dim du = Math.Round(del / 2000, 3)
        Return du
    End Function

    ''' <summary>
    ''' Falls back to 150 when there is no active trassa or reading its GlobalDia fails.
    ''' </summary>
    Private Function GetDefDia() As Integer
        Try
            Return psm_Global.psm_Vars.ActiveTrassa.GlobalDia
        Catch ex As Exception
            Return 150
        End Try

    End Function
    ''' <summary>
    ''' True exactly when the object is attached to a MyTrassa. Many members branch on this.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public ReadOnly Property IsProject As Boolean
        Get
            Return Not Me.MyTrassa Is Nothing
        End Get

    End Property
    <System.ComponentModel.Browsable(False)> Public ReadOnly Property IsProject_As_exist As Boolean
        Get
            Return CStatus = psm_constants.CStatus.Проектируемая

        End Get

    End Property

    <System.ComponentModel.DisplayName("Статус")>
    <System.ComponentModel.Description("Статус сети")>
    <System.ComponentModel.Category(" Общие")>
    <sys_prFilter.DynamicPropertyFilter("IsProject", "False")>
    Property CStatus As psm_constants.CStatus
        Get
            Return Me._cSt

        End Get
        Set(value As psm_constants.CStatus)
            Me._cSt = value
        End Set
    End Property
    ''' <summary>
    ''' True only for objects with no MyTrassa that are not channels. It controls whether FDia and
    ''' FDY are offered.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public ReadOnly Property IsCanFutlar As Boolean
        Get
            Return Not Me.IsProject And Not Me.isKanal

        End Get

    End Property

    <System.ComponentModel.DisplayName("1. Диаметры труб")>
    <System.ComponentModel.Category("Геометрия")>
    <System.ComponentModel.Description("Значения диаметров трубы в сечении (в миллиметрах) для рисования в профиле (не боолее 10000 мм.)")>
    <sys_prFilter.DynamicPropertyFilter("isKanalOrTruba", "True")>
    Property DiaS_peres As String
        Get
            Return _Dias_peres
        End Get
        Set(value As String)
            ' The string is stored first, then SecExist is rebuilt from it together with the
            ' current sDists. If building fails, the old SecExist is kept without any message.
            ' Whichever of DiaS_peres and sDists is set last produces the final SecExist from both
            ' strings.
            _Dias_peres = value
            Try
                SecExist = psm_cfunc.Sec_functions.CreateSec(value, sDists)

            Catch ex As Exception

            End Try

        End Set
    End Property
    <System.ComponentModel.DisplayName("2. Диаметр фут.")>
    <System.ComponentModel.Description("Диаметр футляра сети, мм. (не более 10000 мм.)")>
    <System.ComponentModel.Category("Геометрия")>
    <sys_prFilter.DynamicPropertyFilter("IsCanFutlar", "True")>
    Property FDia As String
        Get
            Return _Fdia

        End Get
        Set(value As String)
            ' Only a comma-separated list of numbers is accepted. Anything else, including an
            ' empty string, leaves the previous value in place silently. Example: "426, 530" is
            ' stored, but "426;530" is ignored.
            Dim lst As List(Of Integer) = Nothing
            If IsListDia(value, lst) Then
                _Fdia = value
            End If

        End Set
    End Property

    <sys_prFilter.DynamicPropertyFilter("isTruba_or_isSoft", "True")>
    <System.ComponentModel.DisplayName("3. Заложение")>
    <System.ComponentModel.Description("Величина заложения сети, в метрах.")>
    <System.ComponentModel.Category("Геометрия")>
    Property Zal As String
        Get
            ' The getter formats the stored value with two decimals. The setter parses the text
            ' through StdVal_SetHval into _Zal.
            Return psm_function_system.StdVal_ToString(_Zal, "#0.00")
        End Get
        Set(value As String)
            psm_function_system.StdVal_SetHval(value, Me._Zal, True, True)

        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("4. Между трубами")>
    <System.ComponentModel.Description("Рассстояния между трубами по горизонтали, мм. Пример: 100 100 200")>
    <System.ComponentModel.Category("Геометрия")>
    Property sDists As String
        Get
            Return _sdists
        End Get
        Set(value As String)
            ' Mirrors the DiaS_peres setter: it stores the text, then rebuilds SecExist from both
            ' strings and ignores any build error.
            _sdists = value
            Try
                SecExist = psm_cfunc.Sec_functions.CreateSec(DiaS_peres, value)

            Catch ex As Exception

            End Try

        End Set
    End Property





    <System.ComponentModel.DisplayName("5. Прям. сооруж.")>
    <System.ComponentModel.Category("Геометрия")>
    <System.ComponentModel.Description("Габариты прямоугольного сооружения, мм.")>
    <sys_prFilter.DynamicPropertyFilter("IsPOS", "False")>
    Property Shit() As SemplGabarit
        Get
            ' Created lazily at the origin, so the getter never returns Nothing.
            If _Shit Is Nothing Then
                _Shit = New SemplGabarit(New psm_point2d(0, 0))
            End If
            Return _Shit

        End Get

        Set(value As SemplGabarit)
            _Shit = value
        End Set
    End Property

    <System.ComponentModel.DisplayName("6. Смещение")>
    <System.ComponentModel.Description("Смещение отметки оси футляра или иного сооружения относительно отметки трубы, мм.")>
    <System.ComponentModel.Category("Геометрия")>
    <sys_prFilter.DynamicPropertyFilter("IsCanFutlar", "True")>
    Property FDY As Integer
        Get
            Return Me._FutDY

        End Get
        Set(value As Integer)

            Me._FutDY = value
        End Set
    End Property

    ''' <summary>
    ''' For trassa objects, true when the future casing diameter is positive. For other objects,
    ''' true whenever FDia parses as a number list. That includes "0", because IsListDia checks only
    ''' the format.
    ''' </summary>
    Function IsFDia() As Boolean
        If IsProject Then
            If Not prFut Is Nothing Then
                Return (prFut.GetDF() > 0)

            End If
            Return False
        Else
            Dim res As Boolean = False
            Dim lst As List(Of Integer) = Nothing
            res = IsListDia(FDia, lst)

            Return res

        End If
    End Function


    ''' <summary>
    ''' True only for trassa objects whose prOboyma has a positive ObSize.Y.
    ''' </summary>
    Function IsHOboyma() As Boolean
        If IsProject Then
            If Not prOboyma Is Nothing Then
                Return (prOboyma.ObSize.Y > 0)

            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Largest value in FDia, or 0 when FDia doesn't parse. Example: "200,426" gives 426, and
    ''' "-300" gives 300 because IsListDia takes absolute values.
    ''' </summary>
    Function FDiaMax() As Integer
        Dim res As Integer = 0
        Dim lst As List(Of Integer) = Nothing
        If IsListDia(FDia, lst) Then
            For Each i As Integer In lst
                res = Math.Max(res, i)
            Next

        End If
        Return res
    End Function
    ''' <summary>
    ''' Splits on commas and appends each absolute value to retDias. The list is not cleared first,
    ''' so a list passed in keeps its old entries. On failure, the entries added before the bad item
    ''' stay in it. CInt rounds fractional text, so "12.5" becomes 12. Overflow or any other error
    ''' returns False.
    ''' </summary>
    Function IsListDia(ByVal s As String, ByRef retDias As List(Of Integer)) As Boolean

        Try
            If retDias Is Nothing Then
                retDias = New List(Of Integer)
            End If

            Dim Dias_peres() As String = Split(s, ",")
            For Each s0 As String In Dias_peres
                If Not IsNumeric(s0.Trim) Then
                    Return False
                End If

                retDias.Add(Math.Abs(CInt(s0.Trim())))
            Next

            Return True
        Catch ex As Exception

            Return False
        End Try

    End Function
    Function ReaplaseXML_codeFDia(s As String) As Object
        Return s
    End Function
    ''' <summary>
    ''' Uses this object's prSecSt, falling back to the trassa's default section, and tests whether
    ''' its SecType contains "в канале". With both prSecSt and MyTrassa missing, reading
    ''' MyTrassa.prdefSec raises, because nothing here catches it.
    ''' </summary>
    Function isProjectKanal() As Boolean

        Dim ss = prSecSt

        If ss Is Nothing Then
            ss = Me.MyTrassa.prdefSec

        End If

        If Not ss Is Nothing Then
            Return psm_function_system.Str_FindSubStr(ss.SecType, "в канале", True, 0)

        End If
        Return False

    End Function
    Function isProjectTeleph() As Boolean
        Try
            ' Comparisons with MyTrassa.TypeComm return False when MyTrassa is missing, because
            ' the exception is caught.
            Return MyTrassa.TypeComm = "Телефонная канализация"
        Catch ex As Exception
            Return False
        End Try

    End Function
    <System.ComponentModel.Browsable(False)>
    Public Function IsProjectKKN() As Boolean
        Try
            Return MyTrassa.TypeComm = "Кабельная канализация"
        Catch ex As Exception
            Return False
        End Try

    End Function
    Function isProjectKabel() As Boolean
        Try
            Return MyTrassa.TypeComm = "Сеть электроснабжения от 110 кВ"
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Minimum distance to the crossing object Pers, chosen in priority order. A GNB trassa on Pers
    ''' gives 1.5. If this object is not in a channel and Pers's profile uses "Закрытая" laying, the
    ''' result is 1. Otherwise the value depends on Pers's kind: cable 1.0 or 0.5 depending on
    ''' IsHiKabel, pipe or channel 0.2, telecom 0.15, anything else 0.2.
    ''' </summary>
    Function ExDist(ByRef Pers As Communic) As Double

        If Pers.IsProject Then
            If Not Pers.MyTrassa Is Nothing Then
                If Pers.MyTrassa.IsGNB Then
                    Return 1.5
                End If
            End If

        End If

        If Not isProjectKanal() Then
            If Not Pers.MyTrbProfil Is Nothing Then

                If Pers.MyTrbProfil.TrbTypeProkl = "Закрытая" Then
                    Return 1
                End If
            End If
        End If
        If Pers.isKabel Then
            Return IIf(Pers.IsHiKabel, 1.0, 0.5)
        ElseIf Pers.isTruba Then
            Return 0.2
        ElseIf Pers.isKanal Then
            Return 0.2
        ElseIf Pers.isTelph Then
            Return 0.15
        End If
        Return 0.2
    End Function
    Function GetDostupMinH(Ex As Communic) As Double
        ' Same value as ExDist, with no adjustment.
        Return ExDist(Ex)
    End Function
    <System.ComponentModel.Browsable(False)> Public Property Dia_project() As Integer
        Get
            Return Me._dia_proj
        End Get
        Set(value As Integer)
            ' The new diameter is stored, then prFut.LenSpace is refreshed. With a positive casing
            ' diameter, an unset LenSpace of -1 becomes Get_Auto_Dist_Spacer()*1000, while an
            ' existing value is kept. With no casing diameter, LenSpace is reset to -1. The Mater
            ' setter repeats this step.
            Me._dia_proj = value
            If Not prFut Is Nothing Then
                If prFut.GetDF > 0 Then
                    If prFut.LenSpace = -1 Then
                        prFut.LenSpace = Get_Auto_Dist_Spacer() * 1000
                    End If
                Else
                    prFut.LenSpace = -1
                End If
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(False)> Public Property Presentation_Dia() As Object

    ''' <summary>
    ''' Block canalization gives TEL_H_BLOCK minus 5 (85 with the default of 90). Otherwise the wall
    ''' is subtracted on both sides. Example: 159 with sw=4.5 gives 150.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public ReadOnly Property innerDia() As Double
        Get
            If Not MyTrassa Is Nothing Then
                If MyTrassa.isBlockKabKanaliz Then
                    Return TEL_H_BLOCK - 5
                End If
            End If

            Return Me.Dia_project - (Me.sw * 2)
        End Get
    End Property
    ''' <summary>
    ''' Wall thickness divided by 1000. It is zeroed for trassas where IsSamotek(True) is false. An
    ''' object without a trassa keeps sw/1000.
    ''' </summary>
    Function SelectSWmetrs() As Double
        Dim res = sw / 1000
        If Not MyTrassa Is Nothing Then
            If Not MyTrassa.IsSamotek(True) Then
                res = 0
            End If
        End If
        Return res

    End Function
    <System.ComponentModel.Browsable(False)> Public Property sw() As Double   'hwallen толщина стенки
        Get
            Return _sw
        End Get
        Set(ByVal value As Double)

            _sw = value
        End Set
    End Property
    Function isSamotek() As Boolean
        If Not MyTrassa Is Nothing Then

            ' Passes False to IsSamotek, whereas SelectSWmetrs passes True, so the two can
            ' disagree for the same trassa.
            Return Me.MyTrassa.IsSamotek(False)

        End If
        Return False
    End Function

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property GetProjTypeComm As String
        Get
            If Not MyTrassa Is Nothing Then
                Return MyTrassa.TypeComm
            End If
            Return ""

        End Get
    End Property
    <System.ComponentModel.DisplayName("ПИКЕТ")>
    <System.ComponentModel.Category("Оформление")>
    <System.ComponentModel.Description("Комментарий для пикета")>
    <sys_prFilter.DynamicPropertyFilter("IsPrGaz", "True")>
    Public Property Piket_String As String
        Get
            Return Me._PikString
        End Get
        Set(value As String)
            Me._PikString = value
        End Set
    End Property
    <System.ComponentModel.Browsable(False)> Public Property tel_Count_trub_gorizontal() As Integer
        Get
            ' A stored 0 is treated as unset, and 2 is saved and returned. Because the setter
            ' clamps negatives to 0, setting 0 or less reads back as 2.
            If _tel_Count_trub_gorizontal = 0 Then
                _tel_Count_trub_gorizontal = 2
            End If
            Return _tel_Count_trub_gorizontal
        End Get
        Set(ByVal value As Integer)


            If value < 0 Then
                value = 0
            End If
            _tel_Count_trub_gorizontal = value

        End Set
    End Property

    <System.ComponentModel.Browsable(False)> Public Property tel_Count_trub_ALL() As Integer
        Get
            ' When 0, the total is derived from the raw fields _tel_Count_trub_gorizontal and
            ' _Tel_Exist_HCount and cached. Example: 2 and 3 give 6. A zero product stays 0 and is
            ' recomputed on the next read. The getter's default of 2 for horizontal pipes applies
            ' here only once that field holds it.
            If _tel_Count_trub_ALL = 0 Then

                _tel_Count_trub_ALL = _tel_Count_trub_gorizontal * _Tel_Exist_HCount
            End If
            Return _tel_Count_trub_ALL
        End Get
        Set(ByVal value As Integer)
            ' Values of 0 or less are ignored, so a computed or set total can't be reset to zero
            ' through this setter.
            If value > 0 Then
                _tel_Count_trub_ALL = value

            End If

        End Set
    End Property

    <System.ComponentModel.Browsable(False)> Public Property Tel_Proj_HCount() As Integer
        Get
            ' A stored 0 reads back as 1, and the setter turns negatives into 0. The GetProjectDia
            ' block height therefore always counts at least one projected block.
            If _Tel_Proj_HCount = 0 Then
                _Tel_Proj_HCount = 1
            End If
            Return _Tel_Proj_HCount
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then
                value = 0
            End If
            _Tel_Proj_HCount = value

        End Set
    End Property
    <System.ComponentModel.Browsable(False)> Public Property TEL_H_BLOCK() As Integer
        Get
            ' A value of 0 or less is replaced by 90 and stored on first read. This keeps the
            ' GetProjectDia and innerDia arithmetic off zero.
            If _TEL_H_BLOCK <= 0 Then
                _TEL_H_BLOCK = 90
            End If
            Return _TEL_H_BLOCK
        End Get
        Set(ByVal value As Integer)
            _TEL_H_BLOCK = value

        End Set
    End Property
    <System.ComponentModel.Browsable(False)> Public Property TEL_H_BLOCK_ZAZOR() As Integer
        Get
            ' Negative gaps are stored back as 0 on read.
            If _TEL_H_BLOCK_ZAZOR < 0 Then
                _TEL_H_BLOCK_ZAZOR = 0
            End If
            Return _TEL_H_BLOCK_ZAZOR
        End Get
        Set(ByVal value As Integer)
            _TEL_H_BLOCK_ZAZOR = value

        End Set
    End Property
    <System.ComponentModel.Browsable(False)> Public Property Tel_Exist_HCount() As Integer
        Get
            Return Me._Tel_Exist_HCount
        End Get
        Set(value As Integer)
            Me._Tel_Exist_HCount = value

        End Set
    End Property
    <System.ComponentModel.Browsable(False)> Public Property Mater() As String
        Get
            Try
                ' Returns only the text before the first line break. When _mater is Nothing, the
                ' Split raises and the Catch returns Nothing.
                Return _mater.Split(vbCrLf)(0)
            Catch ex As Exception
                Return _mater
            End Try
        End Get
        Set(value As String)
            _mater = value
            ' Same prFut.LenSpace refresh as the Dia_project setter.
            If Not prFut Is Nothing Then
                If prFut.GetDF > 0 Then
                    If prFut.LenSpace = -1 Then
                        prFut.LenSpace = Me.Get_Auto_Dist_Spacer() * 1000
                    End If
                Else
                    prFut.LenSpace = -1
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Writes the field directly, skipping the prFut.LenSpace refresh that the Mater setter
    ''' performs.
    ''' </summary>
    Sub SetMater(val As Object)
        _mater = val
    End Sub
    <System.ComponentModel.Browsable(False)> Public Property TrbTypeProkl() As String
        Get
            If IsKamera Then
                Return ""
            End If
            ' An empty value or "бесканально" is replaced by the automatic choice and cached. When
            ' the automatic choice is itself "бесканально", it is chosen again on every read. For
            ' a camera, the getter returns "" without touching the field.
            If _trbTYpeProkl = "" Or _trbTYpeProkl = "бесканально" Then

                _trbTYpeProkl = obmevel.psm_knl.psm_User.functions.type_prokladky_AutoSelect(Me)

            End If
            Return _trbTYpeProkl
        End Get
        Set(ByVal value As String)
            _trbTYpeProkl = value

        End Set
    End Property


    <System.ComponentModel.Browsable(False)> Public Property TrbMethodProkl() As String
        Get
            If IsKamera Then
                Return ""
            End If
            ' An empty value, or the one specific drilling method named here, reads back as "не
            ' выбран", and that replacement is stored.
            If _trbMtdProkl = "" Or _trbMtdProkl = "методом бурошнекового бурения (бурошнек)" Then

                _trbMtdProkl = "не выбран"
            End If
            Return _trbMtdProkl
        End Get
        Set(ByVal value As String)
            _trbMtdProkl = value

        End Set
    End Property
    <System.ComponentModel.Browsable(False)> Public Property TrbTypeUkl() As String
        Get

            ' Reads always come from MGE_LayingType_AutoSelect. A value set here goes to
            ' _trbTypeUkl.
            Return Me.MGE_LayingType_AutoSelect()


        End Get
        Set(ByVal value As String)

            _trbTypeUkl = value

        End Set
    End Property

#End Region
#End Region


End Class
End Namespace
