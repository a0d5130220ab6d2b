' Gives property-grid objects a type descriptor that hides properties on demand. A property marked
' with DynamicPropertyFilterAttribute is kept only when the current value of the property it
' names, as text, occurs inside the attribute's ShowOn string; unmarked properties are always
' kept. Each kept property is wrapped in a DisplayNamePropertyDescriptor together with its display
' name passed through Tranlate. Every other descriptor member defers to TypeDescriptor with custom
' descriptors bypassed.
Imports System.ComponentModel
Imports obmevel.psm_knl.sys_prFilter

<System.Serializable>
Public Class sys_filter_propertyBase
    Implements ICustomTypeDescriptor

    ''' <summary>
    ''' Returns the key unchanged, so display names reach the grid as declared.
    ''' </summary>
    Public Function Tranlate(ByVal key As String) As String
        Return key
    End Function

    Protected Function GetFilteredProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection
        ' The final True makes TypeDescriptor reflect over the class itself instead of calling
        ' back into GetProperties, which would recurse without end.
        Dim allProperties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Me, attributes, True)
        ' PropertyDescriptor(-1) is an empty array, so the collection starts empty and grows
        ' through Add.
        Dim filteredProperties As PropertyDescriptorCollection = New PropertyDescriptorCollection(New PropertyDescriptor(-1) {})
        For Each propertyDescriptor As PropertyDescriptor In allProperties
            Dim showProperty As Boolean = False
            Dim filterFound As Boolean = False
            ' Several filters on one property combine as OR, so any match shows it. A filter
            ' naming a property that does not exist never matches, so that property stays hidden.
            For Each attribute As Attribute In propertyDescriptor.Attributes
                If TypeOf attribute Is DynamicPropertyFilterAttribute Then
                    filterFound = True
                    Dim filter As DynamicPropertyFilterAttribute = CType(attribute, DynamicPropertyFilterAttribute)
                    Dim controllingProperty As PropertyDescriptor = allProperties(filter.PropertyName)
                    If (controllingProperty IsNot Nothing) Then
                        ' This is a substring test against the live value. For ShowOn "True", a
                        ' value of True shows the property and False hides it, since
                        ' "True".IndexOf("False") is -1.
                        If (filter.ShowOn.IndexOf(controllingProperty.GetValue(Me).ToString) > -1) Then
                            showProperty = True
                        End If
                    End If
                End If
            Next
            ' Kept when the property has no filter or when at least one filter matched.
            If (Not filterFound Or showProperty) Then
                Dim tmp As String = Tranlate(propertyDescriptor.DisplayName)
                filteredProperties.Add(New DisplayNamePropertyDescriptor(propertyDescriptor, tmp))
            End If
        Next
        Return filteredProperties
    End Function

#Region " ICustomTypeDescriptor explicit interface implementation "
    ''' <summary>
    ''' These members pass True so the default reflection-based description is returned and this
    ''' class is not consulted again.
    ''' </summary>
    Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function

    Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function

    Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return GetFilteredProperties(New Attribute() {})
    End Function

    Public Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return GetFilteredProperties(attributes)
    End Function


    ''' <summary>
    ''' Property values are read and written on this instance.
    ''' </summary>
    Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
#End Region
End Class

Namespace sys_prFilter
    ''' <summary>
    ''' Inherited:=True lets the filter carry over to overriding properties in derived classes.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, Inherited:=True)>
    Public Class DynamicPropertyFilterAttribute
        Inherits Attribute

        'This class will work like an annotation to decorate properties
        Private _propertyName As String

        ''' <summary>
        ''' The controlling value is searched for as a substring, so one string can hold several
        ''' accepted values.
        ''' </summary>
        Private _showOn As String

        Public Sub New(ByVal propertyName As String, ByVal value As String)
            _propertyName = propertyName
            _showOn = value
        End Sub

        Public ReadOnly Property PropertyName() As String
            Get
                Return _propertyName
            End Get
        End Property

        Public ReadOnly Property ShowOn() As String
            Get
                Return _showOn
            End Get
        End Property
    End Class
End Namespace
