' Shows the arming status of a panel's IOCB inputs and lets the user arm or disarm them one at a
' time or all together. A one-second DispatcherTimer, created on first use of RefreshTimer, polls
' each input's status while text mode is checked. It is stopped when text mode is unchecked or the
' control unloads. The per-device arm and disarm commands both end in ToggleDevice, which flips
' the device bound to the command source, and their CanExecute handlers gate on the current
' principal's roles. Security failures are shown as a localized no-permission message and other
' failures as a generic one, and unloading also disposes the view model taken from DataContext.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Telerik.Windows.Controls
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

Partial Public Class IOCBInputStatusContent


#Region "Fields"

    ''' <summary>
    ''' Backing field for RefreshTimer; it stays Nothing until the property is first read, so no
    ''' timer exists before then.
    ''' </summary>
    Private _refreshTimer As DispatcherTimer

#End Region

#Region "Constructors"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Builds the timer lazily on first read: it hooks Tick to RefreshDeviceStatus, sets a
    ''' one-second interval and starts it. Any first access therefore leaves the timer running, and
    ''' callers that want it idle must call Stop afterwards.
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

#End Region

#Region "Functions"

    ''' <summary>
    ''' Runs on the UI thread at each tick and asks every IOCB input of the selected panel to
    ''' refresh itself. It does nothing while DataContext is not the view model or no panel is
    ''' selected, and SelectedPanel must be an ACU for the DirectCast to succeed.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim vm = TryCast(DataContext, IOCBInputStatusViewModel)
        If vm IsNot Nothing AndAlso vm.SelectedPanel IsNot Nothing Then
            For Each iocb As IOCB In DirectCast(vm.SelectedPanel, ACU).IOCBInputs
                iocb.RefreshStatus()
            Next
        End If
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub DisarmedStatusAll_Click(sender As Object, e As RoutedEventArgs) Handles DisarmedStatusAll.Click
        Try
            ' The ACU comes from the button's DataContext through late binding; the second
            ' argument False selects the disarmed state, against True in NormalStatusAll_Click.
            DirectCast(sender.datacontext, ACU).IOCBToggleAll(False, False)
        Catch securityException As System.Security.SecurityException
            ' The localized button caption serves both as the dialog title and as the value
            ' inserted into the NoPermission format string.
            Dim caption As String = CStr(LocalizationExtension.GetResource("DisarmedStatusAll", Nothing))
            Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("Toggle", Nothing)), CStr(LocalizationExtension.GetResource("DisarmedStatusAll", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub NormalStatusAll_Click(sender As Object, e As RoutedEventArgs) Handles NormalStatusAll.Click
        Try
            ' Identical to the disarm-all handler except that the second argument is True.
            DirectCast(sender.datacontext, ACU).IOCBToggleAll(False, True)
        Catch securityException As System.Security.SecurityException
            Dim caption As String = CStr(LocalizationExtension.GetResource("NormalStatusAll", Nothing))
            Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("Toggle", Nothing)), CStr(LocalizationExtension.GetResource("NormalStatusAll", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ToggleDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' OriginalSource is the element that raised the command; its DataContext, read through
            ' late binding, is the device for that item and must be a TogglableDevice.
            CType(e.OriginalSource.DataContext, TogglableDevice).ToggleArmedStatus()
        Catch securityException As System.Security.SecurityException
            ' Unlike the all-devices handlers, this caption also appends the security exception's
            ' message.
            Dim caption As String = String.Format("{0} - {1}", LocalizationExtension.GetResource("ToggleDevice", Nothing), securityException.Message)
            Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("CannotToggle", Nothing)), CStr(LocalizationExtension.GetResource("ToggleDevice", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#Region "Tasks"

    ''' <summary>
    ''' Toggles the input arming status.
    ''' </summary>
    ''' <param name="sender"> The source of the event. </param>
    ''' <param name="e"> The <see cref="T:System.Windows.Input.ExecutedRoutedEventArgs"/> instance containing the event data. </param>
    Private Sub ArmCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' Arm and Disarm both call the same toggle, so the chosen command only matters through its
        ' CanExecute check.
        ToggleDevice(sender, e)
    End Sub

    ''' <summary>
    ''' Determines whether this instance can arm.
    ''' </summary>
    ''' <param name="sender"> The source of the event. </param>
    ''' <param name="e"> The <see cref="T:System.Windows.Input.CanExecuteRoutedEventArgs"/> instance containing the event data. </param>
    Private Sub ArmCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Enabled only when the current principal holds the CanArm role and the bound device's
        ' ArmedStatus is anything other than Disarmed.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso (Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Disarmed)) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    ''' <summary>
    ''' Toggles the input arming status.
    ''' </summary>
    ''' <param name="sender"> The source of the event. </param>
    ''' <param name="e"> The <see cref="T:System.Windows.Input.ExecutedRoutedEventArgs"/> instance containing the event data. </param>
    Private Sub DisarmCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    ''' <summary>
    ''' Determines whether this instance can disarm.
    ''' </summary>
    ''' <param name="sender"> The source of the event. </param>
    ''' <param name="e"> The <see cref="T:System.Windows.Input.CanExecuteRoutedEventArgs"/> instance containing the event data. </param>
    Private Sub DisarmCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Uses the same device-state condition as ArmCommand_CanExecute, but requires the
        ' CanDisarm role instead.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso (Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Disarmed)) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    ''' <summary>
    ''' Stops the refresh timer for device status refresh
    ''' </summary>
    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        ' Reading RefreshTimer here creates and starts the timer if it did not exist yet, so the
        ' Stop call right after leaves it idle.
        RefreshTimer.Stop()
    End Sub

    ''' <summary>
    ''' Starts the refresh timer for device statuses
    ''' </summary>
    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

#End Region

    Private Sub IOCBInputStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Stops polling first, so later ticks no longer reach the view model that is disposed
        ' next.
        RefreshTimer.Stop()

        Dim vm = TryCast(DataContext, IOCBInputStatusViewModel)
        If vm IsNot Nothing Then
            vm.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' These are Shared, so every instance of this control uses the same command objects.
    ''' </summary>
    Public Shared ArmCommand As New RoutedCommand
    Public Shared DisarmCommand As New RoutedCommand

#End Region

End Class
