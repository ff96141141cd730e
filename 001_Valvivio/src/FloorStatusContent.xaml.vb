' Code-behind for a WPF view that shows the floors and devices of the currently selected bank and
' lets the user change their armed state. Arm, disarm, revert and timed-unlock requests arrive as
' routed commands. Each command is enabled only when Thread.CurrentPrincipal holds the matching
' role and the target's ArmedStatus is not Pending. The AllOn and AllOff buttons secure or
' unsecure every non-simulation ECU of the bank at once. A one-second DispatcherTimer refreshes
' floor status while text mode is checked, and the Telerik date picker handlers keep an
' unlock-until time for timed unlocks that carry no parameter.
Imports System.Windows
Imports System.Security
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Threading
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Public Class FloorStatusContent

#Region "Properties"

    ''' <summary>
    ''' Written only by UnlockUntil_SelectionChanged and read by CommandBinding_Executed when the
    ''' command carries no parameter.
    ''' </summary>
    Private unlockUntilValue As DateTime   ' property serves as intermediate storage for the RadDateTimePicker

    Private _refreshTimer As DispatcherTimer

    ''' <summary>
    ''' Refresh the on-screen status of the devices in the Bank at a fairly high rate to reflect changes in panel status (in a Schedule).
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            ' The timer is created lazily, so the first read of this property both creates and
            ' starts it. Even a caller that only means to Stop it therefore creates it first.
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer()
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                With _refreshTimer
                    ' One second: hours, minutes, seconds.
                    .Interval = New TimeSpan(0, 0, 1)
                End With
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Shared, so every instance of the control uses the same command object for each action.
    ''' </summary>
    Public Shared ArmCommand As New RoutedCommand
    Public Shared DisarmCommand As New RoutedCommand
    Public Shared TimedUnlockCommand As New RoutedCommand
    Public Shared RevertCommand As New RoutedCommand

#Region "Methods"

    ''' <summary>
    ''' Tick handler. It does nothing until a FloorStatusViewModel with a selected bank is the
    ''' DataContext, then asks each floor of that bank to refresh its status.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim viewModel = TryCast(DataContext, FloorStatusViewModel)
        If viewModel IsNot Nothing AndAlso viewModel.SelectedBank IsNot Nothing Then
            For Each floor In viewModel.SelectedBank.Floors
                floor.RefreshStatus()
            Next
        End If
    End Sub


    ''' <summary>
    ''' Unsecures the whole bank: SecureAll(False) runs on every ECU whose PanelType is not
    ''' Simulation, so simulated panels are left untouched.
    ''' </summary>
    Private Sub AllOff_Click(sender As Object, e As RoutedEventArgs) Handles AllOff.Click
        Try
            ' selectedBank is reached through late binding on DataContext at run time inside the
            ' Try. The TypeOf test keeps the DirectCast below from failing.
            If DataContext.selectedBank IsNot Nothing AndAlso TypeOf DataContext.selectedBank Is Bank Then
                For Each ecu In From item In DirectCast(DataContext.selectedBank, Bank).ECUs
                    Where item.PanelType <> PanelType.Simulation
                    ecu.SecureAll(False)
                Next
            End If
        Catch ex As SecurityException
            ' A permission failure puts the localized action name into the NoPermission format
            ' string and also uses it as the box title.
            Dim str As String = LocalizationExtension.GetResource("UnsecureAll", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), str), str, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Any other failure shows the generic Toggle text under the action title.
            MessageBox.Show(CStr(LocalizationExtension.GetResource("Toggle", Nothing)), CStr(LocalizationExtension.GetResource("UnsecureAll", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of AllOff_Click, passing True to secure every non-simulation ECU.
    ''' </summary>
    Private Sub AllOn_Click(sender As Object, e As RoutedEventArgs) Handles AllOn.Click
        Try
            If DataContext.selectedBank IsNot Nothing AndAlso TypeOf DataContext.selectedBank Is Bank Then
                For Each ecu In From item In DirectCast(DataContext.selectedBank, Bank).ECUs
                    Where item.PanelType <> PanelType.Simulation
                    ecu.SecureAll(True)
                Next
            End If
        Catch ex As SecurityException
            Dim str As String = LocalizationExtension.GetResource("SecureAll", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), str), str, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("Toggle", Nothing)), CStr(LocalizationExtension.GetResource("SecureAll", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by ArmCommand and DisarmCommand. Both call the same ToggleArmedStatus on the device
    ''' bound to the element that raised the command.
    ''' </summary>
    Private Sub ToggleDevice(sender As Object, e As RoutedEventArgs)
        Try
            DirectCast(e.OriginalSource.DataContext, TogglableDevice).ToggleArmedStatus()
        Catch ex As SecurityException
            ' Unlike the other handlers, the permission message here also includes the exception's
            ' own message.
            Dim str As String = String.Format("{0} - {1}", LocalizationExtension.GetResource("ToggleDevice", Nothing), ex.Message)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), str), str, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("CannotToggle", Nothing)), CStr(LocalizationExtension.GetResource("ToggleDevice", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the device bound to the originating element back to the status assigned by its time
    ''' zone.
    ''' </summary>
    Private Sub RevertDevice(sender As Object, e As RoutedEventArgs)
        Try
            DirectCast(e.OriginalSource.DataContext, TogglableDevice).RevertToTimeZoneAssignedStatus()
        Catch ex As SecurityException
            Dim str As String = LocalizationExtension.GetResource("Toggle", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), str), str, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("CannotRevert", Nothing)), CStr(LocalizationExtension.GetResource("Toggle", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

#Region "CommandBindings"

    ''' <summary>
    ''' Timed unlock for the floor bound to the originating element. A non-null command parameter is
    ''' converted with CInt and passed, so "30" becomes 30. Without a parameter, the time last
    ''' chosen in the picker is passed.
    ''' </summary>
    Private Sub CommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Dim floor As Floor = CType(e.OriginalSource.DataContext, Floor)
            floor.TimedUnlock(If(e.Parameter Is Nothing, unlockUntilValue, CInt(e.Parameter)))
        Catch ex As SecurityException
            Dim str As String = LocalizationExtension.GetResource("TimedUnlock", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), str), str, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(LocalizationExtension.GetResource("CannotTimedUnlock", Nothing)), CStr(LocalizationExtension.GetResource("TimedUnlock", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The same DataContext is cast to TogglableDevice here and to Floor in the Executed handler,
    ''' so it must satisfy both. A device whose status is Pending disables the command even for
    ''' users in the role.
    ''' </summary>
    Private Sub CommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("CanTimed") AndAlso Not Object.Equals(DirectCast(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Pending) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub ArmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    ''' <summary>
    ''' Arm is allowed only for the CanArm role and only when the device is not Pending.
    ''' </summary>
    Private Sub ArmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso Not Object.Equals(DirectCast(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Pending) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DisarmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    ''' <summary>
    ''' Disarm follows the same rule with the CanDisarm role.
    ''' </summary>
    Private Sub DisarmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso Not Object.Equals(DirectCast(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Pending) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub RevertCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        RevertDevice(sender, e)
    End Sub

    ''' <summary>
    ''' Revert follows the same rule with the CanRevertToSchedule role.
    ''' </summary>
    Private Sub RevertCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") AndAlso Not Object.Equals(DirectCast(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Pending) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

#End Region

#Region "RadDateTimePicker"

    ''' <summary>
    ''' A cleared selection leaves both the picker text and the stored value unchanged. Otherwise
    ''' the chosen time is copied to both.
    ''' </summary>
    Private Sub UnlockUntil_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Dim dateTimePicker = DirectCast(e.OriginalSource, RadDateTimePicker)
        If Not dateTimePicker.SelectedValue.HasValue Then Exit Sub
        dateTimePicker.DateTimeText = CType(dateTimePicker.SelectedValue, DateTime)
        unlockUntilValue = CType(dateTimePicker.SelectedValue, DateTime)  ' the property stores the intermediate value (while the others pass the value via context)

    End Sub

    ''' <summary>
    ''' The allowed range is recalculated on every visibility change, not once. For example, shown
    ''' at 10:00, the picker allows 10:05 through 10:00 seven days later and preselects 10:05.
    ''' </summary>
    Private Sub UnlockUntil_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)

        Dim dateTimePicker = TryCast(sender, RadDateTimePicker)
        If dateTimePicker IsNot Nothing Then
            Dim currentDateTime = DateTime.Now ' track boundaries of the date picker
            dateTimePicker.DisplayDateStart = currentDateTime.AddMinutes(5)
            dateTimePicker.DisplayDateEnd = currentDateTime.AddDays(7)
            dateTimePicker.SelectedValue = dateTimePicker.DisplayDateStart ' default value (Date is copied to DateTimeText)
        End If

    End Sub

    ''' <summary>
    ''' Typed text is parsed with DateTime.Parse under the current culture. Text it cannot read
    ''' falls back to five minutes from now, the same default the visibility handler selects.
    ''' </summary>
    Private Sub UnlockUntil_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim dateTimePicker = TryCast(e.Source, RadDateTimePicker)
        If dateTimePicker IsNot Nothing Then
            Try ' Date was typed instead of selected, so copy
                dateTimePicker.SetValue(RadDateTimePicker.SelectedValueProperty, DateTime.Parse(CType(dateTimePicker.GetValue(RadDateTimePicker.DateTimeTextProperty), String)))
            Catch ex As Exception ' can't read date typed, reset to default
                dateTimePicker.SetValue(RadDateTimePicker.SelectedValueProperty, DateTime.Now.AddMinutes(5))
            End Try
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Stopping leaves the timer in place, so checking text mode again resumes refreshing.
    ''' </summary>
    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Stop()
    End Sub

    ''' <summary>
    ''' If the timer does not exist yet, this read creates and starts it, and Start then has no
    ''' further effect.
    ''' </summary>
    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Stops the refresh before disposing the view model, so no Tick reaches floors of a disposed
    ''' model. The view model is disposed only when it is a FloorStatusViewModel.
    ''' </summary>
    Private Sub FloorStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded

        RefreshTimer.Stop()

        Dim viewModel = TryCast(DataContext, FloorStatusViewModel)
        If viewModel IsNot Nothing Then
            viewModel.Dispose()
        End If
    End Sub

End Class
