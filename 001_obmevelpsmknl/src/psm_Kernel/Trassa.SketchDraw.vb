' Draws a longitudinal profile sketch of a pipeline route onto a Graphics surface. Each section's
' start and end (AXE and AXE.base) are placed relative to basePnt, scaled horizontally by ms.x*m
' and vertically by ms.y*m, with heights rising as screen Y falls. For heat networks, dash-dot
' tray bottoms are drawn first and channel details are delegated per section. Other networks get a
' trench rectangle with bedding lines. Pipe contours from all sections collect in one shared path
' that is stroked at the end.
Namespace psm_Kernel
Partial Public Class Trassa
    Inherits sys_filter_propertyBase


    Public Sub ESKIZ_DRAW(ByRef gr As System.Drawing.Graphics, basePnt As System.Drawing.Point, m As Double)
        Dim t1 As DateTime = Now

        Dim color_ As System.Drawing.Color = psm_function_system.acad_convert_color(color)


        Dim dx As Double
        Dim px As Double
        Dim dy As Double
        Dim py As Double


        ' dx and dy are pixels per metre: with ms.x = 1, ms.y = 10 and m = 2, a station 5 m along
        ' lands 10 px right of basePnt, and a 3 m height lands 60 px above it.
        dx = ms.x * m
        dy = ms.y * m
        'Вычисляем линию дна лотка для кнала
        If Me.TypeComm = "Теплосеть" Then
            ' Chamber sections are skipped, and each other section starts its own figure, so
            ' segments of different sections are not joined.
            Dim pt As New Drawing2D.GraphicsPath
            For Each comm As Communic In Trubs
                px = basePnt.X + comm.AXE.x * dx
                py = basePnt.Y - comm.AXE.H1.H * dy


                Dim py2 As Double
                Dim px2 As Double

                px2 = basePnt.X + comm.AXE.base.x * dx
                py2 = basePnt.Y - comm.AXE.base.H1.H * dy

                If comm.IsKamera = False Then
                    'рисуем линию дна лотка
                    pt.StartFigure()
                    pt.AddLine(New Drawing.Point(px, py), New Drawing.Point(px2, py2))


                    ' A vertical tick at this section's start spans the left neighbour's start and
                    ' end heights; the right neighbour gets the same treatment at px2.
                    If comm.LV_Trb IsNot Nothing Then
                        pt.StartFigure()
                        ' The neighbour riser heights here are scaled by dy, as the bottom
                        ' line is.
                        pt.AddLine(New Drawing.Point(px, basePnt.Y - comm.LV_Trb.AXE.H1.H * dy), New Drawing.Point(px, basePnt.Y - comm.LV_Trb.AXE.base.H1.H * dy))
                    End If
                    If comm.RV_Trb IsNot Nothing Then
                        pt.StartFigure()
                        pt.AddLine(New Drawing.Point(px2, basePnt.Y - comm.RV_Trb.AXE.H1.H * dy), New Drawing.Point(px2, basePnt.Y - comm.RV_Trb.AXE.base.H1.H * dy))
                    End If
                End If


            Next
            pt.CloseAllFigures()
            Dim shunPen = New Pen(Drawing.Color.Black, 1.0F)
            shunPen.DashStyle = Drawing2D.DashStyle.DashDot
            gr.DrawPath(shunPen, pt)
            pt.Dispose()
            shunPen.Dispose()
        End If


        'Вычисляем первую линию трубы

        Dim PT1 As New Drawing2D.GraphicsPath
        Dim PTV As New Drawing2D.GraphicsPath
        For Each comm As Communic In Trubs

            Dim X01 As Double
            Dim Y01 As Double
            Dim X02 As Double
            Dim Y02 As Double
            X01 = basePnt.X + comm.AXE.x * dx
            X02 = basePnt.X + comm.AXE.base.x * dx
            Y01 = basePnt.Y - comm.AXE.H1.H * dy
            Y02 = basePnt.Y - comm.AXE.base.H1.H * dy

            Dim dia As Integer
            ' The diameter is treated as millimetres, so rady1 is half of it in pixels: dia 500
            ' with dy 20 gives 500/2000*20 = 5 px.
            dia = comm.GetProjectDia(False)
            Dim radX1 As Double
            radX1 = dia / 2000 * ms.y
            Dim rady1 As Double
            rady1 = dia / 2000 * dy

            'разворачиваем трубы
            clac_vertLine(comm)

            ' pt11 and pt12 are the pipe's upper and lower edges at the start, and pt21 and pt22
            ' are the same edges at the end.
            Dim pt11 As Point = New Drawing.Point(X01, Y01 - rady1)
            Dim pt12 As Point = New Drawing.Point(X01, Y01 + rady1)

            Dim pt21 As New Drawing.Point(X02, Y02 - rady1)
            Dim pt22 As New Drawing.Point(X02, Y02 + rady1)

            calc_data_for_vertical_Truba_Left(comm, dx, basePnt, X01, m, pt11, pt12, PTV)
            ' The right-hand helper is also told whether GetNextTrb(1) finds no following section.
            calc_data_for_vertical_Truba_Right(comm, dx, basePnt, X02, m, pt21, pt22, PTV, comm.GetNextTrb(1) Is Nothing)


            If comm.IsKamera = False Then
                'Нарисуем линии для канала
                PTV.StartFigure()
                PTV.AddLine(pt11, pt21)
                PTV.CloseFigure()
                PTV.StartFigure()
                PTV.AddLine(pt12, pt22)
                PTV.CloseFigure()

            End If

            If Me.TypeComm = "Теплосеть" Then
                If comm.IsKamera = False Then
                    Dim piketNULL = comm.AXE.Copy(False)


                    Dim KanalUPHeight = 0.0
                    Dim KanalDOWNHeight = 0.0

                    Dim primaryChannelAXE As psm_Kernel.piket = comm.AXE.Copy(False)
                    Dim hasNullChannel As Boolean = False

                    ' A nonzero K_FREEZE_ takes channel heights from kanalAXE while keeping this
                    ' section's stations.
                    If comm.K_FREEZE_ <> 0 Then
                        primaryChannelAXE.H1 = comm.kanalAXE.H1
                        primaryChannelAXE.base.H1 = comm.kanalAXE.base.H1
                        hasNullChannel = True
                    End If


                    Dim uhpy = comm.GetOtmPolaKanala(False, comm.kanal_cnstr)
                    Dim DOWNpy = comm.GetOtmPolaKanala(True, comm.kanal_cnstr)

                    Dim STD = 0.0
                    ' Niz, Verh and dia are millimetres summed into metres: 100 + 150 + 500 gives
                    ' 0.75.
                    If comm.kanal_cnstr IsNot Nothing Then STD = (comm.kanal_cnstr?.Niz + comm.kanal_cnstr?.Verh + dia) / 1000

                    If comm.kanal_cnstr IsNot Nothing Then Picture_Draw_Specif_Teploset(gr, X01, X02, primaryChannelAXE, dia, basePnt, m, comm.kanal_cnstr, comm.kanal_cnstr_null, KanalUPHeight, KanalDOWNHeight, comm.DHLeft, comm.DHRight, hasNullChannel, piketNULL, uhpy, DOWNpy, STD, , comm.DrawDia, dy)
                End If
            Else
                ' A missing H2 is filled from H1 on the section itself, so the change outlasts
                ' this drawing.
                If comm.AXE.H2 Is Nothing Then comm.AXE.H2 = New descrH(comm.AXE.H1.H, "не определен")

                ' ASH holds two numbers: X is H2's screen Y, scaled by m rather than dy, and Y is
                ' the pipe height, dia*m/1000.
                Dim ASH As PointF = New System.Drawing.PointF(basePnt.Y - comm.AXE.H2.H * m, dia * m / 1000)
                Dim blckPn As Pen = System.Drawing.Pens.Black
                ' These four lines form a rectangle from X01 to X02, resting on the H2 level and
                ' rising by ASH.Y.
                gr.DrawLine(blckPn, New Drawing.PointF(X01, ASH.X), New Drawing.PointF(X01, ASH.X - ASH.Y))
                gr.DrawLine(blckPn, New Drawing.PointF(X01, ASH.X - ASH.Y), New Drawing.PointF(X02, ASH.X - ASH.Y))
                gr.DrawLine(blckPn, New Drawing.PointF(X02, ASH.X), New Drawing.PointF(X02, ASH.X - ASH.Y))
                gr.DrawLine(blckPn, New Drawing.PointF(X02, ASH.X), New Drawing.PointF(X01, ASH.X))

                ' The bedding and concrete lines stack below H2: Podsypka 100 and Betonka 200 with
                ' m 50 fall 5 and 15 px lower.
                If comm.Podsypka > 0 Then
                    gr.DrawLine(psm_Global.psm_Vars.global_BlackPen, New Drawing.PointF(X01, ASH.X + comm.Podsypka / 1000 * m), New Drawing.PointF(X02, ASH.X + comm.Podsypka / 1000 * m))
                End If
                If comm.Betonka > 0 Then
                    gr.DrawLine(psm_Global.psm_Vars.global_BlackPen, New Drawing.PointF(X01, ASH.X + (comm.Podsypka + comm.Betonka) / 1000 * m), New Drawing.PointF(X02, ASH.X + (comm.Podsypka + comm.Betonka) / 1000 * m))
                End If

            End If

        Next

        PTV.CloseAllFigures()

        ' Both paths are stroked only once, after every section has added its figures.
        Dim ptPen = New Pen(color_, 2.0F)
        Dim ptGreen = New Pen(Drawing.Color.Green, 2.0F)
        gr.DrawPath(ptPen, PT1)
        gr.DrawPath(ptGreen, PTV)

        PT1.Dispose()
        PTV.Dispose()
        ptPen.Dispose()
        ptGreen.Dispose()
    End Sub



End Class
End Namespace
