Imports System.ComponentModel
Imports System.Data.Common
Imports System.Security
Imports System.Threading
Imports Valvivio.HelperClasses

''' <summary>
''' A person's optional field values: those of the common fields, or those of the site fields at
''' one site. Values removed are deleted when the person is saved.
''' </summary>
Public Class PersonOptionalFieldList
    Inherits MTObservableCollection(Of PersonOptionalField)
    Implements IDisposable

    ''' <summary>
    ''' Raised for each PropertyChanged of a value in the list, with that value as sender, so an
    ''' owner can follow edits without subscribing to every value itself; InsertItem adds the
    ''' handler, and RemoveItem and Dispose take it away.
    ''' </summary>
    Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

    Private _person As Person
    Private _site As Site
    ''' <summary>
    ''' For a person outside the shared table, the table his values are kept in.
    ''' </summary>
    Private _workingTable As DataTable
    ''' <summary>
    ''' Values that were already stored and were taken out of the list; each is already marked
    ''' deleted and waits here until Save writes the deletion and AcceptChanges disposes it, or
    ''' until Create or RejectChanges puts it back.
    ''' </summary>
    Private _removedValues As New List(Of PersonOptionalField)
    ''' <summary>
    ''' While True, RemoveItem only detaches a value and neither rejects nor deletes it; Load,
    ''' RejectChanges, Refresh and Dispose set it because their removals are bookkeeping, not
    ''' deletions.
    ''' </summary>
    Private _isLoading As Boolean
    Private disposedValue As Boolean

#Region "Constructors"
    ''' <summary>
    ''' The person's values of the common fields.
    ''' </summary>
    Protected Friend Sub New(ByVal person As Person)
        ' A site of Nothing selects the common fields everywhere: in LoadValues, in the table copy
        ' taken by Load, and in the values Create makes.
        Me.New(person, Nothing)
    End Sub

    ''' <summary>
    ''' The person's values of the site fields the site uses.
    ''' </summary>
    Protected Friend Sub New(ByVal person As Person, ByVal site As Site)
        _person = person
        _site = site
        Load()
    End Sub

    Private Function LoadValues() As List(Of PersonOptionalField)
        ' A new person has no stored rows, so the list starts empty without a database call.
        If _person.IsNew Then Return New List(Of PersonOptionalField)
        If _site Is Nothing Then Return DAL.PersonOptionalFields.GetOptionalFieldValues(_person).ToList
        Return DAL.PersonOptionalFieldsSite.GetOptionalFieldValues(_person, _site).ToList
    End Function

    Private Sub Load()
        _isLoading = True
        For Each value As PersonOptionalField In LoadValues()
            ' For a person outside the common table, the first loaded value's table becomes the
            ' working table, so values that Create adds later share the table of the loaded ones.
            If _workingTable Is Nothing AndAlso Not _person.IsInCommonTable Then _workingTable = value.RowTable
            ' Goes through the overridden InsertItem, so each loaded value is subscribed to, and
            ' Nothing or a value already present is skipped.
            InsertItem(Count, value)
        Next
        ' When nothing was loaded (a new person, or one with no values), a fresh copy of the
        ' matching common or site table is used instead; for a person in the common table
        ' _workingTable stays Nothing.
        If _workingTable Is Nothing AndAlso Not _person.IsInCommonTable Then
            _workingTable = If(_site Is Nothing, DAL.PersonOptionalFields.GetTableCopy(), DAL.PersonOptionalFieldsSite.GetTableCopy())
        End If
        _isLoading = False
    End Sub
#End Region

#Region "Values"
    ''' <summary>
    ''' The person's value of the field; Nothing when he has none.
    ''' </summary>
    Public Function GetPersonOptionalField(ByVal field As OptionalField) As PersonOptionalField
        If field Is Nothing Then Return Nothing
        ' Matching is by field ID only, and the first match wins.
        Return Items.FirstOrDefault(Function(v) v.OptionalFieldID = field.ID)
    End Function

    ''' <summary>
    ''' A new, empty value of the field for the person (the existing one when he has one).
    ''' </summary>
    Public Function Create(ByVal field As OptionalField) As PersonOptionalField
        If field Is Nothing Then Throw New ArgumentNullException("field")
        Dim existing As PersonOptionalField = GetPersonOptionalField(field)
        If existing IsNot Nothing Then Return existing

        ' A value removed since the last save is revived rather than a second row being made for
        ' the same field: RejectChanges undoes its deletion, and Add sends it through InsertItem,
        ' which restores its handler. Example: after the value of field 5 is removed, Create(field
        ' 5) returns that same object, and Save no longer deletes it.
        Dim removed As PersonOptionalField = _removedValues.FirstOrDefault(Function(v) v.OptionalFieldID = field.ID)
        If removed IsNot Nothing Then
            _removedValues.Remove(removed)
            removed.RejectChanges()
            Add(removed)
            Return removed
        End If

        Dim result As New PersonOptionalField(_person, field, _site, _workingTable)
        Add(result)
        Return result
    End Function

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As PersonOptionalField)
        ' Nothing and duplicates are ignored silently, so the several paths that insert (Load,
        ' Create, RejectChanges, Refresh) cannot add the same value twice.
        If item Is Nothing OrElse Contains(item) Then Return
        MyBase.InsertItem(index, item)
        AddHandler item.PropertyChanged, AddressOf ValuePropertyChanged
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As PersonOptionalField = Items(index)
        RemoveHandler item.PropertyChanged, AddressOf ValuePropertyChanged
        ' Outside loading, a value that was never saved is only rolled back and forgotten, while a
        ' saved one is marked deleted and kept in _removedValues so that Save can write the
        ' deletion.
        If Not _isLoading Then
            If item.IsNew Then
                item.RejectChanges()
            Else
                item.Delete()
                _removedValues.Add(item)
            End If
        End If
        MyBase.RemoveItem(index)
    End Sub

    ''' <summary>
    ''' Clear removes every value: the saved ones are deleted when the person is saved.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        ' Works on a snapshot because Remove changes Items; each value passes through RemoveItem
        ' and gets the same rollback-or-delete treatment as a single removal.
        For Each item As PersonOptionalField In Items.ToList
            Remove(item)
        Next
    End Sub

    Private Sub ValuePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        RaiseEvent ChildPropertyChanged(sender, e)
    End Sub
#End Region

#Region "Save"
    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' When Nothing is passed, errors go into a throwaway list, so only the return value
        ' reports the outcome.
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each item As PersonOptionalField In Items
            item.Validate(validationErrors)
        Next
        ' Errors already in the list when it was passed in count too, so a list that arrives
        ' non-empty gives False even when every value is valid.
        Return validationErrors.Count = 0
    End Function

    Friend Sub Save(ByVal transaction As DbTransaction)
        ' Deletions are written before the remaining values, all in the caller's transaction.
        For Each removed As PersonOptionalField In _removedValues
            removed.Save(transaction)
        Next
        For Each item As PersonOptionalField In Items
            item.Save(transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        ' After a successful save, removed values are accepted, disposed and forgotten, so a later
        ' Create makes a new value for their fields.
        For Each removed As PersonOptionalField In _removedValues
            removed.AcceptChanges()
            removed.Dispose()
        Next
        _removedValues.Clear()
        For Each item As PersonOptionalField In Items
            item.AcceptChanges()
        Next
    End Sub

    ''' <summary>
    ''' Removed values come back, new ones leave, the others lose their changes.
    ''' </summary>
    Public Sub RejectChanges()
        ' _isLoading keeps the RemoveItem call below from deleting anything; removed values are
        ' restored to the list before new ones are dropped.
        _isLoading = True
        For Each removed As PersonOptionalField In _removedValues
            removed.RejectChanges()
            InsertItem(Count, removed)
        Next
        _removedValues.Clear()
        For Each item As PersonOptionalField In Items.ToList
            ' IsNew is read before RejectChanges runs, so the decision rests on the state before
            ' the rollback; values that were new leave the list and are disposed.
            Dim wasNew As Boolean = item.IsNew
            item.RejectChanges()
            If wasNew Then
                RemoveItem(IndexOf(item))
                item.Dispose()
            End If
        Next
        _isLoading = False
    End Sub

    ''' <summary>
    ''' Reloads the values: gone ones leave, new ones join, the others refresh.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        ' Without keepChanges, local edits are rolled back first, so the reload is compared with
        ' stored state only.
        If Not keepChanges Then RejectChanges()
        ' Read before LoadValues so each kept value can compare against it in CheckForChanges; a
        ' new person uses 0.
        Dim previousVersion As Long = If(_person.IsNew, 0L, DAL.PersonOptionalFields.GetMaxRowVersion(_person.ID))
        Dim loaded As List(Of PersonOptionalField) = LoadValues()

        _isLoading = True
        For Each item As PersonOptionalField In Items.ToList
            If item.IsNew Then Continue For
            ' A saved value missing from the reload is dropped and disposed, unless keepChanges is
            ' set and it was edited here; _isLoading keeps it out of _removedValues.
            If Not loaded.Any(Function(l) l.ID = item.ID) AndAlso Not (keepChanges AndAlso item.WasModified) Then
                RemoveItem(IndexOf(item))
                item.Dispose()
            Else
                item.CheckForChanges(previousVersion)
            End If
        Next
        For Each candidate As PersonOptionalField In loaded
            ' Loaded values already in the list or waiting for deletion are disposed instead of
            ' added, so a refresh does not undo a pending removal.
            If Items.Any(Function(i) i.ID = candidate.ID) OrElse _removedValues.Any(Function(r) r.ID = candidate.ID) Then
                candidate.Dispose()
            Else
                InsertItem(Count, candidate)
            End If
        Next
        _isLoading = False
    End Sub
#End Region

#Region "Bulk Operations"
    ''' <summary>
    ''' Sets or clears the optional field values of many people in one transaction. Returns False
    ''' when the database cannot be reached or the change fails.
    ''' </summary>
    Public Shared Function BulkUpdate(ByVal settings As OptionalFieldsBulkUpdateSettings) As Boolean
        ' The caller must be a ValvivioPrincipal in the role; this is checked before anything in
        ' settings.
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("Edit-OptionalFieldValues") Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If
        ' With no people there is nothing to change, and True is returned without touching the
        ' database.
        If settings.PersonIDs Is Nothing OrElse settings.PersonIDs.Count = 0 Then Return True
        ' Missing lists are replaced with empty ones on the caller's settings object itself.
        If settings.CommonOptionalFieldsUpdateSettings Is Nothing Then settings.CommonOptionalFieldsUpdateSettings = New List(Of OptionalFieldsUpdateSettings)
        If settings.SiteOptionalFieldsUpdateSettings Is Nothing Then settings.SiteOptionalFieldsUpdateSettings = New List(Of OptionalFieldsUpdateSettings)
        ' A database already flagged as unreachable makes the call fail at once.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return False

        Try
            Using connection As DbConnection = DAL.Common.GetNewConnection()
                If Not DAL.Common.OpenConnection(connection) Then Return False
                Using transaction As DbTransaction = connection.BeginTransaction()
                    ' Any failure inside the transaction rolls it back, is logged and gives False,
                    ' so a partial update is never committed.
                    Try
                        DAL.PersonOptionalFields.BulkUpdate(settings, DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).ID, transaction)
                        transaction.Commit()
                    Catch ex As Exception
                        transaction.Rollback()
                        ErrorManagement.LogError(ex.ToString)
                        Return False
                    End Try
                End Using
            End Using
        Catch ex As SqlClient.SqlException
            ' A SqlException that escapes the inner handler, such as one raised while connecting,
            ' flags the database as unreachable, so later calls stop at the CanConnect check.
            ErrorManagement.LogError(ex.ToString)
            DAL.DbExtensions.DatabaseState.CanConnect = False
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Calls MyBase.ClearItems, not the override, so values are disposed without being deleted;
    ''' _removedValues is only emptied.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue AndAlso disposing Then
            _isLoading = True
            For Each item As PersonOptionalField In Items
                RemoveHandler item.PropertyChanged, AddressOf ValuePropertyChanged
                item.Dispose()
            Next
            MyBase.ClearItems()
            _removedValues.Clear()
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
