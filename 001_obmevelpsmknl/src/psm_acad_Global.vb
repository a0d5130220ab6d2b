' Holds process-wide state shared with the drawing code: the late-bound main form Fmain_, point
' lists grouped by kind, string keys, and objects created by class name from an external library.
' The fields are initialised the first time the module is used, and that is when the library named
' by get_psm_ac_Name is loaded. Calls made through these Object fields are late-bound, so member
' names are only checked at run time.
Imports obmevel.psm_knl.psm_Global

Public Module psm_acad_Global
    Public asExeMode As Boolean

    ''' <summary>
    ''' Trassa drawing calls its _DrawStrihovkaPolygon and _DrawLine only when this field is set,
    ''' while RefreshFrmMain and FmainShow need it set before they are called.
    ''' </summary>
    Public Fmain_ As Object

    Public Objs_vd_Wall, Objs_vd_Luck, Objs_vd_Dno, Objs_vd_Plits, Objs_vd_DobBalk As List(Of psm_Kernel.piket)
    Public Conturs_ss_Vallevo, Conturs_ss_Vallevo_ins As List(Of psm_Kernel.piket)
    Public Covers_ss_Vallevo As List(Of psm_Kernel.piket)

    Public SELECT_ML As Object

    Public ROOT_VD As String = "PSM_VD"
    Public LUCK As String = "_LUCK"
    Public WALL As String = "_WALL"
    Public DNO_ As String = "_DNO"
    Public PLIT As String = "_PLIT_"
    Public DBAL As String = "_BL"

    Public PSM_CONTUR_COL_SS As String = "_PSM_SS_VALLEVO"
    Public PSM_CONTUR_COL_SS_IN As String = "_PSM_SS_VALLEVO_IN"
    Public PSM_CONTUR_CVR_SS As String = "_PSM_SS_COVERS"
    Public PSM_CONTUR_COL_K1 As String = "_PSM_K1_VALLEVO"
    Public PSM_CONTUR_COL_K2 As String = "_PSM_K2_VALLEVO"

    Public File_psm_ac_dll As String = psm_function_system.get_psm_ac_Name("ac")

    ''' <summary>
    ''' Each object is created by class name from the file held in File_psm_ac_dll.
    ''' </summary>
    Public ObjAcCmdPanel As Object = fExternal.psm_External_function.Load_Class(File_psm_ac_dll, "psm_ac.PanelCommands.Commander")
    Public ObjAcCmd_Panel_POS As Object = fExternal.psm_External_function.Load_Class(File_psm_ac_dll, "psm_ac.Panel_POS_Commands.acad_pos_commands")

    Public ObjAcfNet As Object = fExternal.psm_External_function.Load_Class(File_psm_ac_dll, "psm_ac.acad_function_net")
    Public ObjAcfPPU As Object = fExternal.psm_External_function.Load_Class(File_psm_ac_dll, "psm_ac.acad_ppu_function")

    Public ObjAcCmd As Object = fExternal.psm_External_function.Load_Class(File_psm_ac_dll, "psm_ac.psm_Cmd.psm_commads")

    Public File_intf As String = psm_function_system._sys_GetAppPathWork(False) & "\psm_intf.dll"
    Public File_act As String = psm_function_system._sys_GetAppPathWork(False) & "\syderia.dll"

    Public Sub RefreshFrmMain()
        Fmain_.Invalidate()
    End Sub

    Public Class FUNC

        Public Shared Sub FmainShow()
            Fmain_.Show()
        End Sub

        ''' <summary>
        ''' Установка XDATA для коммуникации
        ''' </summary>
        ''' <param name="cmm"></param>
        ''' <returns></returns>
        Public Shared Function SET_DATA_EXCOMMS(ByVal cmm As psm_Kernel.Communic) As Boolean
            ' Any exception, including one from calling through an unset ObjAcfNet, is turned into
            ' False.
            Try
                Return ObjAcfNet.acadnet_ExComm_setXdata(cmm)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Получение XDATA для коммуникации
        ''' </summary>
        ''' <param name="plObj"></param>
        ''' <returns></returns>
        Public Shared Function GET_DATA_EXCOMMS(ByVal plObj As Object,
                                                ByVal h As String) As obmevel.psm_knl.psm_Kernel.Communic
            ' Uses the same guard, so a failure yields Nothing instead of a Communic.
            Try
                Return ObjAcfNet.acadnet_primitive_load_comm_Data(plObj, h)
            Catch
                Return Nothing
            End Try
        End Function


    End Class
End Module
