' Lazily builds the credential, door and ePlex door access report pages, with one property per
' page. Each getter creates its page the first time it is read and returns the cached instance
' afterwards, so a page keeps its state between visits. Every backing field is WithEvents, so
' Handles clauses written against it attach to whatever instance is assigned.
Partial Public Class MainWindow

#Region "Transactions Reports"
#Region "Credential Reports"
    ''' <summary>
    ''' Stays Nothing until credentialActiveOrExpiredReportPage is first read, and the getter below
    ''' is the only place in this file that assigns it.
    ''' </summary>
    Private WithEvents _credentialActiveOrExpiredReportPage As CredentialActiveOrExpiredReportPage
    Private ReadOnly Property credentialActiveOrExpiredReportPage As CredentialActiveOrExpiredReportPage
        Get
            ' The Nothing check limits construction to one run. Every later read skips it and
            ' returns the page built the first time.
            If _credentialActiveOrExpiredReportPage Is Nothing Then
                _credentialActiveOrExpiredReportPage = New CredentialActiveOrExpiredReportPage
            End If
            Return _credentialActiveOrExpiredReportPage
        End Get
    End Property

    ''' <summary>
    ''' Backing field for the unused-since credential report. The page is created on first access,
    ''' and its events can bind through Handles clauses.
    ''' </summary>
    Private WithEvents _credentialUnusedSinceReportPage As CredentialUnusedSinceReportPage
    Private ReadOnly Property credentialUnusedSinceReportPage As CredentialUnusedSinceReportPage
        Get
            If _credentialUnusedSinceReportPage Is Nothing Then
                _credentialUnusedSinceReportPage = New CredentialUnusedSinceReportPage
            End If
            Return _credentialUnusedSinceReportPage
        End Get
    End Property
#End Region

#Region "Door Reports"
    ''' <summary>
    ''' Holds the access granted door report page once it has been built. The property below fills
    ''' it on first read only.
    ''' </summary>
    Private WithEvents _doorAccessGrantedReportPage As DoorAccessGrantedReportPage
    Private ReadOnly Property doorAccessGrantedReportPage As DoorAccessGrantedReportPage
        Get
            If _doorAccessGrantedReportPage Is Nothing Then
                _doorAccessGrantedReportPage = New DoorAccessGrantedReportPage
            End If
            Return _doorAccessGrantedReportPage
        End Get
    End Property

    ''' <summary>
    ''' Caches the door in/out summary report. It is built on first read and shared by every later
    ''' caller.
    ''' </summary>
    Private WithEvents _doorInOutSummaryReport As DoorInOutSummaryReport
    Private ReadOnly Property doorInOutSummaryReport As DoorInOutSummaryReport
        Get
            If _doorInOutSummaryReport Is Nothing Then
                _doorInOutSummaryReport = New DoorInOutSummaryReport
            End If
            Return _doorInOutSummaryReport
        End Get
    End Property

    ''' <summary>
    ''' Caches the door access summary report. Its first read constructs it, and later reads get the
    ''' same object.
    ''' </summary>
    Private WithEvents _doorAccessSummaryReport As DoorAccessSummaryReport
    Private ReadOnly Property doorAccessSummaryReport As DoorAccessSummaryReport
        Get
            If _doorAccessSummaryReport Is Nothing Then
                _doorAccessSummaryReport = New DoorAccessSummaryReport
            End If
            Return _doorAccessSummaryReport
        End Get
    End Property

    ''' <summary>
    ''' Caches the hourly people total report page, which is created once when first requested.
    ''' </summary>
    Private WithEvents _totalPeopleByHourReportPage As TotalPeopleByHourReportPage
    Private ReadOnly Property totalPeopleByHourReportPage As TotalPeopleByHourReportPage
        Get
            If _totalPeopleByHourReportPage Is Nothing Then
                _totalPeopleByHourReportPage = New TotalPeopleByHourReportPage
            End If
            Return _totalPeopleByHourReportPage
        End Get
    End Property
#End Region

#Region "EPlex Door Access Reports"
    ''' <summary>
    ''' Caches the ePlex door access report. It is built only when EPlexDoorAccessReport is first
    ''' read.
    ''' </summary>
    Private WithEvents _ePlexDoorAccessReport As EPlexDoorAccessReport
    Private ReadOnly Property EPlexDoorAccessReport As EPlexDoorAccessReport
        Get
            If _ePlexDoorAccessReport Is Nothing Then
                _ePlexDoorAccessReport = New EPlexDoorAccessReport
            End If
            Return _ePlexDoorAccessReport
        End Get
    End Property
#End Region

#End Region

End Class
