' Two identical serializable 3D points extend psm_point2d with a z coordinate, while x and y stay
' in the base class and are set through its constructor. FZ formats z the same way as the base FX
' and FY: a comma decimal mark is replaced with a dot, so the output does not depend on the
' current culture.
Imports obmevel.psm_knl.psm_Global

Namespace psm_Kernel

    <Serializable()>
    Public Class Point3d
        Inherits psm_point2d


        Private _z As Double
        Public Sub New()

        End Sub
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            MyBase.New(x, y)

            _z = z

        End Sub
        Public Property z() As Double
            Get
                Return _z
            End Get
            Set(ByVal value As Double)
                _z = value

            End Set
        End Property
        ''' <summary>
        ''' With the default F_PIK pattern "000.00", z = 5.5 gives "005.50" whatever decimal mark
        ''' the culture uses.
        ''' </summary>
        Public Function FZ(Optional ByVal frm As String = F_PIK) As String
            Return Replace(Format(z, frm), ",", ".")
        End Function


    End Class
    <Serializable>
    Public Class psmPoint3d
        Inherits psm_point2d


        Private _z As Double
        Public Sub New()

        End Sub
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            MyBase.New(x, y)

            _z = z

        End Sub
        Public Property z() As Double
            Get
                Return _z
            End Get
            Set(ByVal value As Double)
                _z = value

            End Set
        End Property
        Public Function FZ(Optional ByVal frm As String = F_PIK) As String
            Return Replace(Format(z, frm), ",", ".")
        End Function


    End Class
End Namespace
