' Models a weekly time-zone slot as a scheduler appointment. It maps a TimePeriod's
' weekday-and-time start and end onto real dates in the current week and keeps the two in step.
' Setting TimePeriod fills Start, End and the cached start and end fields, while the StartTime,
' EndTime, StartDay and EndDay setters each change only the time part or only the date part.
' BasePropertyChanged writes Start and End changes back into the TimePeriod unless FreezeTimes is
' set, and rebuilds Subject after every other property change.
Imports Telerik.Windows.Controls.ScheduleView
Partial Class TimeZoneAppointment
    Inherits Appointment
    Implements IEquatable(Of Valvivio.TimeZoneAppointment)

    Private _timePeriod As TimePeriod
    Private _number As Integer
    Private _description As String
    Private _startTime As DateTime
    Private _endTime As DateTime
    Private _startDay As DateTime
    Private _endDay As DateTime
    Private _isHolidayTimeZoneAppointment As Boolean
    Private _FreezeTimes As Boolean
    Private _EditSeries As Boolean

    Private _ValvivioTimeZone As TimeZone

    ''' <summary>
    ''' Used to decide whether it is a time zone or holiday time zone (the latter then displayed on the front page)
    ''' </summary>
    Public Property IsHolidayTimeZoneAppointment() As Boolean
        Get
            Return _isHolidayTimeZoneAppointment
        End Get
        Set(ByVal value As Boolean)
            _isHolidayTimeZoneAppointment = value
            ' Subject is built from the Start and End already set. The holiday form gives e.g.
            ' "08:00 - 17:00"; the other gives e.g. "Monday: 22:00 - Tuesday: 06:00", naming the
            ' end weekday only when the day of month differs.
            If _isHolidayTimeZoneAppointment Then
                Subject = String.Format("{0} - {1}", Start.ToString("HH:mm"), [End].ToString("HH:mm"))
            Else
                Subject = String.Format("{0}: {1} - {2}{3}", Start.ToString("dddd"), Start.ToString("HH:mm"), If(Start.Day = [End].Day, "", String.Format("{0}: ", [End].ToString("dddd"))), [End].ToString("HH:mm"))
            End If

        End Set
    End Property

    ''' <summary>
    ''' While True, BasePropertyChanged does not write Start or End changes back into the
    ''' TimePeriod.
    ''' </summary>
    Public Property FreezeTimes As Boolean
        Get
            Return _FreezeTimes
        End Get
        Set(value As Boolean)
            _FreezeTimes = value
        End Set
    End Property

    Public Property EditSeries As Boolean
        Get
            Return _EditSeries
        End Get
        Set(value As Boolean)
            _EditSeries = value
        End Set
    End Property

    Public ReadOnly Property StartString() As String
        Get
            Return Start.ToString("dddd HH:mm:ss")
        End Get
    End Property

    Public ReadOnly Property EndString() As String
        Get
            Return [End].ToString("dddd HH:mm:ss")
        End Get
    End Property

    Public Property TimePeriod() As TimePeriod
        Get
            Return _timePeriod
        End Get
        Set(ByVal value As TimePeriod)

            ' Check parameters
            _timePeriod = value
            ' A Nothing period is stored but leaves Start, End and Subject unchanged.
            If _timePeriod IsNot Nothing Then

                ' Create start and end times on the current week
                ' This is necessary because the week date is arbitrary
                Dim periodEnd As DateTime = Now
                ' This local holds the period's start. It is moved onto the
                ' matching weekday of the current week. Example: if Now is Wednesday (3) and the
                ' period starts Monday (1), it adds 1 - 3 = -2 days.
                Dim periodStart As New DateTime(Now.Year, Now.Month, Now.Day, _timePeriod.StartTime.Hours, _timePeriod.StartTime.Minutes, _timePeriod.StartTime.Seconds)
                If Now.DayOfWeek <> _timePeriod.Day Then
                    periodStart = periodStart.AddDays(CInt(_timePeriod.Day) - CInt(Now.DayOfWeek))
                End If
                ' The end is built like the start: today's date with the period's end time, then
                ' shifted to the period's end weekday.
                periodEnd = New DateTime(Now.Year, Now.Month, periodEnd.Day, _timePeriod.EndTime.Hours, _timePeriod.EndTime.Minutes, _timePeriod.EndTime.Seconds)
                If Now.DayOfWeek <> TimePeriod.EndDay Then
                    periodEnd = periodEnd.AddDays(CInt(TimePeriod.EndDay) - CInt(Now.DayOfWeek))
                End If
                ' Check if we need to change the week by a day to match the specified day
                If _timePeriod.Day > TimePeriod.EndDay Or _timePeriod.Day = TimePeriod.EndDay And _timePeriod.StartTime > _timePeriod.EndTime Then
                    periodStart = periodStart.AddDays(-7)
                End If

                ' Set start and end time

                Dim tmp As Boolean = FreezeTimes
                FreezeTimes = True

                MyBase.Start = periodStart
                MyBase.End = periodEnd


                ' The caches are set directly so the four day and time getters return these
                ' values.
                _startTime = periodStart
                _endTime = periodEnd
                _startDay = periodStart
                _endDay = periodEnd
                FreezeTimes = tmp

                If IsHolidayTimeZoneAppointment Then
                    Subject = Start.ToString("HH:mm") & " - " & [End].ToString("HH:mm")
                Else
                    Subject = String.Format("{0}: {1} - {2}{3}", Start.ToString("dddd"), Start.ToString("HH:mm"), If(Start.Day = [End].Day, "", String.Format("{0}: ", [End].ToString("dddd"))), [End].ToString("HH:mm"))
                End If
            End If

        End Set
    End Property

    Public Property ValvivioTimeZone() As TimeZone
        Get
            Return _ValvivioTimeZone
        End Get
        Set(ByVal value As TimeZone)
            _ValvivioTimeZone = value
        End Set
    End Property

    Public ReadOnly Property StartDateSelectionOptions() As ObjectModel.ObservableCollection(Of DateTime)
        Get
            If Me.TimePeriod Is Nothing Then
                ' With no period, one is derived from Start and End, storing the weekday in the
                ' TimeSpan's Days. Assigning it runs the TimePeriod setter, which moves Start and
                ' End onto the current week.
                Dim s_timespan As TimeSpan = New TimeSpan(Start.DayOfWeek, Start.Hour, Start.Minute, Start.Second)
                Dim e_timespan As TimeSpan = New TimeSpan([End].DayOfWeek, [End].Hour, [End].Minute, [End].Second)

                Me.TimePeriod = New TimePeriod(CType(s_timespan.Days, DayOfWeek), s_timespan, e_timespan, CType(e_timespan.Days, DayOfWeek))
            End If
            Dim [set] As New SortedSet(Of DateTime)
            ' Produces seven dates at Start's time, one for each day of Start's Sunday-to-Saturday
            ' week. For example, Wednesday the 10th at 09:00 gives Sunday the 7th through Saturday
            ' the 13th.
            For Each day As DayOfWeek In System.Enum.GetValues(GetType(DayOfWeek))
                Dim d As New DateTime(Start.Year, Start.Month, Start.Day, Start.Hour, Start.Minute, Start.Second)
                d = d.AddDays((CInt(day) - CInt(Start.DayOfWeek)))
                [set].Add(d)
            Next
            Return New ObjectModel.ObservableCollection(Of DateTime)([set].ToArray)
        End Get
    End Property

    Public ReadOnly Property EndDateSelectionOptions() As ObjectModel.ObservableCollection(Of DateTime)
        Get
            If Me.TimePeriod Is Nothing Then
                Dim s_timespan As TimeSpan = New TimeSpan(Start.DayOfWeek, Start.Hour, Start.Minute, Start.Second)
                Dim e_timespan As TimeSpan = New TimeSpan([End].DayOfWeek, [End].Hour, [End].Minute, [End].Second)

                Me.TimePeriod = New TimePeriod(CType(s_timespan.Days, DayOfWeek), s_timespan, e_timespan, CType(e_timespan.Days, DayOfWeek))
            End If

            Dim [set] As New SortedSet(Of DateTime)
            For Each day As DayOfWeek In System.Enum.GetValues(GetType(DayOfWeek))
                Dim d As New DateTime([End].Year, [End].Month, [End].Day, [End].Hour, [End].Minute, [End].Second)
                d = d.AddDays((CInt(day) - CInt([End].DayOfWeek)))
                [set].Add(d)
            Next
            Return New ObjectModel.ObservableCollection(Of DateTime)([set].ToArray)
        End Get
    End Property

    Public Overloads Property StartTime() As DateTime
        Get
            Dim compValue As New DateTime(1000, 1, 1)
            ' A cached time of exactly midnight counts as unset and is refreshed from Start, so a
            ' genuine midnight start always reads back as Start.
            If _startTime.TimeOfDay = compValue.TimeOfDay And Start <> compValue.Date Then
                _startTime = Start
            End If
            Return _startTime
        End Get
        Set(ByVal Value As DateTime)
            ' Keeps Start's date and milliseconds and takes only the hours, minutes and seconds
            ' from Value. For example, Start Monday 08:15:00 with Value 17:30:00 gives Monday
            ' 17:30:00.
            Dim t As New DateTime(Start.Ticks)
            t = t.AddHours(Start.Hour * -1)
            t = t.AddHours(Value.Hour)
            t = t.AddMinutes(Start.Minute * -1)
            t = t.AddMinutes(Value.Minute)
            t = t.AddSeconds(Start.Second * -1)
            t = t.AddSeconds(Value.Second)

            _startDay = t
            _startTime = t
            Me.Start = t
        End Set
    End Property

    Public Overloads Property EndTime() As DateTime
        Get
            Dim compValue As New DateTime(1000, 1, 1)
            If _endTime.TimeOfDay = compValue.TimeOfDay And [End].Date <> compValue.Date Then
                _endTime = [End]
            End If
            Return _endTime
        End Get
        Set(ByVal Value As DateTime)
            ' Mirrors the StartTime setter on End: the date is kept and only the time of day comes
            ' from Value.
            Dim t As New DateTime([End].Ticks)
            t = t.AddHours([End].Hour * -1)
            t = t.AddHours(Value.Hour)
            t = t.AddMinutes([End].Minute * -1)
            t = t.AddMinutes(Value.Minute)
            t = t.AddSeconds([End].Second * -1)
            t = t.AddSeconds(Value.Second)

            _endDay = t
            _endTime = t
            Me.End = t
        End Set
    End Property

    Public Property StartDay() As DateTime
        Get
            Dim compValue As New DateTime(1000, 1, 1)
            ' Here only a cached value equal to 1 January 1000 at midnight counts as unset,
            ' whereas StartTime checks only the time of day.
            If _startDay = compValue And Start <> compValue.Date Then
                _startDay = Start
            End If
            Return _startDay
        End Get
        Set(ByVal Value As DateTime)
            ' Takes only Value's date and adds the current StartTime's time. For example, any time
            ' on Thursday with StartTime 08:15 gives Thursday 08:15.
            Dim t As DateTime = Value.Date
            t = t.AddHours(StartTime.Hour)
            t = t.AddMinutes(StartTime.Minute)
            t = t.AddSeconds(StartTime.Second)
            _startDay = t
            _startTime = t
            Me.Start = t
        End Set
    End Property

    Public Property EndDay() As DateTime
        Get
            Dim compValue As New DateTime(1000, 1, 1)
            If _endDay = compValue And [End].Date <> compValue.Date Then
                _endDay = [End]
            End If
            Return _endDay
        End Get
        Set(ByVal Value As DateTime)
            Dim t As DateTime = Value.Date
            t = t.AddHours(EndTime.Hour)
            t = t.AddMinutes(EndTime.Minute)
            t = t.AddSeconds(EndTime.Second)
            _endDay = t
            _endTime = t
            Me.End = t
        End Set
    End Property


    Public ReadOnly Property TimePeriodHasEndPoints() As Boolean
        Get
            Dim hasEndPoints As Boolean = True
            ' False when either the start or the end time is exactly 00:00:00.
            If (StartTime.Hour = 0 And StartTime.Minute = 0 And StartTime.Second = 0) Or
                (EndTime.Hour = 0 And EndTime.Minute = 0 And EndTime.Second = 0) Then
                hasEndPoints = False
            End If

            Return hasEndPoints
        End Get
    End Property

    Public ReadOnly Property TimePeriodHasNoEndPoint() As Boolean
        Get
            Dim hasEndPoint As Boolean = True
            ' Returns True when the end time is not exactly 00:00:00, and False when it is.
            If (EndTime.Hour = 0 And EndTime.Minute = 0 And EndTime.Second = 0) Then
                hasEndPoint = False
            End If

            Return hasEndPoint
        End Get
    End Property
    Public ReadOnly Property TimePeriodHasNoStartPoint() As Boolean
        Get
            Dim hasStartPoint As Boolean = True
            ' Returns True when the start time is not exactly 00:00:00, and False when it is.
            If (StartTime.Hour = 0 And StartTime.Minute = 0 And StartTime.Second = 0) Then
                hasStartPoint = False
            End If

            Return hasStartPoint
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal tp As TimePeriod, Optional ByVal isHolidayTP As Boolean = False)
        Me.New()
        ' TimePeriod is set first because the IsHolidayTimeZoneAppointment setter builds Subject
        ' from the Start and End the period produces.
        If tp IsNot Nothing Then
            Me.TimePeriod = tp

            'Can't include subject as have to re-write in TimeZone as it contains the holiday name
        End If

        IsHolidayTimeZoneAppointment = isHolidayTP
    End Sub

    Public Sub New(ByVal tp As TimePeriod, timeZone As TimeZone, Optional ByVal isHolidayTP As Boolean = False)

        Me.New(tp, isHolidayTP)
        ValvivioTimeZone = timeZone

        IsHolidayTimeZoneAppointment = isHolidayTP
    End Sub

    Public Overrides Function Copy() As IAppointment
        Dim cp As New TimeZoneAppointment()
        cp.CopyFrom(Me)
        Return cp
    End Function

    Public Overrides Sub CopyFrom(ByVal other As IAppointment)
        MyBase.CopyFrom(other)
        ' CType throws InvalidCastException when other is not a TimeZoneAppointment.
        Dim o As TimeZoneAppointment = CType(other, TimeZoneAppointment)
        IsHolidayTimeZoneAppointment = o.IsHolidayTimeZoneAppointment
        ' FreezeTimes is set and stays True on this instance, so later Start and End changes are
        ' not written back into the TimePeriod.
        FreezeTimes = True

        ' The source's period object is shared. Its setter moves Start and End onto the current
        ' week, so the next lines restore the source's exact dates and refresh the caches.
        TimePeriod = o.TimePeriod
        Start = other.Start
        [End] = other.End
        EndTime = other.End
        StartTime = other.Start
    End Sub

    Public Sub Delete()
        ' TimePeriod must be set first; otherwise this throws NullReferenceException.
        _timePeriod.Delete()
    End Sub

    Private Sub BasePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

        If Not FreezeTimes AndAlso Me.TimePeriod IsNot Nothing Then
            If e.PropertyName = "Start" Then
                ' The weekday goes into the TimeSpan's Days, so Tuesday 09:30:00 becomes
                ' 2.09:30:00. The period's Day and EndDay are not changed here.
                Dim start_timespan As New TimeSpan(Start.DayOfWeek, Me.Start.Hour, Me.Start.Minute, Me.Start.Second)
                _timePeriod.StartTime = start_timespan
                OnPropertyChanged("TimePeriodHasEndPoints")
            ElseIf e.PropertyName = "End" Then
                Dim end_timespan As New TimeSpan([End].DayOfWeek, Me.End.Hour, Me.End.Minute, Me.End.Second)
                _timePeriod.EndTime = end_timespan
                OnPropertyChanged("TimePeriodHasEndPoints")
            End If
        End If

        ' Subject changes are excluded because setting Subject below would otherwise feed back
        ' into this handler.
        If e.PropertyName <> "Subject" Then
            If IsHolidayTimeZoneAppointment Then

                ' Weekdays are numbered from 1 here, so Tuesday 09:00 to 17:00 gives "Holiday Type
                ' 3 09:00 - 17:00".
                Subject = String.Format("{0} {1} {2} - {3}", "Holiday Type", CInt(Start.DayOfWeek) + 1, Start.ToString("HH:mm"), [End].ToString("HH:mm"))

            Else

                Subject = String.Format("{0}: {1} - {2}{3}", Start.ToString("dddd"), Start.ToString("HH:mm"), If(Start.Day = [End].Day, "", String.Format("{0}: ", [End].ToString("dddd"))), [End].ToString("HH:mm"))

            End If
        End If

    End Sub

    Overloads Function Equals(other As TimeZoneAppointment) As Boolean Implements IEquatable(Of TimeZoneAppointment).Equals

        If other Is Nothing Then
            Return MyBase.Equals(other)
        End If

        ' Counts as equal only when both the start and the end match.
        Return StartTime = other.StartTime AndAlso EndTime = other.EndTime

    End Function

    Overloads Function Equals(other As Object) As Boolean

        If other Is Nothing Then
            Return MyBase.Equals(other)
        End If

        If TypeOf other IsNot TimeZoneAppointment AndAlso TypeOf other IsNot TimePeriod Then
            Return False
        End If

        If TypeOf other Is TimePeriod Then

            ' Seconds are dropped, and a match on either the start or the end is enough. For
            ' example, Monday 08:00:30 matches a period whose StartTime is 1.08:00:00, whatever
            ' its end.
            Dim s_timespan As TimeSpan = New TimeSpan(StartTime.DayOfWeek, StartTime.Hour, StartTime.Minute, 0)
            Dim e_timespan As TimeSpan = New TimeSpan([EndTime].DayOfWeek, [EndTime].Hour, [EndTime].Minute, 0)

            Return s_timespan = CType(other, TimePeriod).StartTime Or e_timespan = CType(other, TimePeriod).EndTime

        End If

        If TypeOf other Is TimeZoneAppointment Then
            ' other is typed Object, so StartTime and EndTime are resolved by late binding.
            Return StartTime = other.StartTime AndAlso EndTime = other.EndTime
        End If

    End Function

End Class
