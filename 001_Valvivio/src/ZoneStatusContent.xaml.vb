' Code-behind for a zone status view. A routed toggle command arms or disarms the device held as
' DataContext by the event source. A one-second dispatcher timer refreshes every zone of the
' selected panel while text mode is checked. The timer is created lazily and started on first
' access, then stopped on uncheck and on unload, when the view model is also disposed.
Imports System.ComponentModel
Imports System.Security
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio.Enums

''' <summary>
''' Status control for Intrusion Zones
''' </summary>
''' <remarks></remarks>
Partial Public Class ZoneStatusContent
    Inherits UserControl

    Public Shared ToggleCommand As New RoutedCommand()

    Private _refreshTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' First access both creates and starts the timer, so even the Stop call from Unloaded creates
    ''' one if none exists yet.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As System.Windows.Threading.DispatcherTimer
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

    Private Sub RefreshDeviceStatus(sender As Object, e As System.EventArgs)
        Dim vm As ZoneStatusViewModel = TryCast(Me.DataContext, ZoneStatusViewModel)
        If vm IsNot Nothing AndAlso vm.SelectedPanel IsNot Nothing Then
            ' Requires SelectedPanel to be an ICU; any other type throws InvalidCastException on
            ' this cast.
            For Each zone As IntrusionZone In DirectCast(vm.SelectedPanel, ICU).Zones
                zone.RefreshStatus()
            Next
        End If
    End Sub

    Private Sub ToggleDevice(sender As Object, e As System.Windows.RoutedEventArgs)

        Try
            ' Late-bound: the DataContext of OriginalSource must be a TogglableDevice. A
            ' SecurityException shows a no-permission message, and any other error shows a generic
            ' one.
            DirectCast(e.OriginalSource.DataContext, TogglableDevice).ToggleArmedStatus()

        Catch ex As SecurityException
            Dim caption As String = String.Format("{0} - {1}", ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), ex.Message)
            MessageBox.Show(messageBoxText:=String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), caption),
                            Caption:=caption,
                            Button:=MessageBoxButton.OK,
                            Icon:=MessageBoxImage.Error)

        Catch ex As Exception

            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("CannotToggle", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub


    Private Sub ToggleCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub


    Private Sub ToggleCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Late-bound access on sender; the command is enabled only for a selected ICU whose
        ' PanelType is ICU, and disabled otherwise, including when nothing is selected.
        Dim panel As ICU = TryCast(sender.datacontext.SelectedPanel, ICU)
        If panel IsNot Nothing AndAlso panel.PanelType = PanelType.ICU Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub


    Private Sub TextMode_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs)
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

    Private Sub ZoneStatusContent_Unloaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        RefreshTimer.Stop()
        Dim vm = TryCast(Me.DataContext, ZoneStatusViewModel)
        ' Only a ZoneStatusViewModel DataContext is disposed; any other DataContext is left alone.
        If vm IsNot Nothing Then vm.Dispose()
    End Sub

End Class
