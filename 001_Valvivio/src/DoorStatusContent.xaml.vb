' Code-behind for a door status view that lets the user lock or unlock all doors of a panel, and
' arm, disarm, pulse, timed-unlock or revert a single device. A one-second DispatcherTimer is
' created on first use and refreshes every door of the view model's selected panel while text mode
' is checked. Each action runs on the object in the DataContext of the element that raised the
' event. The CanExecute handlers enable a command only when the current thread principal has the
' matching role and the device's status is not Unknown. A SecurityException shows a no-permission
' message and any other failure shows a generic error box. The date-time picker handlers keep the
' timed-unlock target in unlockUntilValue, which is used when a command carries no parameter.
Imports System.Security
Imports System.Windows
Imports System.Windows.Input
Imports Telerik.Windows
Imports Valvivio.Enums
Imports Telerik.Windows.Controls
Imports Valvivio.ResourceTools

Partial Public Class DoorStatusContent
    ''' <summary>
    ''' Last end time chosen in the unlock-until picker; it stays at DateTime's default value until
    ''' a selection arrives.
    ''' </summary>
    Private unlockUntilValue As DateTime

    Private _refreshTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Creates, hooks and starts the timer on first access, so the first read starts it. Unchecking
    ''' text mode or unloading before any check therefore creates the timer and stops it straight
    ''' away.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As System.Windows.Threading.DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New System.Windows.Threading.DispatcherTimer()
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Does nothing unless the DataContext is a DoorStatusViewModel with a selected panel; that
    ''' panel is cast to ACU, and the cast throws for any other type.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim status = TryCast(DataContext, DoorStatusViewModel)
        If status IsNot Nothing AndAlso status.SelectedPanel IsNot Nothing Then
            For Each d In CType(status.SelectedPanel, ACU).Doors
                d.RefreshStatus()
            Next
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Shared routed commands for XAML bindings; each is paired below with an Executed handler and
    ''' a role-checking CanExecute handler.
    ''' </summary>
    Public Shared ArmCommand As New RoutedCommand
    Public Shared DisarmCommand As New RoutedCommand
    Public Shared PulseCommand As New RoutedCommand
    Public Shared TimedUnlockCommand As New RoutedCommand
    Public Shared RevertCommand As New RoutedCommand

    Private Sub LockAll_Click(sender As Object, e As RoutedEventArgs) Handles LockAll.Click
        Try
            ' The button's own DataContext must be the panel; lock passes False and unlock passes
            ' True to the same call.
            CType(sender.datacontext, ACU).DoorArmedStatusAll(False)
        Catch ex As SecurityException
            Dim caption = CType(LocalizationExtension.GetResource("LockAll", Nothing), String)
            MessageBox.Show(String.Format(CType(LocalizationExtension.GetResource("NoPermission", Nothing), String), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(LocalizationExtension.GetResource("Toggle", Nothing), String), CType(LocalizationExtension.GetResource("LockAll", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub UnlockAll_Click(sender As Object, e As RoutedEventArgs) Handles UnlockAll.Click
        Try
            CType(sender.datacontext, ACU).DoorArmedStatusAll(True)
        Catch ex As SecurityException
            Dim caption = CType(LocalizationExtension.GetResource("UnlockAll", Nothing), String)
            MessageBox.Show(String.Format(CType(LocalizationExtension.GetResource("NoPermission", Nothing), String), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(LocalizationExtension.GetResource("Toggle", Nothing), String), CType(LocalizationExtension.GetResource("UnlockAll", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ToggleDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' The element that raised the command supplies the device. Arm and disarm both route
            ' here, so the result depends on the device's current state rather than on which
            ' command ran.
            CType(e.OriginalSource.DataContext, TogglableDevice).ToggleArmedStatus()
        Catch ex As SecurityException
            ' Unlike the other handlers, this caption also includes the exception's message.
            Dim caption = String.Format("{0} - {1}", LocalizationExtension.GetResource("ToggleDevice", Nothing), ex.Message)
            MessageBox.Show(String.Format(CType(LocalizationExtension.GetResource("NoPermission", Nothing), String), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(LocalizationExtension.GetResource("CannotToggle", Nothing), String), CType(LocalizationExtension.GetResource("ToggleDevice", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PulseDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, Door).Pulse()
        Catch ex As SecurityException
            Dim caption = CType(LocalizationExtension.GetResource("Pulse", Nothing), String)
            MessageBox.Show(String.Format(CType(LocalizationExtension.GetResource("NoPermission", Nothing), String), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(LocalizationExtension.GetResource("CannotPulse", Nothing), String), CType(LocalizationExtension.GetResource("Pulse", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub RevertDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, TogglableDevice).RevertToTimeZoneAssignedStatus()
        Catch ex As SecurityException
            Dim caption = CType(LocalizationExtension.GetResource("Toggle", Nothing), String)
            MessageBox.Show(String.Format(CType(LocalizationExtension.GetResource("NoPermission", Nothing), String), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(LocalizationExtension.GetResource("CannotRevert", Nothing), String), CType(LocalizationExtension.GetResource("Toggle", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' When the command has no parameter, the last value from the picker is used; a bound
            ' parameter replaces it.
            CType(e.OriginalSource.DataContext, Door).TimedUnlock(If(e.Parameter Is Nothing, unlockUntilValue, CInt(e.Parameter)))
        Catch ex As SecurityException
            Dim caption = CType(LocalizationExtension.GetResource("TimedUnlock", Nothing), String)
            MessageBox.Show(String.Format(CType(LocalizationExtension.GetResource("NoPermission", Nothing), String), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(LocalizationExtension.GetResource("CannotTimedUnlock", Nothing), String), CType(LocalizationExtension.GetResource("TimedUnlock", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Requires the source's DataContext to be a TogglableDevice, because DirectCast throws
        ' otherwise. A device whose status is Unknown stays disabled even for a user holding the
        ' role.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanTimed") AndAlso Not Object.Equals(DirectCast(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub ArmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Shares ToggleDevice with disarm; only the CanExecute role check tells the two commands
        ' apart.
        ToggleDevice(sender, e)
    End Sub

    Private Sub ArmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Same pattern as the timed-unlock check, but gated on the arm role.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso Not Object.Equals(DirectCast(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DisarmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    Private Sub DisarmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso Not Object.Equals(DirectCast(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub PulseCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        PulseDevice(sender, e)
    End Sub

    Private Sub PulseCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanPulse") AndAlso Not Object.Equals(DirectCast(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub RevertCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        RevertDevice(sender, e)
    End Sub

    Private Sub RevertCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") AndAlso Not Object.Equals(DirectCast(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    ''' <summary>
    ''' Copies a valid picker selection into both the picker text and unlockUntilValue. A cleared
    ''' selection leaves the previous value unchanged.
    ''' </summary>
    Private Sub UnlockUntil_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim dateTimePicker = CType(e.OriginalSource, RadDateTimePicker)
        If Not dateTimePicker.SelectedValue.HasValue Then Exit Sub
        dateTimePicker.DateTimeText = CType(dateTimePicker.SelectedValue, DateTime)
        unlockUntilValue = dateTimePicker.SelectedValue.Value
    End Sub

    ''' <summary>
    ''' Runs on every visibility change, both show and hide, and resets the allowed window each
    ''' time. For example, at 14:00 the range becomes 14:05 today to 14:00 seven days later, and the
    ''' selection jumps to 14:05.
    ''' </summary>
    Private Sub UnlockUntil_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        Dim dateTimePicker = TryCast(sender, RadDateTimePicker)
        If dateTimePicker IsNot Nothing Then
            Dim now = DateTime.Now
            dateTimePicker.DisplayDateStart = now.AddMinutes(5)
            dateTimePicker.DisplayDateEnd = now.AddDays(7)
            dateTimePicker.SelectedValue = dateTimePicker.DisplayDateStart
        End If
    End Sub

    Private Sub UnlockUntil_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Uses e.Source rather than the sender, so only a picker that raised the event itself is
        ' handled.
        Dim dateTimePicker = TryCast(e.Source, RadDateTimePicker)
        If dateTimePicker IsNot Nothing Then
            Try
                ' Re-parses whatever the user typed so that typed text, and not only calendar
                ' picks, updates SelectedValue. That update then passes back through the selection
                ' handler.
                dateTimePicker.SetValue(RadDateTimePicker.SelectedValueProperty, DateTime.Parse(CType(dateTimePicker.GetValue(RadDateTimePicker.DateTimeTextProperty), String)))
            Catch ex As Exception
                ' Unparseable text falls back to five minutes from now, the same default the
                ' visibility handler uses. For example, typing "abc" at 14:00 gives 14:05.
                dateTimePicker.SetValue(RadDateTimePicker.SelectedValueProperty, DateTime.Now.AddMinutes(5))
            End Try
        End If
    End Sub

    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        ' Stopping keeps the timer instance, so checking again restarts the same one-second
        ' refresh.
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Stops polling first so that no tick refreshes doors after the view model is disposed.
    ''' </summary>
    Private Sub DoorStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RefreshTimer.Stop()
        Dim dataModel = TryCast(DataContext, DoorStatusViewModel)
        If dataModel IsNot Nothing Then
            dataModel.Dispose()
        End If
    End Sub

End Class
