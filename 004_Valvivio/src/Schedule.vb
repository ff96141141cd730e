' Wraps one schedule row of a data table as an object with seven weekday periods and three holiday
' periods, each exposed as nullable start and stop date properties. Construction either adopts an
' existing row or creates a new one through DAL.Schedule, and BuildPeriods creates the period
' lists before any property reads or writes them. Edits go to the period lists, and PreSave copies
' them back into the row columns before handing the row to DAL.Schedule. Delete and MarkAsDeleted
' queue rows for removal. RetrieveTimePeriods expands the row's daily start and stop times into
' week-relative spans, including spans that run past midnight, and the IsDefaultOffSchedule flag
' decides which of the paired getters returns them. The DataMember properties serialize each time
' of day as a string.
Imports System.Runtime.Serialization
''' <summary>
''' The data contract is named TimePeriods, so serialized output carries that name rather than
''' Schedule.
''' </summary>
<DataContract(Name := "TimePeriods")> Public Class Schedule
    Inherits Valvivio.Base

    ''' <summary>
    ''' Every set updates both the field and the row column together, while loading from the row
    ''' assigns the field directly instead.
    ''' </summary>
    Public Property IsDefaultOffSchedule As Boolean
        Get
            Return _isDefaultOffSchedule
        End Get
        Set(value As Boolean)
            _isDefaultOffSchedule = value
            _row("IsDefaultOffSchedule") = value
        End Set
    End Property
    Private _isDefaultOffSchedule As Boolean

    Friend ReadOnly Property RowVersion As Long
        Get
            Dim _rowVersion As Long = -1

            ' -1 marks a row without a version yet; otherwise the first eight bytes of the stored
            ' byte array are read as an Int64 in the machine's byte order.
            If Not IsDBNull(_row("RowVersion")) Then
                _rowVersion = BitConverter.ToInt64(DirectCast(_row("RowVersion"), Byte()), 0)
            End If
            Return _rowVersion

        End Get
    End Property

    Friend ReadOnly Property HolidayTimePeriods As ScheduleTimePeriodList
        Get
            Return _holidayTimePeriods
        End Get
    End Property
    Private _holidayTimePeriods As ScheduleTimePeriodList

    ''' <summary>
    ''' The private setter discards its value, so the list is only replaced through the backing
    ''' field, as BuildPeriods does.
    ''' </summary>
    Friend Property TimePeriods As ScheduleTimePeriodList
        Get
            Return _timePeriods
        End Get
        Private Set(value As ScheduleTimePeriodList)
        End Set
    End Property
    Private _timePeriods As ScheduleTimePeriodList

    ''' <summary>
    ''' Weekday properties index _timePeriods by the DayOfWeek value, Sunday 0 through Saturday 6,
    ''' which matches the order BuildPeriods adds periods in; the day passed to each setter matches
    ''' that index.
    ''' </summary>
    Public Property SundayStart() As Date?
        Get
            Return _timePeriods.Item(0).GetStartDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(0).SetStartDate(value, DayOfWeek.Sunday)
        End Set
    End Property
    Public Property SundayStop() As Date?
        Get
            Return _timePeriods.Item(0).GetEndDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(0).SetEndDate(value, DayOfWeek.Sunday)
        End Set
    End Property
    Public Property MondayStart() As Date?
        Get
            Return _timePeriods.Item(1).GetStartDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(1).SetStartDate(value, DayOfWeek.Monday)
        End Set
    End Property
    Public Property MondayStop() As Date?
        Get
            Return _timePeriods.Item(1).GetEndDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(1).SetEndDate(value, DayOfWeek.Monday)
        End Set
    End Property
    Public Property TuesdayStart() As Date?
        Get
            Return _timePeriods.Item(2).GetStartDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(2).SetStartDate(value, DayOfWeek.Tuesday)
        End Set
    End Property
    Public Property TuesdayStop() As Date?
        Get
            Return _timePeriods.Item(2).GetEndDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(2).SetEndDate(value, DayOfWeek.Tuesday)
        End Set
    End Property
    Public Property WednesdayStart() As Date?
        Get
            Return _timePeriods.Item(3).GetStartDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(3).SetStartDate(value, DayOfWeek.Wednesday)
        End Set
    End Property
    Public Property WednesdayStop() As Date?
        Get
            Return _timePeriods.Item(3).GetEndDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(3).SetEndDate(value, DayOfWeek.Wednesday)
        End Set
    End Property
    Public Property ThursdayStart() As Date?
        Get
            Return _timePeriods.Item(4).GetStartDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(4).SetStartDate(value, DayOfWeek.Thursday)
        End Set
    End Property
    Public Property ThursdayStop() As Date?
        Get
            Return _timePeriods.Item(4).GetEndDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(4).SetEndDate(value, DayOfWeek.Thursday)
        End Set
    End Property
    Public Property FridayStart() As Date?
        Get
            Return _timePeriods.Item(5).GetStartDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(5).SetStartDate(value, DayOfWeek.Friday)
        End Set
    End Property
    Public Property FridayStop() As Date?
        Get
            Return _timePeriods.Item(5).GetEndDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(5).SetEndDate(value, DayOfWeek.Friday)
        End Set
    End Property
    Public Property SaturdayStart() As Date?
        Get
            Return _timePeriods.Item(6).GetStartDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(6).SetStartDate(value, DayOfWeek.Saturday)
        End Set
    End Property
    Public Property SaturdayStop() As Date?
        Get
            Return _timePeriods.Item(6).GetEndDate()
        End Get
        Set(value As Date?)
            _timePeriods.Item(6).SetEndDate(value, DayOfWeek.Saturday)
        End Set
    End Property
    ''' <summary>
    ''' Holiday N reads and writes holiday period N-1, and the DayOfWeek argument follows that
    ''' index: holiday 1 passes Sunday (0), holiday 2 Monday (1), holiday 3 Tuesday (2).
    ''' </summary>
    Public Property Holiday1Start() As Date?
        Get
            Return _holidayTimePeriods.Item(0).GetStartDate()
        End Get
        Set(value As Date?)
            _holidayTimePeriods.Item(0).SetStartDate(value, DayOfWeek.Sunday)
        End Set
    End Property
    Public Property Holiday1Stop() As Date?
        Get
            Return _holidayTimePeriods.Item(0).GetEndDate()
        End Get
        Set(value As Date?)
            _holidayTimePeriods.Item(0).SetEndDate(value, DayOfWeek.Sunday)
        End Set
    End Property
    Public Property Holiday2Start() As Date?
        Get
            Return _holidayTimePeriods.Item(1).GetStartDate()
        End Get
        Set(value As Date?)
            _holidayTimePeriods.Item(1).SetStartDate(value, DayOfWeek.Monday)
        End Set
    End Property
    Public Property Holiday2Stop() As Date?
        Get
            Return _holidayTimePeriods.Item(1).GetEndDate()
        End Get
        Set(value As Date?)
            _holidayTimePeriods.Item(1).SetEndDate(value, DayOfWeek.Monday)
        End Set
    End Property
    Public Property Holiday3Start() As Date?
        Get
            Return _holidayTimePeriods.Item(2).GetStartDate()
        End Get
        Set(value As Date?)
            _holidayTimePeriods.Item(2).SetStartDate(value, DayOfWeek.Tuesday)
        End Set
    End Property
    Public Property Holiday3Stop() As Date?
        Get
            Return _holidayTimePeriods.Item(2).GetEndDate()
        End Get
        Set(value As Date?)
            _holidayTimePeriods.Item(2).SetEndDate(value, DayOfWeek.Tuesday)
        End Set
    End Property

    ''' <summary>
    ''' Capacity given to the holiday list; the Holiday1 to Holiday3 properties and column names
    ''' assume three holidays.
    ''' </summary>
    Const MaxHolidays As Integer = 3

    ''' <summary>
    ''' Adopts an existing row; the lists are built first because the property setters called from
    ''' InitializePropertiesFromRowData index into them.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As TimeZone)
        MyBase.New(row, parent)
        BuildPeriods()
        InitializePropertiesFromRowData()
    End Sub
    ''' <summary>
    ''' Creates a fresh row for the given time zone with default flags, then seeds every day and
    ''' holiday column from the newly built empty periods, so each Start and Stop column holds
    ''' whatever an empty period reports.
    ''' </summary>
    Protected Friend Sub New(parent As TimeZone)
        MyBase.New(DAL.Schedule.Create(), parent)
        _row("TimeZone_ID") = parent.ID
        _row("IsDefaultOffSchedule") = False
        _row("Deleted") = False
        ' The field is set alongside the column because the property setter is bypassed here.
        _isDefaultOffSchedule = False
        BuildPeriods()
        ' GetNames and GetValues return entries in the same order, so days(i) and dayValues(i)
        ' describe the same day, and the value is the list index; for example, Wednesday gives 3.
        Dim days As String() = [Enum].GetNames(GetType(DayOfWeek))
        Dim dayValues As Array = [Enum].GetValues(GetType(DayOfWeek))

        For i As Integer = 0 To days.Count - 1
            Dim dayName As String = days(i)
            Dim index As Integer = CInt(dayValues(i))
            _row(dayName & "Start") = _timePeriods(index).GetStartDate()
            _row(dayName & "Stop") = _timePeriods(index).GetEndDate()
        Next

        For i As Integer = 0 To _holidayTimePeriods.MaxTimePeriods - 1
            ' Column names are one-based: i = 0 writes Holiday1Start and Holiday1Stop.
            Dim startTimeName As String = String.Format("Holiday{0}Start", (i + 1).ToString())
            Dim stopTimeName As String = String.Format("Holiday{0}Stop", (i + 1).ToString())
            _row(startTimeName) = _holidayTimePeriods(i).GetStartDate()
            _row(stopTimeName) = _holidayTimePeriods(i).GetEndDate()
        Next
    End Sub

    ''' <summary>
    ''' Creates new list instances, so any list handed out earlier is no longer the one this object
    ''' edits; RejectChanges instead refills the existing lists.
    ''' </summary>
    Private Sub BuildPeriods()
        Dim dayValues As Array = [Enum].GetValues(GetType(DayOfWeek))
        _timePeriods = New ScheduleTimePeriodList(dayValues.Length)   'one time period per weekday
        _holidayTimePeriods = New ScheduleTimePeriodList(MaxHolidays)     ' set max number of holidays
        ' GetValues yields Sunday through Saturday in ascending value order, so the period for day
        ' d lands at index d.
        For Each startDayOfWeek As Object In dayValues
            _timePeriods.Add(New TimePeriod(startDayOfWeek, New TimeSpan(0, 0, 0), New TimeSpan(0, 0, 0)))
        Next
        ' Holiday periods are built from their index alone, unlike weekday periods, which get a
        ' day and zero spans.
        For i As Integer = 0 To _holidayTimePeriods.MaxTimePeriods - 1
            _holidayTimePeriods.Add(New TimePeriod(i))
        Next
    End Sub
    ''' <summary>
    ''' Each setter writes into the period at its own index, so the Monday-first order has no
    ''' effect; the flag is read last and assigned to the field so that loading does not write back
    ''' into the row.
    ''' </summary>
    Private Sub InitializePropertiesFromRowData()
        MondayStart = DirectCast(_row("MondayStart"), Date?)
        MondayStop = DirectCast(_row("MondayStop"), Date?)
        TuesdayStart = DirectCast(_row("TuesdayStart"), Date?)
        TuesdayStop = DirectCast(_row("TuesdayStop"), Date?)
        WednesdayStart = DirectCast(_row("WednesdayStart"), Date?)
        WednesdayStop = DirectCast(_row("WednesdayStop"), Date?)
        ThursdayStart = DirectCast(_row("ThursdayStart"), Date?)
        ThursdayStop = DirectCast(_row("ThursdayStop"), Date?)
        FridayStart = DirectCast(_row("FridayStart"), Date?)
        FridayStop = DirectCast(_row("FridayStop"), Date?)
        SaturdayStart = DirectCast(_row("SaturdayStart"), Date?)
        SaturdayStop = DirectCast(_row("SaturdayStop"), Date?)
        SundayStart = DirectCast(_row("SundayStart"), Date?)
        SundayStop = DirectCast(_row("SundayStop"), Date?)
        Holiday1Start = DirectCast(_row("Holiday1Start"), Date?)
        Holiday1Stop = DirectCast(_row("Holiday1Stop"), Date?)
        Holiday2Start = DirectCast(_row("Holiday2Start"), Date?)
        Holiday2Stop = DirectCast(_row("Holiday2Stop"), Date?)
        Holiday3Start = DirectCast(_row("Holiday3Start"), Date?)
        Holiday3Stop = DirectCast(_row("Holiday3Stop"), Date?)
        _isDefaultOffSchedule = CBool(_row("IsDefaultOffSchedule"))
    End Sub
    ''' <summary>
    ''' Stops at the first non-zero weekday period per TimePeriod.IsZero, and checks holidays only
    ''' if none was found; a schedule whose periods are all zero, or whose lists are empty, gives
    ''' False.
    ''' </summary>
    Public Shared Function ContainsATimePeriod(sch As Schedule) As Boolean
        Dim result As Boolean = False
        For Each period As TimePeriod In sch.TimePeriods
            If Not TimePeriod.IsZero(period) Then
                result = True
                Exit For
            End If
        Next
        If Not result Then
            For Each holidayPeriod As TimePeriod In sch.HolidayTimePeriods
                If Not TimePeriod.IsZero(holidayPeriod) Then
                    result = True
                    Exit For
                End If
            Next

        End If
        Return result
    End Function

    ''' <summary>
    ''' Writes the current day and holiday property values into their row columns before handing the
    ''' row to DAL.Schedule.Add.
    ''' </summary>
    Private Overloads Sub PreSave()
        _row("SundayStart") = SundayStart
        _row("SundayStop") = SundayStop
        _row("MondayStart") = MondayStart
        _row("MondayStop") = MondayStop
        _row("TuesdayStart") = TuesdayStart
        _row("TuesdayStop") = TuesdayStop
        _row("WednesdayStart") = WednesdayStart
        _row("WednesdayStop") = WednesdayStop
        _row("ThursdayStart") = ThursdayStart
        _row("ThursdayStop") = ThursdayStop
        _row("FridayStart") = FridayStart
        _row("FridayStop") = FridayStop
        _row("SaturdayStart") = SaturdayStart
        _row("SaturdayStop") = SaturdayStop

        _row("Holiday1Start") = Holiday1Start
        _row("Holiday1Stop") = Holiday1Stop
        _row("Holiday2Start") = Holiday2Start
        _row("Holiday2Stop") = Holiday2Stop
        _row("Holiday3Start") = Holiday3Start
        _row("Holiday3Stop") = Holiday3Stop
        DAL.Schedule.Add(_row)
    End Sub
    ''' <summary>
    ''' The Contains check keeps the row from being queued twice if this is called again with the
    ''' same list.
    ''' </summary>
    Friend Overloads Sub PreSave(rowsToSave As List(Of DataRow))
        PreSave()
        If Not rowsToSave.Contains(_row) Then
            rowsToSave.Add(_row)
        End If
    End Sub

    ''' <summary>
    ''' A Detached row belongs to no table, so it is left alone.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If _row.RowState <> DataRowState.Detached Then
            DAL.Schedule.Delete(_row)
        End If
    End Sub
    ''' <summary>
    ''' Queues the row only when Delete actually ran, so detached rows are not added; unlike PreSave
    ''' there is no duplicate check.
    ''' </summary>
    Friend Overloads Sub Delete(rowsToDelete As List(Of DataRow))
        If (_row.RowState <> DataRowState.Detached) Then
            Delete()
            rowsToDelete.Add(_row)
        End If
    End Sub
    ''' <summary>
    ''' A saved row, neither Detached nor Added, is marked through DAL.Schedule and queued. An Added
    ''' row that was never saved is undone with RejectChanges, which removes an Added row from its
    ''' table, and it is not queued. A Detached row is ignored.
    ''' </summary>
    Friend Sub MarkAsDeleted(rowsToDelete As List(Of DataRow))
        If (_row.RowState <> DataRowState.Detached) And (_row.RowState <> DataRowState.Added) Then
            DAL.Schedule.MarkAsDeleted(_row)
            rowsToDelete.Add(_row)
        ElseIf _row.RowState = DataRowState.Added Then
            _row.RejectChanges()
        End If
    End Sub
    ''' <summary>
    ''' Returns the expanded weekday spans for a regular schedule and an empty list for a
    ''' default-off one; GetDefaultOffTimePeriods mirrors this, so a schedule's spans come back from
    ''' exactly one of the pair.
    ''' </summary>
    Friend Function GetTimeZoneTimePeriods() As ScheduleTimePeriodList
        Dim siteTimePeriods As New ScheduleTimePeriodList
        If Not IsDefaultOffSchedule Then
            RetrieveTimePeriods(siteTimePeriods)
        End If
        Return siteTimePeriods
    End Function
    ''' <summary>
    ''' Returns the live holiday list itself, not a copy, so callers see later edits and
    ''' RejectChanges refills; a default-off schedule gets a new empty list.
    ''' </summary>
    Friend Function GetTimeZoneHolidayTimePeriods() As ScheduleTimePeriodList
        If IsDefaultOffSchedule Then
            Return New ScheduleTimePeriodList
        Else
            Return _holidayTimePeriods
        End If
    End Function
    Friend Function GetDefaultOffTimePeriods() As ScheduleTimePeriodList
        Dim defaultTimePeriods As New ScheduleTimePeriodList
        If IsDefaultOffSchedule Then
            RetrieveTimePeriods(defaultTimePeriods)
        End If
        Return defaultTimePeriods
    End Function
    Friend Function GetDefaultOffHolidayTimePeriods() As ScheduleTimePeriodList
        If IsDefaultOffSchedule Then
            Return _holidayTimePeriods
        Else
            Return New ScheduleTimePeriodList
        End If
    End Function
    ''' <summary>
    ''' Appends to the caller's list, reading the Start and Stop columns from the row, and builds
    ''' spans whose Days part is the day index (Sunday 0), so Monday 08:00 becomes 1.08:00:00. A
    ''' time of exactly midnight counts as unset.
    ''' </summary>
    Private Sub RetrieveTimePeriods(scheduleTimePeriods As ScheduleTimePeriodList)
        Dim dayEndDateList = New List(Of Date)()
        Dim daysOfWeek As String() = [Enum].GetNames(GetType(DayOfWeek))
        Dim endDateOfWeekForNewlyCreatedTimePeriod As TimeSpan

        ' The first pass handles days with a non-zero start, and dayEndDateList records each Stop
        ' date used as an end so the second pass skips it.
        For dayIndex As Integer = 0 To daysOfWeek.Length - 1
            Dim weekday As String = daysOfWeek(dayIndex)
            Dim startKey As String = weekday + "Start"
            Dim stopKey As String = weekday + "Stop"
            Dim startDate As Date = CDate(_row(startKey))
            Dim endDate As Date = CDate(_row(stopKey))
            Dim timePeriodStart As New TimeSpan(dayIndex, startDate.Hour, startDate.Minute, startDate.Second)
            Dim timePeriodEnd As New TimeSpan(dayIndex, endDate.Hour, endDate.Minute, endDate.Second)
            ' Both times set, e.g. Tuesday 09:00 to 17:00, gives a span from 2.09:00:00 to
            ' 2.17:00:00.
            If (timePeriodStart.Hours <> 0 Or timePeriodStart.Minutes <> 0 Or timePeriodStart.Seconds <> 0) And (timePeriodEnd.Hours <> 0 Or timePeriodEnd.Minutes <> 0 Or timePeriodEnd.Seconds <> 0) Then
                'both start and end dates are set
                scheduleTimePeriods.Add(New TimePeriod(dayIndex))
                scheduleTimePeriods(scheduleTimePeriods.Count - 1).StartTime = timePeriodStart
                scheduleTimePeriods(scheduleTimePeriods.Count - 1).EndTime = timePeriodEnd
                dayEndDateList.Add(endDate)
            ElseIf (timePeriodStart.Hours <> 0 Or timePeriodStart.Minutes <> 0 Or timePeriodStart.Seconds <> 0) And (timePeriodEnd.Hours = 0 And timePeriodEnd.Minutes = 0 And timePeriodEnd.Seconds = 0) Then
                Dim isEndDateNull As Boolean = True
                Dim nextDayIndex As Integer = If((dayIndex + 1) < daysOfWeek.Length, (dayIndex + 1), 0)
                'need to look for the end date in one of the other days starting with tomorrow
                scheduleTimePeriods.Add(New TimePeriod(dayIndex))
                scheduleTimePeriods(scheduleTimePeriods.Count - 1).StartTime = timePeriodStart
                'find the first day that:
                '   has both start and end times set to zero
                '      -or-
                '   has a valid start time
                While nextDayIndex <> dayIndex
                    ' Whatever the names suggest, this variable holds the next day's Start column
                    ' and the following one holds its Stop column.
                    Dim endTimeSpanOfNextDay As Date = CDate(_row(daysOfWeek(nextDayIndex).ToString() + "Start"))
                    Dim startTimeSpanOfNextDay As Date = CDate(_row(daysOfWeek(nextDayIndex).ToString() + "Stop"))
                    Dim nextDayStartTime As New TimeSpan(nextDayIndex, endTimeSpanOfNextDay.Hour, endTimeSpanOfNextDay.Minute, endTimeSpanOfNextDay.Second)
                    Dim nextDayEndTime As New TimeSpan(nextDayIndex, startTimeSpanOfNextDay.Hour, startTimeSpanOfNextDay.Minute, startTimeSpanOfNextDay.Second)
                    ' A following day with its own start ends the search with no end found, so a
                    ' span is not carried past another day's start.
                    If (nextDayStartTime.Hours <> 0 Or nextDayStartTime.Minutes <> 0 Or nextDayStartTime.Seconds <> 0) Then
                        Exit While
                    End If
                    ' Example: Friday start 22:00 with Friday stop at midnight, then Saturday
                    ' start at midnight and stop 06:00, gives 5.22:00:00 to 6.06:00:00; Saturday's
                    ' Stop is recorded so the second pass skips it.
                    If (nextDayEndTime.Hours <> 0 Or nextDayEndTime.Minutes <> 0 Or nextDayEndTime.Seconds <> 0) Then
                        'A valid end date was found
                        scheduleTimePeriods(scheduleTimePeriods.Count - 1).EndTime = nextDayEndTime
                        dayEndDateList.Add(startTimeSpanOfNextDay)
                        isEndDateNull = False
                        Exit While
                    End If
                    ' Advances circularly, and the loop ends on returning to the starting day
                    ' after the other six have been checked.
                    nextDayIndex = If((nextDayIndex < (daysOfWeek.Length - 1)), (nextDayIndex + 1), 0)
                End While
                If isEndDateNull Then
                    'No valid end date was found (all days had both end and start times set to zero)
                    'an end date needs to be set at the beginning of tomorrow
                    endDateOfWeekForNewlyCreatedTimePeriod = If(dayIndex <= 6, timePeriodEnd.Add(New TimeSpan(1, 0, 0, 0, 0)), New TimeSpan(0, 0, 0, 0, 0))
                    scheduleTimePeriods(scheduleTimePeriods.Count - 1).EndTime = endDateOfWeekForNewlyCreatedTimePeriod
                End If
            End If
        Next
        ' In the second pass, each day whose Stop date was not used above gets a span from its own
        ' midnight to its stop time; e.g., an unclaimed Monday stop of 06:00 gives 1.00:00:00 to
        ' 1.06:00:00, while a Stop of midnight gives a span starting and ending at that midnight.
        For dayIndex As Integer = 0 To daysOfWeek.Length - 1
            Dim endTimeSpanOfTheDay As Date = CDate(_row(daysOfWeek(dayIndex).ToString() + "Stop"))
            ' Contains compares whole Date values, so a day is skipped when its Stop equals any
            ' recorded end, not only one recorded for that day.
            If Not dayEndDateList.Contains(endTimeSpanOfTheDay) Then
                scheduleTimePeriods.Add(New TimePeriod(dayIndex))
                scheduleTimePeriods(scheduleTimePeriods.Count - 1).StartTime = New TimeSpan(dayIndex, 0, 0, 0)
                scheduleTimePeriods(scheduleTimePeriods.Count - 1).EndTime = New TimeSpan(dayIndex, endTimeSpanOfTheDay.Hour, endTimeSpanOfTheDay.Minute, endTimeSpanOfTheDay.Second)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Copies each writable column from the other row, leaving read-only columns as they are, then
    ''' sets the period objects from the other schedule's properties, which read its period lists
    ''' rather than its row.
    ''' </summary>
    Friend Sub CopyFrom(otherSchedule As Schedule)
        Dim row As DataRow = otherSchedule._row
        For Each column As DataColumn In _row.Table.Columns
            If Not column.ReadOnly Then
                _row(column) = row(column)
            End If
        Next
        _timePeriods(0).SetStartDate(otherSchedule.SundayStart, DayOfWeek.Sunday)
        _timePeriods(0).SetEndDate(otherSchedule.SundayStop, DayOfWeek.Sunday)
        _timePeriods(1).SetStartDate(otherSchedule.MondayStart, DayOfWeek.Monday)
        _timePeriods(1).SetEndDate(otherSchedule.MondayStop, DayOfWeek.Monday)
        _timePeriods(2).SetStartDate(otherSchedule.TuesdayStart, DayOfWeek.Tuesday)
        _timePeriods(2).SetEndDate(otherSchedule.TuesdayStop, DayOfWeek.Tuesday)
        _timePeriods(3).SetStartDate(otherSchedule.WednesdayStart, DayOfWeek.Wednesday)
        _timePeriods(3).SetEndDate(otherSchedule.WednesdayStop, DayOfWeek.Wednesday)
        _timePeriods(4).SetStartDate(otherSchedule.ThursdayStart, DayOfWeek.Thursday)
        _timePeriods(4).SetEndDate(otherSchedule.ThursdayStop, DayOfWeek.Thursday)
        _timePeriods(5).SetStartDate(otherSchedule.FridayStart, DayOfWeek.Friday)
        _timePeriods(5).SetEndDate(otherSchedule.FridayStop, DayOfWeek.Friday)
        _timePeriods(6).SetStartDate(otherSchedule.SaturdayStart, DayOfWeek.Saturday)
        _timePeriods(6).SetEndDate(otherSchedule.SaturdayStop, DayOfWeek.Saturday)

        'Holiday start and end dates
        _holidayTimePeriods(0).SetStartDate(otherSchedule.Holiday1Start, DayOfWeek.Sunday)
        _holidayTimePeriods(0).SetEndDate(otherSchedule.Holiday1Stop, DayOfWeek.Sunday)
        _holidayTimePeriods(1).SetStartDate(otherSchedule.Holiday2Start, DayOfWeek.Monday)
        _holidayTimePeriods(1).SetEndDate(otherSchedule.Holiday2Stop, DayOfWeek.Monday)
        _holidayTimePeriods(2).SetStartDate(otherSchedule.Holiday3Start, DayOfWeek.Tuesday)
        _holidayTimePeriods(2).SetEndDate(otherSchedule.Holiday3Stop, DayOfWeek.Tuesday)
        ' Goes through the setter so both the field and the row column take the other schedule's
        ' flag.
        IsDefaultOffSchedule = otherSchedule._isDefaultOffSchedule
    End Sub
    ''' <summary>
    ''' When the incoming row has this schedule's ID, the current row is removed from its table
    ''' before _row switches to the incoming one; after the assignment _row no longer refers to the
    ''' old row, so the order matters.
    ''' </summary>
    Private Sub ModifiedScheduleDeleted(row As DataRow)
        If Object.Equals(row("ID"), ID) Then
            _row.Table.Rows.Remove(_row)
            _row = row
        End If
    End Sub
    ''' <summary>
    ''' After the base call, the existing list instances are cleared and refilled rather than
    ''' replaced, so references handed out earlier stay current; the properties are then reloaded
    ''' from the row.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        _timePeriods.Clear()
        _holidayTimePeriods.Clear()
        Dim dayValues As Array = [Enum].GetValues(GetType(DayOfWeek))
        For Each startDayOfWeek As Object In dayValues
            _timePeriods.Add(New TimePeriod(startDayOfWeek, New TimeSpan(0, 0, 0), New TimeSpan(0, 0, 0)))
        Next
        For i As Integer = 0 To _holidayTimePeriods.MaxTimePeriods - 1
            _holidayTimePeriods.Add(New TimePeriod(i))
        Next
        InitializePropertiesFromRowData()
    End Sub

#Region "DataMember properties"


#Region "DataMember string properties"
    ''' <summary>
    ''' Serializes only the time-of-day part in TimeSpan format, such as 08:30:00; the Order values
    ''' put Monday first and Sunday after Saturday, with the holidays last.
    ''' </summary>
    <DataMember(Name:="MondayStart", Order:=0)> Private Property DataMemberMondayStart() As String
        Get
            Return MondayStart.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="MondayStop", Order:=1)> Private Property DataMemberMondayStop() As String
        Get
            Return MondayStop.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="TuesdayStart", Order:=2)> Private Property DataMemberTuesdayStart() As String
        Get
            Return TuesdayStart.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="TuesdayStop", Order:=3)> Private Property DataMemberTuesdayStop() As String
        Get
            Return TuesdayStop.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="WednesdayStart", Order:=4)> Private Property DataMemberWednesdayStart() As String
        Get
            Return WednesdayStart.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="WednesdayStop", Order:=5)> Private Property DataMemberWednesdayStop() As String
        Get
            Return WednesdayStop.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="ThursdayStart", Order:=6)> Private Property DataMemberThursdayStart() As String
        Get
            Return ThursdayStart.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="ThursdayStop", Order:=7)> Private Property DataMemberThursdayStop() As String
        Get
            Return ThursdayStop.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="FridayStart", Order:=8)> Private Property DataMemberFridayStart() As String
        Get
            Return FridayStart.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="FridayStop", Order:=9)> Private Property DataMemberFridayStop() As String
        Get
            Return FridayStop.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="SaturdayStart", Order:=10)> Private Property DataMemberSaturdayStart() As String
        Get
            Return SaturdayStart.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="SaturdayStop", Order:=11)> Private Property DataMemberSaturdayStop() As String
        Get
            Return SaturdayStop.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="SundayStart", Order:=12)> Private Property DataMemberSundayStart() As String
        Get
            Return SundayStart.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="SundayStop", Order:=13)> Private Property DataMemberSundayStop() As String
        Get
            Return SundayStop.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="Holiday1Start", Order:=14)> Private Property DataMemberHoliday1Start() As String
        Get
            Return Holiday1Start.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="Holiday1Stop", Order:=15)> Private Property DataMemberHoliday1Stop() As String
        Get
            Return Holiday1Stop.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="Holiday2Start", Order:=16)> Private Property DataMemberHoliday2Start() As String
        Get
            Return Holiday2Start.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="Holiday2Stop", Order:=17)> Private Property DataMemberHoliday2Stop() As String
        Get
            Return Holiday2Stop.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="Holiday3Start", Order:=18)> Private Property DataMemberHoliday3Start() As String
        Get
            Return Holiday3Start.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
    <DataMember(Name:="Holiday3Stop", Order:=19)> Private Property DataMemberHoliday3Stop() As String
        Get
            Return Holiday3Stop.Value.TimeOfDay.ToString()
        End Get
        Set( value As String)
        End Set
    End Property
#End Region


#End Region

End Class
