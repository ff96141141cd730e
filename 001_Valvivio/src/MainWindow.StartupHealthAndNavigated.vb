Imports Valvivio.DAL
Imports Valvivio.ResourceTools
Imports System.ComponentModel
Imports System.Threading
Imports System.Data.Common
Imports Valvivio.DeviceMessages
Imports Valvivio.Data
Imports Valvivio.ImportExport
Imports Telerik.Windows.Controls
Imports Valvivio.Documents
Imports Valvivio.ReportViewer
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Threading
Imports Telerik.ReportViewer.Wpf
Imports Valvivio.Controls
Imports Valvivio.Data.Aurora
Imports System.Windows.Controls
Imports Telerik.Windows.Controls.Navigation
Imports Valvivio.DeviceMessages.ReadAPI.TCPIP
Imports System.Reflection

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Each start-up check ends the process with End before InitializeComponent, so a failed check
    ''' never builds the window.
    ''' </summary>
    Public Sub New()
        'Setup a BackgroundWorker to handle the culture switch in the background
        MTDispatchHelper.Initialize(Me.Dispatcher)
        _languageSwitchBGWorker = New BackgroundWorker
        AddHandler _languageSwitchBGWorker.DoWork, AddressOf SwitchLanguageBGWorkerDoWork
        AddHandler _languageSwitchBGWorker.RunWorkerCompleted, AddressOf LanguageSwitchBGWorkerRunWorkerCompleted

        'used for calculating health of system (licensing, people pending deletion, erroneous transactions)
        _systemHealthBGWorker = New BackgroundWorker
        AddHandler _systemHealthBGWorker.DoWork, AddressOf CheckSystemHealthBGWorkerDoWork
        AddHandler _systemHealthBGWorker.RunWorkerCompleted, AddressOf CheckSystemHealthRunWorkerCompletedWork

        ' Contains matches a whole argument, case-sensitively, so "citrix" or "/Citrix" do not
        ' count. With this argument the single-copy check is skipped entirely.
        If Environment.GetCommandLineArgs.Contains("Citrix") Then
            'when Aurora is being opened under Citrix, don't recycle sessions
            ApplicationSettings.RecycleLogins = False
        Else
            'check if Aurora is already running
            If (Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1) Then
                ' The process count includes this one, so more than one means another process with
                ' the same name is already running.
                MessageBox.Show(ResourceTools.GetResource("AuroraIsAlreadyRunning") & Environment.NewLine &
                    ResourceTools.GetResource("OnlyOneInstanceIsAllowed"), FileAttributes.AssemblyTitle,
                                MessageBoxButton.OK, MessageBoxImage.Hand)
                End
            End If
        End If

        ' This argument can only turn the setting on; nothing here turns it off.
        If Environment.GetCommandLineArgs.Contains("SaveSearchCriteria") Then
            ApplicationSettings.SaveSearchCriteria = True
        End If

        'check Windows OS if below 6.1 (Windows 7)
        If Environment.OSVersion.Version < New Version("6.1") Then
            MessageBox.Show(String.Format(ResourceTools.GetResource("OSVersionMessage"), FileAttributes.AssemblyTitle), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Hand)
            End
        End If

        'check to ensure resolution is big enough to run application...
        If (SystemParameters.PrimaryScreenHeight < MainWindow.AURORAMINHEIGHT OrElse SystemParameters.PrimaryScreenWidth < AURORAMINWIDTH) Then
            'screen is lower resolution... app won't work properly...close application
            MessageBox.Show(String.Format(ResourceTools.GetResource("ResolutionMessage"), FileAttributes.AssemblyTitle, MainWindow.AURORAMINWIDTH, MainWindow.AURORAMINHEIGHT), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Hand)
            End
        End If

        Me.Title = String.Format("{0} - {1}", ResourceTools.GetResource("ValvivioAurora"), String.Format(ResourceTools.GetResource("Version"), FileAttributes.AssemblyVersion))
        InitializeComponent()

        'we do this here so that the seup controls can access the datacontext in their constructors
        Me.DataContext = New ApplicationState()
        AddHandler UserPage.UserPermissionsChanged, AddressOf UserPermissionsChangedHandler


        ' With this argument no login is attempted and _user stays Nothing, so the
        ' forced-working-sites branch below is never taken.
        If Not Environment.GetCommandLineArgs.Contains("valvivioAccountsOnly") Then
            ' Only these three exception types are caught; any other error thrown by login leaves
            ' the constructor and the window is never created.
            Try
                'pop login screen (if necessary)
                _user = ValvivioPrincipal.Login
                ' Login can return without throwing while the database is still unreachable, so
                ' connectivity is tested again here.
                If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
                    MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Hand)
                    End
                End If
            Catch ex As DbException
                MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Hand)
                End
            Catch ex As NoLicensesAvailableException
                MessageBox.Show(ex.Message, FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Hand)
                End
            Catch ex As ValvivioDatabaseVersionException
                MessageBox.Show(Utils.GetResource("DatabaseVersionIncorrect"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Hand)
                End
            End Try

            If Not _user Is Nothing Then
                'a principal was returned, hence the current thread is authenicated via Windows

                'update the current thread user principal
                Thread.CurrentPrincipal = _user
                ' SetThreadPrincipal can succeed only once per AppDomain; a second call throws
                ' PolicyException, so this step must run once per process. It also sets the
                ' principal that new threads in this domain start with, including the two
                ' background workers.
                AppDomain.CurrentDomain.SetThreadPrincipal(Thread.CurrentPrincipal)

                'start monitoring connection with SW
                CType(_user, ValvivioPrincipal).SoftwareConnection.StartHeartBeat()
                ' Both casts require the login to have returned a ValvivioPrincipal.
                AddHandler CType(_user, ValvivioPrincipal).SoftwareConnection.ConnectionNoLongerValid, AddressOf SoftwareConnectionNoLongerValid

                ' An empty property name tells WPF bindings that every property of this object may
                ' have changed.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))

                Me.RebuildMenuBar()

                UserName.Clear()
                UserPassword.Clear()
                NewPassword.Clear()

                'force refresh of the datacontext as it will not alert the user has been authneticated
                MainDockPanel.DataContext = Nothing
                ' Assigning the same principal again would not notify the bindings, which is why
                ' the context is set to Nothing first.
                MainDockPanel.DataContext = System.Threading.Thread.CurrentPrincipal

                ' This must come after Thread.CurrentPrincipal is set, because UpdateWorkingSites
                ' casts it. It also reads AppSettings, so settings must be loaded by this point.
                UpdateWorkingSites()

                ' The health timer and firmware check start only for a valid database type.
                ' Otherwise no health checks run during this session.
                If SoftwareRegistration.DatabaseTypeIsValid Then
                    ' When Preferences is Nothing, no culture handler is attached and the UI keeps
                    ' its current culture.
                    If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences Is Nothing Then

                        'setup events to be called if UI language changes
                        Dim vm = TryCast(Me.FindResource("MainWindowVM"), MainWindowVM)
                        If Not vm Is Nothing Then
                            AddHandler vm.PropertyChanged, AddressOf CurrentCultureChanged
                            ' The handler is attached first so that this assignment raises
                            ' CurrentCultureChanged and the stored culture reaches the UI.
                            vm.CurrentCulture = CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreferredCulture
                        End If
                    End If

                    'start the timer for System Health
                    HealthProblemsTimer.Start()
                    CheckFirmware()
                End If
            End If
        End If

        AddHandler Valvivio.DAL.DbExtensions.DatabaseState.DatabaseStateChanged, AddressOf DatabaseStateChangedHandler

        ' AppSettings is checked for Nothing here because this runs even when no one signed in.
        ' All other conditions require an authenticated ValvivioPrincipal.
        If Not ApplicationSettings.AppSettings Is Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites AndAlso
                Not _user Is Nothing AndAlso TypeOf (_user) Is ValvivioPrincipal AndAlso _user.Identity.IsAuthenticated Then
            'navigate to Force Working Site screen
            SetupForceWorkingSites()
            'we clear the forced working sites by resetting the selection
            CType(_user, ValvivioPrincipal).Sites.Reset(New List(Of Site))
            ClearHistory()
            NavigateHome(False)
        Else
            'navigate to Home screen
            ContentFrame.Navigate(mainPage)
        End If

        ' Collapsed also removes the notice from the layout, not just from view.
        If SoftwareRegistration.BasicSoftwareIsRegistered Then
            IsRegisteredInfo.Visibility = Visibility.Collapsed
        Else
            IsRegisteredInfo.Visibility = Visibility.Visible
        End If

        'ensure the login image is refreshed (it gets skipped upon initial login)
        CType(Me.FindResource("MainWindowVM"), MainWindowVM).CheckUserLoggedIn()
        ' The working-sites control repeats the login check the view model just made, and only
        ' then gets its window reference.
        Me.CurrentWorkingSitesManager.CheckUserLoggedIn()
        Me.CurrentWorkingSitesManager.MainWindowReference = Me
    End Sub

    Public Sub UpdateWorkingSites()
        'when the working sites change, we need to refresh the work site selection image
        Dim binding As System.Windows.Data.BindingExpression
        binding = Me.WorkingSitesCountImage.GetBindingExpression(Image.SourceProperty)
        ' GetBindingExpression returns Nothing when Source has no binding, so the image must keep
        ' its binding in XAML.
        binding.UpdateTarget()
        CType(FindResource("MainWindowVM"), MainWindowVM).CheckWorkingSites()

        ' AppSettings is read here without a check for Nothing.
        If (ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites) Then
            'navigate user to home screen when only one working site is selected
            Me.RefreshBannerText()

            Dim user As ValvivioPrincipal = CType(Thread.CurrentPrincipal, ValvivioPrincipal)
            ' Goes home only when the user may work with multiple sites and is currently working
            ' with all of them.
            If (user.Sites.CanWorkWithMultipleSites AndAlso user.Sites.IsWorkingWithAllSites) Then
                'go home and clear history
                Me.ClearHistory()
                Me.NavigateHome()
            End If
        End If

    End Sub

    ''' <summary>
    '''     Set new Site as a Working site or add as working site
    ''' </summary>
    ''' <param name="site"></param>
    Public Sub SetNewSiteAsWorkingSite(site As Site)
        If (ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites) Then
            Dim user As ValvivioPrincipal = CType(Thread.CurrentPrincipal, ValvivioPrincipal)
            Dim selectedSites As New List(Of Site)
            selectedSites.Add(site)

            ' Example: working sites A and B, new site C gives C, A, B; new site A gives A, B.
            ' When working with all sites, or when multiple sites aren't allowed, only the new
            ' site is kept.
            If (user.Sites.CanWorkWithMultipleSites AndAlso user.Sites.IsWorkingWithAllSites = False) Then
                For Each currentSite As Site In user.Sites
                    ' Skips a site that is already in the list, so the new site is never added
                    ' twice and keeps first place.
                    If Not selectedSites.Contains(currentSite) Then
                        selectedSites.Add(currentSite)
                    End If
                Next
            End If

            ' The new site is always first in the list passed to SignIn.
            Me.forceWorkingSites.SignIn(selectedSites, False)

        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'user not authenticated on this open...
        If (_user Is Nothing) Then
            'ensure language setting in DB is actually applied to UI
            Dim vm = TryCast(Me.FindResource("MainWindowVM"), MainWindowVM)
            ' Added only when no one signed in during construction; the signed-in path adds it
            ' there, so the handler is never attached twice.
            AddHandler vm.PropertyChanged, AddressOf CurrentCultureChanged
        End If
        UserName.Focus()
    End Sub

    ''' <summary>
    ''' Health checks never start while the database is unreachable. The next tick tries again.
    ''' </summary>
    Private Sub CheckHealthProblems(sender As Object, e As EventArgs)
        'cannot connect to database, do not bother
        If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then Exit Sub

        ' RunWorkerAsync throws InvalidOperationException while the worker is busy, so a tick that
        ' arrives during a running check is dropped, not queued.
        If Not _systemHealthBGWorker.IsBusy Then
            _systemHealthBGWorker.RunWorkerAsync()
        End If
    End Sub

    Friend Sub CheckSystemHealth()
        ' FindResource throws when the key is missing, so the Nothing check only covers a resource
        ' that resolves to Nothing.
        Dim healthProblem = CType(FindResource("HealthProblems"), HealthProblems)
        If Not healthProblem Is Nothing Then
            healthProblem.Refresh()
        End If
    End Sub

    Private Sub CheckSystemHealthComplete()
        If (TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal) Then
            Dim healthProblem = CType(FindResource("HealthProblems"), HealthProblems)
            If Not healthProblem Is Nothing AndAlso healthProblem.TransactionsHealthProblem > 0 Then
                ' The alarm plays only for transaction problems, not for other health counts.
                ' Background mode plays it once without blocking the UI thread.
                If CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences Is Nothing OrElse Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.HealthProblemsMuteAlarmSound Then
                    My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, Microsoft.VisualBasic.AudioPlayMode.Background)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker's thread, so the health queries do not hold up the window.
    ''' </summary>
    Private Sub CheckSystemHealthBGWorkerDoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        CheckSystemHealth()
    End Sub

    Private Sub CheckSystemHealthRunWorkerCompletedWork(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        CheckSystemHealthComplete()
    End Sub

    Private Sub theIcon_MouseEnter(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        ' Feature details show only on the home page with the submenu closed, and only for the
        ' bubble-bar items (the working-sites icon's DataContext is no BubbleBarMenuItem).
        ' Otherwise they are cleared so text from an earlier item does not linger.
        If Equals(ContentFrame.NavigationService.Content, mainPage) AndAlso
            TypeOf sender.DataContext Is BubbleBarMenuItem AndAlso
            Not CType(sender, System.Windows.Controls.MenuItem).IsSubmenuOpen Then
            Me.HighlightedItemFeature.Text = CType(sender.Datacontext, BubbleBarMenuItem).Details
            Me.HighlightedItemDetails.Text = CType(sender.Datacontext, BubbleBarMenuItem).MoreDetails
        Else
            Me.HighlightedItemFeature.Text = ""
            Me.HighlightedItemDetails.Text = ""
        End If
    End Sub

    Private Sub MenuItemRoot_MouseLeave(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Me.HighlightedItemFeature.Text = ""
        Me.HighlightedItemDetails.Text = ""
    End Sub

    Private Sub ShowUpdateControls()
        Me.SaveButton.Visibility = Windows.Visibility.Visible
        Me.RefreshButton.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Hidden keeps the buttons' space in the layout, unlike the Collapsed start state in XAML, so
    ''' after the first page the Back button no longer shifts as pages change.
    ''' </summary>
    Private Sub HideUpdateControls()
        Me.SaveButton.Visibility = Windows.Visibility.Hidden
        Me.RefreshButton.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub ShowRefreshControlOnly()
        Me.SaveButton.Visibility = Windows.Visibility.Hidden
        Me.RefreshButton.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub ShowSaveControlOnly()
        Me.SaveButton.Visibility = Windows.Visibility.Visible
        Me.RefreshButton.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Returns Nothing when the frame shows content that is not a Page.
    ''' </summary>
    Public ReadOnly Property CurrentPage As Page
        Get
            Return TryCast(ContentFrame.NavigationService.Content, Page)
        End Get
    End Property

    Private Sub ContentFrame_NavigatedHandler(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigationEventArgs) Handles ContentFrame.Navigated

        Dim bForcedWorkingSites = True
        If Not (ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites) Then
            bForcedWorkingSites = False
        End If

        CurrentWorkingSitesManager.CheckWorkingSites()
        CType(FindResource("MainWindowVM"), MainWindowVM).CheckWorkingSites()

        If (bForcedWorkingSites) Then
            'when the page changes, if forced working sites -> refresh the menu
            Me.RefreshViewManageWorkingSitesSelected()
        End If

        Dim page As Page = TryCast(ContentFrame.NavigationService.Content, Page)
        If Not page Is Nothing Then
            PageTitle.Text = page.Title
        Else
            PageTitle.Text = ""
        End If

        Dim user As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        'before we begin, show Bubble Bar menu
        Me.BubbleBarMenu.Visibility = Visibility.Visible
        Me.BackButton.IsEnabled = True


        ' Matches the exact page type only; a subclass of a listed page goes to Case Else, which
        ' changes neither button.
        Select Case (e.Content.GetType)

            Case (GetType(PersonSearch))
                'ensure visibility of any relevant controls
                ShowRefreshControlOnly()
                'ensure visibility of any relevant controls
            Case (GetType(PersonPage))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(SiteSearchPage))
                'set page title to include Setup title
                Dim modulename As String = ResourceTools.GetResource(Me.siteSearchPage.SetupControl.GetType.Name, "BubbleBarResources")
                ' Falls back to the control's type name when BubbleBarResources has no entry for
                ' it.
                If String.IsNullOrEmpty(modulename) Then
                    PageTitle.Text = String.Format(ResourceTools.GetResource("SiteSearch"), Me.siteSearchPage.SetupControl.GetType.Name)
                Else
                    PageTitle.Text = String.Format(ResourceTools.GetResource("SiteSearch"), modulename)
                End If
                ShowRefreshControlOnly()
            Case (GetType(SiteInformation))
                ShowUpdateControls()
                ' The bubble bar is hidden here only in forced-site mode while working with all
                ' sites, the same rule as on the forced-working-sites page.
                If (bForcedWorkingSites) AndAlso user.Sites.CanWorkWithMultipleSites AndAlso user.Sites.IsWorkingWithAllSites Then
                    Me.BubbleBarMenu.Visibility = Visibility.Hidden
                End If
            ' VB Case blocks never fall through: this empty case, like TransactionSetup and
            ' TimeZoneSetup, leaves Save and Refresh in whatever state the previous page set.
            Case (GetType(HardwareSetup))
            Case (GetType(SoundSetup))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(PrioritySetup))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
            Case (GetType(TransactionSetup))
            Case (GetType(SiteOptionalFieldAssignment))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(OptionalFieldSetup))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(GroupSetup))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(GroupAccessLevelsSetup))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
            Case (GetType(TimeZoneSetup))
            Case (GetType(AssignTimeZones))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
            Case (GetType(SiteHolidaySetup))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
            Case (GetType(Present3Setup))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
            Case (GetType(DeviceImageSetup))
                'ensure visibility of any relevant controls
                ShowRefreshControlOnly()
            Case (GetType(ActiveMapTemplateEditor))
                ShowUpdateControls()
            Case (GetType(UserSearch))
                'ensure visibility of any relevant controls
                ShowRefreshControlOnly()
                'ensure visibility of any relevant controls
            Case (GetType(UserPage))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(SoftwareRegistrationPage))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
            Case (GetType(ScheduledTaskSetup))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
            Case (GetType(MainPage))
                HideUpdateControls()
                PageTitle.Text = ""
                'delay check for Working Sites so that menu is created before this step...
                Dispatcher.Invoke(DispatcherPriority.Input, Sub()
                                                            End Sub)
                ' The empty Invoke above blocks until the dispatcher reaches Input priority, so
                ' queued work at higher priorities, such as building the menu, is done before the
                ' working-site test below.
                If (Not ApplicationSettings.AppSettings Is Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites) AndAlso TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal AndAlso
                        CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CanWorkWithMultipleSites AndAlso CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.IsWorkingWithAllSites Then
                    'navigate user to home screen when only one working site is selected
                    Me.NavigateHome()
                End If
                'ensure visibility of any relevant controls
            Case (GetType(TransactionResponsePage))
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(MemView))
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(MasterHolidaySetup))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(CardTemplateEditor))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(ApplicationUtilities))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(DefaultDeviceImagesSetup))
                'ensure visibility of any relevant controls
                ShowRefreshControlOnly()
                'ensure visibility of any relevant controls
            Case (GetType(DeviceStatusImagesSetup))
                'ensure visibility of any relevant controls
                ShowRefreshControlOnly()
                'ensure visibility of any relevant controls
            Case (GetType(CustomTransactionNameSetup))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(ImportPeopleSetup))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(ExportPeopleSetup))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(LockDown))
                'ensure visibility of any relevant controls
                HideUpdateControls()
            Case (GetType(DatabaseMaintenanceSetup))
                'ensure visibility of any relevant controls
                HideUpdateControls()
            Case (GetType(PeopleInOutReport))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(CumulativeHoursReport))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(DeletedPeopleReportPage))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(DoorAccessGrantedReportPage))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(DoorInOutSummaryReport))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(DoorAccessSummaryReport))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(CredentialUnusedSinceReportPage))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(CredentialActiveOrExpiredReportPage))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(GroupStatusReportPage))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(GroupAccessReport))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(HolidayReports))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(PeopleInformationReport))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(VisitorInformationReport))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(VisitReport))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(PersonReaderAccessReport))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(ReaderAccessReport))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(SiteSetupReport))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(SystemLogReportPage))
                'ensure visibility of any relevant controls
                HideUpdateControls()
                'ensure visibility of any relevant controls
            Case (GetType(TimeZoneAssignmentReport))
                'ensure visibility of any relevant controls
                HideUpdateControls()
            Case (GetType(ReportViewerTemplatePage))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
            Case (GetType(TotalPeopleByHourReportPage))
                'ensure visibility of any relevant controls
                ShowUpdateControls()
            ' Transaction reports can be saved but not refreshed from the toolbar.
            Case (GetType(TransactionReportPage))
                ShowSaveControlOnly()
                'ensure visibility of any relevant controls
            Case (GetType(MapReportViewer))
                'ensure visibility of any relevant controls
                HideUpdateControls()
            Case (GetType(SecurityLevelReportViewer))
                'ensure visibility of any relevant controls
                HideUpdateControls()
            Case (GetType(BlockLoadPage))
                'ensure visibility of any relevant controls
                HideUpdateControls()
            Case (GetType(EPlexDoorAccessReport))
                HideUpdateControls()
            Case (GetType(UserPreferencesSetup))
                'ensure visibility of any relevant controls
                ShowUpdateControls()

                If (bForcedWorkingSites) AndAlso user.Sites.CanWorkWithMultipleSites AndAlso user.Sites.IsWorkingWithAllSites Then
                    Me.BubbleBarMenu.Visibility = Visibility.Hidden
                End If
            Case (GetType(KONEGlobalMaskSetup))
                ShowUpdateControls()
            Case (GetType(ForcedWorkingSites))
                'navigate user to home screen only one working site is selected
                If (user.Sites.CanWorkWithMultipleSites AndAlso user.Sites.IsWorkingWithAllSites) Then
                    HideUpdateControls()
                    Me.BackButton.IsEnabled = False
                    Me.BubbleBarMenu.Visibility = Visibility.Hidden
                Else
                    NavigateHome()
                End If
            Case Else
        End Select

    End Sub

End Class
