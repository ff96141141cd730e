' Lets the user edit one weekly schedule and three holiday schedules, each shown in a Telerik
' RadScheduleView (schv, holiday1Schv, holiday2Schv, holiday3Schv). Appointments that are drawn,
' dragged, inserted, pasted or deleted in a view are turned into TimePeriod values and written to
' the TimeZone model through AddTimePeriod, AddHolidayTimePeriod, RemoveTimePeriod and
' RemoveHolidayTimePeriod. A TimePeriod's start and end are TimeSpans whose Days part holds the
' day-of-week number and whose remainder holds the time of day. The shared copiedAppointments list
' carries items from a copy to a later paste, across views. CheckForOverlap holds the prompts that
' decide whether a proposed period is accepted, and ClearAllSelections keeps selections from
' lingering in more than one view.
Imports Valvivio.Beans
Imports Telerik.Windows.Controls.ScheduleView
Imports Telerik.Windows.Controls
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class TimeZoneCalendar
    Private stylesDictionary As New ResourceDictionary
    ''' <summary>
    ''' Filled by CopyAppointments, which clears it first, and read by both PasteAppointments
    ''' overloads. It belongs to the control rather than to a view, so items copied in the weekly
    ''' view can be pasted into a holiday view. Its first entry anchors the offset in the slot-based
    ''' paste.
    ''' </summary>
    Private copiedAppointments As New List(Of TimeZoneAppointment)

    ''' <summary>
    ''' Only the name box's Text binding is checked. With no As clause, the property returns the
    ''' Boolean boxed as Object.
    ''' </summary>
    Public ReadOnly Property UIIsValid
        Get
            Return Not txt_Name.GetBindingExpression(TextBox.TextProperty).HasError
        End Get
    End Property

    ''' <summary>
    ''' The default is NaN. Values from bindings, styles or markup go through the dependency
    ''' property system and reach SetWidth through the callback. The CLR wrapper below does not call
    ''' SetValue, so code that assigns ScheduleViewWidth resizes the four views but not the two
    ''' containers.
    ''' </summary>
    Public Shared ReadOnly ScheduleViewWidthProperty As DependencyProperty = DependencyProperty.Register("ScheduleViewWidth", GetType(Double), GetType(TimeZoneCalendar), New UIPropertyMetadata(Double.NaN, New PropertyChangedCallback(AddressOf ScheduleViewWidthPropertyChanged)))
    ''' <summary>
    ''' The getter reads schv.Width, not the registered dependency property value, so the two can
    ''' differ.
    ''' </summary>
    Public Property ScheduleViewWidth()
        Get
            Return schv.Width
        End Get

        Set(ByVal Value)
            schv.Width = Value
            holiday1Schv.Width = Value
            holiday2Schv.Width = Value
            holiday3Schv.Width = Value
        End Set
    End Property
    Private Shared Sub ScheduleViewWidthPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' The cast holds because the property is registered with TimeZoneCalendar as its owner
        ' type.
        Dim owner As TimeZoneCalendar = sender
        owner.SetWidth(e.NewValue)
    End Sub

    ''' <summary>
    ''' Widens both containers and then invalidates each view's measure, so the schedule grids are
    ''' laid out again at the new width instead of keeping their previous size.
    ''' </summary>
    Private Sub SetWidth(ByVal value As Double)
        Me.SchedulesContainer.Width = value
        Me.HolidaySchedulesContainer.Width = value
        Me.schv.InvalidateMeasure()
        Me.holiday1Schv.InvalidateMeasure()
        Me.holiday2Schv.InvalidateMeasure()
        Me.holiday3Schv.InvalidateMeasure()
        Me.HolidaySchedulesContainer.InvalidateMeasure()
    End Sub

    ''' <summary>
    ''' InitializeComponent must run before ClearAllSelections, because that method touches the four
    ''' named views that InitializeComponent creates.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        stylesDictionary.Source = New Uri("pack://application:,,,/Resources/Styles/RadScheduleViewForTimeZones.xaml")
        Me.ClearAllSelections()
    End Sub

    ''' <summary>
    ''' Accepts three kinds of DataContext. A TimeZoneViewModel or Nothing is passed straight to
    ''' TZDetails. A bare TimeZone is wrapped in a new view model for TZDetails. Any other type
    ''' leaves TZDetails' DataContext unchanged. Selections are cleared first, so nothing selected
    ''' under the old context survives.
    ''' </summary>
    Private Sub TimeZoneCalendar_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Me.ClearAllSelections()
        '-------------------------------
        'set days available for selection
        '-------------------------------
        ' TimeZoneSetup first hands down the schedule's TimeZone (its tab's binding), then sets its
        ' own view model, or Nothing, as this control's DataContext: the details follow that one.
        If DataContext Is Nothing OrElse TypeOf DataContext Is TimeZoneViewModel Then
            Dim vMod As TimeZoneViewModel = TryCast(DataContext, TimeZoneViewModel)
            If vMod IsNot Nothing Then
                ' Only a view model received directly gets this handler. The wrapper built from a
                ' bare TimeZone below does not, so its property changes never reach
                ' TimeZoneVMPropertyChanged.
                AddHandler vMod.PropertyChanged, AddressOf TimeZoneVMPropertyChanged
            End If
            TZDetails.DataContext = vMod
        ElseIf TypeOf DataContext Is TimeZone Then
            Dim tz As TimeZone = TryCast(DataContext, TimeZone)
            Dim vMod As New TimeZoneViewModel(tz)
            TZDetails.DataContext = vMod
        End If
        ' Focus goes to the name box after each context change, the field that UIIsValid checks.
        Me.txt_Name.Focus()
    End Sub
    ''' <summary>
    ''' Any property change on the view model clears all four selections. On a Sunday, schv's
    ''' CurrentDate also moves seven days past now. Rebuilding the value from its date and time
    ''' parts drops the sub-second part, so Sunday 14:30:20.5 becomes the next Sunday 14:30:20.
    ''' </summary>
    Private Sub TimeZoneVMPropertyChanged(sender As TimeZoneViewModel, e As PropertyChangedEventArgs)
        Me.ClearAllSelections()
        If Now.DayOfWeek = DayOfWeek.Sunday Then
            Dim nextMonday As DateTime = Now.Add(New TimeSpan(7, 0, 0, 0, 0))
            Me.schv.CurrentDate = New DateTime(nextMonday.Year, nextMonday.Month, nextMonday.Day, nextMonday.Hour, nextMonday.Minute, nextMonday.Second)
        End If
    End Sub
    ''' <summary>
    ''' Turns a newly drawn weekly appointment into a TimePeriod added to the view model's TimeZone.
    ''' The schedule count of the parent Site is read before and after the add, to tell whether the
    ''' add produced a new schedule.
    ''' </summary>
    Private Sub schv_AppointmentCreated(sender As Object, e As AppointmentCreatedEventArgs) Handles schv.AppointmentCreated
        Dim vMod As TimeZoneViewModel = CType(CType(sender, ScheduleViewBase).DataContext, TimeZoneViewModel)
        If vMod IsNot Nothing Then
            Dim currentNumberOfSchedules As Integer = DirectCast(vMod.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules
            ' Day-of-week plus time of day becomes one TimeSpan. A Tuesday 08:30 start gives
            ' DayOfWeek 2, so 2.08:30:00; a Wednesday 01:00 end gives 3.01:00:00.
            Dim newStartTime As TimeSpan = CType(CType(CType(e.CreatedAppointment, TimeZoneAppointment), Appointment), AppointmentBase).Start.TimeOfDay.Add(New TimeSpan(e.CreatedAppointment.Start.DayOfWeek, 0, 0, 0))
            Dim newEndTime As TimeSpan = CType(CType(CType(e.CreatedAppointment, TimeZoneAppointment), Appointment), AppointmentBase).End.TimeOfDay.Add(New TimeSpan(e.CreatedAppointment.End.DayOfWeek, 0, 0, 0))
            Dim newTimePeriod As New TimePeriod(e.CreatedAppointment.Start.DayOfWeek, newStartTime, newEndTime, e.CreatedAppointment.End.DayOfWeek)
            vMod.TimeZone.AddTimePeriod(newTimePeriod)


            ' When the count grew and now equals MaxSchedules, the first message is shown.
            ' Whenever the count is above MaxSchedules, whether or not it grew, the second message
            ' is shown. Otherwise nothing is shown.
            Dim drawingNewBlock As Boolean = currentNumberOfSchedules <> DirectCast(vMod.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules
            If drawingNewBlock AndAlso DirectCast(vMod.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules = TimeZoneSettingsBySiteList.MaxSchedules Then
                'We just added a new schedule and have 510
                MessageBox.Show(ResourceTools.GetResource("ReachedMaxTimeZones"), ResourceTools.GetResource("TimeZone"), MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf DirectCast(vMod.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules > TimeZoneSettingsBySiteList.MaxSchedules Then
                MessageBox.Show(ResourceTools.GetResource("ReachedMaxSchedules") & Environment.NewLine & ResourceTools.GetResource("CurrentTimeZoneSettingsWillNotBeSaved"), ResourceTools.GetResource("TimeZone"), MessageBoxButton.OK, MessageBoxImage.Error)
            End If


        End If
    End Sub
    Private Sub schv_AppointmentDeleted(sender As Object, e As AppointmentDeletedEventArgs) Handles schv.AppointmentDeleted
        ' The deletion only reaches the model through RemoveTimePeriod. This handler does not
        ' touch AppointmentsSource.
        DeleteAppointment(e.Appointment)
    End Sub
    ''' <summary>
    ''' Handles the end of a drag or resize. When EditedOccurrence is set and is not the edited
    ''' appointment, two appointment objects exist. The period is rebuilt from the occurrence's
    ''' master, both objects are deleted, and the period is added again. Otherwise the new times are
    ''' compared with the stored TimePeriod: a changed period is reset in place, and an unchanged
    ''' one gets its appointment replaced by a fresh one.
    ''' </summary>
    Private Sub schv_AppointmentEdited(sender As Object, e As AppointmentEditedEventArgs) Handles schv.AppointmentEdited
        Dim AppointmentBeingEdited As TimeZoneAppointment = e.Appointment
        If Me.schv.EditedOccurrence IsNot Nothing AndAlso Me.schv.EditedOccurrence IsNot e.Appointment Then
            'this means that two appointments were created while the dragging is occuring in the day/weekview
            'the other appointment is the one that we want to keep and change therefore deleting the current one.
            Dim apoInQuestion As TimeZoneAppointment = CType(Me.schv.EditedOccurrence, Occurrence).Appointment

            ' This path reads the control's DataContext, while the created handler reads the
            ' sending view's DataContext.
            Dim vMod As TimeZoneViewModel = TryCast(Me.DataContext, TimeZoneViewModel)
            If vMod IsNot Nothing Then
                Dim startTime As TimeSpan = apoInQuestion.Start.TimeOfDay.Add(New TimeSpan(apoInQuestion.Start.DayOfWeek, 0, 0, 0))
                Dim endTime As TimeSpan = apoInQuestion.End.TimeOfDay.Add(New TimeSpan(apoInQuestion.End.DayOfWeek, 0, 0, 0))
                Dim newTimePeriod As New TimePeriod(apoInQuestion.Start.DayOfWeek, startTime, endTime, apoInQuestion.End.DayOfWeek)
                ' The period is computed before either object is deleted, so it still holds
                ' apoInQuestion's times when it is added back.
                AppointmentBeingEdited.Delete()
                apoInQuestion.Delete()
                vMod.TimeZone.AddTimePeriod(newTimePeriod)
            End If
        Else
            Dim newStartTime As TimeSpan = CType(AppointmentBeingEdited, Appointment).Start.TimeOfDay.Add(New TimeSpan(CType(AppointmentBeingEdited, Appointment).Start.DayOfWeek, 0, 0, 0))
            Dim newEndTime As TimeSpan = CType(AppointmentBeingEdited, Appointment).End.TimeOfDay.Add(New TimeSpan(CType(AppointmentBeingEdited, Appointment).End.DayOfWeek, 0, 0, 0))
            Dim newTimePeriod As New TimePeriod(AppointmentBeingEdited.Start.DayOfWeek, newStartTime, newEndTime, AppointmentBeingEdited.End.DayOfWeek)
            ' Equals compares the recomputed period with the one the appointment carries.
            ' Resetting only on a difference leaves the model untouched when the block returns to
            ' its own spot.
            If Not newTimePeriod.Equals(AppointmentBeingEdited.TimePeriod) Then
                'it was successfully restructured
                AppointmentBeingEdited.TimePeriod.ResetTimePeriod(newTimePeriod)
            Else
                'it was placed back in the same spot, for the User's sake more than our own we will delete and create a new appt
                CType(Me.schv.AppointmentsSource, TimeZoneAppointmentsList).Remove(AppointmentBeingEdited)
                ' The replacement wraps the same TimePeriod, the same TimeZone and the same
                ' holiday flag, so the model data is unchanged.
                CType(Me.schv.AppointmentsSource, TimeZoneAppointmentsList).Add(New TimeZoneAppointment(AppointmentBeingEdited.TimePeriod, AppointmentBeingEdited.ValvivioTimeZone, AppointmentBeingEdited.IsHolidayTimeZoneAppointment))
            End If
        End If

        ' Pairs with schv_AppointmentEditing, which sets FreezeTimes to True. It is cleared on
        ' both branches once the edit is done.
        AppointmentBeingEdited.FreezeTimes = False
    End Sub
    Private Sub schv_AppointmentEditing(sender As Object, e As AppointmentEditingEventArgs) Handles schv.AppointmentEditing
        Dim timePeriodBeforeEdit As New TimePeriod(e.Appointment.Start.DayOfWeek, New TimeSpan(e.Appointment.Start.DayOfWeek, e.Appointment.Start.Hour, e.Appointment.Start.Minute, e.Appointment.Start.Second), New TimeSpan(e.Appointment.End.DayOfWeek, e.Appointment.End.Hour, e.Appointment.End.Minute, e.Appointment.End.Second), e.Appointment.End.DayOfWeek)
        Dim apo As TimeZoneAppointment = e.Appointment
        ' FreezeTimes stays True from the start of the drag or resize until schv_AppointmentEdited
        ' clears it.
        apo.FreezeTimes = True
    End Sub
    Private Sub schv_Loaded(sender As Object, e As RoutedEventArgs) Handles schv.Loaded
        ' Clears all four views once schv is loaded and moves focus to the name box.
        Me.ClearAllSelections()
        Me.txt_Name.Focus()
    End Sub
    ''' <summary>
    ''' Ctrl+C copies; when nothing is selected it first selects the appointments touching the
    ''' selected slot. Ctrl+V pastes at the selected slot, and Ctrl+N inserts a period for that
    ''' slot. Modifiers is compared for equality, so Ctrl+Shift+C matches none of these.
    ''' </summary>
    Private Sub schv_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles schv.PreviewKeyDown
        If e.KeyboardDevice.Modifiers = ModifierKeys.Control And e.Key = Key.C Then
            If schv.SelectedAppointments.Count = 0 Then
                Me.SelectAppointments(schv)
            End If
            Me.CopyAppointments(schv)
            e.Handled = True
        ElseIf e.KeyboardDevice.Modifiers = ModifierKeys.Control And e.Key = Key.V Then
            Me.PasteAppointments(Me.schv)
            e.Handled = True
        ElseIf e.KeyboardDevice.Modifiers = ModifierKeys.Control And e.Key = Key.N Then
            Me.InsertNewTimePeriod(schv)
            e.Handled = True
        End If
        ' Every key pressed with Ctrl alone is marked handled, so the schedule view's own Ctrl
        ' shortcuts never run in schv.
        If e.KeyboardDevice.Modifiers = ModifierKeys.Control Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' The recurrence-choice dialog is never shown: series mode is chosen and the dialog is
    ''' cancelled with a True result. The appointment edit dialog falls through unchanged and opens
    ''' normally. The confirm dialog is replaced by deleting the selection here and then reporting a
    ''' True result without showing the dialog.
    ''' </summary>
    Private Sub schv_ShowDialog(sender As Object, e As ShowDialogEventArgs) Handles schv.ShowDialog
        If e.DialogViewModel.GetType Is GetType(RecurrenceChoiceDialogViewModel) Then
            Dim vMod As RecurrenceChoiceDialogViewModel = e.DialogViewModel
            vMod.IsSeriesModeSelected = True
            e.DefaultDialogResult = True
            e.Cancel = True
        ElseIf e.DialogViewModel.GetType Is GetType(AppointmentDialogViewModel) Then
            Dim vMod As AppointmentDialogViewModel = e.DialogViewModel
            'they are trying to edit
        ElseIf e.DialogViewModel.GetType Is GetType(ConfirmDialogViewModel) Then
            'they are deleting a timeblock/occurence (two clicks is a delete)
            Dim vMod As ConfirmDialogViewModel = e.DialogViewModel
            ' ToList iterates a snapshot, so changes to SelectedAppointments caused by the
            ' deletions cannot disturb the loop.
            For Each apo As Telerik.Windows.Controls.ScheduleView.IOccurrence In CType(sender, RadScheduleView).SelectedAppointments.ToList
                If TypeOf apo Is TimeZoneAppointment Then
                    DeleteAppointment(apo)
                ElseIf TypeOf apo Is Telerik.Windows.Controls.ScheduleView.Occurrence Then
                    Dim vModApo As TimeZoneViewModel = CType(sender, FrameworkElement).DataContext
                    ' An occurrence is matched to a stored appointment by start day of week, hour,
                    ' minute and second only. The first match wins, and an occurrence with no
                    ' match is skipped.
                    Dim appointmentToDelete As TimeZoneAppointment = vModApo.Appointments.FirstOrDefault(Function(x) x.Start.DayOfWeek = CType(apo, Telerik.Windows.Controls.ScheduleView.Occurrence).Start.DayOfWeek And x.Start.Hour = CType(apo, Telerik.Windows.Controls.ScheduleView.Occurrence).Start.Hour And x.Start.Minute = CType(apo, Telerik.Windows.Controls.ScheduleView.Occurrence).Start.Minute And x.Start.Second = CType(apo, Telerik.Windows.Controls.ScheduleView.Occurrence).Start.Second)
                    If appointmentToDelete IsNot Nothing Then
                        DeleteAppointment(appointmentToDelete)
                    End If
                End If
            Next
            e.DefaultDialogResult = True
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Unwraps each occurrence in the confirm dialog's list to its master appointment before
    ''' deleting it. Items of any other type are ignored.
    ''' </summary>
    Private Sub DialogViewModelDeleteConfirmed(sender As Object, e As EventArgs)
        'delete all the selected appointments
        For Each apo As Telerik.Windows.Controls.ScheduleView.IOccurrence In DirectCast(sender, ConfirmDialogViewModel).Appointments
            If TypeOf apo Is Telerik.Windows.Controls.ScheduleView.Occurrence Then
                DeleteAppointment(CType(CType(apo, Telerik.Windows.Controls.ScheduleView.Occurrence).Appointment, TimeZoneAppointment))
            ElseIf TypeOf apo Is TimeZoneAppointment Then
                DeleteAppointment(apo)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Works only through the appointment's own ValvivioTimeZone. An appointment whose
    ''' ValvivioTimeZone is Nothing is left untouched.
    ''' </summary>
    Private Sub DeleteAppointment(ByVal appointmentToDelete As TimeZoneAppointment)
        Dim timeZoneInQuestion As TimeZone = appointmentToDelete.ValvivioTimeZone
        If timeZoneInQuestion IsNot Nothing AndAlso appointmentToDelete IsNot Nothing Then
            'remove time periods must be called before the delete method is called so that 
            '   if it is the last time period the delete event will fire for the parent site
            timeZoneInQuestion.RemoveTimePeriod(appointmentToDelete.TimePeriod)
        End If
    End Sub
    '------------------
    'HOLIDAY SCHEDULES
    '------------------
    Private Sub holidayScheduleView_AppointmentCreated(sender As Object, e As AppointmentCreatedEventArgs)
        ' Mirrors the weekly created handler, but reads a HolidayAppointmentViewModel and adds the
        ' period as a holiday period. The same schedule-count check applies, and the new
        ' appointment ends up selected in the view that raised the event.
        Dim vMod As HolidayAppointmentViewModel = CType(CType(sender, ScheduleViewBase).DataContext, HolidayAppointmentViewModel)
        If vMod IsNot Nothing Then
            Dim currentNumberOfSchedules As Integer = DirectCast(vMod.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules
            Dim newStartTime As TimeSpan = CType(CType(CType(e.CreatedAppointment, TimeZoneAppointment), Appointment), AppointmentBase).Start.TimeOfDay.Add(New TimeSpan(e.CreatedAppointment.Start.DayOfWeek, 0, 0, 0))
            Dim newEndTime As TimeSpan = CType(CType(CType(e.CreatedAppointment, TimeZoneAppointment), Appointment), AppointmentBase).End.TimeOfDay.Add(New TimeSpan(e.CreatedAppointment.End.DayOfWeek, 0, 0, 0))
            Dim newTimePeriod As New TimePeriod(e.CreatedAppointment.Start.DayOfWeek, newStartTime, newEndTime, e.CreatedAppointment.End.DayOfWeek)
            ' The second argument here is the start's day-of-week number. The edit and paste paths
            ' pass vMod.HolidayNumber instead.
            vMod.TimeZoneSettingsBySite.TimeZone.AddHolidayTimePeriod(newTimePeriod, e.CreatedAppointment.Start.DayOfWeek)

            Dim drawingNewBlock As Boolean = currentNumberOfSchedules <> DirectCast(vMod.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules
            If drawingNewBlock AndAlso DirectCast(vMod.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules = TimeZoneSettingsBySiteList.MaxSchedules Then
                'We just added a new schedule and have 510
                MessageBox.Show(ResourceTools.GetResource("ReachedMaxTimeZones"), ResourceTools.GetResource("TimeZone"), MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf DirectCast(vMod.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules > TimeZoneSettingsBySiteList.MaxSchedules Then
                MessageBox.Show(ResourceTools.GetResource("ReachedMaxSchedules") & Environment.NewLine & ResourceTools.GetResource("CurrentTimeZoneSettingsWillNotBeSaved"), ResourceTools.GetResource("TimeZone"), MessageBoxButton.OK, MessageBoxImage.Error)
            End If

            'Select the item
            CType(sender, ScheduleViewBase).SelectedAppointment = e.CreatedAppointment
        End If
    End Sub
    Private Sub holidayScheduleView_AppointmentDeleted(sender As Object, e As AppointmentDeletedEventArgs)
        DeleteHolidayAppointment(e.Appointment)
    End Sub
    ''' <summary>
    ''' The holiday version of the edited handler, which also reselects the appointment first. When
    ''' two objects exist, the edited appointment's old holiday period is removed and the rebuilt
    ''' one is added under vMod.HolidayNumber. Otherwise the period is always reset in place, with
    ''' no same-spot replacement as in the weekly view.
    ''' </summary>
    Private Sub holidayScheduleView_AppointmentEdited(sender As Object, e As AppointmentEditedEventArgs)
        CType(sender, ScheduleViewBase).SelectedAppointment = e.Appointment
        Dim sView As ScheduleViewBase = sender
        Dim AppointmentBeingEdited As TimeZoneAppointment = TryCast(e.Appointment, TimeZoneAppointment)
        If AppointmentBeingEdited IsNot Nothing Then 'this wont be nothing unless we decide to use a non-TimeZoneAppointment object as the objectClass
            If sView.EditedOccurrence IsNot Nothing AndAlso sView.EditedOccurrence IsNot e.Appointment Then
                'this means that two appointments were created while the dragging is occuring in the day/weekview
                'the other appointment is the one that we want to keep and change therefore deleting the current one.
                Dim apoInQuestion As TimeZoneAppointment = CType(sView.EditedOccurrence, Occurrence).Appointment

                Dim vMod As HolidayAppointmentViewModel = TryCast(sView.DataContext, HolidayAppointmentViewModel)
                If vMod IsNot Nothing Then
                    Dim tz As TimeZone = vMod.TimeZoneSettingsBySite.TimeZone
                    Dim startTime As TimeSpan = apoInQuestion.Start.TimeOfDay.Add(New TimeSpan(apoInQuestion.Start.DayOfWeek, 0, 0, 0))
                    Dim endTime As TimeSpan = apoInQuestion.End.TimeOfDay.Add(New TimeSpan(apoInQuestion.End.DayOfWeek, 0, 0, 0))
                    Dim newTimePeriod As New TimePeriod(apoInQuestion.Start.DayOfWeek, startTime, endTime, apoInQuestion.End.DayOfWeek)
                    AppointmentBeingEdited.Delete()
                    apoInQuestion.Delete()
                    ' Removal uses the old TimePeriod still held by AppointmentBeingEdited. The
                    ' Delete calls above do not clear that reference.
                    tz.RemoveHolidayTimePeriod(AppointmentBeingEdited.TimePeriod)
                    tz.AddHolidayTimePeriod(newTimePeriod, vMod.HolidayNumber)
                End If
            Else
                Dim newStartTime As TimeSpan = CType(AppointmentBeingEdited, Appointment).Start.TimeOfDay.Add(New TimeSpan(CType(AppointmentBeingEdited, Appointment).Start.DayOfWeek, 0, 0, 0))
                Dim newEndTime As TimeSpan = CType(AppointmentBeingEdited, Appointment).End.TimeOfDay.Add(New TimeSpan(CType(AppointmentBeingEdited, Appointment).End.DayOfWeek, 0, 0, 0))
                Dim newTimePeriod As New TimePeriod(AppointmentBeingEdited.Start.DayOfWeek, newStartTime, newEndTime, AppointmentBeingEdited.End.DayOfWeek)
                AppointmentBeingEdited.TimePeriod.ResetTimePeriod(newTimePeriod)
            End If
            AppointmentBeingEdited.FreezeTimes = False
        End If
    End Sub
    Private Sub holidayScheduleView_AppointmentEditing(sender As Object, e As AppointmentEditingEventArgs)
        ' Pairs with holidayScheduleView_AppointmentEdited, which clears FreezeTimes again.
        Dim apo As TimeZoneAppointment = e.Appointment
        apo.FreezeTimes = True
    End Sub
    ''' <summary>
    ''' Matches the weekly dialog handler without the appointment-edit branch. Here an occurrence is
    ''' matched to its appointment by the full Start DateTime, not by day of week and time.
    ''' </summary>
    Private Sub holidayScheduleView_ShowDialog(sender As Object, e As ShowDialogEventArgs)
        If e.DialogViewModel.GetType Is GetType(RecurrenceChoiceDialogViewModel) Then
            Dim vMod As RecurrenceChoiceDialogViewModel = e.DialogViewModel
            vMod.IsSeriesModeSelected = True
            e.DefaultDialogResult = True
            e.Cancel = True
        ElseIf e.DialogViewModel.GetType Is GetType(ConfirmDialogViewModel) Then
            Dim vMod As ConfirmDialogViewModel = e.DialogViewModel
            For Each apo As Telerik.Windows.Controls.ScheduleView.IOccurrence In CType(sender, RadScheduleView).SelectedAppointments.ToList
                If TypeOf apo Is TimeZoneAppointment Then
                    DeleteHolidayAppointment(apo)
                ElseIf TypeOf apo Is Telerik.Windows.Controls.ScheduleView.Occurrence Then
                    ' sender is typed Object, so DataContext is resolved late-bound at run time.
                    Dim vModApo As HolidayAppointmentViewModel = sender.DataContext
                    Dim appointmentToDelete As TimeZoneAppointment = Nothing
                    appointmentToDelete = vModApo.Appointments.FirstOrDefault(Function(x) x.Start = CType(apo, Telerik.Windows.Controls.ScheduleView.Occurrence).Start)
                    If appointmentToDelete IsNot Nothing Then
                        DeleteHolidayAppointment(appointmentToDelete)
                    End If
                End If
            Next
            e.DefaultDialogResult = True
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' The holiday counterpart of DialogViewModelDeleteConfirmed: occurrences are unwrapped to
    ''' their master appointment, and other item types are skipped.
    ''' </summary>
    Private Sub HolidayDialogViewModelConfirmed(sender As Object, e As EventArgs)
        'delete all the selected appointments
        For Each apo As Telerik.Windows.Controls.ScheduleView.IOccurrence In DirectCast(sender, ConfirmDialogViewModel).Appointments
            If TypeOf apo Is Telerik.Windows.Controls.ScheduleView.Occurrence Then
                DeleteHolidayAppointment(CType(CType(apo, Telerik.Windows.Controls.ScheduleView.Occurrence).Appointment, TimeZoneAppointment))
            ElseIf TypeOf apo Is TimeZoneAppointment Then
                DeleteHolidayAppointment(apo)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same rule as DeleteAppointment, but the period is removed from the holiday list of the
    ''' appointment's TimeZone.
    ''' </summary>
    Private Sub DeleteHolidayAppointment(ByVal appointmentToDelete As TimeZoneAppointment)
        Dim timeZoneInQuestion As TimeZone = appointmentToDelete.ValvivioTimeZone
        If timeZoneInQuestion IsNot Nothing AndAlso appointmentToDelete IsNot Nothing Then
            'remove time periods must be called before the delete method is called so that 
            '   if it is the last time period the delete event will fire for the parent site
            timeZoneInQuestion.RemoveHolidayTimePeriod(appointmentToDelete.TimePeriod)
        End If
    End Sub

    ''' <summary>
    ''' One handler serves whichever holiday view raised it. Paste and insert run in holiday mode,
    ''' and any Ctrl-only key is still marked handled, as in the weekly view.
    ''' </summary>
    Private Sub holiday_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim sView As ScheduleViewBase = TryCast(sender, ScheduleViewBase)
        If sView IsNot Nothing Then
            If e.KeyboardDevice.Modifiers = ModifierKeys.Control And e.Key = Key.C Then
                If sView.SelectedAppointments.Count = 0 Then
                    Me.SelectAppointments(sView)
                End If
                Me.CopyAppointments(sView)
            ElseIf e.KeyboardDevice.Modifiers = ModifierKeys.Control And e.Key = Key.V Then
                Me.PasteAppointments(sView, True)
            ElseIf e.KeyboardDevice.Modifiers = ModifierKeys.Control And e.Key = Key.N Then
                Me.InsertNewTimePeriod(sView, True)
            End If
        End If
        If e.KeyboardDevice.Modifiers = ModifierKeys.Control Then
            e.Handled = True
        End If
    End Sub
    '-------------
    'COMMON CODE
    '-------------
    Private Sub ClearAllSelections()
        ' Clears the single selection, the multi-selection and the selected slot in all four
        ' views.
        For Each s As ScheduleViewBase In {Me.schv, Me.holiday1Schv, Me.holiday2Schv, Me.holiday3Schv}
            s.SelectedAppointment = Nothing
            s.SelectedAppointments.Clear()
            s.SelectedSlot = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Adds every appointment whose start or end falls inside the selected slot, bounds included.
    ''' For a Mon 08:00–12:00 slot, Mon 07:00–09:00 is added because its end is inside, but Mon
    ''' 07:00–13:00 is not, since neither endpoint is. The existing selection is added to, not
    ''' cleared. The slot is always cleared at the end, even when there was none.
    ''' </summary>
    Private Sub SelectAppointments(ByVal sView As ScheduleViewBase)
        Dim slot As Slot = sView.SelectedSlot
        If slot IsNot Nothing Then
            For Each apo As TimeZoneAppointment In sView.AppointmentsSource
                If (apo.Start >= slot.Start And apo.Start <= slot.End) OrElse (apo.End >= slot.Start And apo.End <= slot.End) Then
                    sView.SelectedAppointments.Add(apo)
                End If
            Next
        End If
        sView.SelectedSlot = Nothing
    End Sub
    ''' <summary>
    ''' Replaces the clipboard list with the current selection. An occurrence contributes its master
    ''' appointment; items of other types are skipped. An empty selection leaves the list empty, and
    ''' any later paste then does nothing.
    ''' </summary>
    Private Sub CopyAppointments(ByVal sView As ScheduleViewBase)
        copiedAppointments.Clear()
        For Each selectedAppointment As Telerik.Windows.Controls.ScheduleView.IOccurrence In sView.SelectedAppointments
            If TypeOf selectedAppointment Is Telerik.Windows.Controls.ScheduleView.Occurrence Then
                copiedAppointments.Add(CType(CType(selectedAppointment, Telerik.Windows.Controls.ScheduleView.Occurrence).Appointment, TimeZoneAppointment))
            ElseIf TypeOf selectedAppointment Is TimeZoneAppointment Then
                copiedAppointments.Add(selectedAppointment)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds one period from the selected slot. A Wed 09:00–10:30 slot gives days 3, so 3.09:00:00
    ''' to 3.10:30:00. It is added only when CheckForOverlap, run in adding mode, returns False. In
    ''' holiday mode the holiday index passed is startTime.Days, the slot's day-of-week number.
    ''' Exceptions end up in a message box, and the slot is cleared afterwards either way.
    ''' </summary>
    Private Sub InsertNewTimePeriod(ByVal sView As ScheduleViewBase, Optional isHoliday As Boolean = False)
        Try
            Dim slot As Slot = sView.SelectedSlot
            If slot IsNot Nothing Then
                Dim vMod As TimeZoneViewModel = TryCast(Me.DataContext, TimeZoneViewModel)
                Dim startDayOfWeek As DayOfWeek = slot.Start.DayOfWeek
                Dim endDayOfWeek As DayOfWeek = slot.End.DayOfWeek
                Dim startTime As TimeSpan = New TimeSpan(startDayOfWeek, slot.Start.Hour, slot.Start.Minute, slot.Start.Second)
                Dim endTime As TimeSpan = New TimeSpan(endDayOfWeek, slot.End.Hour, slot.End.Minute, slot.End.Second)
                Dim newTimePeriod As TimePeriod = New TimePeriod(startDayOfWeek, startTime, endTime, endDayOfWeek)

                Dim hasPromptedUser As Boolean = False
                If Not isHoliday Then
                    If Not CheckForOverlap(True, vMod.TimeZone, newTimePeriod, hasPromptedUser) Then
                        vMod.TimeZone.AddTimePeriod(newTimePeriod)
                    End If
                Else
                    If Not CheckForOverlap(True, vMod.TimeZone, newTimePeriod, hasPromptedUser, startTime.Days) Then
                        vMod.TimeZone.AddHolidayTimePeriod(newTimePeriod, startTime.Days)
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, ResourceTools.GetResource("TimeZone"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        sView.SelectedSlot = Nothing
    End Sub
    ''' <summary>
    ''' Pastes the clipboard at the selected slot. It returns True when the user declines a merge
    ''' and False otherwise, including when the clipboard is empty or no slot is selected, in which
    ''' case nothing happens. The first copied appointment's start is moved to the slot start, and
    ''' the others keep their distance from it.
    ''' </summary>
    Private Function PasteAppointments(ByVal sView As ScheduleViewBase, Optional isHolidayScheduleView As Boolean = False) As Boolean
        Dim hasHadConflict As Boolean = False
        Dim overlapPromptMessage As String = String.Format("{0}{1}{2}", ResourceTools.GetResource("NewTimeBlocksWillMergeWithExisting"), Environment.NewLine, ResourceTools.GetResource("WouldYouLikeToContinue"))
        Dim msgTitle As String = ResourceTools.GetResource("TimeZone")
        Dim slot As Slot = sView.SelectedSlot
        If copiedAppointments.Count > 0 And slot IsNot Nothing Then
            Dim vMod As TimeZoneViewModel = TryCast(Me.DataContext, TimeZoneViewModel)

            'the difference between the original appointment and the destination.
            'it should never be zero b/c theres no way to select a slot of time where both the first appointment's start and end date and times are selected
            Dim dd As TimeSpan = slot.Start - copiedAppointments(0).Start

            Dim hasPromptedUser As Boolean = False
            Dim hasOverlap As Boolean = False

            If Not isHolidayScheduleView Then
                Dim tpL As New List(Of TimePeriod)

                For Each apo As TimeZoneAppointment In copiedAppointments
                    ' Pasting on top of the original yields an equal period, which the check
                    ' further down skips.
                    Dim oldTimeperiod As TimePeriod = apo.TimePeriod
                    ' Results outside 0 to 6 wrap by 7, so Friday (5) + 3 = 8 becomes 1
                    ' (Monday), and Saturday (6) + 1 = 7 becomes 0 (Sunday).
                    Dim apoStartDay As Integer = CInt(apo.StartDay.DayOfWeek) + dd.Days
                    If apoStartDay >= 7 Then
                        apoStartDay = apoStartDay - 7
                    ElseIf apoStartDay < 0 Then
                        apoStartDay = apoStartDay + 7
                    End If
                    Dim apoEndDay As Integer = CInt(apo.EndDay.DayOfWeek) + dd.Days
                    If apoEndDay >= 7 Then
                        apoEndDay = apoEndDay - 7
                    ElseIf apoEndDay < 0 Then
                        apoEndDay = apoEndDay + 7
                    End If

                    ' The TimeSpan constructor folds out-of-range parts into larger units. Copying
                    ' Mon 08:00–09:00 to a slot at Wed 10:00 gives dd = 2.02:00:00, so start
                    ' 3.10:00:00 and end 3.11:00:00. An hour of 23 + 2 = 25 carries into the next
                    ' day.
                    Dim apoStartTime As New TimeSpan(apoStartDay, apo.StartTime.Hour + dd.Hours, apo.StartTime.Minute + dd.Minutes, apo.StartTime.Second + dd.Seconds)
                    Dim apoEndTime As New TimeSpan(apoEndDay, apo.EndTime.Hour + dd.Hours, apo.EndTime.Minute + dd.Minutes, apo.EndTime.Second + dd.Seconds)
                    Dim tp As New TimePeriod(apoStartTime.Days, apoStartTime, apoEndTime, apoEndTime.Days)

                    If Not tp.Equals(oldTimeperiod) Then
                        tpL.Add(tp)
                        If vMod.TimeZone.CheckTimePeriodOverlap(tp) <> 0 Then
                            hasOverlap = True
                        End If
                    End If
                Next
                ' One prompt covers the whole batch, and then every period is added or none is.
                If Not hasOverlap OrElse MessageBox.Show(overlapPromptMessage, msgTitle, MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    'Add all the time periods together
                    For Each tp In tpL
                        vMod.TimeZone.AddTimePeriod(tp)
                    Next
                Else
                    hasHadConflict = True
                End If
            Else
                Dim newPasteTimePeriodsList As New List(Of TimePeriod)
                Dim vModHoliday As HolidayAppointmentViewModel = TryCast(sView.DataContext, HolidayAppointmentViewModel)
                If vModHoliday IsNot Nothing AndAlso copiedAppointments.Count > 0 Then
                    ' In holiday mode, pasted blocks are pinned to the view's own day instead of
                    ' following the slot's date.
                    Dim holidayDayOfWeek As DayOfWeek = vModHoliday.HolidayDayOfWeek

                    ' The Days part is taken from slot.Start.Day. When it differs from
                    ' holidayDayOfWeek, it is swapped for holidayDayOfWeek and the slot's time of
                    ' day is kept.
                    Dim proposedStartTime As TimeSpan = New TimeSpan(slot.Start.Day, slot.Start.Hour, slot.Start.Minute, slot.Start.Second)

                    If proposedStartTime.Days <> holidayDayOfWeek Then
                        proposedStartTime = proposedStartTime.Subtract(New TimeSpan(proposedStartTime.Days, 0, 0, 0, 0))
                        proposedStartTime = proposedStartTime.Add(New TimeSpan(holidayDayOfWeek, 0, 0, 0))
                    End If

                    ' This leaves only a time-of-day offset. For a slot at 14:00 and a first
                    ' copied start of 09:00, dd is 05:00:00.
                    dd = proposedStartTime - New TimeSpan(holidayDayOfWeek, copiedAppointments(0).StartTime.Hour, copiedAppointments(0).StartTime.Minute, copiedAppointments(0).StartTime.Second)

                    For Each apo As TimeZoneAppointment In copiedAppointments
                        ' The end day is counted from the calendar-date difference. For example,
                        ' start on the 4th and end on the 5th gives 1, so the pasted end lands one
                        ' day after holidayDayOfWeek.
                        Dim daysLaterFromAppointmentStart As Integer = (apo.End.Date - apo.Start.Date).Days
                        Dim oldStartTime As New TimeSpan(holidayDayOfWeek, apo.StartTime.Hour, apo.StartTime.Minute, apo.StartTime.Second)
                        Dim oldEndTime As New TimeSpan(holidayDayOfWeek + daysLaterFromAppointmentStart, apo.End.Hour, apo.End.Minute, apo.End.Second)
                        Dim newStartTime As TimeSpan = oldStartTime + dd
                        Dim newEndTime As TimeSpan = oldEndTime + dd
                        ' Blocks pushed off the holiday's day are dropped. With dd of 05:00:00, a
                        ' copied 21:00 start becomes 02:00 of the next day and is not pasted.
                        If newStartTime.Days = holidayDayOfWeek Then
                            Dim tp As New TimePeriod(newStartTime.Days, newStartTime, newEndTime, newEndTime.Days)
                            newPasteTimePeriodsList.Add(tp)
                            ' Overlap is checked per period only until the user has been prompted
                            ' once. A No answer stops the loop, and nothing is added. The index
                            ' passed to the check is newStartTime.Days, while the add uses
                            ' vModHoliday.HolidayNumber.
                            If Not hasPromptedUser AndAlso CheckForOverlap(True, vMod.TimeZone, tp, hasPromptedUser, newStartTime.Days) Then
                                hasHadConflict = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not hasHadConflict Then
                        For Each tp In newPasteTimePeriodsList
                            vMod.TimeZone.AddHolidayTimePeriod(tp, vModHoliday.HolidayNumber)
                        Next
                    End If
                End If
            End If
            ' Selections are cleared whether or not the paste went ahead.
            Me.ClearAllSelections()
        End If
        Return hasHadConflict
    End Function

    ''' <summary>
    ''' Pastes the clipboard onto a list of days instead of at a slot. Each copied block keeps its
    ''' time of day and its span in calendar days. The weekly branch gathers every period, checks
    ''' overlap and block length, and then adds all of them or none. The holiday branch places the
    ''' blocks on the view's HolidayDayOfWeek. It returns True when the user declined a merge or a
    ''' block was too long.
    ''' </summary>
    Private Function PasteAppointments(ByVal sView As ScheduleViewBase, ByVal daysToCopyTo As List(Of DayOfWeek), ByVal isWeekDayAppointment As Boolean, ByVal checkHolidayConflicts As Boolean) As Boolean
        Dim hasHadConflict As Boolean = False
        Dim overlapPromptMessage As String = String.Format("{0}{1}{2}", ResourceTools.GetResource("NewTimeBlocksWillMergeWithExisting"), Environment.NewLine, ResourceTools.GetResource("WouldYouLikeToContinue"))
        Dim msgTitle As String = ResourceTools.GetResource("TimeZone")
        Dim hasTooLongOfTimeBlockError As Boolean = False
        Dim hasOverlap As Boolean = False
        Dim hasDisplayedcopyPasteBigTimeBlockError As Boolean = False
        If copiedAppointments.Count > 0 Then
            Dim newPasteTimePeriodsList As New List(Of TimePeriod)
            If isWeekDayAppointment Then
                Dim vMod As TimeZoneViewModel = TryCast(Me.DataContext, TimeZoneViewModel)
                For Each apo As TimeZoneAppointment In copiedAppointments
                    Dim oldTimePeriod As TimePeriod = apo.TimePeriod
                    ' Only calendar dates count here. Mon 22:00 to Tue 02:00 gives 1, and Mon
                    ' 08:00 to Mon 17:00 gives 0.
                    Dim daysBetween As TimeSpan = New Date(apo.EndDay.Year, apo.EndDay.Month, apo.EndDay.Day) - New Date(apo.StartDay.Year, apo.StartDay.Month, apo.StartDay.Day)
                    Dim distanceFromEnd As Integer = daysBetween.Days
                    For Each targetDay As DayOfWeek In daysToCopyTo
                        Dim adjustedDayOfWeek As DayOfWeek = targetDay
                        ' No wrap by 7 is applied. A Friday target with a one-day span gives end
                        ' day 6, and a Saturday target gives 7.
                        Dim adjustedEndDay As Integer = targetDay + distanceFromEnd
                        Dim adjustedStartTimeSpan As New TimeSpan(adjustedDayOfWeek, apo.StartTime.Hour, apo.StartTime.Minute, apo.StartTime.Second)
                        Dim adjustedEndTimeSpan As New TimeSpan(adjustedEndDay, apo.EndTime.Hour, apo.EndTime.Minute, apo.EndTime.Second)
                        Dim adjustedTimePeriod As New TimePeriod(adjustedStartTimeSpan.Days, adjustedStartTimeSpan, adjustedEndTimeSpan, adjustedEndTimeSpan.Days)
                        If Not adjustedTimePeriod.Equals(oldTimePeriod) Then
                            newPasteTimePeriodsList.Add(adjustedTimePeriod)
                            ' The Integer overlap count converts to Boolean, so any nonzero count
                            ' counts as an overlap.
                            If vMod.TimeZone.CheckTimePeriodOverlap(adjustedTimePeriod) Then
                                hasOverlap = True
                            End If
                            ' The same time of day is tested against holiday indexes 0, 1 and 2,
                            ' built on Sunday, Monday and Tuesday with seconds dropped. A hit on
                            ' any of them feeds the single merge prompt.
                            If checkHolidayConflicts Then
                                Dim holidayTP1 As New TimePeriod(DayOfWeek.Sunday, New TimeSpan(adjustedTimePeriod.StartTime.Hours, adjustedTimePeriod.StartTime.Minutes, 0), New TimeSpan(adjustedTimePeriod.EndTime.Hours, adjustedTimePeriod.EndTime.Minutes, 0), adjustedTimePeriod.EndDay)
                                Dim holidayTP2 As New TimePeriod(DayOfWeek.Monday, New TimeSpan(adjustedTimePeriod.StartTime.Hours, adjustedTimePeriod.StartTime.Minutes, 0), New TimeSpan(adjustedTimePeriod.EndTime.Hours, adjustedTimePeriod.EndTime.Minutes, 0), adjustedTimePeriod.EndDay)
                                Dim holidayTP3 As New TimePeriod(DayOfWeek.Tuesday, New TimeSpan(adjustedTimePeriod.StartTime.Hours, adjustedTimePeriod.StartTime.Minutes, 0), New TimeSpan(adjustedTimePeriod.EndTime.Hours, adjustedTimePeriod.EndTime.Minutes, 0), adjustedTimePeriod.EndDay)
                                Dim hasOverlapOnHoliday1 As Boolean = vMod.TimeZone.CheckTimePeriodOverlap(holidayTP1, 0) <> 0
                                Dim hasOverlapOnHoliday2 As Boolean = vMod.TimeZone.CheckTimePeriodOverlap(holidayTP2, 1) <> 0
                                Dim hasOverlapOnHoliday3 As Boolean = vMod.TimeZone.CheckTimePeriodOverlap(holidayTP3, 2) <> 0
                                If hasOverlapOnHoliday1 Then
                                    hasOverlap = True
                                End If
                                If hasOverlapOnHoliday2 Then
                                    hasOverlap = True
                                End If
                                If hasOverlapOnHoliday3 Then
                                    hasOverlap = True
                                End If
                            End If
                            'check to make sure over the weekend we aren't pasting too long of a time block
                            If Not adjustedTimePeriod.CrossesOverSaturday Then
                                'if the tp doesn't cross over saturday we know that if the end day is less than 2 days away from the start day then it could be fine, if it is 2 or more days then we break out whereas if it is 1 day away
                                'then we also need to know if its a short enough time block
                                If (adjustedTimePeriod.EndDay - adjustedTimePeriod.Day) > 1 Then
                                    hasTooLongOfTimeBlockError = True
                                ElseIf (adjustedTimePeriod.EndDay - adjustedTimePeriod.Day) > 0 Then
                                    ' A one-day span is too long when the start's time of day is
                                    ' earlier than the end's. Mon 22:00 to Tue 02:00 passes, while
                                    ' Mon 08:00 to Tue 09:00 is rejected.
                                    Dim sTimeSpan As TimeSpan = New TimeSpan(adjustedTimePeriod.StartTime.Hours, adjustedTimePeriod.StartTime.Minutes, 0)
                                    Dim eTimeSpan As TimeSpan = New TimeSpan(adjustedTimePeriod.EndTime.Hours, adjustedTimePeriod.EndTime.Minutes, 0)
                                    If sTimeSpan < eTimeSpan Then
                                        hasTooLongOfTimeBlockError = True
                                    End If
                                End If
                            Else
                                ' When the period crosses Saturday, the same rule applies, but the
                                ' end day plus 7 is measured against the start day.
                                If ((adjustedTimePeriod.EndDay + 7) - adjustedTimePeriod.Day) > 1 Then
                                    hasTooLongOfTimeBlockError = True
                                ElseIf ((adjustedTimePeriod.EndDay + 7) - adjustedTimePeriod.Day) > 0 Then
                                    Dim sTimeSpan As TimeSpan = New TimeSpan(adjustedTimePeriod.StartTime.Hours, adjustedTimePeriod.StartTime.Minutes, 0)
                                    Dim eTimeSpan As TimeSpan = New TimeSpan(adjustedTimePeriod.EndTime.Hours, adjustedTimePeriod.EndTime.Minutes, 0)
                                    If sTimeSpan < eTimeSpan Then
                                        hasTooLongOfTimeBlockError = True
                                    End If
                                End If
                            End If
                            'if any of those cases are true we display a message and exit
                            If hasTooLongOfTimeBlockError Then
                                MessageBox.Show(ResourceTools.GetResource("copyPasteBigTimeBlockError"), msgTitle, MessageBoxButton.OK)
                                hasDisplayedcopyPasteBigTimeBlockError = True
                                ' Returns right away: nothing is added, no merge prompt is shown,
                                ' and the clipboard and selections stay as they are.
                                Return hasDisplayedcopyPasteBigTimeBlockError
                            End If
                        End If
                    Next
                Next
                'we should know if we wish to continue on by now, either we have a problem or we don't have a problem, if we have a problem then we must be able to continue on.
                If Not hasOverlap OrElse MessageBox.Show(overlapPromptMessage, msgTitle, MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    'Add all the time periods together
                    For Each newTimePeriod In newPasteTimePeriodsList
                        vMod.TimeZone.AddTimePeriod(newTimePeriod)
                    Next
                Else
                    hasHadConflict = True
                End If
            Else
                ' No offset and no overlap check apply here: each copied block is placed on the
                ' view's holiday day at its own time of day and added directly.
                Dim vModHoliday As HolidayAppointmentViewModel = TryCast(sView.DataContext, HolidayAppointmentViewModel)
                Dim holidayDayOfWeek As DayOfWeek = vModHoliday.HolidayDayOfWeek


                For Each apo As TimeZoneAppointment In copiedAppointments
                    Dim daysLaterFromAppointmentStart As Integer = (apo.End.Date - apo.Start.Date).Days
                    Dim oldStartTime As New TimeSpan(holidayDayOfWeek, apo.StartTime.Hour, apo.StartTime.Minute, apo.StartTime.Second)
                    ' The end day is the holiday day plus the copied block's calendar-day span, so
                    ' a block ending the next day still ends one day later.
                    Dim oldEndTime As New TimeSpan(holidayDayOfWeek + daysLaterFromAppointmentStart, apo.End.Hour, apo.End.Minute, apo.End.Second)
                    Dim newStartTime As TimeSpan = oldStartTime
                    Dim newEndTime As TimeSpan = oldEndTime
                    If newStartTime.Days = holidayDayOfWeek Then
                        Dim tp As New TimePeriod(newStartTime.Days, newStartTime, newEndTime, newEndTime.Days)
                        newPasteTimePeriodsList.Add(tp)
                    End If
                Next
                For Each tp In newPasteTimePeriodsList
                    vModHoliday.TimeZoneSettingsBySite.TimeZone.AddHolidayTimePeriod(tp, vModHoliday.HolidayNumber)
                Next
            End If
            ' After a declined merge the selections are kept.
            If Not hasHadConflict Then
                Me.ClearAllSelections()
            End If
        End If
        Return hasHadConflict
    End Function
    '------------------------
    'CONTEXT MENU OPTIONS
    '------------------------
#Region "SHV"
    'Main TimeZone(not holiday)
    Private Sub schv_insertNew_Click(sender As Object, e As RoutedEventArgs)
        ' The context-menu commands call the same helpers as the keyboard shortcuts.
        InsertNewTimePeriod(schv)
    End Sub
    Private Sub schv_select_Click(sender As Object, e As RoutedEventArgs)
        SelectAppointments(schv)
    End Sub
    Private Sub schv_paste_Click(sender As Object, e As RoutedEventArgs)
        PasteAppointments(schv)
    End Sub
    Private Sub schv_copy_Click(sender As Object, e As RoutedEventArgs)
        ' The menu copy always reselects from the slot, unlike Ctrl+C, which selects only when
        ' nothing is selected yet.
        SelectAppointments(schv)
        CopyAppointments(schv)
    End Sub
    Private Sub schv_copyMondayToFriday_Click(sender As Object, e As RoutedEventArgs)
        ' The work runs inside a WaitCursor scope that is disposed at End Using.
        Using New WaitCursor
            SelectAppointments(schv)
            CopyAppointments(schv)
            Dim daysToCopyTo As New List(Of DayOfWeek)({DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday})
            PasteAppointments(Me.schv, daysToCopyTo, True, False)
        End Using
    End Sub
    Private Sub schv_copyMondayToSunday_Click(sender As Object, e As RoutedEventArgs)
        Using New WaitCursor
            SelectAppointments(schv)
            CopyAppointments(schv)
            Dim daysToCopyTo As New List(Of DayOfWeek)({DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, DayOfWeek.Sunday})
            ' The list includes Saturday and Sunday; Sunday is day 0.
            PasteAppointments(Me.schv, daysToCopyTo, True, False)
        End Using
    End Sub
    Private Sub schv_copyToAll_Click(sender As Object, e As RoutedEventArgs)
        Using New WaitCursor
            SelectAppointments(schv)
            CopyAppointments(schv)
            Dim daysToCopyTo As New List(Of DayOfWeek)({DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, DayOfWeek.Sunday})
            ' Pastes to all seven days and also tests the holiday schedules for overlap. The
            ' holiday views are filled only when this returns False, meaning no block was too long
            ' and the user did not decline. The clipboard is not emptied by the weekly paste, so
            ' the three holiday pastes reuse it.
            Dim bcheckRet As Boolean = PasteAppointments(Me.schv, daysToCopyTo, True, True)
            If Not bcheckRet Then
                daysToCopyTo = New List(Of DayOfWeek)({DayOfWeek.Sunday})
                Dim dayToCopy2 As New List(Of DayOfWeek)({DayOfWeek.Monday})
                Dim dayToCopy3 As New List(Of DayOfWeek)({DayOfWeek.Tuesday})
                PasteAppointments(Me.holiday1Schv, daysToCopyTo, False, True)
                PasteAppointments(Me.holiday2Schv, dayToCopy2, False, True)
                PasteAppointments(Me.holiday3Schv, dayToCopy3, False, True)
            End If
        End Using
    End Sub
#End Region
#Region "Holiday1"
    'Holiday1 Schedule
    Private Sub holiday1Schv_insertNew_Click(sender As Object, e As RoutedEventArgs)
        ' Each holiday view's menu handlers pass True for holiday mode.
        InsertNewTimePeriod(holiday1Schv, True)
    End Sub
    Private Sub holiday1Schv_select_Click(sender As Object, e As RoutedEventArgs)
        SelectAppointments(holiday1Schv)
    End Sub
    Private Sub holiday1Schv_paste_Click(sender As Object, e As RoutedEventArgs)
        PasteAppointments(holiday1Schv, True)
    End Sub
    Private Sub holiday1Schv_copy_Click(sender As Object, e As RoutedEventArgs)
        SelectAppointments(holiday1Schv)
        CopyAppointments(holiday1Schv)
    End Sub
#End Region
#Region "Holiday2"
    'Holiday2 Schedule
    Private Sub holiday2Schv_insertNew_Click(sender As Object, e As RoutedEventArgs)
        InsertNewTimePeriod(holiday2Schv, True)
    End Sub
    Private Sub holiday2Schv_select_Click(sender As Object, e As RoutedEventArgs)
        SelectAppointments(holiday2Schv)
    End Sub
    Private Sub holiday2Schv_paste_Click(sender As Object, e As RoutedEventArgs)
        PasteAppointments(holiday2Schv, True)
    End Sub
    Private Sub holiday2Schv_copy_Click(sender As Object, e As RoutedEventArgs)
        SelectAppointments(holiday2Schv)
        CopyAppointments(holiday2Schv)
    End Sub
#End Region
#Region "Holiday3"
    'Holiday3 Schedule
    Private Sub holiday3Schv_insertNew_Click(sender As Object, e As RoutedEventArgs)
        InsertNewTimePeriod(holiday3Schv, True)
    End Sub
    Private Sub holiday3Schv_select_Click(sender As Object, e As RoutedEventArgs)
        SelectAppointments(holiday3Schv)
    End Sub
    Private Sub holiday3Schv_paste_Click(sender As Object, e As RoutedEventArgs)
        PasteAppointments(holiday3Schv, True)
    End Sub
    Private Sub holiday3Schv_copy_Click(sender As Object, e As RoutedEventArgs)
        SelectAppointments(holiday3Schv)
        CopyAppointments(holiday3Schv)
    End Sub
#End Region
    ''' <summary>
    ''' Clears the selection and slot of every view other than the one gaining focus, so only one
    ''' view keeps a selection at a time.
    ''' </summary>
    Private Sub schv_GotFocus(sender As Object, e As RoutedEventArgs) Handles schv.GotFocus, holiday1Schv.GotFocus, holiday2Schv.GotFocus, holiday3Schv.GotFocus
        For Each s As ScheduleViewBase In {Me.schv, Me.holiday1Schv, Me.holiday2Schv, Me.holiday3Schv}
            If Not Object.Equals(sender, s) Then
                s.SelectedAppointment = Nothing
                s.SelectedAppointments.Clear()
                s.SelectedSlot = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' A slot selection longer than 15 minutes inserts a period on mouse-up; exactly 15 minutes
    ''' does not. For a 09:00–09:30 drag, 30 minutes exceeds the threshold. Holiday mode is chosen
    ''' by whether the view's name contains "holiday", a case-sensitive test.
    ''' </summary>
    Private Sub schv_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim timeToCrossThreshold As TimeSpan = New TimeSpan(0, 15, 0)
        Dim sView As ScheduleViewBase = TryCast(sender, ScheduleViewBase)
        If sView IsNot Nothing Then
            If sView.SelectedSlot IsNot Nothing Then
                Dim selectedTime As TimeSpan = CType(sView.SelectedSlot, Slot).End - CType(sView.SelectedSlot, Slot).Start
                If selectedTime > timeToCrossThreshold Then
                    InsertNewTimePeriod(sView, CType(sender, FrameworkElement).Name.Contains("holiday"))
                End If
            End If
        End If
    End Sub

    '--------
    'COMMON
    '--------
    Private Sub holidaySchv_DialogClosing(sender As Object, e As CancelRoutedEventArgs) Handles holiday1Schv.DialogClosing, holiday2Schv.DialogClosing, holiday3Schv.DialogClosing
        ' DialogResult is a nullable Boolean, and a Nothing result compares as not True, so only
        ' an OK close is validated.
        If CType(e, CloseDialogEventArgs).DialogResult = True Then
            Dim s As ScheduleViewBase = CType(sender, ScheduleViewBase)
            ' Runs when a holiday view's dialog closes. A True result from CheckForOverlap cancels
            ' the close, so the dialog stays open with the user's edits. The holiday index passed
            ' is the start's day of week.
            Dim vMod As HolidayAppointmentViewModel = CType(CType(sender, ScheduleViewBase).DataContext, HolidayAppointmentViewModel)
            Dim appViewModel As AppointmentDialogViewModel = CType(e, DialogEventArgs).DialogViewModel
            Dim appointmentInQuestion As TimeZoneAppointment = TryCast(appViewModel.Occurrence.Appointment, TimeZoneAppointment)
            Dim newStartTime As TimeSpan = New TimeSpan(appointmentInQuestion.StartTime.DayOfWeek, appointmentInQuestion.StartTime.Hour, appointmentInQuestion.StartTime.Minute, appointmentInQuestion.StartTime.Second)
            Dim newEndTime As TimeSpan = New TimeSpan(appointmentInQuestion.EndTime.DayOfWeek, appointmentInQuestion.EndTime.Hour, appointmentInQuestion.EndTime.Minute, appointmentInQuestion.EndTime.Second)

            Dim proposedTimePeriod As New TimePeriod(appointmentInQuestion.StartTime.DayOfWeek, newStartTime, newEndTime, appointmentInQuestion.EndTime.DayOfWeek)
            Dim hasPromptedUser As Boolean = False
            If CheckForOverlap(s.IsAdding, vMod.TimeZoneSettingsBySite.TimeZone, proposedTimePeriod, hasPromptedUser, appointmentInQuestion.StartTime.DayOfWeek) Then
                e.Cancel = True
                e.Handled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' The weekly counterpart of holidaySchv_DialogClosing, with no holiday index. IsAdding tells
    ''' CheckForOverlap whether a new block or an edit is being closed.
    ''' </summary>
    Private Sub schv_DialogClosing(sender As Object, e As CancelRoutedEventArgs) Handles schv.DialogClosing
        If CType(e, CloseDialogEventArgs).DialogResult = True Then
            Dim s As ScheduleViewBase = CType(sender, ScheduleViewBase)

            Dim vMod As TimeZoneViewModel = CType(CType(sender, ScheduleViewBase).DataContext, TimeZoneViewModel)
            Dim appViewModel As AppointmentDialogViewModel = CType(e, DialogEventArgs).DialogViewModel
            Dim appointmentInQuestion As TimeZoneAppointment = TryCast(appViewModel.Occurrence.Appointment, TimeZoneAppointment)
            Dim newStartTime As TimeSpan = New TimeSpan(appointmentInQuestion.StartTime.DayOfWeek, appointmentInQuestion.StartTime.Hour, appointmentInQuestion.StartTime.Minute, appointmentInQuestion.StartTime.Second)
            Dim newEndTime As TimeSpan = New TimeSpan(appointmentInQuestion.EndTime.DayOfWeek, appointmentInQuestion.EndTime.Hour, appointmentInQuestion.EndTime.Minute, appointmentInQuestion.EndTime.Second)

            Dim proposedTimePeriod As New TimePeriod(appointmentInQuestion.StartTime.DayOfWeek, newStartTime, newEndTime, appointmentInQuestion.EndTime.DayOfWeek)
            Dim hasPromptedUser As Boolean = False
            If CheckForOverlap(s.IsAdding, vMod.TimeZone, proposedTimePeriod, hasPromptedUser) Then
                e.Cancel = True
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False if no overlap or if they want to merge the periods
    ''' Returns True if they don't want to merge the periods.
    ''' Allows them to bypass merge or not if this is an edit occuring or if it is a new entry.
    ''' Yes to merge their blocks. No and it considers it a fail-settings should not be changed.
    ''' </summary>
    Private Function CheckForOverlap(ByVal addingTimePeriod As Boolean, ByVal tz As TimeZone, ByVal proposedTimePeriod As TimePeriod, ByRef hasPrompted As Boolean, Optional holidayNumber As Integer = -1) As Boolean
        Dim hasHadConflict As Boolean = False
        Dim advancedGoAheadPromptMessage As String
        Dim overlapPromptMessage As String
        Dim overlapCount As Integer
        Dim msgTitle As String = ResourceTools.GetResource("TimeZone")
        If TimePeriod.IsZero(proposedTimePeriod) Then
            ' The format puts the resource text first, followed by a newline.
            advancedGoAheadPromptMessage = String.Format("{1}{0}", System.Environment.NewLine, ResourceTools.GetResource("EmptyTimeBlock"))
            MessageBox.Show(advancedGoAheadPromptMessage, msgTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            hasHadConflict = True
        ElseIf proposedTimePeriod.EndTime.Hours = 0 And proposedTimePeriod.EndTime.Minutes = 0 AndAlso tz.Type <> Enums.ScheduleTypes.eTimezone Then
            advancedGoAheadPromptMessage = String.Format("{1}{0}{0}{2}{0}", System.Environment.NewLine, ResourceTools.GetResource("NoEndTimeTimeBlock"), ResourceTools.GetResource("WouldYouLikeToContinue"))
            If MessageBox.Show(advancedGoAheadPromptMessage, msgTitle, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                hasHadConflict = True
            End If
        ElseIf proposedTimePeriod.StartTime.Hours = 0 And proposedTimePeriod.StartTime.Minutes = 0 AndAlso tz.Type <> Enums.ScheduleTypes.eTimezone Then
            advancedGoAheadPromptMessage = String.Format("{1}{0}{0}{2}{0}", System.Environment.NewLine, ResourceTools.GetResource("NoStartTimeTimeBlock"), ResourceTools.GetResource("WouldYouLikeToContinue"))
            If MessageBox.Show(advancedGoAheadPromptMessage, msgTitle, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                hasHadConflict = True
            End If
        End If


        ' The default of -1 selects the weekly overlap check; zero or more selects that holiday
        ' index.
        If holidayNumber < 0 Then
            overlapCount = tz.CheckTimePeriodOverlap(proposedTimePeriod)
        Else
            overlapCount = tz.CheckTimePeriodOverlap(proposedTimePeriod, holidayNumber)
        End If
        If addingTimePeriod AndAlso tz.Type = Enums.ScheduleTypes.eTimezone Then
            ' Any existing period on the same start day blocks the add, whether or not the times
            ' overlap.
            If tz.TimeZoneTimePeriods.Any(Function(x) x.Day = proposedTimePeriod.Day) Then
                MessageBox.Show(Utils.GetDataValidationResource("EPlexSchedules1TPperday"), ResourceTools.GetResource("TimeZone"), MessageBoxButton.OK, MessageBoxImage.Error)
                Return True
            End If
            ' Mon 22:00 to Mon 06:00 is rejected, while Mon 22:00 to Tue 06:00 passes this test.
            If proposedTimePeriod.Day = proposedTimePeriod.EndDay AndAlso proposedTimePeriod.StartTime >= proposedTimePeriod.EndTime Then
                'if Day = EndDay and StartTime >= EndTime then display error message
                MessageBox.Show(Utils.GetDataValidationResource("EPlexScheduleTPCannotCross"), ResourceTools.GetResource("TimeZone"), MessageBoxButton.OK, MessageBoxImage.Error)
                Return True
            End If
        End If
        ' When a block is being added, a single overlap prompts. Otherwise the prompt needs more
        ' than one overlap. Yes keeps any earlier result, and No makes the result True.
        ' hasPrompted is set only here, and it tells the holiday paste loop to stop checking.
        If (addingTimePeriod And overlapCount > 0) OrElse overlapCount > 1 Then
            hasPrompted = True
            overlapPromptMessage = String.Format("{0}{1}{2}", ResourceTools.GetResource("SpecifiedTimeOverlaps"), Environment.NewLine, ResourceTools.GetResource("WouldYouLikeToMergeTheseTimeBlocks"))
            If MessageBox.Show(overlapPromptMessage, msgTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                hasHadConflict = True
            End If
        End If
        Return hasHadConflict
    End Function

    Private Sub GlobalChk_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles GlobalChk.DataContextChanged
        ' Re-reads each Visibility binding from its source when a binding exists, so both elements
        ' reflect the new context right away.
        If GlobalChk.GetBindingExpression(VisibilityProperty) IsNot Nothing Then GlobalChk.GetBindingExpression(VisibilityProperty).UpdateTarget()
        If HolidayGB.GetBindingExpression(VisibilityProperty) IsNot Nothing Then HolidayGB.GetBindingExpression(VisibilityProperty).UpdateTarget()
    End Sub
    Private Sub Debug_Click(sender As Object, e As RoutedEventArgs)

        ' Opens a non-modal window holding a debug view over the same DataContext. SizeToContent
        ' is set to Manual so that the fixed 1024 by 800 size holds.
        Dim dialog As New ValvivioDialogWindow
        Dim debugControlInstance As New TimeZoneDebugControl
        debugControlInstance.DataContext = Me.DataContext
        dialog.Content = debugControlInstance
        dialog.Height = 800
        dialog.Width = 1024
        dialog.SizeToContent = SizeToContent.Manual
        dialog.Show()
    End Sub
End Class
