' Routes a clicked menu entry to the feature it names. A BubbleBarMenuItem is taken from the
' sender's data context, or built from a plain MenuItem's Name, and its DetailsKey is stored as
' CurrentFeature in the application properties before a Select Case on that key runs. Most keys
' either navigate ContentFrame to a page field of the window or pass a setup page to
' siteSearchPage.Initialize. Status and map entries open or reuse separate dialog windows and put
' back the earlier CurrentFeature. Video devices either open a viewer at once or set a flag, and
' flagged vendors get a modal channel-selection dialog after the wait cursor's Using block has
' ended.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO

Imports System.Threading
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports Telerik.Windows.Controls

Imports Telerik.Windows.Controls.ScheduleView

Imports Valvivio.Data

Imports Valvivio.DAL
Imports Valvivio.DAL.DataCacheSystem
Imports Valvivio.ResourceTools

Imports System.Windows.Threading
Imports System.Windows.Controls.Primitives
Imports Valvivio.Enums

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Startup / Overview"

#Region "View Menu"

    Private Sub BubbleBarMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Database reachability is checked before anything else, so a failed check leaves
        ' CurrentFeature and the current page untouched.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' sender is typed Object, so DataContext is resolved by late binding; bubble bar entries
        ' carry their BubbleBarMenuItem as data context and are used as they are.
        Dim item = TryCast(sender.DataContext, BubbleBarMenuItem)
        If item Is Nothing Then
            ' Fallback for plain menu items: the control's Name is both the constructor argument
            ' and the DetailsKey, so a MenuItem must be named exactly like a Case label below,
            ' e.g. Name "ManagePeople" navigates to personSearchPage.
            Dim clickedMenuItem = TryCast(sender, MenuItem)

            If clickedMenuItem IsNot Nothing Then
                item = New BubbleBarMenuItem(clickedMenuItem.Name)
                item.DetailsKey = clickedMenuItem.Name
            End If
        End If

        ' Neither path gave an item (no BubbleBarMenuItem context and the sender is not a
        ' MenuItem), so the click is ignored before CurrentFeature is touched.
        If item Is Nothing Then Exit Sub
        ' Saved so that features shown in their own windows (Status, maps, the Status error path)
        ' can restore CurrentFeature to whatever the main frame was showing.
        Dim previousFeature As Object = Application.Current.Properties!CurrentFeature
        ' These flags defer the four channel-selection dialogs until after End Using, so the modal
        ' dialogs run once the WaitCursor has been disposed.
        Dim openAvigilonSelection As Boolean = False
        Dim openONSSISelection As Boolean = False
        Dim openSalientSelection As Boolean = False
        Dim openHikvisionSelection As Boolean = False

        ' The WaitCursor is disposed at End Using on every route out of the Select, including Exit
        ' Select and the Return in the Status branch.
        Using ws = New WaitCursor
            ' Set before the switch, so every branch runs with the new key recorded; only the
            ' Status and map branches put the previous value back.
            Application.Current.Properties!CurrentFeature = item.DetailsKey
            Select Case item.DetailsKey
                Case "ManagePeople"
                    ContentFrame.Navigate(personSearchPage)

                Case "AddPerson"
                    ' AddPerson needs Thread.CurrentPrincipal to be a ValvivioPrincipal (CType
                    ' throws otherwise) that exposes a People source.
                    If CType(Thread.CurrentPrincipal, ValvivioPrincipal).People IsNot Nothing Then
                        Dim shouldOpenPerson As Boolean = True
                        ' If the person page is already shown, ConfirmExit decides whether its
                        ' current state may be replaced; otherwise Frame.Navigate's Boolean result
                        ' (False when navigation is cancelled) decides.
                        If (TypeOf ContentFrame.Content Is PersonPage) Then
                            shouldOpenPerson = personPage.ConfirmExit()
                        Else
                            shouldOpenPerson = ContentFrame.Navigate(personPage)
                        End If
                        ' When refused, the page keeps its current data, while CurrentFeature
                        ' still reads AddPerson.
                        If Not (shouldOpenPerson) Then
                            Exit Select
                        End If
                        Try
                            ' The paging source is cleared first, then a newly created person from
                            ' People.Create becomes the page's DataContext.
                            personPage.SetPagingSource(Nothing)
                            personPage.DataContext = (CType(Thread.CurrentPrincipal, ValvivioPrincipal).People.Create)
                        Catch exception As ValvivioDatabaseConnectionLostException
                            MessageBox.Show(CStr(GetResource("DatabaseConnectionAddFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        End Try
                    Else
                        ' Reached when the principal has no People source; a message appears only
                        ' if DatabaseState.CanConnect is now false, otherwise the click does
                        ' nothing visible.
                        If Not DatabaseState.CanConnect Then
                            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If


                #Region "Configuration"

                Case "SiteInformationSetup"
                    ' These setup pages are not navigated to directly: siteSearchPage.Initialize
                    ' receives the target page together with ContentFrame, and every later case
                    ' that calls Initialize follows the same route.
                    siteSearchPage.Initialize(siteInformation, ContentFrame)

                Case "HardwareSetup"
                    siteSearchPage.Initialize(hardwareSetup, ContentFrame)

                Case "SoundSetup"
                    siteSearchPage.Initialize(soundSetup, ContentFrame)

                Case "PrioritySetup"
                    siteSearchPage.Initialize(prioritySetup, ContentFrame)

                Case "TransactionSetup"
                    siteSearchPage.Initialize(transactionSetup, ContentFrame)

                Case "SiteOptionalFieldAssignment"
                    siteSearchPage.Initialize(assignSiteOptionalField, ContentFrame)

                Case "GroupSetup"
                    siteSearchPage.Initialize(groupSetup, ContentFrame)

                Case "GroupAccessLevelsSetup"
                    siteSearchPage.Initialize(groupAccessSetup, ContentFrame)

                Case "TimeZoneSetup"
                    siteSearchPage.Initialize(timeZoneSetup, ContentFrame)

                Case "AssignTimeZones"
                    siteSearchPage.Initialize(assignTimeZones, ContentFrame)

                Case "SiteHolidaySetup"
                    siteSearchPage.Initialize(siteHolidaySetup, ContentFrame)

                Case "Present3Setup"
                    siteSearchPage.Initialize(present3Setup, ContentFrame)

                Case "DeviceImageSetup"
                    siteSearchPage.Initialize(deviceImageSetup, ContentFrame)

                Case "ActiveMapTemplateEditor"
                    siteSearchPage.Initialize(activeMapSetup, ContentFrame)

                Case "UserSetup"
                    ' Cases that call ContentFrame.Navigate show their page directly, without
                    ' passing through siteSearchPage.
                    ContentFrame.Navigate(userSearchPage)

                Case "CommonOptionalFields"
                    ContentFrame.Navigate(optionalFieldSetup)

                Case "MasterHolidays"
                    ContentFrame.Navigate(masterHolidaySetup)

                Case "GlobalCardTemplateSetup"
                    ContentFrame.Navigate(globalCardTemplateSetup)

                Case "AppUtilities"
                    ContentFrame.Navigate(applicationUtilities)

                Case "DefaultDeviceImages"
                    ContentFrame.Navigate(defaultDeviceImagesSetup)

                Case "DeviceStatusImages"
                    ContentFrame.Navigate(deviceStatusImagesSetup)

                Case "CustomTransactionName"
                    ContentFrame.Navigate(customTransactionNameSetup)

                Case "ImportPeople"
                    ContentFrame.Navigate(importPeopleSetup)

                Case "ExportPeople"
                    ContentFrame.Navigate(exportPeopleSetup)

                Case "Lockdown"
                    siteSearchPage.Initialize(lockDown, ContentFrame)

                Case "DatabaseMaintenance"
                    ContentFrame.Navigate(databaseMaintenanceSetup)

                Case "ScheduledTask"
                    ContentFrame.Navigate(scheduledTaskSetup)

                Case "AlarmWatchSetup"
                    ContentFrame.Navigate(alarmWatchSetup)

                Case "MemoryViewer"
                    siteSearchPage.Initialize(MemoryViewer, ContentFrame)

                    '--------------------------------------UserPreferences
                Case "UserPreferencesItem"
                    ContentFrame.Navigate(userPreferencePage)


                #End Region

                Case "Status"
                    ' Searches all open application windows for a ValvivioDialogWindow hosting a
                    ' StatusDock; the loop has no Exit For, so with several matches the last one
                    ' found is used.
                    Dim statusWindow As ValvivioDialogWindow = Nothing
                    For Each win In Application.Current.Windows
                        If (TypeOf win Is ValvivioDialogWindow AndAlso TypeOf DirectCast(win, ValvivioDialogWindow).Content Is StatusDock) Then
                            statusWindow = DirectCast(win, ValvivioDialogWindow)
                        End If
                    Next
                    ' No Status window exists yet: one is built with manual position and
                    ' SizeToContent.Manual, so the window does not size itself to the dock's
                    ' content.
                    If (statusWindow Is Nothing) Then
                        statusWindow = New ValvivioDialogWindow
                        statusWindow.WindowStartupLocation = WindowStartupLocation.Manual
                        statusWindow.SizeToContent = SizeToContent.Manual
                        statusWindow.Title = CStr(GetResource("Status", Nothing))
                        statusWindow.Content = New StatusDock(statusWindow)

                        ' ValvivioWindowClosed is attached to the Status window's Closed event;
                        ' the map windows created below get no such handler.
                        AddHandler statusWindow.Closed, AddressOf ValvivioWindowClosed

                        ' Show may throw while the dock loads; the Catch separates a lost database
                        ' from an unusable saved layout.
                        Try
                            statusWindow.Show()
                        Catch ex As Exception
                            ' Database gone: report it, restore CurrentFeature and Return, which
                            ' still disposes the WaitCursor through Using and skips the channel
                            ' checks, whose flags are all False on this path.
                            If Not DatabaseState.CanConnect Then
                                MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                Application.Current.Properties!CurrentFeature = previousFeature
                                Return
                            End If
                            ' Otherwise the saved SerializedStatusLayout in the user's preferences
                            ' is cleared, the user is told, and a fresh StatusDock is shown again;
                            ' a failure on this second Show is not caught here.
                            Dim principal As ValvivioPrincipal = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)
                            principal.Preferences.SerializedStatusLayout = Nothing
                            MessageBox.Show(CStr(GetResource("InvalidStatusLayoutMessage", Nothing)), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                            statusWindow.Content = New StatusDock(statusWindow)
                            statusWindow.Show()
                        End Try
                    Else
                        ' An existing Status window is restored from minimized and brought to the
                        ' front, so repeated clicks reuse one window instead of opening another.
                        If statusWindow.WindowState = WindowState.Minimized Then
                            statusWindow.WindowState = WindowState.Normal
                        End If
                        statusWindow.Activate()
                    End If
                    ' Status lives in its own window, so the feature recorded before the click is
                    ' put back for the main frame.
                    Application.Current.Properties!CurrentFeature = previousFeature

                #Region "Reports"

                #Region "Overview"

                Case "PeopleInOutReport"
                    ContentFrame.Navigate(peopleInOutReport)

                Case "CumulativeHoursReport"
                    ContentFrame.Navigate(cumulativeHoursReport)

                Case "DeletedPeopleReport"
                    ContentFrame.Navigate(deletedPeopleReportPage)

                Case "CredentialActiveOrExpiredReport"
                    ContentFrame.Navigate(credentialActiveOrExpiredReportPage)

                Case "CredentialUnusedSinceReport"
                    ContentFrame.Navigate(credentialUnusedSinceReportPage)

                Case "DoorAccessGrantedSummaryReport"
                    ContentFrame.Navigate(doorAccessGrantedReportPage)

                Case "DoorInOutSummaryReport"
                    ContentFrame.Navigate(doorInOutSummaryReport)

                Case "DoorAccessSummaryReport"
                    ContentFrame.Navigate(doorAccessSummaryReport)

                Case "TotalPeopleByHourReport"
                    ContentFrame.Navigate(totalPeopleByHourReportPage)

                Case "GroupStatusReport"
                    ContentFrame.Navigate(groupStatusReportPage)

                Case "GroupAccessReport"
                    ContentFrame.Navigate(groupAccessReport)

                Case "HolidayReports"
                    ContentFrame.Navigate(holidayReports)

                Case "PeopleInformationReport"
                    ContentFrame.Navigate(peopleInformationReport)

                Case "VisitorInformationReport"
                    ContentFrame.Navigate(visitorInformationReport)

                Case "VisitReport"
                    ContentFrame.Navigate(visitReport)

                Case "PersonReaderAccessReport"
                    ContentFrame.Navigate(personReaderAccessReport)
                ' Key and field names differ here: ScheduleAssignmentReport shows the
                ' timeZoneAssignmentReport page.
                Case "ScheduleAssignmentReport"
                    ContentFrame.Navigate(timeZoneAssignmentReport)

                Case "ReaderAccessReport"
                    ContentFrame.Navigate(readerAccessReport)

                #End Region

                Case "SiteInformationReport"
                    ContentFrame.Navigate(siteSetupReport)

                Case "TransactionReport"
                    ContentFrame.Navigate(transactionReportPage)

                Case "SystemLogReport"
                    ContentFrame.Navigate(systemLogReportPage)

                Case "TransactionResponse"
                    ContentFrame.Navigate(transactionResponsePage)

                Case "BulkUpdate"
                    ContentFrame.Navigate(bulkUpdatePage)

                Case "BulkPrintCards"
                    ContentFrame.Navigate(bulkPrintCardsPage)

#If Not DEBUG Then
                ' Compiled only in non-DEBUG builds; in a DEBUG build this key falls to Case Else,
                ' which does nothing for an item whose data context is neither a Map nor a
                ' VideoDevice.
                Case "SoftwareRegistration"
                    ContentFrame.Navigate(softwareRegistrationPage)
#End If

                #End Region

                Case "BlockLoadPage"
                    ' The page closes its dialog itself (BlockLoad_Click), so it is shown in a
                    ' BlockLoadWindow; the content is let go afterwards so the next dialog can hold it.
                    Dim blockLoadDialog As New BlockLoadWindow With {.Owner = Me, .Content = blockLoadPage}
                    ' ShowDialog blocks this handler until the window closes, still inside the
                    ' Using block, and CurrentFeature stays BlockLoadPage afterwards.
                    blockLoadDialog.ShowDialog()
                    blockLoadDialog.Content = Nothing

                #Region "Plans and Maps"

                Case "EPlexDoorAccessReport"
                    ContentFrame.Navigate(Me.EPlexDoorAccessReport)

                Case "KONEGlobalMaskSetup"
                    siteSearchPage.Initialize(koneGlobalMaskSetup, ContentFrame)

                #End Region

                Case "GatewayInformationReport"
                    ContentFrame.Navigate(gatewayInformationReportPage)

                Case Else

                    ' Case Else dispatches on the item's data rather than its key; the Map test
                    ' compares exact types with GetType Is, so a subclass of Map does not match,
                    ' while the VideoDevice test below uses TypeOf and accepts derived types.
                    If item.DataContext IsNot Nothing AndAlso item.DataContext.GetType Is GetType(Map) Then
                        Dim selectedMap As Map = DirectCast(item.DataContext, Map)
                        Dim auroraMapWindow As ValvivioDialogWindow = Nothing

                        'Does the map window already exists?
                        For Each win In Application.Current.Windows
                            ' A window is reused only if it hosts an AuroraMap whose Map compares
                            ' equal with = to the selected map; Exit For stops at the first match.
                            If (TypeOf win Is ValvivioDialogWindow AndAlso
                                    TypeOf DirectCast(win, ValvivioDialogWindow).Content Is AuroraMap AndAlso
                                    DirectCast(DirectCast(win, ValvivioDialogWindow).Content, AuroraMap).Map = selectedMap) Then
                                auroraMapWindow = DirectCast(win, ValvivioDialogWindow)
                                Exit For
                            End If
                        Next

                        If (auroraMapWindow Is Nothing) Then
                            Dim mapView As New AuroraMap
                            ' New map views are set read-only through
                            ' AuroraTemplate.ReadOnlyProperty, and Site is assigned before Load.
                            mapView.SetValue(AuroraTemplate.ReadOnlyProperty, True)
                            mapView.Site = selectedMap.Parent
                            mapView.Load(selectedMap)
                            auroraMapWindow = New ValvivioDialogWindow
                            auroraMapWindow.SizeToContent = System.Windows.SizeToContent.Manual

                            ' Window size follows the map unless the map reaches the maximized
                            ' primary screen size, in which case it is clipped to that size minus
                            ' 6 and two border widths. Example: map height 1200, maximized height
                            ' 1050, BorderWidth 1 gives 1050 − 6 − 2 = 1042; a map height of 800
                            ' stays 800.
                            If selectedMap.Height < SystemParameters.MaximizedPrimaryScreenHeight Then
                                auroraMapWindow.Height = selectedMap.Height
                            Else
                                auroraMapWindow.Height = SystemParameters.MaximizedPrimaryScreenHeight - 3 * 2 - 2 * SystemParameters.BorderWidth
                            End If

                            If selectedMap.Width < SystemParameters.MaximizedPrimaryScreenWidth Then
                                auroraMapWindow.Width = selectedMap.Width
                            Else
                                auroraMapWindow.Width = SystemParameters.MaximizedPrimaryScreenWidth - 3 * 2 - 2 * SystemParameters.BorderWidth
                            End If

                            auroraMapWindow.Title = selectedMap.Name
                            auroraMapWindow.Content = mapView
                            auroraMapWindow.Show()
                        Else
                            ' A reused window gets its Site reassigned and the map reloaded before
                            ' activation; its title and size keep the values set when it was first
                            ' created.
                            DirectCast(auroraMapWindow.Content, AuroraMap).Site = selectedMap.Parent
                            DirectCast(auroraMapWindow.Content, AuroraMap).Load(selectedMap)
                            auroraMapWindow.Activate()
                        End If

                        ' The map opens in a separate window, so CurrentFeature is restored as in
                        ' the Status case.
                        Application.Current.Properties!CurrentFeature = previousFeature
                    ElseIf item.DataContext IsNot Nothing AndAlso TypeOf item.DataContext Is VideoDevice Then
                        Dim selectedDevice = DirectCast(item.DataContext, VideoDevice)

                        If selectedDevice IsNot Nothing Then
                            ' Vendors with a direct viewer call open at once, inside the Using
                            ' block; Avigilon, ONSSI, Salient and Hikvision only set a flag
                            ' because a channel must be chosen first. The Milestone and American
                            ' Dynamics calls pass fixed arguments 1 and Date.MinValue.
                            Select Case selectedDevice.Type
                                Case VideoDeviceManufacturerEnum.Avigilon
                                    openAvigilonSelection = True
                                Case VideoDeviceManufacturerEnum.eXacqVision
                                    DisplayDVRHelper.ShowExacqDVR(selectedDevice)
                                Case VideoDeviceManufacturerEnum.Milestone
                                    DisplayDVRHelper.ShowMilestone(selectedDevice, 1, Date.MinValue)
                                Case VideoDeviceManufacturerEnum.American_Dynamics_Victor_CC5000,
                                    VideoDeviceManufacturerEnum.American_Dynamics_VideoEdge_Network_Recorder,
                                    VideoDeviceManufacturerEnum.American_Dynamics_VideoEdge_NVR_6_x,
                                    VideoDeviceManufacturerEnum.American_Dynamics_VideoEdge_VE6000Client
                                    DisplayDVRHelper.ShowOpenEye(selectedDevice, 1, Date.MinValue)
                                Case VideoDeviceManufacturerEnum.i3_International
                                    DisplayDVRHelper.Showi3InternationalDVR(selectedDevice)
                                Case VideoDeviceManufacturerEnum.ONSSI
                                    openONSSISelection = True
                                Case VideoDeviceManufacturerEnum.Valvivio_DVR
                                    DisplayDVRHelper.ShowValvivioSpecDVR(selectedDevice)
                                Case VideoDeviceManufacturerEnum.Salient_SalientSys
                                    openSalientSelection = True
                                Case VideoDeviceManufacturerEnum.Hikvision
                                    openHikvisionSelection = True
                                ' Other manufacturer values do nothing; this whole VideoDevice
                                ' branch never restores CurrentFeature, so it keeps the clicked
                                ' item's DetailsKey.
                                Case Else
                                    'Not yet supported
                            End Select
                        End If

                    End If
            End Select
        End Using

        ' Runs after End Using; item.DataContext can only be a VideoDevice here because the flag
        ' is set only in that branch. Unlike the other three, the Avigilon view model is built
        ' without the device.
        If (openAvigilonSelection = True) Then
            openAvigilonSelection = False
            Dim selectedDevice = DirectCast(item.DataContext, VideoDevice)
            Dim channelSelectionViewModel = New AvigilonChannelSelectionViewModel()
            Dim channelSelectionWindow = New ValvivioDialogWindow()
            channelSelectionWindow.Title = My.Resources.EnumResource.Avigilon
            channelSelectionWindow.DataContext = channelSelectionViewModel
            ' Each channel dialog loads a new ResourceDictionary from ValvivioDialogStyles.xaml
            ' through a pack URI on every click and takes the AvigilonChannelSelectionStyle entry,
            ' including the ONSSI, Salient and Hikvision dialogs below.
            channelSelectionWindow.Style = DirectCast(New ResourceDictionary() With {.Source = New System.Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")}("AvigilonChannelSelectionStyle"), Style)
            channelSelectionWindow.ShowDialog()
            ' ShowDialog blocks until the user closes the dialog; the viewer opens only when
            ' WasCancelled is False, using the ChannelNumber chosen in the view model.
            If channelSelectionViewModel.WasCancelled = False Then
                DisplayDVRHelper.ShowAvigilonDVR(selectedDevice, channelSelectionViewModel.ChannelNumber)
            End If
        End If

        ' Same sequence for ONSSI, with the device passed to the view model so it can offer that
        ' device's channels.
        If (openONSSISelection = True) Then
            openONSSISelection = False
            Dim selectedDevice = DirectCast(item.DataContext, VideoDevice)
            Dim channelSelectionViewModel = New ONSSIChannelSelectionViewModel(selectedDevice)
            Dim channelSelectionWindow = New ValvivioDialogWindow()
            channelSelectionWindow.Title = My.Resources.EnumResource.ONSSI
            channelSelectionWindow.DataContext = channelSelectionViewModel
            channelSelectionWindow.Style = DirectCast(New ResourceDictionary() With {.Source = New System.Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")}("AvigilonChannelSelectionStyle"), Style)
            channelSelectionWindow.ShowDialog()
            If channelSelectionViewModel.WasCancelled = False Then
                DisplayDVRHelper.ShowONSSIDVR(selectedDevice, channelSelectionViewModel.ChannelNumber)
            End If
        End If

        ' Same sequence for Salient, with the device passed to SalientChannelSelectionViewModel.
        If (openSalientSelection = True) Then
            openSalientSelection = False
            Dim selectedDevice = DirectCast(item.DataContext, VideoDevice)
            Dim channelSelectionViewModel = New SalientChannelSelectionViewModel(selectedDevice)
            Dim channelSelectionWindow = New ValvivioDialogWindow()
            channelSelectionWindow.Title = My.Resources.EnumResource.Salient
            channelSelectionWindow.DataContext = channelSelectionViewModel
            channelSelectionWindow.Style = DirectCast(New ResourceDictionary() With {.Source = New System.Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")}("AvigilonChannelSelectionStyle"), Style)
            channelSelectionWindow.ShowDialog()
            If channelSelectionViewModel.WasCancelled = False Then
                DisplayDVRHelper.ShowSalientDVR(selectedDevice, channelSelectionViewModel.ChannelNumber)
            End If
        End If

        ' Same sequence for Hikvision; ShowHikvisionDVR runs only when the dialog was not
        ' cancelled.
        If (openHikvisionSelection = True) Then
            openHikvisionSelection = False
            Dim selectedDevice = DirectCast(item.DataContext, VideoDevice)
            Dim channelSelectionViewModel = New HikvisionChannelSelectionViewModel(selectedDevice)
            Dim channelSelectionWindow = New ValvivioDialogWindow()
            channelSelectionWindow.Title = My.Resources.EnumResource.Hikvision
            channelSelectionWindow.DataContext = channelSelectionViewModel
            channelSelectionWindow.Style = DirectCast(New ResourceDictionary() With {.Source = New System.Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")}("AvigilonChannelSelectionStyle"), Style)
            channelSelectionWindow.ShowDialog()
            If channelSelectionViewModel.WasCancelled = False Then
                DisplayDVRHelper.ShowHikvisionDVR(selectedDevice, channelSelectionViewModel.ChannelNumber)
            End If
        End If
    End Sub

#End Region

#End Region

End Class
