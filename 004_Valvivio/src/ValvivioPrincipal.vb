Imports System.Threading
Imports System.Security
Imports System.Security.Principal
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Text.RegularExpressions

''' <summary>
''' A user of the program: one ValvivioPrincipal row, the identity the user signed in with, the
''' roles that decide what the user may do, and the session the login opened (its ID, its software
''' connection and its seat licence). The thread principal of a signed-in client is an instance of
''' this class. Site-related members are in ValvivioPrincipal.Sites.vb.
''' </summary>
Partial Public Class ValvivioPrincipal
    Inherits UniqueBase
    Implements IPrincipal

#Region "Events"
    ''' <summary>
    ''' Raised when a new principal is saved and accepted, so an owning list stops tracking it.
    ''' </summary>
    Public Event NewItemWasAccepted(ByVal sender As ValvivioPrincipal)
    ''' <summary>
    ''' Raised when the changes of a new principal are rejected; the principal no longer exists.
    ''' </summary>
    Public Event NewItemWasRejected(ByVal sender As ValvivioPrincipal)
#End Region

#Region "Fields"
    ''' <summary>
    ''' The principal under which the program acts when no user is signed in (the agent, the
    ''' service and logs written before a login).
    ''' </summary>
    Public Shared ReadOnly DefaultPrincipalID As New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")

    Private _identity As IIdentity
    Private _sessionID As Guid
    Private _softwareConnection As SoftwareConnection
    Private _license As AssignablePrincpalLicense
    Private _roles As List(Of String)
    ''' <summary>
    ''' Role rows added or removed since the last save, keyed by role name.
    ''' </summary>
    Private _addedRoles As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
    Private _removedRoles As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
    Private _savedSystemTransaction As SystemTransaction
#End Region

#Region "Constructors"
    ''' <summary>
    ''' A principal over its row, signed in with the given identity. Principals loaded for the
    ''' user list read theirs when Identity is first asked for.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, Optional ByVal identity As IIdentity = Nothing)
        MyBase.New(row)
        _identity = identity
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Identity As IIdentity Implements IPrincipal.Identity
        Get
            ' An existing user of a Valvivio login gets his stored identity (the user page sets or
            ' resets its password); a Windows account's user keeps the SID path.
            If _identity Is Nothing AndAlso Not IsNew AndAlso IdentityType = Enums.IdentityType.Valvivio Then
                Dim row As DataRow = DAL.ValvivioIdentity.GetUser(Identity_Name)
                If row IsNot Nothing Then _identity = New ValvivioIdentity(row)
            End If
            If _identity Is Nothing Then _identity = New ValvivioInvalidIdentity(Identity_Name)
            Return _identity
        End Get
    End Property

    Protected Shared ReadOnly Identity_NameEventArgs As New PropertyChangedEventArgs("Identity_Name")
    ''' <summary>
    ''' The login name; the key between this row and the ValvivioIdentity row. The user page sets
    ''' it for a new user who signs in with a Valvivio login; CreateIdentity makes his identity
    ''' under it.
    ''' </summary>
    Public Property Identity_Name As String
        Get
            Return If(IsDBNull(_row("Identity_Name")), String.Empty, CStr(_row("Identity_Name")))
        End Get
        Set(ByVal value As String)
            CheckEditPermission()
            _propertyHistory.Add("Identity_Name", Identity_Name, Me)
            _row("Identity_Name") = value
            OnPropertyChanged(Identity_NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' True while the user gave the right password but must change it before his session opens
    ''' (ChangeLoggedInUserPassword); the main window then shows its new-password fields.
    ''' </summary>
    Public ReadOnly Property PasswordChangeRequired As Boolean
        Get
            Dim login As ValvivioIdentity = TryCast(_identity, ValvivioIdentity)
            Return login IsNot Nothing AndAlso Not login.IsAuthenticated AndAlso login.RequiresPasswordReset
        End Get
    End Property

    Protected Shared ReadOnly GivenNameEventArgs As New PropertyChangedEventArgs("GivenName")
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthName")>
    Public Property GivenName As String
        Get
            Return If(IsDBNull(_row("GivenName")), String.Empty, CStr(_row("GivenName")))
        End Get
        Set(ByVal value As String)
            CheckEditPermission()
            Validator.ValidateProperty(value, New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GivenName"})
            _propertyHistory.Add("GivenName", GivenName, Me)
            _row("GivenName") = value
            OnPropertyChanged(GivenNameEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly SurnameEventArgs As New PropertyChangedEventArgs("Surname")
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthName")>
    Public Property Surname As String
        Get
            Return If(IsDBNull(_row("Surname")), String.Empty, CStr(_row("Surname")))
        End Get
        Set(ByVal value As String)
            CheckEditPermission()
            Validator.ValidateProperty(value, New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Surname"})
            _propertyHistory.Add("Surname", Surname, Me)
            _row("Surname") = value
            OnPropertyChanged(SurnameEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    ''' <summary>
    ''' The user's full name, as the log and the lists show it. Setting it names the Windows
    ''' account the user signs in with (its SID, or Nothing to remove it), as the account search
    ''' does.
    ''' </summary>
    Public Property Name As String
        Get
            Return String.Format("{0} {1}", GivenName, Surname).Trim
        End Get
        Set(ByVal value As String)
            IdentitySID = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly TypeEventArgs As New PropertyChangedEventArgs("Type")
    ''' <summary>
    ''' Master, Administrator, User or VisitorUser; a lower value ranks higher. The type is also a
    ''' role: IsInRole("Administrator") is True for an Administrator.
    ''' </summary>
    Public Property Type As Enums.UserType
        Get
            Return CType(_row("Type"), Enums.UserType)
        End Get
        Set(ByVal value As Enums.UserType)
            CheckEditPermission()
            ' No one makes a user rank above himself.
            Dim current As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            If current Is Nothing OrElse value < current.Type Then Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
            _propertyHistory.Add("Type", Type, Me)
            _row("Type") = value
            OnPropertyChanged(TypeEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly IdentityTypeEventArgs As New PropertyChangedEventArgs("IdentityType")
    ''' <summary>
    ''' How the user signs in: with a Valvivio login and password, or with a Windows account.
    ''' </summary>
    Public Property IdentityType As Enums.IdentityType
        Get
            Return CType(_row("Identity_Type"), Enums.IdentityType)
        End Get
        Set(ByVal value As Enums.IdentityType)
            CheckEditPermission()
            _propertyHistory.Add("IdentityType", IdentityType, Me)
            _row("Identity_Type") = value
            OnPropertyChanged(IdentityTypeEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly IdentitySIDEventArgs As New PropertyChangedEventArgs("IdentitySID")
    ''' <summary>
    ''' The security ID of the Windows account of a user who signs in with Windows.
    ''' </summary>
    Public Property IdentitySID As String
        Get
            Return If(IsDBNull(_row("IdentitySID")), String.Empty, CStr(_row("IdentitySID")))
        End Get
        Set(ByVal value As String)
            CheckEditPermission()
            _propertyHistory.Add("IdentitySID", IdentitySID, Me)
            _row("IdentitySID") = If(String.IsNullOrEmpty(value), DBNull.Value, CType(value, Object))
            OnPropertyChanged(IdentitySIDEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly PhotoEventArgs As New PropertyChangedEventArgs("Photo")
    ''' <summary>
    ''' The user's picture, kept with his row; Nothing when he has none.
    ''' </summary>
    Public Property Photo As ValvivioImage
        Get
            If _photo Is Nothing AndAlso Not IsDBNull(_row("Photo")) Then
                Dim contents As Byte() = DirectCast(_row("Photo"), Byte())
                _photo = New ValvivioImage(Me, contents, Enums.ImageType.Normal, ExtensionOf(contents))
            End If
            Return _photo
        End Get
        Set(ByVal value As ValvivioImage)
            CheckEditPermission()
            _propertyHistory.Add("Photo", Nothing, Me)
            _row("Photo") = If(value Is Nothing, DBNull.Value, CType(value.Image, Object))
            _photo = value
            OnPropertyChanged(PhotoEventArgs)
        End Set
    End Property
    Private _photo As ValvivioImage

    ''' <summary>
    ''' The extension of the picture's format as stored.
    ''' </summary>
    Private Shared Function ExtensionOf(ByVal contents As Byte()) As Enums.ImageExtension
        Using stream As New IO.MemoryStream(contents), picture As Drawing.Image = Drawing.Image.FromStream(stream)
            Return (From extension As Enums.ImageExtension In [Enum].GetValues(GetType(Enums.ImageExtension))
                    Where picture.RawFormat.Equals(ValvivioImage.GetImageFormat(extension))).FirstOrDefault
        End Using
    End Function

    Protected Shared ReadOnly IsActiveEventArgs As New PropertyChangedEventArgs("IsActive")
    ''' <summary>
    ''' Only active users can sign in.
    ''' </summary>
    Public Property IsActive As Boolean
        Get
            Return CBool(_row("IsActive"))
        End Get
        Set(ByVal value As Boolean)
            CheckEditPermission()
            _propertyHistory.Add("IsActive", IsActive, Me)
            _row("IsActive") = value
            OnPropertyChanged(IsActiveEventArgs)
        End Set
    End Property

    Public ReadOnly Property Deleted As Boolean
        Get
            Return _row.RowState <> DataRowState.Detached AndAlso _row.RowState <> DataRowState.Deleted AndAlso CBool(_row("Deleted"))
        End Get
    End Property

    ''' <summary>
    ''' Set at login; the key of this session's working sites and of its per-session reads.
    ''' </summary>
    Public ReadOnly Property SessionID As Guid
        Get
            Return _sessionID
        End Get
    End Property

    ''' <summary>
    ''' The record of this login in SoftwareConnections, whose heartbeat keeps the seat claimed.
    ''' Nothing for a principal that is not signed in.
    ''' </summary>
    Public ReadOnly Property SoftwareConnection As SoftwareConnection
        Get
            Return _softwareConnection
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged OrElse _addedRoles.Count > 0 OrElse _removedRoles.Count > 0 OrElse SiteAssignmentsWereModified()
        End Get
    End Property
#End Region

#Region "Roles"
    ''' <summary>
    ''' The role names stored for this principal, read on first use.
    ''' </summary>
    Private ReadOnly Property Roles As List(Of String)
        Get
            If _roles Is Nothing Then
                _roles = If(IsNew, New List(Of String), DAL.ValvivioPrincipalRoles.GetRoles(ID).ToList)
            End If
            Return _roles
        End Get
    End Property

    ''' <summary>
    ''' True when the user is of the named user type or holds the named role; the user page asks
    ''' this of the user it edits. The thread's principal holds no role until its sign-in is done
    ''' (while it still has to change its password).
    ''' </summary>
    Public Function IsInRole(ByVal role As String) As Boolean Implements IPrincipal.IsInRole
        If Me Is Thread.CurrentPrincipal AndAlso Not Identity.IsAuthenticated Then Return False
        Return HasRole(role)
    End Function

    ''' <summary>
    ''' The same test without the sign-in condition.
    ''' </summary>
    Public Function HasRole(ByVal role As String) As Boolean
        If String.Equals(role, Type.ToString, StringComparison.OrdinalIgnoreCase) Then Return True
        Return Roles.Contains(role, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Gives the role; written by the next Save. Needs Edit-Users, or Add-Users for a new user.
    ''' </summary>
    Public Sub AddRole(ByVal role As String)
        CheckEditPermission()
        If Roles.Contains(role, StringComparer.OrdinalIgnoreCase) Then Exit Sub
        If _removedRoles.ContainsKey(role) Then
            _removedRoles(role).RejectChanges()
            _removedRoles.Remove(role)
        Else
            _addedRoles(role) = DAL.ValvivioPrincipalRoles.NewRole(ID, role)
        End If
        Roles.Add(role)
        _propertyHistory.Add(role, False, Me)
    End Sub

    ''' <summary>
    ''' Takes the role away; written by the next Save.
    ''' </summary>
    Public Sub RemoveRole(ByVal role As String)
        CheckEditPermission()
        Dim held As String = Roles.FirstOrDefault(Function(r) String.Equals(r, role, StringComparison.OrdinalIgnoreCase))
        If held Is Nothing Then Exit Sub
        If _addedRoles.ContainsKey(role) Then
            _addedRoles.Remove(role)
        Else
            Dim row As DataRow = DAL.Common.ds.Tables("ValvivioPrincipalRoles").Rows.Find(New Object() {ID, held})
            If row IsNot Nothing Then
                row.Delete()
                _removedRoles(role) = row
            End If
        End If
        Roles.Remove(held)
        _propertyHistory.Add(role, True, Me)
    End Sub

    ''' <summary>
    ''' True when the thread's principal holds every one of the roles.
    ''' </summary>
    Public Shared Function IsInAllRoles(ByVal ParamArray roles As String()) As Boolean
        Return roles.All(Function(role) Thread.CurrentPrincipal IsNot Nothing AndAlso Thread.CurrentPrincipal.IsInRole(role))
    End Function

    ''' <summary>
    ''' True when the thread's principal holds at least one of the roles.
    ''' </summary>
    Public Shared Function IsInAnyRole(ByVal ParamArray roles As String()) As Boolean
        Return roles.Any(Function(role) Thread.CurrentPrincipal IsNot Nothing AndAlso Thread.CurrentPrincipal.IsInRole(role))
    End Function

    Public Shared Function PrincipalIsInRole(ByVal role As String) As Boolean
        Return Thread.CurrentPrincipal IsNot Nothing AndAlso Thread.CurrentPrincipal.IsInRole(role)
    End Function

    ''' <summary>
    ''' True for a signed-in user who may only look: no Master, and none of his roles adds, edits
    ''' or deletes (Add-, Edit-, Delete-, EditVisitorsOnly). The main window shows "Read mode" then.
    ''' </summary>
    Public ReadOnly Property IsReadOnly As Boolean
        Get
            If _identity Is Nothing OrElse Not _identity.IsAuthenticated OrElse Type = Enums.UserType.Master Then Return False
            Return Not Roles.Any(Function(role) role.StartsWith("Add-", StringComparison.OrdinalIgnoreCase) OrElse
                                                role.StartsWith("Edit", StringComparison.OrdinalIgnoreCase) OrElse
                                                role.StartsWith("Delete-", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    ''' <summary>
    ''' Users are edited by a Master, or by a user with Edit-Users (Add-Users for a new user).
    ''' </summary>
    Private Sub CheckEditPermission()
        If IsRefreshing Then Exit Sub
        Dim current As IPrincipal = Thread.CurrentPrincipal
        If TypeOf current IsNot ValvivioPrincipal Then Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        If current.IsInRole("Master") OrElse current.IsInRole("Edit-Users") OrElse (IsNew AndAlso current.IsInRole("Add-Users")) Then Exit Sub
        Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
    End Sub
#End Region

#Region "Login"
    ''' <summary>
    ''' Signs in the Windows account the program runs under. Returns Nothing when no active user
    ''' is linked to that account.
    ''' </summary>
    Public Shared Function Login() As IPrincipal
        DAL.Common.CheckDatabaseVersion()
        Dim windowsAccount As WindowsIdentity = WindowsIdentity.GetCurrent
        If windowsAccount Is Nothing OrElse windowsAccount.User Is Nothing Then Return Nothing

        Dim row As DataRow = DAL.ValvivioPrincipals.GetPrincipalRowBySID(windowsAccount.User.Value)
        If row Is Nothing Then Return Nothing

        Dim principal As New ValvivioPrincipal(row, windowsAccount)
        principal.StartSession()
        Return principal
    End Function

    ''' <summary>
    ''' Signs in with a Valvivio login. A wrong name or password counts as a failed attempt of
    ''' this workstation and returns a principal that is not authenticated; once the attempts
    ''' reach AllowedLoginAttempts the user is locked out. A user whose password must be changed
    ''' gets his principal unauthenticated, to call ChangeLoggedInUserPassword with.
    ''' </summary>
    Public Shared Function Login(ByVal userName As String, ByVal password As String) As IPrincipal
        DAL.Common.CheckDatabaseVersion()
        Dim attempts As DataRow = CheckLockOut(userName)

        Dim identity As ValvivioIdentity = ValvivioIdentity.Login(userName, password)
        Dim row As DataRow = If(identity Is Nothing, Nothing, DAL.ValvivioPrincipals.GetPrincipalRow(identity.Name))
        If row Is Nothing Then
            LoginFailed(userName, attempts, Enums.SystemTransactionType.LoginAttemptFailed)
            Return New GenericPrincipal(New ValvivioInvalidIdentity(userName), New String() {})
        End If

        If attempts IsNot Nothing Then DAL.FailedLoginAttempts.ClearFailedLoginAttempts(attempts)
        Dim principal As New ValvivioPrincipal(row, identity)
        If identity.IsAuthenticated Then principal.StartSession()
        Return principal
    End Function

    ''' <summary>
    ''' Changes the password of a user who must change it, and completes his login. The thread
    ''' principal must be the principal that Login returned for him. Returns False when the old
    ''' password is wrong; a new password that fails the complexity pattern throws
    ''' PasswordComplexityException.
    ''' </summary>
    Public Shared Function ChangeLoggedInUserPassword(ByVal userName As String, ByVal oldPassword As String, ByVal newPassword As String) As Boolean
        If newPassword Is Nothing OrElse Not Regex.IsMatch(newPassword, RegularExpressionResources.GetString("PasswordComplexityPattern")) Then
            Throw New PasswordComplexityException(Utils.GetDataValidationResource("PasswordComplexityCheckFailed"))
        End If
        Dim attempts As DataRow = CheckLockOut(userName)

        Dim identity As ValvivioIdentity = ValvivioIdentity.Login(userName, oldPassword, newPassword)
        If identity Is Nothing OrElse Not identity.IsAuthenticated Then
            LoginFailed(userName, attempts, Enums.SystemTransactionType.ChangePasswordAttemptFailed)
            Return False
        End If

        If attempts IsNot Nothing Then DAL.FailedLoginAttempts.ClearFailedLoginAttempts(attempts)
        Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal IsNot Nothing AndAlso String.Equals(principal.Identity_Name, identity.Name, StringComparison.OrdinalIgnoreCase) Then
            principal._identity = identity
            principal.StartSession()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads the failed attempts of the user at this workstation and throws when they have
    ''' reached the allowed number (0 allows any number).
    ''' </summary>
    Private Shared Function CheckLockOut(ByVal userName As String) As DataRow
        Dim attempts As DataRow = DAL.FailedLoginAttempts.GetFailedLoginAttempts(userName, Environment.MachineName, ApplicationSettings.ApplicationName)
        Dim settings As DatabaseSettings = ApplicationSettings.AppSettings
        If attempts IsNot Nothing AndAlso settings IsNot Nothing AndAlso settings.AllowedLoginAttempts > 0 AndAlso CInt(attempts("NumberOfAttempts")) >= settings.AllowedLoginAttempts Then
            Throw New FailedLoginAttemptsExceededException(String.Format(Utils.GetResource("FailedLoginAttemptsExceeded"), ApplicationSettings.ApplicationName))
        End If
        Return attempts
    End Function

    ''' <summary>
    ''' Counts the failed attempt and logs it under the default principal, since no one is signed
    ''' in.
    ''' </summary>
    Private Shared Sub LoginFailed(ByVal userName As String, ByVal attempts As DataRow, ByVal type As Enums.SystemTransactionType)
        If attempts IsNot Nothing Then DAL.FailedLoginAttempts.UpdateFailedLoginAttempts(userName, Environment.MachineName, ApplicationSettings.ApplicationName, attempts)
        DAL.SystemTransaction.InsertNew(type, Enums.ObjectType.ValvivioIdentity, Guid.Empty, Guid.Empty, DateTime.MinValue, DefaultPrincipalID, Nothing, String.Empty, userName)
    End Sub

    ''' <summary>
    ''' Opens the session of a signed-in user: a new session ID, the software connection of this
    ''' machine, a seat licence (NoLicensesAvailableException when none is free), the working
    ''' sites and a log entry.
    ''' </summary>
    Private Sub StartSession()
        _sessionID = Guid.NewGuid
        _softwareConnection = DAL.SoftwareConnections.CreateSoftwareConnection(ID, Identity_Name, Environment.MachineName)
        If _softwareConnection Is Nothing Then Exit Sub

        _license = DAL.AvailableLicenses.GetAvailableLogInLicense(Me)
        If _license Is Nothing Then
            _softwareConnection.StopHeartBeat()
            Throw New NoLicensesAvailableException(Utils.GetResource("NoAvailableClientLicenses"))
        End If

        InitializeSites()
        DAL.SystemTransaction.InsertNew(Enums.SystemTransactionType.LogIn, Enums.ObjectType.ValvivioPrincipal, ID, Guid.Empty, DateTime.MinValue, ID, Nothing, String.Empty, Name)
    End Sub

    ''' <summary>
    ''' Sets up the session's working sites; in ValvivioPrincipal.Sites.vb.
    ''' </summary>
    Partial Private Sub InitializeSites()
    End Sub
#End Region

#Region "Create, save and delete"
    ''' <summary>
    ''' A new user, not yet saved. Needs a Master, or an Administrator with Add-Users.
    ''' </summary>
    Public Shared Function Create() As ValvivioPrincipal
        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not (Thread.CurrentPrincipal.IsInRole("Administrator") AndAlso Thread.CurrentPrincipal.IsInRole("Add-Users")) Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        Return New ValvivioPrincipal(DAL.ValvivioPrincipals.Create)
    End Function

    ''' <summary>
    ''' Gives a new user who signs in with a Valvivio login his identity, made from his login name
    ''' and password (ValvivioIdentity.Create); an identity made before for him is dropped. The
    ''' caller sets its Password; Save writes it with the user.
    ''' </summary>
    Public Function CreateIdentity(ByVal password As String) As ValvivioIdentity
        Dim login As ValvivioIdentity = ValvivioIdentity.Create(Identity_Name, password)
        If TypeOf _identity Is ValvivioIdentity Then DirectCast(_identity, ValvivioIdentity).RejectChanges()
        _identity = login
        Return login
    End Function

    ''' <summary>
    ''' A new, unsaved user with this user's names, type, sign-in kind and roles.
    ''' </summary>
    Public Function Clone() As ValvivioPrincipal
        Dim copy As ValvivioPrincipal = Create()
        copy._row("GivenName") = _row("GivenName")
        copy._row("Surname") = _row("Surname")
        copy._row("Type") = _row("Type")
        copy._row("Identity_Type") = _row("Identity_Type")
        For Each role As String In Roles
            copy.AddRole(role)
        Next
        Return copy
    End Function

    ''' <summary>
    ''' Validates and writes the user, his identity, his roles and his site assignments in one
    ''' transaction, and accepts the changes after the commit.
    ''' </summary>
    Public Overloads Sub Save()
        _validationErrors.Clear()
        If Not Validate(_validationErrors) Then Throw New ValvivioValidationException(_validationErrors)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Exit Sub

        Dim wasNew As Boolean = IsNew
        Using connection As Common.DbConnection = DAL.Common.GetNewConnection
            connection.Open()
            Using transaction As Common.DbTransaction = connection.BeginTransaction
                Try
                    Save(transaction)
                    transaction.Commit()
                Catch ex As Exception
                    transaction.Rollback()
                    If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
                    Throw
                End Try
            End Using
        End Using
        AcceptChanges()
        If wasNew Then RaiseEvent NewItemWasAccepted(Me)
    End Sub

    Friend Overloads Sub Save(ByVal transaction As Common.DbTransaction)
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        If WasModified Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(If(IsNew, Enums.SystemTransactionType.Created, If(Deleted, Enums.SystemTransactionType.Deleted, Enums.SystemTransactionType.Updated)),
                                                                              New List(Of Object) From {Me}, _propertyHistory, Nothing, String.Empty, Name)
        End If
        PreSave()
        If IdentityType = Enums.IdentityType.Valvivio AndAlso TypeOf _identity Is ValvivioIdentity Then DirectCast(_identity, ValvivioIdentity).Save(transaction)
        DAL.ValvivioPrincipals.Save(_row, transaction)
        If _addedRoles.Count > 0 OrElse _removedRoles.Count > 0 Then
            DAL.ValvivioPrincipalRoles.Save(_addedRoles.Values.Concat(_removedRoles.Values).ToList, transaction)
        End If
        SaveSiteAssignments(transaction)
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.Save(transaction)
    End Sub

    ''' <summary>
    ''' Writes the site assignments; in ValvivioPrincipal.Sites.vb.
    ''' </summary>
    Partial Private Sub SaveSiteAssignments(ByVal transaction As Common.DbTransaction)
    End Sub

    Private Function SiteAssignmentsWereModified() As Boolean
        Dim modified As Boolean = False
        CheckSiteAssignments(modified)
        Return modified
    End Function

    Partial Private Sub CheckSiteAssignments(ByRef modified As Boolean)
    End Sub

    ''' <summary>
    ''' Marks the user deleted; the next Save writes it. Needs a Master, or an Administrator with
    ''' Delete-Users, and no one deletes himself.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        Dim current As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If current Is Nothing OrElse current.ID = ID OrElse Not (current.IsInRole("Master") OrElse current.IsInRole("Delete-Users")) Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        _propertyHistory.Add("Deleted", False, Me)
        DAL.ValvivioPrincipals.Delete(_row)
        Save()
    End Sub

    ''' <summary>
    ''' Called by the owning list when the user was deleted elsewhere.
    ''' </summary>
    Friend Sub DeletedFromDatabase()
        _addedRoles.Clear()
        _removedRoles.Clear()
        OnPropertyChanged(New PropertyChangedEventArgs("Deleted"))
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        For Each roleRow As DataRow In _addedRoles.Values.Concat(_removedRoles.Values)
            If roleRow.RowState <> DataRowState.Detached Then roleRow.AcceptChanges()
        Next
        _addedRoles.Clear()
        _removedRoles.Clear()
        If TypeOf _identity Is ValvivioIdentity Then
            ' The password was written after the row, so the identity rereads its row version.
            DirectCast(_identity, ValvivioIdentity).AcceptChanges()
            DirectCast(_identity, ValvivioIdentity).Refresh()
        End If
        AcceptSiteAssignments()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Partial Private Sub AcceptSiteAssignments()
    End Sub

    Partial Private Sub RejectSiteAssignments()
    End Sub

    ''' <summary>
    ''' Drops every unsaved change. A new user that is rejected no longer exists.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        Dim wasNew As Boolean = IsNew
        For Each roleRow As DataRow In _addedRoles.Values.Concat(_removedRoles.Values)
            If roleRow.RowState <> DataRowState.Detached Then roleRow.RejectChanges()
        Next
        _addedRoles.Clear()
        _removedRoles.Clear()
        _roles = Nothing
        _photo = Nothing
        If TypeOf _identity Is ValvivioIdentity Then
            DirectCast(_identity, ValvivioIdentity).RejectChanges()
            If wasNew Then _identity = Nothing
        End If
        RejectSiteAssignments()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        MyBase.RejectChanges()
        If wasNew Then
            RaiseEvent NewItemWasRejected(Me)
        Else
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Reloads the user's roles and raises the change events for his properties.
    ''' </summary>
    Public Sub Refresh()
        If IsNew Then Exit Sub
        DAL.ValvivioPrincipalRoles.Populate(ID, True)
        _roles = Nothing
        RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Reloads the users from the database, keeping this user's unsaved edits when keepChanges is
    ''' True, then his roles.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        If IsNew Then Exit Sub
        DAL.ValvivioPrincipals.Populate(CType(Thread.CurrentPrincipal, ValvivioPrincipal).ID, keepChanges)
        _photo = Nothing
        Refresh()
    End Sub
#End Region

#Region "Base overrides"
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(GivenNameEventArgs)
        OnPropertyChanged(SurnameEventArgs)
        OnPropertyChanged(TypeEventArgs)
        OnPropertyChanged(IdentityTypeEventArgs)
        OnPropertyChanged(IdentitySIDEventArgs)
        OnPropertyChanged(PhotoEventArgs)
        OnPropertyChanged(IsActiveEventArgs)
    End Sub

    ''' <summary>
    ''' Called after a reload: a user whose row changed since maxRowVersion reloads his roles.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        Try
            If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then Refresh()
        Catch ex As VersionNotFoundException
            'A deleted row has no version to compare
        End Try
    End Sub

    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If String.IsNullOrWhiteSpace(GivenName) AndAlso String.IsNullOrWhiteSpace(Surname) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"GivenName", "Surname"}, Utils.DataValidationResourceManager.GetString("RequiredName")))
        End If
        If IdentityType <> Enums.IdentityType.Valvivio AndAlso String.IsNullOrEmpty(IdentitySID) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"IdentitySID"}, Utils.DataValidationResourceManager.GetString("RequiredUserName")))
        End If
        ' A new user of a Valvivio login needs the identity he signs in with.
        If IsNew AndAlso IdentityType = Enums.IdentityType.Valvivio Then
            If TypeOf _identity Is ValvivioIdentity Then
                DirectCast(_identity, ValvivioIdentity).Validate(validationErrors)
            Else
                validationErrors.Add(New ValvivioValidationError(Me, {"Identity_Name"}, Utils.DataValidationResourceManager.GetString("RequiredUserName")))
            End If
        End If
        Return MyBase.Validate(validationErrors)
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue AndAlso disposing Then
            If _softwareConnection IsNot Nothing Then
                _softwareConnection.StopHeartBeat()
                _softwareConnection = Nothing
            End If
            ' The seat of the session is free for the next login.
            If _license IsNot Nothing Then
                _license.Release()
                _license = Nothing
            End If
            ReleaseSites()
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.Dispose()
                _savedSystemTransaction = Nothing
            End If
            If TypeOf _identity Is IDisposable Then DirectCast(_identity, IDisposable).Dispose()
            _identity = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    Partial Private Sub ReleaseSites()
    End Sub
#End Region

End Class
