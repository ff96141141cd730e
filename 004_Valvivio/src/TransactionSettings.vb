' Wraps one data row of event settings for a site and owns its child settings: device
' transactions, logging filter, response instruction, actions, escalations and view filters.
' Children are created lazily by their properties, or eagerly by the new-record constructor and
' LoadAll, and each child's change events feed handlers that set one shared modified flag. Save
' validates the whole tree, then writes the row, every loaded child and a system transaction
' record in one database transaction, followed by AcceptChanges and Refresh. Refresh reloads from
' the database, using the Refreshing flag so reload events do not count as edits, and passes each
' child the matching ChangedSettings ID list.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Security
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.DAL.DbExtensions

Public Class TransactionSettings
    Inherits UniqueBase

    ''' <summary>
    ''' Shared by every instance and reloaded by DetailsList whenever it is Nothing or empty.
    ''' </summary>
    Private Shared _detailsList As ObjectModel.ObservableCollection(Of String)
    Private _loggingFilter As LoggingFilter
    Private _responseInstruction As ResponseInstruction
    Private _actions As EventActionList
    Private _deviceTransactions As DeviceTransactionList
    Private _escalations As EscalationList
    Private _viewFilters As ViewFilterList
    ''' <summary>
    ''' Modified flag for the whole object tree; set by the change handlers at the end of the class
    ''' and returned by WasModified instead of any base value.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' Per-child lists of record IDs handed to each child's Refresh; created with fixed keys by
    ''' ChangedSettings.
    ''' </summary>
    Private _changedSettings As Dictionary(Of String, List(Of Guid))
    ''' <summary>
    ''' True only while RefreshChildren runs inside Refresh, so the change handlers ignore events
    ''' raised by reloading.
    ''' </summary>
    Private Refreshing As Boolean
    ''' <summary>
    ''' Set when the row has been swapped for one the data layer reported as a deleted modified row;
    ''' read by Save, CheckForChanges and RefreshChildren.
    ''' </summary>
    Protected ModifiedRowDeleted As Boolean

    ' Events
    Friend Event TransactionSettingsRejectedEvent(ByVal sender As TransactionSettings)
    ' Private variables
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Save writes only one of these two: the deleted record if Delete(False) prepared it,
    ''' otherwise one built from the property history. AcceptChanges and RejectChanges clear both.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Built once per instance in the constructors and reused by the Active and Name setters.
    ''' </summary>
    Private ActiveValidationContext As Object
    Private NameValidationContext As Object

#Region "Eventargs"
    ''' <summary>
    ''' Shared event args reused for every notification, so raising a change allocates nothing new.
    ''' </summary>
    Protected Shared ReadOnly ActiveEventArgs As New PropertyChangedEventArgs("Active")
    Protected Shared ReadOnly LoggingFilterEventArgs As New PropertyChangedEventArgs("LoggingFilter")
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
#End Region

#Region "Properties"

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredTransactionSettingsActive")>
    Public Property Active() As Boolean
        Get
            Return CBool(_row("Active"))
        End Get
        Set(value As Boolean)
            ' ValidateProperty throws a ValidationException when the value fails the attribute
            ' above, so on failure neither the history nor the row changes.
            Validator.ValidateProperty(value, ActiveValidationContext)
            ' The history entry is added before the row is written so the getter still returns the
            ' previous value, which becomes the recorded old value.
            _propertyHistory.Add("Active", Active, Me, False, "", True, Nothing)
            _row("Active") = value
            ' The notification also reaches PropertyHasChanged, subscribed in the constructors,
            ' which flags the object modified.
            OnPropertyChanged(ActiveEventArgs)
        End Set
    End Property

    Public Shared ReadOnly Property DetailsList() As ObjectModel.ObservableCollection(Of String)
        Get
            ' An empty collection counts as not loaded, so if the lookup returns no details it is
            ' queried again on every access. The thread principal goes through TryCast, so a
            ' principal of another type reaches GetDetails as Nothing.
            If _detailsList Is Nothing OrElse _detailsList.Count = 0 Then
                _detailsList = DAL.EmergencyContact.GetDetails(TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
            End If

            Return _detailsList
        End Get
    End Property

    Public Property LoggingFilter() As LoggingFilter
        Get
            ' Loaded from the data layer on first read; handlers are attached only when a filter
            ' is found, and the property returns Nothing when none exists.
            If _loggingFilter Is Nothing Then
                _loggingFilter = DAL.LoggingFilter.GetLoggingFilter(Me)
                If _loggingFilter IsNot Nothing Then
                    AddHandler _loggingFilter.PropertyChanged, AddressOf PropertyHasChanged
                    AddHandler _loggingFilter.ItemChanged, AddressOf ItemHasChanged
                End If
            End If

            Return _loggingFilter
        End Get
        Set(value As LoggingFilter)
            ' The assigned filter is stored as given; the notification below marks this object
            ' modified through PropertyHasChanged.
            _loggingFilter = value
            OnPropertyChanged(LoggingFilterEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Name must be present and at most 50 characters; a 51-character value makes the setter throw
    ''' before the history or row changes.
    ''' </summary>
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredName")>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthName")>
    Public Property Name() As String
        Get
            Return _row("Name").ToString
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, NameValidationContext)
            ' Same order as Active: the old value is recorded before the row changes.
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    Public ReadOnly Property ResponseInstruction() As ResponseInstruction
        Get
            If _responseInstruction Is Nothing Then
                ' Loaded on first read and cached; later reads return the same instance with its
                ' handlers already attached.
                _responseInstruction = DAL.ResponseInstruction.GetResponseInstruction(Me)

                AddHandler _responseInstruction.PropertyChanged, AddressOf PropertyHasChanged
                AddHandler _responseInstruction.ItemChanged, AddressOf ItemHasChanged
            End If

            Return _responseInstruction
        End Get
    End Property

    Public ReadOnly Property Actions() As EventActionList
        Get
            If _actions Is Nothing Then
                ' Each list is built on first access with this object as owner, and its events are
                ' wired so any add, remove or item edit sets the modified flag.
                _actions = New EventActionList(Me)
                AddHandler _actions.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _actions.ItemChanged, AddressOf ItemHasChanged
            End If
            Return _actions
        End Get
    End Property

    Public ReadOnly Property DeviceTransactions As DeviceTransactionList
        Get
            If _deviceTransactions Is Nothing Then
                _deviceTransactions = New DeviceTransactionList(Me)
                AddHandler _deviceTransactions.CollectionChanged, AddressOf CollectionHasChanged
            End If
            Return _deviceTransactions
        End Get
    End Property

    Public ReadOnly Property Escalations As EscalationList
        Get
            If _escalations Is Nothing Then
                _escalations = New EscalationList(Me)
                AddHandler _escalations.CollectionChanged, AddressOf CollectionHasChanged
                ' Escalations also raise ChildCollectionChanged, so changes in their own nested
                ' collections count as modifications of these settings.
                AddHandler _escalations.ChildCollectionChanged, AddressOf ChildCollectionHasChanged
                AddHandler _escalations.ItemChanged, AddressOf ItemHasChanged
            End If
            Return _escalations
        End Get
    End Property

    Public ReadOnly Property ViewFilters As ViewFilterList
        Get
            If _viewFilters Is Nothing Then
                _viewFilters = New ViewFilterList(Me)
                AddHandler _viewFilters.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _viewFilters.ItemChanged, AddressOf ItemHasChanged
            End If
            Return _viewFilters
        End Get
    End Property

    ''' <summary>
    ''' Supplies the validation message for one property name, as used by data-error style binding.
    ''' Active and Name are checked against their attributes, reading the current value with
    ''' CallByName; each failure message becomes its own line, so a blank name yields the required
    ''' message followed by a newline. LoggingFilter always yields an empty string and any other
    ''' name goes to the base class.
    ''' </summary>
    Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim result As String = String.Empty

            Select Case propertyName
                Case "Active", "Name"
                    Try
                        ' Create a new list to hold the validation results 
                        Dim results As New List(Of ValidationResult)

                        ' A fresh context is made here instead of the cached ones because the
                        ' member name varies with each request.
                        Dim context As New ValidationContext(Me, serviceProvider:=Nothing, items:=Nothing)
                        context.MemberName = propertyName
                        Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), context, results)

                        If results.Count > 0 Then
                            Dim errorMessagesstringBuilder As New Text.StringBuilder
                            For Each validationResult In results
                                errorMessagesstringBuilder.AppendLine(validationResult.ErrorMessage)
                            Next
                            result = errorMessagesstringBuilder.ToString
                        End If

                    Catch ex As ArgumentException
                        ' The property was not found, so leave the Result value as is
                    End Try

                Case "LoggingFilter"
                    ' Do Nothing for performance reasons
                Case Else
                    result = MyBase.Item(propertyName)
            End Select

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Reports this class's own flag, which covers child objects as well as the row.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property
    Public ReadOnly Property ChangedSettings() As Dictionary(Of String, List(Of Guid))
        Get
            ' The six keys are fixed; AcceptChanges and RefreshChildren index them directly, so a
            ' new kind of child needs a key here and in both methods.
            If _changedSettings Is Nothing Then
                _changedSettings = New Dictionary(Of String, List(Of Guid))
                _changedSettings.Add("DeviceTransactions", New List(Of Guid))
                _changedSettings.Add("LoggingFilter", New List(Of Guid))
                _changedSettings.Add("ResponseInstruction", New List(Of Guid))
                _changedSettings.Add("Actions", New List(Of Guid))
                _changedSettings.Add("Escalations", New List(Of Guid))
                _changedSettings.Add("ViewFilters", New List(Of Guid))
            End If

            Return _changedSettings
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Wraps an existing row loaded from the database; child collections stay Nothing until their
    ''' properties or LoadAll create them, so Validate, Save and Delete skip children never touched.
    ''' </summary>
    Protected Friend Sub New(row As DataRow, parentSite As Site)
        MyBase.New(row, parentSite)

        ' The contexts must exist before any setter runs, since the setters pass them to
        ' Validator.
        ActiveValidationContext = New ValidationContext(Me, serviceProvider:=Nothing, items:=Nothing) With {.MemberName = "Active"}
        NameValidationContext = New ValidationContext(Me, serviceProvider:=Nothing, items:=Nothing) With {.MemberName = "Name"}

        Parent = parentSite
        Me.Parent = parentSite

        ' Listening to its own PropertyChanged lets the Active, Name and LoggingFilter setters
        ' mark the object modified.
        AddHandler PropertyChanged, AddressOf PropertyHasChanged

        ' Shared data-layer event; every instance receives it and ModifiedRowDeletedEventHandler
        ' compares row IDs to pick out its own.
        AddHandler DAL.TransactionSettings.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    ''' <summary>
    ''' Creates a new settings record for a site, with every child created empty up front so Save
    ''' writes them all.
    ''' </summary>
    Protected Friend Sub New(parentSite As Site, Optional settingName As String = Nothing)
        MyBase.New(DAL.TransactionSettings.Create, parentSite)

        ' These come before the Name assignment below because the Name setter validates through
        ' NameValidationContext.
        ActiveValidationContext = New ValidationContext(Me, serviceProvider:=Nothing, items:=Nothing) With {.MemberName = "Active"}
        NameValidationContext = New ValidationContext(Me, serviceProvider:=Nothing, items:=Nothing) With {.MemberName = "Name"}

        _row("Site_ID") = parentSite.ID

        If String.IsNullOrWhiteSpace(settingName) Then
            ' The default name is the resource text plus the next number counted from the site's
            ' current settings list; with two settings already present it ends in "# 3".
            Name = String.Format("{0} # {1}", Utils.GetResource("EventSettings"), parentSite.TransactionSettings.Count + 1)
        Else
            Name = settingName
        End If

        ' Written straight to the row, so unlike the setter it is neither validated nor added to
        ' the property history.
        _row("Active") = True

        _actions = New EventActionList(Me)
        AddHandler _actions.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _actions.ItemChanged, AddressOf ItemHasChanged

        _viewFilters = New ViewFilterList(Me)
        AddHandler _viewFilters.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _viewFilters.ItemChanged, AddressOf ItemHasChanged

        _escalations = New EscalationList(Me)
        AddHandler _escalations.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _escalations.ChildCollectionChanged, AddressOf ChildCollectionHasChanged
        AddHandler _escalations.ItemChanged, AddressOf ItemHasChanged

        _deviceTransactions = New DeviceTransactionList(Me)
        AddHandler _deviceTransactions.CollectionChanged, AddressOf CollectionHasChanged

        _responseInstruction = New ResponseInstruction(Me)
        AddHandler _responseInstruction.PropertyChanged, AddressOf PropertyHasChanged
        AddHandler _responseInstruction.ItemChanged, AddressOf ItemHasChanged

        _loggingFilter = New LoggingFilter(Me)
        AddHandler _loggingFilter.PropertyChanged, AddressOf PropertyHasChanged
        AddHandler _loggingFilter.ItemChanged, AddressOf ItemHasChanged

        ' Since this is a new event setting record, flag it as modified already
        _wasModified = True

        ' Attached after the defaults are set, so the initial Name assignment does not pass
        ' through PropertyHasChanged; the explicit flag above covers that.
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
        AddHandler DAL.TransactionSettings.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub
#End Region

#Region "CRUD"
    ''' <summary>
    ''' Collects errors from the base object and from each child already loaded into the given list
    ''' after clearing it. If Nothing is passed a local list is used, so the caller gets only the
    ''' Boolean result. True means no errors were found anywhere.
    ''' </summary>
    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors IsNot Nothing Then
            validationErrors.Clear()
        Else
            validationErrors = New List(Of ValvivioValidationError)
        End If

        MyBase.Validate(validationErrors)

        ' Only loaded children are checked; the guards test the fields, so the property reads in
        ' the loops below never trigger lazy loading.
        If _deviceTransactions IsNot Nothing Then
            For Each deviceTransaction As DeviceTransaction In _deviceTransactions
                deviceTransaction.Validate(validationErrors)
            Next
        End If

        If _loggingFilter IsNot Nothing Then
            _loggingFilter.Validate(validationErrors)
        End If

        If _responseInstruction IsNot Nothing Then
            _responseInstruction.Validate(validationErrors)
        End If

        If _actions IsNot Nothing Then
            For Each action As EventAction In Actions
                action.Validate(validationErrors)
            Next
        End If

        If _escalations IsNot Nothing Then
            For Each escalation As Escalation In Escalations
                escalation.Validate(validationErrors)
            Next
        End If

        If _viewFilters IsNot Nothing Then
            For Each filter As ViewFilter In ViewFilters
                filter.Validate(validationErrors)
            Next
        End If

        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Writes the settings and loaded children in one database transaction. The order is permission
    ''' check, validation, choosing the system transaction type, pre-save steps, the database
    ''' writes, then AcceptChanges and Refresh only after a commit.
    ''' </summary>
    Public Sub Save()
        ' Throws unless the current thread principal is a ValvivioPrincipal holding the
        ' "Edit-EventSettings" role.
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-EventSettings") Then
            Throw New SecurityException()
        End If

        ' Validate refills the shared error list, which goes into the exception so callers can
        ' show every message.
        If Not Validate(_validationErrors) Then
            Throw New ValvivioValidationException(_validationErrors)
        End If

        Dim saveSucceeded As Boolean
        Dim transactionType As SystemTransactionType
        transactionType = Nothing
        ' The type comes from the row state before saving: a detached new row is Created, a
        ' deleted row is Deleted, anything else is Updated.
        If _row.RowState = DataRowState.Detached Then
            transactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = SystemTransactionType.Deleted
        Else
            transactionType = SystemTransactionType.Updated
        End If

        ' A row swapped in by ModifiedRowDeletedEventHandler is not added again even when the
        ' object still reports itself as new.
        Dim isNewRow = IsNew And Not ModifiedRowDeleted
        saveSucceeded = False

        MyBase.PreSave()

        ' The filter's pre-save step runs only when it reports a change.
        If _loggingFilter IsNot Nothing Then
            If _loggingFilter.WasModified Then
                _loggingFilter.PreSave()
            End If
        End If

        ' When the database is marked unreachable, Save returns without writing or throwing, and
        ' the pending changes stay in memory.
        If DatabaseState.CanConnect Then
            Try
                ' Save the changes
                Using conn As DbConnection = DAL.Common.GetNewConnection
                    conn.Open()
                    Using transaction As DbTransaction = conn.BeginTransaction
                        Try
                            ' New rows are added to the data layer's table before the save call
                            ' writes them.
                            If isNewRow Then
                                DAL.TransactionSettings.Add(_row)
                            End If

                            ' The settings row is written first, then the children in a fixed
                            ' order, all with the same transaction, so one commit or rollback
                            ' covers the whole tree.
                            DAL.TransactionSettings.Save(_row, transaction)

                            If _deviceTransactions IsNot Nothing Then
                                _deviceTransactions.Save(transaction)
                            End If

                            If _loggingFilter IsNot Nothing Then
                                _loggingFilter.Save(transaction)
                            End If

                            If _responseInstruction IsNot Nothing Then
                                _responseInstruction.Save(transaction)
                            End If

                            If _actions IsNot Nothing Then
                                _actions.Save(transaction)
                            End If

                            If _escalations IsNot Nothing Then
                                _escalations.Save(transaction)
                            End If

                            If _viewFilters IsNot Nothing Then
                                _viewFilters.Save(transaction)
                            End If

                            ' Only an earlier Save that failed before commit can leave this set,
                            ' since success clears it in AcceptChanges; rolling it back keeps that
                            ' record out of this attempt.
                            If _savedSystemTransaction IsNot Nothing Then
                                _savedSystemTransaction.RejectChanges()
                            End If

                            ' A prepared delete record wins over the property history; with no
                            ' history and no delete record, no system transaction is written.
                            If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
                                ' Handle a new changed settings record being created or an existing one being updated
                                'Add a system transaction record for the record being saved
                                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object) From {Me}, _propertyHistory, DirectCast(Parent, Site), String.Empty, String.Empty)
                                _savedSystemTransaction.Save(transaction)
                            ElseIf _deletedSystemTransaction IsNot Nothing Then
                                ' Save the preloaded Deleted transaction
                                _deletedSystemTransaction.Save(transaction)
                            End If

                            ' Commit all the changes
                            transaction.Commit()

                            ' Read after the connection is disposed, so AcceptChanges and Refresh
                            ' run only once the commit has succeeded.
                            saveSucceeded = True

                        Catch ex As DBConcurrencyException
                            ' The changes have failed, rollback
                            transaction.Rollback()

                            ' Concurrency failures from the data adapter surface as the
                            ' application's own concurrency exception after rollback.
                            Throw New ValvivioConcurrencyException

                        Catch ex As SqlClient.SqlException
                            ' The changes have failed, rollback
                            transaction.Rollback()

                            ' The three listed SQL Server error numbers are reported as
                            ' concurrency conflicts; every other SQL error is logged and wrapped
                            ' in a generic saving error.
                            If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                                Throw New ValvivioConcurrencyException()
                            Else
                                ' Log the exception message + stacktrace
                                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                                ' Throw the error to the next level up
                                Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                            End If
                        Catch ex As Exception
                            ' Log the exception message + stacktrace
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                            ' The changes have failed, rollback
                            transaction.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        Finally
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ' Reached by SQL errors raised while getting or opening the connection or starting
                ' the transaction, since the inner handlers rethrow other exception types; the
                ' database is marked unreachable and Save returns quietly.
                ErrorManagement.LogError(ex.ToString())

                DatabaseState.CanConnect = False

                Exit Sub
            End Try

            If saveSucceeded Then
                AcceptChanges()
                ' Reloads this record and its children with keepChanges False, after AcceptChanges
                ' has just cleared every pending change.
                Refresh(False, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the children first, then deletes and saves the settings row in its own transaction.
    ''' If the database is marked unreachable or opening the connection fails, the children's Delete
    ''' calls have already run but the row is not deleted.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        Dim deleteSucceeded As Boolean = False

        If _deviceTransactions IsNot Nothing Then
            _deviceTransactions.Delete()
        End If

        If _responseInstruction IsNot Nothing Then
            _responseInstruction.Delete()
        End If

        If _loggingFilter IsNot Nothing Then
            _loggingFilter.Delete()
        End If

        If _escalations IsNot Nothing Then
            _escalations.Delete()
        End If

        If _actions IsNot Nothing Then
            _actions.Delete()
        End If

        If _viewFilters IsNot Nothing Then
            _viewFilters.Delete()
        End If

        If DatabaseState.CanConnect Then
            ' Delete this row
            Using conn As DbConnection = DAL.Common.GetNewConnection()
                Try
                    conn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())

                    DatabaseState.CanConnect = False

                    Exit Sub
                End Try

                Using transaction As DbTransaction = conn.BeginTransaction()
                    Try
                        ' The row is marked deleted in the data layer before the save call writes
                        ' that deletion.
                        DAL.TransactionSettings.Delete(_row)
                        DAL.TransactionSettings.Save(_row, transaction)

                        transaction.Commit()

                        deleteSucceeded = True

                    Catch ex As DBConcurrencyException
                        transaction.Rollback()

                        Throw New ValvivioConcurrencyException()

                    Catch ex As Exception
                        ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                        transaction.Rollback()

                        Throw ex
                    End Try
                End Using

            End Using

            If deleteSucceeded Then
                ' The deleted state is accepted in memory only after the database transaction
                ' committed.
                AcceptChanges()
            End If
        End If
    End Sub

    ''' <summary>
    ''' With True this performs the full database delete. With False it marks everything deleted in
    ''' memory only and prepares a Deleted system transaction, which a later Save writes in place of
    ''' a property-history record.
    ''' </summary>
    Protected Friend Overloads Sub Delete(commitDeleteToDatabase As Boolean)
        If commitDeleteToDatabase Then
            Delete()
        Else
            If _deviceTransactions IsNot Nothing Then
                _deviceTransactions.Delete()
            End If

            If _responseInstruction IsNot Nothing Then
                _responseInstruction.Delete()
            End If

            If _loggingFilter IsNot Nothing Then
                _loggingFilter.Delete()
            End If

            If _escalations IsNot Nothing Then
                _escalations.Delete()
            End If

            If _actions IsNot Nothing Then
                _actions.Delete()
            End If

            If _viewFilters IsNot Nothing Then
                _viewFilters.Delete()
            End If

            ' Created once, so calling this repeatedly before Save does not build a second record.
            If _deletedSystemTransaction Is Nothing Then
                _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, DirectCast(Parent, Site), String.Empty, String.Empty)
            End If

            DAL.TransactionSettings.Delete(_row)
        End If
    End Sub

    ''' <summary>
    ''' Makes the current in-memory state the new baseline after a successful database write, for
    ''' the row and every loaded child. The ChangedSettings lists are emptied but their keys kept,
    ''' the history and both system transactions are cleared, and the modified flag is reset.
    ''' </summary>
    Protected Friend Sub AcceptChanges()
        DAL.TransactionSettings.AcceptChanges(_row)

        If _deviceTransactions IsNot Nothing Then
            _deviceTransactions.AcceptChanges()
        End If

        If _loggingFilter IsNot Nothing Then
            _loggingFilter.AcceptChanges()
        End If

        If _responseInstruction IsNot Nothing Then
            _responseInstruction.AcceptChanges()
        End If

        If _actions IsNot Nothing Then
            _actions.AcceptChanges()
        End If

        If _escalations IsNot Nothing Then
            _escalations.AcceptChanges()
        End If

        If _viewFilters IsNot Nothing Then
            _viewFilters.AcceptChanges()
        End If

        If _changedSettings IsNot Nothing Then
            _changedSettings("DeviceTransactions").Clear()
            _changedSettings("LoggingFilter").Clear()
            _changedSettings("ResponseInstruction").Clear()
            _changedSettings("Actions").Clear()
            _changedSettings("Escalations").Clear()
            _changedSettings("ViewFilters").Clear()
        End If
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        _wasModified = False
    End Sub

    ''' <summary>
    ''' Reloads this site's settings and then the children. With keepChanges True and the object
    ''' modified, its own ID is added to modifiedIDs before Populate; a caller's list is extended in
    ''' place and an ID already present is not added twice. Afterwards the modified flag is restored
    ''' when changes are kept, otherwise cleared.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        If DatabaseState.CanConnect Then
            ' Captured before Populate so CheckForChanges can tell whether the reload brought a
            ' newer row version.
            Dim currentRowVersion As Long = OriginalRowVersion
            Dim currentWasModified As Boolean = _wasModified

            If keepChanges And WasModified Then
                If modifiedIDs Is Nothing Then
                    modifiedIDs = New List(Of Guid)
                    ' Add this record to the list
                    modifiedIDs.Add(ID)
                Else
                    ' Make sure this ID is not in the list already
                    If Not modifiedIDs.Contains(ID) Then
                        modifiedIDs.Add(ID)
                    End If
                End If
            End If

            ' Load the transactionsettings that are new or newly updated
            DAL.TransactionSettings.Populate(DirectCast(Parent, Site).ID, keepChanges, modifiedIDs)

            ' Runs before Refreshing is set, so the events it raises would flag the object;
            ' CheckForChanges restores the flag itself.
            CheckForChanges(currentRowVersion)

            ' Suppresses the change handlers while children reload, so reload events are not
            ' counted as user edits.
            Refreshing = True

            RefreshChildren(keepChanges)

            Refreshing = False

            If keepChanges Then
                _wasModified = currentWasModified
            Else
                _wasModified = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refreshes each loaded child with the matching ChangedSettings list. When changes are kept
    ''' and this row was swapped for a deleted modified one, every child's ID is first put in its
    ''' list so all related records count as changed; a list that already has entries is left as it
    ''' is.
    ''' </summary>
    Friend Sub RefreshChildren(Optional keepChanges As Boolean = False)
        If keepChanges And ModifiedRowDeleted Then
            ' This record's setting is deleted we need to signal that all the related items are modified
            If _deviceTransactions IsNot Nothing And ChangedSettings("DeviceTransactions").Count = 0 Then
                For Each dt As DeviceTransaction In _deviceTransactions
                    ChangedSettings("DeviceTransactions").Add(dt.ID)
                Next
            End If

            If _loggingFilter IsNot Nothing And ChangedSettings("LoggingFilter").Count = 0 Then
                ChangedSettings("LoggingFilter").Add(_loggingFilter.ID)
            End If

            If _responseInstruction IsNot Nothing And ChangedSettings("ResponseInstruction").Count = 0 Then
                ChangedSettings("ResponseInstruction").Add(_responseInstruction.ID)
            End If

            If _actions IsNot Nothing And ChangedSettings("Actions").Count = 0 Then
                For Each action As EventAction In _actions
                    ChangedSettings("Actions").Add(action.ID)
                Next
            End If

            If _escalations IsNot Nothing And ChangedSettings("Escalations").Count = 0 Then
                For Each escalation As Escalation In _escalations
                    ChangedSettings("Escalations").Add(escalation.ID)
                Next
            End If

            If _viewFilters IsNot Nothing And ChangedSettings("ViewFilters").Count = 0 Then
                For Each viewFilter As ViewFilter In _viewFilters
                    ChangedSettings("ViewFilters").Add(viewFilter.ID)
                Next
            End If
        End If

        ' Reading ChangedSettings here creates the dictionary if needed, so each child always
        ' receives a real list, never Nothing.
        If _deviceTransactions IsNot Nothing Then
            _deviceTransactions.Refresh(keepChanges, ChangedSettings("DeviceTransactions"))
        End If

        If _loggingFilter IsNot Nothing Then
            _loggingFilter.Refresh(keepChanges, ChangedSettings("LoggingFilter"))
        End If

        If _responseInstruction IsNot Nothing Then
            _responseInstruction.Refresh(keepChanges, ChangedSettings("ResponseInstruction"))
        End If

        If _actions IsNot Nothing Then
            _actions.Refresh(keepChanges, ChangedSettings("Actions"))
        End If

        If _escalations IsNot Nothing Then
            _escalations.Refresh(keepChanges, ChangedSettings("Escalations"))
        End If

        If _viewFilters IsNot Nothing Then
            _viewFilters.Refresh(keepChanges, ChangedSettings("ViewFilters"))
        End If
    End Sub

    ''' <summary>
    ''' Compares the reloaded row with the version captured before the reload. An unmodified object
    ''' whose row was swapped for a deleted one removes itself from the parent site's list.
    ''' Otherwise, if the reloaded version is newer, e.g. 12 against a captured 10, property change
    ''' events are raised for bindings; a version of 0 raises nothing.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        Dim saveModified As Boolean = _wasModified

        If Not Me.WasModified And ModifiedRowDeleted Then
            Dim index As Integer = DirectCast(Parent, Site).TransactionSettings.IndexOf(Me)
            If index >= 0 Then
                DirectCast(Parent, Site).TransactionSettings.RemoveAt(index)
            End If
        Else
            If Me.OriginalRowVersion > 0 AndAlso Me.OriginalRowVersion > maxRowVersion Then
                RaisePropertyChangedEvents()
            End If

            ' Raising the events above reaches PropertyHasChanged, which would set the flag, so
            ' the value from before the call is put back.
            _wasModified = saveModified
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        ' A row that is Detached before the base reject is treated as a negated delete. One that
        ' becomes Detached after it is treated as a negated insert. In both cases listeners are
        ' told so they can drop this object, by then unmodified, so leaving it offers no save.
        _wasModified = False
        If _row.RowState = DataRowState.Detached Then ' Negating Delete
            RaiseEvent TransactionSettingsRejectedEvent(Me)
        Else
            MyBase.RejectChanges()

            If _row.RowState = DataRowState.Detached Then ' Negating Insert
                RaiseEvent TransactionSettingsRejectedEvent(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If

        ' Each loaded child rolls back its own changes after the row has been handled.
        If _deviceTransactions IsNot Nothing Then
            _deviceTransactions.RejectChanges()
        End If

        If _loggingFilter IsNot Nothing Then
            _loggingFilter.RejectChanges()
        End If

        If _responseInstruction IsNot Nothing Then
            _responseInstruction.RejectChanges()
        End If

        If _actions IsNot Nothing Then
            _actions.RejectChanges()
        End If

        If _escalations IsNot Nothing Then
            _escalations.RejectChanges()
        End If

        If _viewFilters IsNot Nothing Then
            _viewFilters.RejectChanges()
        End If

        ' The history and both prepared system transactions are discarded so a later Save builds
        ' fresh ones.
        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        ' Reset again at the end because RaisePropertyChangedEvents above, and any change events
        ' raised during the child rollbacks, pass through the handlers that set the flag.
        _wasModified = False
    End Sub
#End Region

    ''' <summary>
    ''' Forces every child to be present: the LoggingFilter and ResponseInstruction properties load
    ''' from the data layer, and each list still missing is created with its handlers. Does nothing
    ''' when the database is marked unreachable.
    ''' </summary>
    Public Sub LoadAll()
        If DatabaseState.CanConnect Then
            ' Reading the property fills the field as a side effect; the assignment keeps the same
            ' value.
            _loggingFilter = Me.LoggingFilter
            _responseInstruction = Me.ResponseInstruction

            If _actions Is Nothing Then
                _actions = New EventActionList(Me)
                AddHandler _actions.CollectionChanged, AddressOf CollectionHasChanged
            End If
            If _deviceTransactions Is Nothing Then
                _deviceTransactions = New DeviceTransactionList(Me)
                AddHandler _deviceTransactions.CollectionChanged, AddressOf CollectionHasChanged
            End If
            If _escalations Is Nothing Then
                _escalations = New EscalationList(Me)
                AddHandler _escalations.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _escalations.ChildCollectionChanged, AddressOf ChildCollectionHasChanged
                AddHandler _escalations.ItemChanged, AddressOf ItemHasChanged
            End If
            If _viewFilters Is Nothing Then
                _viewFilters = New ViewFilterList(Me)
                AddHandler _viewFilters.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _viewFilters.ItemChanged, AddressOf ItemHasChanged
            End If
            AddHandler _actions.ItemChanged, AddressOf ItemHasChanged
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Handler for the shared data-layer event, so it runs in every instance for every reported
    ''' row; only the instance with the same ID acts.
    ''' </summary>
    Private Sub ModifiedRowDeletedEventHandler(row As DataRow)
        If Object.Equals(row("ID"), Me.ID) Then
            ' This is called when we have deleted ourself and later reload.  Since this is modified but deleted we 
            ' will keep our original object (the one that the user has modified) attached to the parent.  It must 
            ' be modified by a local user so we keep our setting.  The other events to reload settings will not run
            ' for this setting so that we can somewhat preserve user changes. IE. Return to list without saving.
            _row.Table.Rows.Remove(_row)
            ' Attach the deleted row to our copy of the settings.
            _row = row
            ' Read by Save, which then does not add the row again, and by CheckForChanges and
            ' RefreshChildren during the next Refresh.
            ModifiedRowDeleted = True
        End If
    End Sub

    ''' <summary>
    ''' Adds this class's own properties to the base notifications so bindings reread Active,
    ''' LoggingFilter and Name.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        OnPropertyChanged(ActiveEventArgs)
        OnPropertyChanged(LoggingFilterEventArgs)
        OnPropertyChanged(NameEventArgs)
    End Sub

    ''' <summary>
    ''' Changes to LastRefreshed are ignored, since they record reloads rather than edits.
    ''' </summary>
    Private Sub PropertyHasChanged(sender As Object, e As PropertyChangedEventArgs)
        If Not Refreshing AndAlso e.PropertyName <> "LastRefreshed" Then
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' The item and collection handlers below share one rule: any change outside a refresh flags
    ''' the whole settings object as modified.
    ''' </summary>
    Private Sub ItemHasChanged(sender As Object)
        If Not Refreshing Then
            _wasModified = True
        End If
    End Sub

    Private Sub CollectionHasChanged(sender As Object, e As Collections.Specialized.NotifyCollectionChangedEventArgs)
        If Not Refreshing Then
            _wasModified = True
        End If
    End Sub

    Private Sub ChildCollectionHasChanged(sender As Object, e As Collections.Specialized.NotifyCollectionChangedEventArgs)
        If Not Refreshing Then
            _wasModified = True
        End If
    End Sub
End Class
