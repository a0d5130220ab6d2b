''' <summary>
''' Plain data holder with no initialization or validation of its properties.
''' </summary>
Public Class psmProjectList
    ''' <summary>
    ''' Dannie pro forming lista dlay otmetki i pechati  
    ''' v zadaniah. Mogut byt dlay vseh analitikov
    ''' </summary>
    Public Property Formatka As ListFormat
    
    ''' <summary>
    ''' Starts as Nothing, so callers must assign a list before adding routes.
    ''' </summary>
    Public Property Trasses As List(Of psm_Kernel.Trassa)
    
End Class

Public Class ListFormat
    ''' <summary>
    ''' Format soedendenia dannih v liste
    ''' </summary>
    Public Property DataStamp As psm_Kernel.OsnStamp
    
    Public Property MainType As String
    
    ''' <summary>
    ''' Kak mnogo raz nado  primenat shablon
    ''' </summary>
    Public Property Kratnost As Integer
    
End Class
