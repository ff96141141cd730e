' Shows the intrusion areas of the selected panel and lets the user arm or disarm one area through
' two routed commands. Each command is available only when Thread.CurrentPrincipal holds the
' matching role. The handlers act on the IntrusionArea found in the DataContext of the element
' that raised the command, and report failures in localized message boxes. A one-second
' DispatcherTimer, created on first use, polls the status of every area while it runs. The
' TextMode toggle starts and stops that timer, and unloading stops it before the view model is
' disposed.
Imports System.Security
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Valvivio.ResourceTools

Partial Public Class AreaStatusContent
    Inherits UserControl
    Public Shared ArmCommand As New RoutedCommand()
    Public Shared DisarmCommand As New RoutedCommand()

    Private _refreshTimer As DispatcherTimer
    ''' <summary>
    ''' Created and started on first access, so the first call from a TextMode handler or from
    ''' Unloaded is what creates it; coming from TextMode_Unchecked, the new timer starts and then
    ''' stops at once.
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
        Dim avm As AreaStatusViewModel = TryCast(DataContext, AreaStatusViewModel)
        ' Returns quietly while the DataContext is not an AreaStatusViewModel or no panel is
        ' selected, so early ticks do nothing.
        If (avm Is Nothing OrElse avm.SelectedPanel Is Nothing) Then
            Return
        End If

        ' The selected panel must be an ICU; each area re-reads its own status on every tick.
        For Each area As IntrusionArea In DirectCast(avm.SelectedPanel, ICU).Areas
            area.RefreshStatus()
        Next
    End Sub

    Private Sub ArmCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' Late-bound read of the raising element's DataContext; if it isn't an IntrusionArea,
            ' the conversion throws and the generic CannotToggle message is shown.
            Dim area As IntrusionArea = e.OriginalSource.DataContext
            area.Arm()
        Catch ex As SecurityException
            ' The exception message is appended to the caption, and that caption is also formatted
            ' into the NoPermission text.
            Dim caption As String = $"{LocalizationExtension.GetResource("ToggleDevice", Nothing)} - {ex.Message}"
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotToggle", Nothing), LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub ArmCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        If (Thread.CurrentPrincipal.IsInRole("CanArm")) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    Private Sub DisarmCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            Dim area As IntrusionArea = e.OriginalSource.DataContext
            area.Disarm()
        Catch ex As SecurityException
            Dim caption As String = $"{LocalizationExtension.GetResource("ToggleDevice", Nothing)} - {ex.Message}"
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(LocalizationExtension.GetResource("CannotToggle", Nothing), LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub DisarmCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        If (Thread.CurrentPrincipal.IsInRole("CanDisarm")) Then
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

    Private Sub AreaStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded

        ' Stopped before the view model is disposed, so no later tick reads areas through a
        ' disposed view model.
        RefreshTimer.Stop()

        Dim avm As AreaStatusViewModel = TryCast(DataContext, AreaStatusViewModel)
        If (avm IsNot Nothing) Then avm.Dispose()
    End Sub
End Class
