' Shows the live status of the readers on the selected panel and lets the user change a reader's
' mode or revert it to its schedule through two shared routed commands. A ten-second timer,
' started when the control loads, asks the panel to refresh reader status. A separate one-second
' timer runs only while the text mode toggle is checked and refreshes each reader's own status.
' Both timers are created lazily and stopped on unload, after which the view model is disposed.
' Each command's CanExecute checks a role of the current thread principal, and its Executed
' handler reports permission and other failures in localized message boxes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio.ResourceTools
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Security

Partial Public Class ReaderStatusContent
    Inherits UserControl

    Private _sendPackageTimer As DispatcherTimer
    Private _refreshTimer As DispatcherTimer
    Public Shared ChangeModeCommand As RoutedCommand = New RoutedCommand()
    Public Shared RevertCommand As RoutedCommand = New RoutedCommand()

    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New System.Windows.Threading.DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf Me.RefreshDeviceStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Only ACU and ECU panels are walked; any other panel type, a missing view model or no
    ''' selected panel makes the tick do nothing.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim myVM As ReaderStatusViewModel = TryCast(Me.DataContext, ReaderStatusViewModel)
        If myVM IsNot Nothing AndAlso myVM.SelectedPanel IsNot Nothing Then
            If TypeOf myVM.SelectedPanel Is ACU Then
                For Each statusReader As Reader In CType(myVM.SelectedPanel, ACU).Readers
                    statusReader.RefreshStatus()
                Next
            ElseIf TypeOf myVM.SelectedPanel Is ECU Then
                For Each statusReader As Reader In CType(myVM.SelectedPanel, ECU).Readers
                    statusReader.RefreshStatus()
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' As with RefreshTimer, the first read creates and starts the timer, so the Start in Loaded
    ''' acts on a timer that is already running.
    ''' </summary>
    Private ReadOnly Property SendPackageTimer As DispatcherTimer
        Get
            If _sendPackageTimer Is Nothing Then
                _sendPackageTimer = New DispatcherTimer
                AddHandler _sendPackageTimer.Tick, AddressOf Me.SendPackage
                _sendPackageTimer.Interval = New TimeSpan(0, 0, 10)
                _sendPackageTimer.Start()
            End If
            Return _sendPackageTimer
        End Get
    End Property

    Private Sub SendPackage(sender As Object, e As EventArgs)
        If DataContext.selectedPanel IsNot Nothing Then
            CType(DataContext.SelectedPanel, Panel).RefreshReaderStatus()
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub


    Private Sub ReaderStatusContent_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        SendPackageTimer.Start()
    End Sub

    ''' <summary>
    ''' Reading RefreshTimer here creates and starts it if text mode was never checked, then stops
    ''' it at once.
    ''' </summary>
    Private Sub ReaderStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        SendPackageTimer.Stop()
        RefreshTimer.Stop()

        Dim myVM As ReaderStatusViewModel = TryCast(Me.DataContext, ReaderStatusViewModel)
        If myVM IsNot Nothing Then
            myVM.Dispose()
        End If

    End Sub

    Private Sub ChangeModeCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' The command's source element is read late-bound; if its DataContext is not a Reader
            ' the conversion throws and lands in the general catch, which shows CannotToggle.
            Dim targetReader As Reader = e.OriginalSource.DataContext
            targetReader.ChangeMode(e.Parameter)
        Catch secEx As SecurityException
            ' The caption carries the exception message and is also the argument for the
            ' NoPermission format string.
            Dim caption As String = String.Format("{0} - {1}", LocalizationExtension.GetResource("ToggleDevice", Nothing), secEx.Message)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotToggle", Nothing), LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub ChangeModeCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' The command is enabled only for principals in the Edit-Doors role; Revert checks
        ' CanRevertToSchedule instead.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Doors") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub RevertCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' Accepts any TogglableDevice, a wider type than the Reader that ChangeMode requires.
            Dim targetReader As TogglableDevice = e.OriginalSource.DataContext
            targetReader.RevertToTimeZoneAssignedStatus()
        Catch secEx As SecurityException
            Dim caption As String = LocalizationExtension.GetResource("Toggle", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotRevert", Nothing), LocalizationExtension.GetResource("Toggle", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub RevertCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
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

End Class
