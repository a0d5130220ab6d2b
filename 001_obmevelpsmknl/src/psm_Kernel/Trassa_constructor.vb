' Draws a constructive cross-section of the stack of items in cd.Materials onto a Graphics
' surface, as part of the partial Trassa class. One routine makes several passes over the same
' list. The first pass lowers the start height and resizes drop-section items. An optional hatched
' foundation slab comes next. Then each item is drawn bottom-up as two wall polygons with edge
' lines, a label and a thin joint strip, and the last pass draws gap lines for the horizontal
' element. A running height z, kept in drawing units, is shared by the passes and changed in
' place, and item sizes come from Gabarit in millimetres, scaled by the active trassa's ms
' factors.
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_Kernel
Imports System.Drawing.Drawing2D

Namespace psm_Kernel


    Partial Public Class Trassa
        Inherits sys_filter_propertyBase


        ''' <summary>
        ''' Draws the stack centred at x0, which is converted to drawing units on entry, starting
        ''' from height Niz. trb and asRight select the drop data, and RealPnt.Y picks which item's
        ''' walls get extra fill. Returns early when cd or its Materials is Nothing, or when a main
        ''' form exists with the constructor option off.
        ''' </summary>
        Public Sub VALLEVO_DRAW_CONSTRUCTIVE(ByVal gr As Graphics, ByVal cd As DataColdec, ByVal Niz As Double, _
                                             ByVal x0 As Double, ByVal trb As Communic, ByVal asRight As Boolean, _
                                             ByVal RealPnt As piket)
            'çäåñü z â ìåòðàõ ïî êîëîäöó îòêóäà ðèñîâàòü
            'åñëè z = Niz, òî îíî íàðèñóåò êîëîäåö ñïðàâà îò
            'íèæíåé êðîìêè
            x0 *= psm_Vars.ActiveTrassa.ms.X

            ' The option is only read when a main form exists; without one the passes still run,
            ' but every drawing call is skipped.
            If Fmain_ IsNot Nothing Then
                If Not Fmain_.Vallevo_Constructor.Checked Then Exit Sub
            End If
            ' The color field is read once and used as the line colour for every _DrawLine call.
            Dim col As Integer = color
            If cd Is Nothing Then Exit Sub
            If cd.Materials Is Nothing Then Exit Sub
            'Òîëùèíà ýëåêòðîäà
            Dim bar As Double = 0.01
            'õ è ó ìàñøòàáèðîâàíèÿ
            Dim kf_x As Double = psm_Vars.ActiveTrassa.ms.X
            ' Gabarit values are millimetres: dividing by 1000 gives metres, and multiplying by
            ' kf_x or kf_y gives drawing units. z starts at Niz scaled by kf_y less the cZazor
            ' clearance, e.g. Niz 10, cZazor 50 and kf_y 1 give 9.95.
            Dim kf_y As Double = psm_Vars.ActiveTrassa.ms.Y
            'îòñ÷åò íà÷íåì îò ëîòêà
            Dim z As Double = Niz * kf_y - cd.cZazor / 1000 * kf_y

            'Äëèííà âåðõíåé ñòåíêè â ìì
            Dim Lversn As Integer = 700
            'Ïåðåìåííàÿ äëÿ ïîäñ÷åòà âûñîòû áëîêà
            Dim H_summ As Double = 0
            'Îïðåäåëèì òèï êîíñòðóêöèè ãîðèçîíòàëüíîãî åëåìåíòà
            Dim ElemHor As Vallevo_Izdelie = Nothing
            'Â ýòîé ïåðåìåííîé áóäåì õðàíèòü ãàáàðèò ïðåäûäóùåãî èçäåëèÿ
            Dim Prev_ As Double = 0

            'åñëè ïåðåïàä, òî íàäî ïåðåóñòàíîâèòü ìåñòî
            Dim LotFrom As Integer = 0, LotTo As Integer = 0
            'äëÿ èçäåëèé 11 ôîðìû ÃÎËÔ íóæíî ñòðîèòü äðóãèå ñòåíî÷êè
            Dim hLOT As Double = 0
            Dim haLot As Integer = 0
            Dim hbLot As Double
            ' Supplies hLOT, haLot and hbLot for the side chosen by asRight; they feed the form 11
            ' resize and the foundation hatch choice below.
            Get_Perepad_Data(trb, asRight, hLOT, haLot, hbLot)

            'Ïåðåìåííàÿ äëÿ âûÿâëåíèÿ óõîäà ìåòîäà âíèç
            Dim RM_Massiv_Index As Integer = 0
            Dim TrueRMzel As Double = 0
            ' TrueRMzel starts at 0, and the foundation slab below is drawn only if it is nonzero
            ' after this call.
            Dim Otm_Verh_kr_pr = cd.Get_Otmetka_Vallevo_Verh_prekr(z, TrueRMzel)

            ' First pass, nothing drawn: z is moved down by the full height of each form 1 and 12
            ' item and by the lower part of each form 11 item, so the bottom-up pass starts low
            ' enough.
            For Each it As Vallevo_Izdelie In cd.Materials
                If it.Forma = 12 Then z -= it.Gabarit.Y / 1000 * kf_y
                If it.Forma = 1 Then z -= it.Gabarit.Y / 1000 * kf_y


                If it.Forma = 11 Then
                    Dim __lot = it.Select_LOT_H1_H2(it.DataLot, hLOT, haLot)
                    ' The form 11 height is recomputed from DataLot and the drop height and
                    ' written back into the item's Gabarit as H1 + H2; the drawing pass uses this
                    ' new height.
                    it.Gabarit = New Point(it.Gabarit.X, __lot.X + __lot.Y)
                    LotFrom = __lot.X : LotTo = __lot.Y + bar
                    ' Only the first value of the pair lowers z, e.g. a pair (300, 450) with kf_y
                    ' 1 lowers z by 0.3 and gives the item a height of 750 mm.
                    z -= LotFrom / 1000 * kf_y
                End If
            Next


            'ðèñîâàíèå çàêëàä¸ííîé ïëèòû ôóíäàìåíòà è áåòîí
            If TrueRMzel <> 0 Then
                ' Scans backwards, so only the last item of form 0, 6 or 8 gets a slab; Exit For
                ' stops after it.
                For i As Integer = cd.Materials.Count - 1 To 0 Step -1
                    Dim it0 As Vallevo_Izdelie = cd.Materials.Item(i)

                    If it0.Forma = 0 Or it0.Forma = 6 Or it0.Forma = 8 Then

                        Dim dbulk = 0.5

                        Dim otstup As Double = 0.08 * kf_x

                        'Max. âèëêà
                        Dim max As Double = it0.Gabarit.X / 2000

                        'màê. âèëêà 
                        Dim maxx As Double = x0 - (max * kf_x - otstup)
                        ' The slab is inset by otstup on each side, e.g. width 1500 mm and kf_x 1
                        ' give max 0.75 and a span from x0 - 0.67 to x0 + 0.67.
                        Dim maxy As Double = x0 + (max * kf_x - otstup)

                        Dim klwmbgr As Double = it0.Gabarit.Y / 1000 * kf_y
                        ' The slab top is TrueRMzel raised by the clearance, and the slab reaches
                        ' dbulk (0.5) below that.
                        Dim Kroven As Double = TrueRMzel + (cd.cZazor / 1000 * kf_y)

                        Dim tr As New piket(maxx, Kroven)
                        tr.Add(New piket(maxy, Kroven))
                        tr.Add(New piket(maxy, Kroven - dbulk))
                        tr.Add(New piket(maxx, Kroven - dbulk))

                        ' The hatch argument is 1 when the drop's hbLot lies above the slab
                        ' bottom, otherwise 5.
                        Dim zhf = IIf(hbLot > TrueRMzel - dbulk, 1, 5)
                        If Fmain_ IsNot Nothing Then
                            Fmain_._DrawStrihovkaPolygon(tr, HatchStyle.DiagonalCross, gr, zhf, False, False)
                        End If

                        Exit For
                    End If
                Next
            End If

            ' Form 5 items lower z by their own height only when IsUOP_6 is true.
            Dim nachaloMetPerekr As Boolean = cd.IsUOP_6()

            'ðèñîâàíèå èçäåëèé
            Dim n_iter As Integer = 0
            ' Second pass, bottom-up: each item other than form 7 is drawn with its bottom at z,
            ' then z rises by its height and the joint bar.
            For Each Element As Vallevo_Izdelie In cd.Materials
                n_iter += 1
                'åñëè ýòî ïåðèôåðèéíàÿ ïëèòà, òî âû÷åìñÿ åå øèðèíó
                If Element.Forma = 5 AndAlso nachaloMetPerekr Then z -= Element.Gabarit.Y / 1000 * kf_y

                Dim metka_pr As Boolean = (Element.Forma = 6 Or Element.Forma = 8)


                'Âûäàåì ñòðåëêó
                If Element.Forma <> 7 Then

                    'ïîëíàÿ øèðèíà
                    Dim shir As Double = Element.Gabarit.X / 1000
                    'âûñîòà
                    Dim vys As Double = 0

                    Dim otst As Double = Element.Gabarit.X / 2000
                    ' otstup is the wall thickness: 0.08 scaled by default, and the full width for
                    ' forms 1, 11 and 12, so one polygon covers the whole item.
                    Dim otstup As Double = 0.08 * kf_x
                    If Element.Forma = 11 Then otstup = Element.Gabarit.X / 1000 * kf_x
                    If Element.Forma = 1 Then otstup = Element.Gabarit.X / 1000 * kf_x
                    If Element.Forma = 12 Then otstup = Element.Gabarit.X / 1000 * kf_x


                    ' Forms 6 and 8 have a base of vys = 0.2 (not scaled by kf_y); z drops by it,
                    ' so the item starts that far below the previous top.
                    If metka_pr Then
                        vys = 0.2
                        z -= vys
                    End If

                    ' This uses bar as the previous item left it, so after a form 5 or 12 item bar
                    ' is 0 and z does not move.
                    If Element.Forma = 5 Then z -= bar
                    ' For forms 2, 3 and 4 the wall is half the width less 0.27 (Lversn 700 less
                    ' 160, over 2000), e.g. 1000 mm gives 0.23 times kf_x.
                    If Element.Forma = 3 Then otstup = (otst - (Lversn - 160) / 2000) * kf_x
                    If Element.Forma = 2 Then otstup = (otst - (Lversn - 160) / 2000) * kf_x
                    If Element.Forma = 4 Then otstup = (otst - (Lversn - 160) / 2000) * kf_x

                    'ìàê. âèëêà 
                    Dim maxx As Double = x0 - (otst * kf_x)
                    ' maxx and maxy are the outer edges at half width either side of x0, with no
                    ' inset.
                    Dim maxy As Double = x0 + (otst * kf_x)

                    Dim klwmbgr As Double = Element.Gabarit.Y / 1000 * kf_y

                    ' tr is the left wall outline, closed by repeating its start point; for form 3
                    ' the outer top corner is cut diagonally from mid-height to half the wall
                    ' thickness.
                    Dim tr As New piket(maxx, z)
                    If Element.Forma = 3 Then
                        tr.Add(New piket(maxx, z + klwmbgr / 2))
                        tr.Add(New piket(maxx + otstup / 2, z + klwmbgr))
                    Else
                        tr.Add(New piket(maxx, z + klwmbgr))
                    End If

                    tr.Add(New piket(maxx + otstup, z + klwmbgr))
                    tr.Add(New piket(maxx + otstup, z))
                    tr.Add(New piket(tr.X, tr.Y))


                    ' tr1 mirrors tr for the right wall, with its outer edge at maxy.
                    Dim tr1 As New piket(maxy - otstup, z)
                    tr1.Add(New piket(maxy - otstup, z + klwmbgr))
                    If Element.Forma = 3 Then
                        tr1.Add(New piket(maxy - otstup / 2, z + klwmbgr))
                        tr1.Add(New piket(maxy, z + klwmbgr / 2))
                    Else
                        tr1.Add(New piket(maxy, z + klwmbgr))
                    End If
                    tr1.Add(New piket(maxy, z))
                    tr1.Add(New piket(tr1.X, tr1.Y))

                    If metka_pr Then
                        ' Forms 6 and 8 get one U-shaped outline, hatched as a whole: both walls
                        ' at full height joined by a floor vys thick.
                        Dim tmp_ As New piket(maxx, z)
                        tmp_.Add(New piket(maxx, z + klwmbgr))
                        tmp_.Add(New piket(maxx + otstup, z + klwmbgr))

                        tmp_.Add(New piket(maxx + otstup, z + klwmbgr))
                        tmp_.Add(New piket(maxx + otstup, z + vys))
                        tmp_.Add(New piket(maxy - otstup, z + vys))

                        'ïîëêà
                        tmp_.Add(New piket(maxy - otstup, z + klwmbgr))
                        tmp_.Add(New piket(maxy, z + klwmbgr))
                        tmp_.Add(New piket(maxy, z))
                        tmp_.Add(New piket(maxx, z))


                        If Fmain_ IsNot Nothing Then Fmain_._DrawStrihovkaPolygon(tmp_, HatchStyle.BackwardDiagonal, gr, 0, False, False)

                    End If

                    'äåëàåì ëèíèè îòñå÷êè ÷òîáû çàëèòü çàòåì ïîëèãîí
                    'âåðõíÿÿ ãîðèçîíòàëüíàÿ óïàâøàÿ ïëèòà
                    If Fmain_ IsNot Nothing Then Fmain_._DrawLine(maxx, z, maxy, z, col, gr, Fore_BW_Pen(0))

                    'ïîëÿ ïóñòîòû ñâåðçó àéòåìà
                    If RealPnt.Y > z And RealPnt.Y < z + klwmbgr Then
                        ' Both walls get a 40 percent fill when RealPnt's height lies strictly
                        ' inside this item.
                        If Fmain_ IsNot Nothing Then
                            Fmain_._DrawStrihovkaPolygon(tr, HatchStyle.Percent40, gr, 1, False, False)
                            Fmain_._DrawStrihovkaPolygon(tr1, HatchStyle.Percent40, gr, 1, False, False)
                        End If
                    End If

                    'çàïîìèíàåì ýòî íóæíî äëÿ ëîæêè ïðîåìà
                    z += klwmbgr

                    ' H_summ counts forms 0, 2 and 4 fully and forms 6 and 8 less their base; it
                    ' sets the top of the gap lines drawn at the end.
                    If Element.Forma = 0 Or Element.Forma = 2 Or Element.Forma = 4 Then H_summ += klwmbgr
                    If Element.Forma = 6 Or Element.Forma = 8 Then H_summ += klwmbgr - vys

                    'ðèñóåì çàêðûâàþùóþ ïëåíêó
                    '1. Ñçàäè
                    'Òðîéíèê, ñëåâà è ñïðàâà åñòü îñíîâàíèå ïîä
                    If Element.Forma = 3 Then
                        ' The form 3 top edge runs only between the ends of the two cut corners.
                        If Fmain_ IsNot Nothing Then Fmain_._DrawLine(maxx + otstup / 2, z, maxy - otstup / 2, z, col, gr, Fore_BW_Pen(0))
                    Else
                        If Fmain_ IsNot Nothing Then
                            Fmain_._DrawLine(maxx, z, maxy, z, col, gr, Fore_BW_Pen(0))
                            If metka_pr Then
                                ' For forms 6 and 8 this line marks the top of the base, vys above
                                ' the item bottom.
                                Fmain_._DrawLine(maxx + otstup, z + vys - klwmbgr, maxy - otstup, z + vys - klwmbgr, col, gr, Fore_BW_Pen(0))
                            End If
                        End If
                    End If

                    'ðèñóåì ñòåíêó ÷òî âûøå
                    If Fmain_ IsNot Nothing Then
                        If Not metka_pr Then
                            ' Forms 6 and 8 are already covered by the U outline, and form 12
                            ' takes a Percent40 fill instead; form 11 is hatched a second time
                            ' just below.
                            If Element.Forma <> 12 Then
                                Fmain_._DrawStrihovkaPolygon(tr, HatchStyle.BackwardDiagonal, gr, 0, False, False)
                            End If
                        End If
                        If Element.Forma = 11 Then
                            Fmain_._DrawStrihovkaPolygon(tr, HatchStyle.BackwardDiagonal, gr, 0, False, False)
                        End If
                        If Element.Forma = 12 Then
                            Fmain_._DrawStrihovkaPolygon(tr, HatchStyle.Percent40, gr, 40, False, False)
                        End If
                        'Ñëåâà
                        Fmain_._DrawLine(tr.X, tr.Y, tr.X, tr.base.Y, col, gr, Fore_BW_Pen(0)) 'ãðÿçíî òóò 

                        'Ó÷àñòâóåò íå ïîëíàÿ øèðèíà ïîääîíà!!!!! âèëêà è îòìåòêà âåðõà!
                        'Íóæíî òîæå íà ëîæêó óâåëè÷èâàòü îòìåòêó âåðõà ïîêà-÷òî
                        '1. Äëÿ ïðîäîëüíîé ïëèòû
                        '2. äëÿ ïëèòû ïåðåêðûòèÿ
                        If Element.Forma <> 1 Then
                            ' Inner edge of the left wall; it is skipped for form 1, whose wall
                            ' spans the full width. For forms 6 and 8 it starts at the top of the
                            ' base.
                            If metka_pr Then
                                Fmain_._DrawLine(tr.X + otstup, tr.Y + vys, tr.X + otstup, z, col, gr, Fore_BW_Pen(0))
                            Else
                                Fmain_._DrawLine(tr.X + otstup, tr.Y, tr.X + otstup, z + vys, col, gr, Fore_BW_Pen(0))
                            End If
                        End If

                        If Element.Forma = 3 Then
                            'cëåâàÿ
                            Fmain_._DrawLine(tr.X, z - klwmbgr / 2, tr.X + otstup / 2, z, col, gr, Fore_BW_Pen(0))
                        End If

                        ' The right wall is hatched and edged here only for items that are neither
                        ' form 1 nor forms 6 or 8.
                        If Element.Forma <> 1 And Not metka_pr Then
                            If Element.Forma <> 12 Then
                                Fmain_._DrawStrihovkaPolygon(tr1, HatchStyle.BackwardDiagonal, gr, 0, False, False)
                            End If
                            Fmain_._DrawLine(tr1.X, tr1.Y, tr1.X, tr1.base.Y, col, gr, Fore_BW_Pen(0))
                        End If

                        If metka_pr Then
                            Fmain_._DrawLine(tr1.X, tr1.Y + vys, tr1.X, tr1.base.Y, col, gr, Fore_BW_Pen(0))
                        End If

                        'Ñïðàâà
                        If Element.Forma = 3 Then
                            Fmain_._DrawLine(maxy, z - klwmbgr / 2, maxy - otstup / 2, z + vys, col, gr, Fore_BW_Pen(0))

                            '!!!!Ó÷àñòâóåò íå ïîëíàÿ øèðèíà ïîääîíà!!!!! âèëêà è îòìåòêà âåðõà!
                            Fmain_._DrawLine(tr1.X + otstup, z - klwmbgr / 2, tr1.X + otstup, z - klwmbgr, col, gr, Fore_BW_Pen(0))
                        Else
                            If metka_pr Then
                                Fmain_._DrawLine(tr1.X + otstup, tr1.Y, tr1.X + otstup, tr1.base.Y, col, gr, Fore_BW_Pen(0))
                            Else
                                Fmain_._DrawLine(tr1.X + otstup, tr1.Y, tr1.X + otstup, tr1.base.Y, col, gr, Fore_BW_Pen(0))
                            End If
                        End If

                        ' Form 5 gets a filled band in the upper half at x0 and nine small marks
                        ' for i = -4 to 4, spaced a tenth of (width - 160 mm) apart. For example,
                        ' width 1160 gives sh 1.0 and a spacing of 0.1 times kf_x.
                        If Element.Forma = 5 Then
                            Dim aa1 As Double = 0.008
                            Dim sh As Double = (Element.Gabarit.X - 160) / 1000

                            'âåðõíÿÿ ëåâàÿ ïîëêà
                            Fmain_._DrawFillRect(New piket(x0, z - klwmbgr / 2), _
                                                 New piket(sh, klwmbgr / 2 - aa1), 0, gr, 100, False, False)

                            Dim iter00 As Double = sh / 10
                            For i As Integer = -4 To 4 Step 1
                                Fmain_._DrawFillRect(New piket(x0 + (i * iter00 * kf_x), z - aa1), _
                                                     New piket(2 * aa1, aa1 / 2), 0, gr, 100, False, False)
                            Next
                        End If

                        'Íàäïèñü
                        Dim _np As New piket(x0, tr.Y + klwmbgr / 2)

                        If Fmain_ IsNot Nothing Then
                            ' The label sits at the item's mid-height and shows Marka with
                            ' DrawOrder and AddOrder in brackets.
                            Fmain_._DrawText_(_np, Element.Marka & "[" & Element.DrawOrder & "_" & Element.AddOrder & "]", _
                                              0, gr, Fmain_.gkfnt_mini, 0, 0)
                        End If


                        'åñëè ýòî ïðîäîëüíàÿ ïëèòà òî ÿ ÷óòü ïîáåëèòü
                        If Element.Forma = 5 Or Element.Forma = 12 Then
                            ' bar is the joint gap used by the next item: none after forms 5 and
                            ' 12, 0.01 otherwise.
                            bar = 0
                        Else
                            bar = 0.01
                        End If


                        ' The joint strip is filled just below the item, as wide as the narrower
                        ' of this item and the previous one; it is skipped while Prev_ is still 0.
                        If bar <> 0 And Prev_ <> 0 Then

                            Dim dl As Double = Math.Min(shir, Prev_)


                            'âûñîòà ðèñ.
                            Fmain_._DrawFillRect(New piket(x0, z - klwmbgr - bar), _
                                                 New piket(dl, bar), 0, gr, 0, False, False)

                        End If
                        ' These updates of z and Prev_ sit inside the Fmain_ check, so without a
                        ' main form z does not rise by bar.
                        z += bar
                        Prev_ = shir
                    End If
                Else
                    ' If several form 7 items exist, only the last one is kept.
                    ElemHor = Element
                End If

            Next

            'ðèñîâàíèå ùåëåé
            If Fmain_ IsNot Nothing Then
                '÷òîá íà òóïåðåïàä ñèíþþ ëèíèþ ñäâèíóòü
                Dim Nizzzz As Double = Niz - (cd.cZazor / 1000 * kf_y)

                If ElemHor IsNot Nothing Then

                    ' The gap lines use the form 7 item's half width for their horizontal extent
                    ' and its unscaled height in metres as the spacing.
                    Dim maxShir As Double = (ElemHor.Gabarit.X / 2000 * kf_x)
                    Dim maxVys As Double = (ElemHor.Gabarit.Y / 1000)

                    'max âèëêà 
                    Dim maxx As Double = x0 - maxShir
                    Dim maxy As Double = x0 + maxShir

                    Dim dbulk As Double = 0.5

                    Dim tp3 As System.Drawing.Pen = Fore_BW_Pen(2)

                    Dim bulk As Double

                    'áåòîííàÿ ïëèòà (ë¸æêà ñåðàÿ âåðõíÿÿ)
                    For h_ As Double = dbulk + maxVys To H_summ Step maxVys
                        ' Lines start dbulk + maxVys above Nizzzz and repeat every maxVys up to
                        ' H_summ, e.g. maxVys 0.3 and H_summ 1.5 give lines at 0.8, 1.1 and 1.4.
                        Fmain_._DrawLine(maxx, Nizzzz + h_, maxy, Nizzzz + h_, col, gr, tp3)
                    Next

                    bulk = Nizzzz + dbulk
                    Dim kar = Nizzzz + H_summ
                    ' Two vertical sides bound the gap area from dbulk above Nizzzz up to Nizzzz +
                    ' H_summ.
                    Fmain_._DrawLine(maxx, bulk, maxx, kar, col, gr, tp3)
                    Fmain_._DrawLine(maxy, bulk, maxy, kar, col, gr, tp3)

                    tp3.Dispose()
                End If
            End If


        End Sub

    End Class
End Namespace
