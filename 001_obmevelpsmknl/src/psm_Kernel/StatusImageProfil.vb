Imports System.Drawing

Namespace psm_Kernel
''' <summary>
''' использвется при вставке изображения в ПРОФИЛЬ
''' </summary>
Public Class StatusImageProfil
    ''' <summary>
    ''' OneActivate starts False for every new instance, and this class never sets it.
    ''' </summary>
    Public CentrPnt As Point
    Public mas As Double
    Public OneActivate As Boolean = False
End Class
End Namespace
