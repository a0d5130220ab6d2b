' Stores the support dimensions for one pipe in a section: support height, support width and base
' width. These values are shown in a property grid through the base class's filtered descriptor.
' The owning pipe is found lazily: f_myTrb, pH and fpH call SetAllMyObj, which takes the given or
' active section and points each of its six pipes' OPORA back at that pipe. Setting oH through the
' property also moves the pipe's DIST_AXE and DIST bottoms while Log_Pov is true; SetoH changes
' only the stored value.
Imports obmevel.psm_knl.sys_prFilter
Imports System
Imports System.ComponentModel

Namespace psm_uni_Sec
    <System.Serializable>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Public Class TrbOpora
        Inherits sys_filter_propertyBase


        Private _oH As Integer = 0
        Private _oW As Integer = 0
        Private _pW As Integer = 0
        <System.Xml.Serialization.XmlIgnore>
        Private _myTrb As SecTruba

        ''' <summary>
        ''' Set only by the four-argument constructor; when it is Nothing, the oH setter's Log_Pov
        ''' call throws, the exception is swallowed, and DIST_AXE and DIST stay unchanged.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore>
        Public MySec As psm_Universal_Sec

        ''' <summary>
        ''' The links go to the OPORA objects of pipes 1 to 6, not to Me, so this instance gains
        ''' _myTrb only if it is one of those six. Any exception, such as a missing pipe, skips the
        ''' remaining links and is swallowed.
        ''' </summary>
        Private Sub SetAllMyObj(ByVal sec As psm_Universal_Sec)
            Try
                If sec Is Nothing Then
                    sec = psm_Global.psm_Vars.uActiveSec
                End If

                sec.Truba1.OPORA._myTrb = sec.Truba1
                sec.Truba1.OPORA._myTrb = sec.Truba1
                sec.Truba2.OPORA._myTrb = sec.Truba2
                sec.Truba2.OPORA._myTrb = sec.Truba2
                sec.Truba3.OPORA._myTrb = sec.Truba3
                sec.Truba3.OPORA._myTrb = sec.Truba3
                sec.Truba4.OPORA._myTrb = sec.Truba4
                sec.Truba4.OPORA._myTrb = sec.Truba4
                sec.Truba5.OPORA._myTrb = sec.Truba5
                sec.Truba5.OPORA._myTrb = sec.Truba5
                sec.Truba6.OPORA._myTrb = sec.Truba6
                sec.Truba6.OPORA._myTrb = sec.Truba6
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Can still return Nothing when this instance is not an OPORA of the section.
        ''' </summary>
        Private Function f_myTrb(ByVal sec As psm_Universal_Sec) As SecTruba
            If _myTrb Is Nothing Then
                SetAllMyObj(sec)
            End If
            Return _myTrb
        End Function

        Public Sub New()
        End Sub

        Public Sub New(ByVal oH As Integer, ByVal oW As Integer, ByVal pW As Integer, ByVal MyTrb As SecTruba)
            _oH = oH
            _oW = oW
            _pW = pW
            _myTrb = MyTrb
            MySec = _myTrb.MySec
        End Sub


        Public Sub SetoH(ByVal val As Integer)
            _oH = val
        End Sub

        <DisplayName(" Высота опоры")>
        <Description("Высота опоры под трубу, мм.")>
        Public Property oH() As Integer
            Get
                Return _oH
            End Get
            Set(ByVal value As Integer)
                _oH = value
                Try
                    If (MySec.Log_Pov() = True) Then
                        ' Each halved diameter is a Double that is implicitly rounded to Integer
                        ' with banker's rounding, so 101 / 2 gives 50.
                        Dim Di As Integer = f_myTrb(Nothing).trbD(0, False) / 2
                        Dim Di1 As Integer = f_myTrb(Nothing).trbD(1, False) / 2
                        ' Example: oH 200, trbD(0) 100 and trbD(1) 120 give DIST_AXE.Bottom 250
                        ' and DIST.Bottom 250 - 60 = 190. DIST_AXE must be set first because DIST
                        ' reads its new bottom.
                        With _myTrb.DIST_AXE
                            .SetSize(.Left, .Top, .Right, value + Di)
                        End With
                        With _myTrb.DIST
                            .SetSize(.Left, .Top, .Right, _myTrb.DIST_AXE.Bottom - Di1)
                        End With
                    End If
                Catch ex As Exception
                End Try
            End Set
        End Property

        <DisplayName(" Ширина опоры")>
        <Description("Ширина опоры по трубу, мм.")>
        Public Property oW() As Integer
            Get
                Return _oW
            End Get
            Set(ByVal value As Integer)
                _oW = value
            End Set
        End Property

        <DisplayName("Ширина осн.")>
        <Description("Ширина бетонного основания под опору, мм.")>
        <DynamicPropertyFilter("VisOp", "True")>
        Public Property pW() As Integer
            Get
                Return _pW
            End Get
            Set(ByVal value As Integer)
                _pW = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property VisOp As Boolean
            Get
                Try
                    ' With no linked pipe, the active section decides. If the call throws, the
                    ' getter falls through and returns False, which hides pW and pH.
                    If _myTrb Is Nothing Then Return psm_Global.psm_Vars.uActiveSec.Log_KanOp() Else Return MySec.Log_KanOp()
                Catch ex As Exception
                End Try
            End Get
        End Property

        <DisplayName("Высота осн.")>
        <Description("Высота бетонного основания под опору, мм.")>
        <DynamicPropertyFilter("VisOp", "True")>
        Public ReadOnly Property pH() As Integer
            Get
                Try
                    If _myTrb Is Nothing Then
                        SetAllMyObj(Nothing)
                    End If
                    ' This reverses the oH setter. With DIST_AXE.Bottom 400, oH 200 and trbD(0)
                    ' 100, pH is 400 - 200 - 50 = 150; any failure, including no linked pipe,
                    ' gives 0.
                    Return _myTrb.DIST_AXE.Bottom - Me.oH - (_myTrb.trbD(0, False) / 2)
                Catch ex As Exception
                    Return (0)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Same result as pH, but it links through the given section instead of the active one.
        ''' </summary>
        Public Function fpH(ByVal sec As psm_Universal_Sec) As Integer
            Try
                If _myTrb Is Nothing Then
                    SetAllMyObj(sec)
                End If

                Return _myTrb.DIST_AXE.Bottom - Me.oH - (_myTrb.trbD(0, False) / 2)
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Overrides Function ToString() As String
            ' Empty text leaves the collapsed grid row without a summary.
            Return ""
        End Function
    End Class

End Namespace
