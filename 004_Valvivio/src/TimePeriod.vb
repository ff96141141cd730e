Imports System.Runtime.Serialization

''' <summary>
''' One span of the week in a time zone. StartTime and EndTime carry the day in their Days part
''' (Sunday 0 to Saturday 6, as in DayOfWeek) and the time of day in the rest, so Monday 08:30 is
''' 1.08:30:00 and periods sort through the week by StartTime. Day and EndDay name the days the
''' period starts and ends on. Holiday periods use the same form with the 0-based holiday number in
''' place of the day. Two periods are equal when their days and times are.
''' </summary>
<DataContract(Name:="TimePeriod")> _
Public Class TimePeriod

#Region "Fields"

    ''' <summary>
    ''' The Sunday of the week the Schedule columns are stored in. With it Monday falls on
    ''' 1 January 1900, so a stored date's day of week is the period's day.
    ''' </summary>
    Private Shared ReadOnly ReferenceSunday As New Date(1899, 12, 31)

    Private _day As DayOfWeek
    Private _endDay As DayOfWeek
    Private _startTime As TimeSpan
    Private _endTime As TimeSpan

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised by ResetTimePeriod: the time zone holding this period replaces it with NewValue.
    ''' </summary>
    Public Event TimePeriodReset As EventHandler(Of TTimePeriodResetEventArgs)

    ''' <summary>
    ''' Raised by Delete, for the owner of the period to take it out.
    ''' </summary>
    Public Event Deleting As EventHandler

#End Region

#Region "Constructors"

    ''' <summary>
    ''' An empty period on Sunday.
    ''' </summary>
    Public Sub New()
        Me.New(DayOfWeek.Sunday)
    End Sub

    ''' <summary>
    ''' An empty period at midnight at the start of day.
    ''' </summary>
    Public Sub New(ByVal day As DayOfWeek)
        Me.New(day, New TimeSpan(CInt(day), 0, 0, 0), New TimeSpan(CInt(day), 0, 0, 0), day)
    End Sub

    ''' <summary>
    ''' A period that ends on the day it starts.
    ''' </summary>
    Public Sub New(ByVal day As DayOfWeek, ByVal startTime As TimeSpan, ByVal endTime As TimeSpan)
        Me.New(day, startTime, endTime, day)
    End Sub

    ''' <summary>
    ''' The days are taken as given, whatever the Days parts of the times say.
    ''' </summary>
    Public Sub New(ByVal day As DayOfWeek, ByVal startTime As TimeSpan, ByVal endTime As TimeSpan, ByVal endDay As DayOfWeek)
        _day = day
        _startTime = startTime
        _endTime = endTime
        _endDay = endDay
    End Sub

#End Region

#Region "Properties"

    <DataMember(Name:="Day", Order:=0)> _
    Public Property Day() As DayOfWeek
        Get
            Return _day
        End Get
        Set(ByVal value As DayOfWeek)
            _day = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the start also moves Day to the day in its Days part.
    ''' </summary>
    <DataMember(Name:="StartTime", Order:=1)> _
    Public Property StartTime() As TimeSpan
        Get
            Return _startTime
        End Get
        Set(ByVal value As TimeSpan)
            _startTime = value
            _day = CType(value.Days Mod 7, DayOfWeek)
        End Set
    End Property

    ''' <summary>
    ''' Setting the end also moves EndDay to the day in its Days part; an end at 7.00:00, midnight
    ''' after Saturday, ends on Sunday.
    ''' </summary>
    <DataMember(Name:="EndTime", Order:=2)> _
    Public Property EndTime() As TimeSpan
        Get
            Return _endTime
        End Get
        Set(ByVal value As TimeSpan)
            _endTime = value
            _endDay = CType(value.Days Mod 7, DayOfWeek)
        End Set
    End Property

    <DataMember(Name:="EndDay", Order:=3)> _
    Public Property EndDay() As DayOfWeek
        Get
            Return _endDay
        End Get
        Set(ByVal value As DayOfWeek)
            _endDay = value
        End Set
    End Property

    ''' <summary>
    ''' True when the period runs from late in the week past Saturday midnight into the next week:
    ''' it ends on an earlier day than it starts, or on its own day before its start. Saturday
    ''' 22:00 to Sunday 06:00 crosses; Monday 08:00 to Monday 17:00 does not.
    ''' </summary>
    Public ReadOnly Property CrossesOverSaturday() As Boolean
        Get
            Return _day > _endDay OrElse (_day = _endDay AndAlso _startTime > _endTime)
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' True for Nothing and for a period that starts and ends on the same day at the same time of
    ''' day: the empty 00:00 slots of a schedule, or a block with no length.
    ''' </summary>
    Public Shared Function IsZero(ByVal tp As TimePeriod) As Boolean
        If tp Is Nothing Then Return True
        Return tp._day = tp._endDay AndAlso TimeOfDayOf(tp._startTime) = TimeOfDayOf(tp._endTime)
    End Function

    ''' <summary>
    ''' The start as a date of the stored week, whose day of week is Day.
    ''' </summary>
    Public Function GetStartDate() As Date
        Return ReferenceSunday.AddDays(CInt(_day)).Add(TimeOfDayOf(_startTime))
    End Function

    ''' <summary>
    ''' The end as a date of the stored week, whose day of week is EndDay.
    ''' </summary>
    Public Function GetEndDate() As Date
        Return ReferenceSunday.AddDays(CInt(_endDay)).Add(TimeOfDayOf(_endTime))
    End Function

    ''' <summary>
    ''' Sets the start to the time of day of value on day; Nothing stands for midnight.
    ''' </summary>
    Public Sub SetStartDate(ByVal value As Date?, ByVal day As DayOfWeek)
        Dim timeOfDay As TimeSpan = If(value.HasValue, value.Value.TimeOfDay, TimeSpan.Zero)
        _startTime = New TimeSpan(CInt(day), timeOfDay.Hours, timeOfDay.Minutes, timeOfDay.Seconds)
        _day = day
    End Sub

    ''' <summary>
    ''' Sets the end to the time of day of value on day; Nothing stands for midnight.
    ''' </summary>
    Public Sub SetEndDate(ByVal value As Date?, ByVal day As DayOfWeek)
        Dim timeOfDay As TimeSpan = If(value.HasValue, value.Value.TimeOfDay, TimeSpan.Zero)
        _endTime = New TimeSpan(CInt(day), timeOfDay.Hours, timeOfDay.Minutes, timeOfDay.Seconds)
        _endDay = day
    End Sub

    ''' <summary>
    ''' Asks the owner of this period to put newValue in its place.
    ''' </summary>
    Public Sub ResetTimePeriod(ByVal newValue As TimePeriod)
        RaiseEvent TimePeriodReset(Me, New TTimePeriodResetEventArgs(newValue))
    End Sub

    ''' <summary>
    ''' Asks the owner of this period to take it out.
    ''' </summary>
    Public Sub Delete()
        RaiseEvent Deleting(Me, EventArgs.Empty)
    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As TimePeriod = TryCast(obj, TimePeriod)
        If other Is Nothing Then Return False
        Return _day = other._day AndAlso _endDay = other._endDay AndAlso _startTime = other._startTime AndAlso _endTime = other._endTime
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return _startTime.GetHashCode() Xor _endTime.GetHashCode() Xor (CInt(_day) << 8) Xor CInt(_endDay)
    End Function

    ''' <summary>
    ''' Example: "Monday 08:00 - Monday 17:00".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0} {1:hh\:mm} - {2} {3:hh\:mm}", _day, TimeOfDayOf(_startTime), _endDay, TimeOfDayOf(_endTime))
    End Function

    ''' <summary>
    ''' The time without its day part.
    ''' </summary>
    Private Shared Function TimeOfDayOf(ByVal time As TimeSpan) As TimeSpan
        Return New TimeSpan(0, time.Hours, time.Minutes, time.Seconds)
    End Function

#End Region

End Class

''' <summary>
''' Carries the period that replaces the sender.
''' </summary>
Public Class TTimePeriodResetEventArgs
    Inherits EventArgs

    Private ReadOnly _newValue As TimePeriod

    Public Sub New(ByVal newValue As TimePeriod)
        _newValue = newValue
    End Sub

    Public ReadOnly Property NewValue() As TimePeriod
        Get
            Return _newValue
        End Get
    End Property

End Class

''' <summary>
''' Carries the start or end time a period had before it changed.
''' </summary>
Public Class TTimePeriodChangedEventArgs
    Inherits EventArgs

    Private ReadOnly _oldValue As TimeSpan

    Public Sub New(ByVal oldValue As TimeSpan)
        _oldValue = oldValue
    End Sub

    Public ReadOnly Property OldValue() As TimeSpan
        Get
            Return _oldValue
        End Get
    End Property

End Class

''' <summary>
''' The number of schedules of a time zone before and after a change.
''' </summary>
Public Class TScheduleCountChangeEventArgs
    Inherits EventArgs

    Private ReadOnly _oldCount As Integer
    Private ReadOnly _newCount As Integer

    Public Sub New(ByVal oldCount As Integer, ByVal newCount As Integer)
        _oldCount = oldCount
        _newCount = newCount
    End Sub

    Public ReadOnly Property OldCount() As Integer
        Get
            Return _oldCount
        End Get
    End Property

    Public ReadOnly Property NewCount() As Integer
        Get
            Return _newCount
        End Get
    End Property

End Class
