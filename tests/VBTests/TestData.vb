Imports System.Data.SqlClient
Imports System.Threading
Imports Valvivio

''' <summary>
''' Seeds rows for the database tests with parameterized commands, and signs in a seeded user
''' through ValvivioPrincipal.Login.
''' </summary>
Public Module TestData

    ''' <summary>
    ''' Runs the statement with the name/value pairs as parameters.
    ''' </summary>
    Public Function Execute(ByVal sql As String, ByVal ParamArray namesAndValues() As Object) As Object
        Using connection As New SqlConnection(ApplicationSettings.ConnectionString)
            connection.Open()
            Using command As New SqlCommand(sql, connection)
                For index As Integer = 0 To namesAndValues.Length - 2 Step 2
                    command.Parameters.AddWithValue(CStr(namesAndValues(index)), If(namesAndValues(index + 1), DBNull.Value))
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A Basic licence created ten days ago, unless one is there (the trial the sessions run in),
    ''' and one free seat of it for a login.
    ''' </summary>
    Public Sub AddTrialSeat()
        Execute("IF NOT EXISTS (SELECT * FROM License WHERE LicenseType = @Type) INSERT INTO License (ID, LicenseValue, IsRegistered, LicenseType, DateCreated) VALUES (@ID, N'AUR150-', 0, @Type, @Created)",
                "@ID", Guid.NewGuid, "@Type", CInt(Enums.LicenseType.Basic), "@Created", Date.UtcNow.AddDays(-10))
        Execute("INSERT INTO AvailableLicenses (ID, License_ID, LicenseType) SELECT TOP 1 @ID, ID, LicenseType FROM License WHERE LicenseType = @Type",
                "@ID", Guid.NewGuid, "@Type", CInt(Enums.LicenseType.Basic))
    End Sub

    ''' <summary>
    ''' Seeds an active user with the password and roles and returns its name.
    ''' </summary>
    Public Function SeedUser(ByVal type As Enums.UserType, ByVal password As String, ByVal ParamArray roles() As String) As String
        Dim userName As String = "user" & Guid.NewGuid.ToString("N").Substring(0, 12)
        Dim salt As String = Crypto.GenerateSalt(32)
        Dim principalID As Guid = Guid.NewGuid
        Execute("INSERT INTO ValvivioIdentity (ID, Name, Password, RequiresPasswordReset, Salt, PasswordLastUpdate) VALUES (@ID, @Name, @Password, 0, @Salt, @Updated)",
                "@ID", Guid.NewGuid, "@Name", userName, "@Password", Crypto.HashPassword(password, salt), "@Salt", salt, "@Updated", Date.UtcNow)
        Execute("INSERT INTO ValvivioPrincipal (ID, Identity_Name, GivenName, Surname, IsActive, Deleted, Type, Identity_Type) VALUES (@ID, @Name, N'Test', @Name, 1, 0, @Type, 0)",
                "@ID", principalID, "@Name", userName, "@Type", CInt(type))
        For Each role As String In roles
            Execute("INSERT INTO ValvivioPrincipalRoles (ValvivioPrincipal_ID, Role) VALUES (@ID, @Role)", "@ID", principalID, "@Role", role)
        Next
        Return userName
    End Function

    ''' <summary>
    ''' Signs in a new user holding the roles and makes him the thread's principal.
    ''' </summary>
    Public Function SignIn(ByVal type As Enums.UserType, ByVal ParamArray roles() As String) As ValvivioPrincipal
        AddTrialSeat()
        Dim principal As ValvivioPrincipal = DirectCast(ValvivioPrincipal.Login(SeedUser(type, "Secret#1", roles), "Secret#1"), ValvivioPrincipal)
        Thread.CurrentPrincipal = principal
        Return principal
    End Function

    ''' <summary>
    ''' Seeds a site the user is enrolled in and returns it as the user's site list loads it.
    ''' </summary>
    Public Function SeedSite(ByVal principal As ValvivioPrincipal) As Site
        Dim siteID As Guid = Guid.NewGuid
        Execute("INSERT INTO Site (ID, Name, PollingSuspended, AutoUpdate, DefaultTimeZone_ID, ADAgent, ExtendedMemory, ResetAntiPassbackTime, EPlexMasterPIN, SiteCode, Deleted, Number) VALUES (@ID, @Name, 0, 1, @TimeZone, 0, 0, 0, 0, N'00004521', 0, 0)",
                "@ID", siteID, "@Name", "Site " & siteID.ToString("N").Substring(0, 8), "@TimeZone", TimeZone.NotApplicable.ID)
        Execute("INSERT INTO ValvivioPrincipalSites (ValvivioPrincipal_ID, Site_ID) VALUES (@Principal, @Site)", "@Principal", principal.ID, "@Site", siteID)
        principal.EnrolledSites.Refresh(False)
        Return principal.EnrolledSites.First(Function(s) s.ID = siteID)
    End Function

End Module
