Imports System.Drawing
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_uni_Sec

Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase

    ''' <summary>
    ''' Канал теплосети в профиле между экранными x1 и x2: пол канала polL - polR (м), потолок на
    ''' secH выше, снаружи плита пола (GKanal.KHpol) и перекрытие (kHPER.h1) сечений secL / secR,
    ''' стенки по краям. Ось трубы - штрихпунктир по KanAxe, а у незакрепленного канала (isFreez)
    ''' по оси трубы TrbAxe. HUp / HDown получают верх и низ конструкции, м. Вертикальный масштаб
    ''' ms.y * m, как у остальных линий эскиза.
    ''' </summary>
    Public Sub Picture_Draw_Specif_Teploset(ByVal gr As Graphics, ByVal x1 As Double, ByVal x2 As Double,
                                            ByVal KanAxe As piket, ByVal dia As Double,
                                            ByVal basePnt As Point, ByVal m As Double,
                                            ByVal secL As psm_Universal_Sec, ByVal secR As psm_Universal_Sec,
                                            ByRef HUp As Double, ByRef HDown As Double,
                                            ByVal DHL As Double, ByVal DHR As Double,
                                            ByVal isFreez As Boolean, ByVal TrbAxe As piket,
                                            ByVal polL As Double, ByVal polR As Double, ByVal secH As Double,
                                            Optional ByVal pn As Pen = Nothing,
                                            Optional ByVal DrawDia As Integer = -1,
                                            Optional ByVal zoom As Double = 1)
        Dim SH As Double = ms.y * m
        Dim hPolL, hPolR, hPerL, hPerR As Double
        Kanal_Plity(secL, hPolL, hPerL)
        Kanal_Plity(secR, hPolR, hPerR)
        If pn Is Nothing Then pn = SetPen(Fore_BW_Color, 2)
        Dim y = Function(h As Double) CSng(basePnt.Y - h * SH)
        Dim fx1 As Single = CSng(x1)
        Dim fx2 As Single = CSng(x2)
        Try
            'пол и потолок
            gr.DrawLine(pn, fx1, y(polL), fx2, y(polR))
            gr.DrawLine(pn, fx1, y(polL + secH), fx2, y(polR + secH))
            'плита пола и перекрытие
            If hPolL > 0 Or hPolR > 0 Then gr.DrawLine(pn, fx1, y(polL - hPolL), fx2, y(polR - hPolR))
            If hPerL > 0 Or hPerR > 0 Then gr.DrawLine(pn, fx1, y(polL + secH + hPerL), fx2, y(polR + secH + hPerR))
            'стенки
            gr.DrawLine(pn, fx1, y(polL - hPolL), fx1, y(polL + secH + hPerL))
            gr.DrawLine(pn, fx2, y(polR - hPolR), fx2, y(polR + secH + hPerR))
            'ось трубы
            Dim ax As piket = KanAxe
            If isFreez And TrbAxe IsNot Nothing Then ax = TrbAxe
            If ax IsNot Nothing Then
                If ax.base IsNot Nothing Then
                    Dim axPen As New Pen(pn.Color, 1)
                    axPen.DashStyle = Drawing2D.DashStyle.DashDot
                    gr.DrawLine(axPen, fx1, y(ax.H1.H), fx2, y(ax.base.H1.H))
                    axPen.Dispose()
                End If
            End If
        Catch ex As Exception
        End Try
        HUp = Math.Max(polL + secH + hPerL, polR + secH + hPerR)
        HDown = Math.Min(polL - hPolL, polR - hPolR)
    End Sub

    ''' <summary>
    ''' Толщины плиты пола и перекрытия канала, м; 0 для сечений без канала.
    ''' </summary>
    Private Shared Sub Kanal_Plity(ByVal sec As psm_Universal_Sec, ByRef hPol As Double, ByRef hPer As Double)
        hPol = 0 : hPer = 0
        If sec Is Nothing Then Return
        Try
            If sec.Log_AnyKanal Then
                hPol = CInt(sec.GKanal.KHpol) / 1000
                hPer = sec.GKanal.kHPER.h1 / 1000
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Один тройник с ответвлением ППУ в профиле магистрали в точке X0 (м): корпус длиной Lmain по
    ''' оси магистральной трубы и отвод длиной L_otv вниз или вверх (PositionLog); параллельный
    ''' отвод виден сечением. Первый тройник отдает экранную отметку конца отвода в BaseOut,
    ''' второй (isSecond) соединяет с ней конец своего отвода (BaseIn).
    ''' </summary>
    Public Sub picture_draw_One_troinik_otv(ByVal X0 As Double, ByVal trn As Troinik_otvetvlenie,
                                            ByVal gr As Graphics, ByVal BasePnt As Point, ByVal m As Double,
                                            ByVal isSecond As Boolean, ByVal trsSlave As Trassa,
                                            ByRef BaseOut As Double, ByVal BaseIn As Double)
        If trn Is Nothing Then Exit Sub
        If trn.Otv_Vis <> "Да" Then Exit Sub
        Dim trb As Communic = trn.Trb_master
        If trb Is Nothing Then Exit Sub
        Dim SW As Double = m * ms.x
        Dim SH As Double = m * ms.y
        Try
            Dim pk As piket = trb.AXE.pGetCurrentH(X0, False)
            If pk Is Nothing Then Exit Sub
            Dim xp As Double = BasePnt.X + X0 * SW
            Dim yp As Double = BasePnt.Y - pk.H1.H * SH
            Dim r As Double = trb.GetProjectDia(False) / 2000 * SH
            Dim rOtv As Double = r
            If trn.DSlave > 0 Then rOtv = trn.DSlave / 2000 * SH
            Dim hl As Double = trn.Lmain / 2000 * SW
            Dim pn As Pen = SetPen(Fore_BW_Color, 2)
            gr.DrawRectangle(pn, CSng(xp - hl), CSng(yp - r), CSng(2 * hl), CSng(2 * r))
            Dim yEnd As Double = yp
            If trn.PositionLog = "Отвод вниз" Or trn.PositionLog = "Отвод вверх" Then
                ' Screen y grows downward, so a branch going down gets +1.
                Dim km As Integer = IIf(trn.PositionLog = "Отвод вниз", 1, -1)
                yEnd = yp + km * (r + trn.L_otv / 1000 * SH)
                gr.DrawLine(pn, CSng(xp - rOtv), CSng(yp + km * r), CSng(xp - rOtv), CSng(yEnd))
                gr.DrawLine(pn, CSng(xp + rOtv), CSng(yp + km * r), CSng(xp + rOtv), CSng(yEnd))
                gr.DrawLine(pn, CSng(xp - rOtv), CSng(yEnd), CSng(xp + rOtv), CSng(yEnd))
            Else
                gr.DrawEllipse(pn, CSng(xp - rOtv), CSng(yp - rOtv), CSng(2 * rOtv), CSng(2 * rOtv))
            End If
            If isSecond Then
                If BaseIn <> 0 Then gr.DrawLine(pn, CSng(xp), CSng(BaseIn), CSng(xp), CSng(yEnd))
            Else
                BaseOut = yEnd
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Контрольная трубка диаметром dia (мм) от точки p (x - пикет, м; y - отметка верха футляра)
    ''' до поверхности земли, с крышкой. Рисуется через главное окно, как краны (DrawAsKran).
    ''' </summary>
    Public Shared Sub draw_gnb_control_trubka(ByVal trs As Trassa, ByVal p As piket, ByVal gr As Graphics, ByVal dia As Integer)
        If psm_acad_Global.Fmain_ Is Nothing Then Exit Sub
        Try
            Dim Kx As Double = trs.ms.x
            Dim h0 As Double = trs.GetRedZem(p.x)
            If h0 = HErrVAl() Then h0 = trs.RelefLines(0).pGetCurrentH(p.x * Kx, False).H1.H
            Dim r As Double = dia / 2000
            Dim x As Double = p.x * Kx
            psm_acad_Global.Fmain_._DrawLine(x - r, p.y, x - r, h0, 0, gr)
            psm_acad_Global.Fmain_._DrawLine(x + r, p.y, x + r, h0, 0, gr)
            psm_acad_Global.Fmain_._DrawLine(x - 2 * r, h0, x + 2 * r, h0, 0, gr)
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
