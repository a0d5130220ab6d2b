' Divides a route into short stretches and then merges neighbours. CreateLocalUsh samples the
' route and averages relief height minus pipe bottom height into LocalPOS stretches.
' CreatePOS_def_Ush merges consecutive stretches that pass CriteriaPOS. GetTrubaByX maps a
' position to its pipe for both steps.
Imports obmevel.psm_knl.psm_Kernel
Imports obmevel.psm_knl.psm_Kernel.piket
Imports System.Math

Namespace psm_pos_classes
Public Class psm_pos_function


    ''' <summary>
    ''' Cuts the route into stretches about 2 units long, then folds each run of compatible
    ''' stretches into one LocalPOS appended to us. It returns False only when cutting fails.
    ''' </summary>
    Public Shared Function CreatePOS_def_Ush(ByVal trs As Trassa, ByRef us As List(Of LocalPOS)) As Boolean
        Dim res_addlen As New List(Of LocalPOS)
        If Not CreateLocalUsh(trs, 2, res_addlen) Then Return False
        ' Needs at least one stretch, since indexing 0 on an empty list throws.
        Dim cpos = res_addlen(0)
        If res_addlen.Count = 1 Then us.Add(cpos)

        For i As Integer = 1 To res_addlen.Count - 1
            If cpos.CriteriaPOS(res_addlen(i), trs) Then
                cpos = cpos.Union(res_addlen(i))
                If i = res_addlen.Count - 1 Then us.Add(cpos)
            Else
                If i = res_addlen.Count - 1 Then

                    ' A short last section that fails the criteria is absorbed only if it is no
                    ' deeper than cpos; otherwise it is added after cpos as a section of its own.
                    If res_addlen(i).x2 - res_addlen(i).x1 < 2 Then
                        If res_addlen(i).Hsr <= cpos.Hsr Then
                            cpos = cpos.Union(res_addlen(i))
                        End If

                    End If
                    us.Add(cpos)
                    ' If the last stretch was absorbed, cpos already reaches its x2, so the
                    ' stretch is not added a second time.
                    If cpos.x2 < res_addlen(i).x2 Then us.Add(res_addlen(i))
                Else
                    us.Add(cpos)
                    cpos = res_addlen(i)
                End If


            End If
        Next

        Return True
    End Function
    Public Shared Function CreateLocalUsh(ByVal trs As Trassa, ByVal LocaLen As Double, ByRef res As List(Of LocalPOS)) As Boolean
        Dim Ls As Double = 0.25
        Dim summ As Double = 0
        Dim num As Integer = 0

        Dim L As Double = trs.Get_Len_Full
        Dim tr As Communic = trs.Trubs(0)
        Dim secTmp = tr.GetSecObj()
        Dim x1 As Double = 0
        Dim x2 As Double = 0
        Dim Flag As Boolean = False
        ' Samples every 0.25 along the full length. A stretch closes after enough samples, at a
        ' section change, or where the pipes run out.
        For i As Double = 0 To L Step Ls

            Flag = True
            Dim p As piket = trs.RelefLines(0).pGetCurrentH(i * trs.ms.x, False)
            Dim tt As Communic = GetTrubaByX(trs, i)
            If p IsNot Nothing And tt IsNot Nothing Then
                Dim p2 = tt.NizTrnByX(i)


                If p2 IsNot Nothing Then
                    ' Each sample adds relief height minus pipe bottom height, and Hsr is the mean
                    ' of these.
                    summ = summ + (p.H1.H - p2.H1.H)
                    num = num + 1


                End If
                'можно ли объединить 
                Dim sec = tt.GetSecObj()
                ' A missing section object aborts with False. res keeps the stretches already
                ' added.
                If secTmp IsNot Nothing And sec IsNot Nothing Then

                    If num > 0 AndAlso Not secTmp.Equals(sec) Then
                        x2 = tt.AXE.base.x
                        res.Add(New LocalPOS(summ / num, tt, x1, x2))
                        ' Jumps past the closed stretch: with x2 = 10, the Next step makes the
                        ' following sample 10.5.
                        i = x2 + Ls
                        num = 0
                        tr = tt
                        secTmp = sec
                        summ = 0
                        Flag = False
                        x1 = x2

                    End If
                Else
                    Return False
                End If

                ' Flag is False only when this sample has just closed a stretch at a section
                ' change, so the sample is not cut again.
                If Flag Then

                    ' LocaLen 2 divided by step 0.25 gives 8, so a stretch closes on its ninth
                    ' sample. That position is both this stretch's end and the next one's start.
                    If num - 1 = CLng(LocaLen / Ls) Then
                        x2 = i
                        res.Add(New LocalPOS(summ / num, tt, x1, x2))
                        summ = 0
                        tr = tt
                        num = 0
                        x1 = x2
                    Else
                        Dim ttt As Communic = GetTrubaByX(trs, i + Ls)


                        ' When there is no pipe at the next sample, the open stretch closes at the
                        ' end of this pipe.
                        If ttt Is Nothing Then
                            x2 = tt.AXE.base.x
                            res.Add(New LocalPOS(summ / num, tt, x1, x2))
                        End If

                    End If
                End If

            End If

        Next
        Return True


    End Function
    ''' <summary>
    ''' Returns the first pipe whose span from AXE.x to AXE.base.x contains posX, ends included, so
    ''' a shared end point goes to the earlier pipe. It returns Nothing when no span matches.
    ''' </summary>
    Public Shared Function GetTrubaByX(ByVal trs As Trassa, posX As Double) As Communic
        For Each bor_tr As Communic In trs.Trubs
            If posX >= bor_tr.AXE.x And posX <= bor_tr.AXE.base.x Then Return bor_tr
        Next
        Return Nothing
    End Function


End Class
End Namespace
