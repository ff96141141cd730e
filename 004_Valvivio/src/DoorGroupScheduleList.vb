Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The time zones assigned to an E-Plex door group. Assignments added or removed are tracked
''' until the door group saves them; DAL.DoorGroupSchedule's events bring in the changes made
''' elsewhere.
''' </summary>
Public Class DoorGroupScheduleList
    Inherits MTObservableCollection(Of DoorGroupSchedule)

    ''' <summary>
    ''' Raised when an assignment of the list announces a property change.
    ''' </summary>
    Friend Event ItemChanged(ByVal sender As Object)

#Region "Fields"

    Private ReadOnly _doorGroup As DoorGroup
    Private _addedItems As New List(Of DoorGroupSchedule)
    Private _deletedItems As New List(Of DoorGroupSchedule)
    Private _savedItems As New List(Of DoorGroupSchedule)

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal doorGroup As DoorGroup)
        MyBase.New(DAL.DoorGroupSchedule.GetDoorGroupSchedules(doorGroup))
        _doorGroup = doorGroup
        For Each item As DoorGroupSchedule In Items
            AddHandler item.PropertyChanged, AddressOf ItemPropertyChanged
        Next
        AddHandler DAL.DoorGroupSchedule.DoorGroupScheduleChanged, AddressOf DoorGroupScheduleChanged
    End Sub

#End Region

#Region "Collection Changes"

    ''' <summary>
    ''' Assigns timeZone to the door group. Unless skipOverlapCheck is set, a time zone with a
    ''' period that overlaps a period of a time zone already assigned (Always apart) is refused
    ''' with a ValidationException: a lock follows one schedule at a time. A time zone already
    ''' assigned is returned as it is.
    ''' </summary>
    Public Function Create(ByVal timeZone As TimeZone, ByVal skipOverlapCheck As Boolean) As DoorGroupSchedule
        Dim existing As DoorGroupSchedule = Items.FirstOrDefault(Function(s) s.TimeZone = timeZone)
        If existing IsNot Nothing Then Return existing

        If Not skipOverlapCheck AndAlso timeZone <> TimeZone.Always Then
            For Each assigned As DoorGroupSchedule In Items
                If assigned.TimeZone Is Nothing OrElse assigned.TimeZone = TimeZone.Always Then Continue For
                For Each period As TimePeriod In timeZone.TimeZoneTimePeriods
                    If assigned.TimeZone.CheckTimePeriodOverlap(period) > 0 Then
                        Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("EPlexOverlappingSchedule"))
                    End If
                Next
            Next
        End If

        Dim item As New DoorGroupSchedule(_doorGroup, timeZone)
        Add(item)
        Return item
    End Function

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As DoorGroupSchedule)
        If _deletedItems.Contains(item) Then
            _deletedItems.Remove(item)
        ElseIf Not _addedItems.Contains(item) Then
            _addedItems.Add(item)
        End If
        AddHandler item.PropertyChanged, AddressOf ItemPropertyChanged
        MyBase.InsertItem(index, item)
    End Sub

    ''' <summary>
    ''' An assignment never saved just leaves; a saved one is deleted on the next save.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As DoorGroupSchedule = Items(index)
        If _addedItems.Contains(item) Then
            _addedItems.Remove(item)
            DAL.Common.RejectChanges(item._row)
        Else
            item.Delete()
            _deletedItems.Add(item)
        End If
        RemoveHandler item.PropertyChanged, AddressOf ItemPropertyChanged
        MyBase.RemoveItem(index)
    End Sub

    ''' <summary>
    ''' The door group is being deleted: every assignment goes with it.
    ''' </summary>
    Friend Sub DeleteAllItems()
        For Each item As DoorGroupSchedule In Items.ToArray()
            Remove(item)
        Next
    End Sub

#End Region

#Region "Saving"

    Friend Sub Save(ByVal transaction As DbTransaction)
        _savedItems.Clear()
        For Each item As DoorGroupSchedule In _deletedItems
            item.Save(transaction)
            _savedItems.Add(item)
        Next
        For Each item As DoorGroupSchedule In _addedItems
            item.Save(transaction)
            _savedItems.Add(item)
        Next
        For Each item As DoorGroupSchedule In Items
            If item.WasModified AndAlso Not _savedItems.Contains(item) Then
                item.Save(transaction)
                _savedItems.Add(item)
            End If
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each item As DoorGroupSchedule In _savedItems
            item.AcceptChanges()
        Next
        _savedItems.Clear()
        _addedItems.Clear()
        _deletedItems.Clear()
    End Sub

    ''' <summary>
    ''' Drops every pending change: added assignments leave, removed ones come back.
    ''' </summary>
    Friend Sub RejectChanges()
        For Each item As DoorGroupSchedule In _addedItems
            RemoveHandler item.PropertyChanged, AddressOf ItemPropertyChanged
            Items.Remove(item)
            DAL.Common.RejectChanges(item._row)
        Next
        For Each item As DoorGroupSchedule In _deletedItems
            DAL.Common.RejectChanges(item._row)
            AddHandler item.PropertyChanged, AddressOf ItemPropertyChanged
            Items.Add(item)
        Next
        _addedItems.Clear()
        _deletedItems.Clear()
        _savedItems.Clear()
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub

    ''' <summary>
    ''' Reloads the door group's assignments; the DAL events add and remove the items.
    ''' </summary>
    Friend Sub Refresh(ByVal keepChanges As Boolean)
        If Not keepChanges Then RejectChanges()
        Dim maxRowVersion As Long = DAL.DoorGroupSchedule.GetMaxRowVersion()
        DAL.DoorGroupSchedule.Populate(_doorGroup.ID, keepChanges, (From s As DoorGroupSchedule In _addedItems.Concat(_deletedItems) Select s.TimeZone.ID).ToList())
        For Each item As DoorGroupSchedule In Items
            item.CheckForChanges(maxRowVersion)
        Next
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub ItemPropertyChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName <> "LastRefreshed" Then RaiseEvent ItemChanged(sender)
    End Sub

    ''' <summary>
    ''' Rows of this door group added to or removed from the cache by a reload.
    ''' </summary>
    Private Sub DoorGroupScheduleChanged(ByVal e As DataRowChangeEventArgs, ByVal keepChanges As Boolean)
        If e.Row Is Nothing Then Return
        Dim version As DataRowVersion = If(e.Row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
        If Not Object.Equals(e.Row("DoorGroup_ID", version), _doorGroup.ID) Then Return

        Dim timeZoneID As Object = e.Row("TimeZone_ID", version)
        Dim existing As DoorGroupSchedule = Items.FirstOrDefault(Function(s) s.TimeZone IsNot Nothing AndAlso Object.Equals(s.TimeZone.ID, timeZoneID))

        If e.Action = DataRowAction.Delete Then
            If existing IsNot Nothing Then
                _addedItems.Remove(existing)
                RemoveHandler existing.PropertyChanged, AddressOf ItemPropertyChanged
                MyBase.RemoveItem(Items.IndexOf(existing))
            End If
        ElseIf e.Action = DataRowAction.Add AndAlso existing Is Nothing AndAlso Not _deletedItems.Any(Function(s) Object.Equals(s.TimeZone.ID, timeZoneID)) Then
            Dim item As New DoorGroupSchedule(e.Row, _doorGroup)
            AddHandler item.PropertyChanged, AddressOf ItemPropertyChanged
            MyBase.InsertItem(Items.Count, item)
        End If
    End Sub

#End Region

End Class
