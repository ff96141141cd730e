' A WPF setup page for editing a site's map templates: handlers here drive the map surface
' `theMap`, and the control exposes Save, Refresh and ConfirmExit to the setup host. Initialize
' sets a SiteViewModel as DataContext, and DataContextChanged then gives that site to `theMap` and
' points the shared "editorVM" resource's Template at it. Loaded re-reads permission bindings,
' hooks page navigation so leaving needs a reachable database and a confirmed exit, and refreshes
' the reader panel view. Device drag runs in three steps: a preview mouse-down records the item, a
' mouse move with the left button held starts the drag, and a left button release on the control
' clears the item.
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class ActiveMapTemplateEditor
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Set by DeviceItem_PreviewMouseLeftButtonDown, read by DeviceItem_PreviewMouseMove, and
    ''' cleared on any left button release over the control, so a drag starts only after a fresh
    ''' press on a device item.
    ''' </summary>
    Private _itemBeingDragged As Object
    Private parentPage As Window
    Private mainDockPanel As Grid

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub ' New

#Region "Setup Page Management"

#Region "Properties"

    ''' <summary>
    ''' The manager is created with this control as its Owner, so forwarded events such as the site
    ''' selection are handled against this page.
    ''' </summary>
    Private _pageManager As AuroraSetupPageManager = New AuroraSetupPageManager With {.Owner = Me}
    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Setting DataContext raises DataContextChanged, which wires `theMap` to the site before
    ''' SitesListing selects it; selecting can raise SitesListing_SelectionChanged.
    ''' </summary>
    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        Me.DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' The page manager handles the selection first; the reader panel view is then re-filtered, but
    ''' only once loaded and only when the view exists.
    ''' </summary>
    Protected Friend Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        PageManager.SitesListing_SelectionChanged(sender, e)
        If IsLoaded AndAlso CType(ReaderSV.FindResource("ReaderPanelsCVS"), System.Windows.Data.CollectionViewSource).View IsNot Nothing Then
            CType(ReaderSV.FindResource("ReaderPanelsCVS"), System.Windows.Data.CollectionViewSource).View.Refresh()
        End If
    End Sub

#End Region

#End Region

#Region "Event Handlers"

#Region "Workstation"

    Private Sub ActiveMapTemplateEditor_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        ' This handler is unhooked only in NavigationService_Navigating, after an exit is allowed.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        CType(ReaderSV.FindResource("ReaderPanelsCVS"), System.Windows.Data.CollectionViewSource).View.Refresh()
        OpenMap.Focus()
    End Sub

    ''' <summary>
    ''' Any other DataContext leaves the map and the editor view model unchanged.
    ''' </summary>
    Private Sub ActiveMapTemplateEditor_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If DataContext IsNot Nothing AndAlso TypeOf DataContext Is SiteViewModel Then
            theMap.Site = DirectCast(DataContext, SiteViewModel).Site

            ' "editorVM" is the view model that the zoom, undo, redo, format and Refresh code
            ' reads its Template from, so it must point at this surface.
            Dim viewModel As TemplateEditorViewModel = DirectCast(FindResource("editorVM"), TemplateEditorViewModel)
            viewModel.Template = theMap
        End If
    End Sub

#End Region

#Region "Template Manipulation"

    Private Sub CurrentLayerTabs_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' SelectionChanged is a routed event, so selectors nested inside the tabs bubble their
        ' changes up here; comparing sender with OriginalSource ignores them.
        If Equals(sender, e.OriginalSource) Then
            If theMap IsNot Nothing Then
                If CurrentLayerTabs.SelectedContent IsNot Nothing Then
                    ' Tab order sets the layer: 0 is Device, 1 is Text, 2 is Background; any other
                    ' index leaves the layer as it was.
                    Select Case CurrentLayerTabs.SelectedIndex
                        Case 0
                            theMap.EditorLayer = EditorLayer.Device
                        Case 1
                            theMap.EditorLayer = EditorLayer.Text
                        Case 2
                            theMap.EditorLayer = EditorLayer.Background
                    End Select
                End If
            End If
        End If
    End Sub

    Private Sub importMap_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim OpenFile As New Microsoft.Win32.OpenFileDialog()
        OpenFile.FileName = "Map"
        OpenFile.Filter = "All images|*.jpg;*.jpeg;*.jpe;*.bmp;*.gif;*.ico;*.png;*.tif;*.tiff;*.hpd;*.jxr;*.wdp" +
                          "|JPEG image|*.jpg;*.jpeg;*.jpe" +
                          "|Windows BMP image|*.bmp" +
                          "|GIF image|*.gif" +
                          "|PNG image|*.png" +
                          "|TIFF image|*.tif;*.tiff" +
                          "|JPEG XR|*.hpd;*.jxr;*.wdp"
        OpenFile.FilterIndex = 0
        OpenFile.Multiselect = False
        If OpenFile.ShowDialog() = True Then
            ' With Multiselect off this loop runs at most once.
            For Each filename As String In OpenFile.FileNames
                Using mapStream As New System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                    ' Strips the leading dot after lower-casing, e.g. "Plan.PNG" gives ".PNG",
                    ' then ".png", then Substring(1, 3) gives "png".
                    Dim ext As String = System.IO.Path.GetExtension(filename).ToLower.Substring(1, System.IO.Path.GetExtension(filename).Length - 1)
                    Dim eext As Valvivio.Enums.ImageExtension
                    ' The result is ignored; when no enum member matches the text (the match is
                    ' case-sensitive), eext keeps the enum's default value.
                    [Enum].TryParse(ext, eext)
                    ' The buffer is sized to the whole file, upper bound Length - 1, so the image
                    ' bytes are passed in one array.
                    Dim maptyte(mapStream.Length - 1) As Byte
                    mapStream.Read(maptyte, 0, mapStream.Length)
                    theMap.ChangeTemplateBackground(maptyte, eext)
                End Using
            Next
        End If
    End Sub

    Private Sub removeBackgroundImag_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Passing Nothing for both the bytes and the extension clears the background image.
        theMap.ChangeTemplateBackground(Nothing, Nothing)
    End Sub

    'for Device type dragging
    Private Sub DeviceItem_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' The device to add comes from the element under the pointer, while the dragged item comes
        ' from the element whose handler fired.
        theMap.DeviceToAdd = DirectCast(TryCast(e.OriginalSource, FrameworkElement).DataContext, Device)
        _itemBeingDragged = DirectCast(sender, FrameworkElement).DataContext
    End Sub

    'used for items that were obtained via binding
    Private Sub DeviceItem_PreviewMouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        ' A drag starts only while the left button is down and a press recorded an item;
        ' DoDragDrop does not return until the drop ends.
        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed And _itemBeingDragged IsNot Nothing Then
            Dim dragSource As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            ' Drop targets must ask for the "deviceFormat" key to get the device object back.
            Dim data As New DataObject("deviceFormat", _itemBeingDragged)
            DragDrop.DoDragDrop(dragSource, data, DragDropEffects.All)
        End If
    End Sub

    Private Sub ActiveMapTemplateEditor_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        _itemBeingDragged = Nothing
    End Sub

    Private Sub NewMap_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Adding needs the "Add-Maps" role on the current thread's principal; otherwise a
        ' localized "no permission" message names the map caption.
        If (TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Maps")) Then
            theMap.Site = CType(Me.DataContext, SiteViewModel).Site
            theMap.AddNewMap()
        Else
            Dim mapCaption As String = ResourceTools.LocalizationExtension.GetResource("Map", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), mapCaption), mapCaption, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the map shown from its site, once the user confirms; the surface is left empty.
    ''' </summary>
    Private Sub DeleteMap_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim map As Map = theMap.Map
        ' Nothing is deleted unless a map is shown and the surface has a site.
        If map Is Nothing OrElse theMap.Site Is Nothing Then Exit Sub

        ' The database is checked before asking, so the user is not asked to confirm a delete that
        ' cannot run.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
            Exit Sub
        End If

        Dim mapCaption As String = ResourceTools.LocalizationExtension.GetResource("Map", Nothing)
        If Not HelperFunctions.ConfirmDelete(mapCaption, map.Name, mapCaption) Then Exit Sub

        Try
            theMap.Site.Maps.Delete(map)
            ' The surface is emptied only after the delete succeeds; on an exception the map stays
            ' shown.
            theMap.Load(Nothing)
        Catch ex As System.Security.SecurityException
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), mapCaption), mapCaption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DeleteError", Nothing), mapCaption, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub MapListing_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' The list works as a picker: the chosen map is loaded, refreshed and the OpenMap toggle
        ' closed, then the selection is reset to -1 so the same map can be picked again; that
        ' reset raises this handler again, which the index check ignores.
        If MapListing.SelectedIndex >= 0 Then
            If MapListing.SelectedValue IsNot Nothing Then
                theMap.Load(CType(MapListing.SelectedValue, Map))
                CType(MapListing.SelectedValue, Map).Refresh(False)
                OpenMap.IsChecked = False
            End If
            MapListing.SelectedIndex = -1
        End If
    End Sub

    Private Sub MapListing_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        OpenMap.IsChecked = False
    End Sub

    ''' <summary>
    ''' Each color swatch opens its picker popup on mouse up, and that popup closes when the pointer
    ''' leaves it; the six pairs below follow the same pattern.
    ''' </summary>
    Private Sub Color1_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Color1PickerPopup.IsOpen = True
    End Sub

    Private Sub Color1PickerPopup_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Color1PickerPopup.IsOpen = False
    End Sub

    Private Sub Color2_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Color2PickerPopup.IsOpen = True
    End Sub

    Private Sub Color2PickerPopup_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Color2PickerPopup.IsOpen = False
    End Sub

    Private Sub TextColor1_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        TextColor1PickerPopup.IsOpen = True
    End Sub

    Private Sub TextColor1PickerPopup_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        TextColor1PickerPopup.IsOpen = False
    End Sub

    Private Sub TextColor2_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        TextColor2PickerPopup.IsOpen = True
    End Sub

    Private Sub TextColor2PickerPopup_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        TextColor2PickerPopup.IsOpen = False
    End Sub

    Private Sub DeviceColor1_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        DeviceColor1PickerPopup.IsOpen = True
    End Sub

    Private Sub DeviceColor1PickerPopup_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        DeviceColor1PickerPopup.IsOpen = False
    End Sub

    Private Sub DeviceColor2_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        DeviceColor2PickerPopup.IsOpen = True
    End Sub

    Private Sub DeviceColor2PickerPopup_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        DeviceColor2PickerPopup.IsOpen = False
    End Sub

    Private Sub CloseOpenTemplatePopup_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ppup As Primitives.Popup = OpenTemplatePopup
        If ppup IsNot Nothing Then
            ppup.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Exceptions from theMap.Save are not caught here; the Save function below catches, logs and
    ''' reports them.
    ''' </summary>
    Private Sub SaveMap_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        theMap.Save()
    End Sub

    ''' <summary>
    ''' Returns True only when theMap.Save completes without throwing; on failure the error is
    ''' logged with its stack trace and a localized message is shown.
    ''' </summary>
    Public Function Save() As Boolean
        Dim SaveSucceeded As Boolean = False
        Try
            theMap.Save()
            SaveSucceeded = True
        Catch ex As Exception
            SaveSucceeded = False
            Dim errMsg As String = ResourceTools.LocalizationExtension.GetResource("SaveError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(errMsg, ResourceTools.LocalizationExtension.GetResource("Map", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        Return SaveSucceeded
    End Function

    Public Sub Refresh()
        ' Nothing is refreshed unless the DataContext is a SiteViewModel; the template is cast to
        ' AuroraMap before its own Refresh is called.
        If DataContext IsNot Nothing AndAlso TypeOf DataContext Is SiteViewModel Then
            Dim viewModel As TemplateEditorViewModel = DirectCast(FindResource("editorVM"), TemplateEditorViewModel)
            If viewModel IsNot Nothing AndAlso viewModel.Template IsNot Nothing Then
                CType(viewModel.Template, AuroraMap).Refresh()
            End If
            CType(ReaderSV.FindResource("ReaderPanelsCVS"), System.Windows.Data.CollectionViewSource).View.Refresh()
        End If
    End Sub

    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        ' The map surface decides whether leaving is allowed; when it is, the surface is emptied
        ' by loading Nothing.
        Dim Confirmed As Boolean = theMap.ConfirmExit()

        If Confirmed Then
            theMap.Load(Nothing)
        End If

        Return Confirmed
    End Function

    Private Sub TemplateEditor_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        Dim viewModel As TemplateEditorViewModel = DirectCast(FindResource("editorVM"), TemplateEditorViewModel)
        If viewModel IsNot Nothing AndAlso viewModel.Template IsNot Nothing Then
            ' Plus or minus on either the main keys or the keypad zooms; Ctrl must still be held
            ' when Z or Y is released to undo or redo, and Handled stops the key from bubbling
            ' further.
            If e.Key = Key.OemPlus Or e.Key = Key.Add Then
                viewModel.Template.IncreaseZoom()
                e.Handled = True
            ElseIf e.Key = Key.OemMinus Or e.Key = Key.Subtract Then
                viewModel.Template.DecreaseZoom()
                e.Handled = True
            ElseIf (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso e.Key = Key.Z Then
                viewModel.Template.Undo()
                e.Handled = True
            ElseIf (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso e.Key = Key.Y Then
                viewModel.Template.Redo()
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' With no database connection ConfirmExit is not called and navigation is cancelled; once
        ' leaving is confirmed the handler unhooks itself so later navigations are not
        ' intercepted.
        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub ApplyStyleFormats_Click(sender As Object, e As RoutedEventArgs)
        Dim viewModel As TemplateEditorViewModel = DirectCast(FindResource("editorVM"), TemplateEditorViewModel)
        If viewModel IsNot Nothing AndAlso viewModel.Template IsNot Nothing Then
            viewModel.Template.ApplyCurrentFormatConfiguration()
        End If
    End Sub

    Private Sub CollectionViewSource_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        ' Items are cast to Panel, and ICU panels are left out of the reader panel listing.
        If TypeOf CType(e.Item, Panel) Is ICU Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If
    End Sub

    Private Sub EPlexWirelessCVS_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        Dim _item As EPlexDoor = TryCast(e.Item, EPlexDoor)
        ' Only wireless EPlexDoor items pass; any other item, including ones that are not
        ' EPlexDoor, is rejected.
        If _item IsNot Nothing AndAlso _item.IsWireless Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    Private Sub UpdatePermissionBindings()
        'rebind elements
        Dim GE As System.Windows.Data.BindingExpression

        'NewMap
        GE = NewMap.GetBindingExpression(VisibilityProperty)
        ' Forces NewMap's Visibility binding to re-read its source, so the button shows the
        ' current user's permissions each time the page loads.
        GE.UpdateTarget()
    End Sub

#End Region

#End Region


End Class
