' Backs a page for editing the groups of a site and listing the people in the selected group.
' Initialize puts a SiteViewModel in DataContext. Selecting a group fills the shared
' SearchCriteria resource, rebuilds the foundItems lookup table and refreshes PeopleGrid's view.
' PersonFilter then shows only people whose ID is in that table. It also hands the group to the
' GroupDetails control by toggling its property. ConfirmExit and Save handle unsaved changes to
' groups and group access levels, and the Navigating handler calls ConfirmExit before the page is
' left.
Imports System.Data
Imports System.Threading
Imports Valvivio.DAL.DbExtensions
Imports Microsoft.VisualBasic.CompilerServices
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Valvivio.ResourceTools

Partial Public Class GroupSetup
    Inherits Page
    Implements IAuroraSetupControl

#Region "Variable Declarations"
    ''' <summary>
    ''' Lookup table of the people who match the current criteria, searched by ID in PersonFilter.
    ''' Rows.Find needs a primary key, so any table that replaces this one must also have one.
    ''' </summary>
    Private foundItems As New DataTable

    Private _pageManager As AuroraSetupPageManager

    Public ReadOnly Property PageManager() As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property
#End Region

#Region "Initialization Methods"
    ''' <summary>
    ''' The empty table gets its ID key here, so until a lookup is built PersonFilter hides every
    ''' person.
    ''' </summary>
    Sub New()
        _pageManager = New AuroraSetupPageManager
        _pageManager.Owner = Me
        Me.InitializeComponent()

        Dim col As DataColumn = Me.foundItems.Columns.Add("ID", GetType(Guid))
        Me.foundItems.PrimaryKey = {col}
        ' Add the filter to the people view.
        Dim view As System.ComponentModel.ICollectionView = CollectionViewSource.GetDefaultView(Me.PeopleGrid.ItemsSource)
        ' If the grid has no ItemsSource yet, there is no default view and no filter is attached.
        If view IsNot Nothing Then
            view.Filter = AddressOf Me.PersonFilter
        End If

        ' Keeps the search criteria's working site in step with the application-wide current site.
        AddHandler PersistantData.PropertyChanged, AddressOf PersistentDataChanged
    End Sub

    Private Sub GroupSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Role-based bindings are re-evaluated on every load, because permissions may differ since
        ' the page was last shown.
        UpdatePermissionBindings()

        ' Added on each Loaded and removed in NavigationService_Navigating only once leaving is
        ' allowed.
        AddHandler NavigationService.Navigating, AddressOf Me.NavigationService_Navigating

        Using wait = New WaitCursor
            ' Rebuilds the people filter only when a group is already selected, for example when
            ' returning to the page.
            If GroupSetupGrid.SelectedItem IsNot Nothing Then
                RefreshFilter()
            End If
        End Using

        GroupSetupGrid.Focus()
    End Sub
#End Region

#Region "Event Methods"
    ''' <summary>
    ''' Forces the section's Visibility, each row's IsEnabled and the intrusion column's IsVisible
    ''' to be read again from their bindings. ContainerFromItem gives Nothing for rows that have not
    ''' been generated, and those rows are skipped.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        Me.GroupSetupSection.GetBindingExpression(VisibilityProperty).UpdateTarget()
        Dim items = TryCast(Me.GroupSetupGrid.ItemsSource, IEnumerable)
        If items IsNot Nothing Then
            For Each item In items
                Dim row = TryCast(Me.GroupSetupGrid.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If


        Me.IntrusionUserComboBoxColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
    End Sub

    Private Sub GroupGrid_SelectionChanged(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs)
        Using wait As New WaitCursor
            If CType(sender, Telerik.Windows.Controls.RadGridView).SelectedItem IsNot Nothing Then
                Dim g As Group = CType(TryCast(sender, RadGridView).SelectedItem, Group)

                If g IsNot Nothing Then
                    Me.DisplayPeopleInSelectedGroup(g)
                    ' GroupDetails reads the group from its host's GroupViewModel and reloads the
                    ' access levels on every change of GroupAccessLevelsLoaded.
                    Me.GroupDetailsHost.DataContext = New GroupViewModel(g)
                    Me.SelectedGroupDetails.GroupAccessLevelsLoaded = Not Me.SelectedGroupDetails.GroupAccessLevelsLoaded
                End If
            End If
        End Using
    End Sub
#End Region

#Region "Database Methods"
    'This method will check the user has made changes and if so, ask if those changes should be saved before exiting.
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        ' True lets the caller proceed. It stays True when nothing was modified.
        Dim RetVal As Boolean = True
        'We need to save any changes if a user clicks to another menu and then prompt them for saving changes
        Dim SiteVM As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)

        ' The three WasModified checks use Or, not OrElse, so all three are evaluated.
        If SiteVM IsNot Nothing AndAlso SiteVM.Site.DoorGroupAccessLevels IsNot Nothing AndAlso _
           (SiteVM.Site.Groups.WasModified Or _
            SiteVM.Site.DoorGroupAccessLevels.WasModified Or _
            SiteVM.Site.ElevatorGroupAccessLevels.WasModified) Then

            Dim Result As MessageBoxResult = MessageBox.Show(CStr(LocalizationExtension.GetResource("SaveChangesQuestion")), CStr(LocalizationExtension.GetResource("ConfirmExit")), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
            ' Yes allows the exit only if Save succeeds. No discards the changes in all three
            ' collections and allows it. Cancel, or closing the box, returns False and keeps the
            ' page.
            Select Case Result
                Case MessageBoxResult.Yes
                    Using New WaitCursor
                        RetVal = Me.Save
                    End Using
                Case MessageBoxResult.No
                    Using New WaitCursor
                        SiteVM.Site.Groups.RejectChanges()
                        SiteVM.Site.DoorGroupAccessLevels.RejectChanges()
                        SiteVM.Site.ElevatorGroupAccessLevels.RejectChanges()
                    End Using
                Case Else
                    RetVal = False
            End Select
        End If

        Return RetVal
    End Function

    Public Function Save() As Boolean
        Using wait As New WaitCursor
            Dim RetVal As Boolean = False

            If Not DatabaseState.CanConnect Then   'Check the database connection
                MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionSaveFail")), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
                Return RetVal
            End If

            ' The save is refused only when the user has neither role. A user with only
            ' Edit-GroupAccessLevels gets past this check, but Groups.Save is skipped below.
            If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Groups") AndAlso Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-GroupAccessLevels") Then
                'if the user doesn't have permission to edit groups.
                Dim str As String = String.Format("{0} - {1}", LocalizationExtension.GetResource("Groups"), LocalizationExtension.GetResource("GroupAccessLevels"))
                Dim caption As String
                caption = str
                Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), caption)
                MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
                Return RetVal
            End If

            Dim SiteVM As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
            If SiteVM IsNot Nothing Then
                Try
                    If CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Groups") Then
                        SiteVM.Site.Groups.Save()
                    End If
                    ' Reached whenever no exception occurs, including when the Edit-Groups role
                    ' check skipped the save.
                    RetVal = True
                Catch ex As System.Security.SecurityException
                    Dim caption As String = CStr(LocalizationExtension.GetResource("Group"))
                    Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), caption)
                    MessageBox.Show(ex.Message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ValvivioDatabaseConnectionLostException
                    MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionSaveFail")), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ce As ValvivioConcurrencyException
                    Dim messageBoxText, caption As String
                    caption = CStr(LocalizationExtension.GetResource("ConcurrencyExceptionTitle"))
                    messageBoxText = CStr(LocalizationExtension.GetResource("ConcurrencyExceptionMessage"))

                    ' With No, the groups are refreshed with False and the save reports failure.
                    ' With Yes, they are refreshed with True and Save runs again. A further
                    ' conflict repeats this prompt, and the result of the retry is returned.
                    If MessageBox.Show(messageBoxText, caption, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                        SiteVM.Site.Groups.Refresh(False)
                    Else
                        SiteVM.Site.Groups.Refresh(True)
                        RetVal = Me.Save()
                    End If
                Catch ex As Exception
                    Dim message As String = CStr(LocalizationExtension.GetResource("SaveError"))
                    ' The log entry is "Save Error", a newline, the exception text, a newline,
                    ' then the stack trace.
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", System.Environment.NewLine, ex.ToString, ex.StackTrace))
                    MessageBox.Show(message, CStr(LocalizationExtension.GetResource("Group")), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If

            Return RetVal
        End Using
    End Function

    Public Sub Refresh()
        Dim SiteVM As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If SiteVM IsNot Nothing AndAlso SiteVM.Site.Groups IsNot Nothing Then
            SiteVM.Site.Groups.Refresh(True)
        End If
    End Sub
#End Region

#Region "Group People Filter Methods"
    ''' <summary>
    ''' The previous criteria are cleared and PersonType is set to Nothing, so the group is the only
    ''' criterion. RefreshFilter then rebuilds the lookup table and re-runs the view filter.
    ''' </summary>
    Private Sub DisplayPeopleInSelectedGroup(ByVal g As Group)
        If Me.PeopleGrid IsNot Nothing Then
            Dim SC As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
            SC.ClearSearchCriteria()
            If SC IsNot Nothing Then
                SC.Group = g

                SC.PersonType = Nothing
                Me.RefreshFilter()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces foundItems with the people table filtered by the shared SearchCriteria. If the
    ''' resource is not a PersonSearchCriteria, the table is only cleared, so the grid shows no one.
    ''' </summary>
    Private Sub PrepareLookupTable()
        'Clear the lookup table
        If Me.foundItems IsNot Nothing Then
            Me.foundItems.Clear()
        End If

        Dim SC As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)

        If SC IsNot Nothing Then
            Me.foundItems = (CType(Thread.CurrentPrincipal, ValvivioPrincipal).People.GetFilteredPeopleTable(SC))
        End If
    End Sub

    ''' <summary>
    ''' Filter predicate of the people view. Items that are not Person objects are hidden. For
    ''' example, if the lookup holds the IDs of people A and B, then A and B are shown and person C
    ''' returns False.
    ''' </summary>
    Private Function PersonFilter(ByVal obj As Object) As Boolean
        'Run a quick lookup to see if record is in the list
        Dim p As Person = TryCast(obj, Person)
        If p Is Nothing Then
            Return False
        End If

        If Me.foundItems.Rows.Find(p.ID) IsNot Nothing Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The lookup must be rebuilt before Refresh, because Refresh runs PersonFilter again over
    ''' every item.
    ''' </summary>
    Private Sub RefreshFilter()
        If Me.PeopleGrid Is Nothing Then
            Exit Sub
        End If

        Using New WaitCursor
            'Build the lookup table
            Me.PrepareLookupTable()

            'Then pass it onto the view.
            If (Me.PeopleGrid.ItemsSource IsNot Nothing) Then
                CollectionViewSource.GetDefaultView(Me.PeopleGrid.ItemsSource).Refresh()
            End If
        End Using
    End Sub

    Private Sub PersistentDataChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Other property changes on PersistantData are ignored.
        If e.PropertyName = "CurrentSite" Then
            Dim SC As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
            If SC IsNot Nothing Then
                SC.WorkingSite = PersistantData.CurrentSite
            End If
        End If

    End Sub

#End Region

#Region "Helper Methods"
    ''' <summary>
    ''' Clears the ListBox's selection when it loses focus. The sender must be a ListBox, or the
    ''' cast throws.
    ''' </summary>
    Private Sub DeselectItemWhenLostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim LB As ListBox = CType(sender, ListBox)
        LB.SelectedItem = Nothing
    End Sub
#End Region

#Region "IAuroraSetupControl"
    ''' <summary>
    ''' Setting SitesListing.SelectedItem can raise SitesListing_SelectionChanged, which clears the
    ''' people lookup.
    ''' </summary>
    Friend Sub Initialize(ByVal site As Site) Implements IAuroraSetupControl.Initialize
        Me.DataContext = New SiteViewModel(site)
        Me.SitesListing.SelectedItem = site
    End Sub
#End Region

#Region "Window Events"
    Protected Friend Sub SitesListing_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Using wait As New WaitCursor
            ' After the page manager handles the site change, the lookup is emptied and the view
            ' refreshed, so no people are listed until a group is chosen.
            _pageManager.SitesListing_SelectionChanged(sender, e)
            If foundItems IsNot Nothing Then
                foundItems.Clear()
            End If

            If PeopleGrid.ItemsSource IsNot Nothing Then
                CollectionViewSource.GetDefaultView(Me.PeopleGrid.ItemsSource).Refresh()
            End If
        End Using
    End Sub
#End Region

#Region "Form State Change Events"
    ''' <summary>
    ''' Leaving is allowed only when the database is reachable and ConfirmExit agrees. A lost
    ''' connection cancels navigation without any prompt. Once leaving is allowed the handler is
    ''' removed, and the next Loaded adds it again.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        Dim result As Boolean = DatabaseState.CanConnect
        If result Then result = Me.ConfirmExit
        If result Then
            RemoveHandler NavigationService.Navigating, AddressOf Me.NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

#End Region

End Class
