Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Text
Imports Valvivio.HelperClasses
Imports Valvivio.DAL
Imports System.Threading
Imports System.ComponentModel
Imports System.Linq
Imports System.Security
Imports System.Data.Common

''' <summary>
''' Holds access schedules in one of two modes, chosen by whether _parent is set. With no parent
''' it is the system-wide list and tracks TimeZone objects in _addedItems and _deletedItems.
''' With a Present3 parent it tracks join rows in _addedRows and _deletedRows, keyed by
''' TimeZone.
''' </summary>
Public Class TimeZoneList
    Inherits MTObservableCollection(Of TimeZone)

    Friend Event ItemChanged(ByVal sender As Object)

    Friend Event ListChanged(ByVal sender As Object)

    ''' <summary>
    ''' A schedule sits in at most one pending list. Re-adding a pending delete cancels the
    ''' delete and records no add. Removing a pending add drops it and records no delete.
    ''' </summary>
    Private _addedItems As New List(Of TimeZone)
    Private _deletedItems As New List(Of TimeZone)
    Private _addedRows As New Dictionary(Of TimeZone, DataRow)
    Private _deletedRows As New Dictionary(Of TimeZone, DataRow)
    Private _parent As Present3 = Nothing
    Private _maxNumberOfTimeZones As Integer = 4
    Private _minNumberOfTimeZones As Integer = 1
    ''' <summary>
    ''' Each audit record is created once, in Save, and reused until AcceptChanges or
    ''' RejectChanges sets it back to Nothing. A second Save before either keeps the audit text
    ''' written by the first.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction

    ''' <summary>
    ''' Assigning an element writes straight into Items, which skips InsertItem and RemoveItem.
    ''' Nothing is tracked as added or deleted, no handlers are attached or detached, and no
    ''' change notification or ListChanged is raised.
    ''' </summary>
    Default Public Shadows Property Item(ByVal index As Integer) As TimeZone
        Get
            Return Items(index)
        End Get
        Set(ByVal value As TimeZone)
            Items(index) = value
        End Set
    End Property

    ''' <summary>
    ''' The timezones are being loaded from the svr_TimeZone table and all are assigned to the list.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub New()
        MyBase.New(DAL.TimeZone.GetTimeZones)

        'Handle events from the Database layer
        AddHandler DAL.TimeZone.TimeZoneAdded, AddressOf TimeZoneAdded
        ' These events are shared, so every system-level instance receives DB-layer
        ' notifications for all schedules.
        AddHandler DAL.TimeZone.TimeZoneDeleted, AddressOf TimeZoneDeleted

        ' Loaded schedules get only the rejection handler here. Schedules added later through
        ' InsertItem also get PropertyChanged.
        For Each item As TimeZone In Items
            'Handle events from each TimeZone
            AddHandler item.TimeZoneRejected, AddressOf TimeZoneRejected
        Next
    End Sub

    ''' <summary>
    ''' Loads only the schedules joined to this Present3. Here loaded schedules get only
    ''' PropertyChanged, not the rejection handler.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Present3)

        'We are reading and getting all present3-timezone combinations  
        MyBase.New(JoinPresent3TimeZones.GetPresent3TimeZones(parent))

        _parent = parent

        'Handle changes
        For Each tz As TimeZone In Me.Items

            'Handle the property changed of each tz
            AddHandler tz.PropertyChanged, AddressOf ItemWasChanged

        Next

        'Handle events coming from the DB layer jointable
        AddHandler JoinPresent3TimeZones.P3TimeZoneAssignmentAdded, AddressOf TimeZoneAdded
        AddHandler JoinPresent3TimeZones.P3TimeZoneAssignmentRemoved, AddressOf TimeZoneRemoved
    End Sub

#Region "Collection Changed Methods"

    ''' <summary>
    ''' Overrides the base insertitem function.
    ''' </summary>
    ''' <param name="index"></param>
    ''' <param name="item"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TimeZone)

        'If the item is null, throw exception
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a schedule")
        End If

        'If the position already exists in the collection, throw an exception
        If Me.Contains(item) Then
            ' Duplicates are refused. This keeps each TimeZone unique in Items and lets it
            ' serve as a dictionary key in _addedRows and _deletedRows.
            Throw New ArgumentException("This schedule already exists")
        End If

        'If the parent is nothing then we are in system
        If _parent Is Nothing Then

            'Get whether the tz is deleted
            Dim deleteIndex As Integer = _deletedItems.IndexOf(item)

            'Check if the timezone is also deleted, if so, just remove it from that list 
            If deleteIndex >= 0 Then
                _deletedItems.RemoveAt(deleteIndex)
            Else
                _addedItems.Add(item)
            End If

        Else

            'Check whether the timezone is also deleted.  If so, just remove it from that list
            'That means, we have it already in the database, so we have to check that
            If _deletedRows.ContainsKey(item) Then
                _deletedRows.Remove(item)
            Else
                ' The cap applies only when a new join row would be created. With 4 schedules
                ' already present, 4 + 1 > 4, so a fifth is refused. Restoring a pending
                ' delete skips this check.
                If (Items.Count + 1) > _maxNumberOfTimeZones Then
                    Throw New ArgumentException($"{Utils.GetResource("ReachedMaxTimeZones")} ({_maxNumberOfTimeZones})")
                End If

                'Now we can add it
                _addedRows.Add(item, JoinPresent3TimeZones.Create(_parent.ID, item.ID))
            End If

        End If

        'Handle events coming from this tz
        AddHandler item.TimeZoneRejected, AddressOf TimeZoneRejected

        'Handle changes
        AddHandler item.PropertyChanged, AddressOf ItemWasChanged

        'Insert it
        MyBase.InsertItem(index, item)


        'Raise the list event changed
        RaiseEvent ListChanged(Me)

    End Sub

    ''' <summary>
    ''' In system mode the current principal must be a ValvivioPrincipal holding
    ''' Delete-TimeZones. TryCast yields Nothing for any other principal type. The role is
    ''' checked before any tracking list or Items is touched.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)

        'Get the item
        Dim tz As TimeZone = Items(index)

        'If the parent is nothing then we are at system level
        If _parent Is Nothing Then

            'Before doing the delete, check for authorization
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse (Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-TimeZones")) Then _
                Throw New SecurityException

            'We must check if this timezone was added or an existing one
            'If it was added, remove it from the added collection else add it to the deleted collection
            Dim addIndex As Integer = _addedItems.IndexOf(tz)
            If addIndex >= 0 Then
                _addedItems.RemoveAt(addIndex)
            Else
                'If we want to remove it from the list, must remove it only, else if we have
                'to delete it from the DB then we should call Delete...
                _deletedItems.Add(tz)
            End If

        Else

            'We check the deleted rows. If the row was already existing in the DB, we should mark it as deleted 
            'but if it's still not there, we can simply remove it
            If _addedRows.ContainsKey(tz) Then
                _addedRows.Remove(tz)
            Else
                ' The existing join row is looked up now and kept, so Save can delete that
                ' exact row later.
                _deletedRows.Add(tz, JoinPresent3TimeZones.Find(_parent.ID, tz.ID))
            End If

        End If

        'Remove the events coming from the tz
        RemoveHandler tz.TimeZoneRejected, AddressOf TimeZoneRejected

        'Remove the events coming from the tz
        RemoveHandler tz.PropertyChanged, AddressOf ItemWasChanged

        'Remove the item
        MyBase.RemoveItem(index)

        'Raise the list changed events
        RaiseEvent ListChanged(Me)

    End Sub

    ''' <summary>
    ''' Deletes the timeZone.
    ''' </summary>
    ''' <param name="timeZone"></param>
    ''' <remarks></remarks>
    Protected Friend Sub Delete(ByVal timeZone As TimeZone, ByVal commitDelete As Boolean)

        'Remove it
        Me.Remove(timeZone)

        'Save the delete
        If commitDelete Then Me.Save()

    End Sub

    ''' <summary>
    ''' This overload always saves straight away.
    ''' </summary>
    Protected Friend Sub Delete(ByVal timeZone As TimeZone)
        Me.Delete(timeZone, True)
    End Sub

    ''' <summary>
    ''' With a parent, every linked schedule is queued for deletion except pending adds, which
    ''' are simply dropped. Without a parent, the tracking lists are emptied, so clearing
    ''' records no deletions, and no ListChanged is raised.
    ''' </summary>
    Protected Overrides Sub ClearItems()

        'If the parent is not nothing, move all timezones to the deleted collection
        If TypeOf _parent Is Present3 Then

            'For each one, check if it's part of the added rows else simply remove it
            For Each etz As TimeZone In Me.Items
                If _addedRows.ContainsKey(etz) Then
                    _addedRows.Remove(etz)
                Else
                    'Simply add it in the deleted collection
                    _deletedRows.Add(etz, JoinPresent3TimeZones.Find(_parent.ID, etz.ID))
                End If
            Next

            'Call the base's clearitems
            MyBase.ClearItems()

            'Raise the list changed event
            RaiseEvent ListChanged(Me)

        Else

            MyBase.ClearItems()

            'We can clear the items
            _deletedItems.Clear()
            _addedItems.Clear()

        End If

    End Sub

    Public Function CreateTimeZone(ByVal Type As Enums.ScheduleTypes) As TimeZone


        'Before adding, check for authorization
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse (Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-TimeZones")) Then _
            Throw New SecurityException

        ' The number comes from the count before adding, minus one. With 5 schedules, the new
        ' one is named "… # 4". Add goes through InsertItem, so the schedule is tracked as
        ' added.
        Dim etz As New TimeZone(String.Format("{0} # {1}", Utils.GetResource("TimeZone"), (Items.Count - 1).ToString), Type)

        'Insert this new items
        Me.Add(etz)

        Return etz

    End Function

    ''' <summary>
    ''' Only the type and the schedules are copied. The name is freshly generated by
    ''' CreateTimeZone, and the Add-TimeZones role is required.
    ''' </summary>
    Public Function CloneTimeZone(ByVal timeZoneToClone As TimeZone) As TimeZone

        'Create the new timezone
        Dim etz As TimeZone = Me.CreateTimeZone(timeZoneToClone.Type)

        If etz Is Nothing Then Return Nothing

        'Add all the schedules from the existing timezone to this new one
        etz.SetSchedules(timeZoneToClone.Schedules)

        Return etz

    End Function

#End Region

#Region "Serialization Methods"

    ''' <summary>
    ''' Saves all changes of the collection within a transaction.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Save()

        Dim Saved As Boolean = False

        ' When the database is marked unreachable, Save returns without writing and without
        ' error. Pending changes stay tracked.
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            ' Failures inside the transaction block are caught by the inner handlers. This
            ' outer handler therefore mainly sees SqlExceptions from opening the connection or
            ' starting the transaction. It swallows them after logging and marks the database
            ' unreachable.
            Try
                'Open the connection
                Using conn As DbConnection = DAL.Common.GetNewConnection()

                    conn.Open()

                    ' All join rows, schedules and audit records are written in this one
                    ' transaction. A failure anywhere rolls back everything.
                    Using transaction As DbTransaction = conn.BeginTransaction()

                        Try

                            Save(transaction)
                            transaction.Commit()
                            Saved = True
                            ' Save does not call AcceptChanges. The pending lists and audit
                            ' records stay populated until AcceptChanges clears them.
                            Return
                        Catch ex As DBConcurrencyException
                            ' Rolling back before RejectChanges leaves both the database and
                            ' the list in their pre-save state. Then the concurrency exception
                            ' is raised.
                            transaction.Rollback()
                            RejectChanges()
                            Throw New ValvivioConcurrencyException

                        Catch ex As Exception
                            'Rollback this transaction and rethrow the exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            ' Any other error is logged, rolled back and reverted locally. It
                            ' is then rethrown wrapped, with the original as inner exception.
                            transaction.Rollback()
                            RejectChanges()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try

                    End Using

                End Using

            Catch ex As SqlClient.SqlException
                'Save the error to Event Log
                ErrorManagement.LogError(ex.ToString)

                'We have lost connection with the database, update the CanConnect property
                DAL.DbExtensions.DatabaseState.CanConnect = False
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Save timeZoneList with transaction. 
    ''' </summary>
    ''' <param name="transaction"></param>
    ''' <remarks></remarks>
    Friend Sub Save(ByVal transaction As DbTransaction)

        'If the parent is nothing, we are at system level
        If _parent Is Nothing Then

            'Before doing the delete, check for authorization
            If _deletedItems.Count > 0 Then
                ' Checked once, before any deletion runs. Here the plain IPrincipal is used,
                ' so no ValvivioPrincipal cast is needed.
                If Not Thread.CurrentPrincipal.IsInRole("Delete-TimeZones") Then
                    Throw New SecurityException
                End If
            End If

            'Save all the deleted ones
            For Each etz As TimeZone In _deletedItems

                'Doesn't delete the Always or Never timezones
                If Not Equals(etz.ID, DAL.TimeZone.NATimeZoneID) _
                    And Not Equals(etz.ID, DAL.TimeZone.AllDayTimeZoneID) _
                        And Not Equals(etz.ID, DAL.TimeZone.AlwaysTimeZoneID) Then

                    'Delete timeZone
                    etz.Delete()

                    'Save timeZone
                    etz.Save(transaction)

                End If
            Next

            'Save all user defined timezones
            For Each etz As TimeZone In Me.Items

                If Not Equals(etz.ID, DAL.TimeZone.NATimeZoneID) _
                    And Not Equals(etz.ID, DAL.TimeZone.AllDayTimeZoneID) _
                        And Not Equals(etz.ID, DAL.TimeZone.AlwaysTimeZoneID) Then

                    'Save it
                    etz.Save(transaction)

                End If
            Next

        Else

            'Processing all new entries in the Present3 list
            If _addedRows.Count > 0 Then

                'Before adding, check for authorization
                If Not Thread.CurrentPrincipal.IsInRole("Add-TimeZones") Then
                    ' The role is required only when at least one join row is pending
                    ' addition.
                    Throw New SecurityException
                End If

                Dim eventString As New System.Text.StringBuilder
                Dim addedItems As New List(Of TimeZone)

                eventString.Append(String.Format("Schedules added to Present 3 settings:{0}", Environment.NewLine))

                ' The join rows built in InsertItem are handed to JoinPresent3TimeZones.Add
                ' only now, at save time.
                For Each oneTZ As KeyValuePair(Of TimeZone, DataRow) In _addedRows
                    eventString.AppendLine(oneTZ.Key.ToString)
                    addedItems.Add(oneTZ.Key)

                    'Add the timezone
                    JoinPresent3TimeZones.Add(oneTZ.Value)
                Next

                ' The Site is reached through the chain Present3.Parent → Reader → ACU → Site.
                ' Each CType throws if an ancestor has a different type.
                If _addedSystemTransaction Is Nothing Then

                    Dim transactionItems As New List(Of Object)
                    transactionItems.Add(_parent.Parent)
                    transactionItems.AddRange(addedItems)

                    _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, transactionItems, Nothing, CType(CType(_parent.Parent.Parent, ACU).Parent, Site), eventString.ToString(), "")

                End If
            End If

            'Processing all deleted entries in the Present3 list
            If _deletedRows.Count > 0 Then

                'Before deleting, check for authorization
                If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse (Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-TimeZones")) Then _
                    Throw New SecurityException

                Dim eventString As New System.Text.StringBuilder
                Dim removedItems As New List(Of TimeZone)

                eventString.Append(String.Format("Schedules removed from Present 3 settings:{0}", Environment.NewLine))

                'Collect the list of removed timeZones
                For Each oneTZ As KeyValuePair(Of TimeZone, DataRow) In _deletedRows
                    eventString.AppendLine(oneTZ.Key.ToString)
                    removedItems.Add(oneTZ.Key)

                    'Delete the timezone
                    JoinPresent3TimeZones.Delete(oneTZ.Value)
                Next

                'Creates the Deleted system transaction for this present3
                If _deletedSystemTransaction Is Nothing Then

                    Dim transactionItems As New List(Of Object)
                    transactionItems.Add(_parent.Parent)
                    transactionItems.AddRange(removedItems)

                    _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, transactionItems, Nothing, CType(CType(_parent.Parent.Parent, ACU).Parent, Site), eventString.ToString(), "")
                End If

            End If

            'Actually save it to the DB
            JoinPresent3TimeZones.Save(_addedRows.Values.ToArray, transaction)
            JoinPresent3TimeZones.Save(_deletedRows.Values.ToArray, transaction)

            ' Audit records are saved after the join rows in the same transaction, so a
            ' rollback discards both together.
            If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.Save(transaction)

            If _addedSystemTransaction IsNot Nothing Then _addedSystemTransaction.Save(transaction)

        End If

    End Sub

    ''' <summary>
    ''' Call this only after a successful commit. In system mode the three built-in schedules
    ''' are skipped. Both modes clear every pending list and both audit references.
    ''' </summary>
    Friend Sub AcceptChanges()

        If _parent Is Nothing Then

            'Process the deleted Users
            If _deletedItems.Count > 0 Then

                For Each item As TimeZone In _deletedItems

                    'We must accept it's changes as well
                    item.AcceptChanges()

                Next

            End If

            For Each etz As TimeZone In Me.Items

                'Doesn't accept changes for the Always, AllDay and NONE timezones
                If Not Equals(etz.ID, DAL.TimeZone.NATimeZoneID) _
                    And Not Equals(etz.ID, DAL.TimeZone.AllDayTimeZoneID) _
                        And Not Equals(etz.ID, DAL.TimeZone.AlwaysTimeZoneID) Then

                    etz.AcceptChanges()

                End If

            Next

        Else

            'Accept the changes for deleted ones
            JoinPresent3TimeZones.AcceptChanges(_deletedRows.Values.ToArray)

            'Accept the changes for the added ones
            JoinPresent3TimeZones.AcceptChanges(_addedRows.Values.ToArray)

        End If

        'Handle SystemTransaction
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.AcceptChanges()
            _addedSystemTransaction = Nothing
        End If

        _deletedItems.Clear()
        _addedItems.Clear()
        _addedRows.Clear()
        _deletedRows.Clear()

    End Sub

    ''' <summary>
    ''' Only system mode uses the argument. With a parent, every pending join row is accepted
    ''' whatever list is passed. Both audit records are always accepted in full.
    ''' </summary>
    Friend Sub AcceptChanges(ByVal timeZones As List(Of TimeZone))

        If _parent Is Nothing Then

            'Accept the changes for each timeZone
            For Each tz As TimeZone In timeZones

                'We must accept it's changes as well
                AcceptChanges(tz)

            Next

            'Reset wasModified flag for each timeZones
            ResetWasModified()

        Else

            'Accept the changes for deleted ones
            JoinPresent3TimeZones.AcceptChanges(_deletedRows.Values.ToArray)

            'Accept the changes for the added ones
            JoinPresent3TimeZones.AcceptChanges(_addedRows.Values.ToArray)

            _addedRows.Clear()
            _deletedRows.Clear()

        End If

        'Handle SystemTransaction
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.AcceptChanges()
            _addedSystemTransaction = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The argument is used only in system mode. With a parent, all pending join rows are
    ''' accepted and cleared.
    ''' </summary>
    Friend Sub AcceptChanges(ByVal tz As TimeZone)

        If Me._parent Is Nothing Then

            'accept the changes for a specific timeZone
            Dim id As Guid = tz.ID

            Dim deleteIndex As Integer = _deletedItems.IndexOf(tz)

            'Remove it from the deletedItems
            If deleteIndex >= 0 Then _deletedItems.RemoveAt(deleteIndex)

            Dim addIndex As Integer = _addedItems.IndexOf(tz)

            'Remove it from the addedItems
            If addIndex >= 0 Then _addedItems.RemoveAt(addIndex)

            'Accept changes for each tz
            tz.AcceptChanges()

            'Reset wasModified flag for all groups
            ResetWasModified()

        Else

            'Accept the changes for deleted ones
            JoinPresent3TimeZones.AcceptChanges(_deletedRows.Values.ToArray)

            'Accept the changes for the added ones
            JoinPresent3TimeZones.AcceptChanges(_addedRows.Values.ToArray)

            _addedRows.Clear()
            _deletedRows.Clear()

        End If

        'Handle SystemTransaction
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.AcceptChanges()
            _addedSystemTransaction = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Deleted schedules are put back at the end through MyBase.InsertItem, which bypasses the
    ''' tracking and cap in InsertItem, so the original order is not restored. In parent mode,
    ''' Me.Remove runs RemoveItem, which removes the key from _addedRows. That is why the added
    ''' keys are copied with ToList before looping.
    ''' </summary>
    Public Sub RejectChanges()

        If _parent Is Nothing Then

            'Handle adding items
            For Each ctz As TimeZone In _addedItems.ToList

                'Remove it from the items list
                Me.Remove(ctz)

            Next

            'Handle deleted items
            For Each etz As Valvivio.TimeZone In _deletedItems

                'Add it to the back of the items list
                MyBase.InsertItem(MyBase.Items.Count, etz)

                'Since the xml will remain the same, this is the only hack 
                'we have found to handle xml data
                etz.RejectChanges()
            Next

            'Rejects all the user defined timezones
            For Each etz As TimeZone In Me.Items

                'Reject it's changes as well
                etz.RejectChanges()

            Next

        Else
            'Handle deleted items
            For Each amz As KeyValuePair(Of TimeZone, DataRow) In _deletedRows

                'Handle events and changes coming from this tz
                AddHandler amz.Key.TimeZoneRejected, AddressOf TimeZoneRejected
                AddHandler amz.Key.PropertyChanged, AddressOf ItemWasChanged

                'Add it to the back of the items list
                MyBase.InsertItem(MyBase.Items.Count, amz.Key)

                'Since the xml will remain the same, this is the only hack 
                'we have found to handle xml data
                amz.Value.RejectChanges()

            Next

            'Rejects changes for the added ones in the join table
            For Each row As TimeZone In _addedRows.Keys.ToList

                'Rejects changes
                _addedRows(row).RejectChanges()

                'Remove it from the items list
                Me.Remove(row)

            Next

        End If

        'Reset the added / deleted array
        _deletedItems.Clear()
        _addedItems.Clear()
        _deletedRows.Clear()


        'Handle SystemTransaction
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.RejectChanges()
            _addedSystemTransaction = Nothing
        End If

        'Reset collection
        MyBase.OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))


    End Sub

    ''' <summary>
    ''' Schedules are restored or removed only in system mode. With a parent, only the audit
    ''' records are rejected.
    ''' </summary>
    Friend Sub RejectChanges(ByVal timeZones As List(Of TimeZone))

        'If level is system, apply differently
        If _parent Is Nothing Then

            For Each tz As TimeZone In timeZones

                Dim id As Guid = tz.ID

                'Get whether it's existing
                Dim deleteIndex As Integer = _deletedItems.IndexOf(tz)

                Dim addIndex As Integer = _addedItems.IndexOf(tz)

                'Remove it from the deletedItems
                If deleteIndex >= 0 Then

                    ' A pending delete is undone by re-appending the schedule at the end of
                    ' the list, not at its former index.
                    _deletedItems.RemoveAt(deleteIndex)

                    'Add it to the back of the items list
                    MyBase.InsertItem(MyBase.Items.Count, tz)

                    'Since the xml will remain the same, this is the only hack 
                    'we have found to handle xml data
                    tz.RejectChanges()

                Else
                    'Remove it from the addedItems
                    If addIndex >= 0 Then

                        'Remove it from the items list
                        Me.Remove(tz)

                        'Since the xml will remain the same, this is the only hack 
                        'we have found to handle xml data
                        tz.RejectChanges()

                    End If

                End If

            Next

        End If

        'Handle SystemTransaction
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.RejectChanges()
            _addedSystemTransaction = Nothing
        End If

        'Reset WasModified for any tz
        ResetWasModified()

    End Sub

    ''' <summary>
    ''' In parent mode the argument is ignored and every pending join row is reverted. The added
    ''' keys are copied with ToList because Me.Remove goes through RemoveItem, which changes
    ''' _addedRows.
    ''' </summary>
    Friend Sub RejectChanges(ByVal tz As TimeZone)

        If Me._parent Is Nothing Then

            'Reject changes for specific timeZone
            Dim id As Guid = tz.ID

            Dim deleteIndex As Integer = _deletedItems.IndexOf(tz)

            Dim addIndex As Integer = _addedItems.IndexOf(tz)

            'Remove it from the deletedItems
            If deleteIndex >= 0 Then

                _deletedItems.RemoveAt(deleteIndex)

                'Add it to the back of the items list
                MyBase.InsertItem(MyBase.Items.Count, tz)

                'Since the xml will remain the same, this is the only hack 
                'we have found to handle xml data
                tz.RejectChanges()

            Else
                'Remove it from the addedItems
                If addIndex >= 0 Then

                    'Remove it from the items list
                    Me.Remove(tz)

                    'Since the xml will remain the same, this is the only hack 
                    'we have found to handle xml data
                    tz.RejectChanges()

                End If

            End If

        Else

            'Handle deleted items
            For Each amz As KeyValuePair(Of TimeZone, DataRow) In _deletedRows

                'Add it to the back of the items list
                MyBase.InsertItem(MyBase.Items.Count, amz.Key)

                'Since the xml will remain the same, this is the only hack 
                'we have found to handle xml data
                amz.Value.RejectChanges()

            Next

            'Rejects changes for the added ones in the join table
            For Each row As TimeZone In _addedRows.Keys.ToList

                'Rejects changes
                _addedRows(row).RejectChanges()

                'Remove it from the items list
                Me.Remove(row)

            Next

            'Handle SystemTransaction
            If _deletedSystemTransaction IsNot Nothing Then
                _deletedSystemTransaction.RejectChanges()
                _deletedSystemTransaction = Nothing
            End If

            If _addedSystemTransaction IsNot Nothing Then
                _addedSystemTransaction.RejectChanges()
                _addedSystemTransaction = Nothing
            End If

        End If

        'Reset WasModified for any tz
        ResetWasModified()

    End Sub

    ''' <summary>
    ''' Refresh all timezones
    ''' </summary>
    ''' <param name="keepChanges"></param>
    ''' <remarks></remarks>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)

        'Get all existing elements
        Dim existingTimeZones() As TimeZone = Me.Items.ToArray

        'Here, we will keep the timeZones which are modified (not refreshed)
        Dim wasModifiedTimeZone As New List(Of Guid)

        'If level is not system, modified timezone should not be touched
        If Not Me._parent Is Nothing Then

            'Update all data in the JoinPresent3TimeZones table
            JoinPresent3TimeZones.Populate(_parent.ID, keepChanges, False)

            'Search for current group in the new db data and update it if necessary
            For Each etz As TimeZone In Me.Items

                'Search for the corresponding modified timeZone in the collection
                If Not _addedRows.ContainsKey(etz) Then

                    ' After Populate with keepChanges, a row still in Added state is a local
                    ' add that survived the refresh. It is re-registered so Save writes it.
                    Dim dr As DataRow = JoinPresent3TimeZones.Find(_parent.ID, etz.ID)

                    'Need to add the new one in the added collection
                    If dr.RowState = DataRowState.Added Then
                        _addedRows.Add(etz, dr)
                    End If

                End If
            Next

        Else

            'If WasModified = true and keepChanges = true, so this group will not be rejected 

            If keepChanges Then

                'Verify and save if a group was modified
                For Each tz As TimeZone In Me.Items
                    'Handle all modified timezone
                    If tz.WasModified Then
                        ' Modified schedules are collected by ID so Populate leaves them
                        ' unrefreshed when keepChanges is set.
                        wasModifiedTimeZone.Add(tz.ID)
                    End If
                Next
            Else
                ' Without keepChanges, all local edits are discarded before reloading.
                Me.RejectChanges()
            End If

            'Keep the Rowversion to verify to avoid concurrency
            Dim rv As Long = DAL.TimeZone.GetMaxRowVersion

            'Update all data in the Timezone table
            DAL.TimeZone.Populate(keepChanges, wasModifiedTimeZone)

            ' Loops over the snapshot taken at entry, because Items can change during the
            ' refresh. The Contains test below skips schedules no longer listed.
            ' CheckForChanges compares against the row version read before Populate ran.
            For Each etz As TimeZone In existingTimeZones

                'Check for any changes
                etz.CheckForChanges(rv)

                'Refresh all timezones schedules
                If Me.Items.Contains(etz) _
                    And Not Equals(etz.ID, DAL.TimeZone.NATimeZoneID) _
                        And Not Equals(etz.ID, DAL.TimeZone.AllDayTimeZoneID) _
                            And Not Equals(etz.ID, DAL.TimeZone.AlwaysTimeZoneID) Then
                    ' Built-in schedules have no schedules of their own to refresh.
                    etz.Schedules.Refresh(keepChanges)
                End If

            Next

            'We need to reset the panels for all sites.
            'Since, if we refreshed the group and we did an undo, there could be names that are now
            'out of sync
            For Each s As Site In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites

                'Refresh panels of the site
                s.RefreshPanels()

                'Refresh door group access levels 
                s.RefreshDoorGroupAccessLevels()

                'Refresh elevator group access levels 
                s.RefreshElevatorGroupAccessLevels()

            Next

        End If

    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Handles the rejected events coming from the modified timezone
    ''' </summary>
    ''' <param name="tz"></param>
    ''' <remarks></remarks>
    Private Sub TimeZoneRejected(ByVal tz As TimeZone)

        'This is the original location
        Dim currentIndex As Integer = Me.Items.IndexOf(tz)

        'Get whether the object is added or modified
        If currentIndex >= 0 Then

            'Remove it from the list
            MyBase.RemoveItem(currentIndex)

            'Get whether the tz is deleted
            Dim deleteIndex As Integer = _deletedItems.IndexOf(tz)

            'Insert it just like it was originally
            If deleteIndex >= 0 Then
                ' A rejected schedule leaves the list through the base RemoveItem, which skips
                ' the role check and tracking above. It is also dropped from whichever pending
                ' list held it.
                _deletedItems.RemoveAt(deleteIndex)
            Else
                'Get whether the tz is added
                Dim addIndex As Integer = _addedItems.IndexOf(tz)

                If addIndex >= 0 Then

                    _addedItems.RemoveAt(addIndex)

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Reset flags - TimeZone is actually our only modifiables object in the levels
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetWasModified()

    End Sub

    ''' <summary>
    ''' The join-table events are shared by every Present3 list, so only events for this
    ''' parent's ID are acted on. This handler is subscribed only in parent mode, where _parent
    ''' is set.
    ''' </summary>
    Private Sub TimeZoneRemoved(ByVal parentID As Guid, ByVal timezoneID As Guid)

        'Only if it's coming from the good panel
        If Equals(parentID, _parent.ID) Then

            'Now add it to the collection
            Dim etz As TimeZone = Nothing

            etz = _parent.ToggleTimeZones.FirstOrDefault(Function(x) Equals(x.ID, timezoneID))

            If Not etz Is Nothing Then

                'Whether it was added or it's simply restating a deleted item in the DB
                If _addedRows.ContainsKey(etz) Then
                    _addedRows.Remove(etz)
                ElseIf _deletedRows.ContainsKey(etz) Then
                    _deletedRows.Remove(etz)
                End If

                'Remove it from the items collection
                MyBase.RemoveItem(Me.IndexOf(etz))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the event when the timezone is added in the list which is linked to Present3
    ''' </summary>
    ''' <param name="parentID"></param>
    ''' <param name="timezoneID"></param>
    ''' <remarks></remarks>
    Private Sub TimeZoneAdded(ByVal parentID As Guid, ByVal timezoneID As Guid)

        'Only if it's coming from the good panel
        If Equals(parentID, _parent.ID) Then

            'Now add it to the collection
            Dim etz As TimeZone = Nothing

            ' If the schedule is already known to the parent, the database now holds its join
            ' row, so only the pending add is cleared.
            etz = _parent.ToggleTimeZones.FirstOrDefault(Function(x) Equals(x.ID, timezoneID))

            If Not etz Is Nothing Then
                'Whether it was added or it's simply restating a deleted item in the DB

                'If it's existing in the added array then 
                If _addedRows.ContainsKey(etz) Then 'Then, just remove it from the added array
                    _addedRows.Remove(etz)
                End If

            Else

                'Else we can try with the key of the deleted one
                etz = _deletedRows.Keys.FirstOrDefault(Function(x) Equals(x.ID, timezoneID))

                If Not etz Is Nothing Then
                    'If it's existing in the deleted array then 
                    _deletedRows.Remove(etz)
                End If

                'Else we can simply add it
                Dim fullTz As TimeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Equals(x.ID, timezoneID))


                ' Otherwise the application-wide instance is appended through the base
                ' InsertItem. The row already exists in the database, so it is neither tracked
                ' as added nor counted against the cap.
                If Not fullTz Is Nothing Then
                    'Add it to the items collection
                    MyBase.InsertItem(Me.Items.Count, fullTz)
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Handles the event when an object is changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ItemWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

        'We don't handle this one if the property == lastrefreshed
        If Not e.PropertyName = "LastRefreshed" Then

            'Raise the event
            RaiseEvent ItemChanged(sender)

        End If

    End Sub

    ''' <summary>
    ''' Handles coming events from the DB layer
    ''' </summary>
    ''' <param name="row"></param>
    ''' <remarks></remarks>
    Private Sub TimeZoneAdded(ByVal row As DataRow)

        ' The row's ID column must hold a Guid, or CType throws. A schedule already listed
        ' only loses its pending-add state. An unknown one is built from the row, wired up and
        ' appended untracked.
        Dim id As Guid = CType(row.Item("ID"), Guid)

        'Look if the schedule exist in the collection
        Dim ttz As TimeZone = Me.Items.FirstOrDefault(Function(x) Equals(x.ID, id))

        If Not ttz Is Nothing Then
            'Whether it was added or it's simply restating a deleted item in the DB

            'If it's existing in the added array then 
            'Then, just remove it from the added array
            If _addedRows.ContainsKey(ttz) Then _addedRows.Remove(ttz)

        Else

            'Else we can try with the key of the deleted one
            ttz = _deletedRows.Keys.FirstOrDefault(Function(x) Equals(x.ID, id))

            'If we can find it in the deleted items then remove it        
            If Not ttz Is Nothing Then _deletedRows.Remove(ttz)

            'Create a new schedule 
            ttz = New TimeZone(row)

            'Rise event
            AddHandler ttz.TimeZoneRejected, AddressOf TimeZoneRejected

            'Handle changes
            AddHandler ttz.PropertyChanged, AddressOf ItemWasChanged

            'Add it to the items collection
            MyBase.InsertItem(Me.Items.Count, ttz)

            'Raise the list changed event
            RaiseEvent ListChanged(Me)

        End If

    End Sub

    ''' <summary>
    ''' Handles coming events from the DB layer
    ''' </summary>
    ''' <param name="id"></param>
    ''' <remarks></remarks>
    Private Sub TimeZoneDeleted(ByVal id As Guid)

        'Get whether the schedule exist in the collection
        Dim tz As TimeZone = Me.Items.FirstOrDefault(Function(x) Equals(x.ID, id))

        'Check whether the timeZone is in the collection
        If Not tz Is Nothing Then

            'If it was added, just remove it
            If _addedRows.ContainsKey(tz) Then
                ' A schedule deleted in the database is dropped from the pending lists and
                ' from Items, and no delete of its own is recorded.
                _addedRows.Remove(tz)
            ElseIf _deletedRows.ContainsKey(tz) Then
                _deletedRows.Remove(tz)
            End If

            'Remove the event
            RemoveHandler tz.TimeZoneRejected, AddressOf TimeZoneRejected

            'Handle changes
            RemoveHandler tz.PropertyChanged, AddressOf ItemWasChanged

            'We can also update the items linked to this list
            MyBase.RemoveItem(Me.Items.IndexOf(tz))

            'Raise the list changed events
            RaiseEvent ListChanged(Me)

        End If

    End Sub

#End Region

End Class
