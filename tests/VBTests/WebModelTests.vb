Imports System.ComponentModel.DataAnnotations
Imports AuroraWeb

Public Class WebModelTests

    <Fact>
    Public Sub LogOnModelRefusesANewPasswordItsVerificationDoesNotMatch()
        Dim model As New LogOnModel With {.UserName = "guard", .Password = "old", .NewPassword = "New#Pass1", .NewPasswordVerification = "New#Pass2"}
        Dim results As New List(Of ValidationResult)

        ' With the last argument True, every property attribute is checked, and the mismatch must
        ' be the only error reported.
        Assert.False(Validator.TryValidateObject(model, New ValidationContext(model), results, True))
        Assert.Equal(Valvivio.My.Resources.DataValidation.PasswordDoesNotMatch, results.Single().ErrorMessage)

        model.NewPasswordVerification = "New#Pass1"
        results.Clear()
        ' Once the verification matches, validation passes, so no other rule on the model fails
        ' for these values.
        Assert.True(Validator.TryValidateObject(model, New ValidationContext(model), results, True))
    End Sub

End Class
