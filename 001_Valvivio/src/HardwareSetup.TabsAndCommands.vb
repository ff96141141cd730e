Imports System.Security
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools

Partial Public Class HardwareSetup

    ''' <summary>
    ''' Raised when the overview of all the site's hardware is shown: only refresh applies there.
    ''' </summary>
    Public Event SearchDisplayed As SearchDisplayedEventHandler
    ''' <summary>
    ''' Raised when a device tab is shown: its details can be saved.
    ''' </summary>
    Public Event DetailsDisplayed As DetailsDisplayedEventHandler

    ''' <summary>
    ''' NavigationService exists only once the page is hosted, so leaving the page is watched from
    ''' here; NavigationService_Navigating removes the handler when leaving is allowed.
    ''' </summary>
    Private Sub HardwareSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    ''' <summary>
    ''' Leaving a device tab asks to save its changes first; a refusal puts the previous tab back.
    ''' Selection changes of the listings inside the tabs bubble up to here and are ignored.
    ''' </summary>
    Private Sub PanelTabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not Equals(e.OriginalSource, PanelTabs) OrElse PanelTabs.SelectedIndex < 0 Then Return

        If PanelTabs.SelectedIndex <> _previousTabIndex AndAlso e.RemovedItems.Count > 0 Then
            Dim previousTab = TryCast(e.RemovedItems(0), TabItem)
            If previousTab IsNot Nothing AndAlso Not ConfirmExit(previousTab.Name) Then
                PanelTabs.SelectedIndex = _previousTabIndex
                e.Handled = True
                Return
            End If
        End If
        _previousTabIndex = PanelTabs.SelectedIndex

        If PanelTabs.SelectedItem Is AllHardwareTab Then
            RaiseEvent SearchDisplayed()
        Else
            RaiseEvent DetailsDisplayed()
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A bank double-clicked in the overview opens in the elevators tab.
    ''' </summary>
    Private Sub RadGridView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim selectedBank = TryCast(CType(sender, Telerik.Windows.Controls.RadGridView).SelectedItem, Bank)
        If selectedBank Is Nothing Then Return

        PanelTabs.SelectedItem = ElevatorsTab
        If PanelTabs.SelectedItem Is ElevatorsTab Then
            ElevatorBankListing.SelectedItem = selectedBank
        End If
    End Sub

    ''' <summary>
    ''' Choosing another bank is a change within the elevators tab, not a change of tab.
    ''' </summary>
    Private Sub ElevatorBankListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Choosing another video device is a change within the video tab, not a change of tab.
    ''' </summary>
    Private Sub VideoDeviceListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The command of the overview's delete buttons (style deleteButton): each hands it the panel,
    ''' video device, bank or door group of its row.
    ''' </summary>
    Public Shared ReadOnly DeleteHardwareCommand As New RoutedCommand("DeleteHardware", GetType(HardwareSetup))

    Shared Sub New()
        CommandManager.RegisterClassCommandBinding(GetType(HardwareSetup), New CommandBinding(DeleteHardwareCommand, AddressOf DeleteHardware_Executed))
    End Sub

    ''' <summary>
    ''' After the user confirms, the item's own delete removes it from the database at once (a new
    ''' item, never saved, has its changes rejected instead), and it leaves the site's list.
    ''' </summary>
    Private Shared Sub DeleteHardware_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim viewModel = TryCast(DirectCast(sender, HardwareSetup).DataContext, SiteViewModel)
        Dim item = TryCast(e.Parameter, Base)
        If viewModel Is Nothing OrElse viewModel.Site Is Nothing OrElse item Is Nothing Then Return
        e.Handled = True

        Dim list As IList
        Dim type As String
        If TypeOf item Is Panel Then
            list = viewModel.Site.Panels : type = Utils.GetResource("Panel")
        ElseIf TypeOf item Is VideoDevice Then
            list = viewModel.Site.VideoDevices : type = Utils.GetResource("VideoDevice")
        ElseIf TypeOf item Is Bank Then
            list = viewModel.Site.Banks : type = Utils.GetResource("ElevatorBank")
        ElseIf TypeOf item Is DoorGroup Then
            list = viewModel.Site.DoorGroups : type = Utils.GetResource("DoorGroup")
        Else
            Return
        End If

        Dim title = CStr(GetResource("Hardware", Nothing))
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(CStr(GetResource("DatabaseConnectionDeleteFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        If Not HelperFunctions.ConfirmDelete(type, CObj(item).Name, title) Then Return

        Try
            If item.IsNew Then
                item.RejectChanges()
            Else
                item.Delete()
            End If
            ' Found by reference: a deleted item's row is gone, so it can no longer be compared.
            Dim index = list.Cast(Of Object).ToList.FindIndex(Function(x) x Is item)
            If index >= 0 Then list.RemoveAt(index)
        Catch ex As SecurityException
            MessageBox.Show(String.Format(CStr(GetResource("NoPermissionToDelete", Nothing)), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As InvalidOperationException
            ' A door group that still has doors is refused by its own delete.
            MessageBox.Show(ex.Message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(GetResource("DeleteError", Nothing)), title, MessageBoxButton.OK, MessageBoxImage.Error)
            ErrorManagement.LogError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a new bank of 16 floors to the site and shows it in the elevators tab; saving the tab
    ''' writes it.
    ''' </summary>
    Private Sub AddBankButton_Click(sender As Object, e As RoutedEventArgs)
        Dim viewModel = TryCast(DataContext, SiteViewModel)
        If viewModel Is Nothing OrElse viewModel.Site Is Nothing Then Return
        Dim bank As New Bank(viewModel.Site, 16)
        viewModel.Site.Banks.Add(bank)
        ElevatorBankListing.SelectedItem = bank
    End Sub

End Class
