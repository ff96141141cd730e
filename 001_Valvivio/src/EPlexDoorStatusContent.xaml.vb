' Code-behind for a door-status view that lets an operator lock, unlock, sync, pulse, page and
' otherwise command the doors of a door group, and keeps their status current. Command handlers
' read the target object from the DataContext of the element that raised the event, call one
' method on it, and turn failures into localized message boxes. A SecurityException shows the
' "NoPermission" text formatted with the action's title, and any other exception shows an
' action-specific failure text. Each CanExecute handler decides availability from the device's
' ArmedStatus and the current thread principal's roles. A lazily created one-second timer polls
' door status and is started and stopped by the text-mode toggle and on unload.
Imports System.Threading
Imports System.Security
Imports Telerik.Windows.Controls
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.ResourceTools
Imports System.Windows.Threading
Imports System.Windows.Input
Imports System.Windows

Partial Public Class EPlexDoorStatusContent
    ''' <summary>
    ''' Holds the last date picked in the unlock-until picker; only the SelectionChanged handler
    ''' writes it.
    ''' </summary>
    Private unlockUntilValue As Date
    ''' <summary>
    ''' Backing field for RefreshTimer; stays Nothing until the property is first read.
    ''' </summary>
    Private _refreshTimer As DispatcherTimer

    ''' <summary>
    ''' Shared command instances, so every instance of this control and its command bindings use the
    ''' same RoutedCommand objects.
    ''' </summary>
    Public Shared ArmCommand As New RoutedCommand
    Public Shared DisarmCommand As New RoutedCommand
    Public Shared PulseCommand As New RoutedCommand
    Public Shared TimedUnlockCommand As New RoutedCommand
    Public Shared RevertCommand As New RoutedCommand
    Public Shared IdentifyCommand As New RoutedCommand
    Public Shared PageCommand As New RoutedCommand
    Public Shared SyncCommand As New RoutedCommand
    Public Shared FullProgrammingCommand As New RoutedCommand
    Public Shared SyncClockCommand As New RoutedCommand
    Public Shared PutOutOfServiceCommand As New RoutedCommand

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Creates the timer on first read and starts it at once, so any first access starts polling,
    ''' even one made only to call Stop. Later reads return the same instance, so the Tick handler
    ''' is attached only once.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If

            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Runs on each one-second tick on the dispatcher thread. It does nothing unless the
    ''' DataContext is an EPlexDoorStatusViewModel with a selected door group.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim model As EPlexDoorStatusViewModel = TryCast(Me.DataContext, EPlexDoorStatusViewModel)

        If model IsNot Nothing Then


            If model.SelectedDoorGroup IsNot Nothing Then
                ' Calls RefreshStatus on every assigned door of the selected group, one after
                ' another, so a slow door delays the remaining doors and the UI thread.
                For Each door As EPlexDoor In model.SelectedDoorGroup.AssignedDoors
                    door.RefreshStatus()
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Uses the group bound to the clicked button and calls EPlexArmedStatusAll with False, where
    ''' UnlockAll passes True. A DataContext that is not a DoorGroup throws an InvalidCastException,
    ''' which the general catch reports with the "Toggle" text.
    ''' </summary>
    Private Sub LockAll_Click(sender As Object, e As RoutedEventArgs) Handles LockAll.Click
        Try
            ' sender.datacontext is late-bound on an Object, so the member is found at run time,
            ' not at compile time.
            CType(sender.datacontext, DoorGroup).EPlexArmedStatusAll(False)
        Catch ex As SecurityException
            Dim header As String = CStr(LocalizationExtension.GetResource("LockAll", Nothing))
            MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), header)), header, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("Toggle", Nothing)), CStr(LocalizationExtension.GetResource("LockAll", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors LockAll_Click with True as the argument and "UnlockAll" as the message title.
    ''' </summary>
    Private Sub UnlockAll_Click(sender As Object, e As RoutedEventArgs) Handles UnlockAll.Click
        Try
            CType(sender.datacontext, DoorGroup).EPlexArmedStatusAll(True)
        Catch ex As SecurityException
            Dim header As String = CStr(LocalizationExtension.GetResource("UnlockAll", Nothing))
            MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), header)), header, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("Toggle", Nothing)), CStr(LocalizationExtension.GetResource("UnlockAll", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike lock and unlock, sync-all asks for confirmation before it acts.
    ''' </summary>
    Private Sub SyncAll_Click(sender As Object, e As RoutedEventArgs) Handles SyncAll.Click
        Try
            ' The last argument makes No the default button, so pressing Enter on the warning
            ' cancels the sync.
            If MessageBox.Show(CStr(LocalizationExtension.GetResource("EPlexSyncAllWarning", Nothing)), CStr(LocalizationExtension.GetResource("SyncAll", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then
                CType(sender.datacontext, DoorGroup).SyncAll()
            End If
        Catch ex As SecurityException
            Dim header As String = CStr(LocalizationExtension.GetResource("SyncAll", Nothing))
            MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), header)), header, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("FailedToSync", Nothing)), CStr(LocalizationExtension.GetResource("SyncAll", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by ArmCommand and DisarmCommand. Both call ToggleArmedStatus, so the device's current
    ''' state, not the command, decides the direction of the change.
    ''' </summary>
    Private Sub ToggleDevice(sender As Object, e As RoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, TogglableDevice).ToggleArmedStatus()
        Catch ex As SecurityException
            ' Only this handler puts the exception message into the title, for example
            ' "<ToggleDevice text> - <message>", and that combined title is also passed into the
            ' NoPermission format.
            Dim header As String = String.Format("{0} - {1}", LocalizationExtension.GetResource("ToggleDevice", Nothing), ex.Message)
            MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), header)), header, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("CannotToggle", Nothing)), CStr(LocalizationExtension.GetResource("ToggleDevice", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The DataContext is cast to IDoor here, while PulseCommand_CanExecute checks for
    ''' TogglableDevice, so a device can pass that check and still fail the cast, which shows
    ''' "CannotPulse".
    ''' </summary>
    Private Sub PulseDevice(sender As Object, e As RoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, IDoor).Pulse()
        Catch ex As SecurityException
            Dim header As String = CStr(LocalizationExtension.GetResource("Pulse", Nothing))
            MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), header)), header, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("CannotPulse", Nothing)), CStr(LocalizationExtension.GetResource("Pulse", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Calls RevertToTimeZoneAssignedStatus and reuses the "Toggle" title in both error messages.
    ''' </summary>
    Private Sub RevertDevice(sender As Object, e As RoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, TogglableDevice).RevertToTimeZoneAssignedStatus()
        Catch ex As SecurityException
            Dim header As String = CStr(LocalizationExtension.GetResource("Toggle", Nothing))
            MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), header)), header, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("CannotRevert", Nothing)), CStr(LocalizationExtension.GetResource("Toggle", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Arm and Disarm share one action; they differ only in the role their CanExecute checks.
    ''' </summary>
    Private Sub ArmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    ''' <summary>
    ''' Enabled only when the source's DataContext is a TogglableDevice, its ArmedStatus is not
    ''' Unknown and the principal has the "CanArm" role.
    ''' </summary>
    Private Sub ArmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim model As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        ' AndAlso short-circuits, so when model is Nothing, ArmedStatus is never read.
        If model IsNot Nothing AndAlso Not Object.Equals(model.ArmedStatus, Enums.ArmedStatus.Unknown) AndAlso Thread.CurrentPrincipal.IsInRole("CanArm") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DisarmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    ''' <summary>
    ''' Same rule as ArmCommand_CanExecute, with the "CanDisarm" role.
    ''' </summary>
    Private Sub DisarmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim model As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        If model IsNot Nothing AndAlso Not Object.Equals(model.ArmedStatus, Enums.ArmedStatus.Unknown) AndAlso Thread.CurrentPrincipal.IsInRole("CanDisarm") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub PulseCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        PulseDevice(sender, e)
    End Sub

    ''' <summary>
    ''' Same device and status test as arming, with the "CanPulse" role.
    ''' </summary>
    Private Sub PulseCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim model As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        If model IsNot Nothing AndAlso Not Object.Equals(model.ArmedStatus, Enums.ArmedStatus.Unknown) AndAlso Thread.CurrentPrincipal.IsInRole("CanPulse") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub RevertCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        RevertDevice(sender, e)
    End Sub

    ''' <summary>
    ''' Same device and status test, with the "CanRevertToSchedule" role.
    ''' </summary>
    Private Sub RevertCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim model As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)

        If model IsNot Nothing AndAlso Not Object.Equals(model.ArmedStatus, Enums.ArmedStatus.Unknown) AndAlso Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    ''' <summary>
    ''' The picker's selected value is copied into both its displayed text and unlockUntilValue, so
    ''' both follow the latest selection.
    ''' </summary>
    Private Sub UnlockUntil_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim selected As RadDateTimePicker = CType(e.OriginalSource, RadDateTimePicker)
        ' A Date assigned to DateTimeText becomes text by implicit late-bound conversion.
        selected.DateTimeText = CType(selected.SelectedValue, Date)
        unlockUntilValue = CType(selected.SelectedValue, Date)
    End Sub

    ''' <summary>
    ''' Turns typed text back into a selected value when the picker loses focus. e.Source must be a
    ''' RadDateTimePicker, or nothing happens.
    ''' </summary>
    Private Sub UnlockUntil_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim selected As RadDateTimePicker = TryCast(e.Source, RadDateTimePicker)
        If selected IsNot Nothing Then
            Try
                ' Parsing uses the current culture through DateTime.Parse, so the text must match
                ' the machine's date format.
                selected.SetValue(RadDateTimePicker.SelectedValueProperty, DateTime.Parse(selected.GetValue(RadDateTimePicker.DateTimeTextProperty)))
            Catch ex As Exception
                ' Any parse failure, such as empty or unreadable text, falls back to five minutes
                ' from now; at 10:00 the picker receives 10:05.
                selected.SetValue(RadDateTimePicker.SelectedValueProperty, DateTime.Now.AddMinutes(5))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Calls Page on an EPlexDoor, and the catches map errors to the "Page" messages.
    ''' </summary>
    Private Sub PageCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, EPlexDoor).Page()
        Catch ex As SecurityException
            Dim header As String = CStr(LocalizationExtension.GetResource("Page", Nothing))
            MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), header)), header, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("FailedToPage", Nothing)), CStr(LocalizationExtension.GetResource("Page", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Requires only a known ArmedStatus on a TogglableDevice; no role is checked for paging.
    ''' </summary>
    Private Sub PageCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim model As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        If model IsNot Nothing AndAlso Not Object.Equals(model.ArmedStatus, Enums.ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    ''' <summary>
    ''' Sync(False) is the ordinary sync. FullProgrammingCommand calls the same method with True.
    ''' </summary>
    Private Sub SyncCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, EPlexDoor).Sync(False)
        Catch ex As SecurityException
            Dim header As String = CStr(LocalizationExtension.GetResource("Sync", Nothing))
            MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), header)), header, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("FailedToSync", Nothing)), CStr(LocalizationExtension.GetResource("Sync", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Enabled when the device status is known and the principal has either the "Master" or the
    ''' "Administrator" role. Every other path falls through to False.
    ''' </summary>
    Private Sub SyncCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim model As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)

        If model IsNot Nothing AndAlso Not Object.Equals(model.ArmedStatus, Enums.ArmedStatus.Unknown) Then
            If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
                e.CanExecute = True
                Exit Sub
            End If
        End If

        e.CanExecute = False

    End Sub

    ''' <summary>
    ''' Same error handling and titles as SyncCommand_Executed; only the True argument to Sync
    ''' differs.
    ''' </summary>
    Private Sub FullProgrammingCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, EPlexDoor).Sync(True)
        Catch ex As SecurityException
            Dim header As String = CStr(LocalizationExtension.GetResource("Sync", Nothing))
            MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), header)), header, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("FailedToSync", Nothing)), CStr(LocalizationExtension.GetResource("Sync", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same rule as SyncCommand_CanExecute: a known status and the Master or Administrator
    ''' role.
    ''' </summary>
    Private Sub FullProgrammingCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim model As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)

        If model IsNot Nothing AndAlso Not Object.Equals(model.ArmedStatus, Enums.ArmedStatus.Unknown) Then
            If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
                e.CanExecute = True
                Exit Sub
            End If
        End If

        e.CanExecute = False

    End Sub

    ''' <summary>
    ''' Calls SyncClock and reports errors under the "SyncClock" title.
    ''' </summary>
    Private Sub SyncClockCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, EPlexDoor).SyncClock()
        Catch ex As SecurityException
            Dim header As String = CStr(LocalizationExtension.GetResource("SyncClock", Nothing))
            MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), header)), header, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("FailedToSyncClock", Nothing)), CStr(LocalizationExtension.GetResource("SyncClock", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' As with paging, only the device type and a known ArmedStatus are checked, with no role.
    ''' </summary>
    Private Sub SyncClockCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim model As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        If model IsNot Nothing AndAlso Not Object.Equals(model.ArmedStatus, Enums.ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation before calling PutOutOfService. Answering No leaves the door untouched
    ''' and shows nothing.
    ''' </summary>
    Private Sub PutOutOfServiceCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' No default button is passed, so MessageBox uses its own default for a Yes/No prompt.
            If MessageBox.Show(CStr(LocalizationExtension.GetResource("ConfirmPutOutOfSerivce", Nothing)), CStr(LocalizationExtension.GetResource("PutOutOfService", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
                CType(e.OriginalSource.DataContext, EPlexDoor).PutOutOfService()
            End If
        Catch ex As SecurityException
            Dim header As String = CStr(LocalizationExtension.GetResource("PutOutOfService", Nothing))
            MessageBox.Show(CStr(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), header)), header, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("FailedToPutOutOfService", Nothing)), CStr(LocalizationExtension.GetResource("PutOutOfService", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Checks only the Master or Administrator role and does not inspect the DataContext, so a
    ''' wrong type shows up only when Executed casts it.
    ''' </summary>
    Private Sub PutOutOfServiceCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub


    ''' <summary>
    ''' Stops polling. If the timer did not exist yet, reading RefreshTimer creates and starts it
    ''' first, and Stop then halts it.
    ''' </summary>
    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Stop()
    End Sub

    ''' <summary>
    ''' Starts the timer, or resumes it if it was stopped; on first access the property has already
    ''' started it.
    ''' </summary>
    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Stops the polling timer and disposes the view model when the control leaves the visual tree,
    ''' so the timer no longer reaches a disposed model.
    ''' </summary>
    Private Sub EPlexDoorStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RefreshTimer.Stop()
        Dim vm As EPlexDoorStatusViewModel = TryCast(DataContext, EPlexDoorStatusViewModel)
        If vm IsNot Nothing Then
            ' The view model is disposed here, so a control that is loaded again needs a new
            ' DataContext before it can use one.
            vm.Dispose()
        End If
    End Sub
End Class
