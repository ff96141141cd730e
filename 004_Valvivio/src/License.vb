Imports System.Text.RegularExpressions
Imports System.ComponentModel.DataAnnotations

Public Class License
    Inherits UniqueBase

    ''' <summary>
    ''' Internal use only.  This does not represent the RVERSION field in the database table, but rather the
    ''' CurrentRowVersion property of the license datarow's RowTransactionContext2.  It is used to determine
    ''' if the license has changed since it was last populated.
    ''' </summary>
    Protected _rversion As Object

    Private _unlockCode As String

    Protected _wasModified As Boolean

    Private _newLicenses As New List(Of AssignableLicense)

    Private _savedSystemTransaction As SystemTransaction = Nothing

    Private _deletedSystemTransaction As SystemTransaction = Nothing

    Protected Shared ReadOnly LicenseBodyEventArgs As New System.ComponentModel.PropertyChangedEventArgs("LicenseBody")
    Protected Shared ReadOnly LicenseValueEventArgs As New System.ComponentModel.PropertyChangedEventArgs("LicenseValue")
    Protected Shared ReadOnly IsRegisteredEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsRegistered")
    Protected Shared ReadOnly UnlockCodeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("UnlockCode")

#Region "Properties"

    Public ReadOnly Property Name() As String
        Get
            Return LicenseValue
        End Get
    End Property

    ''' <summary>
    ''' The first of the installation's licences as loaded; Nothing while none is stored.
    ''' </summary>
    Public Shared ReadOnly Property LoadedInstance() As License
        Get
            Return SoftwareRegistration.Licenses.FirstOrDefault
        End Get
    End Property

    ''' <summary>
    ''' The licences of the installation this licence belongs to.
    ''' </summary>
    Public ReadOnly Property Licensing() As LicenseList
        Get
            Return SoftwareRegistration.Licenses
        End Get
    End Property

    Private Shared _licensePrefixes As Dictionary(Of Enums.LicenseType, String)

    Private ReadOnly Property LicensePrefixes() As Dictionary(Of Enums.LicenseType, String)
        Get
            If _licensePrefixes Is Nothing Then
                _licensePrefixes = New Dictionary(Of Enums.LicenseType, String)
                _licensePrefixes.Add(Enums.LicenseType.Basic, "AUR150")
                _licensePrefixes.Add(Enums.LicenseType.Enterprise, "AUR155")
                _licensePrefixes.Add(Enums.LicenseType.Web, "AUR100")
                _licensePrefixes.Add(Enums.LicenseType.Video, "AUR450")
                _licensePrefixes.Add(Enums.LicenseType.SDK, "AUR650")
                _licensePrefixes.Add(Enums.LicenseType.ActiveDirectory, "AUR750")
                _licensePrefixes.Add(Enums.LicenseType.Intrusion, "AUR850")
                _licensePrefixes.Add(Enums.LicenseType.CardScanning, "AUR901")
                _licensePrefixes.Add(Enums.LicenseType.FullSQL, "AUR950")

                ' note that these SKUs make no sense at all but they are the actual values that
                ' were given by the ordering people... to speed the importing process, just insert
                ' them directly into the dictionary instead of lines of code running every time
                ' a new license is created
                _licensePrefixes.Add(Enums.LicenseType.AdditionalSingleClient, "AUR201")
                _licensePrefixes.Add(Enums.LicenseType.AdditionalFivePackClient, "AUR205")
                _licensePrefixes.Add(Enums.LicenseType.AdditionalTenPackClient, "AUR210")

                ' see note above
                _licensePrefixes.Add(Enums.LicenseType.EnterpriseSingleClient, "AUR301")
                _licensePrefixes.Add(Enums.LicenseType.EnterpriseFivePackClient, "AUR305")
                _licensePrefixes.Add(Enums.LicenseType.EnterpriseTenPackClient, "AUR310")

                _licensePrefixes.Add(Enums.LicenseType.ReverseNetworkSingle, "AUR501")
                _licensePrefixes.Add(Enums.LicenseType.ReverseNetworkFivePack, "AUR505")
                _licensePrefixes.Add(Enums.LicenseType.ReverseNetworkTenPack, "AUR510")
            End If
            Return _licensePrefixes
        End Get
    End Property

    Public ReadOnly Property LicensePrefix() As String
        Get
            Return LicensePrefixes(Type)
        End Get
    End Property

    Public Property LicenseBody() As String
        Get
            Dim str As String
            Dim regExSpaces As New Regex("-")
            Dim rowValue As String = _row("LicenseValue")

            ' remove the default "AURwxyz-" at the beginning of the license code
            str = rowValue.Substring(6, rowValue.Length - 6)
            Return regExSpaces.Replace(str, "")
        End Get
        Set(ByVal Value As String)
            If IsRegistered Then Throw New ValidationException(Utils.GetDataValidationResource("CannotChangeSetting"))

            Dim licenseText As String
            Dim regex As New Regex(RegularExpressionResources.GetString("LicensePattern"))
            licenseText = Value

            ' if the incoming value has been specified (and is not blank) we need to take
            ' it into consideration; otherwise, we can use whatever is in the database already
            ' (which presumably is an incomplete license body)
            If Not String.IsNullOrEmpty(licenseText) Then

                ' if the incoming value does not contain any dashes AND it is 20 characters
                ' exactly then this license body must be some kind of hideous meta-morph of the
                ' original license (now missing the license prefix AND the dashes which separate the
                ' five character groups); add them back here
                If Not Value.Contains("-") And Value.Length = 20 Then
                    licenseText = LicensePrefix & "-" & licenseText.Substring(0, 5) & "-" & licenseText.Substring(5, 5) _
                         & "-" & licenseText.Substring(10, 5) & "-" & licenseText.Substring(15, 5)
                End If

                ' if it does not match the license regex then it is not too important
                ' to block the user from saving the license programatically, but it might
                ' be nice to tell the user what's wrong if they use the UI to enter a bad
                ' license key
                If Not regex.IsMatch(licenseText) Then
                    Throw New ValidationException(Utils.GetDataValidationResource("InvalidLicense"))
                End If
            End If

            ' entering a null or blank value through the UI is treated as a request to clear
            ' the license to the default or new state
            If String.IsNullOrEmpty(licenseText) Then
                licenseText = LicensePrefixes.Item(Type) & "-"
            End If

            _propertyHistory.Add("LicenseValue", LicenseValue, Me, False, "", True, Nothing)
            _row("LicenseValue") = licenseText
            OnPropertyChanged(LicenseBodyEventArgs)
            OnPropertyChanged(LicenseValueEventArgs)
            _wasModified = True
        End Set
    End Property

    Public ReadOnly Property LicenseValue() As String
        Get
            Return _row("LicenseValue")
        End Get
    End Property

    Public Property IsRegistered() As Boolean
        Get
            If _row.RowState <> DataRowState.Deleted Then
                Return _row("IsRegistered")
            Else
                Return False
            End If
        End Get
        Protected Friend Set(ByVal Value As Boolean)
            If _row("IsRegistered") Then Throw New ValidationException(Utils.GetDataValidationResource("CannotChangeSetting"))

            _propertyHistory.Add("IsRegistered", IsRegistered, Me, False, "", True, Nothing)
            _row("IsRegistered") = Value
            OnPropertyChanged(IsRegisteredEventArgs)
            _wasModified = True
        End Set
    End Property

    Public Property UnlockCode() As String
        Get
            Return _unlockCode
        End Get
        Set(ByVal Value As String)
            _unlockCode = Value

            OnPropertyChanged(UnlockCodeEventArgs)

            _wasModified = True
        End Set
    End Property

    Public ReadOnly Property Type() As Enums.LicenseType
        Get
            Return CType(_row("LicenseType"), Enums.LicenseType)
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    Public ReadOnly Property DateCreated() As Date
        Get
            Return Utils.ConvertDateFromUTCDate(CDate(_row("DateCreated")))
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Constructs a new license object out of the specified DataRow
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        _rversion = OriginalRowVersion
    End Sub

    ''' <summary>
    ''' Constructs a new license object using the template values from DAL.License.Create
    ''' </summary>
    Friend Sub New(ByVal licenseType As Enums.LicenseType)
        MyBase.New(DAL.License.Create())
        _row("LicenseType") = licenseType
        _row("LicenseValue") = LicensePrefixes.Item(licenseType)
        _row("IsRegistered") = False
        _row("DateCreated") = Utils.ConvertDateToUTCDate(Now)
    End Sub

    Friend Sub Save(ByVal transaction As System.Data.Common.DbTransaction)
        If _wasModified Then
            Dim transactionType As Enums.SystemTransactionType = Nothing

            If _row.RowState = DataRowState.Detached Then
                transactionType = Enums.SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                transactionType = Enums.SystemTransactionType.Deleted
            Else
                transactionType = Enums.SystemTransactionType.Updated
            End If


            If _row.RowState <> DataRowState.Deleted Then

                MyBase.PreSave()

                ' we only perform the validation piece if the user has tried to enter in some sort
                ' of license key data.  we do not apply any code-based constraints on the license
                ' object that would impact user input data prior to a license key being technically
                ' completed and entered into the system; in reality, a null or invalid value in this
                ' case will simply mean that the license could not be scanned
                If Not String.IsNullOrEmpty(LicenseBody) Then
                    If _validationErrors IsNot Nothing Then
                        _validationErrors.Clear()
                    Else
                        _validationErrors = New List(Of ValvivioValidationError)
                    End If
                    If Not Validate(_validationErrors) Then
                        Throw New ValvivioValidationException(_validationErrors)
                    End If
                End If
            End If

            DAL.License.Save(_row, transaction)

            If _deletedSystemTransaction Is Nothing Then
                If Not _savedSystemTransaction Is Nothing Then
                    _savedSystemTransaction.RejectChanges()
                End If

                If IsRegistered Then
                    transactionType = Enums.SystemTransactionType.Registered
                End If

                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, Nothing, "", "")

                _savedSystemTransaction.Save(transaction)
            Else

                If Not _deletedSystemTransaction Is Nothing Then
                    _deletedSystemTransaction.Save(transaction)
                End If

            End If

        End If
    End Sub

    Friend Overloads Sub AcceptChanges()

        For Each new_license As AssignableLicense In _newLicenses
            new_license.AcceptChanges()
        Next
        For Each new_license As AssignableLicense In _newLicenses
            new_license.AcceptChanges()
        Next
        _newLicenses.Clear()

        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        _propertyHistory.Clear()

        If IsRegistered Then
            _unlockCode = ""
        End If

        _row.AcceptChanges()
        _wasModified = False
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        _unlockCode = String.Empty
        RaisePropertyChangedEvents()

        For Each new_license As AssignableLicense In _newLicenses
            new_license.RejectChanges()
        Next
        For Each new_license As AssignableLicense In _newLicenses
            new_license.RejectChanges()
        Next
        _newLicenses.Clear()
        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        _propertyHistory.Clear()

        _wasModified = False
        RaisePropertyChangedEvents()
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal previousMaxRowVersion As Long)
        If OriginalRowVersion > previousMaxRowVersion Then

            Dim modified As Boolean = _wasModified

            RaisePropertyChangedEvents()
            _wasModified = modified
        End If

    End Sub

    Protected Friend Overrides Sub Delete()
        If IsRegistered Then Throw New InvalidOperationException(Utils.GetDataValidationResource("DeleteRegisteredLicense"))
        If Not (Type = Enums.LicenseType.AdditionalSingleClient Or _
            Type = Enums.LicenseType.AdditionalFivePackClient Or _
            Type = Enums.LicenseType.AdditionalTenPackClient Or _
            Type = Enums.LicenseType.EnterpriseSingleClient Or _
            Type = Enums.LicenseType.EnterpriseFivePackClient Or _
            Type = Enums.LicenseType.EnterpriseTenPackClient Or _
            Type = Enums.LicenseType.ReverseNetworkSingle Or _
            Type = Enums.LicenseType.ReverseNetworkFivePack Or _
            Type = Enums.LicenseType.ReverseNetworkTenPack) _
            Then Throw New InvalidOperationException(Utils.GetDataValidationResource("DeleteStandardLicense"))

        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)(New Object() {Me}), Nothing, Nothing, String.Empty, String.Empty)
        End If

        _wasModified = True
        _row.Delete()

    End Sub

    ''' <summary>
    ''' Do not purge the history information.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        DAL.License.Populate(keepChanges, Nothing)
        CheckForChanges(CLng(_rversion))

        _rversion = OriginalRowVersion
    End Sub

    Public Overrides Function ToString() As String
        Return LicenseValue
    End Function

    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(LicenseBodyEventArgs)
        OnPropertyChanged(LicenseValueEventArgs)
        OnPropertyChanged(UnlockCodeEventArgs)
        OnPropertyChanged(IsRegisteredEventArgs)
    End Sub

    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If _row.RowState <> DataRowState.Deleted Then
            MyBase.Validate(validationErrors)

            ' we only perform the validation piece if the user has tried to enter in some sort
            ' of license key data.  we do not apply any code-based constraints on the license
            ' object that would impact user input data prior to a license key being technically
            ' completed and entered into the system; in reality, a null or invalid value in this
            ' case will simply mean that the license could not be scanned
            If Not String.IsNullOrEmpty(LicenseBody) Then
                Dim regex As New Regex(RegularExpressionResources.GetString("LicensePattern"))
                If Not regex.IsMatch(LicenseValue) Then
                    validationErrors.Add(New ValvivioValidationError(Me, {"LicenseBody"}, Utils.GetDataValidationResource("InvalidLicense"), ToString))
                End If
            End If

            ' if the user specifies an unlock code without a license body, the system will
            ' attempt to generate an unlock code of their own and throw a rye exception;
            ' block this behavior and alert the user prior to save time
            If Not String.IsNullOrEmpty(UnlockCode) AndAlso String.IsNullOrEmpty(LicenseBody) Then
                validationErrors.Add(New ValvivioValidationError(Me, {"LicenseBody"}, Utils.GetDataValidationResource("InvalidLicense"), ToString))
            End If
        End If

        Return (validationErrors.Count = 0)
    End Function

    Public Function ValidateForRegistration(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Validate(validationErrors)

        If Not String.IsNullOrEmpty(UnlockCode) AndAlso Not String.IsNullOrEmpty(LicenseBody) AndAlso Not ValidateUnlockCode("") Then
            validationErrors.Add(New ValvivioValidationError(Me, {"UnlockCode"}, Utils.GetDataValidationResource("InvalidRegistrationUnlockCode"), ToString))
        End If

        Return (validationErrors.Count = 0)
    End Function

    ''' <summary>
    ''' Validates an unlock code in the WinModules.License._row to the _unlockCode value created on the client
    ''' </summary>
    ''' <param name="machineKey">An optional value representing the machine registry key subkey value.
    ''' This must be passed in by the client or service on which the software is running.
    ''' If you try and read it from inside the assembly, you will get the key for this assembly.
    ''' This is used to test unlock codes during development from the software.</param>
    Private Function ValidateUnlockCode(Optional ByVal machineKey As String = "") As Boolean
        If Not String.IsNullOrEmpty(UnlockCode) AndAlso Not String.IsNullOrEmpty(LicenseBody) Then

            If String.IsNullOrEmpty(machineKey) Then
                machineKey = SoftwareRegistration.MachineKey
            End If

            Dim int0 As Integer
            Dim int1 As Integer
            Dim int2 As Integer
            Dim int3 As Integer
            Dim int4 As Integer
            Dim int5 As Integer

            Dim str0 As String

            Dim str1 As String
            Dim str2 As String

            int0 = CType(LicenseValue.Substring(3, 3), Integer) Mod 14
            int1 = CType(machineKey.Substring(0, 2), Integer) * 3

            str0 = LicenseValue.Substring(6, 3)

            int2 = CInt(LicenseValue.Substring(12, 5)) * 5
            str1 = machineKey.Substring(0, 2)

            int3 = CInt(LicenseValue.Substring(21, 4)) * 4
            int4 = CInt(machineKey.Substring(machineKey.Length - 2)) * 7
            int5 = CInt(LicenseValue.Substring(27, 3)) * 7

            str2 = String.Format("{0}{1}{2}{3}{4}{5}{6}{7}", int0.ToString, int1.ToString, str0, int2.ToString, str1, int3.ToString, int4.ToString, int5.ToString).Replace("-", "")

            If str2 = UnlockCode Then
                Return True
            End If
        End If

        Return False
    End Function

    Protected Friend Sub ChangeRow(ByVal newRow As Object)
        _row = newRow
        RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' This should be internal only
    ''' </summary>
    ''' <param name="machineKey"></param>
    Protected Friend Sub Register(ByVal machineKey As String, ByVal validationErrors As List(Of ValvivioValidationError), ByVal ownerIDs As List(Of Guid), ByRef ownerIndex As Integer, ByVal transaction As System.Data.Common.DbTransaction)
        If _row.RowState = DataRowState.Deleted Then Exit Sub

        If Not String.IsNullOrEmpty(UnlockCode) AndAlso Not String.IsNullOrEmpty(LicenseBody) AndAlso Not IsRegistered Then
            If ValidateUnlockCode(machineKey) Then
                _propertyHistory.Add("IsRegistered", False, Me, False, "", True, Nothing)
                _row("IsRegistered") = True
                _wasModified = True
                Save(transaction)
                Dim i As Integer
                Select Case Type
                    Case Enums.LicenseType.Basic
                    Case Enums.LicenseType.Enterprise
                        For i = 0 To 2
                            _newLicenses.Add(New AssignableLicense(ID, Nothing, Enums.LicenseType.Enterprise))
                        Next
                    Case Enums.LicenseType.ActiveDirectory
                    Case Enums.LicenseType.CardScanning
                    Case Enums.LicenseType.FullSQL
                    Case Enums.LicenseType.Intrusion
                    Case Enums.LicenseType.SDK
                    Case Enums.LicenseType.Video
                    Case Enums.LicenseType.Web
                    Case Enums.LicenseType.AdditionalSingleClient
                        _newLicenses.Add(New AssignableLicense(ID, Nothing, Enums.LicenseType.AdditionalSingleClient))
                    Case Enums.LicenseType.AdditionalFivePackClient
                        For i = 0 To 4
                            _newLicenses.Add(New AssignableLicense(ID, Nothing, Enums.LicenseType.AdditionalFivePackClient))
                        Next
                    Case Enums.LicenseType.AdditionalTenPackClient
                        For i = 0 To 9
                            _newLicenses.Add(New AssignableLicense(ID, Nothing, Enums.LicenseType.AdditionalTenPackClient))
                        Next
                    Case Enums.LicenseType.EnterpriseSingleClient
                        If Not ownerIDs Is Nothing AndAlso ownerIDs.Count > 0 AndAlso ownerIndex < ownerIDs.Count Then
                            _newLicenses.Add(New AssignableLicense(ID, ownerIDs(ownerIndex), Enums.LicenseType.EnterpriseSingleClient))
                            ownerIndex += 1
                        Else
                            _newLicenses.Add(New AssignableLicense(ID, Nothing, Enums.LicenseType.EnterpriseSingleClient))
                        End If
                    Case Enums.LicenseType.EnterpriseFivePackClient
                        For i = 0 To 4
                            If Not ownerIDs Is Nothing AndAlso ownerIDs.Count > 0 AndAlso ownerIndex < ownerIDs.Count Then
                                _newLicenses.Add(New AssignableLicense(ID, ownerIDs(ownerIndex), Enums.LicenseType.EnterpriseFivePackClient))
                                ownerIndex += 1
                            Else
                                _newLicenses.Add(New AssignableLicense(ID, Nothing, Enums.LicenseType.EnterpriseFivePackClient))
                            End If
                        Next
                    Case Enums.LicenseType.EnterpriseTenPackClient
                        For i = 0 To 9
                            If Not ownerIDs Is Nothing AndAlso ownerIDs.Count > 0 AndAlso ownerIndex < ownerIDs.Count Then
                                _newLicenses.Add(New AssignableLicense(ID, ownerIDs(ownerIndex), Enums.LicenseType.EnterpriseTenPackClient))
                                ownerIndex += 1
                            Else
                                _newLicenses.Add(New AssignableLicense(ID, Nothing, Enums.LicenseType.EnterpriseTenPackClient))
                            End If
                        Next
                    Case Enums.LicenseType.ReverseNetworkSingle
                        _newLicenses.Add(New AssignableLicense(ID, Nothing, Enums.LicenseType.ReverseNetworkSingle))
                    Case Enums.LicenseType.ReverseNetworkFivePack
                        For i = 0 To 4
                            _newLicenses.Add(New AssignableLicense(ID, Nothing, Enums.LicenseType.ReverseNetworkFivePack))
                        Next
                    Case Enums.LicenseType.ReverseNetworkTenPack
                        For i = 0 To 9
                            _newLicenses.Add(New AssignableLicense(ID, Nothing, Enums.LicenseType.ReverseNetworkTenPack))
                        Next
                End Select
                For Each newLicense As AssignableLicense In _newLicenses
                    newLicense.Save(transaction)
                Next
                OnPropertyChanged(IsRegisteredEventArgs)
            Else
                validationErrors.Add(New ValvivioValidationError(Me, {"UnlockCode"}, Utils.GetDataValidationResource("InvalidRegistrationUnlockCode"), ToString))
            End If
        End If

    End Sub

End Class
