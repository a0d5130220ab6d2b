Imports obmevel.psm_knl.psm_Kernel

' The kernel keeps its routes, settings and catalogues in shared globals (psm_Vars), which several
' tests replace for a while, so the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Routes and ground lines the kernel tests start from.
''' </summary>
Friend Module Routes

    ''' <summary>
    ''' A route of the network type typeComm at scale 1:1 along the plan points x0, y0, x1, y1, …,
    ''' with the design level startLevel at its start and endLevel at its end.
    ''' </summary>
    Function NewRoute(ByVal typeComm As String, ByVal startLevel As Double, ByVal endLevel As Double, ParamArray xy() As Double) As Trassa
        Dim axe As New piket(xy(0), xy(1))
        For i = 2 To xy.Length - 1 Step 2
            axe.Add(New piket(xy(i), xy(i + 1)))
        Next
        Dim t As New Trassa(0, 0, axe)
        t.ms = New piket(1, 1)
        t.TypeComm = typeComm
        t.TrassaPiket.x = startLevel
        t.TrassaPiket.y = endLevel
        Return t
    End Function

    ''' <summary>
    ''' A ground line through the chainages and levels x0, h0, x1, h1, …
    ''' </summary>
    Function Ground(ParamArray xh() As Double) As piket
        Dim g As New piket(xh(0), 0, New descrH(xh(1), "не определен"))
        For i = 2 To xh.Length - 1 Step 2
            g.Add(New piket(xh(i), 0, New descrH(xh(i + 1), "не определен")))
        Next
        Return g
    End Function
End Module
