''' <summary>
''' Holds a bank's floors as an observable collection and keeps track of pending join-table changes
''' until Save and then AcceptChanges or RejectChanges. Add and Remove record join rows in the
''' addedRows and deletedRows dictionaries. Save writes removed floors, current floors, join rows
''' and server package rows inside the caller's transaction. AcceptChanges then commits row states
''' and clears the tracking, while RejectChanges restores the previous membership. Handlers on the
''' shared join-table events keep the list in step with rows changed elsewhere, and floor property
''' changes are filtered into ItemChanged.
''' </summary>
Public Class FloorList
    Inherits Valvivio.HelperClasses.MTObservableCollection(Of Valvivio.Floor)


    ''' <summary>
    ''' Raised for edits to a floor, except while refreshing and for status, card-count,
    ''' refresh-time, signal and dirty properties.
    ''' </summary>
    Public Event ItemChanged(sender As Floor)

    ''' <summary>
    ''' Join-table work is done only when this is a Bank; otherwise Add and Remove change membership
    ''' alone.
    ''' </summary>
    Private parent As Object
    ''' <summary>
    ''' Join rows created by Add and not yet accepted; RejectChanges undoes them and removes their
    ''' floors again.
    ''' </summary>
    Private addedRows As New Dictionary(Of Floor, DataRow)
    ''' <summary>
    ''' Existing join rows of removed floors. A floor is not kept in both dictionaries: re-adding
    ''' cancels its deletion, and removing an added floor rejects its new row.
    ''' </summary>
    Private deletedRows As New Dictionary(Of Floor, DataRow)
    Private _CommsFloorRows As New List(Of DataRow)
    ''' <summary>
    ''' Set by Add and by timezone or destination-mode edits so that Save rebuilds the package rows;
    ''' cleared by AcceptChanges and RejectChanges.
    ''' </summary>
    Private _getCommsAssTZPackages As Boolean = False

    Protected Friend Sub New()
        ' These are shared events that fire for every bank, so each handler compares the bank ID
        ' with the parent's ID.
        AddHandler DAL.JoinBankFloors.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.JoinBankFloors.RowDeletedEvent, AddressOf RowDeletedEventHandler
        For Each f As Floor In Me.Items
            AddHandler f.PropertyChanged, AddressOf ItemHasChanged
            AddHandler f.FloorRejectedEvent, AddressOf FloorRejectedEventHandler
        Next
    End Sub

    Protected Friend Sub New(parentBank As Bank)
        ' Starts from the floors the DAL already holds for this bank.
        MyBase.New(DAL.JoinBankFloors.GetBankFloors(parentBank))
        Me.parent = parentBank
        AddHandler DAL.JoinBankFloors.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.JoinBankFloors.RowDeletedEvent, AddressOf RowDeletedEventHandler
        For Each f As Floor In Me.Items
            AddHandler f.PropertyChanged, AddressOf ItemHasChanged
            AddHandler f.FloorRejectedEvent, AddressOf FloorRejectedEventHandler
        Next
    End Sub

    Protected Friend Sub New(parentBank As Bank, newFloors As ObjectModel.ObservableCollection(Of Floor))
        MyBase.New(newFloors)
        Me.parent = parentBank
        AddHandler DAL.JoinBankFloors.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.JoinBankFloors.RowDeletedEvent, AddressOf RowDeletedEventHandler
        For Each f As Floor In Me.Items
            AddHandler f.PropertyChanged, AddressOf ItemHasChanged
            AddHandler f.FloorRejectedEvent, AddressOf FloorRejectedEventHandler
        Next
    End Sub

    Public Shadows Sub Add(item As Floor)
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a floor")
        If Contains(item) Then Throw New ArgumentException("This floor already exists")

        ' Re-adding a floor that was removed since the last accept reuses its original join row
        ' instead of creating a second one.
        If deletedRows.ContainsKey(item) Then
            deletedRows.Remove(item)
        Else
            Dim t As Type = Me.parent.GetType
            If t Is GetType(Bank) Then 'bank floor
                ' Example: without EC1000 on the floor's parent, adding a floor to a bank that
                ' already has 16 throws; with EC1000 the limit is 40.
                Dim maxFloors As Integer = 16
                If item.Parent.hasEC1000 Then
                    maxFloors = 40
                Else
                    maxFloors = 16
                End If
                If Me.Items.Count = maxFloors Then
                    Throw New ArgumentOutOfRangeException(Nothing, String.Format("{0} ({1})", Utils.GetResource("ReachedMaxFloors"), maxFloors))
                Else
                    ' The new join row stays in addedRows and is added and saved to the table only
                    ' in Save.
                    addedRows.Add(item, DAL.JoinBankFloors.Create(CType(parent, Bank).ID, item.ID))
                End If
            End If
        End If

        AddHandler item.PropertyChanged, AddressOf ItemHasChanged
        AddHandler item.FloorRejectedEvent, AddressOf FloorRejectedEventHandler
        _getCommsAssTZPackages = True
        MyBase.Add(item)

    End Sub

    ''' <summary>
    ''' Numbers the floors from 1 to numberOfFloors, and each one goes through Add's limit check, so
    ''' 20 floors on a 16-floor bank throws at the 17th. A count of zero or less gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function Create(parentBank As Bank, numberOfFloors As Integer) As FloorList
        Dim newFloorList As New FloorList
        newFloorList.parent = parentBank
        Dim f As Floor
        For i As Integer = 1 To numberOfFloors
            f = New Floor(parentBank, i)
            newFloorList.Add(f)
        Next
        Return newFloorList
    End Function

    ''' <summary>
    ''' A floor that is not in the list is ignored without an error.
    ''' </summary>
    Public Shadows Sub Remove(item As Floor)
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a floor")
        If Me.Contains(item) Then
            ' The floor was added since the last accept, so its new row is rolled back and never
            ' reaches the database.
            If addedRows.ContainsKey(item) Then
                addedRows(item).RejectChanges()
                addedRows.Remove(item)
            Else
                Dim t As Type = Me.parent.GetType
                If t Is GetType(Bank) Then 'bank floor
                    deletedRows.Add(item, DAL.JoinBankFloors.Find(CType(Me.parent, Bank).ID, item.ID))
                End If
            End If
            MyBase.Remove(item)
        End If
    End Sub

    ''' <summary>
    ''' Order: removed floors are marked and saved first, then current floors, then join rows and
    ''' package rows, all in one transaction.
    ''' </summary>
    Protected Friend Sub Save(transaction As Common.DbTransaction)
        For Each f As Floor In deletedRows.Keys
            f.Delete()
            f.Save(transaction)
        Next

        For Each f As Floor In Me.Items
            f.Save(transaction)
        Next

        Dim t As Type = Me.parent.GetType
        If t Is GetType(Bank) Then 'bank floor
            If addedRows.Count > 0 Then
                For Each r In addedRows.Values
                    DAL.JoinBankFloors.Add(r)
                    DAL.JoinBankFloors.Save(r, transaction)
                Next
            End If
            For Each r In deletedRows.Values
                DAL.JoinBankFloors.Delete(r)
            Next

            ' When the flag is clear, the loop below uses whatever _CommsFloorRows already holds.
            If _getCommsAssTZPackages Then
                _CommsFloorRows = Comms.CreateAssignTZFloorPackageRows(parent)
                ' ECUs of panel type CA150EVKX also get a connected-mask package.
                For Each ECU As ECU In CType(parent, Bank).ECUs.Where(Function(x) x.PanelType = Enums.PanelType.CA150EVKX)
                    _CommsFloorRows.Add(Comms.CreateConnectedMaskPackageRow(ECU))
                Next
            End If


            For Each r In _CommsFloorRows
                DAL.ServerPackage.Add(r)
                DAL.ServerPackage.Save(r, transaction)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Marks every floor deleted, records its join row unless one is already recorded, and empties
    ''' the list.
    ''' </summary>
    Friend Sub Delete()
        For Each f In Me.Items
            f.Delete()
            If Not deletedRows.ContainsKey(f) Then
                Dim r As DataRow = DAL.JoinBankFloors.Find(CType(parent, Bank).ID, f.ID)
                deletedRows.Add(f, r)
                If TypeOf parent Is Bank Then 'bank floor
                    DAL.JoinBankFloors.Delete(r)
                End If
            End If
        Next
        Me.ClearItems()
    End Sub

    ''' <summary>
    ''' Null join rows, for which Find returned Nothing, are filtered out before they reach
    ''' AcceptChanges.
    ''' </summary>
    Friend Sub AcceptChanges()
        Dim t As Type
        For Each f As Floor In deletedRows.Keys
            f.AcceptChanges()
        Next
        For Each f As Floor In Me.Items
            f.AcceptChanges()
        Next
        t = parent.GetType
        If t Is GetType(Bank) Then
            'bank floors
            DAL.JoinBankFloors.AcceptChanges((From r As DataRow In deletedRows.Values Where r IsNot Nothing).ToArray)
            DAL.JoinBankFloors.AcceptChanges((From r As DataRow In addedRows.Values Where r IsNot Nothing).ToArray)
            For Each r In _CommsFloorRows
                DAL.ServerPackage.AcceptChanges(r)
            Next
            _getCommsAssTZPackages = False
        End If
        addedRows.Clear()
        deletedRows.Clear()

    End Sub

    Private _isRefreshing As Boolean
    ''' <summary>
    ''' _isRefreshing keeps ItemChanged silent while the DAL repopulates and the floors recheck
    ''' themselves.
    ''' </summary>
    Friend Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        _isRefreshing = True
        DAL.Floor.Populate(parent.ID, keepChanges, modifiedIDs)
        ' The third argument is True only when modifiedIDs holds at least one ID.
        DAL.JoinBankFloors.Populate(parent.id, keepChanges, Not (modifiedIDs Is Nothing) AndAlso modifiedIDs.Count > 0)
        CheckForChanges()
        _isRefreshing = False
    End Sub

    Friend Sub CheckForChanges()
        For Each f As Floor In Me.Items
            f.CheckForChanges(-1L)
        Next
    End Sub

    ''' <summary>
    ''' Uses the base Add and Remove, so restored floors skip the limit check and get no new join
    ''' rows.
    ''' </summary>
    Public Sub RejectChanges()
        For Each kvp In addedRows
            ' Detached rows are left alone; only attached rows are rolled back.
            If kvp.Value IsNot Nothing AndAlso kvp.Value.RowState <> DataRowState.Detached Then
                kvp.Value.RejectChanges()
            End If
            kvp.Key.RejectChanges()
            MyBase.Remove(kvp.Key)
        Next
        addedRows.Clear()

        For Each kvp In deletedRows
            If kvp.Value IsNot Nothing AndAlso kvp.Value.RowState <> DataRowState.Detached Then
                kvp.Value.RejectChanges()
            End If
            MyBase.Add(kvp.Key)
        Next
        deletedRows.Clear()

        For Each r In _CommsFloorRows
            DAL.ServerPackage.RejectChanges(r)
        Next
        _getCommsAssTZPackages = False

        For Each f As Floor In Me.Items
            f.RejectChanges()
        Next
    End Sub

    ''' <summary>
    ''' Floors whose ID is already in the list are skipped, so a row this list already holds does
    ''' not create a duplicate.
    ''' </summary>
    Private Sub RowAddedEventHandler(bankID As Guid, floorID As Guid, floorRow As DataRow)
        If Equals(bankID, parent.id) AndAlso floorRow IsNot Nothing Then
            If Me.Items.FirstOrDefault(Function(x) x.ID = floorID) Is Nothing Then
                Dim f As New Floor(floorRow, CType(parent, Bank))
                AddHandler f.FloorRejectedEvent, AddressOf FloorRejectedEventHandler
                MyBase.Add(f)
            End If
        End If
    End Sub

    Private Sub RowDeletedEventHandler(bankID As Guid, floorID As Guid)
        If Equals(bankID, parent.id) Then
            ' Matches by floor ID and removes through the base class, so nothing is written to
            ' deletedRows.
            Dim index As Integer = Me.Items.ToList.FindIndex(Function(x) Equals(x.ID, floorID))
            If index >= 0 Then
                MyBase.RemoveAt(index)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A floor that rejects its changes leaves the list without any change to the join-row
    ''' tracking.
    ''' </summary>
    Private Sub FloorRejectedEventHandler(item As Floor)
        MyBase.Remove(item)
    End Sub

    Private Sub ItemHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Contains matches substrings, so any property name containing "Status" is filtered, for
        ' example "NetworkStatus". "AssignedTimeZone" passes the filter, raises ItemChanged and
        ' sets the package flag.
        If (Not _isRefreshing AndAlso Not e.PropertyName.Contains("Status")) And
        Not e.PropertyName.Contains("ActiveCardCount") And
        Not e.PropertyName.Contains("InactiveCardCount") AndAlso
        Not e.PropertyName.Contains("LastRefreshed") AndAlso
        Not e.PropertyName.Contains("SignalStrength") AndAlso
        Not e.PropertyName.Contains("LockDownStatus") AndAlso
        Not e.PropertyName.Contains("NetworkStatus") AndAlso
        Not e.PropertyName.Contains("Dirty") Then
            RaiseEvent ItemChanged(sender)
            Select Case e.PropertyName
                Case "AssignedTimeZone", "DestinationFrontOnMode", "DestinationRearOnMode", "DestinationFrontOffMode", "DestinationRearOffMode"
                    _getCommsAssTZPackages = True
            End Select
        End If
    End Sub

End Class
