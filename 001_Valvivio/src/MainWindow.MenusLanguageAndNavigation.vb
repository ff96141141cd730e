' Builds the main window's menu bar and drives its Save, Refresh, help and language commands and
' its home navigation. The Save, Refresh and exit-confirmation members each match the exact
' runtime type of the page in ContentFrame and call that page's own method, so nothing happens for
' a page type they don't list. A language change starts in LanguageSwitch_Click, reaches
' CurrentCultureChanged through the view model's PropertyChanged, and passes through
' CanExitToMainPage before a background worker starts. The worker hands page teardown and home
' navigation to the UI thread, and its completion handler rebuilds the menu and reloads the
' resource dictionaries. ClearAllPages resets the cached page fields that the other members use,
' and it detaches the registration handler that SaveButton_Click attaches.
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Rebuilds the whole menu bar from a newly created BubbleBarMenuManager, and is also that
    ''' manager's MenuChanged handler, so any menu change reruns it. Root items get a picture and
    ''' hover handlers. Their children are the clickable entries, except under the "DVR" root, where
    ''' an extra level exists and only the third-level items handle clicks.
    ''' </summary>
    Friend Sub RebuildMenuBar()
        Dim newItemsSource As New List(Of MenuItem)

        ' The old manager's handler is removed before it is replaced, so the discarded manager can
        ' no longer start a rebuild and no longer holds a delegate to this window.
        If _bubbleBar IsNot Nothing Then
            RemoveHandler _bubbleBar.MenuChanged, AddressOf RebuildMenuBar
        End If
        _bubbleBar = New BubbleBarMenuManager
        AddHandler _bubbleBar.MenuChanged, AddressOf RebuildMenuBar

        For Each item In _bubbleBar.MenuItems
            Dim rootMenuItem As New MenuItem()
            ' DataContext keeps the source menu item on the element, so handlers can get from the
            ' WPF item back to the entry it was built from.
            rootMenuItem.DataContext = item
            ' The group shows its text, as the entries below it do, with its picture beside it.
            rootMenuItem.Header = item.Details
            ' Each root gets its own Image element, because a WPF element can have only one
            ' parent.
            rootMenuItem.Icon = New Image With {.Source = item.Image}
            ' AutomationId is taken from DetailsKey rather than from the displayed Details header.
            ' Roots and clickable entries get one, but the middle level under "DVR" does not.
            rootMenuItem.SetValue(AutomationProperties.AutomationIdProperty, item.DetailsKey)
            AddHandler rootMenuItem.MouseEnter, AddressOf theIcon_MouseEnter
            AddHandler rootMenuItem.MouseLeave, AddressOf MenuItemRoot_MouseLeave


            ' Only the "DVR" root is built three levels deep. Its middle items get no Click
            ' handler, so they serve only to open their own submenus.
            If item.DetailsKey = "DVR" Then
                For Each subitem In item.SubMenu
                    Dim subMenuItem As New MenuItem
                    subMenuItem.DataContext = subitem
                    subMenuItem.Header = subitem.Details
                    For Each subsubitem In subitem.SubMenu
                        Dim subSubMenuItem As New MenuItem
                        subSubMenuItem.DataContext = subsubitem
                        subSubMenuItem.Header = subsubitem.Details
                        subSubMenuItem.SetValue(AutomationProperties.AutomationIdProperty, subsubitem.DetailsKey)
                        ' Every clickable leaf routes to BubbleBarMenuItem_Click, and entering any
                        ' child runs the same handler as leaving a root item.
                        AddHandler subSubMenuItem.Click, AddressOf BubbleBarMenuItem_Click
                        AddHandler subSubMenuItem.MouseEnter, AddressOf MenuItemRoot_MouseLeave
                        subMenuItem.Items.Add(subSubMenuItem)
                    Next
                    rootMenuItem.Items.Add(subMenuItem)
                Next
            Else
                For Each subitem In item.SubMenu
                    Dim subMenuItem As New MenuItem
                    subMenuItem.DataContext = subitem
                    subMenuItem.Header = subitem.Details
                    subMenuItem.SetValue(AutomationProperties.AutomationIdProperty, subitem.DetailsKey)
                    AddHandler subMenuItem.Click, AddressOf BubbleBarMenuItem_Click
                    AddHandler subMenuItem.MouseEnter, AddressOf MenuItemRoot_MouseLeave
                    rootMenuItem.Items.Add(subMenuItem)
                Next
            End If

            ' Roots are collected in a new list and assigned together below, instead of being
            ' added to the bar one at a time.
            newItemsSource.Add(rootMenuItem)

        Next

        ' A plain List(Of T) raises no change notifications, so the bar only shows a rebuilt menu
        ' when a new list is assigned to ItemsSource.
        Me.BubbleBarMenu.ItemsSource = newItemsSource

    End Sub

    ''' <summary>
    ''' Looks for an open dialog window that hosts the map view. If that map's Parent is the removed
    ''' working site, the view is emptied by clearing its Site and loading Nothing. Otherwise no
    ''' window is changed.
    ''' </summary>
    Friend Sub RefreshActiveMapWindow(ByVal removedWorkingSite As Site)

        Dim w As ValvivioDialogWindow = Nothing
        Dim m As Map = Nothing

        'find the Active Map window and Active Map instance.
        For Each win In Application.Current.Windows
            If TypeOf win Is ValvivioDialogWindow AndAlso TypeOf win.Content Is AuroraMap Then
                w = CType(win, ValvivioDialogWindow)
                m = CType(win.Content, AuroraMap).Map
                ' Exit For means only the first matching window in Application.Current.Windows is
                ' examined.
                Exit For
            End If
        Next
        'is the Active Map window on our site.
        If w IsNot Nothing AndAlso m IsNot Nothing AndAlso removedWorkingSite.Equals(CType(m.Parent, Site)) Then
            CType(w.Content, AuroraMap).Site = Nothing
            CType(w.Content, AuroraMap).Load(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' A permissions change is handled only by rebuilding the menu bar from a newly created
    ''' manager.
    ''' </summary>
    Private Sub UserPermissionsChangedHandler()

        RebuildMenuBar()

    End Sub


    ''' <summary>
    ''' Saves whichever page ContentFrame shows by comparing its exact runtime type, so a derived
    ''' type would not match, and calling Save through the window's page member. Any page type not
    ''' listed is not saved. The wait cursor covers the whole save.
    ''' </summary>
    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SaveButton.Click

        Using New WaitCursor()
            Select Case ContentFrame.Content.GetType()
                Case GetType(PersonPage) : personPage.Save()
                Case GetType(SiteInformation)
                    ' The role check runs only when Save returns True. A principal without
                    ' View-SiteInformation is then sent back one page, if the frame's journal has
                    ' an entry to go back to.
                    If siteInformation.Save Then
                        ' Back the user out when they aren't permitted to view the page.
                        If Not Thread.CurrentPrincipal.IsInRole("View-SiteInformation") AndAlso ContentFrame.NavigationService.CanGoBack Then
                            ContentFrame.NavigationService.GoBack()
                        End If
                    End If
                Case GetType(HardwareSetup) : hardwareSetup.Save("")
                Case GetType(SoundSetup) : soundSetup.Save()
                Case GetType(PrioritySetup) : prioritySetup.Save()
                Case GetType(TransactionSetup) : transactionSetup.Save()
                Case GetType(SiteOptionalFieldAssignment) : assignSiteOptionalField.Save()
                Case GetType(Present3Setup) : present3Setup.Save()
                Case GetType(GroupSetup) : groupSetup.Save()
                Case GetType(GroupAccessLevelsSetup) : groupAccessSetup.Save()
                Case GetType(TimeZoneSetup) : timeZoneSetup.Save()
                Case GetType(AssignTimeZones) : assignTimeZones.Save()
                Case GetType(SiteHolidaySetup) : siteHolidaySetup.Save()
                Case GetType(ActiveMapTemplateEditor) : activeMapSetup.Save()
                Case GetType(UserPage) : userPage.Save()
                Case GetType(OptionalFieldSetup) : optionalFieldSetup.Save()
                Case GetType(MasterHolidaySetup) : masterHolidaySetup.Save()
                Case GetType(CardTemplateEditor) : globalCardTemplateSetup.Save()
                Case GetType(ApplicationUtilities)
                    ' After the utilities page saves, the working sites manager reruns its
                    ' language, login and working-option updates and the banner text is refreshed,
                    ' so these reflect the saved values.
                    applicationUtilities.Save()
                    CurrentWorkingSitesManager.LanguageChanged()
                    CurrentWorkingSitesManager.CheckUserLoggedIn()
                    CurrentWorkingSitesManager.ResetWorkingOptions()
                    RefreshBannerText()
                Case GetType(CustomTransactionNameSetup) : customTransactionNameSetup.Save()
                Case GetType(ScheduledTaskSetup) : scheduledTaskSetup.Save()
                Case GetType(DatabaseMaintenanceSetup) : databaseMaintenanceSetup.Save()
                Case GetType(TransactionReportPage) : transactionReportPage.Save()
                Case GetType(SoftwareRegistrationPage)
                    ' The handler is attached only when the field is Nothing, that is, on the
                    ' first save since the last ClearAllPages. Because ClearAllPages detaches it
                    ' and resets the field, each page instance is subscribed once.
                    If _softwareRegistrationPage Is Nothing Then
                        _softwareRegistrationPage = CType(ContentFrame.Content, SoftwareRegistrationPage)
                        AddHandler _softwareRegistrationPage.SoftwareRegistered, AddressOf SoftwareWasRegistered
                    End If
                    softwareRegistrationPage.Save()
                Case GetType(AlarmWatchSetup) : alarmWatchSetup.Save()
                Case GetType(TotalPeopleByHourReportPage) : totalPeopleByHourReportPage.Save()
                Case GetType(UserPreferencesSetup) : userPreferencePage.Save()
                Case GetType(KONEGlobalMaskSetup) : koneGlobalMaskSetup.Save()
            End Select
        End Using

    End Sub

    ''' <summary>
    ''' Checks the database connection before touching any page. If it can't connect, an error box
    ''' is shown and nothing is refreshed. Otherwise the shown page is matched by exact type, as in
    ''' SaveButton_Click, and Select Case runs only the first Case that matches.
    ''' </summary>
    Private Sub RefreshButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionRefreshFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Using New WaitCursor()
            Select Case ContentFrame.Content.GetType()
                Case GetType(PersonSearch) : personSearchPage.Refresh()
                Case GetType(PersonPage) : personPage.Refresh()
                Case GetType(SiteInformation) : siteInformation.Refresh()
                Case GetType(HardwareSetup) : hardwareSetup.Refresh()
                Case GetType(SoundSetup) : soundSetup.Refresh()
                Case GetType(PrioritySetup) : prioritySetup.Refresh()
                Case GetType(TransactionSetup) : transactionSetup.Refresh()
                Case GetType(SiteOptionalFieldAssignment) : assignSiteOptionalField.Refresh()
                Case GetType(Present3Setup) : present3Setup.Refresh(True)
                Case GetType(GroupSetup) : groupSetup.Refresh()
                Case GetType(TimeZoneSetup) : timeZoneSetup.Refresh()
                Case GetType(AssignTimeZones) : assignTimeZones.Refresh()
                Case GetType(SiteHolidaySetup) : siteHolidaySetup.Refresh()
                Case GetType(UserPage) : userPage.Refresh()
                Case GetType(OptionalFieldSetup) : optionalFieldSetup.Refresh()
                Case GetType(MasterHolidaySetup) : masterHolidaySetup.Refresh()
                Case GetType(ApplicationUtilities) : applicationUtilities.Refresh()
                Case GetType(CustomTransactionNameSetup) : customTransactionNameSetup.Refresh()
                Case GetType(ScheduledTaskSetup) : scheduledTaskSetup.Refresh()
                Case GetType(SiteHolidaySetup) : siteHolidaySetup.Refresh()
                Case GetType(CardTemplateEditor) : globalCardTemplateSetup.Refresh()
                Case GetType(ActiveMapTemplateEditor) : activeMapSetup.Refresh()
                Case GetType(Present3Setup) : present3Setup.Refresh(True)
                Case GetType(GroupAccessLevelsSetup) : groupAccessSetup.Refresh()
                Case GetType(SoftwareRegistrationPage) : softwareRegistrationPage.Refresh(True)
                Case GetType(AlarmWatchSetup) : alarmWatchSetup.Refresh()
                Case GetType(DeviceImageSetup) : deviceImageSetup.Refresh()
                Case GetType(UserSearch) : _userSearchPage.Refresh()
                Case GetType(DatabaseMaintenanceSetup) : databaseMaintenanceSetup.Refresh()
                Case GetType(DefaultDeviceImagesSetup) : defaultDeviceImagesSetup.Refresh()
                Case GetType(DeviceStatusImagesSetup) : deviceStatusImagesSetup.Refresh()
                Case GetType(SiteSearchPage) : siteSearchPage.Refresh()
                Case GetType(TotalPeopleByHourReportPage) : totalPeopleByHourReportPage.Refresh()
                Case GetType(UserPreferencesSetup) : userPreferencePage.Refresh()
                Case GetType(KONEGlobalMaskSetup) : koneGlobalMaskSetup.Refresh()
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' Closes the Popup that contains the list box the mouse was released over. The popup is stored
    ''' in _clickSenderPopup because ClosePopup reads it from that field rather than from a
    ''' parameter.
    ''' </summary>
    Private Sub ListBox_PreviewMouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        _clickSenderPopup = CType(sender, FrameworkElement).ParentOfType(Of Popup)
        ClosePopup()
    End Sub

    Private Sub ClosePopup()
        ' When called from another thread, ClosePopup re-invokes itself synchronously on the
        ' popup's dispatcher. There CheckAccess passes and IsOpen is cleared.
        If _clickSenderPopup.Dispatcher.CheckAccess Then
            _clickSenderPopup.IsOpen = False
        Else
            _clickSenderPopup.Dispatcher.Invoke(New ClosePopupDelegate(AddressOf ClosePopup), DispatcherPriority.Normal, New Object() {})
        End If
    End Sub


    ''' <summary>
    ''' Ties a toggle button to its context menu, which is positioned below the button. The menu
    ''' opens when IsChecked is True, and closes when it is False or Nothing, because VB treats a
    ''' Nothing nullable Boolean as False in an If.
    ''' </summary>
    Private Sub OpenMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim obj As ToggleButton = TryCast(sender, ToggleButton)

        If obj IsNot Nothing Then
            ' The target is set on every click, so the menu always positions against the button
            ' that was clicked.
            obj.ContextMenu.PlacementTarget = obj
            obj.ContextMenu.Placement = PlacementMode.Bottom
            If obj.IsChecked Then
                obj.ContextMenu.IsOpen = True
            Else
                obj.ContextMenu.IsOpen = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unchecks MenuToggle whenever the menu closes, including by a click elsewhere. Without this,
    ''' the next click on the toggle would only uncheck it instead of reopening the menu.
    ''' </summary>
    Private Sub ContextMenu_Closed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        MenuToggle.IsChecked = False
    End Sub

    Private Sub QuitItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Close()
    End Sub

    'handles clicking the Help>>Help menu item
    Private Sub AuroraHelpItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' The help file name is relative, so it resolves against the process's current
            ' directory and opens with the shell's default handler. Any exception, such as a
            ' missing file, shows HelpFileNotFound with the assembly title as the caption.
            System.Diagnostics.Process.Start("AuroraClient.chm")
        Catch ex As Exception
            MessageBox.Show(GetResource("HelpFileNotFound", Nothing), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    'handles clicking the Help>> Demonstrations menu item
    Private Sub DemonstrationItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        'check connectivity
        Try
            ' The page opens only when Ping returns True, and a False result shows nothing. The
            ' NoInternet message appears only if Ping or Process.Start throws.
            If My.Computer.Network.Ping("www.accesscontrol.example") Then
                System.Diagnostics.Process.Start("http://www.accesscontrol.example/Aurora_Demonstrations.html")
            End If
        Catch
            MessageBox.Show(GetResource("NoInternetMsg", Nothing), GetResource("NoInternet", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    'handles clicking the Help>> About menu item
    Private Sub AboutItem_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Shows the about page in a modal dialog that is centered and can't be resized. Any
        ' exception from ShowDialog is caught and discarded.
        Dim theContent As New ValvivioDialogWindow
        theContent.Content = New AboutPage
        theContent.Title = GetResource("About", Nothing)
        theContent.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
        theContent.ResizeMode = ResizeMode.NoResize

        Try
            theContent.ShowDialog()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called when culture changes
    ''' </summary>
    Private Sub CurrentCultureChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only changes to CurrentCulture are handled, and the sender is expected to be the
        ' MainWindowVM.
        If e.PropertyName = "CurrentCulture" Then
            ' If the user declines below, CurrentCulture is set back to PreviousCulture, which
            ' raises this handler again. That second call finds the two values equal and returns
            ' at the Equals check, so the revert does not loop.
            Dim viewModel As MainWindowVM = TryCast(sender, MainWindowVM)

            ' Ignore any culture changes occurring before the welcome screen.
            If _user Is Nothing Then
                ' Before login there are no pages to confirm or tear down, so only the main
                ' window's own items are switched. PreviousCulture is not updated on this path.
                Me.ChangeCultureForMainWindowItems()
                Return
            End If

            ' Don't start a language switch if the current culture has not changed yet.
            If Object.Equals(viewModel.CurrentCulture, viewModel.PreviousCulture) Then Return

            ' Run the culture changed cleanup as a background task, but only if the user
            ' confirms exit and the async method does not involve the confirm dialog.
            If Not CanExitToMainPage() Then
                ' Revert the current culture if the user declines the confirm exit dialog.
                viewModel.CurrentCulture = viewModel.PreviousCulture
            Else
                ' RunWorkerAsync raises DoWork on a pool thread. A BackgroundWorker accepts one
                ' run at a time and throws InvalidOperationException if it is started while still
                ' busy.
                _languageSwitchBGWorker.RunWorkerAsync()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fires when a new culture is selected
    ''' </summary>
    ''' <param name="sender">the xaml object being input</param>
    ''' <param name="e">is an instance of the language being passed </param>
    Private Sub LanguageSwitch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'the culture changed handler sees if new page can be switched to
        Dim mwvm As MainWindowVM = TryCast(Me.FindResource("MainWindowVM"), MainWindowVM)
        ' sender is late-bound, so DataContext is read at run time. If it isn't a CultureListItem,
        ' or the resource isn't a MainWindowVM, the click does nothing. Otherwise setting
        ' CurrentCulture is what starts the switch, through CurrentCultureChanged.
        Dim newCulture As CultureListItem = TryCast(sender.datacontext, CultureListItem)
        If mwvm IsNot Nothing AndAlso newCulture IsNot Nothing Then
            mwvm.CurrentCulture = newCulture.Culture
        End If
    End Sub

    ''' <summary>
    ''' The culture switch runs on the worker's thread; BeginLanguageSwitch hands the page work to
    ''' the UI thread.
    ''' </summary>
    Private Sub SwitchLanguageBGWorkerDoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        ' Blocks the worker thread until the UI-thread navigation finishes, so RunWorkerCompleted
        ' fires only after the pages are cleared and the home page is shown.
        BeginLanguageSwitch()
    End Sub

    ''' <summary>
    ''' Runs back on the UI thread once the switch is done.
    ''' </summary>
    Private Sub LanguageSwitchBGWorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' RunWorkerCompleted is raised through the context captured when the worker was started
        ' from the UI thread, so the cleanup can touch UI objects directly.
        LanguageSwitchCleanup()
    End Sub

    Private Sub BeginLanguageSwitch()
        Dim invokeDel As New LanguageSwitchDel(AddressOf LanguageSwitchNavigateHome)
        ' Dispatcher.Invoke is synchronous: the worker waits while LanguageSwitchNavigateHome runs
        ' on the UI thread at Normal priority.
        Dispatcher.Invoke(invokeDel, DispatcherPriority.Normal, Nothing)
    End Sub

    Private Sub LanguageSwitchNavigateHome()
        ' Close any open status docks.
        For Each w In Application.Current.Windows
            ' Status dock windows are closed before the cached pages are dropped and the home page
            ' is shown.
            If TypeOf w Is ValvivioDialogWindow AndAlso TypeOf w.Content Is StatusDock Then
                CType(w, ValvivioDialogWindow).Close()
            End If
        Next

        ' Drops every cached page reference, including the main page, and detaches the
        ' registration handler before NavigateHome runs.
        ClearAllPages()
        NavigateHome()
    End Sub

    Private Sub LanguageSwitchCleanup()
        Dim mwvm As MainWindowVM = TryCast(Me.FindResource("MainWindowVM"), MainWindowVM)
        ' Copying the new culture into PreviousCulture marks the switch as complete. Later changes
        ' are compared against it in CurrentCultureChanged.
        mwvm.PreviousCulture = mwvm.CurrentCulture

        ' The menu bar, the main window's items, the working sites manager, the forced-sites page
        ' (only if it has been created) and the health problem text are all updated for the new
        ' culture.
        RebuildMenuBar()
        ChangeCultureForMainWindowItems()
        CurrentWorkingSitesManager.LanguageChanged()
        If _forceWorkingSites IsNot Nothing Then forceWorkingSites.LanguageChanged()

        Dim hp As HealthProblems = CType(Me.FindResource("HealthProblems"), HealthProblems)
        If hp IsNot Nothing Then hp.RefreshText()

        Dim tempMergedDictionaries As New List(Of ResourceDictionary)
        ' Takes a snapshot because the collection is cleared before it is refilled. Each
        ' dictionary is re-created from the same Source URI, which makes WPF load it again, and
        ' DynamicResource references then pick up the reloaded values.
        tempMergedDictionaries = Application.Current.Resources.MergedDictionaries.ToList

        Application.Current.Resources.MergedDictionaries.Clear()

        For Each rd In tempMergedDictionaries
            Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary() With {.Source = rd.Source})
        Next

    End Sub

    ''' <summary>
    ''' This method provides the ability to tell if leaving the most recent page navigated to has unsaved information or other tasks pending
    ''' </summary>
    ''' <returns>returns true if there is nothing pending, false if the view must stay on the current page</returns>
    Public Function CanExitToMainPage() As Boolean

        ' Starts as True, so navigation goes ahead without asking when there is no user, the frame
        ' is empty or the page type isn't listed. For a listed page, that page's ConfirmExit
        ' decides. For example, a False result stops a language switch from starting.
        Dim returnValue As Boolean = True

        If _user IsNot Nothing AndAlso ContentFrame.Content IsNot Nothing Then
            Using New WaitCursor()
                Select Case ContentFrame.Content.GetType()
                    Case GetType(PersonPage) : returnValue = personPage.ConfirmExit()
                    Case GetType(SiteInformation) : returnValue = siteInformation.ConfirmExit()
                    Case GetType(HardwareSetup) : returnValue = hardwareSetup.ConfirmExit()
                    Case GetType(SoundSetup) : returnValue = soundSetup.ConfirmExit()
                    Case GetType(PrioritySetup) : returnValue = prioritySetup.ConfirmExit()
                    Case GetType(TransactionSetup) : returnValue = transactionSetup.ConfirmExit()
                    Case GetType(SiteOptionalFieldAssignment) : returnValue = assignSiteOptionalField.ConfirmExit()
                    Case GetType(Present3Setup) : returnValue = present3Setup.ConfirmExit()
                    Case GetType(GroupSetup) : returnValue = groupSetup.ConfirmExit()
                    Case GetType(GroupAccessLevelsSetup) : returnValue = groupAccessSetup.ConfirmExit()
                    Case GetType(TimeZoneSetup) : returnValue = timeZoneSetup.ConfirmExit()
                    Case GetType(AssignTimeZones) : returnValue = assignTimeZones.ConfirmExit()
                    Case GetType(SiteHolidaySetup) : returnValue = siteHolidaySetup.ConfirmExit()
                    Case GetType(ActiveMapTemplateEditor) : returnValue = activeMapSetup.ConfirmExit()
                    Case GetType(UserPage) : returnValue = userPage.ConfirmExit()
                    Case GetType(OptionalFieldSetup) : returnValue = optionalFieldSetup.ConfirmExit()
                    Case GetType(MasterHolidaySetup) : returnValue = masterHolidaySetup.ConfirmExit()
                    Case GetType(CardTemplateEditor) : returnValue = globalCardTemplateSetup.ConfirmExit()
                    Case GetType(ApplicationUtilities) : returnValue = applicationUtilities.ConfirmExit()
                    Case GetType(CustomTransactionNameSetup) : returnValue = customTransactionNameSetup.ConfirmExit()
                    Case GetType(ScheduledTaskSetup) : returnValue = scheduledTaskSetup.ConfirmExit(True)
                    Case GetType(DatabaseMaintenanceSetup) : returnValue = databaseMaintenanceSetup.ConfirmExit(True)
                    Case GetType(TransactionReportPage) : returnValue = transactionReportPage.ConfirmExit()
                    Case GetType(SoftwareRegistrationPage) : returnValue = softwareRegistrationPage.ConfirmExit()
                    Case GetType(AlarmWatchSetup) : returnValue = alarmWatchSetup.ConfirmExit()
                    Case GetType(UserPreferencesSetup) : returnValue = userPreferencePage.ConfirmExit()
                    Case GetType(KONEGlobalMaskSetup) : returnValue = _koneGlobalMaskSetup.ConfirmExit()
                End Select
            End Using
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' The parameterless overload always clears any forced working-site selection.
    ''' </summary>
    Public Sub NavigateHome()
        NavigateHome(True)
    End Sub

    ''' <summary>
    ''' Navigates to the mainpage.
    ''' </summary>
    Public Sub NavigateHome(ByVal clearForcedWorkingSiteSelection As Boolean)
        ' Forced site selection is considered only when both CMAC features and forced working
        ' sites are enabled in the application settings.
        Dim shouldDisplayForcedSites As Boolean = (ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso
                                                   ApplicationSettings.AppSettings.ForcedWorkingSites)
        ' If the current principal is not a ValvivioPrincipal, nothing happens, including the
        ' banner refresh.
        Dim user = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        'show forced Sites page depending on CMAC settings and user permissions
        If user IsNot Nothing Then

            ' The forced-sites page is shown only to a user who can work with multiple sites and
            ' is working with all of them. It is not navigated to again if it is already shown,
            ' and its selection is cleared first only when clearForcedWorkingSiteSelection is
            ' True.
            If shouldDisplayForcedSites AndAlso user.Sites.CanWorkWithMultipleSites AndAlso user.Sites.IsWorkingWithAllSites Then
                If Not TypeOf ContentFrame.Content Is ForcedWorkingSites Then
                    If clearForcedWorkingSiteSelection Then
                        forceWorkingSites.ClearCurrentSelection()
                    End If
                    ContentFrame.Navigate(forceWorkingSites)
                End If
            Else
                ContentFrame.Navigate(mainPage)
                ' Invoking an empty action at Input priority returns only after queued work of
                ' higher priority, such as layout and rendering, has run. This lets the main page
                ' draw before the site notes box blocks the thread.
                Dispatcher.Invoke(DispatcherPriority.Input, Sub()
                                                            End Sub)
                ' Notes appear only when CMAC features and site notes are both enabled, the user
                ' has exactly one site and its notes aren't empty. For a site shown as "North"
                ' with notes "Gate 2 closed", the text is "North", two line breaks, then "Gate 2
                ' closed", under the caption "North".
                If ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.SiteNotesEnabled AndAlso user.Sites.Count = 1 AndAlso Not String.IsNullOrEmpty(user.Sites(0).SiteNotes) Then
                    MessageBox.Show(String.Format("{0}{1}{1}{2}", user.Sites(0).ToString, Environment.NewLine, user.Sites(0).SiteNotes), user.Sites(0).ToString, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End If

            ' The banner is refreshed after either navigation branch.
            RefreshBannerText()
        End If

    End Sub

    ''' <summary>
    ''' Making sure UI reflects working with all sites and that which sites is allowed to be selected
    ''' </summary>
    Friend Sub UpdateUIToWorkingSites()

        ' Uses the opposite check from NavigateHome: once a multi-site user is working with
        ' specific sites rather than all of them, the menu bar is made visible. This method only
        ' ever sets Visible and never hides the bar.
        Dim shouldDisplayForcedSites As Boolean = (ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso
                                                  ApplicationSettings.AppSettings.ForcedWorkingSites)
        Dim user = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If shouldDisplayForcedSites AndAlso user.Sites.CanWorkWithMultipleSites AndAlso Not user.Sites.IsWorkingWithAllSites Then
            Me.BubbleBarMenu.Visibility = System.Windows.Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Removes back entries from the frame's journal, newest first, until CanGoBack is False, so
    ''' Back can't return to any earlier page.
    ''' </summary>
    Private Sub ClearHistory()
        If ContentFrame.CanGoBack Then
            Do While ContentFrame.CanGoBack
                ContentFrame.RemoveBackEntry()
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Sets every cached page field, including the main page, to Nothing, so none of the previous
    ''' page objects are kept by this window.
    ''' </summary>
    Private Sub ClearAllPages()
        _personSearchPage = Nothing
        _personPage = Nothing
        _siteSearchPage = Nothing
        _userSearchPage = Nothing
        _userPage = Nothing
        _statusPage = Nothing
        _commonOptionalFieldSetup = Nothing
        _masterHolidaySetup = Nothing
        _globalCardTemplateSetup = Nothing
        _hardwareSetup = Nothing
        _siteInformation = Nothing
        _groupSetup = Nothing
        _assignSiteOptionalField = Nothing
        _siteHolidaySetup = Nothing
        _soundSetup = Nothing
        _prioritySetup = Nothing
        _deviceImageSetup = Nothing
        _timeZoneSetup = Nothing
        _assignTimeZones = Nothing
        _activeMapSetup = Nothing
        _transactionSetup = Nothing
        _groupStatusReportPage = Nothing
        _groupAccessReport = Nothing
        _deletedPeopleReportPage = Nothing
        _peopleInformationReport = Nothing
        _visitorInformationReport = Nothing
        _visitReport = Nothing
        _personReaderAccessReport = Nothing
        _timeZoneAssignmentReport = Nothing
        _transactionReportPage = Nothing
        _readerAccessReport = Nothing
        _present3Setup = Nothing
        _applicationUtilities = Nothing
        _importPeopleSetup = Nothing
        _exportPeopleSetup = Nothing
        _holidayReports = Nothing
        _peopleInOutReport = Nothing
        _cumulativeHoursReport = Nothing
        _customTransactionNameSetup = Nothing
        _defaultDeviceImagesSetup = Nothing
        _deviceStatusImagesSetup = Nothing
        _lockDown = Nothing
        _groupAccessSetup = Nothing
        _databaseMaintenanceSetup = Nothing
        _scheduledTaskSetup = Nothing
        _siteSetupReport = Nothing
        _systemLogReportPage = Nothing
        _credentialActiveOrExpiredReportPage = Nothing
        _credentialUnusedSinceReportPage = Nothing
        _doorAccessGrantedReportPage = Nothing
        _doorInOutSummaryReport = Nothing
        _doorAccessSummaryReport = Nothing
        _totalPeopleByHourReportPage = Nothing
        _transactionResponsePage = Nothing

        ' The SoftwareRegistered handler attached in SaveButton_Click is removed before the field
        ' is reset. Otherwise the discarded page would still hold a delegate to this window and
        ' could still raise the event into SoftwareWasRegistered.
        If _softwareRegistrationPage IsNot Nothing Then RemoveHandler _softwareRegistrationPage.SoftwareRegistered, AddressOf SoftwareWasRegistered
        _softwareRegistrationPage = Nothing

        _bulkUpdatePage = Nothing
        _bulkPrintCardsPage = Nothing
        _alarmWatchSetup = Nothing
        _memoryViewer = Nothing
        _blockLoadPage = Nothing
        _ePlexDoorAccessReport = Nothing
        _userPreferencePage = Nothing
        _koneGlobalMaskSetup = Nothing
        _mainPage = Nothing

    End Sub


End Class
