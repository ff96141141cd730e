Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.ResourceTools

''' <summary>
''' The event settings of a site: the list of settings, and for the selected one its devices and
''' transactions, actions, escalations, view filters, logging filter and response instruction.
''' SearchDisplayed is raised while only the list shows, DetailsDisplayed once a setting is open,
''' so that MainWindow offers saving only then.
''' </summary>
Public Class TransactionSetup
    Implements IAuroraSetupControl

    Public Event SearchDisplayed()
    Public Event DetailsDisplayed()

    Private _pageManager As AuroraSetupPageManager

    Public Sub New()
        ' The page manager is created before InitializeComponent so that it already exists if a
        ' handler wired in the markup, such as SitesListing_SelectionChanged, runs while the
        ' markup loads.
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
            ' Gives Nothing until Initialize has set a SiteViewModel as DataContext, so every
            ' caller checks for Nothing first.
            Dim viewModel = TryCast(DataContext, SiteViewModel)
            If viewModel Is Nothing Then Return Nothing
            Return viewModel.Site
        End Get
    End Property

    Private ReadOnly Property CurrentSettings As TransactionSettings
        Get
            ' Nothing when no setting is selected, which ShowSelection treats as the list-only
            ' view.
            Return TryCast(TransactionSettingsListBox.SelectedItem, TransactionSettings)
        End Get
    End Property

    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        DataContext = New SiteViewModel(site)
        ' The DataContext is set first so that the site listing's selection matches the view
        ' model's site.
        SitesListing.SelectedItem = site
    End Sub

    Private Sub TransactionSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The handler stays attached until a navigation is allowed, so every attempt to leave goes
        ' through NavigationService_Navigating.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        ShowSelection()
    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' Leaving needs both a reachable database and ConfirmExit; if the database cannot connect,
        ' navigation is cancelled even with nothing changed.
        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The Using block restores the cursor when the page manager returns, even if it throws.
        Using New WaitCursor
            _pageManager.SitesListing_SelectionChanged(sender, e)
        End Using
    End Sub

    ''' <summary>
    ''' Leaving a changed setting asks first; refusing keeps the changed one selected.
    ''' </summary>
    Private Sub TransactionSettingsListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TransactionSettingsListBox.SelectionChanged
        ' SelectionChanged bubbles up from the nested list boxes (escalations, view filters), so
        ' only this list box's own changes are handled.
        If Not Equals(e.OriginalSource, TransactionSettingsListBox) Then Return
        ' RemovedItems is empty on the first selection, so previous is Nothing and the view simply
        ' updates.
        Dim previous = TryCast(e.RemovedItems.Cast(Of Object).FirstOrDefault, TransactionSettings)
        If previous IsNot Nothing AndAlso previous.WasModified AndAlso Not ConfirmLeaving(previous.Name, previous.WasModified, Function() SaveSettings(previous), AddressOf previous.RejectChanges) Then
            ' Putting the old setting back raises this handler again, now with the new item as the
            ' removed one, so ShowSelection still runs once it passes.
            TransactionSettingsListBox.SelectedItem = previous
            Return
        End If
        ShowSelection()
    End Sub

    ''' <summary>
    ''' The view filter page lists the priorities, sounds and time zones of the page's site.
    ''' </summary>
    Private Sub ShowSelection()
        ' The site is passed even when no setting is open, so the filter page is ready before a
        ' setting is chosen.
        ViewFilterSetupControl.Site = CurrentSite
        If CurrentSettings Is Nothing Then
            DetailsPanel.Visibility = Visibility.Collapsed
            RaiseEvent SearchDisplayed()
        Else
            DetailsPanel.Visibility = Visibility.Visible
            RaiseEvent DetailsDisplayed()
        End If
    End Sub

    Private Sub AddSettingsButton_Click(sender As Object, e As RoutedEventArgs) Handles AddSettingsButton.Click
        If CurrentSite Is Nothing Then Return
        ' Selecting the created setting raises SelectionChanged, which opens its details through
        ' ShowSelection.
        TransactionSettingsListBox.SelectedItem = CurrentSite.TransactionSettings.Create()
    End Sub

    ''' <summary>
    ''' Deleting a setting removes it from the database at once, after the user confirms.
    ''' </summary>
    Private Sub DeleteSettingsButton_Click(sender As Object, e As RoutedEventArgs) Handles DeleteSettingsButton.Click
        Dim selected = CurrentSettings
        If selected Is Nothing Then Return
        If HelperFunctions.ConfirmDeleteType(selected.Name, CStr(GetResource("EventSetup", Nothing))) Then
            Try
                Using New WaitCursor
                    ' A setting never saved has nothing in the database, so dropping its changes
                    ' is enough; an existing one is deleted there.
                    If selected.IsNew Then
                        selected.RejectChanges()
                    Else
                        selected.Delete()
                    End If
                End Using
                ' Found by reference: the deleted setting's row is gone, so it can no longer be compared.
                Dim index = CurrentSite.TransactionSettings.Cast(Of Object).ToList.FindIndex(Function(x) x Is selected)
                ' FindIndex gives -1 when the setting is no longer in the collection, so nothing
                ' is removed then.
                If index >= 0 Then CurrentSite.TransactionSettings.RemoveAt(index)
            Catch ex As Security.SecurityException
                ' A permission error skips the removal, so the setting stays in the list.
                MessageBox.Show(String.Format(CStr(GetResource("NoPermissionToEdit", Nothing)), selected.Name), CStr(GetResource("EventSetup", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
            ' Runs after both outcomes, so the view shows the list alone if no setting remains
            ' selected.
            ShowSelection()
        End If
    End Sub

    Private Sub AddEscalationButton_Click(sender As Object, e As RoutedEventArgs) Handles AddEscalationButton.Click
        If CurrentSettings Is Nothing Then Return
        EscalationsListBox.SelectedItem = CurrentSettings.Escalations.Create()
    End Sub

    Private Sub DeleteEscalationButton_Click(sender As Object, e As RoutedEventArgs) Handles DeleteEscalationButton.Click
        Dim selected = TryCast(EscalationsListBox.SelectedItem, Escalation)
        If CurrentSettings Is Nothing OrElse selected Is Nothing Then Return
        If HelperFunctions.ConfirmDeleteType(selected.ToString, CStr(GetResource("EventSetup", Nothing))) Then
            ' This only removes the escalation from the open setting's collection; nothing is
            ' written to the database here.
            CurrentSettings.Escalations.Remove(selected)
        End If
    End Sub

    Private Sub AddViewFilterButton_Click(sender As Object, e As RoutedEventArgs) Handles AddViewFilterButton.Click
        If CurrentSettings Is Nothing Then Return
        ViewFiltersListBox.SelectedItem = CurrentSettings.ViewFilters.Create()
    End Sub

    Private Sub DeleteViewFilterButton_Click(sender As Object, e As RoutedEventArgs) Handles DeleteViewFilterButton.Click
        Dim selected = TryCast(ViewFiltersListBox.SelectedItem, ViewFilter)
        If CurrentSettings Is Nothing OrElse selected Is Nothing Then Return
        If HelperFunctions.ConfirmDeleteType(selected.ToString, CStr(GetResource("EventSetup", Nothing))) Then
            CurrentSettings.ViewFilters.Remove(selected)
        End If
    End Sub

    Private Function SaveSettings(ByVal settings As TransactionSettings) As Boolean
        ' SaveWithMessages gets the name for its messages, the save call and a refresh that takes
        ' the keep-changes flag.
        Return SaveWithMessages(settings.Name, AddressOf settings.Save, Sub(keepChanges) settings.Refresh(keepChanges))
    End Function

    ''' <summary>
    ''' Saves the open setting with its children.
    ''' </summary>
    Public Function Save() As Boolean
        If CurrentSettings Is Nothing Then Return False
        Dim result = SaveSettings(CurrentSettings)
        ' The device and transaction assignments are reloaded whether or not the save succeeded.
        AssignDevicesAndTransactionsSetup.Refresh()
        Return result
    End Function

    Public Sub Refresh()
        If CurrentSite Is Nothing Then Return
        ' False is passed as the same keep-changes flag that SaveSettings hands to Refresh.
        CurrentSite.TransactionSettings.Refresh(False)
        AssignDevicesAndTransactionsSetup.Refresh()
    End Sub

    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        ' With the page not loaded or no setting open there is nothing unsaved, so leaving is
        ' always allowed.
        If Not IsLoaded OrElse CurrentSettings Is Nothing Then Return True
        ' Passes Save rather than SaveSettings so that a confirmed save also reloads the device
        ' assignments.
        Return ConfirmLeaving(CurrentSettings.Name, CurrentSettings.WasModified, AddressOf Save, AddressOf CurrentSettings.RejectChanges)
    End Function

End Class
