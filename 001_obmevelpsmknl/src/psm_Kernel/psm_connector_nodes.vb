' Gathers connection data at a pipe node into a shared list of InfoConn records, each holding a
' rounded elevation and a project diameter. GetDiaConnAll records the node's own right and left
' pipes. It then calls GetDiaConn to add pipes from other routes of the same communication type
' whose ends fall on the node's point. GetMainTrbInfo and getInfoConn read the filled list
' afterwards.
Namespace psm_Kernel
Public Module psm_connector_nodes
    ''' <summary>
    ''' If there is no right pipe, the left pipe becomes t and fl is set True, so the search starts
    ''' from that pipe's end point instead of its start.
    ''' </summary>
    Public Sub GetDiaConnAll(ByVal col As DataColdec, ByRef info As List(Of InfoConn),ByVal rnd_I as integer)
        If col Is Nothing Then Exit Sub
        Dim t As Communic = col._RightTrb
        Dim fl As Boolean = False
        If t Is Nothing Then
            t = col._LeftTrb
            If (t Is Nothing) Then Exit Sub
            fl = True
        Else
            ' Elevation is h1.H plus sw/1000, rounded to two places; for example, H = 12.34 and sw
            ' = 250 give 12.59.
            Dim oh As Double = Math.Round(t.AXE.h1.H + t.sw / 1000, 2)
            Dim ic As New InfoConn(oh, t.GetProjectDia(False), rnd_I)
            info.Add(ic)
        End If
        Dim ot As Communic = col._LeftTrb
        If Not ot Is Nothing Then
            Dim bl As Double = Math.Round(ot.AXE.base.h1.H + ot.sw / 1000, 2)
            Dim ic As New InfoConn(bl, ot.GetProjectDia(False), rnd_I)
            info.Add(ic)
        End If
        GetDiaConn(t, fl, info)

    End Sub
    Public Function GetMainTrbInfo(ByVal info As List(Of InfoConn)) As InfoConn
        Dim osl = From x As InfoConn In info Order By x.otm

        ' For an empty list the lambda never runs, tmp stays empty and the function returns
        ' Nothing.
        Dim tmp = osl.ToList.FindAll(Function(x) x.otm = osl(0).otm)

        If tmp.Count = 1 Then Return tmp(0)

        ' Ties on the lowest otm are broken by taking the largest dia.
        If tmp.Count > 1 Then
            Dim nsl = From x As InfoConn In tmp Order By x.dia
            Return nsl(nsl.Count - 1)
        Else
            Return Nothing
        End If
    End Function
    Public Function GetDiaConn(ByVal Trb As Communic, ByVal asRight As Boolean, ByRef info As List(Of InfoConn)) As String
        Dim x As Integer = 3
        Dim mytrb As Trassa = Trb.MyTrassa
        Dim tmp_v As String = mytrb.TypeComm
        Dim S_Res As String = ""
        Dim tmp_p As piket = Trb.AXE.PlanSegment
        If asRight Then
            tmp_p = Trb.AXE.PlanSegment.base
        End If
        ' Only routes with the same TypeComm and a different axis ID are scanned. Both points are
        ' rounded to three decimals before comparing, so tiny coordinate differences still match.
        For Each t As Trassa In psm_Global.psm_Vars.PrTrasses
            If t.TypeComm = tmp_v Then
                If t.AXE.ID <> mytrb.AXE.ID Then
                    For Each tr_T As Communic In t.Trubs
                        Dim tmp_st As piket = tr_T.AXE.PlanSegment
                        '' Стартовая координата
                        Dim tmp_px As Double = Math.Round(tmp_st.x, x)
                        Dim tmp_py As Double = Math.Round(tmp_st.y, x)
                        Dim tmp_x As Double = Math.Round(tmp_p.x, x)
                        Dim tmp_y As Double = Math.Round(tmp_p.y, x)

                        If tmp_px = tmp_x And tmp_py = tmp_y Then
                            S_Res &= tr_T.GetProjectDia(False).ToString & " "

                            Dim oh As Double = Math.Round(tr_T.AXE.h1.H + tr_T.sw / 1000, 2)
                            Dim ic As New InfoConn(oh, tr_T.GetProjectDia(False), 3)
                            info.Add(ic)
                        End If
                        '' Конечная координата

                        Dim tmp_ps As piket = tr_T.AXE.PlanSegment.base
                        Dim tmp_p_x As Double = Math.Round(tmp_ps.x, x)
                        Dim tmp_p_y As Double = Math.Round(tmp_ps.y, x)
                        ' A pipe whose start and end both hit the point is added twice. End
                        ' matches take their elevation from base.h1 rather than h1.
                        If tmp_p_x = tmp_x And tmp_p_y = tmp_y Then
                            S_Res &= tr_T.GetProjectDia(False).ToString & " "
                            Dim oh As Double = Math.Round(tr_T.AXE.base.h1.H + tr_T.sw / 1000, 2)
                            Dim ic As New InfoConn(oh, tr_T.GetProjectDia(False), 3)
                            info.Add(ic)
                        End If

                    Next
                End If
            End If
        Next
        If S_Res = "" Then Return "-"
        ' Matched diameters are joined with "/", so "200 150 " becomes "200/150"; no match gives
        ' "-".
        Return S_Res.Trim.Replace(" ", "/")
    End Function

    Public Function getInfoConn(ByVal ind As Integer, ByVal info As List(Of InfoConn)) As InfoConn
        Try
            ' An out-of-range index returns a zeroed InfoConn instead of raising an error.
            Return info(ind)
        Catch ex As Exception
            Return New InfoConn(0, 0, 3)
        End Try
    End Function
End Module
End Namespace
