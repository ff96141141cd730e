''' <summary>
''' One optional field of a bulk update: the value to give it, or, when the field is cleared, the
''' values to remove. A site field's setting names the site.
''' </summary>
Public Class OptionalFieldsUpdateSettings

    Public Property Site As Site
    Public Property OptionalFieldID As Guid
    Public Property FieldValue As String
    ''' <summary>
    ''' True to set FieldValue; False to remove the people's values of the field.
    ''' </summary>
    Public Property EditValue As Boolean

    ''' <summary>
    ''' A common field.
    ''' </summary>
    Public Sub New(ByVal optionalFieldID As Guid, ByVal fieldValue As String, ByVal clearField As Boolean)
        Me.New(Nothing, optionalFieldID, fieldValue, clearField)
    End Sub

    ''' <summary>
    ''' A site field at the site.
    ''' </summary>
    Public Sub New(ByVal site As Site, ByVal optionalFieldID As Guid, ByVal fieldValue As String, ByVal clearField As Boolean)
        Me.Site = site
        Me.OptionalFieldID = optionalFieldID
        Me.FieldValue = fieldValue
        EditValue = Not clearField
    End Sub

End Class
