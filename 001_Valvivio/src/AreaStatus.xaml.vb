' Shows an intrusion area bound through DataContext, plays an alarm sound when its Status changes
' to Alarm, and runs Arm and Disarm, reporting failures in message boxes. The refresh timer is
' enabled only while the view is visible. Status notifications are compared with oldStatus, which
' is captured on Loaded and updated on each change.
Imports System.Windows

Public Class AreaStatus

    Inherits AuroraTogglableDeviceStatus

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Initialize(Me.RootElement, Me.DeviceImage)

        ' First throws an InvalidOperationException if no default image has the TogglableArea
        ' type.
        Me.ListenToDefaultImage(ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = Enums.DeviceType.TogglableArea))

    End Sub

    ''' <summary>
    ''' Last status seen, so the sound plays once per change into Alarm rather than on every
    ''' repeated Status notification with the same value.
    ''' </summary>
    Private oldStatus As [Enum]

    Private Sub AreaStatus_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Me.RefreshTimerEnabled = Me.IsVisible
    End Sub

    Private Sub AreaStatus_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        oldStatus = CType(DataContext, IntrusionArea).Status
    End Sub

    Protected Overrides Sub PropertyHasChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

        Select Case e.PropertyName
            Case "Status"
                ' For example, going from Disarmed to Alarm plays the sound once, and a second
                ' Alarm notification matches oldStatus and is ignored.
                If Equals(CType(DataContext, IntrusionArea).Status, oldStatus) = False Then

                    If Equals(CType(DataContext, IntrusionArea).Status, Enums.DeviceStatus.Alarm) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If

                    oldStatus = CType(DataContext, IntrusionArea).Status

                End If
        End Select

    End Sub

    Private Sub AreaStatus_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Detaches from the area's PropertyChanged so an unloaded view no longer reacts to status
        ' changes.
        If TypeOf DataContext Is UniqueBase Then RemoveHandler CType(DataContext, UniqueBase).PropertyChanged, AddressOf Me.PropertyHasChanged
    End Sub

    Private Sub Arm(sender As Object, e As RoutedEventArgs)

        Try

            CType(DataContext, IntrusionArea).Arm()

        Catch ex As Security.SecurityException

            ' A denied permission shows the localized NoPermission text, filled with the action
            ' name and the exception message, and that same text is used as the caption.
            Dim newMessage As String = $"{ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing)} - {ex.Message}"
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), newMessage), newMessage, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception

            Dim mText As String = ResourceTools.LocalizationExtension.GetResource("ToggleDeviceError", Nothing)
            ' Other failures log the full exception and stack trace before showing a generic
            ' localized error.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", Environment.NewLine, ex.ToString(), ex.StackTrace))

            MessageBox.Show(mText, ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

    Private Sub Disarm(sender As Object, e As RoutedEventArgs)

        Try

            CType(DataContext, IntrusionArea).Disarm()

        Catch ex As Security.SecurityException

            Dim newMessage As String = $"{ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing)} - {ex.Message}"
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), newMessage), newMessage, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception

            Dim mText As String = ResourceTools.LocalizationExtension.GetResource("ToggleDeviceError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", Environment.NewLine, ex.ToString(), ex.StackTrace))

            MessageBox.Show(mText, ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

End Class
