' Shows the auxiliary outputs of the selected ACU panel. The user can switch all of them off or
' on, flip the armed status of one output, or return one output to its time-zone-assigned status.
' Single-output actions go through three routed commands that act on the TogglableDevice in the
' DataContext of the raising element. Each command needs a matching role on the current principal
' and a device that is not Warming. Failures show localized message boxes, with a
' permission-specific text for SecurityException. As in the area pane, a one-second
' DispatcherTimer created on first use polls each output's status; TextMode starts and stops it,
' and unloading stops it before disposing the view model.
Imports System.Security
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

Partial Public Class AuxiliaryOutputStatusContent
    Inherits UserControl
    ''' <summary>
    ''' ArmCommand and DisarmCommand both end up in ToggleDevice, so each one flips the current
    ''' armed status rather than setting a fixed one; RevertCommand goes to RevertDevice.
    ''' </summary>
    Public Shared ArmCommand As New RoutedCommand()
    Public Shared DisarmCommand As New RoutedCommand()
    Public Shared RevertCommand As New RoutedCommand()

    Private _refreshTimer As DispatcherTimer
    ''' <summary>
    ''' Created and started on first access; the TextMode handlers and the Unloaded handler are the
    ''' only callers in this class.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If (_refreshTimer Is Nothing) Then
                _refreshTimer = New DispatcherTimer()
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim avm As AuxiliaryOutputStatusViewModel = TryCast(DataContext, AuxiliaryOutputStatusViewModel)
        If (avm Is Nothing OrElse avm.SelectedPanel Is Nothing) Then
            Return
        End If

        ' Requires the selected panel to be an ACU; each output refreshes its own status on every
        ' one-second tick.
        For Each ao As AuxiliaryOutput In DirectCast(avm.SelectedPanel, ACU).AuxiliaryOutputs
            ao.RefreshStatus()
        Next
    End Sub

    Private Sub AllOff_Click(sender As Object, e As RoutedEventArgs) Handles AllOff.Click
        Try
            ' The button's DataContext is the pane's view model (late-bound), whose selected panel
            ' is an ACU; with none selected the call ends in the generic error message. This
            ' handler passes False, and AllOn_Click passes True.
            CType(sender.datacontext.SelectedPanel, ACU).FlipAuxOutputRelayAll(False)
        Catch ex As SecurityException
            ' Unlike the single-device handlers, the caption here leaves out the exception
            ' message.
            Dim caption As String = LocalizationExtension.GetResource("ToggleAllOff", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("Toggle", Nothing), LocalizationExtension.GetResource("ToggleAllOff", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub AllOn_Click(sender As Object, e As RoutedEventArgs) Handles AllOn.Click
        Try
            CType(sender.datacontext.SelectedPanel, ACU).FlipAuxOutputRelayAll(True)
        Catch ex As SecurityException
            Dim caption As String = LocalizationExtension.GetResource("ToggleAllOn", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("Toggle", Nothing), LocalizationExtension.GetResource("ToggleAllOn", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ToggleDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' Late-bound: the command's original source must carry a TogglableDevice as its
            ' DataContext, otherwise the assignment throws and the CannotToggle message is shown.
            Dim btd As TogglableDevice = e.OriginalSource.DataContext
            btd.ToggleArmedStatus()

        Catch ex As SecurityException
            Dim caption As String = $"{LocalizationExtension.GetResource("ToggleDevice", Nothing)} - {ex.Message}"
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotToggle", Nothing), LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub RevertDevice(sender As Object, e As RoutedEventArgs)
        Try
            Dim btd As TogglableDevice = e.OriginalSource.DataContext
            btd.RevertToTimeZoneAssignedStatus()

        Catch ex As SecurityException
            ' Here the SecurityException caption uses the Toggle resource and leaves out the
            ' exception message, unlike ToggleDevice.
            Dim caption As String = LocalizationExtension.GetResource("Toggle", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotRevert", Nothing), LocalizationExtension.GetResource("Toggle", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub ArmCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    Private Sub ArmCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Enabled only when the principal has the CanArm role and the device's ArmedStatus is not
        ' Warming; for example, a Warming device keeps the command disabled even for a CanArm
        ' user. The CType assumes the original source is bound to a TogglableDevice.
        If (Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Warming)) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DisarmCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)

    End Sub

    Private Sub DisarmCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Same rule as arming, checked against the CanDisarm role.
        If (Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Warming)) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub RevertCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        RevertDevice(sender, e)
    End Sub

    Private Sub RevertCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Reverting needs the CanRevertToSchedule role and is likewise blocked while the device is
        ' Warming.
        If (Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Warming)) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        ' Going through the property creates the timer if needed, so unchecking before any check
        ' leaves a created but stopped timer.
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

    Private Sub AuxiliaryOutputStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded

        ' Stopped first so that no tick refreshes outputs after the view model is disposed.
        RefreshTimer.Stop()

        Dim avm As AuxiliaryOutputStatusViewModel = TryCast(DataContext, AuxiliaryOutputStatusViewModel)
        If (avm IsNot Nothing) Then avm.Dispose()
    End Sub
End Class
