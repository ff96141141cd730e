' Code-behind for a door's status control: it plays lock, unlock and alarm sounds when the bound
' Door's armed state or status changes, and shows or hides menu items by the current principal's
' roles. It also runs pulse and timed-unlock actions on the Door and turns their failures into
' localized message boxes. The DataContext is cast to Door throughout, so it must hold a Door by
' the time the control loads. The last seen states are seeded on load and compared on each
' property change, and the change handler is detached on unload.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls

Partial Public Class DoorStatus
    Inherits AuroraTogglableDeviceStatus

    ''' <summary>
    ''' Holds the time last chosen in the UnlockUntil picker; timed unlock uses it when the command
    ''' carries no parameter.
    ''' </summary>
    Private unlockUntilValue As DateTime
    Public Shared TimedUnlockCommand As New RoutedCommand
    ''' <summary>
    ''' Last seen ArmedStatus and Status, so a sound plays only when a value actually changes, not
    ''' on every change notification.
    ''' </summary>
    Dim oldArmedStatus As [Enum]
    Dim oldStatus As [Enum]

#Region " Constructor "

    Sub New()
        'Be sure to call this Before performing other initialization.
        Me.InitializeComponent()

        'Send control references to the Base Class for initialization
        MyBase.Initialize(RootElement, DeviceImage)

        ' LINQ First throws InvalidOperationException if the settings hold no default image of
        ' type Door.
        ListenToDefaultImage(ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = Enums.DeviceType.Door))
    End Sub

#End Region

#Region " Show Grants "

    Private Sub DoorStatus_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' The refresh timer runs only while the control is visible, and stops when it is hidden.
        Me.RefreshTimerEnabled = Me.IsVisible
    End Sub

    Private Sub DoorStatus_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        ' Seeding from the loaded Door means the first change notification is compared against
        ' real values rather than Nothing.
        oldArmedStatus = CType(Me.DataContext, Door).ArmedStatus
        oldStatus = CType(Me.DataContext, Door).Status
    End Sub

    Protected Overrides Sub PropertyHasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "ArmedStatus"
                ' Armed plays the lock sound and Disarmed plays the unlock sound. Any other new
                ' value is stored silently, so a later return to Armed still counts as a change.
                If Not Object.Equals(CType(Me.DataContext, Door).ArmedStatus, oldArmedStatus) Then
                    If Object.Equals(CType(Me.DataContext, Door).ArmedStatus, Enums.ArmedStatus.Armed) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.DoorLock, AudioPlayMode.Background)

                    ElseIf Object.Equals(CType(Me.DataContext, Door).ArmedStatus, Enums.ArmedStatus.Disarmed) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.DoorUnlock, AudioPlayMode.Background)
                    End If
                    oldArmedStatus = CType(Me.DataContext, Door).ArmedStatus
                End If
            Case "Status"
                If Not Object.Equals(CType(Me.DataContext, Door).Status, oldStatus) Then
                    ' The sound plays only on entering Alarm. Leaving Alarm just updates the
                    ' stored status.
                    If Object.Equals(CType(Me.DataContext, Door).Status, Enums.DeviceStatus.Alarm) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If
                    oldStatus = CType(Me.DataContext, Door).Status
                End If
        End Select
    End Sub

    Private Sub UpdatePermissionBindings()
        ' The thread principal must be a ValvivioPrincipal, or the role checks below fail on
        ' Nothing.
        Dim currentPrincipal As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

        ' One of the two roles is enough to show the toggle item.
        If currentPrincipal.IsInRole("CanArm") OrElse currentPrincipal.IsInRole("CanDisarm") Then
            ToggleDeviceMenuItem.Visibility = Windows.Visibility.Visible
        Else
            ToggleDeviceMenuItem.Visibility = Windows.Visibility.Collapsed
        End If

        ' Forces the XAML Visibility bindings of these two items to re-read their source on each
        ' load.
        PulseMenuItem.GetBindingExpression(MenuItem.VisibilityProperty).UpdateTarget()
        TimedUnlockMenuItem.GetBindingExpression(MenuItem.VisibilityProperty).UpdateTarget()
    End Sub

#End Region

#Region " Pulse "

    Private Sub PulseDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            CType(Me.DataContext, Door).Pulse()

        Catch ex As System.Security.SecurityException
            Dim caption As String
            caption = LocalizationExtension.GetResource("Pulse", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception
            Dim message As String = LocalizationExtension.GetResource("PulseError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Pulse Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(message, LocalizationExtension.GetResource("Pulse", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

#End Region

#Region " Timed Unlock "

    Private Sub CommandBinding_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            ' A command parameter, when present, is converted with CInt and passed on. Otherwise
            ' the picker's last date is used. The menu closes only on success, because any
            ' exception skips this step.
            CType(Me.DataContext, Door).TimedUnlock(If(e.Parameter Is Nothing, unlockUntilValue, CInt(e.Parameter)))
            Me.RootElementMenu.IsOpen = False

        Catch ex As System.Security.SecurityException
            Dim caption As String
            caption = LocalizationExtension.GetResource("TimedUnlock", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As InvalidOperationException
            Dim message As String = LocalizationExtension.GetResource("BadTimedUnlockValue", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Timed Unlock Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(message, LocalizationExtension.GetResource("TimedUnlock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception
            Dim message As String = LocalizationExtension.GetResource("TimedUnlockError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Timed Unlock Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(ex.ToString, LocalizationExtension.GetResource("TimedUnlock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Always enabled. A denied unlock surfaces as a SecurityException in the Executed handler
    ''' instead.
    ''' </summary>
    Private Sub CommandBinding_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub UnlockUntil_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim picker As RadDateTimePicker = CType(e.OriginalSource, RadDateTimePicker)
        ' A cleared picker leaves unlockUntilValue at its previous value.
        If Not picker.SelectedValue.HasValue Then Exit Sub
        ' Mirrors the chosen value into the picker's text, so LostFocus can parse it back later.
        picker.DateTimeText = picker.SelectedValue
        unlockUntilValue = CType(picker.SelectedValue, DateTime)
    End Sub

    Private Sub UnlockUntil_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim now As DateTime = DateTime.Now
        ' Runs on both show and hide. If shown at 10:00, the selectable range is 10:05 to 10:00
        ' seven days later, with 10:05 preselected.
        UnlockUntil.DisplayDateStart = now.AddMinutes(5)
        UnlockUntil.DisplayDateEnd = now.AddDays(7)
        UnlockUntil.SelectedValue = UnlockUntil.DisplayDateStart
    End Sub

    Private Sub UnlockUntil_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim picker As RadDateTimePicker = TryCast(e.Source, RadDateTimePicker)
        If picker IsNot Nothing Then
            Try
                ' Typed text is parsed with DateTime.Parse under the current culture. Unparsable
                ' text falls back to now plus five minutes, matching the range start.
                picker.SetValue(RadDateTimePicker.SelectedValueProperty, DateTime.Parse(picker.GetValue(RadDateTimePicker.DateTimeTextProperty)))
            Catch ex As Exception
                picker.SetValue(RadDateTimePicker.SelectedValueProperty, DateTime.Now.AddMinutes(5))
            End Try
        End If
    End Sub

#End Region

#Region " Unwire Events "

    Private Sub DoorStatus_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' Detaching stops the Door from calling into an unloaded control. The type check skips the
        ' removal when the DataContext is no longer a Door.
        If TypeOf Me.DataContext Is Door Then RemoveHandler CType(Me.DataContext, Door).PropertyChanged, AddressOf Me.PropertyHasChanged
    End Sub

#End Region

End Class
