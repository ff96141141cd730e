' Keeps a live view of the selected panel's inputs and lets the user arm, disarm or revert them. A
' one-second DispatcherTimer, created and started the first time RefreshTimer is read, polls each
' input of the selected panel on every tick, and the text-mode toggle and the Unloaded event start
' and stop it. Bulk buttons act on the ACU in the clicked button's DataContext, while the three
' routed commands act on the TogglableDevice behind the element that raised them and are enabled
' only for callers whose current principal holds the matching role. Every action catches its own
' failures and shows a localized message box, with a separate permission message for
' SecurityException.
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.Enums
Imports System.Security
Imports Telerik.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Valvivio.ResourceTools
Imports System.Threading

''' <summary>
''' Interaction logic for InputStatusContent.xaml
''' </summary>
Partial Public Class InputStatusContent

    'commands
    Public Shared ArmCommand As New RoutedCommand
    ''' <summary>
    ''' Shared routed commands, so they must be bound to the Executed/CanExecute handlers below
    ''' (presumably from XAML) to have any effect.
    ''' </summary>
    Public Shared DisarmCommand As New RoutedCommand
    Public Shared RevertCommand As New RoutedCommand

    ''' <summary>
    ''' Status refresh timer
    ''' </summary>
    Private _refreshTimer As DispatcherTimer

    ''' <summary>
    ''' Gets the status refresh timer
    ''' </summary>
    Private ReadOnly Property RefreshTimer() As DispatcherTimer
        Get
            ' Lazy creation: the first read of RefreshTimer builds the timer, wires the tick
            ' handler and starts it, so even a caller that only wants to stop it creates a running
            ' timer first.
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer()
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                ' TimeSpan(0, 0, 1) is hours, minutes, seconds, giving one tick per second.
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

#Region "Methods"

    ''' <summary>
    ''' Refreshes status of devices in selected panel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub RefreshDeviceStatus(ByVal sender As Object, ByVal e As EventArgs)
        ' DataContext may not be set or may be another type, in which case the tick does nothing.
        Dim vm = TryCast(DataContext, InputStatusViewModel)
        If vm IsNot Nothing AndAlso vm.SelectedPanel IsNot Nothing Then
            ' SelectedPanel is cast to ACU; a panel of another type throws inside the timer tick,
            ' where no handler catches it.
            For Each device In CType(vm.SelectedPanel, ACU).Inputs
                device.RefreshStatus()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets input armed statuses to Dysarmed
    ''' </summary>
    ''' <param name="sender">Sender object</param>
    ''' <param name="e">Event arguments</param>
    Private Sub DisarmedStatusAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles DisarmedStatusAll.Click
        Try
            ' sender is typed Object, so DataContext is resolved by late binding at runtime; False
            ' is passed here and True in the Normal handler.
            CType(sender.datacontext, ACU).InputArmedStatusAll(False)
        Catch ex As SecurityException
            ' The permission message is a format string whose placeholder receives the action
            ' title.
            Dim title As String = GetResource("DisarmedStatusAll", Nothing)
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
        Catch ex As Exception
            ' Any other failure, including a DataContext that is not an ACU, ends here with a
            ' generic message.
            MessageBox.Show(GetResource("Toggle", Nothing), GetResource("DisarmedStatusAll", Nothing), Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Sets input armed statuses to Normal
    ''' </summary>
    ''' <param name="sender">Sender object</param>
    ''' <param name="e">Event arguments</param>
    Private Sub NormalStatusAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles NormalStatusAll.Click
        Try
            CType(sender.datacontext, ACU).InputArmedStatusAll(True)
        Catch ex As SecurityException
            Dim title As String = GetResource("NormalStatusAll", Nothing)
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("Toggle", Nothing), GetResource("NormalStatusAll", Nothing), Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles device to specific status. 
    ''' </summary>
    ''' <remarks>
    ''' Binded to command executed
    ''' </remarks>
    Private Sub ToggleDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' OriginalSource is the element that raised the command, so the device is whatever row
            ' or item that element is bound to, not the control itself.
            Dim invokingElement = e.OriginalSource
            Dim device As TogglableDevice = CType(invokingElement.DataContext, TogglableDevice)
            device.ToggleArmedStatus()
        Catch ex As SecurityException
            ' Unlike the other handlers, the title also carries the exception's own message.
            Dim title As String = $"{GetResource("ToggleDevice", Nothing)} - {ex.Message}"
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotToggle", Nothing), GetResource("ToggleDevice", Nothing), Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles arm status of the specific device back to time zone assigned behaviour
    ''' </summary>
    ''' <remarks>
    ''' Binded to command executed
    ''' </remarks>
    ''' <param name="sender">Sender object</param>
    ''' <param name="e">Event arguments</param>
    Private Sub RevertDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim invokingElement = e.OriginalSource
            Dim device As TogglableDevice = CType(invokingElement.DataContext, TogglableDevice)
            ' Hands the device back to the arming behaviour set by its time zone, as the summary
            ' above describes.
            device.RevertToTimeZoneAssignedStatus()
        Catch ex As SecurityException
            Dim title As String = GetResource("Toggle", Nothing)
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotRevert", Nothing), GetResource("Toggle", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


#Region "Commands"

    Private Sub ArmCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' Arm and Disarm both run ToggleDevice; the command only decides which role is checked
        ' before it is enabled.
        ToggleDevice(sender, e)
    End Sub


    Private Sub ArmCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Enabled only when the current principal is in the CanArm role and the bound device's
        ' ArmedStatus is not Armed; WPF re-queries this, so the button greys out once the device
        ' becomes armed.
        If Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso Not Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DisarmCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    Private Sub DisarmCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Gated by the CanDisarm role on the thread's current principal.
        If Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso Not Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub RevertCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        RevertDevice(sender, e)
    End Sub

    Private Sub RevertCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Gated by the CanRevertToSchedule role on the thread's current principal.
        If Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") AndAlso Not Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

#End Region
#End Region

#Region "Events"

    ''' <summary>
    ''' Text mode unchecked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        ' Stopping the timer halts polling while text mode is off; a later Checked restarts the
        ' same instance.
        RefreshTimer.Stop()
    End Sub

    ''' <summary>
    ''' Text mode checked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Input status view unloaded
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub InputStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' The timer is stopped before the view model is disposed so a pending tick does not
        ' refresh inputs of a disposed model.
        RefreshTimer.Stop()
        Dim vm = TryCast(DataContext, InputStatusViewModel)
        ' The view model is disposed when the control unloads, so reloading the control with the
        ' same DataContext would reuse a disposed model.
        If vm IsNot Nothing Then vm.Dispose()
    End Sub

#End Region

End Class
