Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Deployment.Application
Imports System.Net.NetworkInformation
Imports System.Security.Principal
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Imports VB = Microsoft.VisualBasic
Imports System.DirectoryServices.AccountManagement
Imports System.Management
Imports System.Data.SqlClient.SqlCredential

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Shared, so every MainWindow instance and every CommandBinding that names it share one
    ''' command object. WPF routes it up the element tree from the focused element to the nearest
    ''' binding.
    ''' </summary>
    Public Shared PanelStatusCommand As New RoutedCommand()
    ''' <summary>
    ''' Work started on a BackgroundWorker runs off the UI thread. Its DoWork handler must not touch
    ''' window controls directly. Progress and completion events return to the thread that started
    ''' the worker.
    ''' </summary>
    Private _languageSwitchBGWorker As BackgroundWorker
    Private _systemHealthBGWorker As BackgroundWorker
    ''' <summary>
    ''' This flag belongs to this window instance and starts False, so a new MainWindow begins with
    ''' it cleared.
    ''' </summary>
    Private _registrationWasDisplayed As Boolean = False
    Private _bubbleBar As BubbleBarMenuManager
    Private _user As IPrincipal
    Private _clickSenderPopup As Primitives.Popup

    ''' <summary>
    ''' Because these page fields are WithEvents, any Handles clause on them attaches only to the
    ''' object the field holds at that moment. Assigning a new page moves the handlers to it.
    ''' Setting the field to Nothing detaches them, and the old page then stops reaching this
    ''' window.
    ''' </summary>
    Private WithEvents _personSearchPage As PersonSearch
    Private WithEvents _personPage As PersonPage
    Private WithEvents _siteSearchPage As SiteSearchPage
    Private WithEvents _userSearchPage As UserSearch
    Private WithEvents _userPage As UserPage
    Private WithEvents _statusPage As StatusDock
    Private WithEvents _mainPage As MainPage
    Private WithEvents _commonOptionalFieldSetup As OptionalFieldSetup
    Private WithEvents _masterHolidaySetup As MasterHolidaySetup
    Private WithEvents _globalCardTemplateSetup As CardTemplateEditor
    Private WithEvents _hardwareSetup As Hardware
    Private WithEvents _siteInformation As SiteInformation
    Private WithEvents _groupSetup As GroupSetup
    Private WithEvents _assignSiteOptionalField As SiteOptionalFieldAssignment
    Private WithEvents _siteHolidaySetup As SiteHolidaySetup
    Private WithEvents _soundSetup As SoundSetup
    Private WithEvents _prioritySetup As PrioritySetup
    Private WithEvents _deviceImageSetup As DeviceImageSetup
    Private WithEvents _timeZoneSetup As TimeZoneSetup
    Private WithEvents _assignTimeZones As AssignTimeZones
    Private WithEvents _activeMapSetup As ActiveMapTemplateEditor
    Private WithEvents _transactionSetup As TransactionSetup
    Private WithEvents _groupStatusReportPage As GroupStatusReportPage
    Private WithEvents _groupAccessReport As GroupAccessReport
    Private WithEvents _deletedPeopleReportPage As DeletedPeopleReportPage
    Private WithEvents _peopleInformationReport As PeopleInformationReport
    Private WithEvents _visitorInformationReport As VisitorInformationReport
    Private WithEvents _visitReport As VisitReport
    Private WithEvents _personReaderAccessReport As PersonReaderAccessReport
    Private WithEvents _timeZoneAssignmentReport As TimeZoneAssignmentReport
    Private WithEvents _transactionReportPage As TransactionReportPage
    Private WithEvents _readerAccessReport As ReaderAccessReport
    Private WithEvents _present3Setup As PresentReader
    Private WithEvents _applicationUtilities As ApplicationUtilities
    Private WithEvents _importPeopleSetup As ImportPeopleSetup
    Private WithEvents _exportPeopleSetup As ExportPeopleSetup
    Private WithEvents _holidayReports As HolidayReports

    ''' <summary>
    ''' These are device-independent units of 1/96 inch, not physical pixels, so 1024 by 768 shrinks
    ''' or grows with the display's DPI setting. Because they are Public Const, other assemblies
    ''' copy the values in when they compile. A change reaches them only after they are rebuilt.
    ''' </summary>
    Public Const AURORAMINHEIGHT As Double = 768.0
    Public Const AURORAMINWIDTH As Double = 1024.0

    ''' <summary>
    ''' A DispatcherTimer raises Tick on its dispatcher's UI thread. Tick handlers can update
    ''' controls directly, but slow work inside them freezes the window until it returns.
    ''' </summary>
    Private _healthProblemsTimer As DispatcherTimer

    ''' <summary>
    ''' These control fields are WithEvents so that Handles clauses can bind to them. Their events
    ''' reach this class only while the field refers to the live control.
    ''' </summary>
    Friend WithEvents MainDockPanel As Grid
    Friend WithEvents TopBar As Grid
    Friend WithEvents ClickableGlobe As Button
    Friend WithEvents GlobeImage As Image
    ''' <summary>
    ''' This field is named Popup, so inside this class a bare "Popup" means the field, not the
    ''' type. Declarations that need the Popup type must therefore use a qualified name, as this
    ''' line, the one before it and CurrentSitesPopup do.
    ''' </summary>
    Friend WithEvents Popup As System.Windows.Controls.Primitives.Popup
    Friend WithEvents SubmenuBorder As Border
    Friend WithEvents HealthProblemsItemsControl As ItemsControl
    Friend WithEvents NewTransactions As TextBlock
    Friend WithEvents OldDbHealthProblem As TextBlock
    Friend WithEvents NumberOfInactivePanelsText As TextBlock
    Friend WithEvents NumberOfLowBatteriesText As TextBlock
    Friend WithEvents PanelConnectionCount As TextBlock
    Friend WithEvents HealthProblemsSoftwareRegistrationText As TextBlock
    Friend WithEvents DatabaseSizeTextBlock As TextBlock
    Friend WithEvents NoBackupHealthProblem As TextBlock
    Friend WithEvents IsRegisteredInfo As TextBlock
    Friend WithEvents DatabaseConnection As TextBlock
    Friend WithEvents PageTitle As TextBlock
    Friend WithEvents UserOptionsSection As StackPanel
    Friend WithEvents MenuToggle As ToggleButton
    Friend WithEvents WorkingSitesCountImage As Image
    Friend WithEvents UserWorkingSitesItem As MenuItem
    Friend WithEvents CurrentWorkingSitesManager As ManageCurrentWorkingSites
    Friend WithEvents UserPreferencesItem As MenuItem
    Friend WithEvents ResetStatusWindowItem As MenuItem
    Friend WithEvents LanguageOpts As MenuItem
    Friend WithEvents ToolsItem As MenuItem
    Friend WithEvents ToolsNetworkConnItem As MenuItem
    Friend WithEvents ToolsWindowServicesItem As MenuItem
    Friend WithEvents ToolsDeviceManagerItem As MenuItem
    Friend WithEvents ToolsEventViewerItem As MenuItem
    Friend WithEvents ToolsWindowsFirewallItem As MenuItem
    Friend WithEvents ToolsWindowsSysInfoItem As MenuItem
    Friend WithEvents HelpItem As MenuItem
    Friend WithEvents AuroraHelpItem As MenuItem
    Friend WithEvents DemonstrationItem As MenuItem
    Friend WithEvents AboutItem As MenuItem
    Friend WithEvents QuitItem As MenuItem
    Friend WithEvents CurrentSitesInfo As Expander
    Friend WithEvents CurrentSitesText As TextBlock
    Friend WithEvents CurrentSitesPopup As System.Windows.Controls.Primitives.Popup
    Friend WithEvents CurrentSitesPopupContent As Border
    Friend WithEvents CurrentSiteDetails As ItemsControl
    Friend WithEvents ContentFrame As Frame
    Friend WithEvents BottomBar As Grid
    Friend WithEvents RefreshAndLastUpdateDetails As StackPanel
    Friend WithEvents RefreshButton As Button
    Friend WithEvents SaveExitButtons As StackPanel
    Friend WithEvents SaveButton As Button
    Friend WithEvents BackButton As Telerik.Windows.Controls.RadSplitButton
    Friend WithEvents LoginControls As Grid
    Friend WithEvents LoginSection As Grid
    Friend WithEvents UserNamelbl As Label
    Friend WithEvents UserName As TextBox
    Friend WithEvents Passwordlbl As Label
    Friend WithEvents UserPassword As PasswordBox
    Friend WithEvents NewPasswordlbl As Label
    Friend WithEvents NewPassword As PasswordBox
    Friend WithEvents ReenterPasswordlbl As Label
    Friend WithEvents ReenterPassword As PasswordBox
    Friend WithEvents LoginButton As Button
    Friend WithEvents LoginMessage As TextBlock
    Friend WithEvents BubbleBarSection As Grid
    Friend WithEvents MainPageLargeToolTip As Grid
    Friend WithEvents HighlightedItemFeature As TextBlock
    Friend WithEvents HighlightedItemDetails As TextBlock
    Friend WithEvents BubbleBarMenu As BubbleBarMenu

#Region "Application Events"

    Public Event PropertyChanged As PropertyChangedEventHandler
#End Region

End Class
