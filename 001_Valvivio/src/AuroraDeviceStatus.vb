Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

''' <summary>
''' Base of the status tiles. The tile's DataContext is one Device: the tile listens to its
''' property changes (PropertyHasChanged) and shows its picture, or the default picture of its
''' device type when it has none.
''' </summary>
Public MustInherit Class AuroraDeviceStatus
    Inherits UserControl

    Private _rootElement As FrameworkElement
    Private _deviceImage As Image
    Private _defaultImage As DefaultDeviceImage

    Public Sub New()
        AddHandler DataContextChanged, AddressOf DeviceChanged
        AddHandler Loaded, AddressOf TileLoaded
    End Sub

    ''' <summary>
    ''' Hands the tile's root element and picture to the base. Tiles that do not call it are looked
    ''' up by their names, RootElement and DeviceImage, when the device is set.
    ''' </summary>
    Protected Sub Initialize(ByVal rootElement As FrameworkElement, ByVal deviceImage As Image)
        _rootElement = rootElement
        _deviceImage = deviceImage
    End Sub

    ''' <summary>
    ''' Called for every property change of the tile's device.
    ''' </summary>
    Protected MustOverride Sub PropertyHasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

    ''' <summary>
    ''' Handler for the PropertyChanged of the tile type's DefaultDeviceImage (wired by each tile
    ''' through ListenToDefaultImage).
    ''' </summary>
    Protected Sub DefaultImageHasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        _defaultImage = TryCast(sender, DefaultDeviceImage)
        ShowImage()
    End Sub

    ''' <summary>
    ''' The default pictures live as long as the settings, so the tile listens to its type's one
    ''' only while loaded; an unloaded tile is then not kept alive by them.
    ''' </summary>
    Protected Sub ListenToDefaultImage(ByVal defaultImage As INotifyPropertyChanged)
        AddHandler defaultImage.PropertyChanged, AddressOf DefaultImageHasChanged
        AddHandler Unloaded, Sub(s, e) RemoveHandler defaultImage.PropertyChanged, AddressOf DefaultImageHasChanged
        AddHandler Loaded, Sub(s, e)
                               RemoveHandler defaultImage.PropertyChanged, AddressOf DefaultImageHasChanged
                               AddHandler defaultImage.PropertyChanged, AddressOf DefaultImageHasChanged
                           End Sub
    End Sub

    Private Sub DeviceChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        StopListening(e.OldValue)
        Listen(e.NewValue)
        FindParts()
        ShowImage()
    End Sub

    ''' <summary>
    ''' The tiles stop listening to their device when unloaded, so a tile loaded again listens anew.
    ''' </summary>
    Private Sub TileLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Listen(DataContext)
    End Sub

    ''' <summary>
    ''' Any earlier subscription is removed first, so the device never reaches the tile twice.
    ''' </summary>
    Private Sub Listen(ByVal device As Object)
        StopListening(device)
        If TypeOf device Is INotifyPropertyChanged Then
            AddHandler DirectCast(device, INotifyPropertyChanged).PropertyChanged, AddressOf PropertyHasChanged
            AddHandler DirectCast(device, INotifyPropertyChanged).PropertyChanged, AddressOf DevicePhotoChanged
        End If
    End Sub

    Private Sub StopListening(ByVal device As Object)
        If TypeOf device Is INotifyPropertyChanged Then
            RemoveHandler DirectCast(device, INotifyPropertyChanged).PropertyChanged, AddressOf PropertyHasChanged
            RemoveHandler DirectCast(device, INotifyPropertyChanged).PropertyChanged, AddressOf DevicePhotoChanged
        End If
    End Sub

    Private Sub FindParts()
        If _rootElement Is Nothing Then _rootElement = TryCast(FindName("RootElement"), FrameworkElement)
        If _deviceImage Is Nothing Then _deviceImage = TryCast(FindName("DeviceImage"), Image)
    End Sub

    ''' <summary>
    ''' Called by the map editor when it turns the tile (or the map item holding it) by angle: the
    ''' tile's content is turned back so its texts stay level, and only the picture keeps the angle.
    ''' </summary>
    Public Sub ChangeRotation(ByVal angle As Double)
        FindParts()
        If _rootElement IsNot Nothing Then
            _rootElement.RenderTransformOrigin = New Point(0.5, 0.5)
            _rootElement.RenderTransform = New RotateTransform(-angle)
        End If
        If _deviceImage IsNot Nothing Then
            _deviceImage.RenderTransformOrigin = New Point(0.5, 0.5)
            _deviceImage.RenderTransform = New RotateTransform(angle)
        End If
    End Sub

    Private Sub DevicePhotoChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "Photo" Then ShowImage()
    End Sub

    ''' <summary>
    ''' The device's own picture wins over the default of its type; with neither the picture is
    ''' cleared.
    ''' </summary>
    Private Sub ShowImage()
        Dim device = TryCast(DataContext, Device)
        If _deviceImage Is Nothing OrElse device Is Nothing Then Return

        Dim picture As ValvivioImage = device.Photo
        If picture Is Nothing Then
            If _defaultImage Is Nothing Then _defaultImage = DefaultImageOf(device)
            If _defaultImage IsNot Nothing Then picture = _defaultImage.Photo
        End If
        _deviceImage.Source = If(picture Is Nothing OrElse picture.Image Is Nothing, Nothing, ImageSourceConverter.ImageFromBytes(picture.Image))
    End Sub

    ''' <summary>
    ''' The device classes are named like their DeviceType members; every kind of panel shares the
    ''' Panel picture.
    ''' </summary>
    Private Shared Function DefaultImageOf(ByVal device As Device) As DefaultDeviceImage
        Dim type As DeviceType
        If TypeOf device Is Panel Then
            type = DeviceType.Panel
        ElseIf Not [Enum].TryParse(device.GetType.Name, type) Then
            Return Nothing
        End If
        Return ApplicationSettings.DefaultDeviceImages.FirstOrDefault(Function(x) x.Type = type)
    End Function

End Class

''' <summary>
''' Base of the tiles whose device can be switched (lock/unlock, arm/disarm, shunt, bypass): a
''' double-click or the ToggleDevice menu item toggles it, RevertDeviceStatus returns it to its
''' schedule, and while RefreshTimerEnabled the device's status is read again every five seconds.
''' </summary>
Public MustInherit Class AuroraTogglableDeviceStatus
    Inherits AuroraDeviceStatus

    Private _refreshTimer As DispatcherTimer

    Public Property RefreshTimerEnabled As Boolean
        Get
            Return _refreshTimer IsNot Nothing AndAlso _refreshTimer.IsEnabled
        End Get
        Set(value As Boolean)
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 5)}
                AddHandler _refreshTimer.Tick, AddressOf RefreshDevice
            End If
            _refreshTimer.IsEnabled = value
        End Set
    End Property

    Private Sub RefreshDevice(ByVal sender As Object, ByVal e As EventArgs)
        Dim device = TryCast(DataContext, Device)
        If device IsNot Nothing Then device.RefreshStatus()
    End Sub

    Protected Sub RootElement_PreviewMouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left AndAlso e.ClickCount = 2 Then
            ToggleDevice(sender, e)
        End If
    End Sub

    Protected Sub ToggleDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim device = TryCast(DataContext, TogglableDevice)
        If device Is Nothing Then Return
        Try
            device.ToggleArmedStatus()
        Catch ex As System.Security.SecurityException
            Dim caption As String = LocalizationExtension.GetResource("ToggleDevice", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Device Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(LocalizationExtension.GetResource("ToggleDeviceError", Nothing), LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Protected Sub RevertDeviceStatus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim device = TryCast(DataContext, TogglableDevice)
        If device Is Nothing Then Return
        Try
            device.RevertToTimeZoneAssignedStatus()
        Catch ex As System.Security.SecurityException
            Dim caption As String = LocalizationExtension.GetResource("RevertToSchedule", Nothing)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Revert Device Status Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(LocalizationExtension.GetResource("CannotRevert", Nothing), LocalizationExtension.GetResource("RevertToSchedule", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
