Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Collections.Generic
Imports System.Linq
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Holds no copies of its values: every property reads and writes the DataRow given to the
''' constructor, and changes stay pending in that row until Save and AcceptChanges.
''' </summary>
Public MustInherit Class ApplicationContact
    Inherits Valvivio.UniqueBase
    ''' <summary>
    ''' Row version as of the last load; Refresh compares against it to decide whether to raise
    ''' change events.
    ''' </summary>
    Protected _rversion As Object
    Private _wasSaved As Boolean
    ''' <summary>
    ''' Set by every checked setter and by Register; while it is False, Save returns without
    ''' writing.
    ''' </summary>
    Protected _wasModified As Boolean
    ''' <summary>
    ''' Audit record written by the last Save and not yet accepted or rejected; at most one is
    ''' pending.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing


    'One validation context per property, created once in the constructor and reused for each validation
    Private NameValidationContext As ValidationContext
    Private AddressValidationContext As ValidationContext
    Private CityValidationContext As ValidationContext
    Private ProvinceValidationContext As ValidationContext
    Private PostalCodeValidationContext As ValidationContext
    Private CountryValidationContext As ValidationContext
    Private ContactNameValidationContext As ValidationContext
    Private EmailAddressValidationContext As ValidationContext
    Private PhoneNumberValidationContext As ValidationContext
    Private FaxNumberValidationContext As ValidationContext
    Private WebSiteValidationContext As ValidationContext
    Private ValvivioClientIDValidationContext As ValidationContext
    Private ValvivioDealerIDValidationContext As ValidationContext


    'These argument snippets can be used to raise the PropertyChanged event in common language. The
    'magic words are just the parameter name of the property
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly AddressEventArgs As New PropertyChangedEventArgs("Address")
    Protected Shared ReadOnly CityEventArgs As New PropertyChangedEventArgs("City")
    Protected Shared ReadOnly ProvinceEventArgs As New PropertyChangedEventArgs("Province")
    Protected Shared ReadOnly PostalCodeEventArgs As New PropertyChangedEventArgs("PostalCode")
    Protected Shared ReadOnly CountryEventArgs As New PropertyChangedEventArgs("Country")
    Protected Shared ReadOnly ContactNameEventArgs As New PropertyChangedEventArgs("ContactName")
    Protected Shared ReadOnly EmailAddressEventArgs As New PropertyChangedEventArgs("EmailAddress")
    Protected Shared ReadOnly PhoneNumberEventArgs As New PropertyChangedEventArgs("PhoneNumber")
    Protected Shared ReadOnly FaxNumberEventArgs As New PropertyChangedEventArgs("FaxNumber")
    Protected Shared ReadOnly WebSiteEventArgs As New PropertyChangedEventArgs("WebSite")
    Protected Shared ReadOnly ValvivioClientIDEventArgs As New PropertyChangedEventArgs("ValvivioClientID")
    Protected Shared ReadOnly ValvivioDealerIDEventArgs As New PropertyChangedEventArgs("ValvivioDealerID")
    ''' <summary>
    ''' Raised only by Register, because RaisePropertyChangedEvents does not include it.
    ''' </summary>
    Protected Shared ReadOnly IsRegisteredEventArgs As New PropertyChangedEventArgs("IsRegistered")

    ''' <summary>
    ''' Gets of set the Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Required(ErrorMessageResourceName:="RequiredAppContactClientName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), _
    StringLength(50, ErrorMessageResourceName:="LengthAppContactClientName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property Name() As String
        Get
            ' A DBNull column reads as an empty string, so the old value recorded in the history
            ' for a never-set field is an empty string.
            Return If(IsDBNull(_row("Name")), String.Empty, CType(_row("Name"), String))
        End Get
        Set(ByVal value As String)
            ' The required fields refuse any change once _wasSaved is True; the optional fields
            ' have no such check.
            If _wasSaved Then Throw New ValidationException(Utils.GetDataValidationResource("CannotChangeSetting"))
            ' ValidateProperty throws before anything changes: Nothing or an empty string fails
            ' Required, more than 50 characters fails StringLength, and in both cases neither the
            ' row nor the history is touched.
            Validator.ValidateProperty(value, NameValidationContext)
            'Keep track of what the old value was before changing it
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Name") = value
            Me.OnPropertyChanged(NameEventArgs)
            _wasModified = True
        End Set
    End Property


    ''' <summary>
    ''' Gets of set the Address
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <StringLength(50, ErrorMessageResourceName:="LengthAppContactAddress", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), _
    Required(ErrorMessageResourceName:="RequiredAppContactAddress", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property Address() As String
        Get
            Return If(IsDBNull(_row("Address")), String.Empty, CStr(_row("Address")))
        End Get
        Set(ByVal value As String)
            If _wasSaved Then Throw New ValidationException(Utils.GetDataValidationResource("CannotChangeSetting"))
            Validator.ValidateProperty(value, AddressValidationContext)
            'Keep track of what the old value was before changing it
            _propertyHistory.Add("Address", Address, Me, False, "", True, Nothing)
            _row("Address") = value
            Me.OnPropertyChanged(AddressEventArgs)
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Gets of set the City
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Required(ErrorMessageResourceName:="RequiredAppContactCity", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), _
    StringLength(50, ErrorMessageResourceName:="LengthAppContactCity", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property City() As String
        Get
            Return If(IsDBNull(_row("City")), String.Empty, CStr(_row("City")))
        End Get
        Set(ByVal value As String)
            If _wasSaved Then Throw New ValidationException(Utils.GetDataValidationResource("CannotChangeSetting"))
            Validator.ValidateProperty(value, CityValidationContext)
            'Keep track of what the old value was before changing it
            _propertyHistory.Add("City", City, Me, False, "", True, Nothing)
            _row("City") = value
            Me.OnPropertyChanged(CityEventArgs)
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Gets of set the Province
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Required(ErrorMessageResourceName:="RequiredAppContactProvince", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), _
    StringLength(50, ErrorMessageResourceName:="LengthAppContactProvince", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property Province() As String
        Get
            Return If(IsDBNull(_row("Province")), String.Empty, CStr(_row("Province")))
        End Get
        Set(ByVal value As String)
            If _wasSaved Then Throw New ValidationException(Utils.GetDataValidationResource("CannotChangeSetting"))
            Validator.ValidateProperty(value, ProvinceValidationContext)
            'Keep track of what the old value was before changing it
            _propertyHistory.Add("Province", Province, Me, False, "", True, Nothing)
            _row("Province") = value
            Me.OnPropertyChanged(ProvinceEventArgs)
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Gets of set the PostalCode
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Required(ErrorMessageResourceName:="RequiredAppContactPostalCode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), _
    StringLength(50, ErrorMessageResourceName:="LengthAppContactPostalCode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property PostalCode() As String
        Get
            Return If(IsDBNull(_row("PostalCode")), String.Empty, CStr(_row("PostalCode")))
        End Get
        Set(ByVal value As String)
            If _wasSaved Then Throw New ValidationException(Utils.GetDataValidationResource("CannotChangeSetting"))
            Validator.ValidateProperty(value, PostalCodeValidationContext)
            'Keep track of what the old value was before changing it
            _propertyHistory.Add("PostalCode", PostalCode, Me, False, "", True, Nothing)
            _row("PostalCode") = value
            Me.OnPropertyChanged(PostalCodeEventArgs)
            _wasModified = True
        End Set
    End Property


    ''' <summary>
    ''' Gets of set the Country
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <StringLength(50, ErrorMessageResourceName:="LengthAppContactCountry", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), _
    Required(ErrorMessageResourceName:="RequiredAppContactCountry", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property Country() As String
        Get
            Return If(IsDBNull(_row("Country")), String.Empty, CStr(_row("Country")))
        End Get
        Set(ByVal value As String)
            If _wasSaved Then Throw New ValidationException(Utils.GetDataValidationResource("CannotChangeSetting"))
            Validator.ValidateProperty(value, CountryValidationContext)
            'Keep track of what the old value was before changing it
            _propertyHistory.Add("Country", Country, Me, False, "", True, Nothing)
            _row("Country") = value
            Me.OnPropertyChanged(CountryEventArgs)
            _wasModified = True
        End Set
    End Property


    ''' <summary>
    ''' Gets of set the ContactName
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <StringLength(50, ErrorMessageResourceName:="LengthAppContactContactName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property ContactName() As String
        Get
            Return If(Not IsDBNull(_row("ContactName")), _row("ContactName"), String.Empty)
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, ContactNameValidationContext)
            'Keep track of what the old value was before changing it
            _propertyHistory.Add("ContactName", ContactName, Me, False, "", True, Nothing)
            _row("ContactName") = value
            Me.OnPropertyChanged(ContactNameEventArgs)
            _wasModified = True
        End Set
    End Property


    ''' <summary>
    ''' Gets of set the Email
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <StringLength(255, ErrorMessageResourceName:="LengthEmails", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property EmailAddress() As String
        Get
            Return If(IsDBNull(_row("Email")), String.Empty, CStr(_row("Email")))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, EmailAddressValidationContext)
            ' The attribute only limits length; the address format is checked separately and only
            ' for non-empty values, so an empty string clears the address.
            If Not String.IsNullOrEmpty(value) AndAlso Not Utils.ValidateEmailAddresses(value) Then Throw New ValidationException(Utils.GetDataValidationResource("DataTypeEmail"))
            'Keep track of what the old value was before changing it
            _propertyHistory.Add("EmailAddress", EmailAddress, Me, False, "", True, Nothing)
            ' The history is keyed by the property name EmailAddress, while the row column is
            ' Email.
            _row("Email") = value
            Me.OnPropertyChanged(EmailAddressEventArgs)
            _wasModified = True
        End Set
    End Property


    ''' <summary>
    ''' Gets of set the PhoneNumber
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <StringLength(50, ErrorMessageResourceName:="LengthPhoneNumber", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property PhoneNumber() As String
        Get
            Return If(IsDBNull(_row("Telephone")), String.Empty, CStr(_row("Telephone")))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, PhoneNumberValidationContext)
            'Keep track of what the old value was before changing it
            _propertyHistory.Add("PhoneNumber", PhoneNumber, Me, False, "", True, Nothing)
            ' The history is keyed by PhoneNumber, while the row column is Telephone.
            _row("Telephone") = value
            Me.OnPropertyChanged(PhoneNumberEventArgs)
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Gets of set the FaxNumber
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <StringLength(50, ErrorMessageResourceName:="LengthFaxNumber", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property FaxNumber() As String
        Get
            Return If(IsDBNull(_row("Fax")), String.Empty, CStr(_row("Fax")))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, FaxNumberValidationContext)
            'Keep track of what the old value was before changing it
            _propertyHistory.Add("FaxNumber", FaxNumber, Me, False, "", True, Nothing)
            ' The history is keyed by FaxNumber, while the row column is Fax.
            _row("Fax") = value
            Me.OnPropertyChanged(FaxNumberEventArgs)
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Gets of set the WebSite
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <StringLength(50, ErrorMessageResourceName:="LengthWebsite", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property WebSite() As String
        Get
            Return If(IsDBNull(_row("WebSite")), String.Empty, CStr(_row("WebSite")))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, WebSiteValidationContext)
            'Keep track of what the old value was before changing it
            _propertyHistory.Add("WebSite", WebSite, Me, False, "", True, Nothing)
            _row("WebSite") = value
            Me.OnPropertyChanged(WebSiteEventArgs)
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Gets of set the ValvivioID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Property ValvivioClientID() As Integer
        Get
            ' The column must hold a value, because CInt of DBNull throws InvalidCastException.
            Return CInt(_row("ValvivioClientID"))
        End Get
        Set(ByVal value As Integer)
            ' The ID setters skip validation, history and the modified flag, so changing an ID
            ' alone neither makes Save write nor shows up in an audit record.
            _row("ValvivioClientID") = value
            Me.OnPropertyChanged(ValvivioClientIDEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Gets of set the ValvivioID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Property ValvivioDealerID() As Integer
        Get
            Return CInt(_row("ValvivioDealerID"))
        End Get
        Set(ByVal value As Integer)
            _row("ValvivioDealerID") = value
            Me.OnPropertyChanged(ValvivioDealerIDEventArgs)
        End Set
    End Property


    ''' <summary>
    ''' Gets the Type
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend ReadOnly Property Type() As Valvivio.Enums.ApplicationContactType
        Get
            Return CType(_row("ContactType"), Valvivio.Enums.ApplicationContactType)
        End Get
    End Property


    ''' <summary>
    ''' Gets the IsRegistered
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsRegistered() As Boolean
        Get
            ' DirectCast needs a stored Boolean, so a DBNull here throws.
            Return DirectCast(_row("IsRegistered"), Boolean)
        End Get
    End Property


    ''' <summary>
    ''' Each ValidationContext carries the member name that ValidateProperty uses to find that
    ''' property's attributes, and building them once avoids creating a new context on every set.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        'Initialize all of the ValidationContext variables
        NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
        AddressValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Address"}
        CityValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "City"}
        ProvinceValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Province"}
        PostalCodeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PostalCode"}
        CountryValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Country"}
        ContactNameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ContactName"}
        EmailAddressValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EmailAddress"}
        PhoneNumberValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PhoneNumber"}
        FaxNumberValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FaxNumber"}
        WebSiteValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "WebSite"}
        ValvivioClientIDValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ValvivioClientID"}
        ValvivioDealerIDValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ValvivioDealerID"}
        ' Starting False lets the required fields be set on a fresh contact.
        _wasSaved = False
        'Record the latest rowversion
        _rversion = Me.OriginalRowVersion
    End Sub

    ''' <summary>
    ''' Saves all of the data to the database
    ''' </summary>
    ''' <param name="transaction">Optional transaction within which to save</param>
    ''' <remarks></remarks>
    Friend Sub Save(ByVal transaction As DbTransaction)
        'Don't save it, if no changes were made
        If Not _wasModified Then Exit Sub
        'Determine which type of transaction this is
        Dim transactionType As Valvivio.Enums.SystemTransactionType = Nothing
        ' The row state picks the audit type: a row not yet in a table counts as created, a row
        ' marked deleted as deleted, and anything else as updated.
        If _row.RowState = DataRowState.Detached Then
            'This row was just added
            transactionType = Valvivio.Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            'This row is set to deleted
            transactionType = Valvivio.Enums.SystemTransactionType.Deleted
        Else
            'This row was just modified
            transactionType = Valvivio.Enums.SystemTransactionType.Updated
        End If

        MyBase.PreSave()
        ' The error list is reused between saves, and clearing it matters because Validate fails
        ' whenever the list holds any entry, including ones left from an earlier call.
        If _validationErrors IsNot Nothing Then
            _validationErrors.Clear()
        Else
            _validationErrors = New List(Of ValvivioValidationError)
        End If

        'First make sure that everything is valid
        If Not Me.Validate(_validationErrors) Then
            ' Thrown before the DAL save, so when validation fails nothing is written and no audit
            ' record is created.
            Throw New ValvivioValidationException(_validationErrors)
        Else
            'Everything passed validation so try to save
            Valvivio.DAL.ApplicationContact.Save(_row, transaction)
            'Regardless of how the application contact was modified, we only care about the property changes.
            'It may still have other row updates that were done via the DAL (such as IDs), but we are filtering those out from the system transaction
            If _propertyHistory.Count > 0 Then
                'Any pending system transaction must be deleted if there was a change because it is outdated
                If _savedSystemTransaction IsNot Nothing Then
                    ' Save may run again before AcceptChanges, so the earlier audit record is
                    ' rejected and only one pending record per contact exists, covering all
                    ' changes so far.
                    _savedSystemTransaction.RejectChanges()
                End If

                'Determine if this is a Registration
                If _row("IsRegistered", DataRowVersion.Original) <> _row("IsRegistered", DataRowVersion.Current) Then
                    ' Registration replaces Created or Updated when IsRegistered differs between
                    ' the original and current row versions, so a Register call is audited as
                    ' Registered even if other fields changed too.
                    transactionType = Valvivio.Enums.SystemTransactionType.Registered
                End If

                ' The audit record is built from the whole property history since the last
                ' AcceptChanges, so after two saves it holds the changes from both, not only the
                ' latest.
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, Nothing, "", "")

                'Save the system transaction
                _savedSystemTransaction.Save(transaction)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Accepts the row changes
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub AcceptChanges()
        ' Clearing the history and the flag makes the next Save a no-op until another setter runs,
        ' and keeps these changes out of the next audit record.
        _row.AcceptChanges()
        'Accept the system transaction if it exists
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _propertyHistory.Clear()
        _wasModified = False
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        ' Raised after the base has restored the row, so listeners read the reverted values.
        Me.RaisePropertyChangedEvents()
        'Reject the system transaction if it exists
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        _propertyHistory.Clear()
        _wasModified = False
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal previousMaxRowVersion As Long)
        ' Strictly greater: an equal row version means nothing changed since the caller's last
        ' look.
        If OriginalRowVersion > previousMaxRowVersion Then
            Dim wasModified As Boolean = _wasModified
            Me.RaisePropertyChangedEvents()
            'Prevent our modified flag from changing just by raising property changed events
            _wasModified = wasModified
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        ' Always throws, so contacts can be edited and registered but never removed through this
        ' class.
        Throw New System.InvalidOperationException("You cannot delete an application contact")
    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False)
        ' When the database cannot be reached, Refresh does nothing and the stored row version
        ' stays as it was.
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            DAL.ApplicationContact.Populate(keepChanges)
            ' Change events are raised only if the reload raised the row version past the one from
            ' the previous load. For example, loaded at 120 and reloaded at 135, the events fire
            ' and 135 is kept; refreshing again with no change in the database compares 135 with
            ' 135 and stays silent.
            Me.CheckForChanges(CLng(_rversion))
            _rversion = Me.OriginalRowVersion
        End If
    End Sub

    ''' <summary>
    ''' Covers the eleven editable text fields only; the IDs and IsRegistered are not included.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        Me.OnPropertyChanged(NameEventArgs)
        Me.OnPropertyChanged(AddressEventArgs)
        Me.OnPropertyChanged(CityEventArgs)
        Me.OnPropertyChanged(ProvinceEventArgs)
        Me.OnPropertyChanged(PostalCodeEventArgs)
        Me.OnPropertyChanged(CountryEventArgs)
        Me.OnPropertyChanged(ContactNameEventArgs)
        Me.OnPropertyChanged(EmailAddressEventArgs)
        Me.OnPropertyChanged(PhoneNumberEventArgs)
        Me.OnPropertyChanged(FaxNumberEventArgs)
        Me.OnPropertyChanged(WebSiteEventArgs)
    End Sub

    ''' <summary>
    ''' Returns False if the list holds any entry after the base checks, whether it was added now or
    ''' was already in the list passed in.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        MyBase.Validate(validationErrors)

        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Marks this application contact as registered
    ''' </summary>
    ''' <param name="transaction"></param>
    ''' <remarks></remarks>
    Protected Friend Sub Register(ByVal transaction As DbTransaction)
        ' A contact that is already registered is left untouched, so calling this twice writes and
        ' audits only once.
        If Not Me.IsRegistered Then
            'Keep track of what the old value was before changing it
            _propertyHistory.Add("IsRegistered", False, Me, False, "", True, Nothing)
            _row("IsRegistered") = True
            ' Without this flag Save would exit at once and the registration would never be
            ' written.
            _wasModified = True
            Me.Save(transaction)
            ' Raised only after Save returns, so listeners never hear of a registration that
            ' failed validation.
            Me.OnPropertyChanged(IsRegisteredEventArgs)
        End If
    End Sub
End Class

''' <summary>
''' Adds nothing to ApplicationContact; only the type tells it apart from DealerContact.
''' </summary>
Public Class CustomerContact
    Inherits ApplicationContact

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

End Class

Public Class DealerContact
    Inherits ApplicationContact

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

End Class
