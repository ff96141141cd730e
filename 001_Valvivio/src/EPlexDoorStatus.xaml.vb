' Shows the state of one door device whose DataContext is an EPlexDoor, and drives its context
' menu through shared routed commands. PropertyHasChanged compares each ArmedStatus or Status
' change against the last value it saw and plays a sound on certain transitions. Loaded seeds
' those last-seen values, and Unloaded detaches the handler. Each command's CanExecute handler
' checks the bound device and, for some commands, the current thread principal's roles. Each
' Executed handler calls one door method and turns a SecurityException into a no-permission
' message and any other exception into a failure message.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Valvivio.Enums
' Threading.Thread below is System.Threading's; the System.Windows import would otherwise give System.Windows.Threading.
Imports Threading = System.Threading

Public Class EPlexDoorStatus

    ''' <summary>
    ''' Each command is one shared instance, so every tile of this type raises the same command
    ''' object. WPF routing decides which tile handles it, based on where in the visual tree the
    ''' command is invoked.
    ''' </summary>
    Public Shared TimedUnlockCommand As RoutedCommand = New RoutedCommand
    Public Shared IdentifyCommand As RoutedCommand = New RoutedCommand
    Public Shared PageCommand As RoutedCommand = New RoutedCommand
    Public Shared SyncCommand As RoutedCommand = New RoutedCommand
    Public Shared FullProgrammingCommand As RoutedCommand = New RoutedCommand
    Public Shared SyncClockCommand As RoutedCommand = New RoutedCommand
    Public Shared PutOutOfServiceCommand As RoutedCommand = New RoutedCommand
    Public Shared AuditCommand As RoutedCommand = New RoutedCommand
    Public Shared ToggleCommand As RoutedCommand = New RoutedCommand
    Public Shared PulseCommand As RoutedCommand = New RoutedCommand
    Public Shared RevertCommand As RoutedCommand = New RoutedCommand

    Private unlockUntilValue As DateTime
    ''' <summary>
    ''' This is typed as [Enum] so it can hold the boxed ArmedStatus value. Object.Equals then
    ''' compares both the enum type and the value.
    ''' </summary>
    Private oldArmedStatus As [Enum]
    Private oldStatus As [Enum]

#Region "Constructor"
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Initialize(RootElement, DeviceImage)

        ' LINQ First throws InvalidOperationException if no default image of type eDoor exists, so
        ' construction needs at least one.
        ListenToDefaultImage(ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = DeviceType.eDoor))

    End Sub

    Private Sub EPlexDoorStatus_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' The refresh timer runs only while the tile is visible and stops whenever it is hidden.
        Me.RefreshTimerEnabled = Me.IsVisible
    End Sub

    ''' <summary>
    ''' Until this runs, both last-seen fields are Nothing. A change reported earlier would
    ''' therefore differ from Nothing and could play a sound.
    ''' </summary>
    Private Sub EPlexDoorStatus_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        ' CType throws InvalidCastException if the DataContext is not an EPlexDoor. A Nothing
        ' DataContext fails on the property access instead.
        oldArmedStatus = CType(Me.DataContext, EPlexDoor).ArmedStatus
        oldStatus = CType(Me.DataContext, EPlexDoor).Status
    End Sub

    Protected Overrides Sub PropertyHasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

        ' Only these two property names matter here; notifications for any other property are
        ' ignored.
        Select Case e.PropertyName
            Case "ArmedStatus"
                ' A sound plays only on a real transition. If ArmedStatus is reported twice as
                ' Armed, the second report equals oldArmedStatus and stays silent.
                If Not Object.Equals(DirectCast(DataContext, EPlexDoor).ArmedStatus, oldArmedStatus) Then
                    If Object.Equals(DirectCast(DataContext, EPlexDoor).ArmedStatus, ArmedStatus.Armed) Then
                        'new Arm beep
                        My.Computer.Audio.Play(My.Resources.AuroraResources.DoorLock, AudioPlayMode.Background)
                    ElseIf Object.Equals(DirectCast(DataContext, EPlexDoor).ArmedStatus, ArmedStatus.DisarmedUnlocked) Then
                        ' Background mode returns at once, so the UI thread is not blocked while
                        ' the sound plays.
                        My.Computer.Audio.Play(My.Resources.AuroraResources.DoorUnlock, AudioPlayMode.Background)
                    End If
                    ' The last-seen value is updated on every change, including states that play
                    ' no sound. A door that goes Armed, then some other state, then Armed again
                    ' beeps on both arming transitions.
                    oldArmedStatus = DirectCast(DataContext, EPlexDoor).ArmedStatus
                End If
            Case "Status"
                If Not Object.Equals(DirectCast(DataContext, EPlexDoor).Status, oldStatus) Then
                    If Object.Equals(DirectCast(DataContext, EPlexDoor).Status, DeviceStatus.FormC) Then
                        'FormC beep
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If
                    ' Only a transition into FormC sounds. Leaving FormC just records the new
                    ' status, so the next entry into FormC sounds again.
                    oldStatus = DirectCast(DataContext, EPlexDoor).Status
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Expects the current principal to be a ValvivioPrincipal, because TryCast gives Nothing
    ''' otherwise and IsInRole is then called on it. The toggle item is shown if the user holds
    ''' either role, CanArm or CanDisarm.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        'set menu items visibility depending on permission
        If (TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanArm") OrElse
            TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanDisarm")) Then
            Me.ToggleDeviceMenuItem.Visibility = Windows.Visibility.Visible
        Else
            Me.ToggleDeviceMenuItem.Visibility = Windows.Visibility.Collapsed
        End If
        ' UpdateTarget makes the Pulse item re-read its Visibility binding's source now that the
        ' tile is loaded. This needs a binding on that property.
        Me.PulseMenuItem.GetBindingExpression(VisibilityProperty).UpdateTarget()
    End Sub

#End Region

#Region "ContextMenu"


    Private Sub ToggleCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Passes sender and args unchanged to the inherited toggle logic.
        Me.ToggleDevice(sender, e)
    End Sub

    Private Sub ToggleCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' The sender is typed Object, so DataContext is resolved at run time by late binding. A
        ' DataContext that is not a TogglableDevice yields Nothing and disables the command.
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        ' Toggle, Pulse, Page and SyncClock share exactly this test: the device is present and its
        ' ArmedStatus is not Both.
        If device IsNot Nothing AndAlso Not Object.Equals(device.ArmedStatus, ArmedStatus.Both) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub PulseCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        'pulse door
        Try
            ' The pulse goes through IDoor rather than EPlexDoor, so any DataContext implementing
            ' IDoor works here.
            CType(Me.DataContext, IDoor).Pulse()
        Catch ex As Security.SecurityException
            Dim caption As String = CType(ResourceTools.GetResource("Pulse", Nothing), String)
            ' The NoPermission resource is used as a format string, and the command's caption is
            ' inserted at {0}.
            Dim message As String = String.Format(ResourceTools.GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim errorMessage As String = CType(ResourceTools.GetResource("PulseError", Nothing), String)
            ' The logged text is "Pulse Error", the exception text and its stack trace, separated
            ' by newlines. Of these handlers, only Pulse writes to the error log.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Pulse Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(errorMessage, ResourceTools.GetResource("Pulse", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PulseCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        'enabled if armedstatus is not zero
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        If device IsNot Nothing AndAlso Not Object.Equals(device.ArmedStatus, ArmedStatus.Both) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub RevertCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Me.RevertDeviceStatus(sender, e)
    End Sub

    Private Sub RevertCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        ' Revert also needs the CanRevertToSchedule role. It asks IPrincipal directly, so it does
        ' not depend on ValvivioPrincipal.
        If device IsNot Nothing AndAlso Not Object.Equals(device.ArmedStatus, ArmedStatus.Both) AndAlso Threading.Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

#End Region

#Region "UI Events"

    Private Sub UnlockUntil_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        ' e.Source is the element that raised the routed event. Focus leaving any other kind of
        ' control does nothing.
        Dim relatedPicker As Telerik.Windows.Controls.RadDateTimePicker = TryCast(e.Source, Telerik.Windows.Controls.RadDateTimePicker)
        If relatedPicker IsNot Nothing Then
            Try
                ' Re-parses the picker's typed text with the current culture and writes the result
                ' back as the selected value. The value then follows what was typed even if the
                ' picker did not commit it.
                relatedPicker.SetValue(Telerik.Windows.Controls.RadDateTimePicker.SelectedValueProperty, DateTime.Parse(CStr(relatedPicker.GetValue(Telerik.Windows.Controls.RadDateTimePicker.DateTimeTextProperty))))
            Catch ex As Exception
                ' Any parse failure sets the value to five minutes from now. For example, text
                ' "abc" throws FormatException, and empty text gives Nothing to DateTime.Parse,
                ' which throws ArgumentNullException.
                relatedPicker.SetValue(Telerik.Windows.Controls.RadDateTimePicker.SelectedValueProperty, DateTime.Now.AddMinutes(5))
            End Try
        End If
    End Sub

#End Region

    Private Sub EPlexDoorStatus_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' Detaching PropertyHasChanged stops an unloaded tile from playing sounds for its door.
        If TypeOf Me.DataContext Is UniqueBase Then RemoveHandler DirectCast(Me.DataContext, UniqueBase).PropertyChanged, AddressOf PropertyHasChanged
    End Sub

    Private Sub RootElement_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

    End Sub

#Region "Context Menu"
    Private Sub PageCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        'page door
        Try
            ' CType throws if the DataContext is not an EPlexDoor. The general catch below turns
            ' that into the FailedToPage message.
            CType(Me.DataContext, EPlexDoor).Page()
        Catch ex As Security.SecurityException
            Dim caption As String = CType(ResourceTools.GetResource("Page", Nothing), String)
            Dim message As String = String.Format(ResourceTools.GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.GetResource("FailedToPage", Nothing), ResourceTools.GetResource("Page", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub PageCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        If device IsNot Nothing AndAlso Not Object.Equals(device.ArmedStatus, ArmedStatus.Both) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
    Private Sub SyncCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        'sync door
        Try
            ' Passing False here is the only difference from the full-programming command below,
            ' which calls the same method with True.
            CType(Me.DataContext, EPlexDoor).Sync(False)
        Catch ex As Security.SecurityException
            Dim caption As String = CType(ResourceTools.GetResource("Sync", Nothing), String)
            Dim message As String = String.Format(ResourceTools.GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.GetResource("FailedToSync", Nothing), ResourceTools.GetResource("Sync", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub SyncCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        If device IsNot Nothing Then
            If Not Object.Equals(device.ArmedStatus, ArmedStatus.Both) Then
                ' This is reached only for a present device not in ArmedStatus Both. Either role
                ' suffices, and every other path falls through to False below.
                If Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse
                Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Then 'master
                    e.CanExecute = True
                    Exit Sub
                End If
            End If
        End If
        e.CanExecute = False
    End Sub
    Private Sub FullProgrammingCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        'sync door FULL PROGRAM
        Try
            ' The full-programming command reuses the Sync resource strings, so its error messages
            ' match the plain sync's.
            CType(Me.DataContext, EPlexDoor).Sync(True)
        Catch ex As Security.SecurityException
            Dim caption As String = CType(ResourceTools.GetResource("Sync", Nothing), String)
            Dim message As String = String.Format(ResourceTools.GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.GetResource("FailedToSync", Nothing), ResourceTools.GetResource("Sync", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub FullProgrammingCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        If device IsNot Nothing Then
            If Not Object.Equals(device.ArmedStatus, ArmedStatus.Both) Then
                If Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse
                Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Then 'master
                    e.CanExecute = True
                    Exit Sub
                End If
            End If
        End If
        e.CanExecute = False
    End Sub
    Private Sub SyncClockCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        'Sync Eplex clock with computer time
        Try
            CType(Me.DataContext, EPlexDoor).SyncClock()
        Catch ex As Security.SecurityException
            Dim caption As String = CType(ResourceTools.GetResource("SyncClock", Nothing), String)
            Dim message As String = String.Format(ResourceTools.GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.GetResource("FailedToSyncClock", Nothing), ResourceTools.GetResource("SyncClock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub SyncClockCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        If device IsNot Nothing Then
            ' Clock sync needs no role, only a present device that is not in ArmedStatus Both.
            If Not Object.Equals(device.ArmedStatus, ArmedStatus.Both) Then
                e.CanExecute = True
                Exit Sub
            End If
        End If
        e.CanExecute = False
    End Sub
    Private Sub PutOutOfServiceCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' The confirmation comes first, and answering No leaves the door untouched. Because
            ' the dialog is inside the Try, an exception it raises gets the failure message too.
            If MessageBox.Show(ResourceTools.GetResource("ConfirmPutOutOfSerivce", Nothing), ResourceTools.GetResource("PutOutOfService", Nothing), MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
                'put door out of service
                CType(Me.DataContext, EPlexDoor).PutOutOfService()
            End If
        Catch ex As Security.SecurityException
            Dim caption As String = CType(ResourceTools.GetResource("PutOutOfService", Nothing), String)
            Dim message As String = String.Format(ResourceTools.GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.GetResource("FailedToPutOutOfService", Nothing), ResourceTools.GetResource("PutOutOfService", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub PutOutOfServiceCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Unlike the other commands, this checks no device, so Master or Administrator users see
        ' it enabled for any DataContext. If the DataContext is not an EPlexDoor, the cast in the
        ' Executed handler fails into the general catch.
        If Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse
           Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Then 'master
            e.CanExecute = True
            Exit Sub
        End If
        e.CanExecute = False
    End Sub
    Private Sub AuditCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' The messages below use literal text rather than resource lookups, unlike the other
            ' handlers.
            CType(Me.DataContext, EPlexDoor).Audit(10)
        Catch ex As Security.SecurityException
            Dim caption As String = "?Audit?"
            Dim message As String = String.Format(ResourceTools.GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show("?Audit?", "?Audit?", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub AuditCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        If device IsNot Nothing Then
            If Not Object.Equals(device.ArmedStatus, ArmedStatus.Both) Then
                ' Audit is gated like Sync: a present device not in ArmedStatus Both, plus the
                ' Master or Administrator role.
                If Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse
                Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Then 'master
                    e.CanExecute = True
                    Exit Sub
                End If
            End If
        End If
        e.CanExecute = False
    End Sub
#End Region

End Class
