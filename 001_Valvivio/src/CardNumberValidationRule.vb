Imports System.Globalization

''' <summary>
''' Checks the card number typed into the person page's card number section (batch and number)
''' against the selected credential's rules: format, range, command cards and numbers in use.
''' </summary>
Public Class CardNumberValidationRule
    Inherits ValidationRule

    ''' <summary>
    ''' The section holding the CardBatch and CardNumber boxes; its DataContext is the credential.
    ''' </summary>
    Public Property OwnerParent As FrameworkElement

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        Dim credential As Credential = TryCast(OwnerParent.DataContext, Credential)
        If credential Is Nothing Then Return ValidationResult.ValidResult

        Dim batch As String = CType(OwnerParent.FindName("CardBatch"), TextBox).Text
        Dim number As String = CType(OwnerParent.FindName("CardNumber"), TextBox).Text
        ' The batch, when given, goes before a "-" as the credential expects.
        Dim cardNumber As String = If(String.IsNullOrWhiteSpace(batch), number, String.Format("{0}-{1}", batch, number))

        Dim errors As List(Of System.ComponentModel.DataAnnotations.ValidationException) = credential.ValidateCardNumber(cardNumber)
        If errors.Count > 0 Then Return New ValidationResult(False, errors(0).Message)
        Return ValidationResult.ValidResult
    End Function

End Class
