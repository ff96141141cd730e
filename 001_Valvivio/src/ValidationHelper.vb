Imports System.ComponentModel

''' <summary>
''' Validation over a part of the element tree: collects the binding errors the screen shows, and
''' marks the bindings of properties that a business object's own validation rejected.
''' </summary>
Public Module ValidationHelper

    ''' <summary>
    ''' Adds every binding expression under parent (parent's included) to expressions.
    ''' </summary>
    Public Sub GetBindingExpressions(ByVal parent As DependencyObject, ByVal expressions As List(Of BindingExpression))
        If parent Is Nothing Then Return
        Dim enumerator As LocalValueEnumerator = parent.GetLocalValueEnumerator()
        While enumerator.MoveNext()
            Dim expression As BindingExpression = BindingOperations.GetBindingExpression(parent, enumerator.Current.Property)
            If expression IsNot Nothing Then expressions.Add(expression)
        End While
        For Each child As Object In LogicalTreeHelper.GetChildren(parent)
            GetBindingExpressions(TryCast(child, DependencyObject), expressions)
        Next
    End Sub

    ''' <summary>
    ''' Pushes every two-way binding under parent to its source, so its validation rules run, and
    ''' adds the message of each binding left in error to errorMessages. True when none is.
    ''' </summary>
    Public Function IsValid(ByVal parent As DependencyObject, ByVal errorMessages As List(Of String)) As Boolean
        Dim expressions As New List(Of BindingExpression)
        GetBindingExpressions(parent, expressions)
        Dim valid As Boolean = True
        For Each expression As BindingExpression In expressions
            If expression.ParentBinding.Mode = BindingMode.TwoWay OrElse expression.ParentBinding.Mode = BindingMode.OneWayToSource Then
                expression.UpdateSource()
            End If
            If expression.HasError Then
                valid = False
                If errorMessages IsNot Nothing Then errorMessages.Add(CStr(expression.ValidationError.ErrorContent))
            End If
        Next
        Return valid
    End Function

    ''' <summary>
    ''' Marks invalid each binding under parent whose source object and property are named by one
    ''' of the errors, with that error's message.
    ''' </summary>
    Public Sub RevalidateBindings(ByVal parent As DependencyObject, ByVal errors As List(Of ValvivioValidationError))
        If errors Is Nothing OrElse errors.Count = 0 Then Return
        Dim expressions As New List(Of BindingExpression)
        GetBindingExpressions(parent, expressions)
        For Each expression As BindingExpression In expressions
            If expression.ParentBinding.Path Is Nothing Then Continue For
            Dim path As String = expression.ParentBinding.Path.Path
            Dim propertyName As String = path.Substring(path.LastIndexOf("."c) + 1)
            For Each err As ValvivioValidationError In errors
                If Object.Equals(expression.ResolvedSource, err.Instance) AndAlso err.PropertyNames IsNot Nothing AndAlso err.PropertyNames.Contains(propertyName) Then
                    Validation.MarkInvalid(expression, New ValidationError(New ExceptionValidationRule(), expression, err.ErrorMessage, Nothing))
                    Exit For
                End If
            Next
        Next
    End Sub

End Module
