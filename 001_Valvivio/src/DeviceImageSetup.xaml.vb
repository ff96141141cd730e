Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.ResourceTools

''' <summary>
''' The images of a site's own devices: each panel with its doors, readers, inputs and outputs.
''' A device's image is saved as soon as it is set or removed, so the page has nothing to save.
''' </summary>
Public Class DeviceImageSetup
    Implements IAuroraSetupControl

    Private _pageManager As AuroraSetupPageManager

    ''' <summary>
    ''' The page manager is created before InitializeComponent, so it already exists when any
    ''' handler wired up in the markup first runs.
    ''' </summary>
    Public Sub New()
        _pageManager = New AuroraSetupPageManager With {.Owner = Me}
        InitializeComponent()
    End Sub

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' Nothing whenever DataContext is not a SiteViewModel, as before Initialize has run; every
    ''' caller checks for Nothing before using it.
    ''' </summary>
    Private ReadOnly Property CurrentSite As Site
        Get
            Dim viewModel = TryCast(DataContext, SiteViewModel)
            If viewModel Is Nothing Then Return Nothing
            Return viewModel.Site
        End Get
    End Property

    ''' <summary>
    ''' The site's panels, each followed by the devices of an ACU.
    ''' </summary>
    Private Function SiteDevices() As List(Of Device)
        ' An empty list, never Nothing, comes back when there is no site or it has no panels, so
        ' the items control is simply cleared.
        Dim devices As New List(Of Device)
        If CurrentSite Is Nothing OrElse CurrentSite.Panels Is Nothing Then Return devices
        For Each sitePanel As Panel In CurrentSite.Panels
            ' Each panel is listed first. Only an ACU is then followed by its doors, readers,
            ' inputs and auxiliary outputs, in that order, so an ACU with 2 doors gives panel,
            ' door, door, readers and so on. Any other panel adds just itself.
            devices.Add(sitePanel)
            Dim acuPanel = TryCast(sitePanel, ACU)
            If acuPanel IsNot Nothing Then
                devices.AddRange(acuPanel.Doors)
                devices.AddRange(acuPanel.Readers)
                devices.AddRange(acuPanel.Inputs)
                devices.AddRange(acuPanel.AuxiliaryOutputs)
            End If
        Next
        Return devices
    End Function

    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        ' Setting DataContext raises DataContextChanged, which rebuilds the device list for the
        ' new site before the listing selects it.
        DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
    End Sub

    ''' <summary>
    ''' The page keeps nothing unsaved, so leaving it is always allowed.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Return True
    End Function

    Private Sub DeviceImageSetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        DeviceItemsControl.ItemsSource = SiteDevices()
    End Sub

    Private Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The wait cursor is disposed when the Using block ends, even if the page manager's
        ' handler throws.
        Using New WaitCursor
            _pageManager.SitesListing_SelectionChanged(sender, e)
        End Using
    End Sub

    Public Sub Refresh()
        If CurrentSite Is Nothing Then Return
        ' The panels are reloaded before the list is rebuilt, so the rows match the site's current
        ' hardware.
        CurrentSite.RefreshPanels(False)
        DeviceItemsControl.ItemsSource = SiteDevices()
    End Sub

    ''' <summary>
    ''' Opens the image editor on the row's device, as the default device images page does.
    ''' </summary>
    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs)
        ' The connection is checked up front, and a connection lost while the editor is open is
        ' caught below with the same message.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(CStr(GetResource("DatabaseConnectionAddFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Try
            Dim imageEditorUI As New ImageEditorUI()
            ' The editor works on the clicked row's DataContext, which is the Device bound to that
            ' row.
            imageEditorUI.DataContext = CType(sender, FrameworkElement).DataContext

            Dim dialog As New ValvivioDialogWindow()
            dialog.Content = imageEditorUI
            dialog.ResizeMode = ResizeMode.NoResize
            dialog.Title = CStr(GetResource("ImageEditor", Nothing))
            dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
            dialog.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(CStr(GetResource("DatabaseConnectionAddFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(CStr(GetResource("DatabaseConnectionDeleteFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim selectedDevice = TryCast(CType(sender, FrameworkElement).DataContext, Device)
        ' A row with no device or no photo has nothing to delete, so no confirmation is asked.
        If selectedDevice Is Nothing OrElse selectedDevice.Photo Is Nothing Then Return
        If HelperFunctions.ConfirmInstantDelete(CStr(GetResource("DeviceImageSetup", Nothing)), selectedDevice.Name, Nothing) Then
            Try
                ' Clearing Photo removes the image at once, which is why a lost connection can
                ' surface right here.
                selectedDevice.Photo = Nothing
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CStr(GetResource("DatabaseConnectionDeleteFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

End Class
