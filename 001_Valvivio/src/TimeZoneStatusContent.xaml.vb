Imports System.Windows
Imports System.Windows.Threading

''' <summary>
''' Schedule status of the selected door or elevator panel: each schedule and whether it is on. The
''' panel's schedule status is asked for again every five seconds while the widget is shown.
''' </summary>
Partial Public Class TimeZoneStatusContent

    Private _refreshTimer As DispatcherTimer

    Private Sub RefreshStatus(sender As Object, e As EventArgs)
        Dim vm = TryCast(DataContext, TimeZoneStatusViewModel)
        If vm Is Nothing Then Return
        If TypeOf vm.SelectedPanel Is ACU Then DirectCast(vm.SelectedPanel, ACU).RefreshTimeZoneStatusList()
        If TypeOf vm.SelectedPanel Is ECU Then DirectCast(vm.SelectedPanel, ECU).RefreshTimeZoneStatusList()
    End Sub

    Private Sub TimeZoneStatusContent_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If _refreshTimer Is Nothing Then
            _refreshTimer = New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 5)}
            AddHandler _refreshTimer.Tick, AddressOf RefreshStatus
        End If
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' As in the other status contents, leaving the visual tree ends the widget's view model.
    ''' </summary>
    Private Sub TimeZoneStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If _refreshTimer IsNot Nothing Then _refreshTimer.Stop()
        Dim vm = TryCast(DataContext, TimeZoneStatusViewModel)
        If vm IsNot Nothing Then vm.Dispose()
    End Sub

End Class
