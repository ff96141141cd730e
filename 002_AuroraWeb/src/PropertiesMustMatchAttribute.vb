Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' A model-level check that two of the model's properties hold the same value, such as a new
''' password and its verification. The properties are named as strings and read through the
''' model's property descriptors.
''' </summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)> _
Public NotInheritable Class PropertiesMustMatchAttribute
    Inherits ValidationAttribute

    Public Sub New(ByVal originalProperty As String, ByVal confirmProperty As String)
        Me.OriginalProperty = originalProperty
        Me.ConfirmProperty = confirmProperty
    End Sub

    Public ReadOnly Property OriginalProperty As String
    Public ReadOnly Property ConfirmProperty As String

    Public Overrides Function IsValid(ByVal value As Object) As Boolean
        Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(value)
        Return Object.Equals(properties.Find(OriginalProperty, True).GetValue(value), properties.Find(ConfirmProperty, True).GetValue(value))
    End Function

End Class
