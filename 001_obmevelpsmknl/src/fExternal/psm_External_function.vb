Imports System.Reflection
Namespace fExternal
''' <summary>
''' Процедуры обеспечивающие загрузку класса из внешней библиотеки
''' </summary>
Public Module psm_External_function
    ''' <summary>
    ''' ClassName must be the namespace-qualified name. A missing file or type, or no public
    ''' parameterless constructor, returns Nothing.
    ''' </summary>
    Public Function Load_Class(ByVal dllFile As String, ByVal ClassName As String) As Object
        Try
            Dim dll_load As Assembly
            dll_load = Assembly.LoadFrom(dllFile)
            Dim my_object As Object = Activator.CreateInstance(dll_load.GetType(ClassName))

            If Not my_object Is Nothing Then
                Return my_object
            End If
            dll_load = Nothing
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Функция подргужает в память клас из внешней dll
    ''' </summary>
    ''' <param name="dllFile">Путь к файлу</param>
    ''' <param name="ClassName">Имя класса</param>
    Public Function Create_Inst_ClassName(ByVal dllFile As String, ByVal ClassName As String) As Object
        ' Failures return Nothing, the same as Load_Class.
        Try
            Dim dll_load As Assembly
            dll_load = Assembly.LoadFrom(dllFile)
            Dim my_object As Object = Activator.CreateInstance(dll_load.GetType(ClassName))
            Return my_object
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Module
End Namespace
