' Shows one intrusion partition as a togglable device tile built on AuroraTogglableDeviceStatus,
' with its DataContext expected to be an IntrusionPartition. The constructor hands the root
' element and image to the base and subscribes to the default partition image, while visibility
' switches the base's refresh timer. Loaded records the starting status. Each later Status change
' notification is compared with that remembered value, so the alarm sound plays only on a
' transition into an alarm or entry state. The arm, master arm and disarm handlers call the
' partition and turn permission failures and other errors into message boxes.
Imports System.Windows
Imports System.Windows.Controls

Public Class PartitionStatus

    Inherits AuroraTogglableDeviceStatus

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Initialize(RootElement, DeviceImage)

        ' First throws if the settings hold no default image of type IntrusionPartition, so
        ' construction fails rather than producing a tile without a default image.
        ListenToDefaultImage(ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = Enums.DeviceType.IntrusionPartition))

    End Sub

    Private Sub PartitionStatus_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged

        ' The base's refresh timer runs only while the tile is visible: hiding the tile turns it
        ' off, and showing it again turns it back on.
        Me.RefreshTimerEnabled = Me.IsVisible

    End Sub

    Private Sub PartitionStatus_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Seeds the comparison baseline so that a partition already in an alarm state when the
        ' tile loads does not sound the alarm. DirectCast fails if DataContext is not an
        ' IntrusionPartition.
        oldStatus = DirectCast(DataContext, IntrusionPartition).Status

    End Sub

    ''' <summary>
    ''' Boxed last-seen status. Object.Equals compares both enum type and value, so only
    ''' IntrusionPartitionStatus members can match the checks below.
    ''' </summary>
    Private oldStatus As [Enum]

    Protected Overrides Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)

        Select Case e.PropertyName
            Case "Status"

                ' Repeated Status notifications with an unchanged value are ignored, so the alarm
                ' sounds once per change. Moving from one alarm state to another, for example
                ' AlarmTamper to AlarmVerified, still counts as a change and plays the sound
                ' again.
                If Not Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, oldStatus) Then

                    If Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.Entry) _
                    Or Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.AlarmForce) _
                    Or Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.AlarmExitError) _
                    Or Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.AlarmTwoKey) _
                    Or Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.AlarmExit) _
                    Or Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.AlarmCrossZone) _
                    Or Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.AlarmManualFire) _
                    Or Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.AlarmManualPanic) _
                    Or Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.AlarmAuxiliary) _
                    Or Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.AlarmTamper) _
                    Or Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.AlarmProgramAndTwo) _
                    Or Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.AlarmDuringProgram) _
                    Or Object.Equals(DirectCast(DataContext, IntrusionPartition).Status, Enums.IntrusionPartitionStatus.AlarmVerified) Then

                        ' Background mode returns at once, so the UI thread is not held while the
                        ' sound plays.
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)

                    End If

                    ' Updated on every change, alarm or not, so leaving an alarm state and later
                    ' returning to it sounds the alarm again.
                    oldStatus = DirectCast(DataContext, IntrusionPartition).Status
                End If

        End Select

    End Sub

    Private Sub PartitionStatus_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded

        ' Detaches from the bound partition so an unloaded tile stops reacting to its status. A tile
        ' whose partition left the pane has WPF's disconnected-item placeholder as DataContext by
        ' now; the base stopped listening to the partition when the DataContext changed.
        If TypeOf DataContext Is UniqueBase Then RemoveHandler DirectCast(DataContext, UniqueBase).PropertyChanged, AddressOf PropertyHasChanged

    End Sub

    ''' <summary>
    ''' Every failure is caught and reported to the user rather than rethrown, so a failed arm
    ''' leaves the tile usable.
    ''' </summary>
    Private Sub Arm(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            DirectCast(DataContext, IntrusionPartition).Arm()

        Catch ex As System.Security.SecurityException

            ' The same text fills the NoPermission format and serves as the message box title.
            Dim exMessage = String.Format("{0} - {1}", ResourceTools.GetResource("ToggleDevice"), ex.Message)

            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermission"), exMessage), exMessage, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception

            Dim message = ResourceTools.GetResource("ToggleDeviceError")

            ' The log entry is the header, a newline, ex.ToString, another newline, then the stack
            ' trace, while the user sees only the generic resource text.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", Environment.NewLine, ex.ToString, ex.StackTrace))

            MessageBox.Show(message, ResourceTools.GetResource("ToggleDevice"), MessageBoxButton.OK, MessageBoxImage.Error)


        End Try

    End Sub

    Private Sub ArmWithMaster(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Try

            ' Identical to the Arm handler except that True is passed to Arm.
            DirectCast(DataContext, IntrusionPartition).Arm(True)

        Catch ex As System.Security.SecurityException

            Dim exMessage = String.Format("{0} - {1}", ResourceTools.GetResource("ToggleDevice"), ex.Message)

            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermission"), exMessage), exMessage, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception

            Dim message = ResourceTools.GetResource("ToggleDeviceError")

            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", Environment.NewLine, ex.ToString, ex.StackTrace))

            MessageBox.Show(message, ResourceTools.GetResource("ToggleDevice"), MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

    Private Sub Disarm(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Try


            ' Error handling mirrors Arm: permission failures show the NoPermission text, and
            ' anything else is logged and reported generically.
            DirectCast(DataContext, IntrusionPartition).Disarm()

        Catch ex As System.Security.SecurityException

            Dim exMessage = String.Format("{0} - {1}", ResourceTools.GetResource("ToggleDevice"), ex.Message)

            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermission"), exMessage), exMessage, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception

            Dim message = ResourceTools.GetResource("ToggleDeviceError")

            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", Environment.NewLine, ex.ToString, ex.StackTrace))

            MessageBox.Show(message, ResourceTools.GetResource("ToggleDevice"), MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

End Class
