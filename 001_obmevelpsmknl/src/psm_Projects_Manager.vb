''' <summary>
''' Groups the project model: a manager holds a project list and an active project, and each project
''' owns its main data, a source database and a project database, which in turn hold source data
''' lists and surface models. Apart from two message boxes and one delegating call, the methods are
''' empty, so nothing here reads or writes data.
''' </summary>
Public Module psm_Manager

    Public Class psm_Projects_Manager

        ''' <summary>
        ''' Starts as an empty list, and LoadList does not fill it.
        ''' </summary>
        Property Projects As New List(Of Psm_pProject)

        Property ActiveProj As Psm_pProject

        Sub LoadList()


        End Sub

        Sub OpenActiveProject()
            ' ActiveProj must be set first; while it is Nothing this call throws
            ' NullReferenceException.
            ActiveProj.ProjOpen()
        End Sub

    End Class


    Public Class Psm_pProject

        Sub New()


        End Sub

        ''' <summary>
        ''' The parameterless constructor leaves MainData as Nothing; this one creates it holding
        ''' Name.
        ''' </summary>
        Sub New(Name As String)

            MainData = New psm_Project_MainData With {
                .NameZakaz = Name
                }

        End Sub


        Property MainData As psm_Project_MainData

        ''' <summary>
        ''' With no As clause the property is typed Object, so members of the psm_source_database it
        ''' starts with are reached by late binding.
        ''' </summary>
        Property DBSource = New psm_source_database

        Property DBProj = New psm_Propect_DataBase

        Sub ReadMainData()
            psm_function_system.psm_Msg_Box("Read main data proj", MsgBoxStyle.OkOnly, "ПС Профиль")
        End Sub

        Sub ProjOpen()
            psm_function_system.psm_Msg_Box("Open Proj", MsgBoxStyle.OkOnly, "ПС Профиль")
        End Sub

    End Class

    Public Class psm_Project_MainData
        Property NameZakaz As String
        Property AutorZakaz As String
    End Class

    Public Class psm_source_database

        Property BlackModel As Model_Poverhn
        Property RedModel As Model_Poverhn
        Property Communcs = New SourceData
        Property Poverhs = New SourceData

        Sub Load_all()

        End Sub


    End Class 'Source Data

    Public Class Model_Poverhn

        Property Pikets As SourceData
        Property Trengles As SourceData

    End Class 'Model Poverhnosti

    Public Class psm_Propect_DataBase

        Property Trases As List(Of psm_Kernel.Trassa)
        Property DBSecs As List(Of psm_uni_Sec.psm_Universal_Sec)

    End Class 'Project proj 

    Public Class SourceData

        Property Objs As New List(Of Object)
        Property SourceFileName As String
        Property Sourcetype As String

    End Class 'Source Data

End Module
