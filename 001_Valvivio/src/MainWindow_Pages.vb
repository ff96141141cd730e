' Holds the main window's lazily created objects: a health problem timer, the person, user, site
' and main pages, utilities, setup pages, lock down, database maintenance and bulk pages. Each
' getter builds its object on first read and returns the cached one afterwards, so state persists
' between visits. Search pages are built around their detail page, and database maintenance tab
' events switch the window's update controls on or off.
Partial Class MainWindow

#Region "Health Problems"
    ''' <summary>
    ''' The first read starts polling. The check runs once straight away, and after that the timer
    ''' raises CheckHealthProblems every 30 seconds on the dispatcher thread.
    ''' </summary>
    Private ReadOnly Property HealthProblemsTimer As System.Windows.Threading.DispatcherTimer
        Get
            If _healthProblemsTimer Is Nothing Then
                _healthProblemsTimer = New System.Windows.Threading.DispatcherTimer
                AddHandler _healthProblemsTimer.Tick, AddressOf CheckHealthProblems
                ' Called directly so problems appear at once rather than after the first 30-second
                ' interval. The timer is passed as neither sender nor args; the window and Nothing
                ' are.
                CheckHealthProblems(Me, Nothing)
                _healthProblemsTimer.Interval = New TimeSpan(0, 0, 30)
                _healthProblemsTimer.Start()
            End If
            Return _healthProblemsTimer
        End Get
    End Property
#End Region

#Region "Main Pages"
    Private ReadOnly Property personSearchPage As PersonSearch
        Get
            If _personSearchPage Is Nothing Then
                ' Reading personSearchPage also creates personPage if needed, and the search page
                ' receives that same shared PersonPage instance.
                _personSearchPage = New PersonSearch(personPage)
            End If
            Return _personSearchPage
        End Get
    End Property

    Private ReadOnly Property personPage As PersonPage
        Get
            If _personPage Is Nothing Then
                _personPage = New PersonPage
            End If
            Return _personPage
        End Get
    End Property

    Private ReadOnly Property siteSearchPage As SiteSearchPage
        Get
            If _siteSearchPage Is Nothing Then
                _siteSearchPage = New SiteSearchPage
            End If
            Return _siteSearchPage
        End Get
    End Property

    Private ReadOnly Property userSearchPage As UserSearch
        Get
            If _userSearchPage Is Nothing Then
                ' As with people, the user search is constructed around the cached userPage,
                ' creating that page first if it has not been read yet.
                _userSearchPage = New UserSearch(userPage)
            End If
            Return _userSearchPage
        End Get
    End Property

    Private ReadOnly Property userPage As UserPage
        Get
            If _userPage Is Nothing Then
                _userPage = New UserPage
            End If
            Return _userPage
        End Get
    End Property

    ''' <summary>
    ''' The main page is created on first read and kept for every later navigation.
    ''' </summary>
    Private ReadOnly Property mainPage As MainPage
        Get
            If _mainPage Is Nothing Then
                _mainPage = New MainPage
            End If
            Return _mainPage
        End Get
    End Property
#End Region

#Region "Application Utilities"
    Private ReadOnly Property applicationUtilities As ApplicationUtilities
        Get
            If _applicationUtilities Is Nothing Then
                _applicationUtilities = New ApplicationUtilities
            End If
            Return _applicationUtilities
        End Get
    End Property
#End Region

#Region "Present3 Setup"
    Private ReadOnly Property present3Setup As Present3Setup
        Get
            If _present3Setup Is Nothing Then
                _present3Setup = New Present3Setup
            End If
            Return _present3Setup
        End Get
    End Property
#End Region

#Region "Lock Down"
    ''' <summary>
    ''' WithEvents, so Handles clauses follow the LockDown instance assigned in the getter below.
    ''' </summary>
    Private WithEvents _lockDown As LockDown
    Private ReadOnly Property lockDown As LockDown
        Get
            If _lockDown Is Nothing Then
                _lockDown = New LockDown
            End If
            Return _lockDown
        End Get
    End Property
#End Region

#Region "Database Maintenance"
    Private WithEvents _databaseMaintenanceSetup As DatabaseMaintenanceSetup
    Private ReadOnly Property databaseMaintenanceSetup As DatabaseMaintenanceSetup
        Get
            If _databaseMaintenanceSetup Is Nothing Then
                _databaseMaintenanceSetup = New DatabaseMaintenanceSetup
                ' Both handlers are attached only at creation. Showing the backup schedule tab
                ' displays the update controls, and any other tab hides them.
                AddHandler _databaseMaintenanceSetup.BackupScheduleDisplayed, AddressOf DatabaseMaintenance_BackupScheduleDisplayed
                AddHandler _databaseMaintenanceSetup.OtherTabsDisplayed, AddressOf DatabaseMaintenance_OtherTabsDisplayed
            End If
            Return _databaseMaintenanceSetup
        End Get
    End Property

    ''' <summary>
    ''' Save and Refresh serve the scheduled backup tab only.
    ''' </summary>
    Private Sub DatabaseMaintenance_BackupScheduleDisplayed(ByVal sender As Object, ByVal e As EventArgs)
        ShowUpdateControls()
    End Sub

    ''' <summary>
    ''' Pairs with the handler above, so leaving the backup schedule tab hides the controls that tab
    ''' displayed.
    ''' </summary>
    Private Sub DatabaseMaintenance_OtherTabsDisplayed(ByVal sender As Object, ByVal e As EventArgs)
        HideUpdateControls()
    End Sub
#End Region

#Region "Bulk Pages"
    ''' <summary>
    ''' The bulk update and bulk card printing pages are each built on first read and reused
    ''' afterwards. Their WithEvents fields let Handles clauses bind to their events.
    ''' </summary>
    Private WithEvents _bulkUpdatePage As BulkUpdatePage
    Private ReadOnly Property bulkUpdatePage As BulkUpdatePage
        Get
            If _bulkUpdatePage Is Nothing Then
                _bulkUpdatePage = New BulkUpdatePage
            End If
            Return _bulkUpdatePage
        End Get
    End Property

    Private WithEvents _bulkPrintCardsPage As BulkPrintCardsPage
    Private ReadOnly Property bulkPrintCardsPage As BulkPrintCardsPage
        Get
            If _bulkPrintCardsPage Is Nothing Then
                _bulkPrintCardsPage = New BulkPrintCardsPage
            End If
            Return _bulkPrintCardsPage
        End Get
    End Property
#End Region

End Class
