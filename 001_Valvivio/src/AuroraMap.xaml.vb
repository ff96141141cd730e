Imports System.ComponentModel
Imports System.Windows.Markup

''' <summary>
''' A site's map: the map editor's drawing surface (theMap) and, read-only, the map windows opened
''' from the menu and from response instructions. Devices and links to other maps sit on the device
''' layer, labels on the text layer, shapes, lines and pictures on the background layer.
''' </summary>
Partial Public Class AuroraMap

    Private _map As Map
    Private _site As Site
    Private _deviceToAdd As Device
    Private ReadOnly _receives As New List(Of MouseBinding)
    Private ReadOnly _viewModel As AuroraMapViewModel

    Private Shared ReadOnly MapChangedEventArgs As New PropertyChangedEventArgs("Map")
    Private Shared ReadOnly MapHeightChangedEventArgs As New PropertyChangedEventArgs("MapHeight")
    Private Shared ReadOnly MapWidthChangedEventArgs As New PropertyChangedEventArgs("MapWidth")

    ''' <summary>
    ''' A map with no default size gets 800 by 600, the size of the empty surface.
    ''' </summary>
    Private Const DefaultMapWidth As Double = 800
    Private Const DefaultMapHeight As Double = 600

    Public Sub New()
        InitializeComponent()

        ' A background picture larger than the map makes the map grow to it.
        _setTemplateSizeToBgImage = True
        Initalize(TemplateRoot, BackgroundInkCanvas, TextInkCanvas, ManipulatorsContainer, TemplateScrollViewer, RootScaleTransform, DeviceInkCanvas)

        CommandBindings.Add(New CommandBinding(MapCommands.AdjustMouseDown, AddressOf AdjustMouseDown_Executed))
        CommandBindings.Add(New CommandBinding(MapCommands.AdjustMouseMove, AddressOf AdjustMouseMove_Executed))
        CommandBindings.Add(New CommandBinding(MapCommands.DrawTemplateComplete, AddressOf DrawTemplateComplete_Executed))

        AddHandler TemplateRoot.MouseLeftButtonDown, Sub(s, e) RaiseReceived(MouseAction.LeftDown)
        AddHandler TemplateRoot.MouseMove, Sub(s, e) RaiseReceived(MouseAction.MouseMove)
        AddHandler TemplateRoot.MouseLeftButtonUp, Sub(s, e) RaiseReceived(MouseAction.LeftUp)
        AddHandler TemplateRoot.Drop, AddressOf TemplateRoot_Drop

        ' The editor's name, height and width boxes bind through the map's view model.
        _viewModel = New AuroraMapViewModel(Me)
        DataContext = _viewModel
    End Sub

#Region "Properties"

    ''' <summary>
    ''' The mouse bindings the map acts on: MouseAction.LeftDown, MouseMove and LeftUp name the
    ''' step, the command what is done.
    ''' </summary>
    Public ReadOnly Property Receives As List(Of MouseBinding)
        Get
            Return _receives
        End Get
    End Property

    ''' <summary>
    ''' The map shown, or Nothing.
    ''' </summary>
    Public ReadOnly Property Map As Map
        Get
            Return _map
        End Get
    End Property

    ''' <summary>
    ''' The site whose maps and devices the map uses; new maps are made in it.
    ''' </summary>
    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            _site = value
        End Set
    End Property

    ''' <summary>
    ''' The device the editor's device list last pressed, placed by a click in device placement
    ''' mode.
    ''' </summary>
    Public Property DeviceToAdd As Device
        Get
            Return _deviceToAdd
        End Get
        Set(value As Device)
            _deviceToAdd = value
        End Set
    End Property

    Public ReadOnly Property MapHeight As Double
        Get
            Return If(_map Is Nothing, 0, _map.Height)
        End Get
    End Property

    Public ReadOnly Property MapWidth As Double
        Get
            Return If(_map Is Nothing, 0, _map.Width)
        End Get
    End Property

    ''' <summary>
    ''' True while the map has edits that are not saved.
    ''' </summary>
    Public ReadOnly Property ChangesWereMade As Boolean
        Get
            Return _map IsNot Nothing AndAlso (CanUndo OrElse _map.WasModified)
        End Get
    End Property

#End Region

#Region "Loading and saving"

    ''' <summary>
    ''' Shows a map, or an empty surface for Nothing. The undo history starts empty.
    ''' </summary>
    Public Sub Load(ByVal map As Map)
        ' A read-only template takes no background, so the read-only state is lifted while the
        ' map is built.
        Dim wasReadOnly As Boolean = Me.ReadOnly
        If wasReadOnly Then Me.ReadOnly = False

        ClearTemplate()
        _map = map

        If _map IsNot Nothing Then
            TemplateRoot.Height = If(_map.Height > 0, _map.Height, DefaultMapHeight)
            TemplateRoot.Width = If(_map.Width > 0, _map.Width, DefaultMapWidth)
            Dim layout As SerializableTemplate = DeserializeLayers(_map)
            ShowBackground(_map, layout)
            TemplateName = _map.Name
        Else
            TemplateRoot.Height = DefaultMapHeight
            TemplateRoot.Width = DefaultMapWidth
            TemplateName = String.Empty
        End If

        If wasReadOnly Then
            Me.ReadOnly = True
            For Each label As MapLabel In TextLayer.Children.OfType(Of MapLabel)()
                label.ReadOnly = True
            Next
        End If

        stateWatcher.Clear()
        ' The view model follows the new map's name and size; the old map's notices only make it
        ' read the shown map again.
        _viewModel.Template = Me
        RaisePropertyChanged(MapChangedEventArgs)
        RaisePropertyChanged(MapHeightChangedEventArgs)
        RaisePropertyChanged(MapWidthChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Writes the layers, the size and the background picture into the map and saves it.
    ''' </summary>
    Public Sub Save()
        If _map Is Nothing Then Exit Sub

        If Not Double.IsNaN(TemplateRoot.Height) Then _map.Height = TemplateRoot.Height
        If Not Double.IsNaN(TemplateRoot.Width) Then _map.Width = TemplateRoot.Width
        StoreBackground(_map)
        _map.Contents = SerializeLayers(_map, Enums.MeasurementUnit.Pixels, _map.CardTemplateType)
        _map.Save()
        stateWatcher.Clear()
    End Sub

    ''' <summary>
    ''' Reloads the site's maps. The map shown is read again unless it has unsaved edits; a map
    ''' deleted meanwhile leaves the surface empty.
    ''' </summary>
    Public Sub Refresh()
        If _site IsNot Nothing Then _site.Maps.Refresh(True)
        If _map Is Nothing OrElse _map.IsNew Then Exit Sub

        If _site IsNot Nothing AndAlso Not _site.Maps.Contains(_map) Then
            Load(Nothing)
        ElseIf Not ChangesWereMade Then
            _map.Refresh(False)
            Load(_map)
        End If
    End Sub

    ''' <summary>
    ''' Asks what to do with unsaved edits: Yes saves, No drops them, Cancel stays. True when the
    ''' map may be left.
    ''' </summary>
    Public Function ConfirmExit() As Boolean
        If Not ChangesWereMade Then Return True

        Select Case MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("UnsavedChangesPrompt", Nothing)),
                                    CStr(ResourceTools.LocalizationExtension.GetResource("UnsavedChangesTitle", Nothing)),
                                    MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
            Case MessageBoxResult.Yes
                Try
                    Save()
                Catch ex As Exception
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                    MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("SaveError", Nothing)),
                                    CStr(ResourceTools.LocalizationExtension.GetResource("Map", Nothing)),
                                    MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End Try
                Return True
            Case MessageBoxResult.No
                ' A map never saved leaves the site's list with its edits.
                If _map.IsNew AndAlso _site IsNot Nothing Then
                    _site.Maps.RejectChanges()
                Else
                    _map.RejectChanges()
                End If
                stateWatcher.Clear()
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Starts a new map of the site, once the map shown may be left.
    ''' </summary>
    Public Sub AddNewMap()
        If _site Is Nothing OrElse Not ConfirmExit() Then Exit Sub
        Load(_site.Maps.Create())
    End Sub

#End Region

#Region "Map properties"

    Public Sub ChangeMapTemplateName(ByVal name As String)
        If _map Is Nothing OrElse _map.Name = name Then Exit Sub
        stateWatcher.Add(_map, Nothing, {"Name"}, {_map.Name}, {name})
        _map.Name = name
        TemplateName = name
    End Sub

    Public Sub ChangeHeight(ByVal value As Double)
        If _map Is Nothing OrElse value <= 0 Then Exit Sub
        stateWatcher.Add({New PropertyStateMomento(TemplateRoot, Nothing, {"Height"}, {TemplateRoot.Height}, {value}),
                          New PropertyStateMomento(_map, Nothing, {"Height"}, {_map.Height}, {value})})
        TemplateRoot.Height = value
        _map.Height = value
        RaisePropertyChanged(MapHeightChangedEventArgs)
    End Sub

    Public Sub ChangeWidth(ByVal value As Double)
        If _map Is Nothing OrElse value <= 0 Then Exit Sub
        stateWatcher.Add({New PropertyStateMomento(TemplateRoot, Nothing, {"Width"}, {TemplateRoot.Width}, {value}),
                          New PropertyStateMomento(_map, Nothing, {"Width"}, {_map.Width}, {value})})
        TemplateRoot.Width = value
        _map.Width = value
        RaisePropertyChanged(MapWidthChangedEventArgs)
    End Sub

#End Region

#Region "Mouse"

    ''' <summary>
    ''' Runs the commands bound in Receives to one mouse step, with the map as their target.
    ''' </summary>
    Private Sub RaiseReceived(ByVal action As System.Windows.Input.MouseAction)
        For Each binding As MouseBinding In _receives.Where(Function(b) b.MouseAction = action)
            Dim routed As RoutedCommand = TryCast(binding.Command, RoutedCommand)
            If routed IsNot Nothing Then
                If routed.CanExecute(binding.CommandParameter, Me) Then routed.Execute(binding.CommandParameter, Me)
            ElseIf binding.Command IsNot Nothing AndAlso binding.Command.CanExecute(binding.CommandParameter) Then
                binding.Command.Execute(binding.CommandParameter)
            End If
        Next
    End Sub

    Private Sub AdjustMouseDown_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        If Me.ReadOnly OrElse _map Is Nothing Then Exit Sub
        If Mode = EditorMode.DevicePlacement Then
            If _deviceToAdd IsNot Nothing Then PlaceDevice(_deviceToAdd, Mouse.GetPosition(DeviceLayer))
        Else
            BeginPlacement()
            If _draggingMode Then TemplateRoot.CaptureMouse()
        End If
    End Sub

    Private Sub AdjustMouseMove_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ContinuePlacement()
    End Sub

    Private Sub DrawTemplateComplete_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        EndPlacement()
        TemplateRoot.ReleaseMouseCapture()
    End Sub

    ''' <summary>
    ''' A device dragged from the editor's lists ("deviceFormat") lands where it is dropped.
    ''' </summary>
    Private Sub TemplateRoot_Drop(ByVal sender As Object, ByVal e As DragEventArgs)
        If Me.ReadOnly OrElse _map Is Nothing Then Exit Sub
        Dim device As Device = TryCast(e.Data.GetData("deviceFormat"), Device)
        If device Is Nothing Then Exit Sub
        EditorLayer = EditorLayer.Device
        PlaceDevice(device, e.GetPosition(DeviceLayer))
        e.Handled = True
    End Sub

#End Region

#Region "Map items"

    ''' <summary>
    ''' Map links are drawn like shapes, in the current colours.
    ''' </summary>
    Protected Overrides Function CreateItemForMode(ByVal editorMode As EditorMode) As FrameworkElement
        If editorMode = EditorMode.MapLinkPlacement Then
            Dim link As New MapLink
            link.OutlineColor = Color1
            link.FillColor = Color2
            link.LineThickness = LineThickness
            Return link
        End If
        Return MyBase.CreateItemForMode(editorMode)
    End Function

    ''' <summary>
    ''' A drawn map link asks which of the site's other maps it opens; without a choice it goes.
    ''' </summary>
    Protected Overrides Function AcceptPlacedItem(ByVal item As FrameworkElement) As Boolean
        Dim link As MapLink = TryCast(item, MapLink)
        If link Is Nothing Then Return True
        link.LinkedMap = ChooseLinkedMap()
        If link.LinkedMap Is Nothing Then Return False
        AddHandler link.MapLinkClicked, AddressOf MapLink_Clicked
        Return True
    End Function

    Private Function ChooseLinkedMap() As Map
        If _site Is Nothing Then Return Nothing
        Dim choices As New ListBox With {.ItemsSource = _site.Maps.Where(Function(m) m IsNot _map).ToList(), .DisplayMemberPath = "Name", .MinWidth = 200, .MinHeight = 150}
        Dim window As New ValvivioDialogWindow With {.Title = CStr(ResourceTools.LocalizationExtension.GetResource("Maps", Nothing)),
                                                   .Content = choices, .SizeToContent = SizeToContent.WidthAndHeight}
        AddHandler choices.MouseDoubleClick, Sub(s, e) window.Close()
        window.ShowDialog()
        Return TryCast(choices.SelectedItem, Map)
    End Function

    ''' <summary>
    ''' In a map window a click on a link shows the linked map there.
    ''' </summary>
    Private Sub MapLink_Clicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim link As MapLink = DirectCast(sender, MapLink)
        If Me.ReadOnly AndAlso link.LinkedMap IsNot Nothing Then
            Load(link.LinkedMap)
            Dim host As Window = Window.GetWindow(Me)
            If host IsNot Nothing Then host.Title = link.LinkedMap.Name
        End If
    End Sub

    ''' <summary>
    ''' Puts a device on the device layer with the size and angle of the device last handled, and
    ''' its name just below it. A device is on a map once.
    ''' </summary>
    Private Sub PlaceDevice(ByVal device As Device, ByVal position As Point)
        If DeviceLayer.Children.OfType(Of FrameworkElement)().Any(Function(c) c.DataContext Is device) Then Exit Sub

        Dim element As FrameworkElement = CreateDeviceElement(device)
        element.Height = _previousDeviceHeight
        element.Width = _previousDeviceWidth
        element.RenderTransform = New RotateTransform(_previousDeviceAngle)
        PlaceElement(element, DeviceLayer, position)
        If TypeOf element Is AuroraDeviceStatus Then DirectCast(element, AuroraDeviceStatus).ChangeRotation(_previousDeviceAngle)

        Dim name As ContentControl = CreateNamePlaceholder(device)
        name.FontSize = SelectedFontSize
        name.FontFamily = SelectedFontFamily
        name.FontWeight = SelectedFontWeight
        name.FontStyle = SelectedFontStyle
        name.Foreground = New SolidColorBrush(Color1)
        PlaceElement(name, DeviceLayer, New Point(position.X, position.Y + _previousDeviceHeight))
    End Sub

    ''' <summary>
    ''' The status tile of the device's kind; a device with no tile shows as its name.
    ''' </summary>
    Private Shared Function CreateDeviceElement(ByVal device As Device) As FrameworkElement
        Dim tile As AuroraDeviceStatus = Nothing
        If TypeOf device Is Door Then
            tile = New DoorStatus
        ElseIf TypeOf device Is Input Then
            tile = New InputStatus
        ElseIf TypeOf device Is AuxiliaryOutput Then
            tile = New AuxiliaryOutputStatus
        ElseIf TypeOf device Is Gateway Then
            tile = New GatewayStatus
        ElseIf TypeOf device Is IntrusionPartition Then
            tile = New PartitionStatus
        ElseIf TypeOf device Is IntrusionZone Then
            tile = New ZoneStatus
        ElseIf TypeOf device Is IntrusionArea Then
            tile = New AreaStatus
        ElseIf TypeOf device Is Floor Then
            tile = New FloorStatus
        End If

        If tile IsNot Nothing Then
            tile.DataContext = device
            Return tile
        End If
        Return New ContentControl With {.DataContext = device, .Content = device.Name}
    End Function

    Private Shared Function CreateNamePlaceholder(ByVal device As Device) As ContentControl
        Dim placeholder As New DeviceNamePlaceholder(device)
        Return New ContentControl With {.DataContext = placeholder, .Content = placeholder.DeviceName}
    End Function

    ''' <summary>
    ''' Devices, their names and map links are found again in the site; items whose device or map
    ''' is gone are left out.
    ''' </summary>
    Protected Overrides Function CreateElement(ByVal owner As Template, ByVal item As TemplateItem, ByRef layer As InkCanvas) As FrameworkElement
        If item.ContentType = GetType(MapLink).Name Then
            Dim linked As Map = If(_site Is Nothing, Nothing, _site.Maps.FirstOrDefault(Function(m) m.ID = item.LinkID))
            If linked Is Nothing Then Return Nothing
            Dim link As New MapLink
            If Not String.IsNullOrEmpty(item.Content) Then link.Content = XamlReader.Parse(item.Content)
            link.LinkedMap = linked
            link.LinkedMapPlacement = item.LinkedMapPlacement
            AddHandler link.MapLinkClicked, AddressOf MapLink_Clicked
            layer = DeviceLayer
            Return link
        End If

        If item.DeviceID <> Guid.Empty AndAlso item.ContentType <> GetType(TemplateImage).Name AndAlso item.ContentType <> GetType(Image).Name Then
            Dim device As Device = FindDevice(item.DeviceID)
            If device Is Nothing Then Return Nothing
            layer = DeviceLayer
            If item.Content = GetType(DeviceNamePlaceholder).Name Then
                Dim name As ContentControl = CreateNamePlaceholder(device)
                ApplyFont(name, item)
                Return name
            End If
            Return CreateDeviceElement(device)
        End If

        Return MyBase.CreateElement(owner, item, layer)
    End Function

    Private Function FindDevice(ByVal id As Guid) As Device
        If _site Is Nothing Then Return Nothing
        Return SiteDevices(_site).FirstOrDefault(Function(d) d.ID = id)
    End Function

    ''' <summary>
    ''' The devices of a site a map can show: its panels and what they hold, its banks' floors, the
    ''' E-Plex doors of its door groups, and the gateways with their routers. Lists a panel type
    ''' does not have (Nothing) are passed over.
    ''' </summary>
    Friend Shared Function SiteDevices(ByVal site As Site) As List(Of Device)
        Dim devices As New List(Of Device)
        Dim add = Sub(list As IEnumerable)
                      If list IsNot Nothing Then devices.AddRange(list.OfType(Of Device)())
                  End Sub

        For Each panel As Panel In site.Panels
            devices.Add(panel)
            Dim acu As ACU = TryCast(panel, ACU)
            If acu IsNot Nothing Then
                add(acu.Doors)
                add(acu.Readers)
                add(acu.Inputs)
                add(acu.AuxiliaryOutputs)
                add(acu.IOCBInputs)
                add(acu.IOCBOutputs)
            End If
            Dim icu As ICU = TryCast(panel, ICU)
            If icu IsNot Nothing Then
                add(icu.Zones)
                add(icu.Partitions)
                add(icu.Areas)
            End If
        Next
        For Each bank As Bank In site.Banks
            add(bank.Floors)
        Next
        For Each doorGroup As DoorGroup In site.DoorGroups
            add(doorGroup.AssignedDoors)
        Next
        For Each gateway As Gateway In ApplicationSettings.Gateways
            devices.Add(gateway)
            add(gateway.Routers)
        Next

        Return devices.Distinct().ToList()
    End Function

#End Region

End Class
