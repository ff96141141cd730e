' Shows an auxiliary output's status and offers a context-menu command to flip its relay. The
' constructor passes the root element and device image to the base class and follows the default
' auxiliary-output image. On load, the toggle menu item is shown only to users in an arm or disarm
' role, and the current status is captured. Later "Status" notifications play an alarm sound once
' each time the status newly becomes AlarmActive. Visibility switches the base refresh timer, and
' unloading removes the PropertyChanged handler from the data context.
Imports System.ComponentModel
Imports System.Windows
Imports Valvivio.ResourceTools

Partial Public Class AuxiliaryOutputStatus
    Inherits AuroraTogglableDeviceStatus

    Public Sub New()
        InitializeComponent()

        Initialize(RootElement, DeviceImage)
        ' First throws if no default image entry has the AuxiliaryOutput type, so the settings
        ' must contain one before this control is built.
        ListenToDefaultImage(ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = Enums.DeviceType.AuxiliaryOutput)) 'Update default image when relay image is updated
    End Sub

#Region "ContextMenu"

    Private Sub ToggleDevice(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The SecurityException clause must come before the general one, or it would never be
        ' reached; permission failures are only shown, not logged.
        Try
            CType(DataContext, AuxiliaryOutput).FlipRelay()
        Catch ex As Security.SecurityException
            Dim title As String = LocalizationExtension.GetResource("Toggle", Nothing)
            ' The NoPermission resource is a format string whose {0} receives the localized
            ' "Toggle" title.
            Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = LocalizationExtension.GetResource("ToggleDeviceError", Nothing)
            ' Both the exception text and its stack trace are logged, separated by new lines,
            ' under a fixed heading.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(message, LocalizationExtension.GetResource("Toggle", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

#End Region

#Region "Event Handlers"

    Private Sub AuxiliaryOutputStatus_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' The refresh timer runs only while the control is visible.
        RefreshTimerEnabled = IsVisible
    End Sub

#End Region

    ''' <summary>
    ''' Last status seen, so repeated "Status" notifications with an unchanged value do not replay
    ''' the alarm.
    ''' </summary>
    Private oldStatus As [Enum]
    Private Sub AuxiliaryOutputStatus_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        UpdatePermissionBindings()
        oldStatus = CType(DataContext, AuxiliaryOutput).Status
    End Sub

    Private Sub UpdatePermissionBindings()
        ' Either role is enough to show the toggle command.
        If TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanArm") OrElse TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanDisarm") Then
            ToggleDeviceMenuItem.Visibility = Visibility.Visible
        Else
            ToggleDeviceMenuItem.Visibility = Visibility.Collapsed
        End If
    End Sub

    Protected Overrides Sub PropertyHasChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Status"
                'handle only status property changes for ViewModels
                If Not Object.Equals(CType(DataContext, AuxiliaryOutput).Status, oldStatus) Then
                    If Object.Equals(CType(DataContext, AuxiliaryOutput).Status, Enums.DeviceStatus.AlarmActive) Then
                        ' Background mode plays asynchronously, so the handler returns at once.
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If
                    oldStatus = CType(DataContext, AuxiliaryOutput).Status
                End If
        End Select
    End Sub

    Private Sub AuxiliaryOutputStatus_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        If TypeOf Me.DataContext Is AuxiliaryOutput Then RemoveHandler CType(Me.DataContext, AuxiliaryOutput).PropertyChanged, AddressOf PropertyHasChanged
    End Sub

End Class
