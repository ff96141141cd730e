Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.DirectoryServices
Imports System.Text
Imports Valvivio.DAL
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

Public Class ADAgent
    Inherits Valvivio.UniqueBase

#Region " Events "
    Friend Event ADAgentRejectedEvent(ByVal item As Valvivio.ADAgent)
#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns the validation message for one property name, one error per line, or a blank message
    ''' when the property passes. Only "Domain" and "Name" are checked here through their
    ''' DataAnnotations attributes; every other name is answered by the base class.
    ''' </summary>
    Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim message As String = String.Empty

            Select Case propertyName
                Case "Domain", "Name"
                    Dim validationResults As New List(Of ValidationResult)
                    ' The context is built on each call and narrowed to the requested member, so
                    ' only that member's attributes are applied.
                    Dim validationContext As New ValidationContext(Me, Nothing, Nothing)
                    validationContext.MemberName = propertyName

                    ' An ArgumentException from the validator is swallowed, so the result list
                    ' stays empty and a blank message is returned for that property.
                    Try
                        Validator.TryValidateProperty(Me, validationContext, validationResults)

                    Catch ex As ArgumentException
                        'Ignore the exception.

                    End Try

                    ' AppendLine leaves a newline after each message, including the last one; for
                    ' example, two failing attributes give two lines.
                    If validationResults.Count > 0 Then
                        Dim builder As New Text.StringBuilder
                        For Each result As ValidationResult In validationResults
                            builder.AppendLine(result.ErrorMessage)
                        Next
                        message = builder.ToString
                    End If

                ' Names not listed above go to the base indexer, including the properties declared
                ' below.
                Case Else
                    message = MyBase.Item(propertyName)

            End Select

            Return message
        End Get
    End Property

    ''' <summary>
    ''' Holds the name of the directory attribute that GetPropertyInfo reads as a user's credential
    ''' number, limited to 50 characters by the attribute. Blank input is stored as database null
    ''' and reads back as Nothing.
    ''' </summary>
    <StringLength(50, ErrorMessageResourceName:="LengthPassword", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property CredentialProperty As String
        Get
            ' A database null in the row is returned as Nothing, so callers never see DBNull.
            Return If(IsDBNull(_row("CredentialProperty")), Nothing, _row("CredentialProperty"))
        End Get
        Set(ByVal value As String)
            ' Call the Validator.ValidateProperty which also enforce Required and StringLength attributes set on the property.
            Validator.ValidateProperty(value, CredentialPropertyValidationContext)
            ' The old value goes into the history only after validation passes. ValidateProperty
            ' throws ValidationException on a failure, so a rejected value leaves both the row and
            ' the history untouched. Save later turns this history into an audit record.
            _propertyHistory.Add("CredentialProperty", CredentialProperty, Me)

            ' Whitespace-only input is treated the same as Nothing and stored as DBNull, so "   "
            ' reads back as Nothing.
            If String.IsNullOrWhiteSpace(value) Then value = Nothing
            If value Is Nothing Then
                _row("CredentialProperty") = DBNull.Value

            Else
                _row("CredentialProperty") = value

            End If

            ' Dropping the cached entry makes the next AgentDirectoryEntry read bind a fresh
            ' DirectoryEntry.
            _dirEntry = Nothing
            OnPropertyChanged(CredentialPropertyEventArgs)

        End Set
    End Property
    ''' <summary>
    ''' A shared event-args instance is reused for every change notification of this property, both
    ''' here and in RaisePropertyChangedEvents.
    ''' </summary>
    Protected Shared ReadOnly CredentialPropertyEventArgs As New PropertyChangedEventArgs("CredentialProperty")
    ''' <summary>
    ''' Built once in the constructor with MemberName set, then handed to ValidateProperty on every
    ''' set.
    ''' </summary>
    Private CredentialPropertyValidationContext As Object

    ''' <summary>
    ''' Selects the card format that ValidateCardNumber applies and that the Credential formatting
    ''' helpers receive when a directory value is converted.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property CredentialType As Valvivio.Enums.CredentialType
        Get
            Return CType(_row("CredentialType"), Valvivio.Enums.CredentialType)
        End Get
        Set(ByVal value As Valvivio.Enums.CredentialType)
            ' Values outside the enumeration are ignored without an exception, history entry or
            ' notification, so the stored type stays as it was.
            If System.Enum.IsDefined(GetType(Valvivio.Enums.CredentialType), value) Then
                _propertyHistory.Add("CredentialType", CredentialType, Me, True)
                _row("CredentialType") = value
                OnPropertyChanged(CredentialTypeEventArgs)
            End If
        End Set
    End Property
    Protected Shared ReadOnly CredentialTypeEventArgs As New PropertyChangedEventArgs("CredentialType")

    Public Property OnCredentialChange As Valvivio.Enums.ADCredentialChangedOption
        Get
            Return CType(_row("OnCredentialChange"), Valvivio.Enums.ADCredentialChangedOption)
        End Get
        Set(ByVal value As Valvivio.Enums.ADCredentialChangedOption)
            ' Guarded the same way as CredentialType: a value outside ADCredentialChangedOption
            ' leaves the row, the history and the listeners untouched.
            If System.Enum.IsDefined(GetType(Valvivio.Enums.ADCredentialChangedOption), value) Then
                _propertyHistory.Add("OnCredentialChange", OnCredentialChange, Me, True)
                _row("OnCredentialChange") = value
                OnPropertyChanged(OnCredentialChangeEventArgs)
            End If
        End Set
    End Property
    Protected Shared ReadOnly OnCredentialChangeEventArgs As New PropertyChangedEventArgs("OnCredentialChange")

    ''' <summary>
    ''' Names the directory attribute whose values list the sites a new person is enrolled in. When
    ''' it is blank, GetPropertyInfo returns Nothing for SiteID and CreateNewPerson passes no site
    ''' list. Blank input is stored as database null.
    ''' </summary>
    <StringLength(50, ErrorMessageResourceName:="LengthPassword", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property SiteProperty As String
        Get
            Return If(IsDBNull(_row("SiteProperty")), Nothing, _row("SiteProperty"))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, SitePropertyValidationContext)
            _propertyHistory.Add("SiteProperty", SiteProperty, Me)

            If String.IsNullOrWhiteSpace(value) Then value = Nothing
            If value Is Nothing Then
                _row("SiteProperty") = DBNull.Value

            Else
                _row("SiteProperty") = value

            End If

            _dirEntry = Nothing
            OnPropertyChanged(SitePropertyEventArgs)

        End Set
    End Property
    Protected Shared ReadOnly SitePropertyEventArgs As New PropertyChangedEventArgs("SiteProperty")
    Private SitePropertyValidationContext As Object

    ''' <summary>
    ''' The CN of the directory group whose members FindAllValvivioGroupUsers synchronizes. Unlike
    ''' the other string properties, blank input is never stored as null.
    ''' </summary>
    <StringLength(50, ErrorMessageResourceName:="LengthPassword", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property SyncGroup As String
        Get
            Return If(IsDBNull(_row("SyncGroup")), Nothing, _row("SyncGroup"))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, SyncGroupValidationContext)
            _propertyHistory.Add("SyncGroup", SyncGroup, Me)

            If String.IsNullOrWhiteSpace(value) Then value = Nothing
            If value Is Nothing Then
                ' A blank or whitespace value falls back to the group name "Valvivio", so the
                ' search filter has a name once the setter has run. Rows loaded with a null still
                ' read back as Nothing through the getter.
                _row("SyncGroup") = "Valvivio"

            Else
                _row("SyncGroup") = value

            End If

            _dirEntry = Nothing
            OnPropertyChanged(SyncGroupEventArgs)

        End Set
    End Property
    Protected Shared ReadOnly SyncGroupEventArgs As New PropertyChangedEventArgs("SyncGroup")
    Private SyncGroupValidationContext As Object

#End Region

#Region " Variables"

    ''' <summary>
    ''' Lazily bound root of the default naming context. It is shared by every search and by the
    ''' account helpers, and the string property setters reset it to Nothing.
    ''' </summary>
    Private _dirEntry As DirectoryEntry
    Private _valvivioADUsers As New Dictionary(Of String, DirectoryEntry)
    ''' <summary>
    ''' Audit record written by Save or SystemLogging for created or updated rows. It is kept until
    ''' AcceptChanges, SystemLoggingAccept or SystemLoggingReject settles it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Audit record built by Delete. While it exists, saves write it instead of a property-change
    ''' record.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Wraps an existing data row. The three validation contexts must exist before any string
    ''' setter runs, because each setter passes its context to ValidateProperty.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        Me.CredentialPropertyValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CredentialProperty"}
        Me.SitePropertyValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "SiteProperty"}
        Me.SyncGroupValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "SyncGroup"}
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Managed view of the ADSI large-integer COM object that DirectoryEntry property values hold
    ''' for 64-bit attributes. GetPropertyInfo joins HighPart and LowPart into one Long.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("9068270b-0939-11d1-8be1-00c04fd8d503")>
    Public Interface IADsLargeInteger
        Property HighPart As UInteger
        Property LowPart As UInteger
    End Interface

    Public ReadOnly Property AgentDirectoryEntry As DirectoryEntry
        Get
            If _dirEntry Is Nothing Then
                Dim domain As String

                ' The RootDSE entry is needed for only this one read and is disposed at once. The
                ' resulting root entry is cached until a setter clears it.
                Using entry As New DirectoryEntry("LDAP://RootDSE")
                    domain = entry.Properties("defaultNamingContext").Value.ToString()
                End Using
                Dim path As String = String.Format("LDAP://{0}", domain)
                _dirEntry = New DirectoryEntry(path.ToString)
            End If

            Return _dirEntry
        End Get
    End Property

    ''' <summary>
    ''' Highest row version seen just before the last Refresh repopulated the table; CheckForChanges
    ''' compares against it.
    ''' </summary>
    Private _maxRowVersion As Long
    ''' <summary>
    ''' Any state other than Unchanged counts, including Added, Modified, Deleted and Detached rows.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return (_row.RowState <> DataRowState.Unchanged)
        End Get
    End Property

    Public ReadOnly Property MaxGroups As Integer
        Get
            'Returns the limit of Groups an individual card can belong to.
            'NOTE: 40 PlusOne Cards have GroupID's from 10000-19999
            'Classic-Cards(With Groups 00001-09999) can have up to 10 Groups.

            If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.Enterprise) Then
                ' With an Enterprise licence, the limit drops from 40 to 30 when
                ' SymelorIntegratedMode is set.
                If ApplicationSettings.AppSettings.SymelorIntegratedMode Then
                    Return 30
                Else
                    Return 40
                End If
            Else
                Return 10
            End If
        End Get
    End Property

    ''' <summary>
    ''' Runs the base preparation first, then hands the row to the DAL Add call. Save calls this for
    ''' every row state except Deleted.
    ''' </summary>
    Friend Overrides Sub PreSave()
        MyBase.PreSave()
        Valvivio.DAL.ADAgent.Add(_row)
    End Sub

    ''' <summary>
    ''' Deletion has two steps: the audit record is created here once, before the DAL deletes the
    ''' row. Calling Delete again keeps the first record instead of building a second one. Save or
    ''' SystemLogging writes the record later.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If _deletedSystemTransaction Is Nothing Then
            Me._deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, Nothing, String.Empty, String.Empty)
        End If

        Valvivio.DAL.ADAgent.Delete(_row)
    End Sub

    ''' <summary>
    ''' Persists the row inside the caller's database transaction and writes the matching audit
    ''' record in that same transaction. AcceptChanges must follow a commit to settle both the row
    ''' and the records.
    ''' </summary>
    Friend Sub Save(ByVal transaction As System.Data.Common.DbTransaction)
        Dim transactionType As Enums.SystemTransactionType
        ' The state is read before PreSave and the DAL save, since both work on the row and may
        ' change its state. A Detached row is one not yet in its table, so it is logged as
        ' Created.
        If _row.RowState = DataRowState.Detached Then
            transactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = Enums.SystemTransactionType.Deleted
        Else
            transactionType = Enums.SystemTransactionType.Updated
        End If

        ' Deleted rows skip PreSave, so a deleted row is not handed to DAL Add again.
        If _row.RowState <> DataRowState.Deleted Then
            PreSave()
        End If

        Valvivio.DAL.ADAgent.Save(_row, transaction)

        ' A record left over from an earlier attempt that never settled is rejected first, so a
        ' retried save does not keep two pending records.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If

        ' A pending deletion takes priority. Otherwise a record is built only when at least one
        ' property change was captured; a save with an empty history writes no audit record.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            Me._savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, Nothing, "", "")
            _savedSystemTransaction.Save(transaction)

        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)

        End If
    End Sub

    ''' <summary>
    ''' Called after the caller's transaction commits. The DAL marks the row Unchanged, the history
    ''' is emptied so the next save starts fresh, and both audit records are accepted and released.
    ''' </summary>
    Friend Sub AcceptChanges()
        Valvivio.DAL.ADAgent.AcceptChanges(_row)
        _propertyHistory.Clear()

        If Me._deletedSystemTransaction IsNot Nothing Then
            Me._deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        If Me._savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only changed rows are rolled back. An Unchanged row triggers nothing, not even change
    ''' notifications.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()

            '### When detached (because it is being deleted by the user in the UI) we just reject the changes and leave the object unchanged in the local table.
            If _row.RowState <> DataRowState.Detached Then
                RaisePropertyChangedEvents()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads the agent table from the database, optionally keeping local edits. Change
    ''' notifications are raised when this row comes back newer than before.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        ' The maximum is taken before Populate, so a row updated by the reload compares above it.
        ' For example, with a maximum of 500, a reloaded OriginalRowVersion of 512 raises
        ' notifications but 480 does not.
        _maxRowVersion = Valvivio.DAL.ADAgent.GetMaxRowVersion
        Valvivio.DAL.ADAgent.Populate(keepChanges, Nothing)
        CheckForChanges(_maxRowVersion)
    End Sub

    ''' <summary>
    ''' Synchronizes people with the members of the SyncGroup group. Members whose SID is already
    ''' assigned to a person are compared and updated, other members are created as new people, and
    ''' DeletePeople runs at the end. Any exception, including the connection-lost exception from
    ''' CreateNewPerson, is logged and ends the whole sweep, so DeletePeople is skipped.
    ''' </summary>
    Public Sub FindAllValvivioGroupUsers()
        Try
            ' Without the ActiveDirectory licence the method returns without logging anything.
            If Not SoftwareRegistration.IsLicensedFor(Enums.LicenseType.ActiveDirectory) Then Return
            ' We cannot add AD users as people if there are no sites. 
            If Not DAL.ADAgent.CheckPersonSiteRules Then
                ErrorManagement.LogError(String.Format("{0}", "Error adding AD user as a person: people must be enrolled in at least one site and there are no sites configured for the Active Directory Agent."))
                Return
            End If

            Using adSearcher As New DirectorySearcher(AgentDirectoryEntry)

                ' The group name is escaped, so parentheses or asterisks in SyncGroup are matched
                ' literally instead of changing the filter.
                adSearcher.Filter = String.Format("(&(ObjectClass=Group)(CN={0}))", EscapeLdapFilterValue(SyncGroup))

                Dim adResult As SearchResult = adSearcher.FindOne

                ' When no group matches, the method ends early and DeletePeople is not called.
                If adResult Is Nothing Then
                    Return
                End If

                'Grab all Members of Valvivio Group.
                Using adGroupEntry As DirectoryEntry = adResult.GetDirectoryEntry
                    ' ADSI Members returns an enumerable COM collection of the group's direct
                    ' members. Each element is wrapped in its own DirectoryEntry below.
                    Dim adUsersinValvivioGroup As Object = adGroupEntry.Invoke("Members", Nothing)

                    For Each adUser As Object In adUsersinValvivioGroup

                        Using user As New System.DirectoryServices.DirectoryEntry(adUser)
                            If Not user Is Nothing Then
                                ' Only entries whose schema class is user are processed. Nested
                                ' groups and other object classes in the member list are skipped,
                                ' and their members are not expanded.
                                If user.SchemaClassName = "user" Then
                                    If DAL.ADAgent.SIDAssignedToPerson(GetPropertyInfo(Enums.ADAgentProperties.SID, user)) Then
                                        ' A person whose record refuses directory updates is left
                                        ' alone entirely, including credentials and site
                                        ' enrollment.
                                        If Not DAL.ADAgent.PersonAllowingADUpdates(GetPropertyInfo(Enums.ADAgentProperties.SID, user)) Then Continue For
                                        CompareToDatabase(user)
                                    Else
                                        ' CreateNewPerson returns False both when creation fails
                                        ' and when the database is already marked unreachable, so
                                        ' the same message is logged in either case.
                                        If Not CreateNewPerson(user) Then
                                            ErrorManagement.LogError(String.Format("{0}", "Error adding AD User as a person"))
                                        End If
                                    End If
                                End If
                            End If
                        End Using
                    Next
                End Using
            End Using
            ' Reached only after every member was handled without an exception escaping to the
            ' catch below.
            DeletePeople()
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        End Try
    End Sub

    ''' <summary>
    ''' The DAL does the removal itself. This wrapper adds the licence check and logs any exception
    ''' instead of letting it escape.
    ''' </summary>
    Public Sub DeletePeople()
        Try
            If Not SoftwareRegistration.IsLicensedFor(Enums.LicenseType.ActiveDirectory) Then Return
            DAL.ADAgent.DeletePeople()
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        End Try
    End Sub

    ''' <summary>
    ''' An OriginalRowVersion greater than the value captured before a reload means the database
    ''' held a newer version of this row than the client had seen.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        'See if we got a version of this object not yet captured by the client (after saving a change).
        If Me.OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Raises the base notifications, then one for each of the five agent settings, so bound views
    ''' reread them after a reject or a reload.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        OnPropertyChanged(CredentialTypeEventArgs)
        OnPropertyChanged(CredentialPropertyEventArgs)
        OnPropertyChanged(OnCredentialChangeEventArgs)
        OnPropertyChanged(SitePropertyEventArgs)
        OnPropertyChanged(SyncGroupEventArgs)

    End Sub

    ''' <summary>
    ''' Returns False when bit 0x2 of userAccountControl is set and True otherwise; EnableAccount
    ''' clears that bit. A missing attribute gives a Value of Nothing, which CInt turns into 0, so
    ''' such an account counts as active.
    ''' </summary>
    Public Function IsAccountActive(User As DirectoryEntry) As Boolean
        If (CInt(User.Properties("userAccountControl").Value) And &H2) <> 0 Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Reads one attribute of a directory user, mostly as the text of its first value. A missing
    ''' attribute leaves Value as Nothing, so ToString throws. The catch turns that into Nothing for
    ''' every field except Custom. Fields with no case here also return Nothing.
    ''' </summary>
    Public Function GetPropertyInfo(ByVal Field As Enums.ADAgentProperties, ByVal User As DirectoryEntry, Optional CustomProperty As String = Nothing) As Object
        Try
            Select Case Field
                Case Enums.ADAgentProperties.SID
                    ' objectSid is a binary value. SecurityIdentifier converts it to the string
                    ' form beginning with "S-", which is the form passed to the DAL lookups.
                    Dim objectSid As Byte() = DirectCast(User.Properties("objectSid").Value, Byte())
                    Return New SecurityIdentifier(objectSid, 0).Value.ToString
                Case Enums.ADAgentProperties.GivenName
                    Return User.Properties("givenname").Value.ToString
                Case Enums.ADAgentProperties.Surname
                    Return User.Properties("sn").Value.ToString
                Case Enums.ADAgentProperties.FullName
                    Return User.Properties("name").Value.ToString
                Case Enums.ADAgentProperties.AccountName
                    Return User.Properties("SAMAccountName").Value.ToString
                Case Enums.ADAgentProperties.Email
                    Return User.Properties("mail").Value.ToString
                Case Enums.ADAgentProperties.UserPrincipalName
                    Return User.Properties("UserPrincipalName").Value.ToString
                Case Enums.ADAgentProperties.CredentialNumber
                    ' A CredentialProperty of Nothing compares equal to String.Empty under Visual
                    ' Basic string comparison. In that case the read is skipped and the method
                    ' ends by returning Nothing.
                    If Me.CredentialProperty <> String.Empty Then
                        Dim CredentialNumber = User.Properties(Me.CredentialProperty).Value
                        Return CredentialNumber.ToString
                    End If
                Case Enums.ADAgentProperties.WorkNumber
                    Return User.Properties("telephoneNumber").Value.ToString
                Case Enums.ADAgentProperties.StreetAddress
                    Return User.Properties("streetAddress").Value.ToString
                Case Enums.ADAgentProperties.City
                    Return User.Properties("l").Value.ToString
                Case Enums.ADAgentProperties.Province
                    Return User.Properties("st").Value.ToString
                Case Enums.ADAgentProperties.PostalCode
                    Return User.Properties("postalCode").Value.ToString
                Case Enums.ADAgentProperties.Country
                    Return User.Properties("c").Value.ToString
                Case Enums.ADAgentProperties.HomePhone
                    Return User.Properties("homePhone").Value.ToString
                Case Enums.ADAgentProperties.Mobile
                    Return User.Properties("mobile").Value.ToString
                Case Enums.ADAgentProperties.Info
                    Return User.Properties("info").Value.ToString
                Case Enums.ADAgentProperties.Title
                    Return User.Properties("title").Value.ToString
                Case Enums.ADAgentProperties.Department
                    Return User.Properties("department").Value.ToString
                Case Enums.ADAgentProperties.Company
                    Return User.Properties("company").Value.ToString
                Case Enums.ADAgentProperties.Custom
                    ' Custom reads any attribute by name. Unlike the fixed fields, an attribute
                    ' absent from the entry throws, while an attribute that is present with no
                    ' value returns Nothing.
                    If User.Properties.Contains(CustomProperty) Then
                        If Not User.Properties(CustomProperty).Value Is Nothing Then
                            Dim toreturn As String = User.Properties(CustomProperty).Value.ToString
                            ' A value whose ToString is only the COM type name is an unconverted
                            ' COM object, so the branch tries to read it as a 64-bit large
                            ' integer.
                            If toreturn.Equals("System.__ComObject") Then
                                Dim tryCOM As Object = User.Properties(CustomProperty).Value
                                ' A COM object that is not a large integer keeps the type-name
                                ' text as the result.
                                Dim v As IADsLargeInteger = TryCast(tryCOM, IADsLargeInteger)
                                If v IsNot Nothing Then
                                    ' Here's the number to convert.
                                    Dim value As Long = ((CLng(v.HighPart) << 32) Or v.LowPart)

                                    ' Assign number to DateTime.
                                    If value = 0 OrElse value = Long.MaxValue Then
                                        ' Both zero and Long.MaxValue map to the word "Never"
                                        ' instead of a date.
                                        toreturn = "Never"
                                    Else
                                        ' Other values are treated as Windows file times and
                                        ' formatted in local time; for example, HighPart 0 and
                                        ' LowPart 5 give five ticks after the file-time epoch.
                                        ' Values beyond DateTime.MaxValue are returned as the
                                        ' plain number. So are negative values, which the shift
                                        ' produces when HighPart has its top bit set.
                                        If value >= 0 AndAlso value <= DateTime.MaxValue.ToFileTime Then
                                            toreturn = DateTime.FromFileTime(value).ToString
                                        Else
                                            toreturn = value.ToString
                                        End If
                                    End If
                                End If
                            End If
                            Return toreturn
                        Else
                            Return Nothing
                        End If
                    Else
                        'Errors in this will cause a failure to Add or Remove properly.
                        Throw New InvalidOperationException()
                    End If
                Case Enums.ADAgentProperties.SiteID
                    ' Returns the raw Value instead of text: a single object for one value, or an
                    ' array when several values are present. CreateNewPerson unpacks it.
                    If Not String.IsNullOrWhiteSpace(Me.SiteProperty) Then Return User.Properties(Me.SiteProperty).Value

            End Select
        Catch ex As Exception
            ' For Custom, every failure surfaces as a fresh InvalidOperationException, including
            ' the missing-attribute throw above. For all other fields the error is swallowed.
            If Field = Enums.ADAgentProperties.Custom Then
                'Errors in this will cause a failure to Add or Remove properly.
                Throw New InvalidOperationException()
            End If
            Return Nothing
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Lists the plain names of the groups in the user's memberOf attribute. With no memberOf
    ''' values the count is -1, the loop does not run, and the list is empty.
    ''' </summary>
    Public Function GetGroups(ByVal User As DirectoryEntry) As List(Of String)
        Dim answer As New List(Of String)
        Dim count As Integer = User.Properties("memberOf").Count - 1
        For i As Integer = 0 To count
            ' Each value is a distinguished name. It is cut down to its first component's value,
            ' then passed through Regex.Unescape to remove backslash escapes.
            answer.Add(System.Text.RegularExpressions.Regex.Unescape(FriendlyGroupName(User.Properties("memberOf")(i))))
        Next
        Return answer
    End Function

    Public Sub AddUserToValvivioGroup(ByVal SID As String)

        Dim deUser As DirectoryEntry = FindUserBySID(SID)

    End Sub

    ''' <summary>
    ''' Returns the text between the first "=" and the first "," found from index 1. For example,
    ''' "CN=Sales,OU=Groups" gives start 2 and finish 8, so Substring(3, 5) returns "Sales".
    ''' </summary>
    Private Function FriendlyGroupName(ByVal GroupInfo As String)

        Dim start, finish As Integer
        start = GroupInfo.IndexOf("=", 1)
        finish = GroupInfo.IndexOf(",", 1)
        Return GroupInfo.Substring(start + 1, (finish - start - 1))

    End Function

    ''' <summary>
    ''' Creates a person, their site enrollment and, when the number is valid, a credential for a
    ''' directory user, all in one database transaction. Package, audit and group work happen after
    ''' the commit. Returns True only when the transaction committed. A SqlException outside the
    ''' inner handler marks the database unreachable and throws
    ''' ValvivioDatabaseConnectionLostException.
    ''' </summary>
    Private Function CreateNewPerson(ByVal User As DirectoryEntry)

        Dim PersonNumber As Guid
        Dim NewPersonCreated As Boolean = False
        Dim NewCredentialCreated As Boolean = False
        Dim toCardNumber As String = Nothing
        Dim GroupsAdded As Boolean = False

        ' When the database is already flagged unreachable, nothing is attempted and False is
        ' returned.
        If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using connection = Valvivio.DAL.Common.GetNewConnection()
                    connection.Open()
                    Using dbTransaction = connection.BeginTransaction()
                        Try
                            'Forcing the SID to prevent duplicate people.
                            PersonNumber = Valvivio.DAL.ADAgent.CreateNewPersonWithSID(Me, User, dbTransaction)

                            ' Guid.Empty from the DAL means no person was created; the transaction
                            ' is rolled back and False is returned.
                            If Not PersonNumber.Equals(Guid.Empty) Then

                                Dim sites As List(Of String) = Nothing
                                ' Sites come only from the SiteProperty attribute. When that
                                ' property is blank or the user has no value, sites stays Nothing
                                ' and AddToSites gets no list.
                                If Not String.IsNullOrWhiteSpace(Me.SiteProperty) Then
                                    Dim adSiteValue = GetPropertyInfo(Enums.ADAgentProperties.SiteID, User)
                                    If adSiteValue IsNot Nothing Then
                                        sites = New List(Of String)
                                        ' Multi-valued site attributes arrive as arrays, and each
                                        ' element becomes one site, so two values give two
                                        ' entries.
                                        If TypeOf adSiteValue Is Array Then
                                            For Each site In adSiteValue
                                                sites.Add(site)
                                            Next
                                        Else
                                            sites.Add(adSiteValue)
                                        End If
                                    End If
                                End If

                                Valvivio.DAL.ADAgent.AddToSites(PersonNumber, User, sites, dbTransaction)
                                If Not GetPropertyInfo(Enums.ADAgentProperties.CredentialNumber, User) Is Nothing Then
                                    toCardNumber = GetPropertyInfo(Enums.ADAgentProperties.CredentialNumber, User)
                                    ' ValidateCardNumber takes the number ByRef and rewrites it in
                                    ' normalized form. The in-use checks and CreateCredential
                                    ' below therefore see the padded value, not the raw attribute
                                    ' text.
                                    Dim validationErrors As List(Of Global.System.ComponentModel.DataAnnotations.ValidationException) = Me.ValidateCardNumber(toCardNumber)
                                    If validationErrors IsNot Nothing AndAlso validationErrors.Count = 0 Then
                                        ' A card already stored in raw hex form, or one matching a
                                        ' master credential in eplex hex form, is rejected as in
                                        ' use.
                                        If Valvivio.DAL.ADAgent.CardNumberExists(Credential.FormatCredentialToRawHex(toCardNumber, Me.CredentialType)) OrElse DAL.Site.IsMasterCredential(Credential.FormatCredentialToEplexHex(toCardNumber, Me.CredentialType)) Then
                                            validationErrors.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("CardNumberInUse")))
                                        End If
                                    End If

                                    ' A credential failure is only logged; the person is still
                                    ' committed, without a credential.
                                    If validationErrors IsNot Nothing AndAlso validationErrors.Count = 0 Then

                                        Valvivio.DAL.ADAgent.CreateCredential(Me, PersonNumber, toCardNumber, User, dbTransaction)
                                        NewCredentialCreated = True
                                    Else
                                        Dim builder As New Text.StringBuilder
                                        For Each result As Global.System.ComponentModel.DataAnnotations.ValidationException In validationErrors
                                            builder.AppendLine(result.Message.ToString)
                                        Next
                                        ErrorManagement.LogError(String.Format("Error creating credential for {0} .{2}Credential Number: {1}{2}{3}", GetPropertyInfo(Enums.ADAgentProperties.FullName, User), GetPropertyInfo(Enums.ADAgentProperties.CredentialNumber, User), Environment.NewLine, builder.ToString))
                                    End If
                                End If

                                ' Door devices are marked for an update only when a credential was
                                ' actually written.
                                If NewCredentialCreated Then
                                    DAL.DeviceStatus.MarkEPlexDoorDirtyByPeople(dbTransaction, New List(Of Guid) From {PersonNumber})
                                End If

                                ' After the commit, NewPersonCreated guards the catch blocks,
                                ' because a committed transaction cannot be rolled back. Later
                                ' failures are logged and the person stays.
                                dbTransaction.Commit()
                                NewPersonCreated = True

                                'Update the Package file and set up the person Array.
                                Valvivio.DAL.ADAgent.CreatePersonPackage(GetPropertyInfo(Enums.ADAgentProperties.SID, User), "N")

                                ' The audit entry lists the name, the email and the
                                ' IsAccountActive result, each on its own line.
                                SystemTransaction.InsertNew(Enums.SystemTransactionType.Created, Enums.ObjectType.ADUser, Nothing, Nothing, Nothing, Nothing, Nothing, String.Format("Name: {1}{0}Email: {2}{0}Active:{3} ", Environment.NewLine, GetPropertyInfo(Enums.ADAgentProperties.FullName, User), GetPropertyInfo(Enums.ADAgentProperties.Email, User), IsAccountActive(User)), GetPropertyInfo(Enums.ADAgentProperties.FullName, User))

                                ' Group assignment runs outside the committed transaction and uses
                                ' the normalized card number.
                                If NewCredentialCreated Then
                                    'Send Groups to Credential based on CredentialType.
                                    Valvivio.DAL.ADAgent.GroupsForNewlyCreatedCredentialsPublic(Me, PersonNumber, toCardNumber, User)
                                End If
                            Else
                                dbTransaction.Rollback()
                            End If
                        Catch dbEx As DBConcurrencyException
                            'We ignore these and move on to the next thing to update.
                            If Not NewPersonCreated Then dbTransaction.Rollback()

                        Catch ex As Exception
                            ' Inner failures are logged and rolled back without clearing
                            ' CanConnect, including SqlExceptions raised by the DAL calls here.
                            ' The outer SqlException handler sees only failures from connecting,
                            ' starting the transaction or rolling back.
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            If Not NewPersonCreated Then dbTransaction.Rollback()

                        End Try
                    End Using
                End Using
            Catch sqlEx As SqlClient.SqlException
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, sqlEx.ToString, sqlEx.StackTrace))
                ' Clearing the flag makes later CreateNewPerson and CompareToDatabase calls skip
                ' the database until something sets it again.
                DAL.DbExtensions.DatabaseState.CanConnect = False
                'The connection was lost while processing the ADAgent.
                Throw New ValvivioDatabaseConnectionLostException
            End Try
        End If

        ' Optional fields and the last-update time are written after the connection is released,
        ' and only for a person created here.
        If NewPersonCreated AndAlso Not PersonNumber.Equals(Guid.Empty) Then
            Valvivio.DAL.ADAgent.ADToDBOptionalFields(Me, PersonNumber, User)

            Valvivio.DAL.ADAgent.SetPersonLastUpdate(PersonNumber)
        End If

        Return NewPersonCreated

    End Function

    ''' <summary>
    ''' Brings an existing person in line with the directory user: optional fields, a credential
    ''' when the directory holds a new valid card, and group and site enrollment.
    ''' SetPersonLastUpdate runs only when at least one step reports a change. A SqlException clears
    ''' CanConnect but is not rethrown, so the sweep moves on and the CanConnect check skips later
    ''' users.
    ''' </summary>
    Private Sub CompareToDatabase(ByVal User As DirectoryEntry)
        Dim personUpdated As Boolean = False
        Dim toCardNumber As String

        If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                ' Guid.Empty means no matching person. Then only the card validation and logging
                ' below run, because every database step needs a person.
                Dim PersonNumber As Guid = Valvivio.DAL.ADAgent.ADToDBPersonCompare(Me, User)

                If Not PersonNumber.Equals(Guid.Empty) Then
                    If Valvivio.DAL.ADAgent.ADToDBOptionalFields(Me, PersonNumber, User) Then
                        personUpdated = True
                    End If
                End If

                'Logic to add a new card to a current person. Current Person checked, now check for card.
                If Not GetPropertyInfo(Enums.ADAgentProperties.CredentialNumber, User) Is Nothing Then
                    toCardNumber = GetPropertyInfo(Enums.ADAgentProperties.CredentialNumber, User)
                    ' The ByRef call normalizes toCardNumber, so every lookup below uses the
                    ' padded form.
                    Dim validationErrors As List(Of Global.System.ComponentModel.DataAnnotations.ValidationException) = Me.ValidateCardNumber(toCardNumber)
                    If validationErrors IsNot Nothing AndAlso validationErrors.Count = 0 Then
                        ' A card that is new, unused and not a master credential, on a known
                        ' person, gets a credential in its own transaction. The door marking uses
                        ' the new credential's id, not the person's.
                        If Not Valvivio.DAL.ADAgent.CardNumberExists(Credential.FormatCredentialToRawHex(toCardNumber, Me.CredentialType)) AndAlso Not DAL.Site.IsMasterCredential(Credential.FormatCredentialToEplexHex(toCardNumber, Me.CredentialType)) AndAlso Not PersonNumber.Equals(Guid.Empty) Then
                            Using connection = Valvivio.DAL.Common.GetNewConnection()
                                connection.Open()
                                Using dbTransaction = connection.BeginTransaction()
                                    Try
                                        Dim createCredential As Guid = Valvivio.DAL.ADAgent.CreateCredential(Me, PersonNumber, toCardNumber, User, dbTransaction)
                                        DAL.DeviceStatus.MarkEPlexDoorDirty(dbTransaction, New List(Of Guid) From {createCredential})
                                        dbTransaction.Commit()

                                        ' Groups for the new credential are sent after the commit.
                                        Valvivio.DAL.ADAgent.GroupsForNewlyCreatedCredentialsPublic(Me, PersonNumber, toCardNumber, User)

                                        personUpdated = True
                                    Catch dbEx As DBConcurrencyException
                                        'We ignore these and move on to the next thing to update.
                                        dbTransaction.Rollback()

                                    Catch ex As Exception
                                        ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                                        dbTransaction.Rollback()

                                    End Try
                                End Using
                            End Using
                        ElseIf Not PersonNumber.Equals(Guid.Empty) AndAlso Valvivio.DAL.ADAgent.CardBelongsToUserExists(Credential.FormatCredentialToRawHex(toCardNumber, Me.CredentialType), GetPropertyInfo(Enums.ADAgentProperties.SID, User)) Then
                            'Remove any groups this user might still be in.
                            If Valvivio.DAL.ADAgent.ADToDBRemoveGroup(Me, PersonNumber, User, toCardNumber) Then
                                personUpdated = True
                            End If
                            'Add User to specified DB group.
                            If Valvivio.DAL.ADAgent.ADToDBAddGroup(Me, PersonNumber, User, toCardNumber) Then
                                personUpdated = True
                            End If
                            ' Each step runs whatever the earlier ones returned, and any True
                            ' marks the person as updated. Group removal comes before group
                            ' addition.
                            If Valvivio.DAL.ADAgent.ADToDBAddSiteEnrollment(Me, PersonNumber, User) Then
                                personUpdated = True
                            End If
                            If Valvivio.DAL.ADAgent.ADToDBRemoveSiteEnrollment(Me, PersonNumber, User) Then
                                personUpdated = True
                            End If

                            If Valvivio.DAL.ADAgent.ADToDBAddCredentialSettingsSiteEnrollment(Me, PersonNumber, User, toCardNumber) Then
                                personUpdated = True
                            End If

                            If Valvivio.DAL.ADAgent.ADToDBRemoveCredentialSettingsSiteEnrollment(Me, User, toCardNumber) Then
                                personUpdated = True
                            End If
                        ElseIf Not PersonNumber.Equals(Guid.Empty) Then
                            ' A known person ends up here when their card exists but belongs to
                            ' someone else, or is a master credential. Only site enrollment is
                            ' synchronized and no credential work is done.
                            If Valvivio.DAL.ADAgent.ADToDBAddSiteEnrollment(Me, PersonNumber, User) Then
                                personUpdated = True
                            End If
                            If Valvivio.DAL.ADAgent.ADToDBRemoveSiteEnrollment(Me, PersonNumber, User) Then
                                personUpdated = True
                            End If
                        End If
                    Else
                        ' The log entry shows the user's name and the raw attribute value. Nothing
                        ' else is updated for that user in this pass except the optional fields
                        ' above.
                        Dim builder As New Text.StringBuilder
                        For Each result As Global.System.ComponentModel.DataAnnotations.ValidationException In validationErrors
                            builder.AppendLine(result.Message.ToString)
                        Next
                        ErrorManagement.LogError(String.Format("Error creating credential for {0} .{2}Credential Number: {1}{2}{3}", GetPropertyInfo(Enums.ADAgentProperties.FullName, User), GetPropertyInfo(Enums.ADAgentProperties.CredentialNumber, User), Environment.NewLine, builder.ToString))
                    End If
                Else 'Credential value is nothing (ie not specified so just do site enrollment)
                    ' No credential attribute value, so only site enrollment is synchronized.
                    If Not PersonNumber.Equals(Guid.Empty) Then
                        If Valvivio.DAL.ADAgent.ADToDBAddSiteEnrollment(Me, PersonNumber, User) Then
                            personUpdated = True
                        End If
                        If Valvivio.DAL.ADAgent.ADToDBRemoveSiteEnrollment(Me, PersonNumber, User) Then
                            personUpdated = True
                        End If
                    End If
                End If

                ' PersonNumber is never Guid.Empty when personUpdated is True, since every step
                ' that sets the flag needs a known person.
                If personUpdated Then
                    Valvivio.DAL.ADAgent.SetPersonLastUpdate(PersonNumber)
                End If
            Catch sqlEx As SqlClient.SqlException
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, sqlEx.ToString, sqlEx.StackTrace))
                ' CanConnect is cleared but the exception is not rethrown.
                DAL.DbExtensions.DatabaseState.CanConnect = False
            Catch ex As Exception
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Normalizes a card number in place and returns the validation errors for the current
    ''' CredentialType; an empty list means valid. Most formats first get a leading "." and have
    ''' their two dash-separated parts zero-padded before a resource regex is applied. Every format
    ''' then goes through the command-card and all-zero checks.
    ''' </summary>
    Private Function ValidateCardNumber(ByRef value As String) As List(Of Global.System.ComponentModel.DataAnnotations.ValidationException)
        ' Errors are collected instead of thrown, so several problems can be reported for one
        ' number.
        Dim answer As New List(Of Global.System.ComponentModel.DataAnnotations.ValidationException)

        'This is a hack to automatically assume the decimal point that is used for leading zeros of formatted card numbers is not mandatory.
        If Not Me.CredentialType = Enums.CredentialType.LargeCardHex AndAlso (Not String.IsNullOrEmpty(value) And Not value.StartsWith(".")) Then value = "." & value

        ' By this point every type except LargeCardHex has a leading "." added when it was
        ' missing, so "8-123" becomes ".8-123".
        Select Case Me.CredentialType
            ' Pads the part after the dot to 3 digits and the part after the dash to 5. For
            ' example, ".8-123" has its dash at index 2 and becomes ".008-00123".
            Case Enums.CredentialType.Valvivio, Enums.CredentialType.Standard26
                Dim index As Integer = value.IndexOf("-")
                If index > 0 Then
                    ' Substring(1, index - 1) skips the leading dot. The index must be above 0, so
                    ' a value with no dash is left as it is for the regex to judge.
                    Dim firstValue As String = If(value.Substring(1, index - 1).Length > 0, value.Substring(1, index - 1).PadLeft(3, "0"c), "")
                    Dim secondValue As String = If(value.Substring(index + 1).Length > 0, value.Substring(index + 1).PadLeft(5, "0"c), "")
                    ' When both parts are empty, as in ".-", the value is cleared and then fails
                    ' the regex.
                    If String.IsNullOrEmpty(firstValue) And String.IsNullOrEmpty(secondValue) Then
                        value = ""
                    Else
                        value = "." & firstValue & "-" & secondValue
                    End If
                End If

                Dim ValvivioRegex As New Text.RegularExpressions.Regex(RegularExpressionResources.GetString("ValvivioCardFormat"))
                If Not ValvivioRegex.IsMatch(value) Then answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))

            ' The number after the dot must parse as a UInt64 greater than zero. ".0" and any
            ' value above UInt64.MaxValue are reported as out of range; a regex mismatch is
            ' reported as a required card number.
            Case Enums.CredentialType.LargeCardDecimal
                Dim LargeCardDecimalRegex As New Text.RegularExpressions.Regex(RegularExpressionResources.GetString("LargeCardDecimalFormat"))
                If LargeCardDecimalRegex.IsMatch(value) Then
                    Dim numberVal As UInt64
                    If Not UInt64.TryParse(value.Substring(1), numberVal) OrElse numberVal = 0 Then answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("CardNumberOutOfRange")))
                Else
                    answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                End If

            ' No dot is added for this type. The whole value is parsed as hexadecimal, and zero is
            ' rejected as out of range.
            Case Enums.CredentialType.LargeCardHex
                Dim LargeCardHexRegex As New Text.RegularExpressions.Regex(RegularExpressionResources.GetString("LargeCardHexFormat"))
                If LargeCardHexRegex.IsMatch(value) Then
                    Dim numberVal As UInt64 = UInt64.Parse(value, Globalization.NumberStyles.AllowHexSpecifier)
                    If numberVal = 0 Then answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("CardNumberOutOfRange")))
                Else
                    answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                End If

            ' Parts are padded to 5 and 6 digits, then both are parsed as decimal and must not
            ' exceed 65535 and 524287. For example, ".65536-1" becomes ".65536-000001" and, if it
            ' matches the regex, fails the first limit.
            Case Enums.CredentialType.H10304
                Dim index As Integer = value.IndexOf("-")
                If index > 0 Then
                    Dim firstValue As String = If(value.Substring(1, index - 1).Length > 0, value.Substring(1, index - 1).PadLeft(5, "0"c), "")
                    Dim secondValue As String = If(value.Substring(index + 1).Length > 0, value.Substring(index + 1).PadLeft(6, "0"c), "")
                    If String.IsNullOrEmpty(firstValue) And String.IsNullOrEmpty(secondValue) Then
                        value = ""
                    Else
                        value = "." & firstValue & "-" & secondValue
                    End If
                End If

                Dim genericRegex As New Text.RegularExpressions.Regex(RegularExpressionResources.GetString("GenericCardAndBatchFormat"))
                If genericRegex.IsMatch(value) Then
                    If Not Integer.Parse(value.Substring(1, value.IndexOf("-") - 1)) <= 65535 OrElse Not Integer.Parse(value.Substring(value.IndexOf("-") + 1)) <= 524287 Then answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                Else
                    answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                End If

            ' Parts are padded to 4 and 7 digits. The first part is parsed with AllowHexSpecifier
            ' and must not exceed 65535; the second is parsed as decimal and must not exceed
            ' 1048575. A first part of "0123" is read as 291.
            Case Enums.CredentialType.Corporate1000
                Dim index As Integer = value.IndexOf("-")
                If index > 0 Then
                    Dim firstValue As String = If(value.Substring(1, index - 1).Length > 0, value.Substring(1, index - 1).PadLeft(4, "0"c), "")
                    Dim secondValue As String = If(value.Substring(index + 1).Length > 0, value.Substring(index + 1).PadLeft(7, "0"c), "")
                    If String.IsNullOrEmpty(firstValue) And String.IsNullOrEmpty(secondValue) Then
                        value = ""
                    Else
                        value = "." & firstValue & "-" & secondValue
                    End If
                End If

                Dim genericRegex As New Text.RegularExpressions.Regex(RegularExpressionResources.GetString("GenericCardAndBatchFormat"))
                If genericRegex.IsMatch(value) Then
                    If Not Integer.Parse(value.Substring(1, value.IndexOf("-") - 1), Globalization.NumberStyles.AllowHexSpecifier) <= 65535 OrElse Not Integer.Parse(value.Substring(value.IndexOf("-") + 1)) <= 1048575 Then answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                Else
                    answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                End If

            ' Same scheme with padding to 6 and 7 digits. The limit is 4194303 for the hex-parsed
            ' first part and 8388607 for the decimal second part.
            Case Enums.CredentialType.Corporate100048
                Dim index As Integer = value.IndexOf("-")
                If index > 0 Then
                    Dim firstValue As String = If(value.Substring(1, index - 1).Length > 0, value.Substring(1, index - 1).PadLeft(6, "0"c), "")
                    Dim secondValue As String = If(value.Substring(index + 1).Length > 0, value.Substring(index + 1).PadLeft(7, "0"c), "")
                    If String.IsNullOrEmpty(firstValue) And String.IsNullOrEmpty(secondValue) Then
                        value = ""
                    Else
                        value = "." & firstValue & "-" & secondValue
                    End If
                End If

                Dim genericRegex As New Text.RegularExpressions.Regex(RegularExpressionResources.GetString("GenericCardAndBatchFormat"))
                If genericRegex.IsMatch(value) Then
                    If Not Integer.Parse(value.Substring(1, value.IndexOf("-") - 1), Globalization.NumberStyles.AllowHexSpecifier) <= 4194303 OrElse Not Integer.Parse(value.Substring(value.IndexOf("-") + 1)) <= 8388607 Then answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                Else
                    answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                End If

            ' Pads the parts to 8 and 7 digits and checks them against the OEM regex. The decimal
            ' limits are 16777215 for the first part and 1048575 for the second.
            Case Enums.CredentialType.OEM20Bit
                If Not String.IsNullOrEmpty(value) And Not value.StartsWith(".") Then value = "." & value

                Dim index As Integer = value.IndexOf("-")
                If index > 0 Then
                    Dim firstValue As String = If(value.Substring(1, index - 1).Length > 0, value.Substring(1, index - 1).PadLeft(8, "0"c), "")
                    Dim secondValue As String = If(value.Substring(index + 1).Length > 0, value.Substring(index + 1).PadLeft(7, "0"c), "")
                    If String.IsNullOrEmpty(firstValue) And String.IsNullOrEmpty(secondValue) Then
                        value = ""
                    Else
                        value = "." & firstValue & "-" & secondValue
                    End If
                End If

                Dim genericRegex As New Text.RegularExpressions.Regex(RegularExpressionResources.GetString("GenericOEMCardAndBatchFormat"))
                If genericRegex.IsMatch(value) Then
                    If Not Integer.Parse(value.Substring(1, value.IndexOf("-") - 1)) <= 16777215 OrElse Not Integer.Parse(value.Substring(value.IndexOf("-") + 1)) <= 1048575 Then answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                Else
                    answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                End If

            ' Pads both parts to 8 digits, and each decimal part may be at most 16777215.
            Case Enums.CredentialType.OEM24Bit
                If Not String.IsNullOrEmpty(value) And Not value.StartsWith(".") Then value = "." & value

                Dim index As Integer = value.IndexOf("-")
                If index > 0 Then
                    Dim firstValue As String = If(value.Substring(1, index - 1).Length > 0, value.Substring(1, index - 1).PadLeft(8, "0"c), "")
                    Dim secondValue As String = If(value.Substring(index + 1).Length > 0, value.Substring(index + 1).PadLeft(8, "0"c), "")
                    If String.IsNullOrEmpty(firstValue) And String.IsNullOrEmpty(secondValue) Then
                        value = ""
                    Else
                        value = "." & firstValue & "-" & secondValue
                    End If
                End If

                Dim genericRegex As New Text.RegularExpressions.Regex(RegularExpressionResources.GetString("GenericOEMCardAndBatchFormat"))
                If genericRegex.IsMatch(value) Then
                    If Not Integer.Parse(value.Substring(1, value.IndexOf("-") - 1)) <= 16777215 OrElse Not Integer.Parse(value.Substring(value.IndexOf("-") + 1)) <= 16777215 Then answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                Else
                    answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                End If

            ' The NotInSymelorMode error is added but checking continues. Values longer than 34
            ' characters, counting the added dot, are out of range even when the regex matches.
            Case Enums.CredentialType.SymelorIntegratedCredential17Byte
                If Not ApplicationSettings.AppSettings.SymelorIntegratedMode Then answer.Add(New ValidationException(Utils.GetDataValidationResource("NotInSymelorMode")))

                Dim byte17Regex As New Text.RegularExpressions.Regex(RegularExpressionResources.GetString("Byte17CardFormat"))
                If byte17Regex.IsMatch(value) Then
                    If value.Length > 34 Then answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("CardNumberOutOfRange")))
                Else
                    answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("RequiredCardNumber")))
                End If

        End Select


        ' Runs for every type on the normalized value, converted to both the raw hex and the eplex
        ' hex forms.
        If DAL.Credential.CheckIfCommandCard(Credential.FormatCredentialToRawHex(value, Me.CredentialType), Credential.FormatCredentialToEplexHex(value, Me.CredentialType)) Then
            answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("IsCommandCard")))
        End If
        'all zeroes isn't allowed
        If value.Replace(".", String.Empty).Replace("-", String.Empty).All(Function(c) c = "0"c) Then
            ' The check ignores dots and dashes, so ".000-00000" is out of range. All is also True
            ' when no characters remain, so a value made only of those separators is rejected here
            ' too.
            answer.Add(New Global.System.ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("CardNumberOutOfRange")))
        End If

        Return answer
    End Function

#Region "Temporary Methods for Testing AD Imports"

    ''' <summary>
    ''' Creates a single account named ftry with number 11111, which CreateAdAccount places in the
    ''' Directors group.
    ''' </summary>
    Public Sub CreateSingle()

        Try
            CreateAdAccount("ftry", "First", "Try", 11111, AgentDirectoryEntry)

        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        End Try

    End Sub
    ''' <summary>
    ''' Creates accounts tuser690 through tuser1000, 311 in all. The first exception stops the loop
    ''' and is logged, and accounts already created stay in place.
    ''' </summary>
    Public Sub Create1000()

        Try
            For i As Integer = 690 To 1000
                CreateAdAccount($"tuser{i}", "Test", $"User{i}", i, AgentDirectoryEntry)
            Next
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        End Try

    End Sub

    ''' <summary>
    ''' Looks up tuser0 through tuser1000 by CN and removes each one found from the agent root's
    ''' children. An exception ends the loop.
    ''' </summary>
    Public Sub BulkDelete()

        Try

            For i As Integer = 0 To 1000
                Dim answer As DirectoryEntry = FindUserByName($"tuser{i}")
                If Not answer Is Nothing Then
                    ' Children.Remove acts on direct children, which is where CreateAdAccount adds
                    ' its accounts.
                    AgentDirectoryEntry.Children.Remove(answer)

                End If
            Next

        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        End Try

    End Sub

    ''' <summary>
    ''' Adds a user directly under Directory and sets its name attributes plus a pager value shaped
    ''' like a card number. It commits, sets a random password, adds the user to "Valvivio" and to
    ''' one department group chosen by UserNumber, then enables the account. It ends by closing the
    ''' cached AgentDirectoryEntry.
    ''' </summary>
    Public Sub CreateAdAccount(ByVal sUserName As String, ByVal sFirstName As String, ByVal sLastName As String, ByVal UserNumber As Integer, ByVal Directory As DirectoryEntry)

        Dim deChildren As DirectoryEntries = Directory.Children

        Dim deNewUser As DirectoryEntry
        deNewUser = deChildren.Add("CN=" & sUserName, "user")

        deNewUser.Properties("givenname").Value = sFirstName
        deNewUser.Properties("sn").Value = sLastName
        deNewUser.Properties("SAMAccountName").Value = sUserName
        deNewUser.Properties("userPrincipalName").Value = sUserName
        ' For example, UserNumber 42 stores ".008-42".
        deNewUser.Properties("pager").Value = $".008-{UserNumber}"

        ' The object must exist in the directory before the SetPassword invoke can act on it, so
        ' this commit comes first.
        deNewUser.CommitChanges()
        'set the new password
        SetPassword(deNewUser, CreateRandomPassword())

        AddUserToGroup(Directory, deNewUser, "Valvivio")

        ' Bands are checked in ascending order with exclusive upper limits. For example, 199 goes
        ' to Sales, 200 to Tech Support, 690 to Shipping and 1000 to Directors.
        If UserNumber < 200 Then
            AddUserToGroup(Directory, deNewUser, "Sales")
        ElseIf UserNumber < 400 Then
            AddUserToGroup(Directory, deNewUser, "Tech Support")
        ElseIf UserNumber < 500 Then
            AddUserToGroup(Directory, deNewUser, "Facilities")
        ElseIf UserNumber < 550 Then
            AddUserToGroup(Directory, deNewUser, "IT")
        ElseIf UserNumber < 600 Then
            AddUserToGroup(Directory, deNewUser, "Security")
        ElseIf UserNumber < 700 Then
            AddUserToGroup(Directory, deNewUser, "Shipping")
        ElseIf UserNumber < 800 Then
            AddUserToGroup(Directory, deNewUser, "Production")
        ElseIf UserNumber < 900 Then
            AddUserToGroup(Directory, deNewUser, "Marketing")
        ElseIf UserNumber < 950 Then
            AddUserToGroup(Directory, deNewUser, "Engineering")
        ElseIf UserNumber < 980 Then
            AddUserToGroup(Directory, deNewUser, "Managers")
        Else
            AddUserToGroup(Directory, deNewUser, "Directors")
        End If

        ' Enabling comes last, after the password is set.
        EnableAccount(deNewUser)

        deNewUser.Close()
        deNewUser.Dispose()

        ' Closes the cached root entry; _dirEntry still refers to it.
        AgentDirectoryEntry.Close()
    End Sub
    ''' <summary>
    ''' Eighteen random bytes encode to 24 Base64 characters with no padding, since 18 is a multiple
    ''' of 3. The fixed suffix adds an upper-case letter, a lower-case letter, a digit and a symbol,
    ''' for 28 characters in all.
    ''' </summary>
    Private Shared Function CreateRandomPassword() As String
        Dim bytes(17) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(bytes)
        End Using
        Return Convert.ToBase64String(bytes) & "aA1!"
    End Function
    Private Shared Sub SetPassword(ByVal dEntry As DirectoryEntry, ByVal sPassword As String)
        Dim oPassword() As Object = New Object() {sPassword}
        ' Calls the ADSI SetPassword method through late binding, then commits; the return value
        ' is not used.
        Dim oReturn As Object = dEntry.Invoke("SetPassword", oPassword)
        dEntry.CommitChanges()

        'clean up
        oPassword = Nothing
        oReturn = Nothing
    End Sub
    ''' <summary>
    ''' Sets bit 0x1 of userAccountControl and commits, then rereads the value, clears bit 0x2 and
    ''' commits again. IsAccountActive reads a cleared 0x2 bit as active.
    ''' </summary>
    Private Shared Sub EnableAccount(ByVal de As DirectoryEntry)

        Dim exp As Integer = CInt(de.Properties("userAccountControl").Value)
        de.Properties("userAccountControl").Value = exp Or 1
        de.CommitChanges()

        Dim val As Integer = CInt(de.Properties("userAccountControl").Value)
        de.Properties("userAccountControl").Value = val And Not &H2
        de.CommitChanges()

    End Sub
    ''' <summary>
    ''' Finds a group by CN under de and adds deUser to it, unless a member with the same relative
    ''' name is already present. Nothing happens when no such group exists.
    ''' </summary>
    Public Shared Sub AddUserToGroup(ByVal de As DirectoryEntry, ByVal deUser As DirectoryEntry, ByVal GroupName As String)
        Dim mySearcher As New DirectorySearcher
        mySearcher.SearchRoot = de
        mySearcher.Filter = "(&(objectClass=group) (cn=" + EscapeLdapFilterValue(GroupName) + "))"

        Dim mySearchResultColl As SearchResultCollection
        Dim mySearchResult As SearchResult
        Dim deGroup As DirectoryEntry

        'must find UserGroup so...
        mySearchResultColl = mySearcher.FindAll()
        Dim bFound As Boolean = False
        ' When several groups share the CN, only the first search result is used.
        If mySearchResultColl.Count > 0 Then
            'Create the UserGroup DirectoryEntry
            mySearchResult = mySearchResultColl(0)  'should only find one UserGroup
            deGroup = New DirectoryEntry(mySearchResult.Path)
            Dim members As Object = deGroup.Invoke("Members", Nothing)

            For Each member As Object In members
                Dim x As New DirectoryEntry(member)
                ' Members are compared by relative name, such as "CN=tuser5", and a match stops
                ' the scan. bFound ends True only when the loop exits on a match.
                Select Case x.Name
                    Case deUser.Name
                        bFound = True
                        x.Dispose()
                        Exit For
                    Case Else
                        bFound = False
                End Select

                x.Dispose()
            Next

            If bFound = False Then
                ' Add takes the user's ADsPath.
                deGroup.Invoke("Add", New Object() {deUser.Path.ToString})
            End If

            'commit changes and clean up
            deGroup.Close()
            deGroup.Dispose()
        End If
        mySearchResultColl.Dispose()
        mySearcher.Dispose()

    End Sub

#End Region

#Region " Source Tracking "

    ''' <summary>
    ''' Writes only the audit record for this object inside the given transaction, without saving
    ''' the row itself. The rules are the same as in the second half of Save.
    ''' </summary>
    Friend Sub SystemLogging(ByVal transaction As System.Data.Common.DbTransaction)
        Dim transactionType As Enums.SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            transactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = Enums.SystemTransactionType.Deleted
        Else
            transactionType = Enums.SystemTransactionType.Updated
        End If

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If

        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            Me._savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Me}), _propertyHistory, Nothing, "", "")
            _savedSystemTransaction.Save(transaction)

        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)

        End If
    End Sub

    ''' <summary>
    ''' Settles the records after a commit, as AcceptChanges does, but without touching the row.
    ''' </summary>
    Friend Sub SystemLoggingAccept()
        _propertyHistory.Clear()

        If Me._savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        If Me._deletedSystemTransaction IsNot Nothing Then
            Me._deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Discards both pending audit records. The property history is cleared too, so a later save
    ''' does not record changes made before the reject.
    ''' </summary>
    Friend Sub SystemLoggingReject()
        _propertyHistory.Clear()

        If Me._savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        If Me._deletedSystemTransaction IsNot Nothing Then
            Me._deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

    End Sub

#End Region

#Region " Search Methods "

    ''' <summary>
    ''' Searches under the agent root for one user with the given objectSid. The caller owns the
    ''' returned entry; the searcher is disposed when the method returns.
    ''' </summary>
    Public Function FindUserBySID(ByVal SID As String) As DirectoryEntry
        Using adSearch As New DirectorySearcher(AgentDirectoryEntry)

            adSearch.Filter = String.Format("(&(objectCategory=user)(objectSid={0}))", SID)
            Dim adResult As SearchResult = adSearch.FindOne

            If adResult IsNot Nothing Then
                Return adResult.GetDirectoryEntry
            Else
                Return Nothing
            End If
        End Using
    End Function
    ''' <summary>
    ''' Same lookup by CN, with the name escaped; returns the first match or Nothing.
    ''' </summary>
    Private Function FindUserByName(ByVal UserName As String) As DirectoryEntry
        Dim adSearch As New DirectorySearcher(AgentDirectoryEntry)

        adSearch.Filter = "(&(objectCategory=user)(CN=" & EscapeLdapFilterValue(UserName) & "))"
        Dim adResult As SearchResult = adSearch.FindOne

        If adResult IsNot Nothing Then
            Return adResult.GetDirectoryEntry
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Escapes characters that are special in LDAP search filters as a backslash and two hex
    ''' digits. For example, "R&amp;D (West)" becomes "R&amp;D \28West\29", and Nothing stays
    ''' Nothing.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If value Is Nothing Then Return Nothing

        Dim builder As New Text.StringBuilder
        For Each ch As Char In value
            Select Case ch
                Case "\"c
                    builder.Append("\5c")
                Case "*"c
                    builder.Append("\2a")
                Case "("c
                    builder.Append("\28")
                Case ")"c
                    builder.Append("\29")
                Case ChrW(0)
                    builder.Append("\00")
                Case Else
                    builder.Append(ch)
            End Select
        Next
        Return builder.ToString
    End Function

#End Region

#End Region

End Class
