Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.ResourceTools

''' <summary>
''' The priorities of a site (name and rank), which view filters give to the events they show.
''' </summary>
Public Class PrioritySetup
    Implements IAuroraSetupControl

    Private _pageManager As AuroraSetupPageManager

    Public Sub New()
        ' The page manager exists before InitializeComponent, so handlers wired in the XAML can
        ' use it from the start.
        _pageManager = New AuroraSetupPageManager With {.Owner = Me}
        InitializeComponent()
    End Sub

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    Private ReadOnly Property CurrentSite As Site
        Get
            Dim viewModel = TryCast(DataContext, SiteViewModel)
            If viewModel Is Nothing Then Return Nothing
            Return viewModel.Site
        End Get
    End Property

    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
    End Sub

    Private Sub PrioritySetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The leave check is attached on Loaded, when the page has a NavigationService.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' Leaving needs a reachable database and a confirmed exit; the handler then detaches
        ' itself, and in every other case the navigation is cancelled.
        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The busy cursor lasts while the shared page manager switches sites, and Using ends it
        ' even if the switch throws.
        Using New WaitCursor
            _pageManager.SitesListing_SelectionChanged(sender, e)
        End Using
    End Sub

    Private Sub AddPriorityButton_Click(sender As Object, e As RoutedEventArgs) Handles AddPriorityButton.Click
        If CurrentSite Is Nothing Then Return
        ' The new priority becomes the selected row so it can be edited straight away; nothing is
        ' stored until Save.
        PriorityGrid.SelectedItem = CurrentSite.Priorities.Create()
    End Sub

    ''' <summary>
    ''' The selected priority leaves the list after the user confirms; the next save deletes it.
    ''' </summary>
    Private Sub DeletePriorityButton_Click(sender As Object, e As RoutedEventArgs) Handles DeletePriorityButton.Click
        Dim selected = TryCast(PriorityGrid.SelectedItem, Priority)
        ' Without a site or a selected Priority the click does nothing.
        If CurrentSite Is Nothing OrElse selected Is Nothing Then Return
        If HelperFunctions.ConfirmDeleteType(selected.Name, CStr(GetResource("PrioritySetup", Nothing))) Then
            CurrentSite.Priorities.Remove(selected)
        End If
    End Sub

    Public Function Save() As Boolean
        ' Without a site there is nothing to save, and False reports the save as not done.
        If CurrentSite Is Nothing Then Return False
        ' SaveWithMessages gets the page's display name for its messages, the priorities' Save as
        ' the work and their Refresh as the follow-up; both are bound to the current site's
        ' Priorities at this call.
        Return SaveWithMessages(CStr(GetResource("PrioritySetup", Nothing)), AddressOf CurrentSite.Priorities.Save, AddressOf CurrentSite.Priorities.Refresh)
    End Function

    Public Sub Refresh()
        If CurrentSite Is Nothing Then Return
        CurrentSite.Priorities.Refresh(False)
    End Sub

    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        ' A page that is not loaded or has no site is left at once.
        If Not IsLoaded OrElse CurrentSite Is Nothing Then Return True
        ' The user is asked only when the priorities were modified; the choices either save them
        ' or reject the changes.
        Return ConfirmLeaving(CurrentSite.Name, CurrentSite.Priorities.WasModified, AddressOf Save, AddressOf CurrentSite.Priorities.RejectChanges)
    End Function

End Class
