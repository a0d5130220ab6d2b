' Plain data types for the kernel: one enum and structures that only hold fields, with no methods
' or checks of their own. As structures they are copied on assignment, but reference fields such
' as lists, paths, controls and kernel objects stay shared between the copies.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace psm_Global


    Public Enum povType_
        E
        P
        G
        I
    End Enum

    Public Structure BufferTrassa

        Public Hdl As String
        ''' <summary>
        ''' Nothing by default; a caller must create the list before adding to it.
        ''' </summary>
        Public DataTrubs As List(Of [String])

    End Structure

    Public Structure prim_info

        Public Layer As String
        Public TypeObj As String
        Public BlkName As String

    End Structure


    Public Structure IndexCount

        Public index As Integer

        Public Count As String

        Public NameSloy As String

    End Structure


    Public Structure Info_primitive

        Public TypeObj As String

        Public NameSloy As String

        Public NameBlock As String

        Public SubNameBlock As String

        ''' <summary>
        ''' Nothing until assigned, like DataTrubs in BufferTrassa.
        ''' </summary>
        Public BlockAttr As List(Of String)

    End Structure

    Public Structure Indexes2dObject
        Public Obj As Object
        Public Index As psm_Kernel.piket
    End Structure

    Public Structure ParaTrn

        Public Trn1 As psm_Kernel.Troinik_otvetvlenie

        Public Trn2 As psm_Kernel.Troinik_otvetvlenie

        Public trsMaster As psm_Kernel.Trassa

        Public trsSlave As psm_Kernel.Trassa

        Public X0 As Double

        Public Plan_Axe_Position As psm_Kernel.piket

        Public pos_Right_1 As psm_Kernel.piket

        Public pos_Right_2 As psm_Kernel.piket

        Public pos_Left_1 As psm_Kernel.piket

        Public pos_Left_2 As psm_Kernel.piket

    End Structure

    Public Structure GrPathColor
        ''' <summary>
        ''' Only the reference is held, so copies of a GrPathColor share one GraphicsPath.
        ''' </summary>
        Public Gr As GraphicsPath
        Public Clr As Color
        Public W As Integer
    End Structure

    Public Structure ParamTH

        Public TXT As System.Windows.Forms.TextBox
        Public PRC As System.Windows.Forms.ProgressBar
        Public acadDoc As Object ' acadDocument
        Public FrmDia As Object
    End Structure

End Namespace
