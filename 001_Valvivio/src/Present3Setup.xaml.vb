Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.ResourceTools

''' <summary>
''' The Present3 settings of a site's readers: the mode of each ACU reader and, for the selected
''' reader, its two group ranges. The menu, the site search and MainWindow's save, refresh and
''' leave checks all name this page.
''' </summary>
Public Class Present3Setup
    Implements IAuroraSetupControl

    Private _pageManager As AuroraSetupPageManager

    Public Sub New()
        ' The page manager is created before InitializeComponent, so it exists before any handler
        ' wired in the XAML, such as the site listing's, can run.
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

    ''' <summary>
    ''' The site's ACUs: their readers carry the Present3 settings and are saved with them.
    ''' </summary>
    Private ReadOnly Property SiteACUs As IEnumerable(Of ACU)
        Get
            ' Only panels that are ACUs count; a missing site or panel list gives an empty
            ' sequence, so the grid, Save and ConfirmExit then work on nothing instead of failing.
            If CurrentSite Is Nothing OrElse CurrentSite.Panels Is Nothing Then Return Enumerable.Empty(Of ACU)()
            Return CurrentSite.Panels.OfType(Of ACU)()
        End Get
    End Property

    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        ' Replacing DataContext raises DataContextChanged, which fills the readers grid; selecting
        ' the site then keeps the site listing in step with the page.
        DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
    End Sub

    Private Sub Present3Setup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' The grid shows every reader of every ACU in one flat list; ToList takes a snapshot, so
        ' the grid has to be refilled after the panels are reloaded.
        ReadersGrid.ItemsSource = SiteACUs.SelectMany(Function(acu) acu.Readers).ToList
    End Sub

    Private Sub Present3Setup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The leave check is attached on Loaded, when the page has a NavigationService to attach
        ' to.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' Leaving needs both a reachable database and a confirmed exit; the handler then detaches
        ' itself so it does not run for later navigations, and in every other case the navigation
        ' is cancelled.
        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' WaitCursor shows the busy state while the shared page manager switches sites, and Using
        ' ends it even if the switch throws.
        Using New WaitCursor
            _pageManager.SitesListing_SelectionChanged(sender, e)
        End Using
    End Sub

    Public Function Save() As Boolean
        Return SaveWithMessages(CStr(GetResource("Present3Setup", Nothing)),
                                Sub()
                                    ' ToList fixes the set of modified ACUs before saving, so the
                                    ' loop does not run over a live query while the saves change
                                    ' them.
                                    For Each acu In SiteACUs.Where(Function(a) a.WasModified).ToList
                                        acu.Save()
                                    Next
                                End Sub,
                                AddressOf Refresh)
    End Function

    Public Sub Refresh(ByVal keepChanges As Boolean)
        If CurrentSite Is Nothing Then Return
        ' keepChanges goes straight to the panel reload, and the grid is refilled because its list
        ' is a snapshot of the earlier readers.
        CurrentSite.RefreshPanels(keepChanges)
        ReadersGrid.ItemsSource = SiteACUs.SelectMany(Function(acu) acu.Readers).ToList
    End Sub

    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        ' A page that is not loaded or has no site has nothing to lose, so leaving is allowed at
        ' once.
        If Not IsLoaded OrElse CurrentSite Is Nothing Then Return True
        ' ConfirmLeaving is told whether any ACU changed, with Save to keep the changes and a step
        ' that rejects changes on the modified ACUs only.
        Return ConfirmLeaving(CurrentSite.Name, SiteACUs.Any(Function(a) a.WasModified), AddressOf Save,
                              Sub()
                                  For Each acu In SiteACUs.Where(Function(a) a.WasModified).ToList
                                      acu.RejectChanges()
                                  Next
                              End Sub)
    End Function

End Class
