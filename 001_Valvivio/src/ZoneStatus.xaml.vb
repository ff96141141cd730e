Imports System.ComponentModel
Imports Valvivio.Enums

''' <summary>
''' Custom widget that displays the trouble or alarm status as color, text and blinking.
''' </summary>
''' <remarks></remarks>
Partial Public Class ZoneStatus
    Inherits AuroraTogglableDeviceStatus

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Initialize(RootElement, DeviceImage)
        ' First throws if no default image of type IntrusionZone exists.
        ListenToDefaultImage(ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = DeviceType.IntrusionZone))
    End Sub

    ''' <summary>
    ''' Last status seen, so the alarm plays only when the status changes, not on repeated
    ''' notifications.
    ''' </summary>
    Private oldStatus As [Enum]

    Protected Overrides Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Status"
                If Not Object.Equals(DirectCast(Me.DataContext, IntrusionZone).Status, oldStatus) Then
                    If Object.Equals(DirectCast(Me.DataContext, IntrusionZone).Status, IntrusionZoneStatus.Trouble_Alarm) Or
                       Object.Equals(DirectCast(Me.DataContext, IntrusionZone).Status, IntrusionZoneStatus.Alarm_InProcess) Or
                       Object.Equals(DirectCast(Me.DataContext, IntrusionZone).Status, IntrusionZoneStatus.Alarm_Ready) Then
                        ' Plays once asynchronously; a later Play call replaces a sound still
                        ' playing.
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If
                    oldStatus = DirectCast(Me.DataContext, IntrusionZone).Status
                End If
        End Select
    End Sub

    Private Sub ZoneStatus_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' The refresh timer runs only while the widget is visible.
        Me.RefreshTimerEnabled = Me.IsVisible
    End Sub


    Private Sub ZoneStatus_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Seeded on load so a zone already in an alarm state does not sound immediately.
        oldStatus = DirectCast(Me.DataContext, IntrusionZone).Status
    End Sub


    Private Sub ZoneStatus_Unloaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' A tile whose zone left the pane has WPF's disconnected-item placeholder as DataContext by
        ' now; the base stopped listening to the zone when the DataContext changed.
        If TypeOf Me.DataContext Is IntrusionZone Then RemoveHandler DirectCast(Me.DataContext, IntrusionZone).PropertyChanged, AddressOf PropertyHasChanged
    End Sub

End Class
