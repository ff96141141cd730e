' Keeps a Valvivio.TimeZone's stored time periods in step with a Telerik ScheduleView by
' overriding the resize and drop steps of its drag-drop behavior. Each destination slot becomes a
' TimePeriod built from TimeSpans whose Days part is the slot's DayOfWeek, so a week is modeled as
' days 0 to 6. Weekly periods and holiday periods (keyed by a day number) are kept apart
' throughout, chosen by a holiday number where -1 means weekly. Both paths ask
' CheckTimePeriodOverlap before committing and let the user accept or refuse an overlap. Drop
' takes the dragged periods out first and restores them on cancel or failure, and errors end in
' message boxes instead of reaching the control.
Imports Valvivio.ResourceTools
Imports System.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.ScheduleView
''' <summary>
''' Only Resize and Drop are overridden; every other drag operation keeps the base
''' ScheduleViewDragDropBehavior handling.
''' </summary>
Friend Class TimeZoneAppointmentDragAndDropManager
    Inherits ScheduleViewDragDropBehavior

    ''' <summary>
    ''' Replaces the resized appointment's time period with one built from the first destination
    ''' slot, after the event-type and overlap checks pass.
    ''' </summary>
    Public Overrides Sub Resize(ByVal state As DragDropState)
        Try
            Dim timeZoneAppointment As Valvivio.TimeZoneAppointment = Nothing
            ' The exact-type test unwraps an Occurrence to its master appointment; any other item
            ' that is not a TimeZoneAppointment leaves Nothing, and the method then changes
            ' nothing.
            If state.Appointment.GetType() Is GetType(ScheduleView.Occurrence) Then
                timeZoneAppointment = CType(CType(state.Appointment, ScheduleView.Occurrence).Appointment, Valvivio.TimeZoneAppointment)
            ElseIf TypeOf state.Appointment Is Valvivio.TimeZoneAppointment Then
                timeZoneAppointment = CType(state.Appointment, Valvivio.TimeZoneAppointment)
            End If
            If timeZoneAppointment IsNot Nothing Then
                Dim updateHolidayNumber As Boolean = False
                Dim tz As Valvivio.TimeZone = timeZoneAppointment.ValvivioTimeZone
                ' For a holiday appointment the number is the weekday of StartDay (Sunday = 0); -1
                ' tells CheckTimePeriodOverlap to test against the weekly periods.
                Dim holidayNumber As Integer = If(timeZoneAppointment.IsHolidayTimeZoneAppointment, timeZoneAppointment.StartDay.DayOfWeek, -1)
                ' Seconds are dropped and the weekday becomes the Days part; for example, Tuesday
                ' 09:30 gives TimeSpan(2, 9, 30, 0), whose Days is 2.
                Dim proposedTimespan_start As New TimeSpan(state.DestinationSlots(0).Start.DayOfWeek, state.DestinationSlots(0).Start.Hour, state.DestinationSlots(0).Start.Minute, 0)
                Dim proposedTimespan_end As New TimeSpan(state.DestinationSlots(0).[End].DayOfWeek, state.DestinationSlots(0).[End].Hour, state.DestinationSlots(0).[End].Minute, 0)
                Dim proposedTimeperiods As New List(Of TimePeriod)()
                Dim proposedTimePeriod As New TimePeriod(CType(proposedTimespan_start.Days, DayOfWeek), proposedTimespan_start, proposedTimespan_end, CType(proposedTimespan_end.Days, DayOfWeek))
                proposedTimeperiods.Add(proposedTimePeriod)
                Dim overlap As Integer
                If holidayNumber < 0 Then
                    overlap = tz.CheckTimePeriodOverlap(proposedTimePeriod, -1)
                Else
                    overlap = tz.CheckTimePeriodOverlap(proposedTimePeriod, holidayNumber)
                End If
                ' Event schedules may not span two weekdays, e.g. a start with Days 1 and an end
                ' with Days 2 is refused and nothing is updated.
                If tz.Type = Valvivio.Enums.ScheduleTypes.Event AndAlso proposedTimespan_start.Days <> proposedTimespan_end.Days Then
                    MessageBox.Show(Utils.GetDataValidationResource("EPlexScheduleTPCannotCross"), CStr(LocalizationExtension.GetResource("Schedule", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                ' The threshold here is 1, not 0 as in Drop, because the period being resized has
                ' not been removed from tz before the check.
                If overlap > 1 AndAlso System.Windows.MessageBox.Show(CStr(LocalizationExtension.GetResource("TimeZoneDraggingOverlap", Nothing)), CStr(LocalizationExtension.GetResource("OverlapDetected", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                    Return
                End If
                If (Not timeZoneAppointment.IsHolidayTimeZoneAppointment) Then
                    ' Whether the current period crosses over Saturday decides between changing it
                    ' in place and swapping it for a new one.
                    Dim overlapsSaturday = timeZoneAppointment.TimePeriod.CrossesOverSaturday
                    If (Not overlapsSaturday) Then
                        ' In the usual case the existing TimePeriod object is reset, so tz keeps
                        ' the same instance.
                        timeZoneAppointment.TimePeriod.ResetTimePeriod(New TimePeriod(CType(proposedTimespan_start.Days, DayOfWeek), proposedTimespan_start, proposedTimespan_end, CType(proposedTimespan_end.Days, DayOfWeek)))
                    Else
                        Dim timePeriod2 As New TimePeriod(CType(proposedTimespan_start.Days, DayOfWeek), proposedTimespan_start, proposedTimespan_end, CType(proposedTimespan_end.Days, DayOfWeek))
                        ' A period crossing Saturday is instead located in tz by Equals, removed,
                        ' and replaced by a new instance that the appointment then points to.
                        Dim timePeriodtoRemove As TimePeriod = tz.TimeZoneTimePeriods.Find(Function(x) x.Equals(timeZoneAppointment.TimePeriod))
                        tz.RemoveTimePeriod(timePeriodtoRemove)
                        tz.AddTimePeriod(timePeriod2)
                        timeZoneAppointment.TimePeriod = timePeriod2
                    End If
                Else
                    ' A holiday period must stay on its own day: if only the start left it, the
                    ' start becomes 00:01 on that day; if only the end left it, the end becomes
                    ' 23:59. With day 3 and a start of Tuesday 22:00, the start becomes
                    ' TimeSpan(3, 0, 1, 0). If both moved, nothing is clamped.
                    If (proposedTimespan_start.Days <> CInt(timeZoneAppointment.TimePeriod.Day) Or proposedTimespan_end.Days <> CInt(timeZoneAppointment.TimePeriod.Day)) Then
                        If proposedTimespan_start.Days <> CInt(timeZoneAppointment.TimePeriod.Day) And proposedTimespan_end.Days = CInt(timeZoneAppointment.TimePeriod.Day) Then
                            proposedTimespan_start = New TimeSpan(CInt(timeZoneAppointment.TimePeriod.Day), 0, 1, 0)
                        ElseIf proposedTimespan_end.Days <> CInt(timeZoneAppointment.TimePeriod.Day) And proposedTimespan_start.Days = CInt(timeZoneAppointment.TimePeriod.Day) Then
                            proposedTimespan_end = New TimeSpan(CInt(timeZoneAppointment.TimePeriod.Day), 23, 59, 0)
                        End If
                    End If
                    Dim timePeriod2 As New TimePeriod(CType(proposedTimespan_start.Days, DayOfWeek), proposedTimespan_start, proposedTimespan_end)
                    Dim timePeriodtoRemove As TimePeriod = timeZoneAppointment.TimePeriod
                    tz.RemoveHolidayTimePeriod(timePeriodtoRemove)
                    ' The day number is read from the old period here, before the next line points
                    ' the appointment at the new one.
                    tz.AddHolidayTimePeriod(timePeriod2, CInt(timeZoneAppointment.TimePeriod.Day))
                    timeZoneAppointment.TimePeriod = timePeriod2
                End If
            End If
        Catch vex As System.ComponentModel.DataAnnotations.ValidationException
            ' Validation failures show just their message; any other exception shows its full text
            ' and stack trace.
            MessageBox.Show(vex.Message, CStr(LocalizationExtension.GetResource("Schedule", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(String.Format("{1}{0}{2}", Environment.NewLine, ex.ToString, ex.StackTrace), CStr(LocalizationExtension.GetResource("Schedule", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the dragged appointments' periods to the destination slots, all or nothing: originals
    ''' come out first, and they return if the user cancels or an add throws.
    ''' </summary>
    Public Overrides Sub Drop(state As DragDropState)
        Try
            Dim dragItems = state.DraggedAppointments.ToList()
            Dim holidayNumber As Integer = -1
            ' A destination source that is a TimeZoneAppointmentsList supplies the holiday number,
            ' so dropping onto a holiday list creates holiday periods; otherwise it stays -1.
            Dim timeZoneAppointmentsList = CType(state.DestinationAppointmentsSource, TimeZoneAppointmentsList)
            If timeZoneAppointmentsList IsNot Nothing Then
                holidayNumber = timeZoneAppointmentsList.HolidayNumber
            End If
            If state.DraggedAppointments.Count > 0 Then
                'remove all of the time periods that are moving, so that they dont appear in over laps
                Dim tz As Valvivio.TimeZone = GetDraggedAppointment(dragItems).ValvivioTimeZone
                Dim timePeriodsToRemove As New List(Of TimePeriod)()
                ' Set if any dragged item is a holiday appointment; a restore then adds all
                ' originals back as holiday periods.
                Dim holidaydrag As Boolean = False
                For i As Integer = 0 To dragItems.Count - 1
                    Dim timeZoneAppointment As Valvivio.TimeZoneAppointment = GetDraggedAppointment(dragItems, i)
                    timePeriodsToRemove.Add(timeZoneAppointment.TimePeriod)
                    If Not timeZoneAppointment.IsHolidayTimeZoneAppointment Then
                        tz.RemoveTimePeriod(timeZoneAppointment.TimePeriod)
                    Else
                        holidaydrag = True
                        tz.RemoveHolidayTimePeriod(timeZoneAppointment.TimePeriod)
                    End If
                Next
                Dim dropCanceled As Boolean = False
                Dim okOverlap As Boolean = False
                Dim timeperiods As New List(Of TimePeriod)
                ' One proposed period is built per destination slot, and each is checked against
                ' tz with the dragged periods already gone.
                For i As Integer = 0 To state.DestinationSlots.Count - 1
                    Dim proposedTimespan_start As New TimeSpan(state.DestinationSlots(i).Start.DayOfWeek, state.DestinationSlots(i).Start.Hour, state.DestinationSlots(i).Start.Minute, 0)
                    Dim proposedTimespan_end As New TimeSpan(state.DestinationSlots(i).End.DayOfWeek, state.DestinationSlots(i).End.Hour, state.DestinationSlots(i).End.Minute, 0)
                    Dim proposedTimePeriod As New TimePeriod(CType(proposedTimespan_start.Days, DayOfWeek), proposedTimespan_start, proposedTimespan_end, CType(proposedTimespan_end.Days, DayOfWeek))
                    timeperiods.Add(proposedTimePeriod)
                    Dim overlap As Integer
                    If holidayNumber < 0 Then
                        overlap = tz.CheckTimePeriodOverlap(proposedTimePeriod, -1)
                    Else
                        overlap = tz.CheckTimePeriodOverlap(proposedTimePeriod, holidayNumber)
                    End If

                    ' okOverlap makes the question appear at most once per drop; any overlap
                    ' counts here because the moving periods no longer sit in tz.
                    If (Not okOverlap) AndAlso overlap > 0 Then
                        okOverlap = True
                        'only do once and only after reaching overlap limit
                        If MessageBox.Show(CStr(LocalizationExtension.GetResource("TimeZoneDraggingOverlap", Nothing)), CStr(LocalizationExtension.GetResource("OverlapDetected", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                            dropCanceled = True
                            Exit For
                        End If
                    End If
                Next
                ' On cancel the originals go back, holiday ones keyed by the Days of their start
                ' time as the day number.
                If dropCanceled Then
                    'revert back to original location if drop canceled
                    For Each timePeriod As TimePeriod In timePeriodsToRemove
                        If Not holidaydrag Then
                            tz.AddTimePeriod(timePeriod)
                        Else
                            tz.AddHolidayTimePeriod(timePeriod, timePeriod.StartTime.Days)
                        End If
                    Next
                Else
                    'add the moving time periods back to the tz
                    Dim addedTimePeriods As New List(Of TimePeriod)()
                    ' Each successful add is recorded so a later failure can undo exactly what was
                    ' added.
                    Try
                        For Each timePeriod As TimePeriod In timeperiods
                            If holidayNumber < 0 Then
                                tz.AddTimePeriod(timePeriod)
                            Else
                                tz.AddHolidayTimePeriod(timePeriod, holidayNumber)
                            End If
                            addedTimePeriods.Add(timePeriod)
                        Next
                    Catch
                        'take out what was added and put the original time periods back
                        For Each timePeriod As TimePeriod In addedTimePeriods
                            If holidayNumber < 0 Then
                                tz.RemoveTimePeriod(timePeriod)
                            Else
                                tz.RemoveHolidayTimePeriod(timePeriod)
                            End If
                        Next
                        For Each timePeriod As TimePeriod In timePeriodsToRemove
                            If Not holidaydrag Then
                                tz.AddTimePeriod(timePeriod)
                            Else
                                tz.AddHolidayTimePeriod(timePeriod, timePeriod.StartTime.Days)
                            End If
                        Next
                        ' After the rollback the exception is rethrown to the outer handler, which
                        ' shows its message.
                        Throw
                    End Try
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, CStr(LocalizationExtension.GetResource("TimeZone", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the dragged item at index, defaulting to the first, to its TimeZoneAppointment: an
    ''' Occurrence yields its master appointment, and other items are cast directly, giving Nothing
    ''' when that cast fails.
    ''' </summary>
    Private Function GetDraggedAppointment(draggedAppointments As List(Of IOccurrence), Optional index As Integer = 0) As TimeZoneAppointment
        Dim timeZoneAppointment As TimeZoneAppointment = Nothing
        Dim o = draggedAppointments(index)
        If o.GetType() Is GetType(ScheduleView.Occurrence) Then
            timeZoneAppointment = CType(CType(o, ScheduleView.Occurrence).Appointment, TimeZoneAppointment)
        ElseIf o.GetType Is GetType(ScheduleView.Appointment) Then
            timeZoneAppointment = CType(o, TimeZoneAppointment)
        Else
            Try
                timeZoneAppointment = CType(o, TimeZoneAppointment)
            Catch ex As Exception
                timeZoneAppointment = Nothing
            End Try
        End If
        Return timeZoneAppointment
    End Function

    ''' <summary>
    ''' Returns True when the user refuses an overlap: when adding, any overlap prompts; when
    ''' moving, only a count above 1 does, since the moving period counts itself.
    ''' </summary>
    Private Function CheckForOverlap(addingTimePeriod As Boolean, tzvm As TimeZoneViewModel, proposedTimePeriod As TimePeriod) As Boolean
        Dim dropCanceled As Boolean = False
        Dim overlap As Integer
        overlap = tzvm.TimeZone.CheckTimePeriodOverlap(proposedTimePeriod, -1)
        'if there is an overlap cause we are adding a new time period, or there is an overlap cause we are moving a tp then warn the user
        If (addingTimePeriod And overlap > 0) OrElse overlap > 1 Then
            ' Are you sure you want to create this time period?, time periods will overlap.
            If System.Windows.MessageBox.Show(CStr(LocalizationExtension.GetResource("TimeZoneOverlap", Nothing)), CStr(LocalizationExtension.GetResource("OverlapDetected", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                dropCanceled = True
            End If
        End If
        Return dropCanceled
    End Function

End Class
