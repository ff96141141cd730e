' Shows the current principal's people, narrowed by search criteria, and lets the user add, delete
' and open them. Each criteria change restarts a one-shot 400 ms timer. When the timer elapses,
' the UI thread fetches a lookup table for the criteria and refreshes the view. The view's filter
' keeps a person only when the person's ID is a key in that table. Opening a person, from the
' people list or the credentials list, reuses the single page given to the constructor: its
' DataContext and paging source are set just before navigating. A flag makes the people list skip
' one double click after the credentials list has handled one.
Imports System.ComponentModel
Imports System.Timers
Imports System.Threading
Imports System.Windows.Threading
Imports System.Security
Imports System.Windows.Input
Imports System.DirectoryServices
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Valvivio.DAL
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools

Partial Public Class PersonSearch
    Inherits Page
    ''' <summary>
    ''' Shared, so one command instance serves every PersonSearch page and markup can refer to it as
    ''' a static member.
    ''' </summary>
    Public Shared RemovePersonCommand As RoutedCommand = New RoutedCommand()

    Public Property AddPersonCommand As Commands.RelayCommand
    Private _personPage As Page

    ''' <summary>
    ''' personPage is shared by the add and open actions; each sets its DataContext just before
    ''' navigating.
    ''' </summary>
    Sub New(ByVal personPage As Page)
        Me.InitializeComponent()
        _personPage = personPage
        ' The "+" button binds AddPersonCommand on the page, and the sort reads the page's criteria.
        AddPersonCommand = New Commands.RelayCommand(Sub(parameter) AddPerson())
        Me.DataContext = Me
        ' FindResource returns this same criteria instance each time, so PrepareLookupTable,
        ' PersistentDataChanged and ClearSearchButton_Click all work on the object being watched
        ' here.
        _pageSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
        ' A criterion typed or chosen refreshes the list once the changes pause.
        AddHandler _pageSearchCriteria.PropertyChanged, AddressOf FilterPropertyChanged
        ' The list shows the principal's people that PersonFilter finds in the lookup table, so the
        ' table is filled before the filter first runs.
        PrepareLookupTable()
        Dim peopleCVS As CollectionViewSource = CType(Me.FindResource("FilteredPeopleCVS"), CollectionViewSource)
        peopleCVS.Source = CType(Thread.CurrentPrincipal, ValvivioPrincipal).People
        ' The filter is set on the view after Source, so it applies to the principal's People
        ' list.
        peopleCVS.View.Filter = AddressOf PersonFilter
    End Sub

    Private _peopleInGrid As ObservableCollection(Of Guid)
    Private _sortByOptions As Dictionary(Of String, String)
    Private _sortDirectionOptions As Dictionary(Of String, String)
    ''' <summary>
    ''' Set by CredentialsGrid_MouseDoubleClick and cleared by the next PeopleGrid_MouseDoubleClick,
    ''' which then does nothing else.
    ''' </summary>
    Private _fromCredentialsGrid As Boolean ' if the user double clicks on the credential grid.

    ''' <summary>
    ''' Checks the connection before creating anything. A new person from People.Create becomes the
    ''' shared page's DataContext. If People is Nothing, nothing happens.
    ''' </summary>
    Private Sub AddPerson()
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Try
            If CType(Thread.CurrentPrincipal, ValvivioPrincipal).People IsNot Nothing Then
                _personPage.DataContext = CType(Thread.CurrentPrincipal, ValvivioPrincipal).People.Create()
                NavigationService.Navigate(_personPage)
            End If

        Catch ex As SecurityException
            Dim msg As String = CStr(LocalizationExtension.GetResource("People", Nothing))
            Dim txt As String = String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), msg)
            MessageBox.Show(txt, msg, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The person is the DataContext of the button that raised the command, so the command must
    ''' come from a button bound to a Person. Any other source fails the cast and reaches the
    ''' general handler below, which shows the exception message.
    ''' </summary>
    Private Sub RemovePerson_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim msg As String = CStr(LocalizationExtension.GetResource("People", Nothing))
        Try
            Dim selectedPerson As Person = CType(CType(e.OriginalSource, Button).DataContext, Person)
            If selectedPerson IsNot Nothing Then
                ' The default result is No, so pressing Enter on the prompt keeps the person.
                If MessageBox.Show(String.Format(LocalizationExtension.GetResource("ConfirmPersonDeletion", Nothing), selectedPerson.Name), msg, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    CType(Thread.CurrentPrincipal, ValvivioPrincipal).People.Delete(selectedPerson)
                End If
            End If
        Catch ex As SecurityException
            Dim txt As String = String.Format(LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), msg)
            MessageBox.Show(txt, msg, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ex.Message, msg, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Controls bound to the command are disabled in WPF unless the principal has the
    ''' "Delete-People" role.
    ''' </summary>
    Private Sub RemovePerson_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Delete-People") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    ''' <summary>
    ''' sender must be a ListBox. Once focus leaves, SelectedItem reads Nothing until the user
    ''' selects again.
    ''' </summary>
    Private Sub DeselectItemWhenLostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(sender, ListBox).SelectedItem = Nothing
    End Sub

    ''' <summary>
    ''' Opens the person who owns the double-clicked credential, with that credential preselected.
    ''' PeopleGrid.Items is passed as the paging source, which is the list as currently filtered and
    ''' sorted.
    ''' </summary>
    Private Sub CredentialsGrid_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Using New WaitCursor()
            Dim cred As Credential = CType(CType(sender, ListBox).SelectedItem, Credential)
            If cred IsNot Nothing Then
                Dim credPerson As Person = cred.Person
                ' Without this flag, the next PeopleGrid_MouseDoubleClick would open the grid's
                ' selected person instead of just clearing the flag.
                _fromCredentialsGrid = True
                _personPage.DataContext = credPerson
                CType(_personPage, PersonPage).SelectedCredential = cred
                CType(_personPage, PersonPage).SetPagingSource(PeopleGrid.Items)
                NavigationService.Navigate(_personPage)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' When the flag is clear, opens the selected row's person with the same paging source. With no
    ''' selection, nothing happens.
    ''' </summary>
    Private Sub PeopleGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Using New WaitCursor()
            If _fromCredentialsGrid Then
                _fromCredentialsGrid = False
            Else
                If PeopleGrid.SelectedItem IsNot Nothing Then
                    CType(_personPage, PersonPage).SetPagingSource(PeopleGrid.Items)
                    _personPage.DataContext = CType(PeopleGrid.SelectedItem, Person)
                    NavigationService.Navigate(_personPage)
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Re-reads the Add button's visibility from its binding and rebuilds the list. It then
    ''' refreshes both person-type views so the role check in PersonType_Filter runs again.
    ''' </summary>
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        AddPersonButton.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()

        RefreshFilter()

        CollectionViewSource.GetDefaultView(PersonTypeFilterComboBox.ItemsSource).Refresh()
        CType(sender.FindResource("FilteredPersonTypeCVS"), CollectionViewSource).View.Refresh()

        ' The custom ID fields appear only when settings exist and the identifier is enabled. The
        ' label then shows the identifier's Name.
        If ApplicationSettings.AppSettings Is Nothing = False AndAlso CType(ApplicationSettings.AppSettings.CustomPersonIdentifier, CustomUniqueIdentifier).IsEnabled Then
            CustomPersonIDLabel.Content = CType(ApplicationSettings.AppSettings.CustomPersonIdentifier, CustomUniqueIdentifier).Name
            CustomPersonIDFields.Visibility = Visibility.Visible
        Else
            CustomPersonIDFields.Visibility = Visibility.Collapsed
        End If

        NameFilterText.Focus()

    End Sub

    ''' <summary>
    ''' Holds the rows that match the criteria. PersonFilter uses Rows.Find, which needs a primary
    ''' key, so the table must key its rows by person ID.
    ''' </summary>
    Private foundItems As DataTable
    Private Sub PrepareLookupTable()

        ' The old rows are cleared first. If the criteria resource cannot be found, the table
        ' stays empty and the filter hides everyone.
        If foundItems Is Nothing = False Then foundItems.Clear()

        Dim searchCriteria As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
        If searchCriteria Is Nothing = False Then
            With CType(Thread.CurrentPrincipal, ValvivioPrincipal)
                foundItems = .People.GetFilteredPeopleTable(searchCriteria)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Exits while PeopleGrid is still Nothing. The table must be rebuilt before the view
    ''' refreshes, or PersonFilter would test the new criteria against old rows.
    ''' </summary>
    Private Sub RefreshFilter()
        If PeopleGrid Is Nothing Then Exit Sub
        Using New WaitCursor()
            PrepareLookupTable()
            If PeopleGrid.ItemsSource Is Nothing = False Then
                CollectionViewSource.GetDefaultView(PeopleGrid.ItemsSource).Refresh()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Exists only while a delayed refresh is pending. WaitTimerElapsed sets it back to Nothing.
    ''' </summary>
    Protected WithEvents waitTimer As System.Timers.Timer

    ''' <summary>
    ''' Debounces criteria changes. For example, keystrokes at 0, 150 and 300 ms each stop and
    ''' restart the same timer, so one refresh happens at about 700 ms rather than three.
    ''' </summary>
    Private Sub FilterPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If waitTimer Is Nothing Then
            waitTimer = New System.Timers.Timer(400)
            AddHandler waitTimer.Elapsed, AddressOf Me.WaitTimerElapsed
            ' Between BeginInit and EndInit, Enabled takes effect only at EndInit, after AutoReset
            ' is False. The timer therefore fires once.
            waitTimer.BeginInit()
            waitTimer.AutoReset = False
            waitTimer.Enabled = True
            waitTimer.EndInit()
        Else
            waitTimer.[Stop]()
            waitTimer.Start()
        End If
    End Sub

    Private Sub WaitTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Disposes the timer and clears the field, so the next change creates a fresh timer.
        ' Elapsed runs on a thread-pool thread, so the release and the refresh are marshalled to the UI thread.
        Me.Dispatcher.BeginInvoke(Sub()
                                      Dim t As System.Timers.Timer = CType(sender, System.Timers.Timer)
                                      ' The timer is torn down only if the field still holds it
                                      ' and it is not running. If a newer change restarted it
                                      ' before this dispatched work ran, it is kept and will fire
                                      ' again. RefreshFilter still runs now in either case.
                                      If waitTimer Is t AndAlso Not t.Enabled Then
                                          waitTimer.[Stop]()
                                          RemoveHandler waitTimer.Elapsed, AddressOf Me.WaitTimerElapsed
                                          waitTimer.Close()
                                          waitTimer.Dispose()
                                          waitTimer = Nothing
                                      End If
                                      RefreshFilter()
                                  End Sub)
    End Sub

    ''' <summary>
    ''' Copies the current site into the criteria's WorkingSite only when CurrentSite changes; other
    ''' properties are ignored.
    ''' </summary>
    Private Sub PersistentDataChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "CurrentSite" Then
            Dim searchCriteria As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
            If searchCriteria Is Nothing = False Then
                searchCriteria.WorkingSite = PersistantData.CurrentSite
            End If
        End If
    End Sub

    ''' <summary>
    ''' Items that are not Person are always hidden. A person with an ID found as a key in
    ''' foundItems is shown. An ID absent from the table, for instance after the criteria changed,
    ''' hides that person on the next view refresh.
    ''' </summary>
    Private Function PersonFilter(ByVal obj As Object) As Boolean
        Dim p As Person = TryCast(obj, Person)
        If p Is Nothing Then Return False
        Dim result As Boolean = foundItems.Rows.Find(p.ID) Is Nothing = False
        Return result

    End Function

    ''' <summary>
    ''' Used only by SortBy_SelectionChanged.
    ''' </summary>
    Private dir As System.ComponentModel.ListSortDirection
    Private _pageSearchCriteria As PersonSearchCriteria

    ''' <summary>
    ''' Sorts on the single property named by SortOn, replacing any earlier sort. Only a
    ''' SortDirection of "DESC" gives descending. Any other value, including Nothing, gives
    ''' ascending.
    ''' </summary>
    Private Sub SortBy_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If PeopleGrid Is Nothing Then Return
        dir = System.ComponentModel.ListSortDirection.Ascending
        If _pageSearchCriteria Is Nothing = False Then
            If _pageSearchCriteria.SortDirection = "DESC" Then
                dir = System.ComponentModel.ListSortDirection.Descending
            End If
        End If
        Dim view As ICollectionView = CollectionViewSource.GetDefaultView(PeopleGrid.ItemsSource)
        If view Is Nothing = False AndAlso _pageSearchCriteria Is Nothing = False Then
            view.SortDescriptions.Clear()
            view.SortDescriptions.Add(New SortDescription(_pageSearchCriteria.SortOn, dir))
        End If

        ' The previous override cursor is saved and put back after the refresh, so an outer wait
        ' cursor is not lost.
        Dim oldCursor As System.Windows.Input.Cursor = System.Windows.Input.Mouse.OverrideCursor
        System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait
        If view Is Nothing = False Then view.Refresh()
        System.Windows.Input.Mouse.OverrideCursor = oldCursor
    End Sub

    ''' <summary>
    ''' Reloads People first, passing False, so that the rebuilt lookup table and filter see current
    ''' data.
    ''' </summary>
    Public Sub Refresh()
        CType(Thread.CurrentPrincipal, ValvivioPrincipal).People.Refresh(False)
        RefreshFilter()
    End Sub

    ''' <summary>
    ''' Resets every criterion. Visitors-only users get AnyVisitorPersonType set back to True, so
    ''' clearing never widens them to other person types.
    ''' </summary>
    Private Sub ClearSearchButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ClearSearchButton.Click
        Dim searchCriteria As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
        If searchCriteria Is Nothing = False Then
            searchCriteria.Name = Nothing
            searchCriteria.CardNumber = Nothing
            searchCriteria.PINNumber = Nothing
            searchCriteria.AnyActiveType = Nothing
            searchCriteria.GroupName = Nothing
            searchCriteria.OptionalField = Nothing
            searchCriteria.TodaysVisitsOnly = False
            searchCriteria.SiteName = Nothing
            searchCriteria.AnyEmployeePersonType = False
            searchCriteria.ExpiryStartDate = Nothing
            searchCriteria.ExpiryEndDate = Nothing
            If CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("ViewVisitorsOnly") Then
                searchCriteria.AnyVisitorPersonType = True
            Else
                searchCriteria.AnyVisitorPersonType = False
            End If
            ' Clears the combo box's selection, which is not reset through the criteria object.
            VisitStatusFilterComboBox.SelectedIndex = -1
        End If
    End Sub

    Private Sub PersonType_Filter(ByVal sender As Object, ByVal e As FilterEventArgs)
        Dim tp As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        ' With a visitors-only role, non-visitor types are hidden. If the principal is not a
        ' ValvivioPrincipal, all types are accepted.
        If tp IsNot Nothing AndAlso tp.IsInRole("ViewVisitorsOnly") AndAlso CType(e.Item, PersonType).IsVisitor = False Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If
    End Sub

End Class
