' Tests whether a communication's plan segment touches crossings of a route, whether two plan
' lines coincide or contain each other, and looks up catalogs. Catalog lookups go by
' case-insensitive name, either in the global database list or in a flat list of alternating names
' and values.
Imports obmevel.psm_knl.psm_Global.psm_Vars
Imports obmevel.psm_knl.psm_Kernel
Imports System

Namespace psm_User
Partial Public Class functions

	''' <summary>
	''' Scans Trs.Pereses for the first crossing whose plan segment touches trb's plan segment. A
	''' hit fills CntTrs, CntPik, Vector and RetDia. If the hit's route has RemoteSolution set, the
	''' outputs stay filled but the scan continues and later hits overwrite them. If nothing returns
	''' early, the result is False.
	''' </summary>
	Public Shared Function psm_IsConnect(ByVal Trs As Trassa, ByVal trb As Communic, ByVal right As Boolean, ByVal OnlyTypeTrs As Boolean, ByRef CntTrs As Trassa, ByRef CntPik As piket, ByRef RetDia As Integer, ByRef Vector As Integer) As Boolean
		Dim ret As Boolean = False
		' Planar tolerance in drawing units for the point-to-segment tests below.
		Dim _dop As Double = 0.1

		Dim PlSeg As piket = trb.AXE.PlanSegment
		Dim CurrTrsPlanSegment As piket


		' Проверка пересечений текущей трассы
		For ixx = 0 To Trs.Pereses.Count - 1
			Dim prs As Communic = Trs.Pereses(ixx)


			If Not prs Is Nothing Then
				If Not prs.MyTrassa Is Nothing Then
					' With OnlyTypeTrs False every crossing passes. Otherwise only routes of the
					' active route's type pass.
					If prs.MyTrassa.TypeComm = psm_Vars.ActiveTrassa.TypeComm Or Not OnlyTypeTrs Then
						CurrTrsPlanSegment = prs.AXE.PlanSegment
						If Not CurrTrsPlanSegment Is Nothing Then
							If right Then
								' Обрабатывается пересечение, проверяется его концевая точка на вхождение в основной трубопровод.
								' проверка вхождения точек последующей трассы в сегменты отрезка текущей трассы

								Dim p1 As Boolean = PlSeg.base.Pnt_Dopusk_2D(CurrTrsPlanSegment, _dop, False)
								Dim p2 As Boolean = PlSeg.base.Pnt_Dopusk_2D(CurrTrsPlanSegment.base, _dop, False)

								If p1 Or p2 Then
									If p1 Then
										' Vector is computed against the crossing's opposite end
										' from the one that matched. If both ends match, the p2
										' result below overwrites this one.
										Vector = PntStatus1(PlSeg, PlSeg.base, CurrTrsPlanSegment.base)
									End If
									If p2 Then
										Vector = PntStatus1(PlSeg, PlSeg.base, CurrTrsPlanSegment)
									End If
									CntTrs = prs.MyTrassa
									CntPik = PlSeg.base
									Try
										' If the diameter lookup throws, RetDia keeps the value
										' the caller passed in.
										RetDia = prs.maxDia_peres()
									Catch ex As Exception
									End Try
									If Not CntTrs.RemoteSolution Then Return True
								End If
							Else
								' Обрабатывается пересечение, проверяется его начальная точка на вхождение в основной трубопровод.

								Dim p1 As Boolean = PlSeg.Pnt_Dopusk_2D(CurrTrsPlanSegment, _dop, False)
								' The left case tests PlSeg's own point instead of PlSeg.base.
								Dim p2 As Boolean = PlSeg.Pnt_Dopusk_2D(CurrTrsPlanSegment.base, _dop, False)

								If p1 Or p2 Then
									If p1 Then
										Vector = PntStatus1(PlSeg, PlSeg.base, CurrTrsPlanSegment.base)
									End If
									If p2 Then
										Vector = PntStatus1(PlSeg, PlSeg.base, CurrTrsPlanSegment)
									End If
									CntTrs = prs.MyTrassa
									CntPik = PlSeg
									Try
										RetDia = prs.maxDia_peres()
									Catch ex As Exception
									End Try
									If Not CntTrs.RemoteSolution Then Return True
								End If
							End If
						End If
					End If
				End If
			End If
		Next
		Return ret
	End Function

	''' <summary>
	''' В какое место прокладываем другую сеть
	''' </summary>
	''' <param name="ln_master">Линия трубы, в которую монтируем. Инвариант ln_master.base- начало трубы, master.base-ближе к началу координат. </param>
	''' <param name="lnSlave">Относительно этой линии определяется положение ln_master</param>
	''' <param name="PrevLn_master">линия перед монтажной трубой, NULL если нет</param>
	''' <param name="NextLn_master">линия после монтажной трубы, NULL если нет </param>
	''' <returns>True-да.,FALSE-нет</returns>
	Public Shared Function Axe_In_Axe(ByVal ln_master As piket, ByVal lnSlave As piket, ByVal PrevLn_master As piket, ByVal NextLn_master As piket) As Boolean
		Try
			' Rebuilds both lines from x and y only, so height differences do not block a match.
			Dim _lnM As piket = MakeLine(New piket(ln_master.x, ln_master.y, Nothing, Nothing, Nothing, Nothing, "", False), New piket(ln_master.base.x, ln_master.base.y, Nothing, Nothing, Nothing, Nothing, "", False))
			Dim _lnS As piket = MakeLine(New piket(lnSlave.x, lnSlave.y, Nothing, Nothing, Nothing, Nothing, "", False), New piket(lnSlave.base.x, lnSlave.base.y, Nothing, Nothing, Nothing, Nothing, "", False))
			' Exact equality with zero tolerance returns True at once.
			Dim Kst As Boolean = _lnM.EqualLine(_lnS, 0, False)
			If Kst <> True Then
				' A slave matching the segment before or after the master also counts as laid into
				' it.
				If PrevLn_master Is Nothing = False Then
					If lnSlave.EqualLine(PrevLn_master, 0, False) Then
						Return True
					End If
				End If
				If NextLn_master Is Nothing = False Then
					If lnSlave.EqualLine(NextLn_master, 0, False) Then
						Return True
					End If
				End If
				' Containment either way, with both endpoints of one line on the other. For
				' example, a short line inside a longer collinear one gives True.
				Dim st1 As Boolean = _lnM.InLine(_lnS, Nothing, 0) And _lnM.InLine(_lnS.base, Nothing, 0)
				Dim st2 As Boolean = _lnS.InLine(_lnM, Nothing, 0) And _lnS.InLine(_lnM.base, Nothing, 0)
				Return st1 Or st2
			Else
				Return Kst
			End If
		Catch ex As Exception
			Return False
		End Try
	End Function


	''' <summary>
	''' Дифференцируем на слои, блоки и атрибуты
	''' </summary>
	Public Shared Function Get_DB_SubCatalog_ByName(ByVal subName As String, ByVal recs As List(Of String)) As String
		' Finds the first case-insensitive match and returns the next element. For recs
		' {"A","x","B","y"} and "b", the result is "y". Any index can match, not only names. A
		' match in the last slot shows a message and returns "".
		Dim ret As String = ""
		For iz = 0 To recs.Count - 1
			If subName.ToUpper = recs(iz).ToUpper Then
				Try
					ret = recs(iz + 1)
				Catch ex As Exception
					psm_Msg_Box("Нет данных в каталоге """ + subName + """", MsgBoxStyle.OkOnly, "ПС Профиль")
				End Try
				Exit For
			End If
		Next
		Return ret
	End Function

	''' <summary>
	''' Каталог в БД по имени
	''' </summary>
	Public Shared Function Get_DB_Catalog_ByName(ByVal catName As String) As obmevel.psm_knl.psm_dbCatalog
		' Returns the first catalog whose name matches case-insensitively. If there is none, or
		' the list is Nothing, it returns Nothing.
		Dim ret As obmevel.psm_knl.psm_dbCatalog = Nothing
		If Not GlobalDB_.GetListGlobalCatalogs Is Nothing Then
			With GlobalDB_.GetListGlobalCatalogs
				For i As Integer = 0 To .Count - 1
					If .Item(i).Name.ToUpper = catName.ToUpper Then
						ret = .Item(i)
						Exit For
					End If
				Next
			End With
		End If
		Return ret
	End Function

	''' <summary>
	''' Mode 1 explodes the face by level. Any other value uses the horizontal variant.
	''' </summary>
	Public Shared Sub MyMethod(ByRef get3dFace As Object, ByVal mode As Integer)
		If mode = 1 Then
			psm_acad_Global.ObjAcCmd.Explode3dFaceByLevel(get3dFace)
		Else
			psm_acad_Global.ObjAcCmd.Explode3dFaceByLevel_Gorizonali(get3dFace)
		End If
	End Sub

End Class
End Namespace
