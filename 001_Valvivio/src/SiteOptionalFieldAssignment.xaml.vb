Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.ResourceTools

''' <summary>
''' Which of the site optional fields a site uses, through SiteOptionalFieldAssignmentViewModel.
''' The site's optional field list is saved with the site.
''' </summary>
Public Class SiteOptionalFieldAssignment
    Implements IAuroraSetupControl

    Private _pageManager As AuroraSetupPageManager
    ''' <summary>
    ''' Lives as long as the page. Its Site is kept in step with DataContext by the handler below.
    ''' </summary>
    Private _assignments As New SiteOptionalFieldAssignmentViewModel

    Public Sub New()
        _pageManager = New AuroraSetupPageManager With {.Owner = Me}
        InitializeComponent()
        ' The grid binds to the assignment view model rather than to the page's SiteViewModel. It
        ' can only be set after InitializeComponent has created the grid.
        AssignmentsGrid.DataContext = _assignments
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

    Private Sub SiteOptionalFieldAssignment_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Every DataContext change hands the new site, or Nothing when no SiteViewModel is set, to
        ' the assignments.
        _assignments.Site = CurrentSite
    End Sub

    Private Sub SiteOptionalFieldAssignment_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Using New WaitCursor
            _pageManager.SitesListing_SelectionChanged(sender, e)
        End Using
    End Sub

    Public Function Save() As Boolean
        If CurrentSite Is Nothing Then Return False
        ' The whole site is saved, not only its optional fields. AddressOf Refresh resolves to the
        ' private overload, because Action(Of Boolean) needs the Boolean parameter.
        Return SaveWithMessages(CStr(GetResource("SiteOptionalFieldAssignment", Nothing)), AddressOf CurrentSite.Save, AddressOf Refresh)
    End Function

    Public Sub Refresh()
        ' The public refresh always discards unsaved edits.
        Refresh(False)
    End Sub

    Private Sub Refresh(ByVal keepChanges As Boolean)
        If CurrentSite Is Nothing Then Return
        ' Reloads the optional field list first, then gives the site to _assignments again so they
        ' follow the reloaded list.
        CurrentSite.OptionalFields.Refresh(keepChanges)
        _assignments.Site = CurrentSite
    End Sub

    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        If Not IsLoaded OrElse CurrentSite Is Nothing Then Return True
        ' Only the optional field list decides whether to prompt, although answering Yes saves the
        ' whole site.
        Return ConfirmLeaving(CurrentSite.Name, CurrentSite.OptionalFields.WasModified, AddressOf Save, AddressOf CurrentSite.OptionalFields.RejectChanges)
    End Function

End Class
