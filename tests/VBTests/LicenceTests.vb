Imports System.Data.SqlClient
Imports Valvivio

''' <summary>
''' Runs in the Database collection, so it is never run in parallel with the other classes that use
''' the same tables.
''' </summary>
<Collection("Database")>
Public Class LicenceTests

    <Fact>
    Public Sub TrialDaysLeftCountFromTheBasicLicenceCreationDate()
        Using connection As New SqlConnection(ApplicationSettings.ConnectionString)
            connection.Open()
            ' Clearing the License table first makes the inserted basic licence the only one read.
            Using command As New SqlCommand("DELETE FROM License; INSERT INTO License (ID, LicenseValue, IsRegistered, LicenseType, DateCreated) VALUES (@ID, N'AUR150-', 0, @Type, @Created)", connection)
                command.Parameters.AddWithValue("@ID", Guid.NewGuid)
                command.Parameters.AddWithValue("@Type", CInt(Enums.LicenseType.Basic))
                ' Created ten days and an hour ago; the extra hour keeps its age past ten whole
                ' days while the test runs.
                command.Parameters.AddWithValue("@Created", Date.UtcNow.AddDays(-10).AddHours(-1))
                command.ExecuteNonQuery()
            End Using
        End Using

        ' With 10 days gone and 20 left, the trial counted here spans 30 days.
        Assert.Equal(20, SoftwareRegistration.TrialTimeLeft)
        Assert.False(SoftwareRegistration.TrialPeriodExpired)
    End Sub

    <Fact>
    Public Sub ALicenceKeyOutsideThePatternIsRefused()
        Dim licence As New License(Enums.LicenseType.Basic)
        Dim value As String = licence.LicenseValue

        ' The key does not match the pattern, so setting LicenseBody throws.
        Assert.Throws(Of ComponentModel.DataAnnotations.ValidationException)(Sub() licence.LicenseBody = "ABCDE-12345-ABCDE-12345")
        ' LicenseValue is unchanged, so the refused key was never stored in it.
        Assert.Equal(value, licence.LicenseValue)
    End Sub

    <Fact>
    Public Sub RegisteringChecksTheTypedUnlockCode()
        TestData.SignIn(Enums.UserType.User, "Master")
        Assert.NotNull(SoftwareRegistration.AdditionalLicenses)   ' the registration page lists both
        Dim basic As License = SoftwareRegistration.Licenses.Single(Function(l) l.Type = Enums.LicenseType.Basic)
        ' A made-up unlock code for the basic licence.
        basic.UnlockCode = "MADEUP-0001"
        Dim errors As New List(Of ValvivioValidationError)

        ' Register must report that no licence is registered.
        Assert.Equal(Enums.SoftwareTypeRegistered.NoLicenseRegistered, SoftwareRegistration.Register(errors))

        Assert.Contains(Utils.GetDataValidationResource("InvalidLicense"), errors.Select(Function(e) e.ErrorMessage))
        ' The licence row must still be unregistered.
        Assert.False(CBool(TestData.Execute("SELECT IsRegistered FROM License WHERE ID = @ID", "@ID", basic.ID)))
    End Sub

End Class
