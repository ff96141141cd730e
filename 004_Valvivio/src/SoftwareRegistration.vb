' Holds the process-wide registration state for the installed software: the customer and dealer
' contacts and two license lists. All of them live in shared fields that are created lazily on
' first property read and then reused. Read-only properties answer licensing questions (trial
' time, registration, enterprise lockout, SQL edition) from those cached lists and from database
' counts. Save, Refresh, RejectChanges, Validate and Register act only on objects already created;
' Save and Register write them in one database transaction and roll back on failure. A shared
' modified flag is set by change events from the contacts and lists and is cleared after a
' successful save, a rejection or some registrations.
Imports System.ComponentModel
Imports System.Data.Common
Imports Valvivio.Enums

Public Class SoftwareRegistration
    ''' <summary>
    ''' Filled lazily by the matching public properties; the methods below skip any of these four
    ''' that is still Nothing, so an object never read is never saved, validated or registered.
    ''' </summary>
    Private Shared _customerContact As CustomerContact
    Private Shared _dealerContact As DealerContact
    Private Shared _licenses As LicenseList
    Private Shared _additionalLicenses As LicenseList
    ''' <summary>
    ''' Cache of the first Basic license found in Licenses; it is assigned only by _basicLicense and
    ''' is not cleared anywhere in this class, including Refresh.
    ''' </summary>
    Private Shared _basic As License
    ''' <summary>
    ''' Set by the change handlers below. Refresh, Validate and ValidateForRegistration capture and
    ''' restore it around their work so their own events leave it as it was.
    ''' </summary>
    Private Shared _wasModified As Boolean
    ''' <summary>
    ''' Cached machine key built by MachineKey; Register empties it after a committed registration
    ''' so the next read builds a fresh one.
    ''' </summary>
    Private Shared _mkey As String
    Private Const DemoLicenseValue As String = "DEMO-LICENSE-KEY-PLACEHOLDER"
    Private Const CYVORIALicense As String = "SPECIAL-LICENSE-KEY-PLACEHOLDER"

#Region "Properties"

    ''' <summary>
    ''' The comparison ignores case, and the result is False when no Basic license exists.
    ''' </summary>
    Public Shared ReadOnly Property IsCYVORIALicense() As Boolean
        Get

            Dim _is As Boolean = False
            If Not _basicLicense Is Nothing AndAlso String.Compare(_basicLicense.LicenseValue, CYVORIALicense, True) = 0 Then
                _is = True
            End If
            Return _is
        End Get
    End Property

    ''' <summary>
    ''' Queries only while nothing is cached and the list exists; with no Basic license it returns
    ''' Nothing and queries again on each read. If several Basic licenses exist, the first match is
    ''' kept.
    ''' </summary>
    Private Shared ReadOnly Property _basicLicense As License
        Get
            If _basic Is Nothing AndAlso Not Licenses Is Nothing Then
                Dim basicLicense = From l As License In Licenses
                    Where l.Type = LicenseType.Basic
                    Select l
                If basicLicense.Count > 0 Then
                    _basic = basicLicense(0)
                End If
            End If
            Return _basic
        End Get
    End Property

    Public Shared ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    Public Shared ReadOnly Property BasicSoftwareIsRegistered() As Boolean
        Get
            If _basicLicense Is Nothing Then
                Return False
            Else
                Return _basicLicense.IsRegistered
            End If
        End Get
    End Property

    Public Shared ReadOnly Property TrialPeriodExpired() As Boolean
        Get
            Dim _expired As Boolean = True

            ' With no Basic license the trial counts as expired. Example: created 29 days ago
            ' gives TrialTimeLeft 1, so not expired; at 30 days it gives 0, so expired.
            If Not _basicLicense Is Nothing Then
                'Check the license first as a full license may be installed already
                If _basicLicense.IsRegistered Then
                    _expired = False
                Else
                    'Need to also check for expired TRIAL licenses, since this code is called on an empty
                    'install before registration TrialTimeLeft will be 0 if the trial period has
                    'expired
                    If TrialTimeLeft <> 0 Then
                        _expired = False
                    End If

                End If
            End If

            Return _expired

        End Get
    End Property

    Public Shared ReadOnly Property EnterpriseLockoutEnabled() As Boolean
        Get
            ' Reloads the additional licenses from the database on every read, then checks whether
            ' any registered license is one of the three enterprise client types.
            If Not AdditionalLicenses Is Nothing Then
                AdditionalLicenses.Refresh(False)
                Dim _validEnterpriseLicense = From al As License In AdditionalLicenses
                    Where al.IsRegistered = True AndAlso (al.Type = LicenseType.EnterpriseSingleClient Or al.Type = LicenseType.EnterpriseFivePackClient Or al.Type = LicenseType.EnterpriseTenPackClient)

                Return _validEnterpriseLicense.Count > 0

            End If
            Return False
        End Get
    End Property

    Public Shared ReadOnly Property ReverseNetworkLicenseUsageInformation() As String
        Get
            Dim _licenseUsageString As String = String.Empty
            ' Returns an empty string when no reverse network licenses exist; otherwise the
            ' resource pattern gets remaining then total, e.g. 10 total and 3 used gives 7 and 10.
            Dim _numLicensesTotal As Integer = DAL.AvailableLicenses.NumReverseNetworkLicensesTotal

            If _numLicensesTotal > 0 Then

                Dim _numLicensesUsed As Integer = DAL.AvailableLicenses.ReverseNetworkLicensesUsed
                _licenseUsageString = String.Format(Utils.GetResource("ReverseNetworkLicenseUsageInformation"), (_numLicensesTotal - _numLicensesUsed).ToString, _numLicensesTotal.ToString)
            End If
            Return _licenseUsageString
        End Get
    End Property

    Public Shared ReadOnly Property HardwareLicenseAvailable() As Boolean
        Get
            Dim _available As Boolean = True

            'Check that we still have hardware licenses to 'sell'
            If EnterpriseLockoutEnabled Then
                ' Without enterprise lockout no limit applies and the result stays True.
                _available = AssignableEnterpriseLicense.NewPanelLicenseAvailable
            End If

            Return _available
        End Get
    End Property

    Public Shared ReadOnly Property EnterpriseLicenseUseageInformation() As String
        Get
            Dim _licenseUsageString As String = String.Empty
            ' Same layout as ReverseNetworkLicenseUsageInformation: remaining and total lockout
            ' licenses, or an empty string when the total is zero or less.
            Dim _numLicensesTotal As Integer = DAL.AvailableLicenses.NumEnterpriseLockoutLicensesTotal

            If _numLicensesTotal > 0 Then

                Dim _numLicensesUsed As Integer = DAL.AvailableLicenses.NumEnterpriseLockoutLicensesUsed
                _licenseUsageString = String.Format(Utils.GetResource("EnterpriseLockoutLicenseUsageInformation"), (_numLicensesTotal - _numLicensesUsed).ToString, _numLicensesTotal.ToString)
            End If

            Return _licenseUsageString

        End Get
    End Property

    Public Shared ReadOnly Property Licenses() As LicenseList
        Get
            ' The first read creates the list and wires its events to the modified flag. Later
            ' reads reload it from the database whenever it is still empty and a connection is
            ' possible, so each such read goes to the database until a license appears.
            If _licenses Is Nothing Then
                _licenses = New LicenseList(False)
                AddHandler _licenses.ChildPropertyChanged, AddressOf ItemWasChanged
                AddHandler _licenses.CollectionChanged, AddressOf CollectionWasChanged
            Else
                If DAL.DbExtensions.DatabaseState.CanConnect AndAlso _licenses.Count = 0 Then
                    'License installed in the middle of a session so refresh
                    _licenses.Refresh(False)
                End If
            End If

            Return _licenses

        End Get
    End Property

    Public Shared ReadOnly Property AdditionalLicenses() As LicenseList
        Get
            If _additionalLicenses Is Nothing Then
                ' Created with True where the main list uses False; unlike Licenses, this list is
                ' not reloaded here when it is empty.
                _additionalLicenses = New LicenseList(True)
                AddHandler _additionalLicenses.ChildPropertyChanged, AddressOf ItemWasChanged
                AddHandler _additionalLicenses.CollectionChanged, AddressOf CollectionWasChanged
            End If

            Return _additionalLicenses

        End Get
    End Property

    ''' <summary>
    ''' The customer's contact, read once from the database (Nothing while none is stored); an edit
    ''' of it marks the registration as modified.
    ''' </summary>
    Public Shared ReadOnly Property CustomerContact() As CustomerContact
        Get
            If _customerContact Is Nothing Then
                ' A Nothing result is not cached, so each read asks the database again until a
                ' contact exists; the handler is attached once, when a contact is first stored.
                _customerContact = DAL.ApplicationContact.GetCustomerContact()
                If _customerContact IsNot Nothing Then AddHandler _customerContact.PropertyChanged, AddressOf ItemWasChanged
            End If

            Return _customerContact

        End Get
    End Property

    ''' <summary>
    ''' The dealer's contact, read like CustomerContact.
    ''' </summary>
    Public Shared ReadOnly Property DealerContact() As DealerContact
        Get
            If _dealerContact Is Nothing Then
                _dealerContact = DAL.ApplicationContact.GetDealerContact()
                If _dealerContact IsNot Nothing Then AddHandler _dealerContact.PropertyChanged, AddressOf ItemWasChanged
            End If

            Return _dealerContact

        End Get
    End Property

    Public Shared ReadOnly Property TrialTimeLeft() As Integer
        Get

            Dim _days As Integer

            ' Counts whole days since the Basic license was created: 10 days ago gives 20, more
            ' than 30 days gives 0, and no Basic license gives 0.
            If Not _basicLicense Is Nothing Then

                'On returning to a timed out system when the trial period has expired.
                If Now.Subtract(_basicLicense.DateCreated).Days > 30 Then
                    Return 0
                Else

                    'Initial Trial Login.

                    _days = 30 - Now.Subtract(_basicLicense.DateCreated).Days

                    ' This branch needs Days to be -2 or lower, a creation date at least two whole
                    ' days after the current time, so that 30 minus Days exceeds 31. Example: Days
                    ' = -2 gives 32, which is then forced to 0.
                    If (_days > 31) Then

                        'If we are past the Trial period perform an update on the Basic License Enabled Date
                        'This block of code is for instances where the software is distributed on a DVD and the
                        'customer fails to register the software for more then 30+ days past the original trial
                        'period.
                        If Not _basicLicense.IsRegistered Then DAL.License.UpdateBasicLicenseCreateDate()
                        _days = 0
                    End If

                    Return _days

                End If

            Else
                Return 0

            End If

        End Get
    End Property

    Public Shared ReadOnly Property DatabaseTypeIsValid() As Boolean
        Get

            'We only need to check the Databsae's ServerType Once, if the user fixes the DB/License
            'Issue they will receive a Restart Directive from the Application.
            If Not _dbTypeCheckRetrieved Then

                'Check if the Database is MSSQL Express and/or the user is Licensed for  FULL SQL
                If Not IsLicensedFor(Enums.LicenseType.FullSQL) AndAlso Not DAL.DatabaseMaintenance.IsSQLServerExpress Then

                    'We have a Full SQL Server installed, but are UnLicensed....throw up a warning message.
                    _dbTypeCheck = False

                Else

                    'We have either a Full SQL Server install and are Licensed (or not), and have MSSQL Express
                    'installed.
                    _dbTypeCheck = True

                End If

                _dbTypeCheckRetrieved = True

            End If

            Return _dbTypeCheck
        End Get
    End Property

    ''' <summary>
    ''' Backing cache for DatabaseTypeIsValid; the first field says whether the second holds a
    ''' computed result.
    ''' </summary>
    Private Shared _dbTypeCheckRetrieved As Boolean = False
    Private Shared _dbTypeCheck As Boolean = False

    Public Shared ReadOnly Property MachineKey() As String
        Get
            ' Built once per cache lifetime from a random generator seeded by the current UTC tick
            ' count; each part is written as a decimal number with no separators.
            If String.IsNullOrEmpty(_mkey) Then

                Dim r1, r2, r3, r4, r5, r6 As Integer
                Dim r As Random
                Dim strSource As String
                Dim dtNow As DateTime = DateTime.UtcNow
                r = New Random(CInt(dtNow.Ticks Mod Integer.MaxValue))
                ' Zero-padded string of a value from 1 to 100000000; only its last four characters
                ' are used.
                strSource = Format(r.Next(100000000) + 1, "00000000")

                r1 = r.Next(27) + 1
                r2 = r.Next(20) + 1
                ' Example: strSource 04217315 gives 7315, and r3 = 7315 * 3 = 21945.
                r3 = CInt(strSource.Substring(strSource.Length - 4)) * 3
                r4 = r.Next(14) + 1
                r5 = Environment.MachineName.Length
                r6 = r.Next(27) + 1

                ' Concatenates r1, the four digits, r2, r3, r4, and the machine-name length plus
                ' r6. Example: r1=5, r2=12, r4=3, a four-letter machine name and r6=10 give 5,
                ' 7315, 12, 21945, 3, 14, that is 573151221945314.
                _mkey = String.Format("{0}{1}{2}{3}{4}{5}", r1.ToString("d"), strSource.Substring(strSource.Length - 4), r2.ToString("d"), r3.ToString, r4.ToString("d"), (r5 + r6).ToString("d"))
            End If

            Return _mkey

        End Get
    End Property

    Public Shared ReadOnly Property DealerDemoLicense() As Boolean
        Get
            ' Reads the cached _basic field directly, so this stays False until _basicLicense has
            ' been evaluated at least once.
            If Not _basic Is Nothing Then
                If _basic.LicenseValue = DemoLicenseValue Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

#End Region

#Region "Public Methods/Functions"

    Public Shared Sub Save()
        ' Only a ValvivioPrincipal in the Master role may save. Any other principal ends the call
        ' with an exception.
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Throw New Security.SecurityException
        End If

        ' Set only after the commit, so the accept-and-refresh steps below run only when
        ' everything was written.
        Dim saved As Boolean = False

        ' Nothing is written when the database is marked unreachable; the contacts, then the main
        ' list, then the additional list are saved in that order within one transaction.
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using dbConnection As DbConnection = DAL.Common.GetNewConnectionNoSQLServerCheck
                    dbConnection.Open()
                    Using dbTransaction As DbTransaction = dbConnection.BeginTransaction
                        Try
                            If Not _customerContact Is Nothing Then
                                _customerContact.Save(dbTransaction)
                            End If
                            If Not _dealerContact Is Nothing Then
                                _dealerContact.Save(dbTransaction)
                            End If
                            If Not _licenses Is Nothing Then
                                _licenses.Save(dbTransaction)
                            End If
                            If Not _additionalLicenses Is Nothing Then
                                _additionalLicenses.Save(dbTransaction)
                            End If
                            ' The commit happens only after all four saves succeed; any exception
                            ' in between rolls every write back.
                            dbTransaction.Commit()
                            saved = True
                        Catch dbcx As DBConcurrencyException
                            dbTransaction.Rollback()
                            ' A concurrency conflict becomes ValvivioConcurrencyException after
                            ' rollback, without logging.
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            dbTransaction.Rollback()
                            Throw ex
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ' A SqlException rethrown by the inner handler is logged again here. The database
                ' is then marked unreachable and the call returns without raising, so in-memory
                ' changes stay pending and the modified flag stays set.
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            If saved Then
                If Not _customerContact Is Nothing Then
                    ' Marks the saved state as current before each object is reloaded from the
                    ' database.
                    _customerContact.AcceptChanges()
                End If
                If Not _dealerContact Is Nothing Then
                    _dealerContact.AcceptChanges()
                End If
                If Not _licenses Is Nothing Then
                    _licenses.AcceptChanges()
                End If
                If Not _additionalLicenses Is Nothing Then
                    _additionalLicenses.AcceptChanges()
                End If
                If Not _customerContact Is Nothing Then
                    _customerContact.Refresh(False)
                End If
                If Not _dealerContact Is Nothing Then
                    _dealerContact.Refresh(False)
                End If
                If Not _licenses Is Nothing Then
                    _licenses.Refresh(False)
                End If
                If Not _additionalLicenses Is Nothing Then
                    _additionalLicenses.Refresh(False)
                End If
                ' Cleared last, after the refreshes, so change events raised while reloading don't
                ' leave the registration marked modified.
                _wasModified = False
            End If
        End If
    End Sub

    Public Shared Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        ' If the connection is lost part-way, the exception is swallowed and the restore of the
        ' modified flag below is skipped.
        Try
            ' Contacts honour keepChanges, but both license lists are always reloaded discarding
            ' local edits. The flag is captured here because reloading raises change events.
            Dim modifiedBefore As Boolean = _wasModified
            If Not _customerContact Is Nothing Then
                _customerContact.Refresh(keepChanges)
            End If
            If Not _dealerContact Is Nothing Then
                _dealerContact.Refresh(keepChanges)
            End If
            If Not _licenses Is Nothing Then
                _licenses.Refresh(False)
            End If
            If Not _additionalLicenses Is Nothing Then
                _additionalLicenses.Refresh(False)
            End If
            ' Forces DatabaseTypeIsValid and the DAL's own check to be recomputed on their next
            ' use.
            _dbTypeCheckRetrieved = False
            DAL.Common._dbTypeCheckRetrieved = False
            _wasModified = modifiedBefore
        Catch ex As ValvivioDatabaseConnectionLostException
            'no need to do anything else
        End Try

    End Sub

    ''' <summary>
    ''' Discards local edits on every created object and clears the modified flag; nothing is
    ''' written to the database.
    ''' </summary>
    Public Shared Sub RejectChanges()
        If Not _customerContact Is Nothing Then
            _customerContact.RejectChanges()
        End If
        If Not _dealerContact Is Nothing Then
            _dealerContact.RejectChanges()
        End If
        If Not _licenses Is Nothing Then
            _licenses.RejectChanges()
        End If
        If Not _additionalLicenses Is Nothing Then
            _additionalLicenses.RejectChanges()
        End If
        _wasModified = False
    End Sub

    Public Shared Sub Register()
        ' This overload always throws; registration goes through the overload that collects
        ' validation errors.
        Throw New NotImplementedException("This method is not implemented: please use the Register method that takes a list of Valvivio Validation Errors")
    End Sub

    Public Shared Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' Captured so change events fired during validation don't alter the modified flag.
        Dim modifiedBefore As Boolean = _wasModified

        ' A Nothing list is replaced by a local one the caller never sees, but the result still
        ' reports whether any error was found. Errors already in a passed list also make the
        ' result False.
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        If Not _licenses Is Nothing Then
            _licenses.Validate(validationErrors)
        End If

        If Not _additionalLicenses Is Nothing Then
            _additionalLicenses.Validate(validationErrors)
        End If

        If Not _customerContact Is Nothing Then
            _customerContact.Validate(validationErrors)
        End If

        If Not _dealerContact Is Nothing Then
            _dealerContact.Validate(validationErrors)
        End If

        _wasModified = modifiedBefore

        Return validationErrors.Count = 0

    End Function

    Public Shared Function ValidateForRegistration(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim modifiedBefore As Boolean = _wasModified

        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        ' License lists use their registration rules while contacts use ordinary validation; the
        ' enterprise seat count is checked afterwards.
        If Not _licenses Is Nothing Then
            _licenses.ValidateForRegistration(validationErrors)
        End If

        If Not _additionalLicenses Is Nothing Then
            _additionalLicenses.ValidateForRegistration(validationErrors)
        End If

        If Not _customerContact Is Nothing Then
            _customerContact.Validate(validationErrors)
        End If

        If Not _dealerContact Is Nothing Then
            _dealerContact.Validate(validationErrors)
        End If

        ' Selects enterprise client licenses that have a license body and either an unlock code or
        ' a registered state.
        Dim unregisteredEnterpriseLicensesNotRegistered = From adl As License In _additionalLicenses
            Where _
            (adl.Type = LicenseType.EnterpriseSingleClient Or adl.Type = LicenseType.EnterpriseFivePackClient Or adl.Type = LicenseType.EnterpriseTenPackClient) AndAlso _
            (Not String.IsNullOrEmpty(adl.LicenseBody) And (Not String.IsNullOrEmpty(adl.UnlockCode) Or adl.IsRegistered))
            Select adl
        ' The seat check runs only when such licenses exist and none of them is registered yet.
        If unregisteredEnterpriseLicensesNotRegistered.Count > 0 AndAlso unregisteredEnterpriseLicensesNotRegistered.FirstOrDefault(Function(l)
                                                                  Return l.IsRegistered
                                                              End Function) Is Nothing Then
            'Validate the number of Enterprise Lockout Panels in the database:
            Dim numCurrentPanels As Integer = DAL.Panel.NumberOfExistingValvivioPanels
            ' A negative count is treated as a failed lookup and aborts validation with an
            ' exception.
            If numCurrentPanels < 0 Then
                Throw New IndexOutOfRangeException("Unable to retrieve the number of panels in the system")
            End If

            Dim addedEnterPriseLicenses As Integer = 0
            ' Seats per license: single 1, five-pack 5, ten-pack 10. Example: one five-pack and
            ' one single give 6 seats; with 8 existing panels that is too few, so an error is
            ' added against the additional list's Items.
            For Each enterpriseLicense As License In unregisteredEnterpriseLicensesNotRegistered
                Select Case enterpriseLicense.Type
                    Case LicenseType.EnterpriseSingleClient
                        addedEnterPriseLicenses += 1
                    Case LicenseType.EnterpriseFivePackClient
                        addedEnterPriseLicenses += 5
                    Case LicenseType.EnterpriseTenPackClient
                        addedEnterPriseLicenses += 10
                End Select
            Next

            If addedEnterPriseLicenses < numCurrentPanels Then
                validationErrors.Add(New ValvivioValidationError(AdditionalLicenses, New String() {"Items"}, Utils.GetDataValidationResource("NotEnoughLockoutLicenses")))
            End If

        End If

        _wasModified = modifiedBefore

        Return validationErrors.Count = 0

    End Function

    Public Shared Function Register(ByVal validationErrors As List(Of ValvivioValidationError)) As Enums.SoftwareTypeRegistered

        ' Reports which kinds of license became newly registered; every failure path returns
        ' NoLicenseRegistered or throws.
        Dim softwareRegistered As Enums.SoftwareTypeRegistered = Enums.SoftwareTypeRegistered.NoLicenseRegistered

        ' Requires a ValvivioPrincipal in the Administrator or Master role.
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse _
        Not (Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Or Threading.Thread.CurrentPrincipal.IsInRole("Master")) Then
            Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If

        Dim status As Boolean = False

        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        ' peform a save so licenses are in the database when persisted in ValidateForRegistration
        If validationErrors.Count = 0 Then
            Save()
        End If

        ' Any error collected here blocks the transaction; if the database is unreachable, the
        ' method returns NoLicenseRegistered without trying.
        ValidateForRegistration(validationErrors)

        If DAL.DbExtensions.DatabaseState.CanConnect Then

            If validationErrors.Count = 0 Then

                Try
                    Using dbConnection As DbConnection = DAL.Common.GetNewConnectionNoSQLServerCheck
                        dbConnection.Open()
                        Using dbTransaction As DbTransaction = dbConnection.BeginTransaction
                            Try
                                'Basic license must be registered first for all other licenses to be registered.
                                If Not _licenses Is Nothing Then
                                    ' Counting registered licenses before and after separates new
                                    ' registrations from existing ones. Example: 1 before and 3
                                    ' after gives ModuleLicense; 1 and 1 gives no new type.
                                    Dim numModuleLicensesAlreadyRegistered = Aggregate lnc As License In _licenses
                                       Where lnc.IsRegistered
                                       Into Count()
                                    _licenses.Register(MachineKey, validationErrors, Nothing, dbTransaction)
                                    Dim numModuleLicenses = Aggregate lnc As License In _licenses
                                       Where lnc.IsRegistered
                                       Into Count()
                                    ' True whenever any license in the list is registered, new or
                                    ' not; this later drives contact registration and the
                                    ' post-commit reload.
                                    status = numModuleLicenses > 0
                                    If numModuleLicenses > numModuleLicensesAlreadyRegistered Then
                                        softwareRegistered = Enums.SoftwareTypeRegistered.ModuleLicense
                                    End If
                                End If

                                ' Additional licenses are registered only once the Basic license
                                ' is registered. They receive the IDs of enterprise lockout panels
                                ' not yet claimed, read inside the same transaction.
                                If Not _additionalLicenses Is Nothing AndAlso _basicLicense.IsRegistered Then
                                    Dim numAdditionalLicensesAlreadyRegistered = (From lnc As License In _additionalLicenses
                                        Where lnc.IsRegistered
                                        Select lnc).Count
                                    Dim registerableLicenses = (From lnc As License In _additionalLicenses
                                        Where _
                                        (lnc.Type = LicenseType.EnterpriseSingleClient Or lnc.Type = LicenseType.EnterpriseFivePackClient Or lnc.Type = LicenseType.EnterpriseTenPackClient) AndAlso _
                                        (Not String.IsNullOrEmpty(lnc.LicenseBody) And (Not String.IsNullOrEmpty(lnc.UnlockCode)))
                                        Select lnc)
                                    _additionalLicenses.Register(MachineKey, validationErrors, DAL.Panel.UnclaimedEnterpriseLockoutPanelIDs(dbTransaction), dbTransaction)
                                    Dim numAdditionalLicenses = (From lnc As License In _additionalLicenses
                                        Where lnc.IsRegistered
                                        Select lnc).Count
                                    ' Example: a new module license plus a new additional license
                                    ' yields ModuleAndAdditionalLicense; a new additional license
                                    ' alone yields AdditionalLicense.
                                    If numAdditionalLicenses > numAdditionalLicensesAlreadyRegistered Then
                                        status = True 'This allows us to set a flag to re-constitute the license list
                                        'if we only installed AL.
                                        If softwareRegistered = Enums.SoftwareTypeRegistered.ModuleLicense Then
                                            softwareRegistered = Enums.SoftwareTypeRegistered.ModuleAndAdditionalLicense
                                        Else
                                            softwareRegistered = Enums.SoftwareTypeRegistered.AdditionalLicense
                                        End If
                                    End If

                                End If
                                ' Contacts are written only when at least one license is
                                ' registered.
                                If status Then
                                    If Not _customerContact Is Nothing Then
                                        _customerContact.Register(dbTransaction)
                                    End If
                                    If Not _dealerContact Is Nothing Then
                                        _dealerContact.Register(dbTransaction)
                                    End If
                                End If
                                ' The license Register calls may add errors; any error rolls the
                                ' whole transaction back and rejects local changes on all four
                                ' objects.
                                If validationErrors.Count = 0 Then
                                    dbTransaction.Commit()
                                    If softwareRegistered <> Enums.SoftwareTypeRegistered.NoLicenseRegistered Then
                                        ' Clearing the cached key makes MachineKey generate a new
                                        ' one on its next read.
                                        _mkey = String.Empty
                                    End If
                                Else
                                    'Rolled Back.
                                    dbTransaction.Rollback()
                                    If Not _additionalLicenses Is Nothing Then
                                        _additionalLicenses.RejectChanges()
                                    End If
                                    If Not _licenses Is Nothing Then
                                        _licenses.RejectChanges()
                                    End If
                                    If Not _customerContact Is Nothing Then
                                        _customerContact.RejectChanges()
                                    End If
                                    If Not _dealerContact Is Nothing Then
                                        _dealerContact.RejectChanges()
                                    End If
                                    softwareRegistered = Enums.SoftwareTypeRegistered.NoLicenseRegistered
                                End If
                            Catch dbcx As DBConcurrencyException
                                ' Handled as in Save, but local edits on all four objects are also
                                ' rejected before the conflict is reported.
                                dbTransaction.Rollback()
                                If Not _additionalLicenses Is Nothing Then
                                    _additionalLicenses.RejectChanges()
                                End If
                                If Not _licenses Is Nothing Then
                                    _licenses.RejectChanges()
                                End If
                                If Not _customerContact Is Nothing Then
                                    _customerContact.RejectChanges()
                                End If
                                If Not _dealerContact Is Nothing Then
                                    _dealerContact.RejectChanges()
                                End If
                                softwareRegistered = Enums.SoftwareTypeRegistered.NoLicenseRegistered
                                Throw New ValvivioConcurrencyException
                            Catch ex As Exception
                                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                                dbTransaction.Rollback()
                                If Not _additionalLicenses Is Nothing Then
                                    _additionalLicenses.RejectChanges()
                                End If
                                If Not _licenses Is Nothing Then
                                    _licenses.RejectChanges()
                                End If
                                If Not _customerContact Is Nothing Then
                                    _customerContact.RejectChanges()
                                End If
                                If Not _dealerContact Is Nothing Then
                                    _dealerContact.RejectChanges()
                                End If
                                softwareRegistered = Enums.SoftwareTypeRegistered.NoLicenseRegistered
                                Throw ex
                            End Try
                        End Using
                    End Using
                Catch ex As SqlClient.SqlException
                    ' Same handling as in Save: the error is logged, the database is marked
                    ' unreachable and NoLicenseRegistered is returned.
                    ErrorManagement.LogError(ex.ToString)
                    DAL.DbExtensions.DatabaseState.CanConnect = False
                    softwareRegistered = Enums.SoftwareTypeRegistered.NoLicenseRegistered
                    Return softwareRegistered
                End Try

                If status Then

                    'License table only contains SoftwareUsed or SoftwareLimited licenses, list is used to reset the UI when we
                    'install additional licenses only.
                    _dbTypeCheckRetrieved = False
                    ' The registered licenses may now include FullSQL, so both cached
                    ' database-type checks are reset.
                    DAL.Common._dbTypeCheckRetrieved = False

                    Dim licenseModPresent, licenseAdditPresent As IEnumerable(Of License)
                    licenseModPresent = Nothing
                    licenseAdditPresent = Nothing

                    If Not _licenses Is Nothing Then
                        _licenses.AcceptRegisterChanges()
                        ' These queries are deferred, so the Count calls below evaluate
                        ' WasModified only after Refresh has reloaded the lists.
                        licenseModPresent = (From lic As License In _licenses
                            Where lic.WasModified
                            Select lic)
                    End If

                    If Not _additionalLicenses Is Nothing Then
                        _additionalLicenses.AcceptRegisterChanges()
                        licenseAdditPresent = (From lic As License In _additionalLicenses
                            Where lic.WasModified
                            Select lic)
                    End If

                    If Not _customerContact Is Nothing Then
                        _customerContact.AcceptChanges()
                    End If

                    If Not _dealerContact Is Nothing Then
                        _dealerContact.AcceptChanges()
                    End If

                    ' Reloads everything from the database; Refresh restores the flag it found, so
                    ' only the test below can clear it.
                    Refresh(False)

                    'Check to see if we are reconstituting a Basic or Additional Customer list.
                    If Not licenseAdditPresent Is Nothing AndAlso licenseAdditPresent.Count = 0 AndAlso Not licenseModPresent Is Nothing AndAlso licenseModPresent.Count = 0 Then
                        _wasModified = False
                    End If

                End If
            Else
                ' Reached when validation produced errors while the database was reachable.
                softwareRegistered = Enums.SoftwareTypeRegistered.NoLicenseRegistered
                Return softwareRegistered
            End If
        End If
        Return softwareRegistered
    End Function

#End Region

#Region "Private Methods/Functions"

    Private Shared Sub PropertyWasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        'Added with the code change for local data validation errors
        If e.PropertyName = "LastRefreshed" Then Exit Sub
        ' A reload timestamp alone never marks the registration modified; every other property
        ' name does.
        _wasModified = True
    End Sub

    Private Shared Sub CollectionWasChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        ' Any add, remove or reset in either license list marks the registration modified.
        _wasModified = True
    End Sub

    Private Shared Sub ItemWasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        'Added with the code change for local data validation errors
        If e.PropertyName = "LastRefreshed" Then Exit Sub
        ' This is the handler attached to the contacts and both license lists, so it is the path
        ' that sets the flag for their property edits.
        _wasModified = True
    End Sub

#End Region

#Region "Functions/Methods"

    Public Shared Function IsLicensedFor(ByVal licenseName As String) As Boolean

        Dim _licenseType As Enums.LicenseType
        Dim _isLicensed As Boolean = False

        ' Maps a name to a license type, with Scanning mapping to CardScanning; an unknown name
        ' returns False at once.
        Select Case licenseName
            Case "Basic"
                _licenseType = Enums.LicenseType.Basic
            Case "Enterprise"
                _licenseType = Enums.LicenseType.Enterprise
            Case "Web"
                _licenseType = Enums.LicenseType.Web
            Case "Video"
                _licenseType = Enums.LicenseType.Video
            Case "ActiveDirectory"
                _licenseType = Enums.LicenseType.ActiveDirectory
            Case "Intrusion"
                _licenseType = Enums.LicenseType.Intrusion
            Case "Scanning"
                _licenseType = Enums.LicenseType.CardScanning
            Case "FullSQL"
                _licenseType = Enums.LicenseType.FullSQL
            Case Else
                Return False
        End Select

        ' Only the main Licenses list is searched, and only registered licenses count; reading
        ' Licenses may reload it from the database when it is empty.
        If Not Licenses Is Nothing Then
            Dim matchingLicenses = From l As License In Licenses
                Where l.Type = _licenseType AndAlso l.IsRegistered
                Select l
            If matchingLicenses.Count > 0 Then
                _isLicensed = True
            End If
        End If

        Return _isLicensed

    End Function
    ''' <summary>
    ''' Function to determine if a given license is enabled in the database
    ''' </summary>
    ''' <param name="licenseType">The license you wish to check for: Type Valvivio.Enums.LicenseType </param>
    ''' <returns>boolean value to indicate the existence of the license: Type boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function IsLicensedFor(ByVal licenseType As Enums.LicenseType) As Boolean
        ' An undefined enum value returns False without reading the list; otherwise the check
        ' matches the string overload.
        If Not [Enum].IsDefined(GetType(Enums.LicenseType), licenseType) OrElse
            Licenses Is Nothing Then
            Return False
        End If

        Dim matchingLicenses = From l As License In Licenses
                Where l.Type = licenseType AndAlso l.IsRegistered
                Select l
        Return matchingLicenses.Count > 0

    End Function


#End Region

End Class
