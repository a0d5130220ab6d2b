Imports System.ComponentModel

Namespace sys_prFilter
    ''' <summary>
    ''' Wraps a property descriptor so that the property grid shows displayName; reading and
    ''' writing go to the wrapped descriptor.
    ''' </summary>
    Public Class DisplayNamePropertyDescriptor
        Inherits PropertyDescriptor

        ''' <summary>
        ''' Holds the wrapped descriptor; every override except DisplayName forwards to it, so type,
        ''' read-only state and value access all come from the wrapped property.
        ''' </summary>
        Private _pd As PropertyDescriptor
        Private _displayName As String

        ''' <summary>
        ''' MyBase.New(pd) copies the wrapped descriptor's name and attributes, so lookups by Name
        ''' still match the original property while only the label shown changes.
        ''' </summary>
        Public Sub New(ByVal pd As PropertyDescriptor, ByVal displayName As String)
            MyBase.New(pd)
            _pd = pd
            _displayName = displayName
        End Sub

        ''' <summary>
        ''' No check is made on displayName, so a Nothing passed to the constructor is returned here
        ''' as it is.
        ''' </summary>
        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return _displayName
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return _pd.ComponentType
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return _pd.IsReadOnly
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return _pd.PropertyType
            End Get
        End Property

        ''' <summary>
        ''' These members are the abstract ones of PropertyDescriptor; forwarding each keeps reset,
        ''' get, set and serialization behaviour identical to the unwrapped property.
        ''' </summary>
        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return _pd.CanResetValue(component)
        End Function

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return _pd.GetValue(component)
        End Function

        Public Overrides Sub ResetValue(ByVal component As Object)
            _pd.ResetValue(component)
        End Sub

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            _pd.SetValue(component, value)
        End Sub

        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return _pd.ShouldSerializeValue(component)
        End Function
    End Class
End Namespace
