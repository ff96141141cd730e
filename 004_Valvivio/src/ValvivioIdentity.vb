Imports System.Threading
Imports System.Security
Imports System.ComponentModel.DataAnnotations
Imports System.Security.Principal

''' <summary>
''' Identity backed by one user DataRow. Logins, password changes and resets all pass through here,
''' and every change is checked against the current thread's principal roles.
''' </summary>
Public Class ValvivioIdentity
    Inherits Base
    Implements IIdentity
#Region "Events"
    'This event Is raised anytime that the identity is affected (edited, login, logout etc)
    Friend Event IdentityWasModified()
#End Region
#Region "Fields"
    Private _authenticated As Boolean
    Private _authenticationType As String
    Private _wasModified As Boolean
    Private _passWasReset As Boolean
    Private _sysTransaction As SystemTransaction
    ''' <summary>
    ''' This context is reused for every UserName validation. Its MemberName makes Validator apply
    ''' the StringLength(50) and Required attributes declared on UserName.
    ''' </summary>
    Private UserNameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "UserName"}
#End Region
#Region "Properties"
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            ' This is derived from the row state rather than _wasModified, so a pending reset flag
            ' or audit entry alone does not count as a change.
            Return (_row.RowState <> DataRowState.Unchanged)
        End Get
    End Property

    Public ReadOnly Property IsAuthenticated As Boolean Implements IIdentity.IsAuthenticated
        Get
            'The first condition forces the user to have logged in successfully
            If (_row.RowState And (DataRowState.Unchanged Or DataRowState.Modified Or DataRowState.Added)) = 0 Then
                Return False
            End If
            Return _authenticated
        End Get
    End Property
    Public ReadOnly Property AuthenticationType As String Implements IIdentity.AuthenticationType
        Get
            Return _authenticationType
        End Get
    End Property


    ''' <summary>
    ''' This allows a temporary password to be assigned to the user and marks the user to reset it upon the next login
    ''' </summary>
    Public Property Password As String
        Private Get
            Return If(IsDBNull(_row("Password")), Nothing, _row("Password"))
        End Get
        Set(ByVal value As String)
            If TypeOf Thread.CurrentPrincipal IsNot ValvivioPrincipal Then
                Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            Dim authorized As Boolean = False
            ' A Master may set any password. An Administrator needs Edit-Users to set another
            ' user's password, and Add-Users to set the password of an identity that is not yet
            ' saved.
            If Thread.CurrentPrincipal.IsInRole("Master") OrElse
           (Thread.CurrentPrincipal.IsInRole("Administrator") AndAlso Thread.CurrentPrincipal.IsInRole("Edit-Users") AndAlso Thread.CurrentPrincipal.Identity.Name <> Name) OrElse
            (Thread.CurrentPrincipal.IsInRole("Administrator") AndAlso Thread.CurrentPrincipal.IsInRole("Add-Users") AndAlso IsNew) Then
                authorized = True
            End If
            ' Users may change their own password only while a reset is required.
            If RequiresPasswordReset AndAlso (Thread.CurrentPrincipal.Identity.Name = Name) Then
                'Allow the user with this login to change their own password (UI perspective only)
                authorized = True
            End If

            If authorized Then
                If String.IsNullOrWhiteSpace(value) Then
                    Throw New ValidationException(New ValidationResult(Utils.DataValidationResourceManager.GetString("PasswordRequired"), {"Password"}), New RequiredAttribute, value)
                Else
                    If value.Length > 255 Then
                        Throw New ValidationException(New ValidationResult(Utils.DataValidationResourceManager.GetString("PasswordLength"), {"Password"}), New StringLengthAttribute(255), value)
                    End If
                    Dim newPassword As String = Crypto.HashPassword(value.ToString, Salt)
                    ' The new hash is compared with the stored original, not with the pending
                    ' value. A new identity has no original, so it is compared with an empty
                    ' string.
                    If newPassword.Equals(If(IsNew, String.Empty, _row("Password", DataRowVersion.Original))) Then
                        ' Every pending edit on this identity is discarded before the exception,
                        ' not only the password.
                        RejectChanges()
                        Throw New ValidationException(New ValidationResult(Utils.DataValidationResourceManager.GetString("PasswordMatchesExisting"), {"Password"}), Nothing, value)
                    End If

                    _propertyHistory.Add("Password", Nothing, Me, True, "", False, Nothing)
                    _row("Password") = newPassword
                    _wasModified = True
                    _passWasReset = True
                    ' Any password assigned here is treated as temporary and must be changed at
                    ' the next login.
                    _row("RequiresPasswordReset") = True
                    RaiseEvent IdentityWasModified()
                End If
            Else
                Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
        End Set
    End Property
    ''' <summary>
    ''' This compares the password modification date to the setting and returns true if the password doesn't meet the time spec
    ''' </summary>
    Public ReadOnly Property RequiresPasswordReset As Boolean
        Get
            ' A reset is required when the stored flag is set or the password has expired.
            ' Expiration is in days, and zero or less disables it. For example, with 90 days and a
            ' last update 100 days ago, this returns True.
            Dim requiresReset As Boolean = CBool(_row("RequiresPasswordReset"))
            If ApplicationSettings.AppSettings.PasswordExpiration > 0 AndAlso PasswordLastUpdated.AddDays(ApplicationSettings.AppSettings.PasswordExpiration) < Now Then
                requiresReset = True
            End If
            Return requiresReset
        End Get
    End Property
    Private ReadOnly Property Salt As String
        Get
            Return _row("Salt")
        End Get
    End Property
    Public ReadOnly Property Name As String Implements IIdentity.Name
        Get
            Return UserName
        End Get
    End Property
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthName"),
     Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredUserName")>
    Public Property UserName As String
        Get
            ' Reading a field of a Deleted row throws, so Deleted, Detached or missing rows report
            ' an empty name.
            If _row IsNot Nothing AndAlso (_row.RowState And (DataRowState.Unchanged Or DataRowState.Modified Or DataRowState.Added)) <> 0 AndAlso Not IsDBNull(_row("Name")) Then
                Return _row("Name")
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            'Important: Only a user that belongs to the Administrator role Or Master List can name a new user
            If IsNew AndAlso (Thread.CurrentPrincipal.IsInRole("Master") OrElse
                                 (Thread.CurrentPrincipal.IsInRole("Administrator") AndAlso
                                  Thread.CurrentPrincipal.IsInRole("Add-Users"))) Then
                ' The name is checked against existing users before the attribute rules run.
                ' Existing identities cannot be renamed here; the setter throws SecurityException.
                If Valvivio.DAL.ValvivioIdentity.UserNameExists(value) Then
                    Throw New ValidationException(Utils.DataValidationResourceManager.GetString("UserNameAlreadyExists"))
                Else
                    Validator.ValidateProperty(value, UserNameValidationContext)
                    _row("Name") = value
                    _wasModified = True
                End If
            Else
                Throw New SecurityException
            End If
        End Set
    End Property
    Private ReadOnly Property PasswordLastUpdated As Date
        Get
            ' The column is stored in UTC and converted before the expiry comparison.
            Dim val As Date = _row("PasswordLastUpdate")
            Return Utils.ConvertDateFromUTCDate(val)
        End Get
    End Property


#End Region
#Region "Constructors"
    ''' <summary>
    ''' This initializes the class object from a valid DataRow
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        _authenticationType = "ValvivioAuthentication"
        _authenticated = False
        'A detached or newly added row must be saved
        If row.RowState = DataRowState.Detached OrElse row.RowState = DataRowState.Added Then
            _wasModified = True
        End If
    End Sub
#End Region
#Region "Shared Methods"
    ''' <summary>
    ''' This creates a new identity instance and automatically passes it to the calling code (code must set the password before saving)
    ''' </summary>
    Public Shared Function Create() As ValvivioIdentity
        ' A Master always passes. Anyone else needs both Administrator and Add-Users.
        If Not Thread.CurrentPrincipal.IsInRole("Master") Then
            'Only a user that belongs to the Administrator role Or Master List can add a new user
            If Not Thread.CurrentPrincipal.IsInRole("Administrator") OrElse Not Thread.CurrentPrincipal.IsInRole("Add-Users") Then
                Throw New System.Security.SecurityException
            End If
        End If
        Dim i As New ValvivioIdentity(Valvivio.DAL.ValvivioIdentity.Create)
        Return i
    End Function
    ''' <summary>
    ''' This creates a new identity instance suitable for binding to the UI for actual use
    ''' </summary>
    Public Shared Function Create(ByVal userName As String, ByVal password As String) As ValvivioIdentity
        If Not Thread.CurrentPrincipal.IsInRole("Master") Then
            'Only a user that belongs to the Administrator role Or Master List can add a new user
            If Not Thread.CurrentPrincipal.IsInRole("Administrator") OrElse Not Thread.CurrentPrincipal.IsInRole("Add-Users") Then
                Throw New System.Security.SecurityException
            End If
        End If
        If String.IsNullOrWhiteSpace(userName) Then
            Throw New ArgumentNullException(Nothing, "Please provide an user name")
        End If
        If String.IsNullOrWhiteSpace(password) Then
            Throw New ArgumentNullException(Nothing, "Please provide a password")
        End If
        ' The UserName setter repeats the role and uniqueness checks. The Password setter hashes
        ' the supplied password so Validate accepts the identity.
        Dim i As ValvivioIdentity = ValvivioIdentity.Create
        i.UserName = userName
        i.Password = password
        Return i
    End Function
    ''' <summary>
    ''' This performs the login based on the supplied user and password and returns the ValvivioLogin details
    ''' </summary>
    Public Shared Function Login(ByVal userName As String, ByVal password As String) As ValvivioIdentity
        Dim identity As ValvivioIdentity = Nothing
        ' An unknown user and a wrong password both return Nothing.
        Dim row As DataRow = Valvivio.DAL.ValvivioIdentity.GetUserRow(userName)
        If row IsNot Nothing Then
            identity = New ValvivioIdentity(row)
            Dim passwordHash As String = Crypto.HashPassword(password, identity.Salt)
            If passwordHash.Equals(identity.Password) Then
                ' When a reset is due, the identity is returned unauthenticated. The caller must
                ' then use the three-argument overload.
                If (Not identity.RequiresPasswordReset) Then
                    identity._authenticated = True
                End If
            Else
                Return Nothing
            End If
        End If
        Return identity
    End Function
    ''' <summary>
    ''' This overloaded method allows a password reset sequence
    ''' </summary>
    Public Shared Function Login(ByVal userName As String, ByVal oldPassword As String, ByVal newPassword As String) As ValvivioIdentity
        Dim identity As ValvivioIdentity = Login(userName, oldPassword)
        ' If no reset is due, the identity is returned as the plain login produced it.
        If identity IsNot Nothing AndAlso identity.RequiresPasswordReset Then
            'Before resetting the password, prevent this from being set to the same password as before
            Dim result As String = Crypto.HashPassword(newPassword, identity.Salt)
            If result.Equals(identity.Password) = False Then
                ' This needs Thread.CurrentPrincipal to be a ValvivioPrincipal with the same name;
                ' otherwise the setter throws SecurityException. The setter also sets the reset
                ' flag, so clearing it must come after this line.
                identity.Password = newPassword
                identity._authenticated = True 'Force the authentication after the new password is set
                identity._row("RequiresPasswordReset") = False
                'Take note of the password change
                Dim statement As New SystemTransaction(Enums.SystemTransactionType.UpdateTransaction, "Updated password", New List(Of Object) From {identity}, Nothing, "", Nothing)
                statement.Save()
                'Force the password update
                Valvivio.DAL.ValvivioIdentity.ResetPassword(userName, identity.Password)
                ' Accepting changes after the database write makes the row count as unchanged and
                ' clears the pending flags.
                identity.AcceptChanges()
                identity.Refresh()
            End If
        End If
        Return identity
    End Function
#End Region
#Region "Methods"
    ''' <summary>
    ''' This resets the user's password so that it can only be reset upon the next successful login
    ''' </summary>
    ''' <remarks>This will pass required validation rules into the database level</remarks>
    Public Sub ResetPassword()
        'Security check #1 - Does the code have permissions to execute this method
        If TypeOf Thread.CurrentPrincipal IsNot ValvivioPrincipal Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        ' Deleted rows skip validation.
        If _row.RowState <> DataRowState.Deleted AndAlso Not Me.Validate(_validationErrors) Then
            Throw New ValvivioValidationException(_validationErrors)
        End If
        Dim updateComplete As Boolean = False
        ' When the database is marked unreachable, nothing is changed and no error is raised.
        If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using cnn As System.Data.Common.DbConnection = Valvivio.DAL.Common.GetNewConnection
                    cnn.Open()
                    Using trns As System.Data.Common.DbTransaction = cnn.BeginTransaction
                        Try
                            ' A new identity is saved in full with the reset flag. For an existing
                            ' identity only the flag is updated.
                            If IsNew Then
                                _row("RequiresPasswordReset") = True
                                _wasModified = True
                                _passWasReset = True
                                Me.Save(trns)
                            Else
                                Valvivio.DAL.ValvivioIdentity.ForceResetPassword(UserName, trns)
                            End If
                            Dim sysTrans As New SystemTransaction(Enums.SystemTransactionType.UpdateTransaction, "User updated to indicate that they must change required upon next login", New List(Of Object) From {Me}, Nothing, "", Nothing)
                            sysTrans.Save(trns)
                            trns.Commit()
                            updateComplete = True
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            trns.Rollback()
                            Throw
                        End Try
                    End Using
                    'Force code to be recent
                    If updateComplete Then
                        Me.AcceptChanges()
                        Me.Refresh()
                    End If
                End Using
            Catch ex As SqlClient.SqlException
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                ' Later calls skip database work once this flag is cleared.
                Valvivio.DAL.DbExtensions.DatabaseState.CanConnect = False
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Support Save during transactions -- Special Case for this class
    ''' </summary>
    Friend Overloads Sub Save(transaction As System.Data.Common.DbTransaction)
        ' An audit entry left over from an earlier failed save is discarded so it is not written
        ' twice.
        If _sysTransaction IsNot Nothing Then
            _sysTransaction.RejectChanges() 'Removed any previous sysTransactions
        End If
        If _wasModified Then
            _sysTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.UpdateTransaction, New List(Of Object) From {Me}, _propertyHistory, Nothing, "", "")
            _sysTransaction.Save(transaction)
            Valvivio.DAL.ValvivioIdentity.Save(_row, transaction)
        End If
        ' The password is written after the row save, inside the same transaction as the row.
        If _row.RowState <> DataRowState.Deleted AndAlso (_passWasReset) Then
            Valvivio.DAL.ValvivioIdentity.ResetPassword(UserName, Password, transaction)
        End If
    End Sub
    ''' <summary>
    ''' This deletes the current identity from the database and should not be saved after being called
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        Valvivio.DAL.ValvivioIdentity.Delete(_row)
        _wasModified = True 'Use WasModified instead of row state to check whether the identity row should update the UI
        _passWasReset = False
    End Sub
    Public Overrides Function GetHashCode() As Integer
        ' Equality of hash codes follows the record ID, not the name.
        Return Me.ID.GetHashCode
    End Function
    ''' <summary>
    ''' Calling this method is similar to re-pulling this record from the database
    ''' </summary>
    Friend Overloads Sub AcceptChanges()
        _row.AcceptChanges()
        _wasModified = False
        _passWasReset = False
        If _sysTransaction IsNot Nothing Then
            _sysTransaction.AcceptChanges()
            _sysTransaction = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Use this to abort changes not saved to the database yet
    ''' </summary>
    Public Overrides Sub RejectChanges()
        ' Detached and Unchanged rows have nothing to roll back, so only the tracking state is
        ' cleared.
        If Not _row.RowState = DataRowState.Detached And Not _row.RowState = DataRowState.Unchanged Then
            MyBase.RejectChanges()
        End If
        If _sysTransaction IsNot Nothing Then
            _sysTransaction.RejectChanges()
            _sysTransaction = Nothing
        End If
        _wasModified = False
        _passWasReset = False
    End Sub
    ''' <summary>
    ''' This pulls updated data into this source code instance to keep it recent
    ''' </summary>
    Friend Overloads Sub Refresh(ByVal keepChanges As Boolean)
        If Me.Name IsNot Nothing Then
            Valvivio.DAL.ValvivioIdentity.Populate(Me.Name, keepChanges)
        End If
    End Sub
    ''' <summary>
    ''' Update code to latest version
    ''' </summary>
    Friend Overloads Sub Refresh()
        Me.Refresh(False)
    End Sub
    ''' <summary>
    ''' This method is not supported by this class
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        Throw New NotImplementedException
    End Sub
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        Throw New NotImplementedException
    End Sub
    Public Overrides Function Validate(validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
        If IsDBNull(_row("Password")) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"Password"}, Utils.DataValidationResourceManager.GetString("PasswordRequired")))
        Else
            If String.IsNullOrWhiteSpace(_row("Password")) Then
                validationErrors.Add(New ValvivioValidationError(Me, {"Password"}, Utils.DataValidationResourceManager.GetString("PasswordRequired")))
            Else
                ' This checks the stored hash, not the plain text that was entered.
                If _row("Password").Length > 255 Then
                    validationErrors.Add(New ValvivioValidationError(Me, {"Password"}, Utils.DataValidationResourceManager.GetString("PasswordLength")))
                End If
            End If
        End If
        If Me.IsNew Then
            'Ensure the same user name does not exist whether the user name changes before attempting to save
            If Not String.IsNullOrEmpty(Me.UserName) AndAlso Valvivio.DAL.ValvivioIdentity.UserNameExists(Me.UserName) Then
                validationErrors.Add(New ValvivioValidationError(Me, {"UserName"}, Utils.DataValidationResourceManager.GetString("UserNameAlreadyExists")))
            End If
        End If
        ' Base validation runs after the password and name checks and decides the result.
        Return MyBase.Validate(validationErrors)
    End Function
    ''' <summary>
    ''' This section provides override to track the password resets sans salt/hash
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Audit entries show only the user name, never the hash or salt.
        If Not String.IsNullOrEmpty(Me.Name) Then
            Return Me.Name
        End If
        Return Valvivio.Utils.GetResource("ValvivioPrincipal")
    End Function


    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.ReleasePropertyHistory()
                _authenticated = False
                _authenticationType = String.Empty
                _wasModified = False
                _passWasReset = False
                If _sysTransaction IsNot Nothing Then
                    _sysTransaction.Dispose()
                    _sysTransaction = Nothing
                End If
                ' The row is released only when no other connection still uses this user name.
                If Valvivio.DAL.ValvivioPrincipals.PrincipalSoftwareConnectionsCount(Name) = 0 AndAlso _row IsNot Nothing Then
                    If _validationErrors IsNot Nothing Then
                        _validationErrors.Clear()
                        _validationErrors = Nothing
                    End If
                    ' A row that is not in its table is cancelled; otherwise it is removed from
                    ' the table.
                    If _row.Table.Rows.IndexOf(_row) = -1 Then
                        _row.CancelEdit()
                    Else
                        _row.Table.Rows.Remove(_row)
                    End If
                    _row = Nothing
                End If
            End If

        End If
        ' This is set even when disposing is False, so a second call does nothing.
        disposedValue = True
    End Sub
#End Region




End Class
