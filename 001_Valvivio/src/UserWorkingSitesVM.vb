Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports Valvivio.HelperClasses

''' <summary>ViewModel for working sites edit functionality.</summary>
Friend Class UserWorkingSitesVM
    Inherits ViewModelBase

#Region " Working Sites "

    ''' <summary>Holds the available working sites display options.</summary>
    Private _workingSiteOptions As New ObservableCollection(Of Site)

    ''' <summary>Holds the current working sites of the associated user.</summary>
    Private _workingSitesSelected As New ObservableCollection(Of Site)

    ''' <summary>Holds the working sites control used to communicate working sites additions/removals.</summary>
    Private _tempWorkingSitesSelected As ObservableCollection(Of Site)

    ''' <summary>Holds COM view of the working sites options</summary>
    Private _view As ICollectionView

    ''' <summary>Holds COM view of the selected working sites</summary>
    Private _viewSelected As ICollectionView

    ''' <summary>Holds whether or not the sort order is Ascending.</summary>
    Private _sortIsAsc As Boolean

    ''' <summary>Holds the ValvivioPrincipal associated with this VM.</summary>
    Private _associatedUser As ValvivioPrincipal

    ''' <summary>Holds whether or not the working sites controls are in an editing state.</summary>
    Private _isEditing As Boolean

    ''' <summary>Holds reference to the main application window.</summary>
    Private _mainWindowReference As MainWindow

    ''' <summary>Holds the backgroundworker used to switch the working sites.</summary>
    Private _workingSitesSwitchBGWorker As BackgroundWorker

    ''' <summary>Holds the backgroundworker used to add working sites (without switching).</summary>
    Private _addWorkingSitesBGWorker As BackgroundWorker

    ''' <summary>Holds text for filtering available sites.</summary>
    Private _siteFilterText As String

    ''' <summary>Holds delegate used to BL from different thread.</summary>
    Private Delegate Sub WorkingSitesChangedDel()

    ''' <summary>Holds delegate used to BL from different thread.</summary>
    Private Delegate Sub AddWorkingSitesChangedDel()

    ''' <summary>Holds whether or not the user was logged in on the previous call to UserLoggedIn.</summary>
    Private _previousUserLoggedIn As Boolean

#Region "Commands"

    ''' <summary>Holds RelayCommand for beginning editing working sites.</summary>
    Private _beginEditWorkingSites As Commands.RelayCommand

    Public ReadOnly Property BeginEditWorkingSites As Commands.RelayCommand
        Get
            If _beginEditWorkingSites Is Nothing Then
                _beginEditWorkingSites = New Commands.RelayCommand(AddressOf BeginEdit)
            End If
            Return _beginEditWorkingSites
        End Get
    End Property

    ''' <summary>Starts working site edit functionality.</summary>
    Public Sub BeginEdit()
        ' In forced mode editing never starts. All sites are cleared and the user is sent
        ' home, or nothing happens at all when navigation to the main page is refused.
        If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites Then
            'start of CMAC forced working site override, instead of working site editing, this deselects all sites (forcing the user to go through the login screen to select sites  
            If MainWindowReference.CanExitToMainPage Then
                SetWorkingSites(New List(Of Site), True)
            End If
            Exit Sub
        End If
        _isEditing = True

        ' If the user is working with all sites, the user's working sites will initially be displayed.
        TempWorkingSitesSelected.Clear()
        ' When the user works with all sites, the pick list starts empty, because an empty
        ' list is how all sites is kept (see the count check in ResetWorkingOptions and
        ' WorkingWithAllSitesVisibility).
        If Not _associatedUser.Sites.IsWorkingWithAllSites Then
            For Each individualSite As Site In _workingSitesSelected
                TempWorkingSitesSelected.Add(individualSite)
            Next
        End If

        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("WorkingSitesEditControlsVisibility"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("InvertedWorkingSitesEditControlsVisibility"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("WorkingSitesEnabled"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("TempWorkingSitesSelected"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("WorkingSitesSelected"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("WorkingSiteOptions"))
    End Sub

    ''' <summary>Holds RelayCommand for ending editing working sites.</summary>
    Private _endEditWorkingSites As Commands.RelayCommand

    Public ReadOnly Property EndEditWorkingSites As Commands.RelayCommand
        Get
            If _endEditWorkingSites Is Nothing Then
                _endEditWorkingSites = New Commands.RelayCommand(AddressOf EndEdit)
            End If
            Return _endEditWorkingSites
        End Get
    End Property

    ''' <summary>Holds RelayCommand for ending editing working sites without keeping the picks.</summary>
    Private _cancelEditWorkingSites As Commands.RelayCommand

    Public ReadOnly Property CancelEditWorkingSites As Commands.RelayCommand
        Get
            If _cancelEditWorkingSites Is Nothing Then
                _cancelEditWorkingSites = New Commands.RelayCommand(Sub(parameter) EndEdit(True))
            End If
            Return _cancelEditWorkingSites
        End Get
    End Property

    ''' <summary>Ends working site edit functionality.</summary>
    Public Sub EndEdit(ByVal cancel As Boolean)
        If MainWindowReference Is Nothing Then
            Exit Sub
        End If
        If Not cancel Then
            If MainWindowReference.CanExitToMainPage Then

                ' Saving new working sites.
                _associatedUser.Sites.Reset(TempWorkingSitesSelected.ToList)
                ' Reset must come first, because the worker's UI-thread step checks open map
                ' dialogs against the new Sites. RunWorkerAsync throws
                ' InvalidOperationException if this worker is still busy with an earlier
                ' switch.
                _workingSitesSwitchBGWorker.RunWorkerAsync()

            Else
                ' User has requested working sites switch, but cancelled navigation to main page.

                cancel = True  ' This will return the working sites view to the main workingsitesview, (meaning they won't switch), 
                'BUT all other controls/views will think that they have switched, and will show the new user's working sites.
                ' This causes an unstable situation. AS OF RIGHT NOW, THERE IS NO SOLUTION TO THIS. THE USER MUST SWITCH WORKING SITES AFTER NAVIGATING TO THEIR HOMESCREEN.
            End If
        End If
        _isEditing = False
        ' With cancel True, ResetWorkingOptions rebuilds both lists from the user's current
        ' Sites. With cancel False it copies the picks into WorkingSitesSelected and rebuilds
        ' the menu bar.
        ResetWorkingOptions(cancel)
        SiteFilterText = String.Empty
    End Sub

    ''' <summary>Begins the working sites switch operation.</summary>
    Private Sub BeginWorkingSitesSwitch()
        If MainWindowReference Is Nothing Then
            Exit Sub
        End If
        Dim action As New WorkingSitesChangedDel(AddressOf WorkingSitesSwitchNavigateHome)
        ' DoWork runs on a thread-pool thread. Invoke marshals the window work onto the UI
        ' thread and blocks the worker until that work finishes.
        MainWindowReference.Dispatcher.Invoke(action, Windows.Threading.DispatcherPriority.Normal, Nothing)
    End Sub

    Private Sub WorkingSitesSwitchNavigateHome()
        If MainWindowReference IsNot Nothing Then
            Dim cmacOverride As Boolean = If(ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites, True, False)
            For Each win In Application.Current.Windows
                ' Only ValvivioDialogWindow instances are considered; other windows stay open.
                If TypeOf win Is ValvivioDialogWindow Then
                    Dim kDialog As ValvivioDialogWindow = DirectCast(win, ValvivioDialogWindow)
                    Dim closeMe As Boolean = False
                    ' Map dialogs for sites the user no longer has are closed first. Every
                    ' other dialog that does not show a StatusDock is closed as well, and in
                    ' forced mode StatusDock dialogs close too.
                    If TypeOf kDialog.Content Is AuroraMap AndAlso Not _associatedUser.Sites.Contains(DirectCast(kDialog.Content, AuroraMap).Site) Then
                        closeMe = True
                    ElseIf Not TypeOf win.Content Is StatusDock OrElse cmacOverride Then
                        closeMe = True
                    End If
                    If closeMe Then
                        kDialog.Close()
                    End If
                End If
            Next
            ' The menu is rebuilt for the new sites before navigating home.
            MainWindowReference.RebuildMenuBar()
            MainWindowReference.NavigateHome()
            If cmacOverride Then
                'force the system health check after the user cannot work with all sites.
                MainWindowReference.CheckSystemHealth()
            End If
        End If
    End Sub

    Private Sub BeginAddWorkingSites()
        If MainWindowReference Is Nothing Then
            Exit Sub
        End If
        Dim action As New AddWorkingSitesChangedDel(AddressOf AddWorkingSitesSwitch)
        MainWindowReference.Dispatcher.Invoke(action, Windows.Threading.DispatcherPriority.Normal, Nothing)
    End Sub

    Private Sub AddWorkingSitesSwitch()
        If MainWindowReference Is Nothing Then
            Exit Sub
        End If
        ' This path updates the UI for the new sites without closing dialogs or navigating
        ' home.
        MainWindowReference.UpdateUIToWorkingSites()
    End Sub

#End Region

    ''' <summary>Resets the selectable working sites options.</summary>
    ''' <param name="fromPrincipal">Parameter used to check if the change is being forced from the WPF main window or from the WorkingSitesListCB.</param>
    ''' <remarks>
    ''' Initially populates screens with working sites selected contents.
    ''' This function runs in the OnPrincipalChangedEvent and after working sites switch.
    ''' </remarks>
    Friend Sub ResetWorkingOptions(ByVal fromPrincipal As Boolean)


        ' If function is being called for the initial startup, new observable collections used for working site options and selected working sites.
        If _workingSitesSelected Is Nothing Then
            _workingSitesSelected = New ObservableCollection(Of Site)(_associatedUser.Preferences.PreferredSites)
        Else
            ' else, empty the selected working sites observable collection.
            WorkingSitesSelected.Clear()

            ' If the call was not forced from the principal object, reset selected working sites using the temp working sites selected.
            If Not fromPrincipal Then
                ' User-driven path: the picks become the selected list.
                For Each individualSite As Site In TempWorkingSitesSelected
                    WorkingSitesSelected.Add(individualSite)
                Next
            Else
                ' else if the call was forced from the principal preferred sites object

                ' Empty the temp working sites observable collection.
                TempWorkingSitesSelected.Clear()

                ' Principal path: both lists are refilled from Sites, so after a cancelled
                ' switch the picks and the selected list match again.
                If _associatedUser IsNot Nothing Then

                    ' Then fill the selected working sites AND temp working sites controls with the preferredsites from the updated principal
                    For Each individualSite As Site In _associatedUser.Sites
                        WorkingSitesSelected.Add(individualSite)
                        TempWorkingSitesSelected.Add(individualSite)
                    Next
                End If
            End If
        End If

        ' If function is being called for the initial startup, new observable collections used for working site options and selected working sites.
        If _workingSiteOptions Is Nothing Then
            _workingSiteOptions = New ObservableCollection(Of Site)(_associatedUser.EnrolledSites)

        Else
            ' else, empty the working site options observable collection.
            WorkingSiteOptions.Clear()

            If _associatedUser IsNot Nothing Then

                ' Fill the WorkingSiteOptions observable collection with the enrolled sites from the user setting 
                ' ONLY if they exist in the WorkingSitesSelected observable collection.
                For Each individualSite As Site In _associatedUser.EnrolledSites
                    ' Options leave out anything already selected, so a site appears in only
                    ' one of the two lists.
                    If Not WorkingSitesSelected.Contains(individualSite) Then
                        WorkingSiteOptions.Add(individualSite)
                    End If
                Next
            End If
        End If

        ' If tempWorkingSitesSelected has the same number of entries as enrolled sites. clear tempWorkingSitesSelected.
        ' WorkingWithAllSites property in userSetting will then return 'true'.
        If _associatedUser IsNot Nothing AndAlso TempWorkingSitesSelected.Count = _associatedUser.EnrolledSites.Count Then

            ' Picking every enrolled site is stored as an empty pick list. Only counts are
            ' compared: with 5 enrolled sites and 5 picks, the list is cleared.
            TempWorkingSitesSelected.Clear()

        End If


        ' Only the user-driven path rebuilds the menu here; the principal path skips it.
        If Not fromPrincipal AndAlso _mainWindowReference IsNot Nothing Then
            _mainWindowReference.RebuildMenuBar()
        End If

        ' Raise property changed events for UI control properties.
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("WorkingSitesEditControlsVisibility"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("InvertedWorkingSitesEditControlsVisibility"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("WorkingWithAllSitesVisibility"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("InvertedWorkingWithAllSitesVisibility"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("WorkingSitesEnabled"))

    End Sub

    ''' <summary>Select an available site.</summary>
    ''' <param name="s">Available site to be selected.</param>
    Public Sub SelectSite(ByVal s As Site)

        ' Only the pick list changes. The two displayed lists are moved into line later by the
        ' SiteFilterText or SortIsAscending setters, or by EndEdit.
        If Not TempWorkingSitesSelected.Contains(s) Then
            TempWorkingSitesSelected.Add(s)
        End If

    End Sub

    ''' <summary>Unselect a working site.</summary>
    ''' <param name="s">Selected site to be unselected.</param>
    Public Sub UnselectSite(ByVal s As Site)

        If TempWorkingSitesSelected.Contains(s) Then
            TempWorkingSitesSelected.Remove(s)
        End If

    End Sub

    ''' <summary>Select all sites in both the available and selected lists.</summary>
    Public Sub SelectAll()

        ' GetDefaultView returns the same view as _view, so only options that pass the current
        ' filter are picked.
        For Each item As Site In CollectionViewSource.GetDefaultView(WorkingSiteOptions)
            If Not TempWorkingSitesSelected.Contains(item) Then
                TempWorkingSitesSelected.Add(item)
            End If
        Next

        ' This is _viewSelected, which also carries the filter while the options list is
        ' empty.
        For Each item As Site In CollectionViewSource.GetDefaultView(WorkingSitesSelected)
            If Not TempWorkingSitesSelected.Contains(item) Then
                TempWorkingSitesSelected.Add(item)
            End If
        Next

        ' Both views are refreshed because AvailableSiteFilter always shows picked sites, so a
        ' change in picks changes what passes.
        _view.Refresh()
        _viewSelected.Refresh()

    End Sub

    ''' <summary>Unselect all sites in both the available and selected lists.</summary>
    Public Sub UnselectAll()

        ' Only options that pass the current filter are unpicked.
        For Each item As Site In CollectionViewSource.GetDefaultView(WorkingSiteOptions)
            If TempWorkingSitesSelected.Contains(item) Then
                TempWorkingSitesSelected.Remove(item)
            End If
        Next

        ' Copied to a list first, because removing items from the collection while enumerating
        ' its view would break the enumeration.
        Dim tempCollection As New List(Of Site)
        For Each item As Site In CollectionViewSource.GetDefaultView(TempWorkingSitesSelected)
            tempCollection.Add(item)
        Next
        For Each item As Site In tempCollection
            TempWorkingSitesSelected.Remove(item)
        Next

        _view.Refresh()
        _viewSelected.Refresh()

    End Sub

    ''' <summary>Gets or Sets if the Sites lists are sorted ascending.</summary>
    ''' <remarks>When set, sort direction is applied to both lists.</remarks>
    Public Property SortIsAscending() As Boolean
        Get
            Return _sortIsAsc
        End Get
        Set(value As Boolean)
            If value = _sortIsAsc Then Exit Property 'No Change
            _sortIsAsc = value

            ' This is the same reconciliation as in SiteFilterText, so the re-sorted lists
            ' reflect the current picks.
            For Each item As Site In WorkingSitesSelected.ToList
                If Not TempWorkingSitesSelected.Contains(item) Then
                    WorkingSitesSelected.Remove(item)
                    WorkingSiteOptions.Add(item)
                End If
            Next

            For Each item As Site In TempWorkingSitesSelected.ToList
                If Not WorkingSitesSelected.Contains(item) Then
                    WorkingSitesSelected.Add(item)
                    WorkingSiteOptions.Remove(item)
                End If
            Next

            ' _viewSelected is assumed set whenever _view is, since CheckUserLoggedIn creates
            ' both together.
            If _view IsNot Nothing Then
                ' RemoveAt(0) replaces the single sort description that CheckUserLoggedIn
                ' added. It throws if the view has none.
                _view.SortDescriptions.RemoveAt(0)
                _view.SortDescriptions.Add(New SortDescription("DisplayName", If(_sortIsAsc, ListSortDirection.Ascending, ListSortDirection.Descending)))
                _viewSelected.SortDescriptions.RemoveAt(0)
                _viewSelected.SortDescriptions.Add(New SortDescription("DisplayName", If(_sortIsAsc, ListSortDirection.Ascending, ListSortDirection.Descending)))
            End If
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("SortIsAscending"))
        End Set
    End Property

    ''' <summary>Gets or sets MainWindow reference.</summary>
    Public Property MainWindowReference() As MainWindow
        Get
            Return _mainWindowReference
        End Get
        Set(ByVal value As MainWindow)
            _mainWindowReference = value
        End Set
    End Property

    ''' <summary>Gets or sets text for filtering the working site options.</summary>
    Public Property SiteFilterText() As String
        Get
            Return _siteFilterText
        End Get
        Set(ByVal value As String)
            ' VB compares Nothing and "" as equal, so a change from Nothing to String.Empty
            ' exits here and the lists below are not reconciled.
            If _siteFilterText = value Then Exit Property
            _siteFilterText = value
            ' Reconcile before filtering. Selected sites that are no longer picked move back
            ' to the options, and picks not yet selected move across, so each site sits in one
            ' list only.
            For Each item As Site In WorkingSitesSelected.ToList
                If Not TempWorkingSitesSelected.Contains(item) Then
                    WorkingSitesSelected.Remove(item)
                    WorkingSiteOptions.Add(item)
                End If
            Next

            For Each item As Site In TempWorkingSitesSelected.ToList
                If Not WorkingSitesSelected.Contains(item) Then
                    WorkingSitesSelected.Add(item)
                    WorkingSiteOptions.Remove(item)
                End If
            Next
            ' While options exist, the text filters only the options view and the selected
            ' view shows every site. When every site is already selected (options empty), the
            ' filter is moved onto the selected view instead.
            If _view IsNot Nothing AndAlso _workingSiteOptions.Count > 0 Then ' Refresh views if initialized
                _view.Refresh()
                ' Setting Filter on a collection view refreshes it, so no separate Refresh
                ' call is needed.
                _viewSelected.Filter = Nothing 'Refresh selected sites when filtering options
            ElseIf _viewSelected IsNot Nothing AndAlso _workingSiteOptions.Count = 0 Then
                If _viewSelected.Filter Is Nothing Then
                    _viewSelected.Filter = AddressOf AvailableSiteFilter
                End If
                _viewSelected.Refresh()
            End If
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("SiteFilterText"))
        End Set
    End Property

#Region " UI Properties "

    ''' <summary>Gets Visibility status of UI elements based on if user is logged in or not.</summary>
    ''' <remarks>This is used for the working sites listbox</remarks>
    Public ReadOnly Property UserLoggedInVisibility() As Visibility
        Get
            If UserLoggedIn Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>Gets Visibility status of UI elements based on if user is not logged in or not.</summary>
    ''' <remarks>This is used to display the working site as it was before logging in/putting it back</remarks>
    Public ReadOnly Property InvertedUserLoggedInVisibility() As Visibility
        Get
            If Not UserLoggedIn Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>Gets whether or not the user is currently logged in.</summary>
    Public ReadOnly Property UserLoggedIn() As Boolean
        Get
            ' Only an authenticated identity of one of these three types counts as logged in.
            ' Every read also overwrites _previousUserLoggedIn, so each visibility getter
            ' updates it.
            If Thread.CurrentPrincipal.Identity.IsAuthenticated AndAlso
            (Thread.CurrentPrincipal.Identity.AuthenticationType = "ValvivioAuthentication" OrElse Thread.CurrentPrincipal.Identity.AuthenticationType = "Kerberos" OrElse Thread.CurrentPrincipal.Identity.AuthenticationType = "NTLM") Then
                _previousUserLoggedIn = True
                Return True
            End If
            _previousUserLoggedIn = False
            Return False
        End Get
    End Property

    ''' <summary>Gets Visibility status of the UI controls needed to edit working sites.</summary>
    Public ReadOnly Property WorkingSitesEditControlsVisibility() As Visibility
        Get
            If _mainWindowReference IsNot Nothing AndAlso UserLoggedIn Then
                If _isEditing Then
                    Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>Gets Visibility status of the UI controls needed to edit working sites.</summary>
    Public ReadOnly Property InvertedWorkingSitesEditControlsVisibility() As Visibility
        Get
            If _mainWindowReference IsNot Nothing AndAlso UserLoggedIn Then
                If _isEditing Then
                    Return Visibility.Collapsed
                End If
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>Gets Visibility status of the UI controls needed to display working sites.</summary>
    ''' <remarks>The controls display visible when a non-enrolled working site and editing is not enabled.</remarks>
    Public ReadOnly Property WorkingWithAllSitesVisibility() As Visibility
        Get
            If UserLoggedIn Then
                ' Both an empty selected list and a full one mean all sites. With 4 enrolled
                ' sites, 0 or 4 selected shows this control, and 1 to 3 shows the inverted
                ' one.
                If _workingSitesSelected.Count = 0 OrElse _workingSitesSelected.Count = _associatedUser.EnrolledSites.Count Then
                    Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>Gets whether the logged-in user works with all sites, as WorkingWithAllSitesVisibility shows it.</summary>
    Public ReadOnly Property WorkingWithAllSites() As Boolean
        Get
            Return WorkingWithAllSitesVisibility = Visibility.Visible
        End Get
    End Property

    ''' <summary>Gets Visibility status of the UI controls needed to display working sites.</summary>
    ''' <remarks>The controls display collapsed when a non-enrolled working site and editing is not enabled.</remarks>
    Public ReadOnly Property InvertedWorkingWithAllSitesVisibility() As Visibility
        Get
            If UserLoggedIn Then
                ' While logged in this is the exact complement of
                ' WorkingWithAllSitesVisibility; when logged out both are collapsed.
                If _workingSitesSelected.Count <> 0 AndAlso _workingSitesSelected.Count <> _associatedUser.EnrolledSites.Count Then
                    Return Visibility.Visible
                End If
                Return Visibility.Collapsed
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>Gets whether or not the working sites controls should be enabled or available for selection.</summary>
    Public ReadOnly Property WorkingSitesEnabled() As Boolean
        Get
            ' Without a main window the controls are always enabled. With one, they are
            ' enabled only while a logged-in user is editing.
            If _mainWindowReference IsNot Nothing Then
                If UserLoggedIn AndAlso _isEditing Then
                    Return True
                End If
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>Gets the available working sites options.</summary>
    Public ReadOnly Property WorkingSiteOptions As ObservableCollection(Of Site)
        Get
            Return _workingSiteOptions
        End Get
    End Property

    ''' <summary>Gets the currently selected working sites.</summary>
    Public ReadOnly Property WorkingSitesSelected As ObservableCollection(Of Site)
        Get
            Return _workingSitesSelected
        End Get
    End Property

#End Region

    ''' <summary>Construct new instance of UserWorkingSitesVM.</summary>
    Public Sub New()

        ' Initialize the working sites background workers.
        _workingSitesSwitchBGWorker = New BackgroundWorker()
        ' DoWork handlers run off the UI thread, which is why both begin methods go through
        ' the dispatcher.
        AddHandler _workingSitesSwitchBGWorker.DoWork, AddressOf BeginWorkingSitesSwitch

        _addWorkingSitesBGWorker = New BackgroundWorker()
        AddHandler _addWorkingSitesBGWorker.DoWork, AddressOf BeginAddWorkingSites

    End Sub

    ''' <summary>Checks if a user is logged in and if so, checks if the principal object should be updated.</summary>
    Public Sub CheckUserLoggedIn()
        ' If user is logged in
        If UserLoggedIn Then

            ' if principal does not exist or needs to be updated (is not equal)
            If (_associatedUser Is Nothing OrElse Not (_associatedUser.Equals(DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)))) Then

                ' Update principal object and working sites controls if necessary
                If _associatedUser IsNot Nothing Then RemoveHandler _associatedUser.Sites.CollectionChanged, AddressOf EnrolledSitesCollectionChanged

                ' DirectCast throws InvalidCastException unless the current principal is a
                ' ValvivioPrincipal.
                _associatedUser = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)

                ' Update the working site options
                If _workingSitesSelected Is Nothing Then
                    _workingSitesSelected = New ObservableCollection(Of Site)(_associatedUser.Preferences.PreferredSites)
                Else
                    ' Refilled in place rather than replaced, because _view and _viewSelected
                    ' are created only once over these exact collection instances. A new
                    ' collection would leave the views on the old one.
                    _workingSitesSelected.Clear()
                    For Each actSite In _associatedUser.Preferences.PreferredSites
                        _workingSitesSelected.Add(actSite)
                    Next
                End If

                ' Update the working site options
                If _workingSiteOptions Is Nothing Then
                    _workingSiteOptions = New ObservableCollection(Of Site)(_associatedUser.EnrolledSites)
                Else
                    _workingSiteOptions.Clear()
                    For Each actSite In _associatedUser.EnrolledSites
                        If Not _workingSitesSelected.Contains(actSite) Then
                            _workingSiteOptions.Add(actSite)
                        End If
                    Next
                End If

                ' Initialize the COM view - new selected sites view
                If _view Is Nothing Then
                    ' Views are created once per instance; later principal changes reuse them
                    ' over the refilled collections.
                    _view = CollectionViewSource.GetDefaultView(_workingSiteOptions)
                    _sortIsAsc = True
                    _view.SortDescriptions.Add(New SortDescription("DisplayName", ListSortDirection.Ascending))
                    _view.Filter = AddressOf AvailableSiteFilter
                End If

                ' Initialize the COM view - current selected sites view
                If _viewSelected Is Nothing Then
                    _viewSelected = CollectionViewSource.GetDefaultView(_workingSitesSelected)
                    _viewSelected.SortDescriptions.Add(New SortDescription("DisplayName", ListSortDirection.Ascending))
                    _viewSelected.Filter = AddressOf AvailableSiteFilter
                End If

                ' Raise Property Changed Events
                RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("UserLoggedIn"))
                RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("UserLoggedInVisibility"))
                RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("InvertedUserLoggedInVisibility"))
                RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("EnrollNewPeopleInAllSites"))

                ' Hooked only after both views exist, because EnrolledSitesCollectionChanged
                ' refreshes them without null checks.
                AddHandler _associatedUser.Sites.CollectionChanged, AddressOf EnrolledSitesCollectionChanged
            End If
        ElseIf _associatedUser IsNot Nothing Then
            ' Logged out: the user's sites leave the lists, and the forced working-sites
            ' collection and its view go, so the next user's are built from his sites.
            RemoveHandler _associatedUser.Sites.CollectionChanged, AddressOf EnrolledSitesCollectionChanged
            _associatedUser = Nothing
            _workingSitesCollection = Nothing
            _forcedWorkingSitesView = Nothing
            ResetWorkingOptions(True)
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("UserLoggedIn"))
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("UserLoggedInVisibility"))
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("InvertedUserLoggedInVisibility"))
        End If
    End Sub

    Public Sub CheckWorkingSites()
        ' Raise Property Changed Events
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("WorkingSitesEnabled"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("WorkingSitesEditControlsVisibility"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("InvertedWorkingSitesEditControlsVisibility"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("WorkingWithAllSitesVisibility"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("InvertedWorkingWithAllSitesVisibility"))
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("EnrolledSites"))
    End Sub

    Private Function AvailableSiteFilter(ByVal item As Object) As Boolean
        Dim show As Boolean = True
        If Not String.IsNullOrEmpty(SiteFilterText) Then
            Dim availableSite = TryCast(item, Site)
            If availableSite IsNot Nothing Then
                show = ((availableSite.DisplayName.ToUpper.Contains(SiteFilterText.ToUpper) OrElse TempWorkingSitesSelected.Contains(availableSite)))
            End If
        End If
        Return show
    End Function

    Private Sub EnrolledSitesCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)

        ' Ignored during an edit, so outside changes do not disturb picks in progress.
        If Not _isEditing Then
            If e.Action = NotifyCollectionChangedAction.Add Then
                If e.NewItems.Count > 0 Then
                    For Each changedSite As Object In e.NewItems
                        ' The id member is read late-bound, and sites are matched by ID rather
                        ' than by reference.
                        Dim testID As Guid = changedSite.id
                        ' With an empty selected list (all sites), the new site joins the
                        ' options; otherwise it is added as selected.
                        If Me._workingSitesSelected.Count > 0 Then
                            If _workingSitesSelected.FirstOrDefault(Function(x) Equals(x.ID, testID)) Is Nothing Then
                                _workingSitesSelected.Add(DirectCast(changedSite, Site))
                            End If
                        Else
                            If _workingSiteOptions.FirstOrDefault(Function(x) Equals(x.ID, testID)) Is Nothing Then
                                _workingSiteOptions.Add(DirectCast(changedSite, Site))
                            End If
                        End If

                        ' The new site is also picked, so the pick list stays in step with the
                        ' selected list.
                        If TempWorkingSitesSelected.FirstOrDefault(Function(x) Equals(x.ID, testID)) Is Nothing Then
                            TempWorkingSitesSelected.Add(DirectCast(changedSite, Site))
                        End If

                    Next
                End If
            ElseIf e.Action = NotifyCollectionChangedAction.Remove AndAlso e.OldItems.Count > 0 Then
                ' Removed sites are taken out of all three lists.
                For Each changedSite As Object In e.OldItems
                    Dim testID As Guid = changedSite.id
                    If _workingSitesSelected.FirstOrDefault(Function(x) Equals(x.ID, testID)) IsNot Nothing Then
                        _workingSitesSelected.Remove(DirectCast(changedSite, Site))
                    End If

                    If _workingSiteOptions.FirstOrDefault(Function(x) Equals(x.ID, testID)) IsNot Nothing Then
                        _workingSiteOptions.Remove(DirectCast(changedSite, Site))
                    End If

                    If TempWorkingSitesSelected.FirstOrDefault(Function(x) Equals(x.ID, testID)) IsNot Nothing Then
                        TempWorkingSitesSelected.Remove(DirectCast(changedSite, Site))
                    End If

                Next
            End If

            _view.Refresh()
            _viewSelected.Refresh()

            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("WorkingWithAllSitesVisibility"))
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("InvertedWorkingWithAllSitesVisibility"))
        End If

    End Sub

    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        ' Validation always passes; no property is checked.
        Return True
    End Function

    ''' <summary>Gets the working sites control used to communicate working sites additions/removals.</summary>
    Public ReadOnly Property TempWorkingSitesSelected As ObservableCollection(Of Site)
        Get
            If _tempWorkingSitesSelected Is Nothing Then
                ' Created on first read as a copy of the selected list. After that it changes
                ' independently of it.
                _tempWorkingSitesSelected = New ObservableCollection(Of Site)(WorkingSitesSelected.ToList)
            End If

            Return _tempWorkingSitesSelected
        End Get
    End Property

    Friend Sub RaiseSelectionNotificationChanges()
        If _view IsNot Nothing Then
            ' Refreshed because the filter always shows picked sites, so a change in picks
            ' changes what passes.
            _view.Refresh()
        End If

        If _viewSelected IsNot Nothing Then
            _viewSelected.Refresh()
        End If

        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("TempWorkingSitesSelected"))
    End Sub

    Friend Sub RaiseSelectedListChanged()
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("TempWorkingSitesSelected"))
    End Sub

#Region "Forced Working sites"

    Private Shared _workingSitesCollection As MTObservableCollection(Of Site)
    Public ReadOnly Property WorkingSitesCollection As MTObservableCollection(Of Site)
        Get
            ' The collection is Shared, so it is built once from whichever principal is
            ' current at the first read. Later instances reuse it until log out drops it.
            If _workingSitesCollection Is Nothing AndAlso TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Dim siteUser As ValvivioPrincipal = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)
                _workingSitesCollection = New MTObservableCollection(Of Site)(siteUser.EnrolledSites)

                AddHandler siteUser.EnrolledSites.CollectionChanged, AddressOf WorkingSitesCollectionChanged

                ' The view belongs to this instance. An instance that first reads this after
                ' another instance built the collection never gets a view, and its filter text
                ' setters then do nothing.
                If _forcedWorkingSitesView Is Nothing Then
                    _forcedWorkingSitesView = CollectionViewSource.GetDefaultView(_workingSitesCollection)
                    _sortIsAsc = True
                    ' The initial sort key follows the custom site identifier setting.
                    ' _sortIsAsc is the same flag SortIsAscending uses.
                    If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
                        _forcedWorkingSitesView.SortDescriptions.Add(New SortDescription("CustomUniqueIdentifier", ListSortDirection.Ascending))
                        _sortOn = "CustomUniqueIdentifier"
                    Else
                        _forcedWorkingSitesView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
                        _sortOn = "Name"
                    End If
                    _forcedWorkingSitesView.Filter = AddressOf ForcedWorkingSiteFilter

                End If
            End If
            Return _workingSitesCollection
        End Get
    End Property

    ''' <summary>
    ''' Only Add and Remove are mirrored. Reset, Replace and Move changes are not applied to the
    ''' shared collection.
    ''' </summary>
    Private Shared Sub WorkingSitesCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        'this is not a tied event, so may still be firing even though the object is set to nothing.
        If _workingSitesCollection Is Nothing Then
            Return
        End If
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For Each addedItem As Site In e.NewItems
                    ' The Contains check keeps a site from being listed twice when it is added
                    ' again.
                    If Not _workingSitesCollection.Contains(addedItem) Then
                        _workingSitesCollection.Add(addedItem)
                    End If
                Next
            Case NotifyCollectionChangedAction.Remove
                For Each removedItem As Site In e.OldItems
                    If _workingSitesCollection.Contains(removedItem) Then
                        _workingSitesCollection.Remove(removedItem)
                    End If
                Next
        End Select
    End Sub

    Friend Sub SetWorkingSites(sites As List(Of Site), redirectToMainPage As Boolean)
        ' An empty list means no sites at all; forced mode in BeginEdit sends one to clear
        ' every site.
        TempWorkingSitesSelected.Clear()
        WorkingSitesSelected.Clear()
        _associatedUser.Sites.Reset(sites)
        ' The switch worker closes dialogs and navigates home; the add worker only updates the
        ' UI in place.
        If redirectToMainPage Then
            _workingSitesSwitchBGWorker.RunWorkerAsync()
        Else
            _addWorkingSitesBGWorker.RunWorkerAsync()
        End If
    End Sub

    Dim _selectedForcedWorkingSites As MTObservableCollection(Of Site)
    Public ReadOnly Property SelectedForcedWorkingSites As MTObservableCollection(Of Site)
        Get
            If _selectedForcedWorkingSites Is Nothing Then
                _selectedForcedWorkingSites = New MTObservableCollection(Of Site)
            End If
            Return _selectedForcedWorkingSites
        End Get
    End Property


    Private _customSiteIDFilterText As String
    Public Property CustomSiteIDFilterText As String
        Get
            Return _customSiteIDFilterText
        End Get
        Set(value As String)
            ' Until the forced view exists, the value is dropped, not stored, and no change is
            ' raised.
            If _forcedWorkingSitesView IsNot Nothing Then
                _customSiteIDFilterText = value
                _forcedWorkingSitesView.Refresh()
                RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("CustomSiteIDFilterText"))
            End If
        End Set
    End Property
    Private _nameFilterText As String
    Public Property NameFilterText As String
        Get
            Return _nameFilterText
        End Get
        Set(value As String)
            If _forcedWorkingSitesView IsNot Nothing Then
                _nameFilterText = value
                _forcedWorkingSitesView.Refresh()
                RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("NameFilterText"))
            End If
        End Set
    End Property
    Private _descriptionFilterText As String
    Public Property DescriptionFilterText As String
        Get
            Return _descriptionFilterText
        End Get
        Set(value As String)
            If _forcedWorkingSitesView IsNot Nothing Then
                _descriptionFilterText = value
                _forcedWorkingSitesView.Refresh()
                RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("DescriptionFilterText"))
            End If
        End Set
    End Property

    Private Function ForcedWorkingSiteFilter(ByVal item As Object) As Boolean
        Dim show As Boolean = True
        Dim filteredSite = TryCast(item, Site)
        If filteredSite IsNot Nothing Then
            ' A blank or whitespace-only filter is ignored, and every other filter must match,
            ' case-insensitively. With name "gate" and the others blank, only sites whose Name
            ' contains "GATE" are shown.
            Dim useCustomFilter As Boolean = Not String.IsNullOrWhiteSpace(CustomSiteIDFilterText)
            Dim useNameFilter As Boolean = Not String.IsNullOrWhiteSpace(NameFilterText)
            Dim useDescriptionFilter As Boolean = Not String.IsNullOrWhiteSpace(DescriptionFilterText)

            show = ((useCustomFilter AndAlso filteredSite.CustomUniqueIdentifier.ToUpper.Contains(CustomSiteIDFilterText.ToUpper)) OrElse Not useCustomFilter) AndAlso
                   ((useNameFilter AndAlso filteredSite.Name.ToUpper.Contains(NameFilterText.ToUpper)) OrElse Not useNameFilter) AndAlso
                   ((useDescriptionFilter AndAlso filteredSite.Description.ToUpper.Contains(DescriptionFilterText.ToUpper)) OrElse Not useDescriptionFilter)
        End If
        Return show
    End Function

    Private _forcedWorkingSitesView As CollectionView

    Public ReadOnly Property CustomSiteIDVisibility As Visibility
        Get
            If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property CustomSiteIDWidth As Integer
        Get
            If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
                Return 150 'default minimum size if the custom ID is visible
            End If
            Return 0 'there is no custom ID box if this is set.
        End Get
    End Property

    Private _sortOn As String
    Public Property SortOn As String
        Get
            ' With custom identifiers off, this is always "Name" whatever was stored.
            If ApplicationSettings.AppSettings Is Nothing OrElse Not ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then Return "Name"
            Return _sortOn
        End Get
        Set(value As String)
            ' Any other value falls back to "Name". The sort uses the SortOn getter, so with
            ' custom identifiers off it sorts by Name even after "CustomUniqueIdentifier" was
            ' set.
            If Not value = "CustomUniqueIdentifier" And Not value = "Name" Then value = "Name"
            _sortOn = value
            ' The forced view must already exist; this throws NullReferenceException before
            ' WorkingSitesCollection has built it.
            _forcedWorkingSitesView.SortDescriptions.Clear()
            _forcedWorkingSitesView.SortDescriptions.Add(New SortDescription(SortOn, If(_sortIsAsc, ListSortDirection.Ascending, ListSortDirection.Descending)))
            _forcedWorkingSitesView.Refresh()
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("SortOn"))
        End Set
    End Property

    Private _sortDirection As String
    Public Property SortDirection As String
        Get
            Return _sortDirection
        End Get
        Set(value As String)
            ' "asc" and "desc" are accepted in any case, and any other text becomes "ASC". A
            ' Nothing value throws at ToUpper.
            value = value.ToUpper
            If Not value = "ASC" And Not value = "DESC" Then value = "ASC"
            _sortDirection = value
            Select Case _sortDirection
                Case "ASC"
                    ' This is the same flag as SortIsAscending, so it changes the direction
                    ' that property reports, and setting SortIsAscending to the matching value
                    ' then exits early.
                    _sortIsAsc = True
                Case "DESC"
                    _sortIsAsc = False
            End Select
            _forcedWorkingSitesView.SortDescriptions.Clear()
            _forcedWorkingSitesView.SortDescriptions.Add(New SortDescription(SortOn, If(_sortIsAsc, ListSortDirection.Ascending, ListSortDirection.Descending)))
            _forcedWorkingSitesView.Refresh()
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs("SortDirection"))
        End Set
    End Property
#End Region
#End Region
End Class
