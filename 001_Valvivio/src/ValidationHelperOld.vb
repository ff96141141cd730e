''' <summary>
''' The earlier entry points of ValidationHelper that the hardware, elevator, registration and
''' report pages still call: the binding check, and a business object's validation errors shown
''' on the bindings of the properties it rejected.
''' </summary>
Public Module ValidationHelperOld

    ''' <summary>
    ''' True when no binding under parent is in error; the messages of those that are go to
    ''' errorMessages.
    ''' </summary>
    Public Function IsValid(ByVal parent As DependencyObject, ByVal errorMessages As List(Of String)) As Boolean
        Return ValidationHelper.IsValid(parent, errorMessages)
    End Function

    ''' <summary>
    ''' Marks the bindings under parent whose properties are named in errors.
    ''' </summary>
    Public Sub ShowValidationErrors(ByVal parent As DependencyObject, ByVal errors As List(Of ValvivioValidationError))
        ValidationHelper.RevalidateBindings(parent, errors)
    End Sub

End Module
