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
    Private WithEvents _hardwareSetup As HardwareSetup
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
    Private WithEvents _present3Setup As Present3Setup
    Private WithEvents _applicationUtilities As ApplicationUtilities
    Private WithEvents _importPeopleSetup As ImportPeopleSetup
    Private WithEvents _exportPeopleSetup As ExportPeopleSetup
    Private WithEvents _holidayReports As HolidayReports

    ''' <summary>
    ''' These are device-independent units of 1/96 inch, not physical pixels, so 1024 by 768 shrinks
    ''' or grows with the display's DPI setting. Because they are Public Const, other assemblies
    ''' copy the values in when they compile. A change reaches them only after they are rebuilt.
    ''' ResolutionMessage receives the title, then the width, then the height.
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
    Friend WithEvents TopBar As Grid
    Friend WithEvents GlobeImage As Image
    Friend WithEvents SubmenuBorder As Border
    Friend WithEvents HealthProblemsItemsControl As ItemsControl
    Friend WithEvents NoBackupHealthProblem As TextBlock
    Friend WithEvents UserOptionsSection As StackPanel
    Friend WithEvents UserWorkingSitesItem As MenuItem
    ''' <summary>
    ''' The XAML names an element Popup, so inside this class a bare "Popup" means that field, not
    ''' the type. Declarations that need the Popup type use a qualified name, as this one does.
    ''' </summary>
    Friend WithEvents CurrentSitesPopup As System.Windows.Controls.Primitives.Popup
    Friend WithEvents CurrentSitesPopupContent As Border
    Friend WithEvents BottomBar As Grid
    Friend WithEvents RefreshAndLastUpdateDetails As StackPanel
    Friend WithEvents SaveExitButtons As StackPanel
    Friend WithEvents LoginControls As Grid
    Friend WithEvents LoginSection As Grid
    Friend WithEvents BubbleBarSection As Grid
    Friend WithEvents MainPageLargeToolTip As Grid

#Region "Application Events"

    Public Event PropertyChanged As PropertyChangedEventHandler
#End Region

End Class
