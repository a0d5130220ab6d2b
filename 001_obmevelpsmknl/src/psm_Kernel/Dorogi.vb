' Holds two serializable descriptors. descrS pairs a piket size with a count that defaults to 1.
' descrH carries a height with a type label and can notify one owner when the height changes.
' RegisterHandler stores a callback and the Communic to pass back to it, and the H setter then
' calls that callback with the new value. The range checks and formatting on the height rely on
' HErrVAl, HErrVAl_UP and F_PIK_PR.
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_Kernel

Namespace psm_Kernel
<Serializable()>
Public Class descrS
    Private _size As piket
    Public Property Size() As piket
        Get
            Return _size
        End Get
        Set(ByVal value As piket)
            _size = value
        End Set
    End Property


    Private _tCount As Integer = 1

    Public Property tCount() As Integer
        Get
            Return _tCount
        End Get
        Set(ByVal value As Integer)
            _tCount = value
        End Set
    End Property
End Class
    <Serializable()>
Public Class descrH

    Public Delegate Sub ChangePiket(sender As Communic, ByVal NewValue As Double)
    Dim Notify As ChangePiket
    <Xml.Serialization.XmlIgnore>
    Public trb As Communic
    ''' <summary>
    ''' Only the first registration takes effect; later calls leave both the callback and trb
    ''' unchanged, even when a different Communic is passed.
    ''' </summary>
    Public Sub RegisterHandler(_del As ChangePiket, _trb As Communic)
        If Notify Is Nothing Then
            Notify = _del
            trb = _trb
        End If

    End Sub
    ''' <summary>
    ''' With fl True the lower bound HErrVAl() is included, otherwise it is excluded; the upper
    ''' bound HErrVAl_UP() is always included.
    ''' </summary>
    Public Function IsOKLevel(ByVal fl As Boolean) As Boolean
        If fl Then
            Return (H >= HErrVAl() And H <= HErrVAl_UP())
        Else
            Return (H > HErrVAl() And H <= HErrVAl_UP())
        End If
    End Function
    Private mtype As String
    Public Property type() As String
        Get
            Return mtype
        End Get
        Set(ByVal value As String)
            mtype = value
        End Set
    End Property
    Private mH As Double
    Public Property H() As Double
        Get
            Return mH
        End Get
        Set(ByVal value As Double)
            ' The callback fires only when a handler is registered and the value actually differs,
            ' so assigning the same height again raises nothing.
            If Notify IsNot Nothing Then
                If mH <> value Then
                    mH = value
                    Notify.Invoke(trb, value)
                Else
                    mH = value

                End If
            Else
                mH = value

            End If

        End Set
    End Property
    Public Function FH(Optional ByVal asProjectPiket As Boolean = True, Optional ByVal Frmt As String = "#.00") As String


        Dim val As Double = mH
        ' Double.MinValue marks an unset height and is printed as HErrVAl() instead.
        If mH = Double.MinValue Then val = HErrVAl()

        ' asProjectPiket, which is the default, discards any Frmt passed in. The result uses a
        ' comma as decimal separator, the reverse of FX, FY and FZ.
        If asProjectPiket Then Frmt = F_PIK_PR()
        Return Replace(Format(val, Frmt), ".", ",")
    End Function
    Public Function F2() As Double
        Return Math.Round(mH, 2)
    End Function
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Assigns the field directly, so no notification is raised during construction.
    ''' </summary>
    Public Sub New(ByVal newH As Double, Optional ByVal newtype As String = "не определен")
        mH = newH
        mtype = newtype
    End Sub
End Class



End Namespace
