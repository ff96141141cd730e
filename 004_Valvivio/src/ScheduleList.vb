Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' Schedules of one time zone, with change tracking. _originalSchedules is the baseline from
''' the last load, refresh or AcceptChanges; _deletedSchedules holds the schedules removed since
''' then; _rowsToSave collects rows for Save. The overrides record removals, so internal swaps
''' call MyBase directly to stay untracked.
''' </summary>
Public Class ScheduleList
    Inherits MTObservableCollection(Of Schedule)

    Friend Event SchedulesChangedDuringRefresh()


    Private _isDeleted As Boolean = False
    Private _parent As TimeZone
    Private _rowsToSave As New List(Of DataRow)
    Private _originalSchedules As New List(Of Schedule)
    Private _deletedSchedules As New List(Of Schedule)
    Private _wasModified As Boolean = False
    Private Const _maxNumberOfSchedules As Integer = 253

#Region "Events Handlers"
    Protected Friend Sub New(ByVal timeZone As TimeZone)
        MyBase.New(DAL.Schedule.GetSchedules(timeZone, False, Nothing))
        _parent = timeZone
        'copies the original schedules into our original collection
        For Each s As Schedule In Items
            ' The loaded items become the baseline used by ConsolidateSchedules, RejectChanges
            ' and Refresh.
            _originalSchedules.Add(s)
        Next

        'adds handlers to the static events of scheduleAdded and Deleted
        AddHandler DAL.Schedule.ScheduleAdded, AddressOf ScheduleAdded
        ' The DAL events are shared, so every ScheduleList receives every added or deleted
        ' row. The handlers filter on _parent.ID.
        AddHandler DAL.Schedule.ScheduleDeleted, AddressOf ScheduleDeleted

    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Schedule)

        ' Re-adding a removed schedule takes it off _deletedSchedules, so Save does not delete
        ' a schedule that is back in the list.
        If _deletedSchedules.Contains(item) Then
            _deletedSchedules.Remove(item)
        End If
        _wasModified = True
        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)

        Dim s As Schedule
        s = Items(index)
        ' The removed schedule is kept so Save can delete its row.
        _deletedSchedules.Add(s)
        _wasModified = True
        MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub ClearItems()

        For Each s As Schedule In Items
            _deletedSchedules.Add(s)
        Next
        _wasModified = True

        MyBase.ClearItems()
    End Sub


#End Region

#Region "CRUD"
    ''' <summary>
    ''' Marks the whole list as deleted, so Save calls MarkAsDeleted instead of Delete.
    ''' </summary>
    Protected Friend Sub Delete()
        _isDeleted = True
        _wasModified = True
        For Each s As Schedule In Items
            _deletedSchedules.Add(s)
        Next

        ' This clears the inner list directly, so ClearItems does not run; it would add every
        ' schedule to _deletedSchedules a second time.
        Items.Clear()
    End Sub

    ''' <summary>
    ''' Does nothing unless something changed since the last load, refresh or AcceptChanges. All
    ''' writes go into the caller's transaction.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If _wasModified Then
            ' This must run before the delete loop, because it takes the reused originals out
            ' of _deletedSchedules.
            ConsolidateSchedules()
            For Each s As Schedule In _deletedSchedules
                If Not _isDeleted Then
                    s.Delete(_rowsToSave)
                Else
                    s.MarkAsDeleted(_rowsToSave)
                End If
            Next
            For Each s As Schedule In Items
                s.PreSave(_rowsToSave)
            Next
            ' The rows of a deleted list stay in _rowsToSave and are not written here.
            If Not _isDeleted Then
                DAL.Schedule.Save(_rowsToSave.ToArray(), transaction)

            End If

        End If

    End Sub

    Private Sub ConsolidateSchedules()
        'after deleting and markAsDeleted has been called on any deleted schedules, it combines
        'any new schedules with the deleted schedules when the new schedules correspond to deletedSchedules
        'and resaves only those changes to the original datarow...This should help with the UI
        'so that a user could restore changes they've made
        'Ex: deleting the weekdays schedule and then adding a schedule for Monday-Thursday won't allow them to subsequently
        'delete the schedule for wednesday and then reAdd the schedule for Wed. because now that Wednesday
        'exists in the Monday-Thursday schedule, doing a restore will delete that entire schedule

        For row As Integer = 0 To Items.Count - 1
            If row >= _originalSchedules.Count Then
                Exit For
            End If
            Dim s As Schedule = Items(row)
            Dim originalSchedule = _originalSchedules(row)
            ' Matching is by position, not by ID. With originals [A, B], removing B and adding
            ' a new N gives [A, N]. Slot 1 then holds the deleted B and the new N, so B takes
            ' N's values and goes back into slot 1. Save then updates B's existing row instead
            ' of deleting it and inserting a new one.
            If _deletedSchedules.Contains(originalSchedule) And s.IsNew() Then
                originalSchedule.CopyFrom(s)
                ' The MyBase calls skip this class's overrides, so the discarded new schedule
                ' is not recorded in _deletedSchedules.
                MyBase.RemoveItem(row)
                _deletedSchedules.Remove(originalSchedule)
                MyBase.InsertItem(row, originalSchedule)
            End If
        Next


    End Sub

    ''' <summary>
    ''' Marks the rows collected by Save as accepted and makes the current items the new
    ''' baseline, resetting all change tracking.
    ''' </summary>
    Friend Sub AcceptChanges()
        DAL.Schedule.AcceptChanges(_rowsToSave.ToArray())
        _rowsToSave.Clear()
        _deletedSchedules.Clear()
        _originalSchedules.Clear()
        For Each s As Schedule In Items
            _originalSchedules.Add(s)
        Next
        _wasModified = False
    End Sub

    Public Sub RejectChanges()
        ' Clearing the inner list skips ClearItems, so the discarded current items are not
        ' recorded as deleted.
        Items.Clear()
        For Each s As Schedule In _originalSchedules
            ' Add runs InsertItem, which takes each original back off _deletedSchedules.
            Add(s)
            s.RejectChanges()
        Next
        ' Add in the loop set _wasModified through InsertItem, so it is cleared here.
        _wasModified = False
    End Sub


    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)

        'set a refreshing flag on timezone so the UI can know if it needs to pay attention
        'to property change notifications
        _parent.IsRefreshing = True

        'calculates the highest rowVersion currently loaded
        Dim originalMax As Long = FindOriginalMaxRowVersion(_originalSchedules)

        Dim refreshedSchedules As List(Of Schedule)

        If _wasModified Then
            'Pass a list of Guids to the DAL so that only updated or new rows are returned
            ' If the user has deleted some but not all Schedules, the Item count of _originalSchedules stays the same even though rows were deleted
            Dim originalScheduleIDs As New List(Of Guid)(From t In _originalSchedules Select t.ID)
            ' The IDs come from the baseline, which keeps its entries even after the user
            ' deletes schedules.
            refreshedSchedules = New List(Of Schedule)(DAL.Schedule.GetSchedules(_parent, keepChanges, originalScheduleIDs))
        Else
            'nothing was deleted, so get all rows
            refreshedSchedules = New List(Of Schedule)(DAL.Schedule.GetSchedules(_parent, keepChanges, Nothing))
        End If


        'calculates the max row version from the db
        Dim newMax As Long = FindOriginalMaxRowVersion(refreshedSchedules)

        'if keepChanges, then don't bother replacing the schedules if rowVersions have not changed
        'otherwise, replace the schedules
        If (Not keepChanges Or Not _wasModified) AndAlso (originalMax <> newMax Or Items.Count <> refreshedSchedules.Count) Then
            ' Local changes are thrown away unless keepChanges is True and edits are pending.
            ' A replace happens only when the highest row version or the number of schedules
            ' differs. Two empty lists both give -1 and a count of 0, so nothing is replaced.
            ReplaceSchedules(refreshedSchedules)
        End If

        'fires the garbarel Active Time Period Changed property of the Parent TimeZone,
        'then sets the refreshing flag to false
        _parent.IsRefreshing = False
    End Sub

    ''' <summary>
    ''' Makes the given schedules the new baseline: the trackers and pending rows are dropped
    ''' and _wasModified ends False. The MyBase calls skip the overrides, so the old items are
    ''' not recorded as deleted and the inserts do not set _wasModified. The event is raised
    ''' only after the new set is complete.
    ''' </summary>
    Private Sub ReplaceSchedules(ByVal newSchedules As IEnumerable(Of Schedule))
        Dim newSchedule As Schedule
        'this should replace the Items with the items in refreshedSchedules
        MyBase.ClearItems()
        _originalSchedules.Clear()
        _deletedSchedules.Clear()
        _rowsToSave.Clear()
        _wasModified = False
        For counter As Integer = 0 To newSchedules.Count - 1

            newSchedule = newSchedules.ElementAtOrDefault(counter)
            MyBase.InsertItem(counter, newSchedule)
            _originalSchedules.Add(newSchedule)
        Next
        'raises the SchedulesChangedDuringRefresh event
        RaiseEvent SchedulesChangedDuringRefresh()

    End Sub

    Private Function CheckForDatabaseChanges() As Boolean

        'calculates the highest rowVersion currently loaded
        Dim originalMax As Long = FindOriginalMaxRowVersion(_originalSchedules)

        Dim refreshedSchedules As New List(Of Schedule)(DAL.Schedule.GetSchedules(_parent, False, Nothing))
        Dim newMax As Long = FindOriginalMaxRowVersion(refreshedSchedules)

        Return originalMax <> newMax Or Items.Count <> refreshedSchedules.Count

    End Function
#End Region

#Region "UI Methods"

    ''' <summary>
    ''' The period is rebuilt from days, hours, minutes and seconds, which drops fractions of a
    ''' second: 1.08:30:15.750 becomes 1.08:30:15. A period on a single day fills the first
    ''' empty slot for that day, or a new schedule. A period ending on a later day first clears
    ''' overlapping periods in every schedule and is then split at the day boundary.
    ''' </summary>
    Friend Sub AddTimePeriodToSchedule(ByVal timePeriodToAdd As TimePeriod)
        'normalizes the time period
        Dim tp As New TimePeriod(timePeriodToAdd.Day, New TimeSpan(timePeriodToAdd.StartTime.Days, _
                                                                   timePeriodToAdd.StartTime.Hours, _
                                                                   timePeriodToAdd.StartTime.Minutes, _
                                                                   timePeriodToAdd.StartTime.Seconds), _
                                                      New TimeSpan(timePeriodToAdd.EndTime.Days, _
                                                                   timePeriodToAdd.EndTime.Hours, _
                                                                   timePeriodToAdd.EndTime.Minutes, _
                                                                   timePeriodToAdd.EndTime.Seconds), _
                                                      timePeriodToAdd.EndDay)
        If tp IsNot Nothing Then

            If tp.Day = tp.EndDay Then
                Dim added As Boolean = False
                Dim cycle As DayOfWeek = tp.Day

                For Each s As Schedule In Items
                    'this should find the timeperiod specified for the Cycle
                    Dim period = s.TimePeriods.ToList.Find(Function(x) x.Day = cycle)

                    If period IsNot Nothing Then
                        If TimePeriod.IsZero(period) Then
                            ' ToList copies only the list, so the index found there is valid
                            ' for s.TimePeriods.
                            s.TimePeriods(s.TimePeriods.ToList.FindIndex(Function(x) x.Day = cycle)) = tp
                            added = True
                            Exit For
                        End If
                    End If

                Next
                If Not added Then
                    'user wants to add a time period for a cycle that does not exist
                    Try
                        Dim sched As New Schedule(_parent)
                        Dim tpToAdd = sched.TimePeriods.ToList.Find(Function(t) t.Day = cycle)

                        If tpToAdd IsNot Nothing Then
                            sched.TimePeriods(sched.TimePeriods.ToList.FindIndex(Function(t) t.Day = cycle)) = tp
                        End If

                        Add(sched)
                        added = True
                    Catch ex As Exception
                        ' A failure while building the schedule is swallowed and nothing is
                        ' added.
                        added = False
                    End Try

                End If
            Else 'not the same day, so we'll check to see if there it spans into another day in 
                'another schedule and if it does, we'll just blow away the schedule and replace it
                'we also have to worry if the time period crosses a day boundary and this is the first day it's being entered in this case,
                'the schedule will initialize holidays(24 hours minus one minute to midnight to the following day 00:00:00
                'It should not do this in the case of spanning multiple days, so in this case, where tp.Day <> tp.EndDay
                'we'll need to clear any holidays that are prefilled when a new schedule is created

                If Items.Count < 1 Then
                    'UI must be bad, so we'll just add a schedule for the user
                    Add(New Schedule(_parent))
                End If
                Dim added As Boolean = False
                Dim startCycle As DayOfWeek = tp.Day
                Dim endCycle As DayOfWeek = tp.EndDay

                For Each s As Schedule In Items 'Each schedule that has time periods for the range of cycles selected
                    'we will look at the cycles that we're setting to see if we are adjusting a cycle that already has a time period and what that timeperiod might be

                    For i As DayOfWeek = startCycle To endCycle
                        ' Days strictly between the start and end day are always cleared. The
                        ' start day is cleared only when its period ends at or after tp
                        ' starts, and the end day only when its period starts at or before tp
                        ' ends; other periods are kept.
                        If Not (i <> startCycle And i <> endCycle) Then
                            If Not (i = startCycle And s.TimePeriods(i).EndTime >= tp.StartTime) Then
                                If Not (i = endCycle And s.TimePeriods(i).StartTime <= tp.EndTime) Then
                                    Continue For
                                End If
                            End If
                        End If

                        ' TimePeriods is indexed by the DayOfWeek value, with Sunday as 0.
                        s.TimePeriods(i) = New TimePeriod(i)
                    Next

                    If Not added Then
                        ' Only the first schedule whose start and end slots are empty after
                        ' clearing receives the period; later schedules are still cleared of
                        ' overlaps.
                        If (TimePeriod.IsZero(s.TimePeriods(startCycle)) AndAlso TimePeriod.IsZero(s.TimePeriods(endCycle))) Then
                            'splits the time period at the day boundary into two time periods, so
                            'something like 22:00 02:00 would become
                            'mon, 22:00 to 24:00
                            'tues, 00:00 to 02:00
                            s.TimePeriods(startCycle) = New TimePeriod(startCycle, tp.StartTime, New TimeSpan(startCycle, 0, 0, 0))
                            ' The boundary carries the day number in the Days part: for Monday
                            ' to Tuesday it is 1.00:00:00 on Monday and 2.00:00:00 on Tuesday.
                            s.TimePeriods(endCycle) = New TimePeriod(endCycle, New TimeSpan(endCycle, 0, 0, 0), tp.EndTime)
                            added = True
                        End If
                    End If


                Next

                If Not added Then
                    'user wants to add a time period with a cycle that spans two days that don't already have a timeperiod

                    Dim sched As New Schedule(_parent)
                    sched.TimePeriods(startCycle) = New TimePeriod(startCycle, tp.StartTime, New TimeSpan(startCycle, 0, 0, 0))
                    sched.TimePeriods(endCycle) = New TimePeriod(endCycle, New TimeSpan(endCycle, 0, 0, 0), tp.EndTime)
                    ' Items.Add goes to the inner list, so InsertItem does not run;
                    ' _wasModified is set below instead.
                    Items.Add(sched)
                End If
            End If
            _wasModified = True

        End If

    End Sub

    Friend Function RemoveTimePeriodFromSchedule(ByVal oldTimePeriod As TimePeriod) As Boolean
        'needs to find a timeperiod that has the oldTimePeriod at the specified cycle or range of cycles with
        'the specified schedule
        'sets the original timeperiod for the oldTimePeriodCycle to a new timeperiod with the specified cycle without times
        'If the schedule is empty, it gets deleted.  
        Dim removedPeriod As Boolean = False
        Dim schedToRemove As Schedule = Nothing
        ' Exit Function returns False and leaves _wasModified unchanged.
        If oldTimePeriod Is Nothing Then Exit Function
        If oldTimePeriod.Day = oldTimePeriod.EndDay Then
            Dim cycle As DayOfWeek = oldTimePeriod.Day
            'here we'll get the timeperiod from the schedule that has the same day and times
            For Each s As Schedule In Items
                ' ToList copies only the list; timeP is the schedule's own period, so changing
                ' its times changes the schedule.
                Dim timeP = s.TimePeriods.ToList.Find(Function(x) x.Day = cycle)
                If timeP IsNot Nothing Then
                    'set its time period to nil
                    If timeP.StartTime = oldTimePeriod.StartTime And timeP.EndTime = oldTimePeriod.EndTime Then
                        timeP.StartTime = New TimeSpan(cycle, 0, 0, 0)
                        timeP.EndTime = New TimeSpan(cycle, 0, 0, 0)

                        'if the schedule is empty, set the schedToRemove to this schedule
                        If Not Schedule.ContainsATimePeriod(s) Then
                            schedToRemove = s
                        End If

                        removedPeriod = True
                        Exit For 'no need to look through other schedules
                    End If
                End If
            Next
        Else 'the removeTimeperiod spans different time periods
            Dim startCycle As DayOfWeek = oldTimePeriod.Day
            Dim endCycle As DayOfWeek = oldTimePeriod.EndDay

            For Each s As Schedule In Items
                Dim timeP = s.TimePeriods.ToList.Find(Function(x) x.Day = startCycle)
                Dim timeP2 = s.TimePeriods.ToList.Find(Function(x) x.Day = endCycle)
                If timeP IsNot Nothing AndAlso timeP2 IsNot Nothing Then
                    ' Only the start on the first day and the end on the last day must match;
                    ' the days between are not touched.
                    If timeP.StartTime = oldTimePeriod.StartTime AndAlso timeP2.EndTime = oldTimePeriod.EndTime Then
                        timeP.StartTime = New TimeSpan(startCycle, 0, 0, 0)
                        timeP2.EndTime = New TimeSpan(endCycle, 0, 0, 0)
                        'if the schedule is empty, set the schedToRemove to this schedule
                        If Not Schedule.ContainsATimePeriod(s) Then
                            schedToRemove = s
                        End If
                        removedPeriod = True
                        Exit For 'no need to look through other schedules
                    End If
                End If
            Next
        End If
        ' Remove records the emptied schedule in _deletedSchedules, so Save deletes its row.
        If schedToRemove IsNot Nothing Then
            Remove(schedToRemove)
        End If

        ' This is set even when no period matched.
        _wasModified = True

        Return removedPeriod

    End Function

    ''' <summary>
    ''' The period is normalized as in AddTimePeriodToSchedule, but without an end day.
    ''' </summary>
    Friend Sub AddHolidayTimePeriodToSchedule(ByVal timePeriodToAdd As TimePeriod)
        'normalizes the time period
        Dim tp As New TimePeriod(timePeriodToAdd.Day, New TimeSpan(timePeriodToAdd.StartTime.Days, _
                                                                   timePeriodToAdd.StartTime.Hours, _
                                                                   timePeriodToAdd.StartTime.Minutes, _
                                                                   timePeriodToAdd.StartTime.Seconds), _
                                                      New TimeSpan(timePeriodToAdd.EndTime.Days, _
                                                                   timePeriodToAdd.EndTime.Hours, _
                                                                   timePeriodToAdd.EndTime.Minutes, _
                                                                   timePeriodToAdd.EndTime.Seconds))

        If tp IsNot Nothing Then


            Dim added As Boolean = False

            For Each s As Schedule In Items
                Dim emptyPeriod As New TimePeriod(timePeriodToAdd.Day)
                ' Comparing against a fresh empty period for the same Day finds an unused
                ' holiday slot.
                Dim i As Integer = s.HolidayTimePeriods.ToList.FindIndex(Function(x) x.Equals(emptyPeriod))
                If i >= 0 Then
                    s.HolidayTimePeriods(i) = tp
                    added = True
                    Exit For
                End If
            Next
            If Not added Then
                'user wants to add a time period for a cycle that does not exist
                Try
                    Dim sched As New Schedule(_parent)
                    ' Day is used here as the holiday slot index.
                    sched.HolidayTimePeriods(timePeriodToAdd.Day) = tp
                    Items.Add(sched)
                    added = True
                Catch ex As Exception
                    added = False
                End Try

            End If
            _wasModified = True

        End If

    End Sub

    ''' <summary>
    ''' Only default-off schedules are searched. A slot is replaceable when its end time has
    ''' zero hours, minutes and seconds, whatever its Days part, so 3.00:00:00 matches and
    ''' 3.00:00:01 does not.
    ''' </summary>
    Friend Sub AddDefaultOffTimePeriodToSchedule(ByVal timePeriodToAdd As TimePeriod)
        'normalizes the time period
        Dim tp As New TimePeriod(timePeriodToAdd.Day, New TimeSpan(timePeriodToAdd.StartTime.Days, _
                                                                   timePeriodToAdd.StartTime.Hours, _
                                                                   timePeriodToAdd.StartTime.Minutes, _
                                                                   timePeriodToAdd.StartTime.Seconds), _
                                                      New TimeSpan(timePeriodToAdd.EndTime.Days, _
                                                                   timePeriodToAdd.EndTime.Hours, _
                                                                   timePeriodToAdd.EndTime.Minutes, _
                                                                   timePeriodToAdd.EndTime.Seconds))

        If tp IsNot Nothing Then


            Dim added As Boolean = False

            For Each s As Schedule In Items
                If s.IsDefaultOffSchedule Then

                    'if there is a time period with an end time at the specified day and midnight
                    'it will replace the time period with the new time period
                    Dim tpToRemove = s.TimePeriods.FirstOrDefault(Function(x) x.Day = timePeriodToAdd.Day)
                    If tpToRemove IsNot Nothing Then
                        If tpToRemove.EndTime.Hours = 0 AndAlso tpToRemove.EndTime.Minutes = 0 AndAlso tpToRemove.EndTime.Seconds = 0 Then
                            s.TimePeriods(timePeriodToAdd.Day) = tp
                            added = True
                            Exit For
                        End If

                    End If

                End If
            Next
            If Not added Then
                'user wants to add a time period for a cycle that does not exist
                Try
                    Dim sched As New Schedule(_parent)
                    ' The flag makes the new schedule one of those searched on the next call.
                    sched.IsDefaultOffSchedule = True
                    sched.TimePeriods(timePeriodToAdd.Day) = tp
                    Items.Add(sched)
                    added = True
                Catch ex As Exception
                    added = False
                End Try

            End If
            _wasModified = True

        End If

    End Sub


    ''' <summary>
    ''' Same rules as AddDefaultOffTimePeriodToSchedule, applied to holiday slot holidayNumber.
    ''' </summary>
    Friend Sub AddHolidayDefaultOffTimePeriodToSchedule(ByVal holidayNumber As Integer, ByVal timePeriodToAdd As TimePeriod)
        'normalizes the time period
        Dim tp As New TimePeriod(timePeriodToAdd.Day, New TimeSpan(timePeriodToAdd.StartTime.Days, _
                                                                   timePeriodToAdd.StartTime.Hours, _
                                                                   timePeriodToAdd.StartTime.Minutes, _
                                                                   timePeriodToAdd.StartTime.Seconds), _
                                                      New TimeSpan(timePeriodToAdd.EndTime.Days, _
                                                                   timePeriodToAdd.EndTime.Hours, _
                                                                   timePeriodToAdd.EndTime.Minutes, _
                                                                   timePeriodToAdd.EndTime.Seconds))

        If tp IsNot Nothing Then


            Dim added As Boolean = False

            For Each s As Schedule In Items
                If s.IsDefaultOffSchedule Then

                    'if there is a time period with an end time at the specified day and midnight
                    'it will replace the time period with the new time period
                    Dim tpToRemove = s.HolidayTimePeriods(holidayNumber)
                    If tpToRemove IsNot Nothing Then
                        If tpToRemove.EndTime.Hours = 0 AndAlso tpToRemove.EndTime.Minutes = 0 AndAlso tpToRemove.EndTime.Seconds = 0 Then
                            s.HolidayTimePeriods(holidayNumber) = tp
                            added = True
                            Exit For
                        End If

                    End If

                End If
            Next
            If Not added Then
                'user wants to add a time period for a cycle that does not exist
                Try
                    Dim sched As New Schedule(_parent)
                    sched.IsDefaultOffSchedule = True
                    sched.HolidayTimePeriods(holidayNumber) = tp
                    Items.Add(sched)
                    added = True
                Catch ex As Exception
                    added = False
                End Try

            End If
            _wasModified = True

        End If

    End Sub


    Friend Function RemoveHolidayTimePeriodFromSchedule(ByVal oldTimePeriod As TimePeriod) As Boolean
        'Occurs when the user deletes a holiday TimePeriod from the grid view
        Dim removedPeriod As Boolean = False
        Dim schedToRemove As Schedule = Nothing
        If oldTimePeriod IsNot Nothing Then


            For Each s As Schedule In Items
                ' Equals must match the whole period, not just its day.
                Dim i As Integer = s.HolidayTimePeriods.ToList.FindIndex(Function(x) x.Equals(oldTimePeriod))
                If i >= 0 Then
                    ' The slot is reset to an empty period with Day Sunday.
                    s.HolidayTimePeriods(i) = New TimePeriod(DayOfWeek.Sunday)
                    If Not Schedule.ContainsATimePeriod(s) Then
                        schedToRemove = s
                    End If
                    removedPeriod = True
                    Exit For 'no need to look through other schedules
                End If
            Next
            If schedToRemove IsNot Nothing Then
                Remove(schedToRemove)
            End If

            _wasModified = True

        End If

        Return removedPeriod

    End Function

#End Region

#Region "Events"

    Private Sub ScheduleAdded(ByVal row As DataRow)

        ' Object.Equals compares the boxed column value by value. The handler is attached to a
        ' shared event, so rows of other time zones arrive here too and are ignored.
        If Object.Equals(row.Item("TimeZone_ID"), _parent.ID) Then
            'load the new schedule
            'then add the holidayTimePeriods to each schedule until the Schedule
            'accounts for all holidays
            Dim s As New Schedule(row, _parent)

            _originalSchedules.Add(s)
            ' Without pending edits, its weekly and holiday periods are merged in through
            ' AddTimePeriodToSchedule and AddHolidayTimePeriodToSchedule and the schedule itself is added. Those calls set
            ' _wasModified, so the flag is cleared again afterwards.
            If Not _wasModified Then
                For Each tp In s.GetTimeZoneTimePeriods()
                    AddTimePeriodToSchedule(tp)
                Next
                For Each tp In s.GetTimeZoneHolidayTimePeriods()
                    AddHolidayTimePeriodToSchedule(tp)
                Next

                Add(s)
                _wasModified = False
            Else
                ' With pending edits the schedule is not shown but is recorded both as an
                ' original and as deleted. The next Save therefore calls Delete on it unless
                ' ConsolidateSchedules reuses it.
                _deletedSchedules.Add(s)
            End If


        End If

    End Sub

    Private Sub ScheduleDeleted(ByVal id As Guid, ByVal tzID As Guid)
        If Object.Equals(tzID, _parent.ID) Then
            Dim tempModified = _wasModified

            Dim s As Schedule = Me.FirstOrDefault(Function(r) Object.Equals(r.ID, id))

            If s IsNot Nothing Then
                Remove(s)
                ' Remove sets _wasModified through RemoveItem, so the earlier value is
                ' restored and a delete made elsewhere does not count as a local edit. The
                ' schedule still enters _deletedSchedules.
                _wasModified = tempModified
            End If

        End If


    End Sub

#End Region

#Region " Helper Methods "

    Private Function FindOriginalMaxRowVersion(ByVal list As IEnumerable(Of Schedule)) As Long
        ' -1 stands for an empty list, so two empty lists compare equal in Refresh.
        Dim originalMax As Long = -1

        'this should just search for the max rowVersion in the original list of schedules
        If list.Count > 0 Then
            originalMax = list.Max(Function(x) x.RowVersion)
        End If

        Return originalMax

    End Function

#End Region

End Class
