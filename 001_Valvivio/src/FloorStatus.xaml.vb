' Shows a floor device's status and offers a timed unlock, on top of AuroraTogglableDeviceStatus,
' with a Floor object as DataContext. The constructor registers the root element, the image and
' the default floor image with the base class. The timed-unlock command calls Floor.TimedUnlock
' with either the command parameter or the date last chosen in the UnlockUntil picker, whose
' allowed range is reset each time it becomes visible. On load, the user's roles set menu
' visibility and the current armed status is stored. Later property notifications compare against
' it and play a sound when the floor becomes armed or disarmed.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Input
Imports Valvivio.Enums
Imports Valvivio.Tools.ErrorManagement
Imports Valvivio.Controls
Imports Telerik.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Valvivio.ResourceTools
Imports System.Windows.Controls
Imports System.Windows

Public Class FloorStatus
    Inherits AuroraTogglableDeviceStatus

    Public Shared TimedUnlockCommand As New RoutedCommand

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        Initialize(RootElement, DeviceImage)
        ' First throws if the settings hold no default image of type Floor, so construction fails
        ' in that case.
        ListenToDefaultImage(ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = DeviceType.Floor))
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Last date picked in UnlockUntil, used when the command arrives without a parameter.
    ''' </summary>
    Dim unlockUntilValue As Date

    Private Sub CommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' A parameter is converted with CInt, otherwise the picked date is passed; the menu
            ' closes only when no exception was thrown.
            DirectCast(DataContext, Floor).TimedUnlock(If(e.Parameter Is Nothing, unlockUntilValue, CInt(e.Parameter)))
            RootElementMenu.IsOpen = False
        Catch ex As System.Security.SecurityException
            Dim caption As String = LocalizationExtension.GetResource("TimedUnlock", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex2 As InvalidOperationException
            Dim message As String = LocalizationExtension.GetResource("BadTimedUnlockValue", Nothing)
            LogError(String.Format("{0}{1}{2}{1}{3}", "Timed Unlock Error", Environment.NewLine, ex2.ToString, ex2.StackTrace))
            MessageBox.Show(message, LocalizationExtension.GetResource("TimedUnlock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = LocalizationExtension.GetResource("TimedUnlockError", Nothing)
            LogError(String.Format("{0}{1}{2}{1}{3}", "Timed Unlock Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(message, LocalizationExtension.GetResource("TimedUnlock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub UnlockUntil_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim timePicker As RadDateTimePicker = e.OriginalSource
        If timePicker Is Nothing Then
            Return
        End If
        ' Copies the selection into the text so the LostFocus parse reads the same value back.
        timePicker.DateTimeText = timePicker.SelectedValue
        unlockUntilValue = timePicker.SelectedValue
    End Sub

    Private Sub UnlockUntil_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)
        ' Limits choices to five minutes from now up to seven days ahead; shown at 10:00, the
        ' range is 10:05 to 10:00 a week later, with 10:05 selected.
        Dim currentTime As Date = Date.Now
        UnlockUntil.DisplayDateStart = currentTime.AddMinutes(5)
        UnlockUntil.DisplayDateEnd = currentTime.AddDays(7)
        UnlockUntil.SelectedValue = UnlockUntil.DisplayDateStart
    End Sub

    Private Sub UnlockUntil_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim tb As RadDateTimePicker = TryCast(e.Source, RadDateTimePicker)
        If tb IsNot Nothing Then
            Try
                ' Parses the typed text into SelectedValue; unparsable text falls back to five
                ' minutes from now, the earliest allowed time.
                tb.SetValue(RadDateTimePicker.SelectedValueProperty, DateTime.Parse(tb.GetValue(RadDateTimePicker.DateTimeTextProperty)))
            Catch ex As Exception
                tb.SetValue(RadDateTimePicker.SelectedValueProperty, DateTime.Now.AddMinutes(5))
            End Try
        End If
    End Sub

    Private Sub UpdatePermissionBindings()
        ' Either role is enough to show the arm/disarm toggle item.
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanArm") OrElse TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanDisarm") Then
            ToggleDeviceMenuItem.Visibility = Visibility.Visible
        Else
            ToggleDeviceMenuItem.Visibility = Visibility.Collapsed
        End If

        ' The timed-unlock item's visibility comes from a binding, so it is re-read here instead
        ' of set directly.
        TimedUnlockMenuItem.GetBindingExpression(VisibilityProperty).UpdateTarget()
    End Sub

    Private Sub FloorStatus_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Refreshing runs only while the control is visible.
        RefreshTimerEnabled = IsVisible
    End Sub

    Dim oldArmedStatus As [Enum]

    Private Sub FloorStatus_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        oldArmedStatus = DirectCast(DataContext, Floor).ArmedStatus
    End Sub

    Protected Overrides Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "ArmedStatus"
                ' Reacts only to a real change: Disarmed to Armed plays the sound, a repeated
                ' Armed does not, and a change to any other status is stored silently.
                If Not Equals(DirectCast(DataContext, Floor).ArmedStatus, oldArmedStatus) Then
                    If Equals(DirectCast(DataContext, Floor).ArmedStatus, ArmedStatus.Armed) Or Equals(DirectCast(DataContext, Floor).ArmedStatus, ArmedStatus.Disarmed) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.elevatording, AudioPlayMode.Background)
                    End If
                    oldArmedStatus = DirectCast(DataContext, Floor).ArmedStatus
                End If
        End Select
    End Sub

    Private Sub FloorStatus_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' The type check keeps the cast from failing when DataContext is no longer a Floor.
        If TypeOf DataContext Is Floor Then RemoveHandler DirectCast(DataContext, Floor).PropertyChanged, AddressOf PropertyHasChanged
    End Sub
End Class
