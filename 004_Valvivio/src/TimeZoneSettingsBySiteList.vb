' Keeps a site's list of time zone entries in step with the site's join rows, the shared time zone
' pool, and the panel package rows that get sent out. The constructor loads the entries, puts the
' three fixed zones at the top, and subscribes to the data layer's row events and the pool's
' collection events. Create, Clone and RemoveItem change the list only in memory. They track what
' they did in _addedItems and _deletedItems, and Save later writes it in one transaction.
' Delete(timeZoneSetting) instead commits a single removal at once. AcceptChanges and
' RejectChanges close out the tracked state. A running schedule count is kept up to date by event
' handlers and checked against MaxSchedules in Save.
Imports System.Threading
Imports System.Security
Imports System.ComponentModel
Imports Valvivio.Enums
Imports Valvivio.DAL
Imports Valvivio.DAL.Common
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.DAL.TimeZone

Public Class TimeZoneSettingsBySiteList
    Inherits Valvivio.HelperClasses.MTObservableCollection(Of TimeZoneSettingsBySite)

#Region "Members"

    ''' <summary>
    ''' The owning site. It is handed to every new entry and its ID selects the join rows and
    ''' schedule count in the data layer.
    ''' </summary>
    Private _parent As Site
    ''' <summary>
    ''' Entries created here since the last accept. When a tracked entry is removed again it is
    ''' dropped from this list rather than being queued for deletion.
    ''' </summary>
    Private _addedItems As New List(Of TimeZoneSettingsBySite)
    ''' <summary>
    ''' Entries removed from the list whose deletion Save still has to write. RejectChanges appends
    ''' them back to the list.
    ''' </summary>
    Private _deletedItems As New List(Of TimeZoneSettingsBySite)

    Private _wasModified As Boolean = False
    ''' <summary>
    ''' Total schedules across ValvivioSchedule zones only. It is loaded from the data layer and
    ''' then moved by deltas in the handlers, Clone and the removal paths.
    ''' </summary>
    Private _numberOfSchedules As Integer

    Public ReadOnly Property NumberOfSchedules
        Get
            Return _numberOfSchedules
        End Get
    End Property
    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' A site can hold at most 255 time zones of the ValvivioSchedule type. This value also sets
    ''' the numbers of the fixed zones: AllDay is 255 and Always is 256.
    ''' </summary>
    Public Const MaxTimeZones As Integer = 255
    ''' <summary>
    ''' Only ValvivioSchedule zones count toward this limit. Save refuses to run while the count is
    ''' above it.
    ''' </summary>
    Public Const MaxSchedules As Integer = 510

    ''' <summary>
    ''' Package rows queued for the panels. They are saved inside the same transaction as the time
    ''' zone changes and are then accepted or rejected together with the list.
    ''' </summary>
    Private _CommsTZRows As New List(Of DataRow)
    ''' <summary>
    ''' Set when an entry's TimeZone or FirstPersonIn property changes. It makes Save rebuild the
    ''' site's time zone packages even when nothing was added.
    ''' </summary>
    Private _getCommsPackages As Boolean = False

#End Region


#Region "Ctors"

    Private Sub New()
    End Sub

    Protected Friend Sub New(ByVal site As Site)
        ' The base collection is filled with the stored entries first, so the handler loop below
        ' covers only those stored entries and not the fixed zones inserted afterwards.
        MyBase.New(DAL.JoinSiteTimeZones.GetSiteTimeZones(site))

        _numberOfSchedules = DAL.JoinSiteTimeZones.GetNumberOfSchedules(site.ID)

        _parent = site

        For Each tzBySite In Me.Items
            AddHandler tzBySite.TimeZone.SchedulesChanged, AddressOf ScheduleCountChanged

            AddHandler tzBySite.PropertyChanged, AddressOf TimeZonePropertyChanged

            AddHandler tzBySite.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected
        Next

        ' The fixed zones go to positions 0, 1 and 2 with numbers 0, 255 and 256. RemoveItem
        ' treats those three positions as untouchable.
        If TimeZone.NotApplicable IsNot Nothing Then Me.Insert(0, New TimeZoneSettingsBySite(TimeZone.NotApplicable, site, 0))

        If TimeZone.AllDay IsNot Nothing Then Me.Insert(1, New TimeZoneSettingsBySite(TimeZone.AllDay, site, MaxTimeZones))

        If TimeZone.Always IsNot Nothing Then Me.Insert(2, New TimeZoneSettingsBySite(TimeZone.Always, site, MaxTimeZones + 1))

        ' Row events from the data layer and removals from the shared pool keep the list current
        ' after the constructor returns.
        AddHandler Valvivio.DAL.JoinSiteTimeZones.SiteTimeZonesChanged, AddressOf TimeZoneSettingsBySiteChanged

        AddHandler ApplicationSettings.TimeZones.CollectionChanged, AddressOf TimeZonePoolChanged

        _wasModified = False
    End Sub

#End Region

#Region "Create"
    ''' <summary>
    ''' Adds an unsaved time zone that uses the lowest free number. The ValvivioSchedule range
    ''' starts at 1; every other type starts at 1001.
    ''' </summary>
    Public Function Create(ByVal Type As ScheduleTypes) As TimeZoneSettingsBySite
        ' The caller's thread principal must be a ValvivioPrincipal in the Add-TimeZones role.
        ' Otherwise nothing is changed.
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-TimeZones") Then Throw New SecurityException()

        ' Only the ValvivioSchedule type is limited. The check is an exact match on 255, so it
        ' fails once the count reaches the limit.
        If Type = ScheduleTypes.ValvivioSchedule AndAlso (From tz In Me.Items Where tz.TimeZone.Type = Type).Count = MaxTimeZones Then
            Throw New ArgumentOutOfRangeException(Nothing, String.Format("{0} ({1})", GetResource("ReachedMaxTimeZones"), MaxTimeZones))
        End If

        Dim allIDs As New List(Of Integer)
        Dim sortedItems = Me.Items.ToList()
        sortedItems.Sort()
        ' Candidate numbers run from the type's start to one past the Number of the last entry in
        ' the sorted copy. For example, with a last Number of 256, a ValvivioSchedule zone gets
        ' candidates 1 to 257, while any other type gets the empty range 1001 to 257.
        For number As Integer = If(Type = ScheduleTypes.ValvivioSchedule, 1, 1001) To sortedItems(sortedItems.Count - 1).Number + 1
            allIDs.Add(number)
        Next
        ' A candidate survives only if no entry of any type already uses it. With entries 0, 1, 2,
        ' 4, 255 and 256, the lowest survivor is 3.
        Dim possibleIDs = From id In allIDs Where (From i In Me.Items Where i.Number = id).FirstOrDefault Is Nothing Select id

        Dim newTimeZoneNumber As Integer

        ' An empty candidate range, as in the 1001-to-257 case, falls back to the type's first
        ' number.
        If possibleIDs.Count > 0 Then
            newTimeZoneNumber = possibleIDs.Min
        Else
            If Type = ScheduleTypes.ValvivioSchedule Then
                newTimeZoneNumber = 1
            Else
                newTimeZoneNumber = 1001
            End If
        End If

        ' The position is the number plus three, so number 3 is aimed at position 6. A position
        ' past the end of the list means the entry is appended instead.
        Dim index = newTimeZoneNumber + 3

        Dim NewTimeZone As TimeZone = ApplicationSettings.TimeZones.CreateTimeZone(Type)
        Dim NewTimeZoneItem = New Valvivio.TimeZoneSettingsBySite(NewTimeZone, _parent, newTimeZoneNumber)
        NewTimeZone.Name = String.Format("{0} # {1}", GetResource("TimeZone"), newTimeZoneNumber.ToString)
        If index < Items.Count - 1 Then
            Me.Insert(index, NewTimeZoneItem)
        Else
            Me.Add(NewTimeZoneItem)
        End If

        ' Tracked as the loaded entries are, so that Save writes it with the site's packages.
        _addedItems.Add(NewTimeZoneItem)
        ' The new entry is wired to the same three handlers as the loaded ones, so its schedule
        ' and property changes reach the count and the modified flag.
        AddHandler NewTimeZone.SchedulesChanged, AddressOf ScheduleCountChanged
        AddHandler NewTimeZoneItem.PropertyChanged, AddressOf TimeZonePropertyChanged
        AddHandler NewTimeZoneItem.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected
        _wasModified = True

        Return NewTimeZoneItem
    End Function
#End Region

#Region "Clone"
    ''' <summary>
    ''' Numbers and places a copy of an existing zone the same way Create does: the lowest free
    ''' number in the source type's range, and the position derived from that number.
    ''' </summary>
    Public Function Clone(ByVal tzSettingsBySiteToClone As TimeZoneSettingsBySite) As TimeZoneSettingsBySite
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-TimeZones") Then Throw New SecurityException()

        If tzSettingsBySiteToClone.TimeZone.Type = ScheduleTypes.ValvivioSchedule AndAlso (From tz In Me.Items Where tz.TimeZone.Type = tzSettingsBySiteToClone.TimeZone.Type).Count = MaxTimeZones Then
            Throw New ArgumentOutOfRangeException(Nothing, String.Format("{0} ({1})", GetResource("ReachedMaxTimeZones"), MaxTimeZones))
        End If

        Dim allIDs As New List(Of Integer)
        Dim sortedItems = Me.Items.ToList()
        sortedItems.Sort()
        For number As Integer = If(tzSettingsBySiteToClone.TimeZone.Type = ScheduleTypes.ValvivioSchedule, 1, 1001) To sortedItems(sortedItems.Count - 1).Number + 1
            allIDs.Add(number)
        Next
        Dim possibleIDs = From id In allIDs Where (From i In Me.Items Where i.Number = id).FirstOrDefault Is Nothing _
                          Select id

        Dim newTimeZoneNumber As Integer

        If possibleIDs.Count > 0 Then
            newTimeZoneNumber = possibleIDs.Min
        Else
            If tzSettingsBySiteToClone.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then
                newTimeZoneNumber = 1
            Else
                newTimeZoneNumber = 1001
            End If
        End If

        Dim index = newTimeZoneNumber + 3

        Dim NewTimeZone As TimeZone = ApplicationSettings.TimeZones.CloneTimeZone(tzSettingsBySiteToClone.TimeZone)

        Dim NewTimeZoneItem = New Valvivio.TimeZoneSettingsBySite(NewTimeZone, _parent, newTimeZoneNumber)
        NewTimeZone.Name = String.Format("{0} # {1}", GetResource("TimeZone"), newTimeZoneNumber.ToString)
        If index < Items.Count - 1 Then
            Me.Insert(index, NewTimeZoneItem)
        Else
            Me.Add(NewTimeZoneItem)
        End If

        _addedItems.Add(NewTimeZoneItem)
        ' Create adds no schedules to the count, but the clone's schedules are counted here at
        ' once. This is why a Save after cloning can be refused on MaxSchedules.
        If NewTimeZone.Type = ScheduleTypes.ValvivioSchedule Then _numberOfSchedules += NewTimeZone.Schedules.Count
        AddHandler NewTimeZone.SchedulesChanged, AddressOf ScheduleCountChanged
        AddHandler NewTimeZoneItem.PropertyChanged, AddressOf TimeZonePropertyChanged
        AddHandler NewTimeZoneItem.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected
        _wasModified = True

        Return NewTimeZoneItem
    End Function
#End Region

#Region "Save"
    Public Overloads Sub Save()
        Dim success As Boolean = False

        ' The limit is checked before anything is touched, so a refused Save leaves all tracked
        ' state as it was.
        If _numberOfSchedules > MaxSchedules Then
            Throw New ArgumentOutOfRangeException(Nothing, String.Format("{0} ({1})", GetResource("ReachedMaxSchedules"), MaxSchedules))
        End If

        ' Deleted entries are marked in memory before the connection check. The database write
        ' happens below through their Save(tx).
        For Each deletedTZbySite In _deletedItems
            deletedTZbySite.Delete()
        Next

        ' Without a connection, Save does no writing and success stays false. The tracked changes
        ' then remain pending for a later Save or RejectChanges.
        If DatabaseState.CanConnect Then
            Try
                Using cn = GetNewConnection()
                    cn.Open()
                    Using tx = cn.BeginTransaction()

                        Try
                            ' When a tracked property changed or an entry was added, package rows
                            ' for the whole site are regenerated and queued.
                            If _getCommsPackages Or _addedItems.Count > 0 Then
                                For Each row In Comms.CreateTimeZonePackageRows(_parent)
                                    _CommsTZRows.Add(row)
                                Next
                            End If

                            ' Deletions are written first, in the same transaction as the
                            ' surviving entries and the packages, so either all of it commits or
                            ' none of it does.
                            For Each tzBySite In _deletedItems
                                tzBySite.Save(tx)
                            Next

                            For Each tzBySite In Items
                                tzBySite.Save(tx)
                            Next

                            For Each row In _CommsTZRows
                                ServerPackage.Add(row)
                                ServerPackage.Save(row, tx)
                            Next

                            tx.Commit()

                            success = True
                        Catch concurErr As DBConcurrencyException
                            tx.Rollback()

                            Throw New ValvivioConcurrencyException()
                        Catch ex As SqlClient.SqlException
                            tx.Rollback()

                            ' The numbers 2627 and 2601 are SQL Server duplicate key errors and
                            ' 547 is a constraint conflict. These are reported as concurrency
                            ' problems; any other SQL error is logged and wrapped.
                            If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                                Throw New ValvivioConcurrencyException()
                            Else
                                ErrorManagement.LogError(ex.ToString)

                                Throw New System.Exception(GetResource("ErrorEncounteredSaving"), ex)
                            End If
                        Catch ex As ArgumentOutOfRangeException
                            ' A range error is rolled back and passed on unchanged, not wrapped in
                            ' the generic save error.
                            tx.Rollback()
                            Throw ex
                        Catch ex As System.Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                            tx.Rollback()
                            Throw New System.Exception(GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ' A failure to open the connection or start the transaction is logged and marks
                ' the database unreachable, without throwing to the caller.
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
            End Try
        End If

        ' Only after a commit are the tracked lists cleared, the list reloaded from the data
        ' layer, and the site's time zone statuses refreshed.
        If success Then
            AcceptChanges()
            Refresh()
            _parent.RefreshTimeZoneStatuses()
        End If
    End Sub

    ''' <summary>
    ''' Empties the whole list in memory for the site. Unsaved additions are dropped and every other
    ''' entry is queued for deletion; the fixed zones are queued too.
    ''' </summary>
    Friend Overloads Sub Delete()
        For Each tzBySite In Items.ToList
            If _addedItems.Contains(tzBySite) Then
                _addedItems.Remove(tzBySite)
            Else
                _deletedItems.Add(tzBySite)
            End If

            ' The fixed zones are never deleted from the shared pool. Only the site's entries for
            ' them are queued.
            If Not Object.Equals(tzBySite.TimeZone.ID, AllDayTimeZoneID) AndAlso _
               Not Object.Equals(tzBySite.TimeZone.ID, NATimeZoneID) AndAlso _
               Not Object.Equals(tzBySite.TimeZone.ID, AlwaysTimeZoneID) Then
                tzBySite.Delete()
                ApplicationSettings.TimeZones.Delete(tzBySite.TimeZone, False)
            End If
        Next

        ' The list is cleared through the base class rather than through RemoveItem below, so the
        ' permission and reference checks there do not apply.
        MyBase.ClearItems()
    End Sub
#End Region

#Region "Delete"
    ''' <summary>
    ''' Removes one zone from the site and commits it immediately, together with fresh panel
    ''' packages. On any failure the entry is restored at its old position.
    ''' </summary>
    Public Overloads Sub Delete(ByVal timeZoneSetting As TimeZoneSettingsBySite)
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-TimeZones") Then Throw New SecurityException

        Dim success As Boolean = False
        Dim scheduleCount As Integer

        If Not Object.Equals(timeZoneSetting.TimeZone.ID, AllDayTimeZoneID) AndAlso _
           Not Object.Equals(timeZoneSetting.TimeZone.ID, NATimeZoneID) AndAlso _
           Not Object.Equals(timeZoneSetting.TimeZone.ID, AlwaysTimeZoneID) Then

            ' An EPlexSchedule zone that is still referenced cannot be deleted. Other types go
            ' ahead even when referenced.
            If timeZoneSetting.TimeZone.Type = ScheduleTypes.EPlexSchedule AndAlso timeZoneSetting.IsReferenced Then
                Throw New System.InvalidOperationException(GetDataValidationResource("EPlexScheduleAssigned"))
            End If

            If DatabaseState.CanConnect Then
                ' If the entry is not in this list, or there is no connection, the method returns
                ' without doing anything.
                Dim tzSettingIndex As Integer = Me.IndexOf(timeZoneSetting)

                If tzSettingIndex >= 0 Then
                    If _parent.Panels IsNot Nothing Then
                        ' For each panel that uses this zone on a door, reader, output, input,
                        ' IOCB point or floor, the matching assignment package rows are queued so
                        ' the panel is updated.
                        For Each panel In _parent.Panels
                            If TypeOf panel Is ACU Then
                                If CType(panel, ACU).Doors.Where(Function(d) Object.Equals(d.AssignedTimeZone.ID, timeZoneSetting.TimeZone.ID)).Count > 0 Then
                                    _CommsTZRows.Add(Comms.CreateAssignTZToDoorsPackageRow(CType(panel, ACU)))
                                End If

                                If CType(panel, ACU).Readers.Where(Function(r) Object.Equals(r.AssignedTimeZone.ID, timeZoneSetting.TimeZone.ID)).Count > 0 Then
                                    For Each row In Comms.CreateAssignTZToReadersPackageRows(CType(panel, ACU))
                                        _CommsTZRows.Add(row)
                                    Next
                                End If


                                ' Panel types CA8WLS and CA150WLN skip the output, input and IOCB
                                ' checks. CA100 and CA200 skip only the IOCB check.
                                If Not CType(panel, ACU).PanelType = PanelType.CA8WLS AndAlso _
               Not CType(panel, ACU).PanelType = PanelType.CA150WLN Then

                                    If CType(panel, ACU).AuxiliaryOutputs.Where(Function(a) Object.Equals(a.AssignedTimeZone.ID, timeZoneSetting.TimeZone.ID)).Count > 0 Then
                                        _CommsTZRows.Add(Comms.CreateAssignTZToOutputsPackageRow(CType(panel, ACU)))
                                    End If

                                    If CType(panel, ACU).Inputs.Where(Function(i) Object.Equals(i.AssignedTimeZone.ID, timeZoneSetting.TimeZone.ID)).Count > 0 Then
                                        For Each row In Comms.CreateAssignTZToInputsPackageRows(CType(panel, ACU))
                                            _CommsTZRows.Add(row)
                                        Next
                                    End If

                                    If Not CType(panel, ACU).PanelType = PanelType.CA100 And _
                                       Not CType(panel, ACU).PanelType = PanelType.CA200 Then

                                        If CType(panel, ACU).IOCBInputs.Where(Function(i) Object.Equals(i.AssignedTimeZone.ID, timeZoneSetting.TimeZone.ID)).Count > 0 OrElse _
                                           CType(panel, ACU).IOCBOutputs.Where(Function(i) Object.Equals(i.AssignedTimeZone.ID, timeZoneSetting.TimeZone.ID)).Count > 0 Then
                                            For Each row In Comms.CreateAssignTZToIOCBPackageRows(CType(panel, ACU))
                                                _CommsTZRows.Add(row)
                                            Next
                                        End If
                                    End If
                                End If
                            ElseIf TypeOf panel Is ECU Then
                                If CType(panel, ECU).Bank.Floors.Where(Function(f) Object.Equals(f.AssignedTimeZone.ID, timeZoneSetting.TimeZone.ID)).Count > 0 Then
                                    For Each row In Comms.CreateAssignTZFloorPackageRowsOnNewECU(CType(panel, ECU))
                                        _CommsTZRows.Add(row)
                                    Next
                                End If
                            End If
                        Next
                    End If

                    ' The base removal is used so that the override's reference check and tracking
                    ' lists are bypassed; this path commits the delete itself.
                    MyBase.RemoveItem(tzSettingIndex)

                    Dim tzFromBySite = timeZoneSetting.TimeZone
                    ' Taken now: the pool's save deletes the zone, which empties its schedules.
                    scheduleCount = tzFromBySite.Schedules.Count
                    timeZoneSetting.Delete()
                    ApplicationSettings.TimeZones.Remove(tzFromBySite)

                    ' If the connection cannot be opened, the pool and entry changes are rejected
                    ' and the entry is reinserted at its index, and the method returns silently.
                    Using cn As System.Data.Common.DbConnection = GetNewConnection()
                        Try
                            cn.Open()
                        Catch ex As System.Exception
                            ErrorManagement.LogError(ex.ToString)
                            DatabaseState.CanConnect = False

                            ApplicationSettings.TimeZones.RejectChanges(timeZoneSetting.TimeZone)
                            timeZoneSetting.RejectChanges()

                            MyBase.InsertItem(tzSettingIndex, timeZoneSetting)

                            Exit Sub
                        End Try

                        Using tx = cn.BeginTransaction()

                            Try
                                ' The site's full time zone packages are queued after the
                                ' assignment rows, and everything is written in one transaction
                                ' with the delete.
                                For Each row In Comms.CreateTimeZonePackageRows(_parent)
                                    _CommsTZRows.Add(row)
                                Next

                                For Each row In _CommsTZRows
                                    ServerPackage.Add(row)
                                    ServerPackage.Save(row, tx)
                                Next

                                ' The entry's delete and the pool's save share the transaction. A
                                ' rollback in either catch block is followed by restoring the
                                ' entry at tzSettingIndex.
                                timeZoneSetting.CommitDelete(tx)
                                ApplicationSettings.TimeZones.Save(tx)

                                tx.Commit()

                                success = True
                            Catch concurErr As DBConcurrencyException
                                tx.Rollback()

                                ApplicationSettings.TimeZones.RejectChanges(timeZoneSetting.TimeZone)
                                timeZoneSetting.RejectChanges()

                                MyBase.InsertItem(tzSettingIndex, timeZoneSetting)

                                Throw New ValvivioConcurrencyException()
                            Catch ex As System.Exception
                                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                                tx.Rollback()

                                ApplicationSettings.TimeZones.RejectChanges(timeZoneSetting.TimeZone)
                                timeZoneSetting.RejectChanges()

                                MyBase.InsertItem(tzSettingIndex, timeZoneSetting)

                                Throw New System.Exception(GetResource("ErrorEncounteredSaving"), ex)
                            End Try
                        End Using
                    End Using
                End If

                If success Then
                    ' Every queued row is accepted, including any rows that were left queued by
                    ' earlier work.
                    For Each row In _CommsTZRows
                        ServerPackage.AcceptChanges(row)
                    Next

                    _CommsTZRows.Clear()
                    _getCommsPackages = False

                    RemoveHandler timeZoneSetting.TimeZone.SchedulesChanged, AddressOf ScheduleCountChanged
                    RemoveHandler timeZoneSetting.PropertyChanged, AddressOf TimeZonePropertyChanged
                    RemoveHandler timeZoneSetting.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected
                    ' The count taken before the pool save is used here, because the zone's
                    ' schedules may already have been emptied.
                    If timeZoneSetting.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then _numberOfSchedules -= scheduleCount

                    timeZoneSetting.AcceptChanges()
                    ApplicationSettings.TimeZones.AcceptChanges(timeZoneSetting.TimeZone)

                    _parent.RefreshTimeZoneStatuses()
                End If
            End If
        Else
            Throw New System.InvalidOperationException("You are not permitted to delete the NA or 24hr schedules from the site")
        End If
    End Sub
#End Region

#Region "Contains"
    Public Function Contains(ByVal timeZone As TimeZone) As Boolean
        ' An entry matches when its TimeZone compares equal with = to the given zone.
        Return Me.Items.FirstOrDefault(Function(item) item.TimeZone = timeZone) IsNot Nothing
    End Function
#End Region

#Region "Reject"
    ''' <summary>
    ''' Undoes every in-memory change since the last accept: additions are removed, deletions are
    ''' restored, changes to the remaining entries and to the shared pool are rejected, and queued
    ''' package rows are dropped.
    ''' </summary>
    Sub RejectChanges()
        Dim tzList As New List(Of TimeZone)

        ' A copy of the list is iterated because the loop removes entries. The Contains and index
        ' checks keep it safe if an entry has already left the list during its own RejectChanges.
        For Each tzBySite In _addedItems.ToArray
            tzList.Add(tzBySite.TimeZone)
            tzBySite.RejectChanges()

            If _addedItems.Contains(tzBySite) Then _addedItems.Remove(tzBySite)

            Dim index = Me.IndexOf(tzBySite)

            If index >= 0 Then MyBase.RemoveItem(index)
        Next

        For Each tzBySite In _deletedItems
            ' Restored entries are appended at the end, not put back at the positions they had
            ' before.
            MyBase.InsertItem(Me.Items.Count, tzBySite)
        Next

        ' The loop walks a snapshot because rejecting an entry may change the collection. The
        ' fixed zones are skipped since they have no pending changes of their own to reject.
        For Each tzBySite In Me.Items.ToArray
            If Not Object.Equals(tzBySite.TimeZone.ID, NATimeZoneID) AndAlso _
               Not Object.Equals(tzBySite.TimeZone.ID, AllDayTimeZoneID) AndAlso _
               Not Object.Equals(tzBySite.TimeZone.ID, AlwaysTimeZoneID) Then
                tzBySite.RejectChanges()
                tzList.Add(tzBySite.TimeZone)
            End If
        Next

        ApplicationSettings.TimeZones.RejectChanges(tzList)

        For Each row In _CommsTZRows
            ServerPackage.RejectChanges(row)
        Next

        _CommsTZRows.Clear()

        _addedItems.Clear()
        _deletedItems.Clear()

        _getCommsPackages = False
        _wasModified = False
    End Sub
#End Region

#Region "Refresh"
    ''' <summary>
    ''' Reloads the site's join rows and schedules from the data layer. With keepChanges, the
    ''' pending edits and the modified flag are preserved.
    ''' </summary>
    Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        If DatabaseState.CanConnect Then
            ' The modified flag is saved first because handlers fired during the reload set
            ' _wasModified; with keepChanges, the earlier value is put back.
            Dim tempModified = _wasModified

            ' The SiteTimeZones table gets its schema the first time it is used, when it has no
            ' columns yet.
            If DAL.Common.ds.Tables("SiteTimeZones").Columns.Count = 0 Then DAL.Common.FillSchema(DAL.Common.ds.Tables("SiteTimeZones"))

            Dim specialTZs = New List(Of TimeZone) From {TimeZone.NotApplicable, TimeZone.AllDay, TimeZone.Always}

            For Each tz In specialTZs
                If tz IsNot Nothing AndAlso Not Me.Contains(tz) Then
                    ' Each missing fixed zone goes back to its list position: NotApplicable at 0
                    ' with number 0, AllDay at 1 with 255, and Always at 2 with 256.
                    Me.Insert(specialTZs.IndexOf(tz), _
                        New TimeZoneSettingsBySite(tz, _parent, If(Object.Equals(tz, TimeZone.NotApplicable), 0, _
                                                                 If(Object.Equals(tz, TimeZone.AllDay), MaxTimeZones, MaxTimeZones + 1))))
                End If
            Next

            Valvivio.DAL.JoinSiteTimeZones.Populate(_parent.ID, keepChanges)

            ' The count is reloaded outright rather than adjusted, which corrects any drift from
            ' the handlers.
            _numberOfSchedules = DAL.JoinSiteTimeZones.GetNumberOfSchedules(_parent.ID)

            For Each tzBySite In Me.Items
                'load schedules
                If Not Object.Equals(tzBySite.TimeZone.ID, NATimeZoneID) AndAlso _
                    Not Object.Equals(tzBySite.TimeZone.ID, AllDayTimeZoneID) AndAlso _
                    Not Object.Equals(tzBySite.TimeZone.ID, AlwaysTimeZoneID) Then
                    tzBySite.RefreshChildren(keepChanges)
                End If
            Next

            If keepChanges Then
                _wasModified = tempModified
            Else
                _getCommsPackages = False
                _wasModified = False
            End If
        End If
    End Sub
#End Region

#Region "Remove"

    ''' <summary>
    ''' Runs for every removal made through the public collection methods. Positions 0 to 2 hold the
    ''' fixed zones, and removing them is silently ignored.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-TimeZones") Then Throw New SecurityException()

        If Not (index = 0 Or index = 1 Or index = 2) Then
            Dim tzBySite = Me.Items(index)

            ' A zone that is still referenced cannot be removed from the list this way.
            If tzBySite.IsReferenced Then
                Throw New InvalidOperationException(GetResource("AssignedTimeZoneCannotBeDeleted"))
            End If

            If _addedItems.Contains(tzBySite) Then
                _addedItems.Remove(tzBySite)
            Else
                _deletedItems.Add(tzBySite)
            End If

            If Not Object.Equals(tzBySite.TimeZone.ID, NATimeZoneID) AndAlso _
               Not Object.Equals(tzBySite.TimeZone.ID, AllDayTimeZoneID) AndAlso _
               Not Object.Equals(tzBySite.TimeZone.ID, AlwaysTimeZoneID) Then

                ApplicationSettings.TimeZones.Remove(tzBySite.TimeZone)

                If tzBySite.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then
                    ' Keeps the running count in step with the limit check in Save. Only
                    ' ValvivioSchedule zones count.
                    _numberOfSchedules -= tzBySite.TimeZone.Schedules.Count
                End If
            End If

            _wasModified = True

            ' The handlers are detached before the entry is rejected, so events the entry raises
            ' while rejecting no longer reach this list.
            RemoveHandler tzBySite.TimeZone.SchedulesChanged, AddressOf ScheduleCountChanged

            RemoveHandler tzBySite.PropertyChanged, AddressOf TimeZonePropertyChanged

            RemoveHandler tzBySite.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected

            MyBase.RemoveItem(index)

            tzBySite.RejectChanges()
        End If
    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Adjusts the count by the difference, ignoring zones that are not ValvivioSchedule. For
    ''' example, a zone going from 3 to 5 schedules adds 2, and the result is never allowed to go
    ''' below zero.
    ''' </summary>
    Private Sub ScheduleCountChanged(ByVal sender As Object, ByVal e As TScheduleCountChangeEventArgs)
        Dim theTZ = TryCast(sender, TimeZone)

        If theTZ IsNot Nothing Then
            If theTZ.Type = ScheduleTypes.ValvivioSchedule Then
                _numberOfSchedules -= e.OldCount
                _numberOfSchedules += e.NewCount
            End If
        End If

        If _numberOfSchedules < 0 Then _numberOfSchedules = 0

        _wasModified = True
    End Sub

    Private Sub TimeZonePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' LastRefreshed changes are ignored so that a reload does not mark the list as modified.
        If e.PropertyName <> "LastRefreshed" Then
            _wasModified = True

            If e.PropertyName = "TimeZone" Or e.PropertyName = "FirstPersonIn" Then
                _getCommsPackages = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops an entry whose own changes were rejected. The base removal bypasses the permission and
    ''' reference checks, and the entry is taken out of whichever tracking list holds it.
    ''' </summary>
    Private Sub TimeZoneSettingsBySiteRejected(ByVal tzSettings As TimeZoneSettingsBySite)
        Dim index = Me.Items.IndexOf(tzSettings)

        If index >= 0 Then
            MyBase.RemoveItem(index)

            Dim removedIndex = _deletedItems.IndexOf(tzSettings)

            If removedIndex >= 0 Then
                _deletedItems.RemoveAt(removedIndex)
            Else
                Dim addedIndex = _addedItems.IndexOf(tzSettings)

                If addedIndex >= 0 Then
                    _addedItems.RemoveAt(addedIndex)
                End If
            End If
        End If
    End Sub

#End Region

#Region "AcceptChanges"
    Friend Sub AcceptChanges()
        Dim tzList = New List(Of TimeZone)

        ' Deleted entries are always accepted. Live entries and their zones are accepted only when
        ' they are modified or new, and the fixed zones are skipped.
        For Each item As TimeZoneSettingsBySite In _deletedItems
            item.AcceptChanges()
            tzList.Add(item.TimeZone)
        Next

        For Each item As TimeZoneSettingsBySite In Me.Items
            If Not Object.Equals(item.TimeZone.ID, NATimeZoneID) AndAlso _
               Not Object.Equals(item.TimeZone.ID, AllDayTimeZoneID) AndAlso _
               Not Object.Equals(item.TimeZone.ID, AlwaysTimeZoneID) Then
                If item.WasModified OrElse item.IsNew Then item.AcceptChanges()
                If item.TimeZone.WasModified OrElse item.TimeZone.IsNew Then tzList.Add(item.TimeZone)
            End If
        Next

        ApplicationSettings.TimeZones.AcceptChanges(tzList)

        For Each row In _CommsTZRows
            ServerPackage.AcceptChanges(row)
        Next

        _CommsTZRows.Clear()
        _deletedItems.Clear()
        _addedItems.Clear()

        _getCommsPackages = False
        _wasModified = False
    End Sub
#End Region

#Region "Data Handlers"
    ''' <summary>
    ''' Handles a join row being added or committed for this site. An entry for the row is created
    ''' only if no existing entry is equal to it.
    ''' </summary>
    Private Sub SiteTimeZoneAdded(ByVal row As DataRow)
        Dim siteID As Guid = row("Site_ID")

        If Object.Equals(_parent.ID, siteID) Then
            Dim tzID As Guid = row("TimeZone_ID")

            Dim addedItem = Me.Items.FirstOrDefault(Function(i) i.Equals(row))

            If addedItem Is Nothing Then
                ' A pending deletion of the same row is dropped, because the row now exists again.
                Dim deletedInstance As TimeZoneSettingsBySite = _deletedItems.FirstOrDefault(Function(i) i.Equals(row))

                If deletedInstance IsNot Nothing Then
                    _deletedItems.Remove(deletedInstance)
                End If

                Dim newInstance = New TimeZoneSettingsBySite(row, _parent)

                If newInstance.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then _numberOfSchedules += newInstance.TimeZone.Schedules.Count

                AddHandler newInstance.TimeZone.SchedulesChanged, AddressOf ScheduleCountChanged

                AddHandler newInstance.PropertyChanged, AddressOf TimeZonePropertyChanged

                AddHandler newInstance.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected

                MyBase.Add(newInstance)
            Else
                ' An entry that already exists but was still marked as added now has its row in
                ' the data layer, so it is no longer treated as pending.
                If _addedItems.Contains(addedItem) Then
                    _addedItems.Remove(addedItem)
                End If
            End If
        End If
    End Sub

    Private Sub SiteTimeZoneRemoved(ByVal row As DataRow)
        ' Row events can arrive from other threads, so the lookup and removal are done while
        ' holding a lock on Items.
        SyncLock Me.Items

            If row.RowState <> DataRowState.Detached Then
                ' A row in the Deleted state only allows its Original version to be read, so the
                ' site ID is taken from that version.
                Dim siteID As Guid = row("Site_ID", If(row.RowState <> DataRowState.Deleted, _
                                                       DataRowVersion.Current, _
                                                       DataRowVersion.Original))

                If siteID = _parent.ID Then
                    Dim removedItem = Me.Items.FirstOrDefault(Function(i) i.Equals(row))

                    If removedItem IsNot Nothing Then
                        If _addedItems.Contains(removedItem) Then
                            _addedItems.Remove(removedItem)
                        End If

                        RemoveHandler removedItem.TimeZone.SchedulesChanged, AddressOf ScheduleCountChanged

                        RemoveHandler removedItem.PropertyChanged, AddressOf TimeZonePropertyChanged

                        RemoveHandler removedItem.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected

                        If removedItem.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then _numberOfSchedules -= removedItem.TimeZone.Schedules.Count

                        Dim index = Me.IndexOf(removedItem)

                        If index >= 0 Then
                            MyBase.RemoveItem(index)
                        End If
                    Else
                        Dim deletedItem = _deletedItems.FirstOrDefault(Function(i) i.Equals(row))

                        If deletedItem IsNot Nothing Then
                            _deletedItems.Remove(deletedItem)
                        End If
                    End If

                    ' The row is removed from its table whenever it belongs to this site, whether
                    ' or not a matching entry was found.
                    row.Table.Rows.Remove(row) 'removed deleted row from the table
                End If
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Reacts only to removals from the shared pool. Every site entry for a removed zone leaves
    ''' this list, and its join row leaves the table.
    ''' </summary>
    Private Sub TimeZonePoolChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If e.Action = Collections.Specialized.NotifyCollectionChangedAction.Remove Then
            For Each item As Object In e.OldItems
                ' The member is read late-bound from the Object-typed item.
                Dim id As Guid = item.id
                Dim existingItem As TimeZoneSettingsBySite = Me.Items.FirstOrDefault(Function(i) i.TimeZone IsNot Nothing AndAlso _
                                                                                                   Object.Equals(i.TimeZone.ID, id))
                If existingItem IsNot Nothing Then
                    If _addedItems.Contains(existingItem) Then
                        _addedItems.Remove(existingItem)
                    End If

                    RemoveHandler existingItem.TimeZone.SchedulesChanged, AddressOf ScheduleCountChanged

                    RemoveHandler existingItem.PropertyChanged, AddressOf TimeZonePropertyChanged

                    RemoveHandler existingItem.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected

                    ' The removed zone's schedules are subtracted before the entry leaves, keeping
                    ' the count consistent with the remaining ValvivioSchedule zones.
                    If existingItem.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then _numberOfSchedules -= existingItem.TimeZone.Schedules.Count

                    MyBase.RemoveItem(Me.IndexOf(existingItem))
                Else
                    Dim deletedItem = _deletedItems.FirstOrDefault(Function(i) i.Equals(id))

                    If deletedItem IsNot Nothing Then
                        _deletedItems.Remove(deletedItem)
                    End If
                End If

                ' The join row is taken out with Rows.Remove rather than Delete, so no deletion of
                ' it is recorded for a later save.
                Dim deletedRow = Valvivio.DAL.JoinSiteTimeZones.Find(_parent.ID, id)

                If deletedRow IsNot Nothing Then
                    deletedRow.Table.Rows.Remove(deletedRow)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sends row events for this site to the add or remove handler, skipping detached rows and rows
    ''' in the Deleted state.
    ''' </summary>
    Private Sub TimeZoneSettingsBySiteChanged(ByVal e As DataRowChangeEventArgs)
        If e.Row.RowState <> DataRowState.Detached AndAlso e.Row.RowState <> DataRowState.Deleted Then
            Dim siteID = e.Row.Field(Of Guid)("Site_ID")

            If Object.Equals(_parent.ID, siteID) Then
                Select Case e.Action
                    Case DataRowAction.Add, DataRowAction.Commit
                        ' The AllDay branch is empty and ends the Select just as the two returns
                        ' do. Rows for the fixed zones never become entries here; the constructor
                        ' and Refresh insert those zones.
                        If e.Row.Field(Of Guid)("TimeZone_ID") = TimeZone.AllDay.ID Then

                        ElseIf e.Row.Field(Of Guid)("TimeZone_ID") = TimeZone.NotApplicable.ID Then
                            Return
                        ElseIf e.Row.Field(Of Guid)("TimeZone_ID") = TimeZone.Always.ID Then
                            Return
                        Else
                            SiteTimeZoneAdded(e.Row)
                        End If
                    Case DataRowAction.Delete
                        SiteTimeZoneRemoved(e.Row)
                End Select
            End If
        End If
    End Sub

#End Region

End Class
