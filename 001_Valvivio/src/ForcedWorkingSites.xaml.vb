' Lets the current user pick the sites to work in and signs them in to those sites. A selection in
' SiteOptionsList goes through SignInToWorkingSites, either from the save button or a
' double-click, into SignIn. SignIn checks the count against the principal's enrolled sites and
' hands the list to the UserWorkingSitesVM resource, which then has the main window check system
' health. The page and that view model share state through the resource dictionary: the main
' window reference is pushed into the view model, and the view model's change notices are passed
' on as this page's own. CheckUserLoggedIn resets the principal's sites and then rebuilds the
' controls, whose selection mode, sort options and custom identifier fields depend on the
' principal's roles and the application settings.
Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Security
Imports Telerik.Windows.Controls
Imports Valvivio.DAL

Public Class ForcedWorkingSites
    Inherits Page
    Implements INotifyPropertyChanged

#Region "Private Variables"
    ''' <summary>
    ''' Keys are the sort field names compared with the view model's SortOn
    ''' ("CustomUniqueIdentifier", "Name"), and values are the localized labels shown in SortBy. It
    ''' is filled only when the custom site identifier is enabled.
    ''' </summary>
    Private _sortByOptions As New Dictionary(Of String, String)
    ''' <summary>
    ''' Maps "ASC" and "DESC" to localized labels. Assigning by key replaces the labels on each
    ''' rebuild, so the dictionary keeps exactly two entries however often it is refreshed.
    ''' </summary>
    Private _sortDirectionOptions As New Dictionary(Of String, String)
    Private _mainWindowReference As MainWindow
#End Region

#Region "Public Properties"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Setting this also copies the reference into the UserWorkingSitesVM resource, because SignIn
    ''' reaches CheckSystemHealth through the view model's own MainWindowReference.
    ''' </summary>
    Public Property MainWindowReference As MainWindow
        Get
            Return _mainWindowReference
        End Get
        Set(ByVal value As MainWindow)
            _mainWindowReference = value
            ' FindResource throws when the key is not found at all, so TryCast only covers a
            ' resource of another type.
            Dim _workingSitesVM As UserWorkingSitesVM = TryCast(FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
            If _workingSitesVM IsNot Nothing Then
                _workingSitesVM.MainWindowReference = _mainWindowReference
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MainWindowReference"))
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string unless the settings are loaded and the custom identifier is enabled.
    ''' The Loaded handler raises a change for this property so bindings read it again once the page
    ''' is shown.
    ''' </summary>
    Public ReadOnly Property CustomSiteIdentifierText As String
        Get
            Dim identifierText As String = String.Empty
            If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled = True Then
                identifierText = ApplicationSettings.AppSettings.CustomSiteIdentifier.Name
            End If

            Return identifierText
        End Get
    End Property

#End Region

#Region "Constructors"

    Sub New()
        InitializeComponent()

        ' The subscription lasts for the page's lifetime, so view model changes to
        ' WorkingWithAllSitesVisibility keep reaching WorkingSitesVMPropertyChanged.
        Dim _workingSitesVM As UserWorkingSitesVM = TryCast(FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
        If _workingSitesVM IsNot Nothing Then
            AddHandler _workingSitesVM.PropertyChanged, AddressOf Me.WorkingSitesVMPropertyChanged
        End If
    End Sub

#End Region

#Region "Main Page Control Events"
    Private Sub SaveEditWorkingSites_Click(sender As Object, e As RoutedEventArgs)
        SignInToWorkingSites()
    End Sub
#End Region

#Region "ForcedSitesDetail Control"

    Private Sub SignInToWorkingSites()
        ' Copies the selection into a new list, so SignIn works on a snapshot rather than on the
        ' list control's live SelectedItems.
        Dim selectedSites As New List(Of Site)()
        ' Add any items that are selected.
        For Each selectedSite As Site In SiteOptionsList.SelectedItems
            selectedSites.Add(selectedSite)
        Next

        If selectedSites.Count > 0 Then
            ' True asks the view model to go on to the main page after the working sites are set.
            SignIn(selectedSites, True)
        Else
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("MustWorkWitAtLeastOneSite", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("SelectSitesToWorkIn", Nothing)), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Only a double-click on an element bound to a Site signs in, and it signs in with the whole
    ''' current selection, not just the clicked item. Clicks on parts of the list not bound to a
    ''' Site do nothing.
    ''' </summary>
    Private Sub SiteOptionsList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles SiteOptionsList.MouseDoubleClick
        Dim principal As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim item As FrameworkElement = CType(e.OriginalSource, FrameworkElement)
        If TypeOf item.DataContext Is Site Then
            SignInToWorkingSites()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when there is no principal of this type. An empty list shows the
    ''' at-least-one-site warning instead of signing in.
    ''' </summary>
    Friend Sub SignIn(sites As List(Of Site), redirectToMainPage As Boolean)
        Dim principal As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

        If principal IsNot Nothing AndAlso sites IsNot Nothing AndAlso sites.Count > 0 Then
            ' Sign-in goes ahead only when no more sites are chosen than the principal is enrolled
            ' in. For example, with 5 enrolled sites, choosing 4 or all 5 signs in, but choosing 6
            ' shows the limited-sites message instead.
            If sites.Count <= principal.EnrolledSites.Count Then
                Dim workingSitesOptions As UserWorkingSitesVM = CType(FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
                workingSitesOptions.SetWorkingSites(sites, redirectToMainPage)
                ' The health check runs only after the working sites are set, so it sees the new
                ' sites.
                workingSitesOptions.MainWindowReference.CheckSystemHealth()
            Else
                MessageBox.Show(String.Format("{0} {1}", ResourceTools.LocalizationExtension.GetResource("MustWorkWithLimitedSites", Nothing), ResourceTools.LocalizationExtension.GetResource("MustWorkWitAtLeastOneSite", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("SelectSitesToWorkIn", Nothing)), MessageBoxButton.OK, MessageBoxImage.Exclamation) ' this should never occur!
            End If
        ElseIf principal IsNot Nothing AndAlso sites.Count = 0 Then
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("MustWorkWitAtLeastOneSite", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("SelectSitesToWorkIn", Nothing)), MessageBoxButton.OK, MessageBoxImage.Exclamation) ' this shouldn't happen.
        End If
    End Sub

    ''' <summary>
    ''' Wraps one site in a one-element list so the same count check applies. A single site passes
    ''' whenever the principal is enrolled in at least one site.
    ''' </summary>
    Friend Sub SignIn(selectedSite As Site, redirectToMainPage As Boolean)
        If selectedSite IsNot Nothing Then
            SignIn(New List(Of Site)(New Site() {selectedSite}), redirectToMainPage)
        Else
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("MustWorkWitAtLeastOneSite", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("SelectSitesToWorkIn", Nothing)), MessageBoxButton.OK, MessageBoxImage.Exclamation) ' this shouldn't happen.
        End If
    End Sub

    ''' <summary>
    ''' Raises alert if current user is not logged in.
    ''' </summary>
    Public Sub CheckUserLoggedIn()
        Dim workingSitesVM As UserWorkingSitesVM = TryCast(FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)

        Dim currentPrincipal As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim isMasterOrAdministratorPrincipal As Boolean = currentPrincipal IsNot Nothing AndAlso (currentPrincipal.IsInRole("Master") OrElse currentPrincipal.IsInRole("Administrator"))

        ' Users who are neither Master nor Administrator lose their working sites here and must
        ' choose again. Master and Administrator keep theirs, and SetupPageControls then
        ' pre-selects them.
        If currentPrincipal IsNot Nothing AndAlso isMasterOrAdministratorPrincipal = False Then
            currentPrincipal.Sites.Reset(New List(Of Site)())
        End If
        If workingSitesVM IsNot Nothing Then
            workingSitesVM.CheckUserLoggedIn()
        End If

        ' Runs after the reset and the view model check, so selection mode and pre-selection
        ' reflect the sites left on the principal.
        SetupPageControls()
    End Sub

    Private Sub WorkingSitesVMPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' The third argument makes the name match ignore case. A change to this view model
        ' property is reported as a change to WorkingWithAllSitesMenuImageSource, which bindings
        ' on this page observe.
        If String.Compare(e.PropertyName, "WorkingWithAllSitesVisibility", True) = 0 Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WorkingWithAllSitesMenuImageSource"))
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the localized resource object, then rebuilds both option dictionaries so the combo
    ''' boxes show labels in the new language. The current selections are not reset here.
    ''' </summary>
    Public Sub LanguageChanged()
        Dim languageResources As WorkingSitesResources = CType(FindResource("WorkingSitesResources"), WorkingSitesResources)
        If languageResources IsNot Nothing Then
            languageResources.LanguageChanged()
        End If

        If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled = True Then
            _sortByOptions("CustomUniqueIdentifier") = ApplicationSettings.AppSettings.CustomSiteIdentifier.Name
            _sortByOptions("Name") = CStr(ResourceTools.LocalizationExtension.GetResource("Name", Nothing))
            SortBy.ItemsSource = _sortByOptions
        End If

        _sortDirectionOptions("ASC") = CStr(ResourceTools.LocalizationExtension.GetResource("Ascending", Nothing))
        _sortDirectionOptions("DESC") = CStr(ResourceTools.LocalizationExtension.GetResource("Descending", Nothing))
        SortDirection.ItemsSource = _sortDirectionOptions
    End Sub

    Private Sub ForcedWorkingSites_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomSiteIdentifierText"))
    End Sub

    Private Sub SetupPageControls()
        Dim currentPrincipal As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim isMasterOrAdministratorPrincipal As Boolean = currentPrincipal IsNot Nothing AndAlso (currentPrincipal.IsInRole("Master") OrElse currentPrincipal.IsInRole("Administrator"))

        ' Collapses the custom ID filter first and shows it again only when the setting is
        ' enabled, so turning the setting off hides it on the next setup.
        CustomSiteIDLabel.Visibility = Visibility.Collapsed
        CustomSiteIDFilterTextBox.Visibility = Visibility.Collapsed

        If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled = True Then
            CustomSiteIDLabel.Visibility = Visibility.Visible
            CustomSiteIDFilterTextBox.Visibility = Visibility.Visible
        End If

        ' Master and Administrator may select several sites at once. Everyone else, including when
        ' there is no principal, is limited to one.
        If currentPrincipal IsNot Nothing AndAlso isMasterOrAdministratorPrincipal = True Then
            SiteOptionsList.SelectionMode = SelectionMode.Extended
        Else
            SiteOptionsList.SelectionMode = SelectionMode.Single
        End If

        SiteOptionsList.InvalidateArrange()
        SiteOptionsList.InvalidateMeasure()

        'When forcing a site type to refresh
        SiteOptionsList.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()

        Dim visibilityConverter As AddSiteVisibilityConverter = New AddSiteVisibilityConverter()
        ' The converter decides the add button's visibility from the current principal, which is
        ' passed as the converter parameter.
        AddSiteButton.Visibility = CType(visibilityConverter.Convert(True, GetType(Visibility), System.Threading.Thread.CurrentPrincipal, Nothing), Visibility)

        'pre-select sites in site options list that user is working in
        If isMasterOrAdministratorPrincipal = True Then
            'Clear the current selection to avoid duplicates
            SiteOptionsList.SelectedItems.Clear()
        End If

        ' Pre-selects the principal's current sites only when the user is not working with all
        ' sites. Others get no pre-selection, so the Loaded prompt below does not appear for them.
        If isMasterOrAdministratorPrincipal = True AndAlso currentPrincipal IsNot Nothing AndAlso currentPrincipal.Sites.IsWorkingWithAllSites = False Then
            For Each currentSite As Site In currentPrincipal.Sites
                SiteOptionsList.SelectedItems.Add(currentSite)
            Next
        End If

        Dim workingSitesVM As UserWorkingSitesVM = TryCast(FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)

        If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled = True Then
            _sortByOptions("CustomUniqueIdentifier") = ApplicationSettings.AppSettings.CustomSiteIdentifier.Name
            _sortByOptions("Name") = CStr(ResourceTools.LocalizationExtension.GetResource("Name", Nothing))
            SortBy.ItemsSource = _sortByOptions
            ' Assumes the options appear in the order they were added. "Name" picks index 1, and
            ' any other SortOn value picks the custom identifier at index 0.
            SortBy.SelectedIndex = If(workingSitesVM.SortOn = "Name", 1, 0)
            SortBy.Visibility = Visibility.Visible
            SortByPrompt.Visibility = Visibility.Visible
        Else
            SortBy.Visibility = Visibility.Collapsed
            SortByPrompt.Visibility = Visibility.Collapsed
        End If

        _sortDirectionOptions("ASC") = CStr(ResourceTools.LocalizationExtension.GetResource("Ascending", Nothing))
        _sortDirectionOptions("DESC") = CStr(ResourceTools.LocalizationExtension.GetResource("Descending", Nothing))
        SortDirection.ItemsSource = _sortDirectionOptions
        ' "ASC" picks index 0. Any other value, "DESC" included, picks index 1.
        SortDirection.SelectedIndex = If(workingSitesVM.SortDirection = "ASC", 0, 1)
    End Sub
#End Region

#Region "SiteOptionList Control"

    Private Sub SiteOptionsList_Loaded(sender As Object, e As RoutedEventArgs)
        ' Shows an information prompt when sites are already selected as the list loads, which
        ' follows from the pre-selection in SetupPageControls.
        If SiteOptionsList.SelectedItems.Count > 0 Then
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("PreferredSitesPreSelected", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("SelectSitesToWorkIn", Nothing)), MessageBoxButton.OK, MessageBoxImage.Information) ' prompt user that preferred sites are pre-selected in options panel.
        End If
    End Sub
#End Region

#Region "ForcedSitesFilter Control"

    Private Sub AddSiteButton_Click(sender As Object, e As RoutedEventArgs)
        ' The connection check comes first, so a lost database shows its own message before any
        ' role check or navigation.
        If DbExtensions.DatabaseState.CanConnect = False Then
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim caption As String = CStr(ResourceTools.LocalizationExtension.GetResource("Site", Nothing))
        ' The localized "Site" caption is placed into the no-permission text, and that message is
        ' reused for both the non-Master case and a SecurityException.
        Dim message As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), caption)
        Dim principalMgr As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

        ' Only the Master role may add sites. The site information page is initialized with a
        ' newly created site only if navigation to it is accepted.
        If principalMgr.IsInRole("Master") = True Then
            Try
                If NavigationService.Navigate(MainWindowReference.siteInformation) = True Then
                    MainWindowReference.siteInformation.Initialize(principalMgr.EnrolledSites.Create())
                End If
            Catch ex As SecurityException
                MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Else
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub
#End Region

#Region "ClearSelection Control"
    Private Sub ClearSelection_Click(sender As Object, e As RoutedEventArgs)
        ClearCurrentSelection()
    End Sub

    ''' <summary>
    ''' In Single mode the selection is cleared through SelectedItem. In Extended mode SelectedItems
    ''' is emptied instead, which also removes sites pre-selected for Master and Administrator
    ''' users.
    ''' </summary>
    Friend Sub ClearCurrentSelection()
        If SiteOptionsList.SelectionMode = SelectionMode.Single Then
            SiteOptionsList.SelectedItem = Nothing
        Else
            SiteOptionsList.SelectedItems.Clear()
        End If
    End Sub

#End Region

End Class
