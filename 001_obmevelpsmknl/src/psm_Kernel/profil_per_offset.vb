' Keeps per-profile display offsets for items identified by an IDCOMM string and a plan position,
' together with a typed collection that finds them by that pair. profil_per_offset is a plain data
' holder that XmlSerializer writes through its public properties. CLSOFFSETS wraps CollectionBase
' with a lenient add and an indexed read that returns Nothing instead of throwing.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text
Namespace psm_Kernel
    ''' <summary>
    ''' One record of offsets. The private fields carry XmlIgnore, so the public properties are what
    ''' the serializer writes.
    ''' </summary>
    <Serializable()>
    Public Class profil_per_offset
        '=========================================== IDCOM
        <System.Xml.Serialization.XmlIgnore()>
        Dim _IDCOMM As String
        Public Property IDCOMM() As String
            Get
                Return _IDCOMM
            End Get
            Set(ByVal value As String)
                _IDCOMM = value

            End Set
        End Property
        '===========================================
        <System.Xml.Serialization.XmlIgnore()>
        Dim _PlanPos As Point3d
        <System.Xml.Serialization.XmlIgnore()>
        Dim _offx As Double
        Public Property offX() As Double
            Get
                Return _offx
            End Get
            Set(ByVal value As Double)
                _offx = value

            End Set
        End Property
        '===========================================

        Public Property PlanPos() As Point3d
            Get
                Return _PlanPos
            End Get
            Set(ByVal value As Point3d)
                _PlanPos = value

            End Set
        End Property
        '===========================================
        <System.Xml.Serialization.XmlIgnore()>
        Dim _offy As Double
        Public Property offY() As Double
            Get
                Return _offy
            End Get
            Set(ByVal value As Double)
                _offy = value

            End Set
        End Property
        '===========================================
        <System.Xml.Serialization.XmlIgnore()>
        Dim _prVin As String
        Public Property profVinoska() As String
            Get
                Return _prVin
            End Get
            Set(ByVal value As String)
                _prVin = value

            End Set
        End Property
        '===========================================
        <System.Xml.Serialization.XmlIgnore()>
        Dim _posPrVin As Point3d
        ''' <summary>
        ''' offsetVin, modePrVin and OffYtext are hidden from the property grid but are still
        ''' serialized.
        ''' </summary>
        <Browsable(False)>
        Public Property offsetVin() As Point3d
            Get
                Return _posPrVin
            End Get
            Set(ByVal value As Point3d)

                _posPrVin = value
            End Set
        End Property
        <System.Xml.Serialization.XmlIgnore()>
        Dim _modePrVin As Integer
        <Browsable(False)>
        Public Property modePrVin() As Integer
            Get
                Return _modePrVin
            End Get
            Set(ByVal value As Integer)
                _modePrVin = value
            End Set
        End Property
        <System.Xml.Serialization.XmlIgnore()>
        Dim _offYText As Integer
        <Browsable(False)>
        Public Property OffYtext() As Integer
            Get
                Return _offYText
            End Get
            Set(ByVal value As Integer)
                _offYText = value
            End Set
        End Property
        '------------------------------------------------------------------------------------------
        Public Function _ToxmlString() As String
            Dim x As New XmlSerializer(GetType(profil_per_offset))
            Dim sb = New StringBuilder()
            Dim sw = New StringWriter(sb, Globalization.CultureInfo.InvariantCulture)
            x.Serialize(sw, Me)
            Return sb.ToString()
        End Function
        '------------------------------------------------------------------------------------------
    End Class
    <Serializable()>
    Public Class CLSOFFSETS
        Inherits CollectionBase
        '//////////////////////////////////////////////////////////////////////////////////////////////////////////
        Function FindById(ByVal id As String, posPlan As Point3d) As profil_per_offset
            Dim lst = From n In Me Where n.IDCOMM = id And Math.Round(posPlan.x, 3) = Math.Round(n.PlanPos.x, 3) And Math.Round(posPlan.y, 3) = Math.Round(n.PlanPos.y, 3) And Math.Round(posPlan.z, 3) = Math.Round(n.planpos.z, 3)
            Try : Return DirectCast(lst.ElementAt(0), profil_per_offset) : Catch ex As Exception : Return Nothing : End Try
        End Function
        '//////////////////////////////////////////////////////////////////////////////////////////////////////////
        Public Sub Add(ByVal item As profil_per_offset)
            ' On Error Resume Next discards any exception from the add, so a failed add reports
            ' nothing to the caller.
            On Error Resume Next
            Me.List.Add(item)
        End Sub
        Public Sub Insert(ByVal index As Integer, ByVal val As profil_per_offset)
            ' No range check here; index validation is left to the underlying list.
            List.Insert(index, val)
        End Sub
        ''' <summary>
        ''' Removes by position and throws ArgumentOutOfRangeException for any index outside 0 to
        ''' Count - 1.
        ''' </summary>
        Public Sub Remove(ByVal Index As Integer)
            If Index > Count - 1 Or Index < 0 Then
                Throw New ArgumentOutOfRangeException("Индекс вне диапазона")
            End If
            List.RemoveAt(Index)
        End Sub

        ''' <summary>
        ''' Reading an invalid index or an empty slot yields Nothing rather than an exception; the
        ''' setter does no such check.
        ''' </summary>
        Default Public Property Item(index As Integer) As profil_per_offset
            Get
                Try
                    If List(index) IsNot Nothing Then Return CType(List(index), profil_per_offset) Else Return Nothing
                Catch ex As Exception : Return Nothing : End Try
            End Get
            Set(value As profil_per_offset)
                List(index) = value
            End Set
        End Property


    End Class

End Namespace
