' Runs a WPF page that applies one bulk action to people and credentials picked from a filtered,
' sorted grid, such as changing active state, deleting, setting or clearing optional fields,
' adding to or removing from groups, or adding to or removing from a site. Each person and
' credential is wrapped in a small view model with an IsSelected flag. The People view hides any
' wrapper whose ID is absent from a DataTable that SearchPeople rebuilds 400 ms after the last
' search-criteria change. The select-all properties and the per-row checkbox handlers keep the
' header boxes and the row flags in step, and they share a _checkingAll flag so that neither
' side's loop triggers the other. UpdateButton_Click collects the selected IDs, runs
' NoPermissionsOrSelections, asks for confirmation, then calls one bulk helper and clears the
' group and optional-field inputs.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Valvivio.ResourceTools.LocalizationExtension

Partial Public Class BulkUpdatePage
    Inherits System.Windows.Controls.Page
    Implements INotifyPropertyChanged

    Partial Public Class PersonVM
        Implements IDisposable, INotifyPropertyChanged

        ''' <summary>
        ''' Set at the end of Dispose, so the handler removal runs at most once however many times
        ''' Dispose is called.
        ''' </summary>
        Private disposedValue As Boolean

        Private _person As Person
        ''' <summary>
        ''' Stays Nothing until the person's credential wrappers are built; CredentialsLoaded
        ''' reports on it, and CredentialsCollectionChanged writes into it directly.
        ''' </summary>
        Private _credentials As ObjectModel.ObservableCollection(Of CredentialVM)
        ''' <summary>
        ''' Handed on to every CredentialVM this wrapper creates, so a new credential row can read
        ''' the page's select-all-credentials state.
        ''' </summary>
        Private _page As BulkUpdatePage
        Private _isSelected As Boolean = False

        ''' <summary>
        ''' Only stores the two references; the credential wrappers are not built here, so
        ''' CredentialsLoaded starts out False.
        ''' </summary>
        Public Sub New(person As Person, page As BulkUpdatePage)
            _person = person
            _page = page
        End Sub

        Public ReadOnly Property Person As Person
            Get
                Return _person
            End Get
        End Property

        ''' <summary>
        ''' Every page-level walk over credentials checks this first, so people whose credential
        ''' list was never built are skipped and never block a select-all result.
        ''' </summary>
        Public ReadOnly Property CredentialsLoaded As Boolean
            Get
                Return Not _credentials Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' The setter raises PropertyChanged even when the value does not change, so the page's
        ''' bulk loops first pick out the rows that differ and set only those.
        ''' </summary>
        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                _isSelected = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSelected"))
            End Set
        End Property

        ''' <summary>
        ''' Mirrors changes to the model's Credentials collection into the wrapper list; the sender
        ''' check ignores other collections, and only Add and Remove are handled, so Replace, Move
        ''' and Reset change nothing here.
        ''' </summary>
        Private Sub CredentialsCollectionChanged(sender As Object,
                                                 e As Specialized.NotifyCollectionChangedEventArgs)
            If sender Is _person.Credentials Then
                Select Case e.Action
                    Case Specialized.NotifyCollectionChangedAction.Add
                        ' Each new credential is wrapped with the page, so if the user has ticked
                        ' select-all credentials it starts out selected (see the CredentialVM
                        ' constructor).
                        For Each newCredential As Credential In e.NewItems
                            _credentials.Add(New CredentialVM(newCredential, _page))
                        Next

                    Case Specialized.NotifyCollectionChangedAction.Remove
                        For Each oldCredential As Credential In e.OldItems
                            ' Matches on Object.Equals against the wrapped credential and drops
                            ' only the first match; a removed credential with no wrapper is
                            ' ignored.
                            Dim vm As CredentialVM = _credentials.FirstOrDefault(Function(x) Object.Equals(x.Credential, oldCredential))
                            If Not vm Is Nothing Then
                                _credentials.Remove(vm)
                            End If
                        Next
                End Select
            End If
        End Sub

#Region " IDisposable Support "

        ''' <summary>
        ''' Dispose pattern: the handler is detached only when disposing is True.
        ''' PersonCollectionChanged disposes a wrapper once its person leaves the principal's list,
        ''' so the wrapper stops reacting to that person's credential changes.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    RemoveHandler _person.Credentials.CollectionChanged, _
                        AddressOf CredentialsCollectionChanged
                End If
            End If
            ' Set outside the If, so a later call finds disposedValue True and does nothing.
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class

    ''' <summary>
    ''' Wraps one credential with a selection flag; the page reference is read once, at creation, to
    ''' decide the starting selection.
    ''' </summary>
    Public Class CredentialVM
        Implements INotifyPropertyChanged

        Private _credential As Credential
        Private _page As BulkUpdatePage
        Private _isSelected As Boolean = False

        Public Sub New(credential As Credential, page As BulkUpdatePage)
            _credential = credential
            _page = page

            ' A credential wrapped while the user's select-all-credentials box is ticked starts
            ' out selected, so credentials that load after the tick are still counted. The
            ' PropertyChanged raised here comes before any outside listener can have subscribed.
            If _page.UserCheckedAllCred = True Then
                Me.IsSelected = True
            End If
        End Sub

        Public ReadOnly Property Credential As Credential
            Get
                Return _credential
            End Get
        End Property

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                _isSelected = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSelected"))
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class

    Private _allPeopleChecked As Boolean
    ''' <summary>
    ''' Pushes the header value onto every person in the People view. The view enumerates only rows
    ''' that pass PersonFilter, so people who are hidden keep their flags.
    ''' </summary>
    Public Property AllPeopleChecked As Boolean
        Get
            Return _allPeopleChecked
        End Get
        Set(ByVal value As Boolean)
            _allPeopleChecked = value

            ' While _checkingAll is True, PersonCheckbox_StateChange returns at once, so it does
            ' not recompute the header for each row this loop changes.
            _checkingAll = True
            ' A lazy query run by the For Each; only rows whose flag differs are set. For example,
            ' with three visible people of whom two are ticked and value True, one row is changed
            ' and raises one notification.
            Dim NotAllChecked = From p As PersonVM In People
                            Where p.IsSelected <> value
            For Each p In NotAllChecked
                p.IsSelected = value
            Next
            _checkingAll = False

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AllPeopleChecked"))
        End Set
    End Property

    Private _allCredentialsChecked As Boolean
    ''' <summary>
    ''' Same scheme as AllPeopleChecked, applied to the credentials of visible people whose
    ''' credential lists are loaded; credentials of other people are not touched.
    ''' </summary>
    Public Property AllCredentialsChecked As Boolean
        Get
            Return _allCredentialsChecked
        End Get
        Set(value As Boolean)
            _allCredentialsChecked = value

            _checkingAll = True
            ' Flattens the loaded credential lists of the visible people into one sequence and
            ' keeps the credentials whose flag differs from the new value.
            Dim NotAllChecked = People.Cast(Of PersonVM)().Where(Function(x) x.CredentialsLoaded).SelectMany(
                                    Function(cvm) cvm.Credentials.Cast(Of CredentialVM)()).Where(
                                    Function(c) c.IsSelected <> value)
            For Each c In NotAllChecked
                c.IsSelected = value
            Next
            _checkingAll = False

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AllCredentialsChecked"))
        End Set
    End Property

    Private _matchingCredentialsOnly As Boolean
    ''' <summary>
    ''' CredentialFilter reads this value, and the setter reruns the search so the credential lists
    ''' are filtered again; ClearFilters writes the backing field directly so that resetting it does
    ''' not start a search.
    ''' </summary>
    Public Property MatchingCredentialsOnly As Boolean
        Get
            Return _matchingCredentialsOnly
        End Get
        Set(ByVal value As Boolean)
            _matchingCredentialsOnly = value
            SearchPeople()
        End Set
    End Property

    Private _photoColumnVisibility As Boolean = False
    ''' <summary>
    ''' The setter raises no PropertyChanged, so only values already set when a binding reads the
    ''' property take effect.
    ''' </summary>
    Public Property PhotoColumnVisibility As Boolean
        Get
            Return _photoColumnVisibility
        End Get
        Set(ByVal value As Boolean)
            _photoColumnVisibility = value
        End Set
    End Property

    Private _people As ObjectModel.ObservableCollection(Of PersonVM)
    ''' <summary>
    ''' Built on first read from the current principal's People, one wrapper per person.
    ''' Thread.CurrentPrincipal must be a ValvivioPrincipal, or DirectCast throws
    ''' InvalidCastException.
    ''' </summary>
    Public ReadOnly Property People As ComponentModel.ICollectionView
        Get
            If _people Is Nothing Then
                _people = New ObjectModel.ObservableCollection(Of PersonVM)(From p As Valvivio.Person
                                                                            In DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People
                                                                            Select New PersonVM(p, Me))

                ' Subscribes once, when the list is first built, so later people added to or
                ' removed from the principal's list reach PersonCollectionChanged.
                AddHandler DirectCast(System.Threading.Thread.CurrentPrincipal,
                                      ValvivioPrincipal).People.CollectionChanged,
                                      AddressOf PersonCollectionChanged

                ' The default view of an ObservableCollection is a ListCollectionView, which this
                ' cast needs. The filter and the name sort are set only here and stay on the
                ' shared default view.
                Dim CVS As ListCollectionView = CollectionViewSource.GetDefaultView(_people)
                CVS.Filter = AddressOf PersonFilter
                CVS.SortDescriptions.Add(New ComponentModel.SortDescription("Person.Name",
                                                                           ComponentModel.ListSortDirection.Ascending))
            End If

            ' GetDefaultView returns the same view object for the same collection, so every caller
            ' shares one filter, one sort and one Refresh.
            Return CollectionViewSource.GetDefaultView(_people)
        End Get
    End Property

    Private _commonOptionalFields As ObjectModel.ObservableCollection(Of BulkUpdateOptionalFieldViewModel)
    ''' <summary>
    ''' Builds a new collection of view models on every read, with no site attached, so each read
    ''' gives common-field rows with nothing ticked or entered; the Loaded handler relies on this to
    ''' reset the panel.
    ''' </summary>
    Public ReadOnly Property CommonOptionalFields As ObjectModel.ObservableCollection(Of BulkUpdateOptionalFieldViewModel)
        Get
            _commonOptionalFields = New ObjectModel.ObservableCollection(Of BulkUpdateOptionalFieldViewModel)
            For Each field In ApplicationSettings.CommonOptionalFields
                _commonOptionalFields.Add(New BulkUpdateOptionalFieldViewModel(field, Nothing))
            Next

            Return _commonOptionalFields
        End Get
    End Property

    Private _siteOptionalFields As ObjectModel.ObservableCollection(Of BulkUpdateOptionalFieldViewModel)
    ''' <summary>
    ''' Rebuilt from the site chosen in OptionalFieldSitesComboBox. When nothing is chosen, or the
    ''' item is not a Site, it returns the collection from the last build, which is Nothing before
    ''' the first one.
    ''' </summary>
    Public ReadOnly Property SiteOptionalFields As ObjectModel.ObservableCollection(Of BulkUpdateOptionalFieldViewModel)
        Get
            If OptionalFieldSitesComboBox.SelectedItem IsNot Nothing Then
                Dim selectedSite = TryCast(OptionalFieldSitesComboBox.SelectedItem, Site)
                If selectedSite IsNot Nothing Then
                    _siteOptionalFields = New ObjectModel.ObservableCollection(Of BulkUpdateOptionalFieldViewModel)
                    For Each field In selectedSite.OptionalFields
                        _siteOptionalFields.Add(New BulkUpdateOptionalFieldViewModel(field, selectedSite))
                    Next
                End If
            End If

            Return _siteOptionalFields
        End Get
    End Property

    ''' <summary>
    ''' Rows.Find needs a primary key, which the constructor sets on this starting table. While the
    ''' table is empty every person is hidden, and SearchPeople replaces it with each search's
    ''' result.
    ''' </summary>
    Private FoundPeople As New DataTable
    ''' <summary>
    ''' Nothing until the first search; CredentialFilter checks for that, while the select-all path
    ''' of UpdateButton_Click reads its Rows directly.
    ''' </summary>
    Private FoundCredentials As DataTable

    ''' <summary>
    ''' Used only when a bulk delete finds items the user cannot see, to write the list that is then
    ''' opened.
    ''' </summary>
    Private LogFile As String
    Private LogWriter As StreamWriter

    ''' <summary>
    ''' Prepares the page's search state before any search can run. If the SearchCriteria resource
    ''' is not a PersonSearchCriteria, the constructor stops early and no criteria handler is
    ''' attached.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' Gives the starting table an ID key, so PersonFilter's Rows.Find works before the first
        ' search.
        Dim IDColumn As DataColumn = FoundPeople.Columns.Add("ID", GetType(Guid))
        FoundPeople.PrimaryKey = New DataColumn() {IDColumn}

        Dim criteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
        If criteria Is Nothing Then Exit Sub

        ' A user in the EditVisitorsOnly role has the criteria limited to visitor person types.
        ' This is set before the change handler is attached, so it does not start the debounce
        ' timer.
        If CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("EditVisitorsOnly") Then
            criteria.AnyVisitorPersonType = True
        End If

        AddHandler criteria.PropertyChanged, AddressOf FilterPropertyChanged
    End Sub

    ''' <summary>
    ''' Resets the page on every Loaded, covering filters, action, header boxes, groups and optional
    ''' fields, so a return to the page starts with a clean form.
    ''' </summary>
    Private Sub BulkUpdatePage_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ClearFilters()
        ActionComboBox.SelectedIndex = 0
        ClearPeopleAndCredentials()
        ' Set after ClearPeopleAndCredentials, because setting the header box directly does not
        ' raise the Click that normally updates this flag.
        UserCheckedAllCred = False
        ClearOptionalFields()
        ClearGroups()
        ' Choosing index 0 and then -1 forces at least one SelectionChanged, and the last one,
        ' with no selected item, empties the site optional-field list even if -1 was already
        ' selected.
        OptionalFieldSitesComboBox.SelectedIndex = 0
        OptionalFieldSitesComboBox.SelectedIndex = -1

        CommonOptionalFieldsItemsControl.ItemsSource = Nothing
        ' Reading CommonOptionalFields builds new view models, so the common field rows come back
        ' blank.
        CommonOptionalFieldsItemsControl.ItemsSource = CommonOptionalFields

        ' Refreshes the person-type view so that PersonType_Filter runs again against the current
        ' principal's roles.
        CType(sender.FindResource("FilteredPersonTypeCVS"), CollectionViewSource).View.Refresh()
    End Sub

    ''' <summary>
    ''' True only while a select-all setter is looping over rows; both checkbox handlers return at
    ''' once while it is set.
    ''' </summary>
    Private _checkingAll As Boolean = False
    ''' <summary>
    ''' Recomputes the people header after one row changes, writing the backing field so that the
    ''' setter does not push a value back onto every row. For example, with three visible people all
    ''' ticked, unticking one fails All and clears only the header. All over an empty view returns
    ''' True, so the header is set when no one is visible.
    ''' </summary>
    Private Sub PersonCheckbox_StateChange(sender As Object, e As RoutedEventArgs)
        If _checkingAll Then Return

        If Me.People.Cast(Of PersonVM).All(Function(p) p.IsSelected) Then
            _allPeopleChecked = True

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AllPeopleChecked"))
        Else
            If _allPeopleChecked Then
                _allPeopleChecked = False

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AllPeopleChecked"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' True after the user clicks select-all credentials on; new CredentialVMs then start selected,
    ''' and UpdateButton_Click builds its credential list from FoundCredentials. Loaded and
    ''' SearchPeople set it back to False.
    ''' </summary>
    Dim UserCheckedAllCred As Boolean = False
    Private Sub SelectAllCredentialsCheckBox_Click(sender As Object, e As RoutedEventArgs) Handles SelectAllCredentialsCheckBox.Click
        ' GetValueOrDefault turns the indeterminate Nothing state into False, so only a definite
        ' tick counts.
        If Me.SelectAllCredentialsCheckBox.IsChecked.GetValueOrDefault = True Then
            UserCheckedAllCred = True
        Else
            UserCheckedAllCred = False
        End If
    End Sub

    ''' <summary>
    ''' Same header logic as for people, but over the credentials of visible people whose credential
    ''' lists are loaded; people without loaded credentials are skipped by the Where, so they never
    ''' block the header.
    ''' </summary>
    Private Sub CredentialCheckbox_StateChange(sender As Object, e As RoutedEventArgs)
        If _checkingAll Then Return

        If Me.People.Cast(Of PersonVM).Where(Function(p) p.CredentialsLoaded).All(
           Function(p) p.Credentials.Cast(Of CredentialVM).All(
           Function(c) c.IsSelected)) Then
            _allCredentialsChecked = True

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AllCredentialsChecked"))
        Else
            If _allCredentialsChecked Then
                _allCredentialsChecked = False

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AllCredentialsChecked"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs one search and re-filters the grid. It returns at once while PeopleGridView is Nothing,
    ''' so a setter that fires before the controls exist does nothing.
    ''' </summary>
    Private Sub SearchPeople()
        If PeopleGridView Is Nothing Then Return

        Using New WaitCursor
            Dim criteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
            If criteria Is Nothing Then Exit Sub

            ' Only the site filter item at index 1 turns NoSite on; every other index turns it
            ' off.
            If SiteFilterComboBox.SelectedIndex = 1 Then
                criteria.NoSite = True
            Else
                criteria.NoSite = False
            End If

            ' Selections are reset before the tables are replaced, so rows picked under the old
            ' criteria cannot carry into an update. Setting the two select-all properties to False
            ' also unticks every visible row and loaded credential.
            Me.UserCheckedAllCred = False
            Me.AllPeopleChecked = False
            Me.AllCredentialsChecked = False

            ' Both tables come from the same criteria, and Refresh then reruns PersonFilter over
            ' every wrapper, which also unticks the rows that become hidden.
            Me.FoundPeople = CType(Thread.CurrentPrincipal, ValvivioPrincipal).People.GetFilteredPeopleTable(criteria)
            Me.FoundCredentials = CredentialList.GetFilteredCredentialsTable(criteria)
            Me.People.Refresh()

            ' Loaded credential lists are refreshed as well, so they re-evaluate their filtering
            ' against the new FoundCredentials.
            For Each pvm As PersonVM In Me.People
                If pvm.CredentialsLoaded Then
                    pvm.Credentials.Refresh()
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A one-shot debounce timer that exists only from the first criteria change until it fires;
    ''' WaitTimerElapsed sets it back to Nothing.
    ''' </summary>
    Protected WithEvents waitTimer As System.Timers.Timer
    ''' <summary>
    ''' Each change to a criteria property starts the timer or restarts its count, so a burst of
    ''' edits produces one search. For example, changes at 0, 150 and 300 ms give a search at about
    ''' 700 ms.
    ''' </summary>
    Private Sub FilterPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If Me.waitTimer Is Nothing Then
            Me.waitTimer = New System.Timers.Timer(400)
            AddHandler Me.waitTimer.Elapsed, AddressOf WaitTimerElapsed
            ' BeginInit and EndInit group the setup; AutoReset False makes the timer fire once,
            ' and Enabled True starts it.
            Me.waitTimer.BeginInit()
            Me.waitTimer.AutoReset = False
            Me.waitTimer.Enabled = True
            Me.waitTimer.EndInit()
        Else
            ' Stop followed by Start begins a full new 400 ms wait.
            Me.waitTimer.Stop()
            Me.waitTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the work is passed to the
    ''' page's Dispatcher before it touches the timer field or any control.
    ''' </summary>
    Private Sub WaitTimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        Me.Dispatcher.BeginInvoke(Sub()
                                      ' Only the timer that fired is torn down, and clearing the
                                      ' field makes the next criteria change create a new one; the
                                      ' search below runs in either case.
                                      If waitTimer IsNot Nothing AndAlso waitTimer Is sender Then
                                          waitTimer.Stop()
                                          RemoveHandler waitTimer.Elapsed, AddressOf WaitTimerElapsed
                                          waitTimer.Close()
                                          waitTimer.Dispose()
                                          waitTimer = Nothing
                                      End If

                                      SearchPeople()
                                  End Sub)
    End Sub

    ''' <summary>
    ''' Filter for the People view: a person is visible only when FoundPeople has a row with its ID.
    ''' </summary>
    Private Function PersonFilter(obj As Object) As Boolean
        Dim vm = TryCast(obj, PersonVM)
        If vm Is Nothing Then Return False

        If Me.FoundPeople.Rows.Find(vm.Person.ID) Is Nothing Then
            ' A hidden person and its loaded credentials are unticked, so a row that reappears
            ' after a later search comes back unselected.
            If vm.IsSelected Then
                vm.IsSelected = False
            End If

            If vm.CredentialsLoaded Then
                For Each credVM As CredentialVM In vm.Credentials
                    If credVM.IsSelected Then
                        credVM.IsSelected = False
                    End If
                Next
            End If

            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Passes every credential while MatchingCredentialsOnly is off. While it is on, only
    ''' credentials whose ID is in FoundCredentials pass, and none pass before the first search has
    ''' filled that table.
    ''' </summary>
    Private Function CredentialFilter(sender As Object) As Boolean
        If Not Me.MatchingCredentialsOnly Then Return True

        Dim vm = TryCast(sender, CredentialVM)
        If vm Is Nothing Then Return False

        If Me.FoundCredentials IsNot Nothing AndAlso
            Me.FoundCredentials.Rows.Find(vm.Credential.ID) IsNot Nothing Then
            Return True
        End If

        ' A credential that is filtered out is also unticked, so it cannot stay selected while
        ' hidden.
        If vm.IsSelected Then
            vm.IsSelected = False
        End If

        Return False
    End Function

    ''' <summary>
    ''' Principals in the ViewVisitorsOnly or EditVisitorsOnly role see only visitor person types;
    ''' everyone else sees all of them, as does a principal that is not a ValvivioPrincipal.
    ''' DirectCast throws if an item is not a PersonType.
    ''' </summary>
    Private Sub PersonType_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        Dim user As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If Not user Is Nothing AndAlso
                (user.IsInRole("ViewVisitorsOnly") Or
                 user.IsInRole("EditVisitorsOnly")) Then
            If Not DirectCast(e.Item, PersonType).IsVisitor Then
                e.Accepted = False
                Return
            End If
        End If

        e.Accepted = True
    End Sub

    Private Sub ClearSearchButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearSearchButton.Click
        ClearFilters()
    End Sub

    ''' <summary>
    ''' Puts the site filter back on its first entry and resets the shared search criteria.
    ''' MatchingCredentialsOnly is cleared through its backing field, so no search runs from it, and
    ''' the notification keeps its bound control in step.
    ''' </summary>
    Private Sub ClearFilters()
        SiteFilterComboBox.SelectedIndex = 0
        Dim searchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)

        If searchCriteria Is Nothing Then Exit Sub
        searchCriteria.ClearSearchCriteria()
        searchCriteria.PersonType = Nothing

        _matchingCredentialsOnly = False
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MatchingCredentialsOnly"))
    End Sub

    ''' <summary>
    ''' Starts from a baseline layout and then shows the panels that the chosen action needs; index
    ''' 0 hides the update, clear and full-upload controls and clears nothing.
    ''' </summary>
    Private Sub ActionComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ActionComboBox.SelectionChanged
        UpdateButton.Content = GetResource("Update", Nothing)
        Me.SiteGroups.Visibility = Windows.Visibility.Visible
        Me.CredentialsPanel.Visibility = Windows.Visibility.Collapsed
        Me.OptionalFieldsPanel.Visibility = Windows.Visibility.Collapsed
        Me.OptionalFieldsExplanationLabel.Visibility = Windows.Visibility.Collapsed
        Me.GroupsExplanationLabel.Visibility = Windows.Visibility.Collapsed
        If Me.ActionComboBox.SelectedIndex = 0 Then
            Me.UpdateButton.Visibility = Windows.Visibility.Collapsed
            Me.ClearButton.Visibility = Windows.Visibility.Collapsed
            Me.FullUpload.Visibility = Windows.Visibility.Collapsed
        Else
            Me.UpdateButton.Visibility = Windows.Visibility.Visible
            Me.ClearButton.Visibility = Windows.Visibility.Visible
            Me.FullUpload.Visibility = Windows.Visibility.Visible

            ' Any other choice clears the ticked groups and the optional-field inputs, so values
            ' entered for the previous action are not used by the new one.
            ClearGroups()
            ClearOptionalFields()

            ' The selected item is converted to the action enum, so the combo box's items must
            ' convert to it.
            Select Case CType(ActionComboBox.SelectedItem, Enums.BulkUpdateAction)
                Case Enums.BulkUpdateAction.ActivatePeople, Enums.BulkUpdateAction.DeactivatePeople, Enums.BulkUpdateAction.DeletePeople
                    Me.ClearButton.Visibility = Windows.Visibility.Collapsed
                Case Enums.BulkUpdateAction.UpdateOptionalFields, Enums.BulkUpdateAction.ClearOptionalFields
                    Me.OptionalFieldsPanel.Visibility = Windows.Visibility.Visible
                    Me.OptionalFieldsExplanationLabel.Visibility = Windows.Visibility.Visible
                    Me.FullUpload.Visibility = Windows.Visibility.Collapsed
                Case Enums.BulkUpdateAction.AddCardsToGroups, Enums.BulkUpdateAction.RemoveCardsFromGroups
                    Me.CredentialsPanel.Visibility = Windows.Visibility.Visible
                    Me.GroupsExplanationLabel.Visibility = Windows.Visibility.Visible
                ' The site actions show the credentials panel but collapse SiteGroups;
                ' AddPeopleToSite and RemovePeopleFromSite read only GroupSitesComboBox.
                Case Enums.BulkUpdateAction.AddPeopleToSite, Enums.BulkUpdateAction.RemovePeopleFromSite
                    Me.CredentialsPanel.Visibility = Windows.Visibility.Visible
                    Me.SiteGroups.Visibility = Windows.Visibility.Collapsed
                ' Any action not listed above hides the update, clear and full-upload controls
                ' again.
                Case Else
                    Me.UpdateButton.Visibility = Windows.Visibility.Collapsed
                    Me.ClearButton.Visibility = Windows.Visibility.Collapsed
                    Me.FullUpload.Visibility = Windows.Visibility.Collapsed
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Order of steps: collect the selected IDs, validate them, confirm, run one action, report,
    ''' clear inputs. Early Exit Sub paths skip both the final report and the clearing.
    ''' </summary>
    Private Sub UpdateButton_Click(sender As Object, e As RoutedEventArgs) Handles UpdateButton.Click
        'variable declaration
        Dim action As Enums.BulkUpdateAction = CType(ActionComboBox.SelectedItem, Enums.BulkUpdateAction)

        Dim sMsg As String = GetResource("BulkUpdateQuestion", Nothing)
        Dim sMsgImage As MessageBoxImage = MessageBoxImage.Exclamation

        ' When site enrollment is enforced, removing people from a site gets a stronger prompt:
        ' the BulkRemoveFromSiteDeletePeopleConfirm text comes before the question, and the error
        ' icon is used.
        If ApplicationSettings.AppSettings.EnforcePeopleSiteEnrollment AndAlso action = Enums.BulkUpdateAction.RemovePeopleFromSite Then
            sMsg = $"{GetResource("BulkRemoveFromSiteDeletePeopleConfirm", Nothing)}{Environment.NewLine}{Environment.NewLine}" & GetResource("BulkUpdateQuestion", Nothing)
            sMsgImage = MessageBoxImage.Error
        End If

        Dim peopleIDs As List(Of Guid) = Nothing
        Dim credentialIDs As List(Of Guid) = Nothing

        'get selected people and credentials
        Using New WaitCursor
            ' Only ticked people in the filtered view are included, because the query enumerates
            ' the People view.
            peopleIDs = New List(Of Guid)(From vm As Object In People
                                             Where DirectCast(vm, PersonVM).IsSelected
                                             Select DirectCast(vm, PersonVM).Person.ID)

            If UserCheckedAllCred Then
                ' The select-all path starts from every credential matching the search, including
                ' those of people whose lists never loaded, and drops each one whose ID equals a
                ' loaded credential the user unticked. For example, FoundCredentials A, B and C
                ' with C unticked gives an empty group for A and B, so the result is A and B.
                credentialIDs = New List(Of Guid)(From r In FoundCredentials.Rows
                                                  Group Join UChk In People.Cast(Of PersonVM)().Where(
                                                                         Function(x) x.CredentialsLoaded).SelectMany(
                                                                         Function(pvm) pvm.Credentials.Cast(Of CredentialVM)().Where(
                                                                         Function(cvm) Not cvm.IsSelected)).Select(
                                                                         Function(x) x.Credential.ID)
                                                  On r("ID") Equals UChk Into chk = Group
                                                  Where chk.Count = 0
                                                  Select CredID = CType(r("ID"), Guid))
            Else
                ' Otherwise only credentials explicitly ticked among the loaded lists of visible
                ' people are used.
                credentialIDs = New List(Of Guid)(From pvm As PersonVM In People
                                                    Where pvm.CredentialsLoaded
                                                    From cvm In pvm.Credentials.Cast(Of CredentialVM)
                                                    Where cvm.IsSelected
                                                Select cvm.Credential.ID)
            End If
        End Using

        'check permissions/selections
        If NoPermissionsOrSelections(action, sMsg, peopleIDs, credentialIDs) Then
            ' Reached when NoPermissionsOrSelections returned True; through its ByRef parameter
            ' sMsg now holds the reason instead of the confirmation question.
            HelperFunctions.DisplayErrorMessage(sMsg, Title)
            Exit Sub
        End If

        'confirmation that update should actually be done
        Dim result = MessageBox.Show(sMsg, Title, MessageBoxButton.YesNo, sMsgImage, MessageBoxResult.No)
        ' No is the default button, and only a Yes answer goes on to the update.
        If result = MessageBoxResult.No Then Exit Sub

        'perform update
        Dim ret As Boolean = False
        ' Any exception from an action is logged and shown, then control falls through to
        ' ExitLabel with ret normally still False, so the failed message follows the error.
        Try
            Using New WaitCursor
                Select Case action
                    Case Enums.BulkUpdateAction.ActivatePeople
                        ret = SetIsActive(True, peopleIDs, credentialIDs)
                    Case Enums.BulkUpdateAction.DeactivatePeople
                        ret = SetIsActive(False, peopleIDs, credentialIDs)
                    Case Enums.BulkUpdateAction.DeletePeople
                        'get list of people/credentials not checked off for delete, if in a scoped site
                        'if totally blank it's because none of the found people/credentials were in a scoped site
                        Dim sb As New System.Text.StringBuilder
                        ' The text returned by the two InSiteNotSeenByUser helpers is
                        ' concatenated, and the delete goes ahead only when the result is empty or
                        ' whitespace.
                        If peopleIDs.Count > 0 Then
                            sb.Append(PersonList.InSiteNotSeenByUser(peopleIDs))
                        End If
                        If credentialIDs.Count > 0 Then
                            sb.Append(CredentialList.InSiteNotSeenByUser(credentialIDs))
                        End If
                        If String.IsNullOrWhiteSpace(sb.ToString) Then
                            'none are in a site the user can't see, can just delete
                            ret = SetDeleted(peopleIDs, credentialIDs)
                        Else
                            'write the list to a log file and show it
                            LogFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), $"Valvivio\Aurora\Bulk Delete Error Log {DateTime.Today:dd-MMM-yyyy}.txt")
                            LogWriter = New StreamWriter(File.Open(LogFile, FileMode.Create))
                            LogWriter.WriteLine($"{GetResource("PeopleCredentialsInSiteNotSeen", Nothing)}{Environment.NewLine}")
                            LogWriter.WriteLine(sb)
                            LogWriter.Close()
                            HelperFunctions.DisplayErrorMessage(Valvivio.Utils.GetResource("PleaseCheckBulkDeleteLogFile"), Title)
                            ' The log is opened for the user and the method leaves at once, so
                            ' nothing is deleted and the form is not cleared.
                            Process.Start(LogFile)
                            Exit Sub
                        End If
                    Case Enums.BulkUpdateAction.UpdateOptionalFields, Enums.BulkUpdateAction.ClearOptionalFields
                        ' Reads the two settings lists that NoPermissionsOrSelections has just
                        ' filled for this click, so that check must run before this branch.
                        ret = PersonOptionalFieldList.BulkUpdate(New OptionalFieldsBulkUpdateSettings(peopleIDs, CommonOptionalFieldSettings, SiteOptionalFieldSettings))
                    Case Enums.BulkUpdateAction.AddCardsToGroups
                        'if updating an ePlex group, check that the people have PINs
                        If _groupCollection.FirstOrDefault(Function(g) g.IsEPlex) IsNot Nothing Then
                            Dim creds_without_pin = CredentialList.EPlexPeopleCredentialsNoPINs(credentialIDs)
                            If creds_without_pin.Count > 0 Then
                                Dim noPinMsg As String = $"{GetResource("PeopleRequirePINEPlexAccess", Nothing)}{Environment.NewLine}"
                                For Each item In People.Cast(Of Object).Select(Function(vm) CType(vm, PersonVM)).Where(
                                                     Function(vm) creds_without_pin.Contains(vm.Person.ID)).Select(
                                                     Function(vm) vm.Person)
                                    noPinMsg += $"{item.Name}{Environment.NewLine}"
                                Next
                                HelperFunctions.DisplayErrorMessage(noPinMsg, Title)
                                Exit Sub
                            End If
                        End If

                        'if updating site, check if we will hit a max credentials per doors settings
                        Dim selectedSite As Site = TryCast(GroupSitesComboBox.SelectedItem, Site)
                        ' When no Site is chosen, ret is set to False and the GoTo skips straight
                        ' to the report. NoPermissionsOrSelections already rejects this case, so
                        ' it is normally not reached.
                        If selectedSite Is Nothing Then ret = False : GoTo ExitLabel

                        ' Given the site ID, the IDs of every ticked group and the credential IDs;
                        ' any message returned blocks the update, and all messages are listed.
                        Dim LockMsgs As List(Of String) = CredentialGroupsUpdateSetting.CheckIfLocksWillGoOver(selectedSite.ID, _groupCollection.Select(Function(g) g.ID).ToList, credentialIDs)
                        If LockMsgs.Count > 0 Then
                            Dim lockMsg As String = $"{GetResource("DoorsOverMaxCredential", Nothing)}{Environment.NewLine}"
                            For Each item In LockMsgs
                                lockMsg += $"{item}{Environment.NewLine}"
                            Next
                            HelperFunctions.DisplayErrorMessage(lockMsg, Title)
                            Exit Sub
                        End If

                        'check for duplicate PINs on the site unless the global setting allows duplicates
                        If Not ApplicationSettings.AppSettings.DuplicatePINSEnabled Then

                            'no check is needed without a site
                            If Not selectedSite Is Nothing Then
                                ' A credential whose PIN already exists at the site blocks the
                                ' update even when its owner is not visible; in that case no name
                                ' is added, so the list can be shorter than the count of clashes.
                                Dim foundBadPIN As Boolean = False
                                Dim peopleWithBadPins As New List(Of String)
                                For Each cID In credentialIDs
                                    If Credential.PINExists(cID, selectedSite.ID) Then
                                        foundBadPIN = True
                                        ' Finds the owner by scanning the credentials of visible
                                        ' people for this credential ID; each name is listed once.
                                        Dim pvm = (From vm As PersonVM In People
                                                   From c As CredentialVM In vm.Credentials
                                                   Where Object.Equals(c.Credential.ID, cID)
                                                   Select vm).FirstOrDefault
                                        If pvm IsNot Nothing AndAlso Not peopleWithBadPins.Contains(pvm.Person.Name) Then
                                            peopleWithBadPins.Add(pvm.Person.Name)
                                        End If
                                    End If
                                Next
                                If foundBadPIN Then
                                    Dim dpMsg As String = $"{GetResource("PeopleDupPIN", Nothing)}{Environment.NewLine}"
                                    For Each item In peopleWithBadPins
                                        dpMsg += $"{item}{Environment.NewLine}"
                                    Next
                                    HelperFunctions.DisplayErrorMessage(dpMsg, Title)
                                    Exit Sub
                                End If
                            End If
                        End If

                        ' Runs only after the PIN, lock and duplicate-PIN checks have all passed.
                        ret = UpdateGroups(True, credentialIDs) 'bulk update person/credentials to groups
                    Case Enums.BulkUpdateAction.RemoveCardsFromGroups
                        ret = UpdateGroups(False, credentialIDs) 'bulk remove person/credentials from Groups
                    Case Enums.BulkUpdateAction.AddPeopleToSite
                        ret = AddPeopleToSite(peopleIDs) 'bulk add person to sites
                    Case Enums.BulkUpdateAction.RemovePeopleFromSite
                        ret = RemovePeopleFromSite(peopleIDs) 'bulk remove person from sites
                End Select
            End Using
        Catch ex As Exception
            ' The log entry keeps the full exception text and stack trace, while the user sees
            ' only the generic BulkUpdateError message.
            sMsg = GetResource("BulkUpdateError", Nothing)
            ErrorManagement.LogError($"Bulk Update Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            HelperFunctions.DisplayErrorMessage(sMsg, Title)
        End Try

' Reached after a normal finish, after a caught exception or from the no-site GoTo. Each action
' helper's Boolean result picks the finished or failed message.
ExitLabel:
        If ret Then
            HelperFunctions.DisplayInfoMessage(GetResource("BulkUpdateFinished", Nothing), Title)
        Else
            HelperFunctions.DisplayInfoMessage(GetResource("BulkUpdateFailed", Nothing), Title)
        End If

        'clear update information
        ClearOptionalFields()
        ' Also unticks the group boxes, so the next action starts with no groups selected.
        ClearGroups()
    End Sub

    ''' <summary>
    ''' Returns True, with messageText set to the reason, when the action cannot go ahead. A
    ''' permission check applies only when its ID list is non-empty, so a user without
    ''' Edit-Credentials can still change people's active state while no credential is ticked.
    ''' </summary>
    Private Function NoPermissionsOrSelections(ByVal action As Enums.BulkUpdateAction,
                                               ByRef messageText As String,
                                               ByVal peopleIDs As List(Of Guid),
                                               ByVal credentialIDs As List(Of Guid)) As Boolean
        Select Case action
            Case Enums.BulkUpdateAction.ActivatePeople, Enums.BulkUpdateAction.DeactivatePeople
                If Not Thread.CurrentPrincipal.IsInRole("Edit-People") AndAlso peopleIDs.Count > 0 Then
                    messageText = String.Format(GetResource("NoPermission", Nothing), GetResource("EditPeople", Nothing))
                    Return True
                ElseIf Not Thread.CurrentPrincipal.IsInRole("Edit-Credentials") AndAlso credentialIDs.Count > 0 Then
                    messageText = String.Format(GetResource("NoPermission", Nothing), GetResource("EditCredentials", Nothing))
                    Return True
                ElseIf peopleIDs.Count = 0 And credentialIDs.Count = 0 Then
                    messageText = GetResource("PleaseSelectPersonOrCredential", Nothing)
                    Return True
                End If
            Case Enums.BulkUpdateAction.DeletePeople
                ' Delete uses the separate Delete-People and Delete-Credentials roles, checked in
                ' the same order as for activation.
                If Not Thread.CurrentPrincipal.IsInRole("Delete-People") AndAlso peopleIDs.Count > 0 Then
                    messageText = String.Format(GetResource("NoPermission", Nothing), GetResource("DeletePeople", Nothing))
                    Return True
                ElseIf Not Thread.CurrentPrincipal.IsInRole("Delete-Credentials") AndAlso credentialIDs.Count > 0 Then
                    messageText = String.Format(GetResource("NoPermission", Nothing), GetResource("DeleteCredentials", Nothing))
                    Return True
                ElseIf peopleIDs.Count = 0 And credentialIDs.Count = 0 Then
                    messageText = GetResource("PleaseSelectPersonOrCredential", Nothing)
                    Return True
                End If
            ' Optional-field actions need Edit-People and at least one person; credential
            ' selections are ignored. On success this case also leaves the settings lists filled
            ' for the update.
            Case Enums.BulkUpdateAction.UpdateOptionalFields, Enums.BulkUpdateAction.ClearOptionalFields
                If Not Thread.CurrentPrincipal.IsInRole("Edit-People") AndAlso peopleIDs.Count > 0 Then
                    messageText = String.Format(GetResource("NoPermission", Nothing), GetResource("EditPeople", Nothing))
                    Return True
                ElseIf peopleIDs.Count = 0 Then
                    messageText = Utils.GetResource("PleaseSelectPerson")
                    Return True
                End If

                'get common fields
                Dim ClearFields As Boolean = False
                ' The one ClearFields value is copied into every setting built below, so the same
                ' settings path both sets and clears values.
                If action = Enums.BulkUpdateAction.ClearOptionalFields Then
                    ClearFields = True
                End If

                ' The page-level lists the update reads are emptied, then filled.
                CommonOptionalFieldSettings.Clear()
                SiteOptionalFieldSettings.Clear()
                ' Only rows whose Selected flag is True become settings, each carrying the field
                ' ID and the entered Value.
                For Each ValueItem As BulkUpdateOptionalFieldViewModel In CommonOptionalFieldsItemsControl.Items
                    If ValueItem.Selected Then
                        CommonOptionalFieldSettings.Add(New OptionalFieldsUpdateSettings(ValueItem.OptionalField.ID,
                                                                                   ValueItem.Value,
                                                                                   ClearFields))
                    End If
                Next

                'get site fields
                Dim selectedSite As Site = TryCast(OptionalFieldSitesComboBox.SelectedItem, Site)
                ' Site fields are added only when a Site is chosen in OptionalFieldSitesComboBox,
                ' and each of those settings carries that site.
                If Not selectedSite Is Nothing Then
                    For Each ValueItem As BulkUpdateOptionalFieldViewModel In SiteOptionalFieldsItemsControl.Items
                        If ValueItem.Selected Then
                            SiteOptionalFieldSettings.Add(New OptionalFieldsUpdateSettings(selectedSite, ValueItem.OptionalField.ID, ValueItem.Value, ClearFields))
                        End If
                    Next
                End If

                ' At least one common or site field must be ticked.
                If CommonOptionalFieldSettings.Count = 0 AndAlso SiteOptionalFieldSettings.Count = 0 Then
                    messageText = GetResource("PleaseSelectOptionalField", Nothing)
                    Return True
                End If

                'fields are validated when settings are saved
                'to cause us to revalidate the fields in bulk upload,
                'create an empty list that the validation routine
                'will populate
                Dim ValidationResults As New List(Of String)
                ' Repeated validation messages are added to the text only once, tracked through
                ' ErrorList.
                If Not ValidationHelper.IsValid(Me, ValidationResults) Then
                    Dim message As New Text.StringBuilder
                    message.Append(GetResource("OptionalField", Nothing))
                    Dim ErrorList As List(Of String) = New List(Of String)
                    For Each item In ValidationResults
                        If Not ErrorList.Contains(item) Then
                            message.AppendLine(item)
                            ErrorList.Add(item)
                        End If
                    Next
                    messageText = message.ToString
                    Return True
                End If

            ' Group actions need Edit-Credentials, at least one credential, a Site in
            ' GroupSitesComboBox and at least one ticked group, checked in that order.
            Case Enums.BulkUpdateAction.AddCardsToGroups, Enums.BulkUpdateAction.RemoveCardsFromGroups
                If Not Thread.CurrentPrincipal.IsInRole("Edit-Credentials") AndAlso credentialIDs.Count > 0 Then
                    messageText = String.Format(GetResource("NoPermission", Nothing), GetResource("EditCredentials", Nothing))
                    Return True
                ElseIf credentialIDs.Count = 0 Then
                    messageText = GetResource("PleaseSelectCredential", Nothing)
                    Return True
                ElseIf TryCast(GroupSitesComboBox.SelectedItem, Site) Is Nothing Then
                    messageText = GetResource("PleaseSelectSite", Nothing)
                    Return True
                ElseIf _groupCollection.Count = 0 Then
                    messageText = GetResource("PleaseSelectGroup", Nothing)
                    Return True
                End If
            ' Site actions need Edit-People, at least one person and a Site in GroupSitesComboBox;
            ' credentials play no part.
            Case Enums.BulkUpdateAction.AddPeopleToSite, Enums.BulkUpdateAction.RemovePeopleFromSite
                If Not Thread.CurrentPrincipal.IsInRole("Edit-People") AndAlso peopleIDs.Count > 0 Then
                    messageText = String.Format(GetResource("NoPermission", Nothing), GetResource("EditPeople", Nothing))
                    Return True
                ElseIf peopleIDs.Count = 0 Then
                    messageText = Utils.GetResource("PleaseSelectPerson")
                    Return True
                End If
                If TryCast(GroupSitesComboBox.SelectedItem, Site) Is Nothing Then
                    messageText = GetResource("PleaseSelectSite", Nothing)
                    Return True
                End If
            Case Else
                ' Any other action passes validation; UpdateButton_Click's Select then matches no
                ' case, ret stays False, and the failed message is shown.
                Return False 'do nothing
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Resets only the inputs of the current action; the other actions have no inputs to reset.
    ''' </summary>
    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearButton.Click
        Select Case CType(ActionComboBox.SelectedItem, Enums.BulkUpdateAction)
            Case Enums.BulkUpdateAction.UpdateOptionalFields, Enums.BulkUpdateAction.ClearOptionalFields
                ClearOptionalFields()
            Case Enums.BulkUpdateAction.AddCardsToGroups, Enums.BulkUpdateAction.RemoveCardsFromGroups
                ClearGroups()
            Case Else  'Need Nothing for the other cases so just jump out of this
                Exit Sub
        End Select
    End Sub


    ''' <summary>
    ''' People are deleted first, and credentials only if that returned True. With no people, ret
    ''' starts True and the credential result decides.
    ''' </summary>
    Private Function SetDeleted(peopleIDs As List(Of Guid), credentialIDs As List(Of Guid)) As Boolean
        Dim ret As Boolean = True

        If peopleIDs.Count > 0 Then
            ret = PersonList.BulkDelete(peopleIDs, FullUpload.IsChecked)
        End If

        If ret And credentialIDs.Count > 0 Then
            ret = CredentialList.BulkDelete(credentialIDs, FullUpload.IsChecked)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Builds one setting named after each IsActiveProperty and sends the people and the
    ''' credentials as two separate bulk calls. For example, three people and no credentials make
    ''' only the PersonList call; a failed people call skips the credentials.
    ''' </summary>
    Private Function SetIsActive(isActiveValue As Boolean, peopleIDs As List(Of Guid), credentialIDs As List(Of Guid)) As Boolean
        Dim ret As Boolean = True

        If peopleIDs.Count > 0 Then
            Dim settings As New PersonBulkUpdateSettings(peopleIDs, FullUpload.IsChecked)
            settings.UpdateSettings.Add(New PersonUpdateSetting(Person.IsActiveProperty.Name, isActiveValue))
            ret = PersonList.BulkUpdate(settings)
        End If

        If ret And credentialIDs.Count > 0 Then
            Dim cvmSettings As New CredentialBulkUpdateSettings(credentialIDs, FullUpload.IsChecked)
            cvmSettings.UpdateSettings.Add(New CredentialUpdateSetting(Credential.IsActiveProperty.Name, isActiveValue))
            ret = CredentialList.BulkUpdate(cvmSettings)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Blanks the visible inputs of both optional-field panels by walking their generated controls,
    ''' then empties both settings lists.
    ''' </summary>
    Private Sub ClearOptionalFields()
        For Each autoCompleteBox As RadAutoCompleteBox In CommonOptionalFieldsItemsControl.ChildrenOfType(Of RadAutoCompleteBox)()
            ' Writes SearchText only when it is not already empty, so boxes that are already blank
            ' are left alone.
            If Not autoCompleteBox.SearchText = "" Then autoCompleteBox.SearchText = ""
        Next
        For Each box As CheckBox In CommonOptionalFieldsItemsControl.ChildrenOfType(Of CheckBox)()
            box.IsChecked = False
        Next

        CommonOptionalFieldSettings.Clear()

        For Each autoCompleteBox As RadAutoCompleteBox In SiteOptionalFieldsItemsControl.ChildrenOfType(Of RadAutoCompleteBox)()
            If Not autoCompleteBox.SearchText = "" Then autoCompleteBox.SearchText = ""
        Next
        For Each box As CheckBox In SiteOptionalFieldsItemsControl.ChildrenOfType(Of CheckBox)()
            box.IsChecked = False
        Next

        SiteOptionalFieldSettings.Clear()
    End Sub

    ''' <summary>
    ''' Returns False when no Site is chosen, and also when peopleIDs is empty, because ret keeps
    ''' its default.
    ''' </summary>
    Private Function AddPeopleToSite(peopleIDs As List(Of Guid)) As Boolean
        Dim selectedSite As Site = TryCast(GroupSitesComboBox.SelectedItem, Site)
        If selectedSite Is Nothing Then
            Return False
        End If

        Dim ret As Boolean
        If peopleIDs.Count > 0 Then
            ret = PersonList.BulkAddToSite(peopleIDs, selectedSite, FullUpload.IsChecked)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Same shape as AddPeopleToSite, calling the bulk removal instead.
    ''' </summary>
    Private Function RemovePeopleFromSite(peopleIDs As List(Of Guid)) As Boolean
        Dim selectedSite As Site = TryCast(GroupSitesComboBox.SelectedItem, Site)
        If selectedSite Is Nothing Then
            Return False
        End If

        Dim ret As Boolean
        If peopleIDs.Count > 0 Then
            ret = PersonList.BulkRemoveFromSite(peopleIDs, selectedSite, FullUpload.IsChecked)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Unticks every group checkbox found in the Groups list, then empties _groupCollection
    ''' whichever boxes were found.
    ''' </summary>
    Private Sub ClearGroups()
        For Each box As CheckBox In Groups.ChildrenOfType(Of CheckBox)
            box.IsChecked = False
        Next

        _groupCollection.Clear()
    End Sub

    ''' <summary>
    ''' Sets both header boxes to unchecked directly; row flags and UserCheckedAllCred are left as
    ''' they are.
    ''' </summary>
    Private Sub ClearPeopleAndCredentials()
        SelectAllCredentialsCheckBox.SetValue(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty, False)
        SelectAllPeopleCheckBox.SetValue(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty, False)
    End Sub

    ''' <summary>
    ''' Groups currently ticked in the Groups list, kept in step by the Checked and Unchecked
    ''' handlers and read by the group actions.
    ''' </summary>
    Private _groupCollection As New ObjectModel.ObservableCollection(Of Group)
    ''' <summary>
    ''' Filled by NoPermissionsOrSelections and read by the optional-field branch of
    ''' UpdateButton_Click; ClearOptionalFields also empties them.
    ''' </summary>
    Private CommonOptionalFieldSettings As New List(Of OptionalFieldsUpdateSettings)
    Private SiteOptionalFieldSettings As New List(Of OptionalFieldsUpdateSettings)

    ''' <summary>
    ''' A new site drops every ticked group, because those groups belonged to the previous site.
    ''' </summary>
    Private Sub GroupSitesComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles GroupSitesComboBox.SelectionChanged
        If sender.SelectedItem IsNot Nothing Then
            Dim selectedSite As Site = TryCast(sender.SelectedItem, Site)
            If selectedSite IsNot Nothing Then
                _groupCollection.Clear()
                ' Only active groups of the chosen site are listed; the query is lazy and is read
                ' again whenever the list enumerates it.
                Groups.ItemsSource = From x In selectedSite.Groups
                                     Where x.Active
            End If
        End If
    End Sub

    ''' <summary>
    ''' The checkbox's DataContext is the Group for that row, added to the ticked set.
    ''' </summary>
    Private Sub GroupActiveCheckBox_Checked(sender As Object, e As RoutedEventArgs)
        _groupCollection.Add(sender.DataContext)
    End Sub

    Private Sub GroupActiveCheckBox_Unchecked(sender As Object, e As RoutedEventArgs)
        ' Removing a group that is not in the collection does nothing.
        _groupCollection.Remove(sender.DataContext)
    End Sub

    ''' <summary>
    ''' Passes only Group items whose IsEPlex is True; any other item is rejected.
    ''' </summary>
    Private Sub EPlexFilteredGroupsCVS_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        Dim selectedGroup = TryCast(e.Item, Group)
        If selectedGroup IsNot Nothing AndAlso selectedGroup.IsEPlex Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' Returns distinct person IDs. With AllSelected, every visible person is included; otherwise
    ''' only owners of ticked loaded credentials are, so one person with two ticked credentials
    ''' gives one ID.
    ''' </summary>
    Private Function PeopleBeingUpdated(AllSelected As Boolean) As List(Of Guid)
        Dim ContinuousList As New List(Of Guid)
        'find which people are part of update
        'with all selected every person in the view is included,
        'otherwise only the people that have a checked credential
        If AllSelected Then
            For Each p As Person In From vm As PersonVM In People Select vm.Person
                If Not ContinuousList.Contains(p.ID) Then ContinuousList.Add(p.ID)
            Next
        Else
            For Each foundPerson In From pvm As PersonVM In People
                                   Where pvm.CredentialsLoaded
                                   From cvm As CredentialVM In pvm.Credentials
                                   Where cvm.IsSelected
                                   Select pvm.Person
                If Not ContinuousList.Contains(foundPerson.ID) Then ContinuousList.Add(foundPerson.ID)
            Next
        End If
        Return ContinuousList
    End Function

    ''' <summary>
    ''' Clearing the site clears the list, and choosing one rebuilds its field rows through
    ''' SiteOptionalFields.
    ''' </summary>
    Private Sub OptionalFieldSitesComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles OptionalFieldSitesComboBox.SelectionChanged
        If sender.SelectedItem Is Nothing Then
            SiteOptionalFieldsItemsControl.ItemsSource = Nothing
        Else
            SiteOptionalFieldsItemsControl.ItemsSource = SiteOptionalFields
        End If
    End Sub

    ''' <summary>
    ''' When the user leaves an autocomplete box after picking an item, the chosen item is copied
    ''' into SearchText so the text shows the selection; nothing happens unless the box's
    ''' DataContext is an optional-field view model.
    ''' </summary>
    Private Sub OptionalFieldTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim SelectedTextBox As RadAutoCompleteBox = TryCast(e.Source, RadAutoCompleteBox)

        If SelectedTextBox IsNot Nothing Then
            Dim ValueItem As BulkUpdateOptionalFieldViewModel = TryCast(DirectCast(e.Source, RadAutoCompleteBox).DataContext,
                                                                        BulkUpdateOptionalFieldViewModel)

            If ValueItem IsNot Nothing Then
                If SelectedTextBox.SelectedItem IsNot Nothing Then
                    SelectedTextBox.SetValue(RadAutoCompleteBox.SearchTextProperty, SelectedTextBox.GetValue(RadAutoCompleteBox.SelectedItemProperty))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same handling as OptionalFieldTextBox_LostFocus, for the rows of the site optional-field
    ''' list.
    ''' </summary>
    Private Sub SiteOptionalFieldTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim SelectedTextBox As RadAutoCompleteBox = TryCast(e.Source, RadAutoCompleteBox)

        If SelectedTextBox IsNot Nothing Then
            Dim ValueItem As BulkUpdateOptionalFieldViewModel = TryCast(DirectCast(e.Source, RadAutoCompleteBox).DataContext,
                                                                        BulkUpdateOptionalFieldViewModel)

            If ValueItem IsNot Nothing Then
                If SelectedTextBox.SelectedItem IsNot Nothing Then
                    SelectedTextBox.SetValue(RadAutoCompleteBox.SearchTextProperty, SelectedTextBox.GetValue(RadAutoCompleteBox.SelectedItemProperty))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps _people in step with the principal's People list. Removed wrappers are matched by
    ''' reference to the person and disposed so they stop listening. Only Add and Remove are
    ''' handled.
    ''' </summary>
    Private Sub PersonCollectionChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        If sender Is CType(Thread.CurrentPrincipal, ValvivioPrincipal).People Then
            Select Case e.Action
                Case Specialized.NotifyCollectionChangedAction.Add
                    For Each newPersonItem In e.NewItems
                        Me._people.Add(New PersonVM(CType(newPersonItem, Person), Me))
                    Next

                Case Specialized.NotifyCollectionChangedAction.Remove
                    For Each removePersonItem In e.OldItems
                        Dim removedPerson As Person = CType(removePersonItem, Person)
                        Dim vm = Me._people.FirstOrDefault(Function(p) p.Person Is removedPerson)
                        If vm IsNot Nothing Then
                            Me._people.Remove(vm)
                            vm.Dispose()
                        End If
                    Next
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Raised by the page's bindable properties and by the header handlers when a select-all state
    ''' changes.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

End Class
