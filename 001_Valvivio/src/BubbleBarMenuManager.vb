Imports System.Collections.Specialized
Imports System.Threading

''' <summary>
''' Builds the main menu for the signed-in user: one top-level item per group, each holding the
''' entries whose DetailsKey MainWindow.BubbleBarMenuItem_Click opens. An entry is listed only
''' when the user holds the role its page checks; a group with no entries is left out. Maps and
''' video devices of the working sites are listed by name with the object as DataContext. A new
''' manager is built for every rebuild; MenuChanged tells the window that the working sites, their
''' maps or their video devices were added to or removed from.
''' </summary>
Friend Class BubbleBarMenuManager

    Public Event MenuChanged()

    Private _menuItems As New List(Of BubbleBarMenuItem)

    ''' <summary>
    ''' Group key, then the entry keys with the role each needs (Nothing: no role needed): the role
    ''' the page itself checks where it checks one, otherwise the View- role of its area, and Master
    ''' for the application-wide tools.
    ''' </summary>
    Private Shared ReadOnly _groups As New List(Of KeyValuePair(Of String, String(,))) From {
        New KeyValuePair(Of String, String(,))("People", {
            {"ManagePeople", "View-People"},
            {"AddPerson", "Add-People"},
            {"BulkUpdate", "Edit-People"},
            {"BulkPrintCards", "CanPrint"},
            {"ImportPeople", "CanImport"},
            {"ExportPeople", "View-People"}}),
        New KeyValuePair(Of String, String(,))("Monitoring", {
            {"Status", Nothing},
            {"TransactionResponse", "View-TransactionResponse"},
            {"Lockdown", "CanLockdown"}}),
        New KeyValuePair(Of String, String(,))("Configuration", {
            {"SiteInformationSetup", "View-SiteInformation"},
            {"HardwareSetup", "View-Hardware"},
            {"SoundSetup", "View-SiteInformation"},
            {"PrioritySetup", "View-SiteInformation"},
            {"TransactionSetup", "View-SiteInformation"},
            {"SiteOptionalFieldAssignment", "Edit-OptionalFields"},
            {"GroupSetup", "View-Groups"},
            {"GroupAccessLevelsSetup", "View-Groups"},
            {"TimeZoneSetup", "View-TimeZones"},
            {"AssignTimeZones", "View-TimeZones"},
            {"SiteHolidaySetup", "View-Holidays"},
            {"Present3Setup", "View-Hardware"},
            {"DeviceImageSetup", "Add-DeviceImages"},
            {"ActiveMapTemplateEditor", "Add-Maps"},
            {"KONEGlobalMaskSetup", "View-Hardware"},
            {"UserSetup", "View-Users"},
            {"CommonOptionalFields", "Edit-OptionalFields"},
            {"MasterHolidays", "View-Holidays"},
            {"GlobalCardTemplateSetup", "Add-CardTemplates"},
            {"DefaultDeviceImages", "Add-DeviceImages"},
            {"DeviceStatusImages", "Add-DeviceImages"},
            {"CustomTransactionName", "Master"},
            {"AlarmWatchSetup", "Edit-AlarmWatch"},
            {"AppUtilities", "Master"},
            {"ScheduledTask", "Master"},
            {"DatabaseMaintenance", "Master"},
            {"MemoryViewer", "Master"},
            {"BlockLoadPage", "Edit-Hardware"},
            {"SoftwareRegistration", "Master"}}),
        New KeyValuePair(Of String, String(,))("Reports", {
            {"PeopleInOutReport", "CanRunReports"},
            {"CumulativeHoursReport", "CanRunReports"},
            {"DeletedPeopleReport", "CanRunReports"},
            {"CredentialActiveOrExpiredReport", "CanRunReports"},
            {"CredentialUnusedSinceReport", "CanRunReports"},
            {"DoorAccessGrantedSummaryReport", "CanRunReports"},
            {"DoorInOutSummaryReport", "CanRunReports"},
            {"DoorAccessSummaryReport", "CanRunReports"},
            {"TotalPeopleByHourReport", "CanRunReports"},
            {"GroupStatusReport", "CanRunReports"},
            {"GroupAccessReport", "CanRunReports"},
            {"HolidayReports", "CanRunReports"},
            {"PeopleInformationReport", "CanRunReports"},
            {"VisitorInformationReport", "CanRunReports"},
            {"VisitReport", "CanRunReports"},
            {"PersonReaderAccessReport", "CanRunReports"},
            {"ScheduleAssignmentReport", "CanRunReports"},
            {"ReaderAccessReport", "CanRunReports"},
            {"SiteInformationReport", "CanRunReports"},
            {"TransactionReport", "CanRunReports"},
            {"SystemLogReport", "CanRunReports"},
            {"EPlexDoorAccessReport", "CanRunReports"},
            {"GatewayInformationReport", "CanRunReports"}})}

    Public ReadOnly Property MenuItems As List(Of BubbleBarMenuItem)
        Get
            Return _menuItems
        End Get
    End Property

    ''' <summary>
    ''' Builds the items for the thread's principal. Without a ValvivioPrincipal the menu is empty.
    ''' </summary>
    Public Sub New()
        Dim user = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If user Is Nothing Then Exit Sub

        For Each group In _groups
            Dim groupItem As New BubbleBarMenuItem(MenuImage(group.Key), group.Key)
            For i = 0 To group.Value.GetUpperBound(0)
                Dim key As String = group.Value(i, 0)
                Dim role As String = group.Value(i, 1)
#If DEBUG Then
                ' BubbleBarMenuItem_Click opens the registration page only in release builds.
                If key = "SoftwareRegistration" Then Continue For
#End If
                If role Is Nothing OrElse user.IsInRole(role) Then
                    groupItem.SubMenu.Add(New BubbleBarMenuItem(key))
                End If
            Next
            If groupItem.SubMenu.Count > 0 Then _menuItems.Add(groupItem)
        Next

        ' Maps and video devices are opened by object, so their entries carry it as DataContext.
        Dim mapsItem As New BubbleBarMenuItem(MenuImage("Maps"), "Maps")
        Dim videoItem As New BubbleBarMenuItem(MenuImage("DVR"), "DVR")
        AddHandler user.Sites.CollectionChanged, AddressOf ListChanged
        For Each site As Site In user.Sites
            AddHandler site.Maps.CollectionChanged, AddressOf ListChanged
            AddHandler site.VideoDevices.CollectionChanged, AddressOf ListChanged
            For Each siteMap As Map In site.Maps
                mapsItem.SubMenu.Add(New BubbleBarMenuItem(siteMap.Name, siteMap))
            Next
            ' The video entry is three levels deep: site, then the site's devices.
            If site.VideoDevices.Count > 0 Then
                Dim siteItem As New BubbleBarMenuItem(site.Name)
                For Each device As VideoDevice In site.VideoDevices
                    siteItem.SubMenu.Add(New BubbleBarMenuItem(device.Name, device))
                Next
                videoItem.SubMenu.Add(siteItem)
            End If
        Next
        If mapsItem.SubMenu.Count > 0 Then _menuItems.Add(mapsItem)
        If videoItem.SubMenu.Count > 0 Then _menuItems.Add(videoItem)

        ' MainWindow opens the dealer's web site when this item is pressed; it has no entries.
        If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.Enterprise) Then
            _menuItems.Add(New BubbleBarMenuItem(MenuImage("Enterprise"), "Enterprise"))
        End If
    End Sub

    Private Shared Function MenuImage(ByVal key As String) As String
        Return String.Format("pack://application:,,,/Images/Menu/{0}.png", key)
    End Function

    Private Sub ListChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        RaiseEvent MenuChanged()
    End Sub

End Class
