Imports System.ComponentModel
Imports obmevel.psm_knl.psm_uni_Sec

Namespace psm_Kernel

    ''' <summary>
    ''' Значения K_FREEZE_: 0 - канал привязан к трубе, 1 - K_FREEZE_FREE, 2 - K_FREEZE_FULL.
    ''' </summary>
    Public Enum FreezeMODE
        NONE = 0
        FREE = 1
        FULL = 2
    End Enum

    ''' <summary>
    ''' Положение максимальной глубины для MAX_GLUB; find отбирает участки красной линии,
    ''' которые перекрывают cleft по x.
    ''' </summary>
    Public Class GLUBstclass
        Public cleft As Double

        Public Function find(ByVal p As piket) As Boolean
            If p Is Nothing Then Return False
            If p.base Is Nothing Then Return False
            Return cleft >= Math.Min(p.x, p.base.x) And cleft <= Math.Max(p.x, p.base.x)
        End Function
    End Class

    Partial Public Class Communic

        ''' <summary>
        ''' Конструкция канала теплосети (сечение участка, см. GetSecObj).
        ''' </summary>
        <Browsable(False), Xml.Serialization.XmlIgnore>
        Public ReadOnly Property kanal_cnstr As psm_Universal_Sec
            Get
                Return GetSecObj()
            End Get
        End Property

        ''' <summary>
        ''' Конструкция канала на конце участка: prSecEn, если задано, иначе kanal_cnstr.
        ''' </summary>
        <Browsable(False), Xml.Serialization.XmlIgnore>
        Public ReadOnly Property kanal_cnstr_null As psm_Universal_Sec
            Get
                If _prSecEn IsNot Nothing Then Return _prSecEn
                Return kanal_cnstr
            End Get
        End Property

    End Class
End Namespace
