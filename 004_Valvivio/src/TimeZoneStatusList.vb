Imports Valvivio.Enums
Imports Valvivio.HelperClasses
Imports System.Data.Common
Imports System.Collections.ObjectModel

Public Class TimeZoneStatus
    Implements System.ComponentModel.INotifyPropertyChanged
#Region "Classic Module View"
#Region " Instance Variables"
    Private _row As DataRow
    Private _parent As Panel
    Private _tz As TimeZoneSettingsBySite
#End Region
#Region " Properties "
    Public ReadOnly Property TimeZoneSetting() As TimeZoneSettingsBySite
        Get
            If _tz Is Nothing Then
                If Not IsDBNull(_row("TimeZone_ID")) Then
                    ' The schedule is looked up in the owning site's time zones on first use and
                    ' then cached. A null TimeZone_ID or an ID the site lacks yields Nothing and
                    ' is not cached, so later calls look again.
                    _tz = DirectCast(_parent.Parent, Site).TimeZones.FirstOrDefault(Function(tz) tz.TimeZone.ID = _row("TimeZone_ID"))
                End If
            End If
            Return _tz
        End Get
    End Property
    ''' <summary>
    ''' The site's number of the schedule, as the panel knows it; 0 when the site has no setting
    ''' for it.
    ''' </summary>
    Public ReadOnly Property TimeZoneNumber() As Integer
        Get
            Return If(TimeZoneSetting Is Nothing, 0, TimeZoneSetting.Number)
        End Get
    End Property
    Public Overridable ReadOnly Property Status() As Boolean
        Get
            Return _row("Status")
        End Get
    End Property
    Public ReadOnly Property Parent() As Panel
        Get
            Return _parent
        End Get
    End Property
#End Region
#Region " Constructor "
    Protected StatusValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Status"}
    ''' <summary>
    ''' To be used to populate the readers
    ''' </summary>
    ''' <param name="row"></param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Panel)
        _row = row
        _parent = parent
    End Sub
    ''' <summary>
    ''' To be used to create new status
    ''' </summary>
    ''' <param name="panel"></param>
    ''' <param name="TimeZone_ID"></param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal panel As Panel, ByVal TimeZone_ID As Guid)
        _row = DAL.TimeZoneStatus.Create(TimeZone_ID, panel.ID)
        _parent = panel
    End Sub
#End Region
#Region " Methods "
    ''' <summary>
    ''' To be used pre save it get added to the row. This avoids checking for a blank guid
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub PreSave()
        DAL.TimeZoneStatus.Add(_row)
    End Sub
    ''' <summary>
    ''' To save the status
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Save(ByVal transaction As DbTransaction)
        DAL.TimeZoneStatus.Save(_row, transaction)
    End Sub
    ''' <summary>
    ''' To accept the changes of the current row
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub AcceptChanges()
        DAL.TimeZoneStatus.AcceptChanges(_row)
    End Sub
    Friend Sub RejectChanges()
        ' A status row that was never added to a table stays Detached and has no earlier version,
        ' so it is skipped.
        If _row.RowState <> DataRowState.Detached Then
            _row.RejectChanges()
        End If
    End Sub
    Friend Sub Delete(ByVal transaction As DbTransaction)
        DAL.TimeZoneStatus.Delete(_row)
    End Sub
#End Region
#End Region
#Region " Monitoring Module View "
#Region " Status Properties "
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' One args instance is shared by every status because it only carries the property name.
    ''' </summary>
    Protected Shared ReadOnly StatusEventArgs As System.ComponentModel.PropertyChangedEventArgs = New System.ComponentModel.PropertyChangedEventArgs("Status")
#End Region
#Region " Status Methods "
    Friend Sub RaiseStatusChangedEvents()
        RaiseEvent PropertyChanged(Me, StatusEventArgs)
    End Sub
#End Region
#End Region
End Class

Public Class TimeZoneStatusList
    Inherits HelperClasses.MTObservableCollection(Of TimeZoneStatus)
#Region "Classic Module View"
#Region " Instance Variables "
    Private parent As Panel
    Private deletedItems As New Dictionary(Of TimeZoneStatus, DataRow)
    Private addedItems As New List(Of TimeZoneStatus)
#End Region
#Region " Methods "
    Protected Friend Sub New(ByVal panel As Panel)
        ' The DAL events are shared, so every list hears every panel's rows and filters them by
        ' Panel_ID.
        MyBase.New(DAL.TimeZoneStatus.GetStatus(panel))
        parent = panel
        'register to the necessary events
        AddHandler DAL.TimeZoneStatus.TimeZoneStatusAdded, AddressOf TimeZoneStatusAdded
        AddHandler DAL.TimeZoneStatus.TimeZoneStatusRemoved, AddressOf TimeZoneStatusRemoved
    End Sub
    Protected Friend Sub New(ByVal p As Panel, ByVal newTimeZoneStatus As ObservableCollection(Of TimeZoneStatus))
        MyBase.New(newTimeZoneStatus)
        parent = p
        'register to the necessary events
        AddHandler DAL.TimeZoneStatus.TimeZoneStatusAdded, AddressOf TimeZoneStatusAdded
        AddHandler DAL.TimeZoneStatus.TimeZoneStatusRemoved, AddressOf TimeZoneStatusRemoved
    End Sub
    Public Shared Function Create(ByVal p As Panel) As TimeZoneStatusList
        Dim newTimeZoneStatus As New ObservableCollection(Of TimeZoneStatus)
        Dim tz As TimeZoneSettingsBySite
        For Each tz In (DirectCast(p.Parent, Site)).TimeZones
            Select Case tz.TimeZone.ID.ToString
                ' These three fixed schedule IDs never get a status row, so a new list never
                ' contains them.
                Case "846e966e-0000-0000-0000-0000846e966e", "846e966e-2400-2400-2400-2400846e966e", "846e966e-2401-2401-2401-2401846e966e"
                    Continue For
                Case Else
                    ' EPlex schedules are also left out, so only the remaining schedule types get
                    ' a status.
                    If tz.TimeZone.Type <> ScheduleTypes.EPlexSchedule Then
                        newTimeZoneStatus.Add(New TimeZoneStatus(p, tz.TimeZone.ID))
                    End If
            End Select
        Next
        Return New TimeZoneStatusList(p, newTimeZoneStatus)
    End Function
    ''' <summary>
    ''' To be used by the parent itself only
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub DeleteAllItems()
        ' The type match is exact, so only ACU and ECU panels pass and their subclasses throw.
        Select Case parent.GetType
            Case GetType(ACU), GetType(ECU)
                For Each item As TimeZoneStatus In Me.Items.ToList
                    If item.TimeZoneSetting IsNot Nothing Then
                        Me.DeleteItem(item.TimeZoneSetting.TimeZone.ID)
                    End If
                Next
            Case Else
                Throw New InvalidOperationException("Cannot remove schedule status")
        End Select
    End Sub
    ''' <summary>
    ''' To be used by the parent only
    ''' </summary>
    ''' <param name="TimeZone_ID">The corresponding time zone's id of the item. If a guid with empty value is given, the corresponding time zone status is skipped as the parent does not know that time zone</param>
    ''' <remarks></remarks>
    Public Sub DeleteItem(ByVal TimeZone_ID As Guid)
        Select Case parent.GetType
            Case GetType(ACU), GetType(ECU)
                Dim row As DataRow = DAL.TimeZoneStatus.Find(parent.ID, TimeZone_ID)
                Dim status As TimeZoneStatus = DirectCast(Items, List(Of TimeZoneStatus)).Find(Function(x) x.TimeZoneSetting IsNot Nothing AndAlso x.TimeZoneSetting.TimeZone.ID = TimeZone_ID)
                ' If either the row or the status is missing, nothing is deleted and nothing is
                ' tracked.
                If row IsNot Nothing AndAlso status IsNot Nothing Then
                    ' The dictionary rejects a duplicate key, so deleting the same status twice
                    ' before AcceptChanges or RejectChanges throws.
                    deletedItems.Add(status, row)
                    ' Removing from the collection before the row is deleted means a later removal
                    ' notification for this row finds no match and does nothing.
                    RemoveItem(row("TimeZone_ID")) 'remove item from collection
                    DAL.TimeZoneStatus.Delete(row)
                End If
            Case Else
                Throw New InvalidOperationException("Cannot remove schedule status")
        End Select
    End Sub
    ''' <summary>
    ''' To save all deleted status
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Save(ByVal transaction As DbTransaction)
        ' Deleted rows are written first, in the same transaction as the remaining statuses.
        For Each row As DataRow In deletedItems.Values
            DAL.TimeZoneStatus.Save(row, transaction)
        Next
        'save existing
        For Each s As TimeZoneStatus In Items
            s.PreSave()
            s.Save(transaction)
        Next
    End Sub
    ''' <summary>
    ''' To clear out deleted statuses
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub AcceptChanges()
        For Each row As DataRow In deletedItems.Values
            If row IsNot Nothing Then
                row.AcceptChanges()
            End If
        Next
        For Each s As TimeZoneStatus In Items
            s.AcceptChanges()
        Next
        ' Tracking is cleared only after every row is accepted, and RejectChanges cannot restore
        ' anything after this.
        deletedItems.Clear()
        addedItems.Clear()
    End Sub
    ''' <summary>
    ''' To cancel any changes made to this status list
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub RejectChanges()
        ' Added statuses leave the collection first, so the next loop rejects only the statuses
        ' that stay.
        For Each item As TimeZoneStatus In addedItems
            MyBase.Remove(item)
            item.RejectChanges()
        Next
        For Each item As TimeZoneStatus In Items
            item.RejectChanges()
        Next
        ' Deleted statuses are put back with their rows restored, which undoes DeleteItem.
        For Each item As KeyValuePair(Of TimeZoneStatus, DataRow) In deletedItems
            MyBase.Add(item.Key)
            item.Value.RejectChanges()
        Next
        deletedItems.Clear()
        addedItems.Clear()
    End Sub
    Public Overloads Sub RemoveItem(ByVal TimeZone_ID As Guid)
        Dim status As TimeZoneStatus = DirectCast(Items, List(Of TimeZoneStatus)).Find(Function(x) x.TimeZoneSetting IsNot Nothing AndAlso x.TimeZoneSetting.TimeZone.ID = TimeZone_ID)
        MyBase.Remove(status)
    End Sub
#Region " Inherited Method Overrides "
    Public Overloads Sub Add(ByVal item As TimeZoneStatus)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a schedule status")
        ElseIf Contains(item) Then
            Throw New ArgumentException("This schedule status type already exists")
        End If
        ' Contains already excludes items in the collection, so an item still tracked here was
        ' removed and is now added back. It stays tracked, not listed twice.
        If Not addedItems.Contains(item) Then
            addedItems.Add(item)
        End If
        MyBase.Add(item)
    End Sub
#End Region
#End Region
#Region " Event Handlers "
    Public Overridable Sub RefreshStatus()
        ' Rows are reloaded before views are notified, so Status reads the new values.
        DAL.TimeZoneStatus.Populate(parent.ID)
        For Each status As TimeZoneStatus In Me
            status.RaiseStatusChangedEvents()
        Next
    End Sub
    Private Sub TimeZoneStatusAdded(ByVal row As DataRow)
        Dim parentid As Guid = Guid.Empty
        parentid = row("Panel_ID")
        If parent.ID = parentid Then
            MyBase.Add(New TimeZoneStatus(row, parent))
        End If
    End Sub
    Private Sub TimeZoneStatusRemoved(ByVal row As DataRow)
        ' A deleted row's current values cannot be read, so the original version gives the panel
        ' and schedule IDs.
        Dim parentid As Guid = row("Panel_ID", DataRowVersion.Original)
        If parent.ID = parentid Then
            Dim status As TimeZoneStatus = Items.ToList.FirstOrDefault(Function(x) x.TimeZoneSetting IsNot Nothing AndAlso x.TimeZoneSetting.TimeZone.ID = row("TimeZone_ID", DataRowVersion.Original))
            If status IsNot Nothing Then
                MyBase.Remove(status)
            End If
        End If
    End Sub
#End Region
#End Region
End Class
