' Opens a modal dialog from a property grid, choosing the dialog by the name of the property being
' edited. Each form is created by name through psm_External_function.Load_Class and used
' late-bound as Object, so its members are resolved only at run time. The "GNB_SecData" branch
' copies the array left in GnbDataSec onto ActiveTrassa and saves it. The "GTU" branch edits the
' active section's GTU text and returns it, while the other branches only show a dialog.
Imports System
Imports System.ComponentModel
Imports System.Drawing.Design
Imports obmevel.psm_knl.fExternal
Imports obmevel.psm_knl.psm_Global
Imports obmevel.psm_knl.psm_User

Namespace sys_prFilter
Public Class myClassEditor
    Inherits UITypeEditor
    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object

        ' The property name drives the dispatch, so context and its PropertyDescriptor must not be
        ' Nothing.
        Select Case context.PropertyDescriptor.Name
            Case "SettingsNet"
                Dim Frm As Object = psm_External_function.Load_Class(File_intf, "obmevel.FrmServFolders")
                Frm.ShowDialog
                Frm = Nothing
            Case "GNB_SecData"
                Dim frm As Object = psm_External_function.Load_Class(File_act, "syderia.FrmSec")
                Dim cm_material As New List(Of String)
                LOAD_MATERIAL(cm_material, False)
                Call frm.initData(cm_material, cm_material)
                frm.ShowDialog
                Dim VVV() As String
                VVV = GnbDataSec

                ' Fields 0 to 6 share one Try, so a failure stops the remaining assignments and
                ' only clears gnbFutMater, while fields already set keep their new values; for
                ' example, a non-numeric VVV(3) leaves gnbtCount, GNB_DPackTrb and GNB_DFut
                ' updated, skips the rest, and sets gnbFutMater to "".
                Try
                    ActiveTrassa.gnbtCount = CInt(VVV(0))
                    ActiveTrassa.GNB_DPackTrb = CInt(VVV(1))

                    ' GNB_DFut has its own Try, so a bad or missing third field becomes 0 without
                    ' aborting the outer parse.
                    Try
                        ActiveTrassa.GNB_DFut = CInt(VVV(2))
                    Catch ex As Exception
                        ActiveTrassa.GNB_DFut = 0
                    End Try

                    ActiveTrassa.gnbGlobalDia = CInt(VVV(3))
                    ActiveTrassa.gnbTrbMater = VVV(4)
                    ActiveTrassa.gnbOneTrbDia = CInt(VVV(5))
                    ActiveTrassa.gnbFutMater = VVV(6)

                Catch ex As Exception
                    ActiveTrassa.gnbFutMater = ""
                End Try

                ' Fields 7 and 8 are read separately and fall back to "0" when the element is
                ' missing.
                Try
                    ActiveTrassa.gnbStenkaTrb = VVV(7)
                Catch ex As Exception
                    ActiveTrassa.gnbStenkaTrb = "0"
                End Try

                Try
                    ActiveTrassa.gnbStenkaFutl = VVV(8)
                Catch ex As Exception
                    ActiveTrassa.gnbStenkaFutl = "0"
                End Try

                ' The data is saved whatever the outcome of the parsing above.
                ActiveTrassa.SaveLocal_MainData()

            Case "GTU"
                Dim Frm2 As Object = psm_External_function.Load_Class(File_intf, "obmevel.FrmEditMtext")

                Dim sec = psm_Vars.psm_lib.Secs(psm_Vars.ActiveSecIndex)

                If sec Is Nothing Then
                    Return "нет значения"
                End If

                Dim ValueReturn As String

                With psm_Vars.psm_lib.Secs(psm_Vars.ActiveSecIndex)
                    ' GTU stores line breaks as "@", so "a@b" appears as two lines in the box and
                    ' is converted back after the dialog closes.
                    Frm2.MT.Text = .GTU.ToString.Replace("@", vbNewLine)

                    Frm2.ShowDialog


                    Dim valu As String = Frm2.MT.Text
                    valu = valu.Replace(vbNewLine, "@")

                    If Frm2.isOK Then
                        .GTU = valu
                    End If
                End With

                If Frm2.isOK Then
                    psm_Vars.psm_lib.SaveLocalDisk
                    ' Reassigning SelectedObject refreshes the main form's grid with the updated
                    ' section.
                    If Fmain_ IsNot Nothing Then Fmain_.PropObj.SelectedObject = psm_Vars.psm_lib.Secs(psm_Vars.ActiveSecIndex)
                End If

                ' The dialog text is returned in "@" form only when isOK is set; otherwise the value passed in is returned.
                If Not Frm2.isOK Then Return value
                ValueReturn = Frm2.MT.Text
                ValueReturn = ValueReturn.Replace(vbNewLine, "@")
                Return ValueReturn

            ' "ExDiams" matches here but has no body, so it returns Nothing without reaching Case
            ' Else.
            Case "ExDiams"
            Case "gnbDatas"
                Dim frm As Object = psm_External_function.Load_Class(File_intf, "obmevel.Frm_GNB_Data")
                frm.ShowDialog
                frm = Nothing
            Case Else

                ' The flags are checked in order, and IsSelcadT takes precedence over IsSelectPSL;
                ' otherwise the list dialog is configured from the selection flags.
                If psm_Vars.IsSelcadT Then
                    Dim frm As Object = psm_External_function.Load_Class(File_intf, "obmevel.FrmFilterClass")
                    frm.ShowDialog
                    frm = Nothing
                ElseIf psm_Vars.IsSelectPSL Then
                    Dim frm As Object = psm_External_function.Load_Class(File_intf, "obmevel.FrmPiksTS")
                    frm.ShowDialog
                    frm = Nothing
                Else

                    Dim Frm As Object = psm_External_function.Load_Class(File_intf, "obmevel.FrmList")
                    Frm.forPikets_ = psm_Vars.IsSelPiks_
                    Frm.forPikets_RED = psm_Vars.IsSelPiks_RED
                    Frm.forbAtts = psm_Vars.IsSelBAtt
                    Frm.forComms = psm_Vars.IsSelList
                    Frm.forDorog = psm_Vars.IsSelDorg
                    Frm.forblockName_ = psm_Vars.IsSelBlok_
                    Frm.forblockName_red = psm_Vars.IsSelBlok_red
                    Frm.ShowDialog
                    Frm = Nothing

                End If

        End Select

        ' Every branch except "GTU" ends here and returns Nothing, not the incoming value.
        Return Nothing
    End Function

    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        ' The Modal style makes the grid show an ellipsis button that invokes EditValue.
        Return UITypeEditorEditStyle.Modal
    End Function
End Class
End Namespace
