' Code-behind for a partition status view, with two jobs. A one-second dispatcher timer polls
' every partition of the selected panel for fresh status, and the text-mode Checked and Unchecked
' handlers start and stop it. Three routed commands arm, arm with master, or disarm the partition
' bound to the element that raised them. Each CanExecute handler checks the current principal's
' role and the partition number. Each Executed handler shows a permission message for a
' SecurityException and a generic message for any other failure.
Imports Valvivio.ResourceTools
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Threading
Imports System.Security

Partial Public Class PartitionStatusContent

    ''' <summary>
    ''' Created only through RefreshTimer and stays Nothing until a handler first reads that
    ''' property.
    ''' </summary>
    Private _refreshTimer As DispatcherTimer

    ''' <summary>
    ''' The getter starts the timer when it first creates it, so if Unchecked or Unloaded is the
    ''' first caller, the timer is created, started and then stopped at once.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer()
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Runs on the UI thread on each tick and does nothing without a view model or a selected
    ''' panel; SelectedPanel must be an ICU, or the DirectCast throws.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim vm = TryCast(DataContext, PartitionStatusViewModel)

        If vm IsNot Nothing AndAlso vm.SelectedPanel IsNot Nothing Then
            For Each p As IntrusionPartition In DirectCast(vm.SelectedPanel, ICU).Partitions
                p.RefreshStatus()
            Next
        End If
    End Sub

    Public Shared ArmCommand As New RoutedCommand
    Public Shared ArmWithMasterCommand As New RoutedCommand
    Public Shared DisarmCommand As New RoutedCommand

    Private Sub ArmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' The partition is read late-bound from the DataContext of the element that raised the
            ' command.
            Dim p As IntrusionPartition = e.OriginalSource.DataContext
            p.Arm(False)
        Catch ex As SecurityException
            Dim toggleError As String = String.Format("{0} - {1}", "ToggleDevice".GetResource, ex.Message)
            MessageBox.Show(String.Format("NoPermission".GetResource, toggleError), toggleError, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show("CannotToggle".GetResource, "ToggleDevice".GetResource, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ArmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Enabled only for CanArm users and partitions numbered below 9, so partition 8 is allowed
        ' and 9 is not; AndAlso skips the cast when the DataContext is Nothing.
        If Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso e.OriginalSource.DataContext IsNot Nothing AndAlso DirectCast(e.OriginalSource.DataContext, IntrusionPartition).Number < 9 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub ArmWithMasterCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' Arm(True) is the master variant of the Arm(False) call in ArmCommand_Executed.
            CType(e.OriginalSource.DataContext, IntrusionPartition).Arm(True)
        Catch ex As SecurityException
            Dim toggleError As String = String.Format("{0} - {1}", "ToggleDevice".GetResource, ex.Message)
            MessageBox.Show(String.Format("NoPermission".GetResource, toggleError), toggleError, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show("CannotToggle".GetResource, "ToggleDevice".GetResource, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ArmWithMasterCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso e.OriginalSource.DataContext IsNot Nothing AndAlso DirectCast(e.OriginalSource.DataContext, IntrusionPartition).Number < 9 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DisarmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, IntrusionPartition).Disarm()
        Catch ex As SecurityException
            Dim toggleError As String = String.Format("{0} - {1}", "ToggleDevice".GetResource, ex.Message)
            MessageBox.Show(String.Format("NoPermission".GetResource, toggleError), toggleError, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show("CannotToggle".GetResource, "ToggleDevice".GetResource, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub DisarmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Same gate as arming, checked against the CanDisarm role instead.
        If Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso e.OriginalSource.DataContext IsNot Nothing AndAlso DirectCast(e.OriginalSource.DataContext, IntrusionPartition).Number < 9 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

    Private Sub PartitionStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Polling stops before the view model is disposed, so no later tick reads a disposed
        ' model.
        RefreshTimer.Stop()

        Dim VM = TryCast(DataContext, PartitionStatusViewModel)
        If VM IsNot Nothing Then VM.Dispose()
    End Sub
End Class
