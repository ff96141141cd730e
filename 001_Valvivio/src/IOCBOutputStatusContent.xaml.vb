' Code-behind for a WPF pane that shows the IOCB outputs of the selected ACU panel and lets the
' user switch all of them on or off, or arm, disarm, pulse or revert one device. The four shared
' routed commands each have an Executed handler and a CanExecute handler. Executed hands off to
' ToggleDevice, PulseDevice or RevertDevice, which read the device from the DataContext of the
' element that raised the command. CanExecute checks a role on the current thread principal and
' the device's armed status. Failures become localized message boxes, with a separate permission
' message for SecurityException. A one-second DispatcherTimer refreshes each output's status; the
' text-mode check box starts and stops it, and unloading stops it and disposes the view model.
Imports Valvivio.Enums
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Input
Imports Valvivio.Lib.Utilities
Imports Valvivio.ResourceTools
Imports Valvivio.ResourceTools.LocalizationExtension

Public Class IOCBOutputStatusContent
    Public Shared ArmCommand As New RoutedCommand
    Public Shared DisarmCommand As New RoutedCommand
    Public Shared PulseCommand As New RoutedCommand
    Public Shared RevertCommand As New RoutedCommand
    Private _refreshTimer As DispatcherTimer
    ''' <summary>
    ''' Lazy getter: the first access creates the timer, hooks Tick, sets the interval and starts
    ''' it. So even a first call that only wants Stop briefly starts the timer before stopping it.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                ' Hours, minutes, seconds: a tick every 1 second.
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Runs on the UI dispatcher at each tick. It does nothing when the DataContext is not the view
    ''' model or no panel is selected. DirectCast requires SelectedPanel to be an ACU and throws
    ''' otherwise.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim oViewModel As IOCBOutputStatusViewModel = TryCast(Me.DataContext, IOCBOutputStatusViewModel)
        If oViewModel IsNot Nothing Then
            If oViewModel.SelectedPanel IsNot Nothing Then
                For Each oDevice As IOCB In DirectCast(oViewModel.SelectedPanel, ACU).IOCBOutputs
                    oDevice.RefreshStatus()
                Next
            End If
        End If
    End Sub

    Private Sub AllOn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AllOn.Click
        Try
            ' The button's DataContext is the pane's view model; its selected panel is the ACU. The
            ' second argument True turns every output on; AllOff passes False.
            DirectCast(sender.datacontext.SelectedPanel, ACU).IOCBToggleAll(True, True)
        Catch ex As Security.SecurityException
            ' The caption doubles as argument {0} of the NoPermission resource, so the message
            ' names the action that was refused.
            Dim caption As String = GetResource("ToggleAllOn", Nothing)
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("Toggle", Nothing), GetResource("ToggleAllOn", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub AllOff_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AllOff.Click
        Try
            DirectCast(sender.datacontext.SelectedPanel, ACU).IOCBToggleAll(True, False)
        Catch ex As Security.SecurityException
            Dim caption As String = GetResource("ToggleAllOff", Nothing)
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("Toggle", Nothing), GetResource("ToggleAllOff", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Arm and Disarm both end here, and both call ToggleArmedStatus. The device's current state,
    ''' not the command used, decides which way it switches. e.OriginalSource is late-bound, so its
    ''' DataContext must be a TogglableDevice or the cast throws.
    ''' </summary>
    Private Sub ToggleDevice(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, TogglableDevice).ToggleArmedStatus()
        Catch ex As Security.SecurityException
            ' Only this handler adds the exception's own message to the caption, as in
            ' "ToggleDevice - <ex.Message>".
            Dim caption As String = String.Format("{0} - {1}", GetResource("ToggleDevice", Nothing), ex.Message)
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotToggle", Nothing), GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PulseDevice(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, IOCB).Pulse()
        Catch ex As Security.SecurityException
            Dim caption As String = GetResource("Pulse", Nothing)
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotPulse", Nothing), GetResource("Pulse", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub RevertDevice(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, TogglableDevice).RevertToTimeZoneAssignedStatus()
        Catch ex As Security.SecurityException
            ' Revert reuses the Toggle caption for both of its error boxes.
            Dim caption As String = GetResource("Toggle", Nothing)
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotRevert", Nothing), GetResource("Toggle", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ArmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Me.ToggleDevice(sender, e)
    End Sub

    Private Sub ArmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Both conditions must hold. A user in CanArm whose device reports Disarmed gets False,
        ' and the command's bound controls are disabled.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso Not Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Disarmed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DisarmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Me.ToggleDevice(sender, e)
    End Sub

    Private Sub DisarmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso Not Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Disarmed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub PulseCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Me.PulseDevice(sender, e)
    End Sub

    Private Sub PulseCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' AndAlso short-circuits, so DataContext is tested for Nothing only after the role check,
        ' and CanManuallyPulse is read only on a non-null context. For example: role present,
        ' CanManuallyPulse True, status Disarmed gives False.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanPulse") AndAlso e.OriginalSource.DataContext IsNot Nothing Then
            If e.OriginalSource.DataContext.CanManuallyPulse AndAlso Not Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Disarmed) Then
                e.CanExecute = True
            Else
                e.CanExecute = False
            End If
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub RevertCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Me.RevertDevice(sender, e)
    End Sub

    Private Sub RevertCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Revert needs the CanRevertToSchedule role plus the same not-Disarmed rule as the other
        ' commands.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") AndAlso Not Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Disarmed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    ''' <summary>
    ''' Unchecking text mode halts the periodic status refresh; checking it again resumes the same
    ''' timer.
    ''' </summary>
    Private Sub TextMode_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs)
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(sender As Object, e As System.Windows.RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' The timer is stopped before the view model is disposed, so no later tick refreshes outputs
    ''' through a disposed view model. The dispose is skipped when the DataContext is not this view
    ''' model type.
    ''' </summary>
    Private Sub IOCBOutputStatusContent_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        RefreshTimer.Stop()
        Dim avm As IOCBOutputStatusViewModel = TryCast(Me.DataContext, IOCBOutputStatusViewModel)
        If avm IsNot Nothing Then
            avm.Dispose()
        End If
    End Sub
End Class
