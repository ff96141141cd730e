' Status tile for an alarm input device, bound to an Input through its DataContext. Users with the
' CanArm or CanDisarm role can shunt the input from a menu item. The tile plays an alarm sound
' when the input's Status newly becomes Alarm. Loaded records the starting status in oldStatus,
' and PropertyHasChanged compares against it, so the sound plays once per change rather than on
' every Status notification.
Imports System.Threading
Imports System.Windows
Imports Valvivio.ResourceTools

Public Class InputStatus
    Inherits AuroraTogglableDeviceStatus
    ''' <summary>
    ''' Compared with Object.Equals, so the stored boxed enum must match in both type and value.
    ''' </summary>
    Private oldStatus As [Enum]
    Public Sub New()
        InitializeComponent()
        MyBase.Initialize(Me.RootElement, DeviceImage)
        ' First throws if no default image of the alarm input type is configured.
        ListenToDefaultImage(ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = Enums.DeviceType.Alarm_Input_Device))
    End Sub

    Private Sub ToggleDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' A SecurityException from Shunt counts as a missing permission and shows the
            ' localized Shunt caption inside the NoPermission text. Any other failure is logged
            ' with its trace and reported with a generic message.
            CType(Me.DataContext, Input).Shunt()
        Catch ex As System.Security.SecurityException
            Dim caption As String = LocalizationExtension.GetResource("Shunt", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = LocalizationExtension.GetResource("ToggleDeviceError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Shunt Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(message, LocalizationExtension.GetResource("Shunt", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub InputStatus_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Me.RefreshTimerEnabled = Me.IsVisible
    End Sub

    Private Sub InputStatus_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        ' Seeds oldStatus so that a tile loaded while its input is already in Alarm stays silent.
        oldStatus = CType(Me.DataContext, Input).Status
    End Sub

    Private Sub UpdatePermissionBindings()
        ' allow the user to toggle the device if they can arm or disarm the device 
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanArm") OrElse TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanDisarm") Then
            ToggleDeviceMenuItem.Visibility = Windows.Visibility.Visible
        Else
            ToggleDeviceMenuItem.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Protected Overrides Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Status"
                If Not Object.Equals(CType(Me.DataContext, Input).Status, oldStatus) Then
                    ' Background mode returns at once, so the UI thread is not held while the
                    ' sound plays.
                    If Object.Equals(CType(Me.DataContext, Input).Status, Enums.DeviceStatus.Alarm) Then My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, Microsoft.VisualBasic.AudioPlayMode.Background)
                    oldStatus = CType(Me.DataContext, Input).Status
                End If
        End Select
    End Sub

    Private Sub InputStatus_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' A tile whose input left the pane has WPF's disconnected-item placeholder as DataContext
        ' by now; the base stopped listening to the input when the DataContext changed.
        If TypeOf Me.DataContext Is Input Then RemoveHandler CType(Me.DataContext, Input).PropertyChanged, AddressOf PropertyHasChanged
    End Sub
End Class
