' Builds the report that the page's previewer shows. Each constructor overload is one report kind:
' it calls InitializeComponent, fetches a DataTable, DataSet or DataView from CreateReport (or
' receives ready data or a ready report from the caller), and fills in a report class. It links
' nested subreports through InstanceReportSource objects, and passes Telerik parameter expressions
' from the parent row to each child. Every successful path ends in SetReport, which puts the
' previewer in print-preview mode and assigns the finished report. When the data call returns
' Nothing, the constructor exits early and no report is assigned.
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports System.Threading
Imports Valvivio.ResourceTools

''' <summary>
''' Overload resolution alone decides which report is built, so no two constructors may share a
''' parameter signature. Some differ only in parameter order, such as (Integer, List(Of Guid)) for
''' credential expiry and (List(Of Guid), Integer) for door access.
''' </summary>
Public Class ReportViewerPage

    ''' <summary>
    ''' Focus goes to the previewer when the page loads, so keyboard paging and zooming reach the
    ''' report without a click first.
    ''' </summary>
    Private Sub ReportViewerPage_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.ReportPreviewer.Focus()
    End Sub

    ''' <summary>
    ''' People in/out report. The site, person and date filters and the direction value go unchanged
    ''' to CreateReport.PeopleInOut, and the single resulting table drives one PeopleInOutAll
    ''' report.
    ''' </summary>
    Public Sub New(ByVal siteIDs As List(Of Guid), ByVal personIDs As List(Of Guid), ByVal fromDate As Date, ByVal toDate As Date, ByVal direction As Integer, ByVal includeReportSettings As Boolean, ByVal reportSettings As String)
        InitializeComponent()

        Dim dt As DataTable = CreateReport.PeopleInOut(siteIDs, personIDs, fromDate, toDate, direction)

        ' A Nothing result stops the constructor before SetReport, so the previewer is left
        ' without a report source. The same early exit appears in every overload that queries
        ' CreateReport.
        If dt Is Nothing Then Exit Sub
        Dim report As New PeopleInOutAll
        report.DataSource = dt
        ' The footer shows the caller's settings text only when includeReportSettings is True.
        ' Otherwise it is hidden, so an empty settings box is never printed. Several other
        ' overloads repeat this pattern.
        If includeReportSettings Then
            report.ReportSettings.Value = reportSettings
            report.ReportFooter.Visible = True
        Else
            report.ReportFooter.Visible = False
        End If

        SetReport(report)
    End Sub

    'Report Cumulative Hours based on individual people and readers in entry
    Public Sub New(ByVal siteIDs As List(Of Guid), ByVal peopleIDs As List(Of Guid), ByVal readerIDs As List(Of Guid), ByVal fromDate As Date, ByVal toDate As Date, ByVal includeReportSettings As Boolean, ByVal reportSettings As String)
        InitializeComponent()

        ' The DataSet must contain the tables Person, DayTotals, DayDetails and Totals. Each is
        ' bound by name below, and a missing name gives that report no usable source.
        Dim ds As DataSet = CreateReport.CumulativeHours(siteIDs, peopleIDs, readerIDs, fromDate, toDate)

        If ds Is Nothing Then Exit Sub
        Dim reportHours As New CumulativeHours
        Dim reportDays As New CumulativeHoursDays
        Dim reportDayDetails As New CumulativeHoursDayDetails
        Dim reportTotals As New CumulativeHoursTotals
        reportHours.DataSource = ds.Tables("Person")
        reportDays.DataSource = ds.Tables("DayTotals")
        reportDayDetails.DataSource = ds.Tables("DayDetails")
        reportTotals.DataSource = ds.Tables("Totals")

        ' Nesting is Person to days to day details, with totals as a second child of Person. Each
        ' InstanceReportSource wraps an already-built report object, so the data bound above
        ' travels with it.
        reportHours.SubReportDays.ReportSource = New InstanceReportSource With {.ReportDocument = reportDays}
        ' Each parameter expression is evaluated against the parent's current row. CStr turns the
        ' PersonID value into text before it reaches the child report.
        reportHours.SubReportDays.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))

        reportDays.SubReportDayDetails.ReportSource = New InstanceReportSource With {.ReportDocument = reportDayDetails}
        reportDays.SubReportDayDetails.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
        ' Day details receive two values from the day row: the person as text, and CurrentDate
        ' without CStr, so the date value itself is passed.
        reportDays.SubReportDayDetails.ReportSource.Parameters.Add(New Parameter("CurrentDate", "= Fields.CurrentDate"))

        reportHours.SubReportTotals.ReportSource = New InstanceReportSource With {.ReportDocument = reportTotals}
        reportHours.SubReportTotals.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
        ' Totals receive the person's name as well as the ID, taken from the same Person row.
        reportHours.SubReportTotals.ReportSource.Parameters.Add(New Parameter("PersonName", "= Fields.PersonName"))

        If includeReportSettings Then
            reportHours.ReportSettings.Value = reportSettings
            reportHours.ReportFooter.Visible = True
        Else
            reportHours.ReportFooter.Visible = False
        End If

        SetReport(reportHours)
    End Sub

    ' Report Deleted People
    Public Sub New(ByVal personIDs As List(Of Guid))
        InitializeComponent()

        ' Deleted-people report. People rows are the main data source.
        Dim ds As DataSet = CreateReport.DeletedPeople(personIDs)

        If ds Is Nothing Then Exit Sub
        Dim report As New DeletedPeople
        report.DataSource = ds.Tables("People")
        ' Credentials are handed over as a whole table through a report property rather than
        ' through a subreport with parameters.
        report.Credentials = ds.Tables("Credentials")

        SetReport(report)
    End Sub

    Public Sub New(ByVal reportPeriod As Integer, ByVal siteIDs As List(Of Guid))
        InitializeComponent()

        ' The expiry period is counted forward from today. CreateReport receives the number of
        ' days, and the same number sets the printed end date.
        Dim dt As DataTable = CreateReport.CredentialActiveOrExpired(siteIDs, reportPeriod)

        If dt Is Nothing Then Exit Sub
        Dim report As New CredentialActiveOrExpired
        report.DataSource = dt
        ' With reportPeriod 30 the text reads From, today's short date, To1, then the short date
        ' 30 days after today. DateAdd with DateInterval.Day adds whole days to Date.Now.
        report.ReportPeriod.Value = String.Format("{0} {1} {2} {3}", LocalizationExtension.GetResource("From", Nothing), Date.Now.ToShortDateString(), LocalizationExtension.GetResource("To1", Nothing), DateAdd(DateInterval.Day, reportPeriod, Date.Now).ToShortDateString())
        SetReport(report)
    End Sub

    ''' <summary>
    ''' Unused-credentials report. The caller supplies the finished table and a preformatted sites
    ''' string, so no CreateReport call or Nothing check happens here.
    ''' </summary>
    Public Sub New(ByVal dt As DataTable, ByVal sites As String, ByVal reportPeriod As Integer)
        InitializeComponent()

        Dim report As New CredentialUnusedSince
        report.DataSource = dt
        ' Here the period runs backward. -1 * reportPeriod with reportPeriod 30 makes the text go
        ' from 30 days before today up to today.
        report.ReportPeriod.Value = String.Format("{0} {1} {2} {3}", LocalizationExtension.GetResource("From", Nothing), DateAdd(DateInterval.Day, -1 * reportPeriod, Date.Now).ToShortDateString(), LocalizationExtension.GetResource("To1", Nothing), Date.Now.ToShortDateString())
        ' The sites text is printed after the localized Sites label and a colon, exactly as the
        ' caller formatted it.
        report.ReportSites.Value = LocalizationExtension.GetResource("Sites", Nothing) & ": " & sites
        SetReport(report)
    End Sub

    Public Sub New(ByVal siteIDs As List(Of Guid), ByVal reportPeriod As Integer)
        InitializeComponent()

        ' Door-access-granted summary. Like the unused-credentials report, its period ends today
        ' and starts reportPeriod days earlier.
        Dim dt As DataTable = CreateReport.DoorAccessGrantedSummary(siteIDs, reportPeriod)

        If dt Is Nothing Then Exit Sub
        Dim report As New DoorAccessGrantedSummary
        report.DataSource = dt
        report.ReportPeriod.Value = String.Format("{0} {1} {2} {3}", LocalizationExtension.GetResource("From", Nothing), DateAdd(DateInterval.Day, -1 * reportPeriod, Date.Now).ToShortDateString(), LocalizationExtension.GetResource("To1", Nothing), Date.Now.ToShortDateString())
        SetReport(report)
    End Sub

    Public Sub New(ByVal siteIDs As List(Of Guid), ByVal showInactiveGroups As Boolean, ByVal includeGraph As Boolean, ByVal includeReportSettings As Boolean, ByVal reportSettings As String)
        InitializeComponent()

        ' includeGraph is passed both to CreateReport.GroupStatus and to the visibility switch
        ' below. The GroupCount table is therefore read only when the graph is requested.
        Dim ds As DataSet = CreateReport.GroupStatus(siteIDs, showInactiveGroups, includeGraph)

        If ds Is Nothing Then Exit Sub
        Dim reportSite As New GroupStatus
        reportSite.DataSource = ds.Tables("Sites")
        Dim reportGroups As New GroupStatusDetails
        reportGroups.DataSource = ds.Tables("Groups")
        ' Each site row opens the group details subreport and passes its SiteID as text.
        reportSite.SubReportDetails.ReportSource = New InstanceReportSource With {.ReportDocument = reportGroups}
        reportSite.SubReportDetails.ReportSource.Parameters.Add(New Parameter("SiteID", "= CStr(Fields.SiteID)"))
        ' When the graph is off, Graph1 is hidden and gets no data source, so the GroupCount table
        ' is never read.
        If includeGraph Then
            reportGroups.Graph1.DataSource = ds.Tables("GroupCount")
            reportGroups.Graph1.Visible = True
        Else
            reportGroups.Graph1.Visible = False
        End If

        If includeReportSettings Then
            reportSite.ReportSettings.Value = reportSettings
            reportSite.ReportFooter.Visible = True
        Else
            reportSite.ReportFooter.Visible = False
        End If
        SetReport(reportSite)
    End Sub

    Public Sub New(ByVal reportType As Integer, ByVal reportSite As Site, ByVal holidayIDs As List(Of Guid), ByVal includePastHolidays As Boolean, ByVal includeNASchedules As Boolean)
        InitializeComponent()

        ' Only report types 0, 1 and 2 are handled. Any other value falls through the Select Case
        ' without calling SetReport, leaving the previewer empty.
        Select Case reportType
            Case 0 'Holiday Listing
                Dim ds As DataSet
                ds = CreateReport.Holidays(reportSite.ID, includePastHolidays)
                If ds Is Nothing Then Exit Sub
                Dim reportHolidayListing As New HolidayListing
                Dim reportHolidayListingDetails As New HolidayListingDetails
                reportHolidayListingDetails.DataSource = ds.Tables("Holidays")
                ' The listing's details subreport gets the whole Holidays table and no parameters.
                ' The site name is set directly rather than taken from data.
                reportHolidayListing.SubReportDetails.ReportSource = New InstanceReportSource With {.ReportDocument = reportHolidayListingDetails}
                reportHolidayListing.SiteName.Value = reportSite.Name
                SetReport(reportHolidayListing)
            Case 1 'Holiday Summary
                Dim ds As DataSet
                ' Holiday summary: three levels, holiday to doors to schedules, all fed from one
                ' HolidayDetails DataSet.
                ds = CreateReport.HolidayDetails(reportSite.ID, holidayIDs, includePastHolidays, includeNASchedules)
                If ds Is Nothing Then Exit Sub
                Dim reportHolidaySummary As New HolidaySummary
                Dim reportHolidaySummaryDetails As New HolidaySummaryDetails
                Dim reportHolidaySummarySchedules As New HolidaySummarySchedules
                reportHolidaySummary.DataSource = ds.Tables("Holiday")
                reportHolidaySummaryDetails.DataSource = ds.Tables("Doors")
                reportHolidaySummarySchedules.DataSource = ds.Tables("Schedules")
                reportHolidaySummaryDetails.SubReportSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = reportHolidaySummarySchedules}
                reportHolidaySummaryDetails.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("TimeZoneID", "=CStr(Fields.TimeZoneID)"))
                ' The schedules report sits two levels below the holiday row.
                ' "=Parameters.HolidayID.Value" forwards the details report's own HolidayID
                ' parameter, which it received from the holiday row, instead of reading a field.
                reportHolidaySummaryDetails.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("HolidayID", "=Parameters.HolidayID.Value"))
                reportHolidaySummaryDetails.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("DoorID", "=CStr(Fields.DoorID)"))
                reportHolidaySummary.SubReportDetails.ReportSource = New InstanceReportSource With {.ReportDocument = reportHolidaySummaryDetails}
                ' The top link supplies that HolidayID from each Holiday row as text, completing
                ' the chain used on the line with Parameters.HolidayID.Value.
                reportHolidaySummary.SubReportDetails.ReportSource.Parameters.Add(New Parameter("HolidayID", "=CStr(Fields.HolidayID)"))
                reportHolidaySummary.SiteName.Value = reportSite.Name
                SetReport(reportHolidaySummary)
            Case 2 'Holiday Schedules
                Dim ds As DataSet
                ' Case 2 builds the same three-level HolidaySummary layout as case 1, from the
                ' same CreateReport.HolidayDetails call and arguments.
                ds = CreateReport.HolidayDetails(reportSite.ID, holidayIDs, includePastHolidays, includeNASchedules)
                If ds Is Nothing Then Exit Sub
                Dim reportHolidaySchedules As New HolidaySummary
                Dim reportHolidayScheduleDetails As New HolidaySummaryDetails
                Dim reportHolidayScheduleSchedules As New HolidaySummarySchedules
                reportHolidaySchedules.DataSource = ds.Tables("Holiday")
                reportHolidayScheduleDetails.DataSource = ds.Tables("Doors")
                reportHolidayScheduleSchedules.DataSource = ds.Tables("Schedules")
                reportHolidayScheduleDetails.SubReportSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = reportHolidayScheduleSchedules}
                reportHolidayScheduleDetails.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("TimeZoneID", "=CStr(Fields.TimeZoneID)"))
                reportHolidayScheduleDetails.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("HolidayID", "=Parameters.HolidayID.Value"))
                reportHolidayScheduleDetails.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("DoorID", "=CStr(Fields.DoorID)"))
                reportHolidaySchedules.SubReportDetails.ReportSource = New InstanceReportSource With {.ReportDocument = reportHolidayScheduleDetails}
                reportHolidaySchedules.SubReportDetails.ReportSource.Parameters.Add(New Parameter("HolidayID", "=CStr(Fields.HolidayID)"))
                reportHolidaySchedules.SiteName.Value = reportSite.Name
                SetReport(reportHolidaySchedules)
        End Select
    End Sub

    Public Sub New(ByVal peopleIDs As List(Of Guid), ByVal noSite As Boolean, ByVal siteID As Guid, ByVal detailedReport As Boolean,
                   ByVal includeOptionalFields As Boolean, ByVal includePictures As Boolean, ByVal includeComments As Boolean)
        InitializeComponent()

        ' The people report needs the current principal for its role checks. If it is not a
        ' ValvivioPrincipal, no report is set.
        Dim currentUser As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Checking the principal before any data is fetched means no query runs for a principal of
        ' another type.
        If currentUser Is Nothing Then Exit Sub

        ' detailedReport picks between the full PersonInformation layout (pictures, comments,
        ' optional fields, credentials) and the shorter PeopleList.
        If detailedReport = True Then
            Dim ds As DataSet = CreateReport.PeopleInformation(peopleIDs, noSite, siteID, includeOptionalFields, includePictures)

            If ds Is Nothing Then Exit Sub

            Dim report As New PersonInformation
            report.DataSource = ds.Tables("Person")

            Dim optionalFieldsInChart As Boolean = False
            Dim credentialsInChart As Boolean = False

            If includePictures = True Then
                report.PersonPicture.Visible = True
                ' With pictures shown, the text fields move right to leave room for the picture:
                ' name at 6 cm, the other lines at 6.5 cm. Without pictures they sit at 0 cm and 1
                ' cm. Vertical positions are the same in both cases.
                report.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Unit.Cm(6), Unit.Cm(0.5))
                report.PersonType.Location = New Telerik.Reporting.Drawing.PointU(Unit.Cm(6.5), Unit.Cm(1.5))
                report.PersonActive.Location = New Telerik.Reporting.Drawing.PointU(Unit.Cm(6.5), Unit.Cm(2.4))
                report.PersonExtendedEntry.Location = New Telerik.Reporting.Drawing.PointU(Unit.Cm(6.5), Unit.Cm(3.3))
                If includeComments Then
                    report.CommentHeader.Visible = True
                    report.Comment.Visible = True
                    report.CommentHeader.Location = New Telerik.Reporting.Drawing.PointU(Unit.Cm(6.5), Unit.Cm(4.2))
                    report.Comment.Location = New Telerik.Reporting.Drawing.PointU(Unit.Cm(6.5), Unit.Cm(4.8))
                    ' The comment width keeps the right edge the same in both layouts: 6.5 cm plus
                    ' 12.5 cm and 1 cm plus 18 cm both end at 19 cm.
                    report.Comment.Width = Unit.Cm(12.5)
                Else
                    report.CommentHeader.Visible = False
                    report.Comment.Visible = False
                End If

            Else
                report.PersonPicture.Visible = False
                report.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Unit.Cm(0), Unit.Cm(0.5))
                report.PersonType.Location = New Telerik.Reporting.Drawing.PointU(Unit.Cm(1), Unit.Cm(1.5))
                report.PersonActive.Location = New Telerik.Reporting.Drawing.PointU(Unit.Cm(1), Unit.Cm(2.4))
                report.PersonExtendedEntry.Location = New Telerik.Reporting.Drawing.PointU(Unit.Cm(1), Unit.Cm(3.3))

                If includeComments Then
                    report.CommentHeader.Visible = True
                    report.Comment.Visible = True
                    report.CommentHeader.Location = New Telerik.Reporting.Drawing.PointU(Unit.Cm(1), Unit.Cm(4.2))
                    report.Comment.Location = New Telerik.Reporting.Drawing.PointU(Unit.Cm(1), Unit.Cm(4.8))
                    report.Comment.Width = Unit.Cm(18)
                Else
                    report.CommentHeader.Visible = False
                    report.Comment.Visible = False
                End If

            End If

            ' Optional fields need both the View-OptionalFieldValues role and the caller's
            ' includeOptionalFields flag. optionalFieldsInChart stays False unless both hold, and
            ' then hides the header and table.
            If currentUser.IsInRole("View-OptionalFieldValues") Then
                If includeOptionalFields Then
                    report.OptionalFields = ds.Tables("OptionalFields")
                    optionalFieldsInChart = True
                End If
            End If
            report.OptionalFieldsHeader.Visible = optionalFieldsInChart
            report.OptionalFieldTable.Visible = optionalFieldsInChart

            ' Credentials depend only on the View-Credentials role; this overload has no flag to
            ' leave them out. Credential groups are added only when a site applies, that is when
            ' noSite is False.
            If currentUser.IsInRole("View-Credentials") Then
                report.Credentials = ds.Tables("Credentials")
                If noSite = False Then
                    report.CredentialGroups = ds.Tables("Groups")
                End If
                credentialsInChart = True
            End If
            report.CredentialsHeader.Visible = credentialsInChart
            report.CredentialTable.Visible = credentialsInChart

            SetReport(report)

        Else
            ' The short list also takes the Credentials table, with no role check on this path.
            Dim ds As DataSet = CreateReport.PeopleList(peopleIDs, noSite, siteID)

            If ds Is Nothing Then Exit Sub

            Dim report As New PeopleList
            report.DataSource = ds.Tables("People")
            report.Credentials = ds.Tables("Credentials")

            SetReport(report)
        End If
    End Sub

    Public Sub New(ByVal peopleIDs As List(Of Guid), ByVal detailedReport As Boolean, ByVal includeCredentials As Boolean, ByVal includeOptionalFields As Boolean,
                   ByVal includeVisits As Boolean, ByVal includeHistory As Boolean, ByVal includePictures As Boolean)
        InitializeComponent()

        If detailedReport = True Then
            ' VisitorInformation builds every optional table from the include flags. The branches
            ' below only attach the ones that are both requested and allowed by role.
            Dim ds As DataSet = CreateReport.VisitorInformation(peopleIDs, includeCredentials, includeOptionalFields, includeVisits, includeHistory, includePictures)
            If ds Is Nothing Then Exit Sub

            Dim visitorReport As Telerik.Reporting.Report
            ' The picture and no-picture layouts are separate report classes with the same
            ' subreport members. The two branches differ only in the class created and the CType
            ' target.
            If includePictures = True Then
                visitorReport = New VisitorInformationWithPicture
                visitorReport.DataSource = ds.Tables("Person")
                ' Credentials need both includeCredentials and the View-Credentials role of the
                ' current ValvivioPrincipal.
                If includeCredentials AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Credentials") Then
                    Dim credentialsInChart As New VisitorInformationCredentials
                    credentialsInChart.DataSource = ds.Tables("Credentials")
                    ' visitorReport is declared as the base Telerik.Reporting.Report, so CType is
                    ' needed to reach the subreport members of the concrete class.
                    CType(visitorReport, VisitorInformationWithPicture).SubReportCredentials.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = credentialsInChart}
                    CType(visitorReport, VisitorInformationWithPicture).SubReportCredentials.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                End If

                If includeOptionalFields AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-OptionalFieldValues") Then
                    Dim optionalFieldsInChart As New VisitorInformationOptionalFields
                    optionalFieldsInChart.DataSource = ds.Tables("OptionalFields")
                    CType(visitorReport, VisitorInformationWithPicture).SubReportOptionalFields.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = optionalFieldsInChart}
                    CType(visitorReport, VisitorInformationWithPicture).SubReportOptionalFields.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                End If

                If includeVisits Then
                    Dim visitsList As New VisitorInformationVisits
                    visitsList.DataSource = ds.Tables("Visits")
                    ' Scheduled visits and visit history share the VisitorInformationVisits class.
                    ' They differ only in their source tables (Visits/VisitPeople versus
                    ' History/HistoryPeople) and in the localized header text set here.
                    visitsList.VisitsHeader.Value = LocalizationExtension.GetResource("ScheduledVisits", Nothing)
                    ' The visited-people report is created inline. Each visit row passes its
                    ' VisitID as text, giving person to visits to visited people as three levels.
                    visitsList.SubReportVisitedPeople.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = New VisitorInformationVisitedPeople With {.DataSource = ds.Tables("VisitPeople")}}
                    visitsList.SubReportVisitedPeople.ReportSource.Parameters.Add(New Parameter("VisitID", "= CStr(Fields.VisitID)"))
                    CType(visitorReport, VisitorInformationWithPicture).SubReportVisits.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = visitsList}
                    CType(visitorReport, VisitorInformationWithPicture).SubReportVisits.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                End If

                If includeHistory Then
                    Dim visitHistoryList As New VisitorInformationVisits
                    visitHistoryList.DataSource = ds.Tables("History")
                    visitHistoryList.VisitsHeader.Value = LocalizationExtension.GetResource("VisitHistory", Nothing)
                    visitHistoryList.SubReportVisitedPeople.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = New VisitorInformationVisitedPeople With {.DataSource = ds.Tables("HistoryPeople")}}
                    visitHistoryList.SubReportVisitedPeople.ReportSource.Parameters.Add(New Parameter("VisitID", "= CStr(Fields.VisitID)"))
                    CType(visitorReport, VisitorInformationWithPicture).SubReportHistory.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = visitHistoryList}
                    CType(visitorReport, VisitorInformationWithPicture).SubReportHistory.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                End If
                SetReport(visitorReport)
            Else
                ' The no-picture branch repeats the same four optional subreports against
                ' VisitorInformation.
                visitorReport = New VisitorInformation
                visitorReport.DataSource = ds.Tables("Person")
                If includeCredentials AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Credentials") Then
                    Dim credentialsInChart As New VisitorInformationCredentials
                    credentialsInChart.DataSource = ds.Tables("Credentials")
                    CType(visitorReport, VisitorInformation).SubReportCredentials.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = credentialsInChart}
                    CType(visitorReport, VisitorInformation).SubReportCredentials.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                End If

                If includeOptionalFields AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-OptionalFieldValues") Then
                    Dim optionalFieldsInChart As New VisitorInformationOptionalFields
                    optionalFieldsInChart.DataSource = ds.Tables("OptionalFields")
                    CType(visitorReport, VisitorInformation).SubReportOptionalFields.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = optionalFieldsInChart}
                    CType(visitorReport, VisitorInformation).SubReportOptionalFields.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                End If

                If includeVisits Then
                    Dim visitsList As New VisitorInformationVisits
                    visitsList.DataSource = ds.Tables("Visits")
                    visitsList.VisitsHeader.Value = LocalizationExtension.GetResource("ScheduledVisits", Nothing)
                    visitsList.SubReportVisitedPeople.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = New VisitorInformationVisitedPeople With {.DataSource = ds.Tables("VisitPeople")}}
                    visitsList.SubReportVisitedPeople.ReportSource.Parameters.Add(New Parameter("VisitID", "= CStr(Fields.VisitID)"))
                    CType(visitorReport, VisitorInformation).SubReportVisits.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = visitsList}
                    CType(visitorReport, VisitorInformation).SubReportVisits.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                End If

                If includeHistory Then
                    Dim visitHistoryList As New VisitorInformationVisits
                    visitHistoryList.DataSource = ds.Tables("History")
                    visitHistoryList.VisitsHeader.Value = LocalizationExtension.GetResource("VisitHistory", Nothing)
                    visitHistoryList.SubReportVisitedPeople.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = New VisitorInformationVisitedPeople With {.DataSource = ds.Tables("HistoryPeople")}}
                    visitHistoryList.SubReportVisitedPeople.ReportSource.Parameters.Add(New Parameter("VisitID", "= CStr(Fields.VisitID)"))
                    CType(visitorReport, VisitorInformation).SubReportHistory.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = visitHistoryList}
                    CType(visitorReport, VisitorInformation).SubReportHistory.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                End If
                SetReport(visitorReport)
            End If
        Else
            ' The non-detailed visitor report is one flat table from CreateReport.VisitorList with
            ' no subreports.
            Dim dt As DataTable = CreateReport.VisitorList(peopleIDs)

            If dt Is Nothing Then Exit Sub
            Dim report As New VisitorList
            report.DataSource = dt

            SetReport(report)
        End If
    End Sub

    Public Sub New(ByVal reportType As Integer, ByVal visitStatus As Integer, ByVal fromDate As Date, ByVal toDate As Date, ByVal givenName As String, ByVal surname As String, ByVal reportOptionalField As OptionalField)
        InitializeComponent()

        ' reportType is passed to CreateReport.VisitInformation and also picks the report class
        ' below, so the returned table's shape must match the chosen case.
        Dim dt As DataTable = CreateReport.VisitInformation(reportType, visitStatus, fromDate, toDate, givenName, surname, reportOptionalField)

        If dt Is Nothing Then Exit Sub

        ' Types 0 to 4 are handled. Any other value returns without a report even though the query
        ' has already run.
        Select Case reportType
            Case 0 'Single Visit
                Dim report As New SingleVisit
                report.DataSource = dt
                SetReport(report)
            Case 1 'Returning Visit
                Dim report As New ReturningVisit
                report.DataSource = dt
                SetReport(report)
            Case 2 'Visitor by Month
                Dim report As New TotalVisitors
                report.DataSource = dt
                ' Cases 2 and 3 share the TotalVisitors class and differ only in the localized
                ' title.
                report.ReportTitle.Value = LocalizationExtension.GetResource("TotalVisitorsByMonth", Nothing)
                SetReport(report)
            Case 3 'Visitor by Week
                Dim report As New TotalVisitors
                report.DataSource = dt
                report.ReportTitle.Value = LocalizationExtension.GetResource("TotalVisitorsByWeek", Nothing)
                SetReport(report)
            Case 4 'Detailed List
                Dim report As New VisitorsList
                report.DataSource = dt
                ' The optional-field column header shows the field's name only when a field was
                ' chosen. Otherwise it is hidden.
                If reportOptionalField Is Nothing Then
                    report.OptionalFieldHeader.Visible = False
                Else
                    report.OptionalFieldHeader.Value = reportOptionalField.Name
                    report.OptionalFieldHeader.Visible = True
                End If
                SetReport(report)
        End Select

    End Sub

    Public Sub New(ByVal personID As Guid, ByVal personName As String, ByVal isActive As Boolean, ByVal siteIDs As List(Of Guid), ByVal includeSchedule As Boolean)
        InitializeComponent()

        ' The DataSet must provide Sites, Credentials and CYVORIALs, plus Schedules when
        ' includeSchedule is True.
        Dim ds As DataSet = CreateReport.PersonReaderAccess(personID, siteIDs, includeSchedule)

        If ds Is Nothing Then Exit Sub
        Dim report As New PersonReaderAccess
        report.DataSource = ds.Tables("Sites")
        report.Person.Value = personName

        ' The active state is printed as the localized enum text for Active or Inactive, not as a
        ' Boolean.
        If isActive = True Then
            report.PersonActive.Value = Utils.GetEnumResource("Active")
        Else
            report.PersonActive.Value = Utils.GetEnumResource("Inactive")
        End If

        Dim reportCredentials As New PersonReaderAccessCredentials
        ' These two are declared without instances. reportDgals is created below, but
        ' reportSchedules is only created inside the includeSchedule branch.
        Dim reportDgals As PersonReaderAccessCYVORIALs
        Dim reportSchedules As ReaderAccessSchedules

        reportCredentials.DataSource = ds.Tables("Credentials")
        ' The chain is site rows to credentials (by SiteID) to CYVORIALs rows (by SiteID and
        ' CredentialID) to optional schedules (by time zone).
        report.SubReportCredentials.ReportSource = New InstanceReportSource With {.ReportDocument = reportCredentials}
        report.SubReportCredentials.ReportSource.Parameters.Add(New Parameter("SiteID", "= CStr(Fields.SiteID)"))

        reportDgals = New PersonReaderAccessCYVORIALs
        reportDgals.DataSource = ds.Tables("CYVORIALs")
        reportCredentials.SubReportReaders.ReportSource = New InstanceReportSource With {.ReportDocument = reportDgals}
        reportCredentials.SubReportReaders.ReportSource.Parameters.Add(New Parameter("SiteID", "= CStr(Fields.SiteID)"))
        reportCredentials.SubReportReaders.ReportSource.Parameters.Add(New Parameter("CredentialID", "= CStr(Fields.CredentialID)"))

        If includeSchedule = True Then
            reportSchedules = New ReaderAccessSchedules
            reportSchedules.DataSource = ds.Tables("Schedules")
            ' The schedules report filters itself. A String parameter named TimeZone, with an
            ' empty default, plus a filter that keeps only rows whose CStr(Fields.TimeZoneID)
            ' equals it. The parent passes the same expression on its own row, so each row shows
            ' only its matching schedules.
            reportSchedules.ReportParameters.Add(New ReportParameter("TimeZone", ReportParameterType.String, ""))
            reportSchedules.Filters.Add(New Filter("=CStr(Fields.TimeZoneID)", FilterOperator.Equal, "=Parameters.TimeZone.Value"))
            reportDgals.SubReportSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = reportSchedules}
            reportDgals.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("TimeZone", "=Cstr(Fields.TimeZoneID)"))
        End If

        SetReport(report)

    End Sub

    Public Sub New(ByVal siteID As Guid, ByVal readerIDs As List(Of Guid), ByVal allReadersSelected As Boolean, ByVal reportDetails As List(Of Enums.ReportColumns), ByVal reportGroups As List(Of Enums.ReportColumns), ByVal showACU As Boolean, ByVal includeSchedule As Boolean, ByVal includePeople As Boolean, ByVal sortBySurname As Boolean, ByVal includeActiveGroups As Boolean)

        InitializeComponent()

        ' The reader-access DataSet returns the CYVORIALs table as the main rows, with Schedules
        ' and People added according to the include flags.
        Dim ds As DataSet = CreateReport.ReaderAccess(siteID, readerIDs, allReadersSelected, includeSchedule, includePeople, sortBySurname, includeActiveGroups)

        If ds Is Nothing Then Exit Sub
        Dim report As New ReaderAccess
        report.DataSource = ds.Tables("CYVORIALs")

        If includeSchedule = True Then
            Dim reportSchedules As New ReaderAccessSchedules
            reportSchedules.DataSource = ds.Tables("Schedules")
            reportSchedules.ReportParameters.Add(New ReportParameter("TimeZone", ReportParameterType.String, ""))
            ' Here the field is TimeZone_ID, matching this DataSet's column naming, while the
            ' person report above uses TimeZoneID. The filter and the parent parameter must name
            ' the same column.
            reportSchedules.Filters.Add(New Filter("=CStr(Fields.TimeZone_ID)", FilterOperator.Equal, "=Parameters.TimeZone.Value"))
            report.SubReportSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = reportSchedules}
            report.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("TimeZone", "=Cstr(Fields.TimeZone_ID)"))
        End If

        If includePeople = True Then
            Dim reportPeople As New ReaderAccessPeople
            reportPeople.DataSource = ds.Tables("People")
            ' People are matched to the parent row by Group_ID, using the same self-filter pattern
            ' as the schedules: a String parameter with an empty default and an equality filter on
            ' the text form of the ID.
            reportPeople.ReportParameters.Add(New ReportParameter("PeopleGroup", ReportParameterType.String, ""))
            reportPeople.Filters.Add(New Filter("=CStr(Fields.Group_ID)", FilterOperator.Equal, "=Parameters.PeopleGroup.Value"))
            report.SubReportPeople.ReportSource = New InstanceReportSource With {.ReportDocument = reportPeople}
            report.SubReportPeople.ReportSource.Parameters.Add(New Parameter("PeopleGroup", "=CStr(Fields.Group_ID)"))
        End If

        ' Groups are added before detail cells, and both come after the subreports are attached.
        ' All three change the same ReaderAccess instance before SetReport.
        ReaderAccessReportGroup(reportGroups, report)
        ReaderAccessReportDetails(reportDetails, showACU, report)
        SetReport(report)

    End Sub
    ''' <summary>
    ''' Builds one report group per chosen column, each with a header text box, in the order of
    ''' reportGroups. An empty list adds no groups.
    ''' </summary>
    Private Sub ReaderAccessReportGroup(ByVal reportGroups As List(Of Enums.ReportColumns), ByVal report As ReaderAccess)
        Dim leftPos As Integer = 0

        For Each Column As Enums.ReportColumns In reportGroups
            Dim reportGroup As New Telerik.Reporting.Group
            Dim reportGroupHeader As New TextBox
            Dim columnName As String = Column.ToString
            With reportGroupHeader
                ' The Reader column is shown through the user function My.ReaderName with the
                ' Reader and Direction fields. Every other column shows its field directly.
                If Column = Enums.ReportColumns.Reader Then
                    .Value = "= My.ReaderName(Fields.Reader, Fields.Direction)"
                Else
                    .Value = "=Fields." & columnName
                End If
                .Name = columnName
                .Style.Font.Name = "Arial"
                .Style.Font.Bold = True
                .Style.Font.Size = Unit.Point(12)
                .Style.Color = System.Drawing.Color.Navy
                .Width = Unit.Cm(10)
                .Height = Unit.Cm(1)
                ' leftPos is in whole centimetres, so headers step 1 cm right per level: 0, 1 and
                ' 2 cm for three groups, each 10 cm wide and 0.2 cm from the top.
                .Location = New Telerik.Reporting.Drawing.PointU(New Telerik.Reporting.Drawing.Unit(leftPos, UnitType.Cm), New Telerik.Reporting.Drawing.Unit(0.2, UnitType.Cm))
            End With

            With reportGroup
                .Name = "Group" & columnName
                ' The grouping expression uses the enum member name as a field name, so that
                ' column must exist in the CYVORIALs table.
                .Groupings.Add(New Grouping("=Fields." & columnName))
                Dim groupHeader As New GroupHeaderSection
                .GroupHeader = groupHeader
                .GroupHeader.Items.Add(reportGroupHeader)
                .GroupHeader.Height = Unit.Cm(0.6)
            End With
            report.Groups.Add(reportGroup)

            leftPos += 1
        Next
    End Sub

    ''' <summary>
    ''' Lays out one detail text box per chosen column, left to right in list order.
    ''' </summary>
    Private Sub ReaderAccessReportDetails(ByVal reportDetails As List(Of Enums.ReportColumns), ByVal showACU As Boolean, ByVal report As ReaderAccess)
        Dim leftPos As Integer = 0
        Dim columnWidth As Integer
        ' Columns narrow from 8 cm to 6 cm only when both the Door column and the ACU display are
        ' requested.
        If reportDetails.Contains(Enums.ReportColumns.Door) AndAlso showACU Then
            columnWidth = 6
        Else
            columnWidth = 8
        End If
        For Each column As Enums.ReportColumns In reportDetails
            Dim reportDetailCell As New TextBox
            With reportDetailCell
                ' The TimeZone column uses My.NoAccessTimeZone and a default colour, then two
                ' conditional rules that replace colour, size and vertical alignment for two fixed
                ' TimeZone_ID values.
                If column = Enums.ReportColumns.TimeZone Then
                    .Value = "= My.NoAccessTimeZone(Fields.TimeZone)"
                    .Style.Color = System.Drawing.Color.FromArgb(136, 183, 224)
                    Dim NoAccessRule As New Telerik.Reporting.Drawing.FormattingRule()
                    ' The filter compares text. CStr of the Guid field must produce exactly this
                    ' lowercase, hyphenated string, so the literal has to stay in that form.
                    NoAccessRule.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-0000-0000-0000-0000846e966e"""))
                    NoAccessRule.Style.Color = System.Drawing.Color.FromArgb(249, 1, 1)
                    NoAccessRule.Style.Font.Size = Unit.Point(10)
                    NoAccessRule.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
                    .ConditionalFormatting.Add(NoAccessRule)
                    Dim AllAccessRule As New Telerik.Reporting.Drawing.FormattingRule()
                    AllAccessRule.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2400-2400-2400-2400846e966e"""))
                    AllAccessRule.Style.Color = System.Drawing.Color.FromArgb(140, 181, 116)
                    AllAccessRule.Style.Font.Size = Unit.Point(10)
                    AllAccessRule.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
                    .ConditionalFormatting.Add(AllAccessRule)
                Else
                    If column = Enums.ReportColumns.Reader Then
                        .Value = "= My.ReaderName(Fields.Reader, Fields.Direction)"
                    Else
                        ' Every other column binds to the field named after the enum member. The
                        ' enum names must therefore match the column names of the CYVORIALs table.
                        .Value = "=Fields." & column.ToString
                    End If
                End If

                ' The cell name is the enum member name, so each column name appears at most once
                ' in Detail as long as reportDetails has no duplicates.
                .Name = column.ToString
                .Style.Font.Name = "Arial"
                .Style.Font.Size = Unit.Point(10)
                .Width = Unit.Cm(columnWidth)
                .Height = Unit.Cm(0.6)
                ' The x position is columnWidth times index plus a margin. At 8 cm the cells start
                ' at 2, 10 and 18 cm; at 6 cm they start at 1, 7 and 13 cm. All sit at the top of
                ' the detail section.
                If columnWidth = 8 Then
                    .Location = New Telerik.Reporting.Drawing.PointU(New Telerik.Reporting.Drawing.Unit((columnWidth * leftPos) + 2, UnitType.Cm), New Telerik.Reporting.Drawing.Unit(0, UnitType.Cm))
                Else
                    .Location = New Telerik.Reporting.Drawing.PointU(New Telerik.Reporting.Drawing.Unit((columnWidth * leftPos) + 1, UnitType.Cm), New Telerik.Reporting.Drawing.Unit(0, UnitType.Cm))
                End If
            End With
            report.Detail.Items.Add(reportDetailCell)
            leftPos += 1
        Next
    End Sub

    Public Sub New(ByVal reportSite As Site, ByVal groupIDs As List(Of Guid), ByVal allGroupsSelected As Boolean, ByVal includeReaders As Boolean, ByVal includeSchedule As Boolean, ByVal includeOptionalField As Boolean, ByVal optionalFieldID As Guid, ByVal optionalFieldName As String, ByVal sortBySurname As Boolean)
        InitializeComponent()

        ' The final False is passed as a fixed argument to CreateReport.GroupAccess. The
        ' optional-field header below is set even when includeOptionalField is False.
        Dim ds As DataSet = CreateReport.GroupAccess(reportSite.ID, groupIDs, allGroupsSelected, includeReaders, includeSchedule, includeOptionalField, optionalFieldID, sortBySurname, False)

        If ds Is Nothing Then Exit Sub
        Dim reportGroup As New GroupAccess
        reportGroup.DataSource = ds.Tables("GroupAccess")
        reportGroup.SiteName.Value = reportSite.Name
        reportGroup.OptionalFieldHeader.Value = optionalFieldName

        ' Readers are matched to each group row by Group_ID. Schedules nest under readers, so they
        ' appear only when includeReaders is also True.
        If includeReaders Then
            Dim reportReaders As New GroupAccessReaders
            reportReaders.DataSource = ds.Tables("Readers")
            reportReaders.ReportParameters.Add(New ReportParameter("Group", ReportParameterType.String, ""))
            reportReaders.Filters.Add(New Filter("=CStr(Fields.Group_ID)", FilterOperator.Equal, "=Parameters.Group.Value"))
            reportGroup.SubReportReaders.ReportSource = New InstanceReportSource With {.ReportDocument = reportReaders}
            reportGroup.SubReportReaders.ReportSource.Parameters.Add(New Parameter("Group", "=CStr(Fields.Group_ID)"))
            If includeSchedule = True Then
                Dim reportSchedules As New ReaderAccessSchedules
                reportSchedules.DataSource = ds.Tables("Schedules")
                reportSchedules.ReportParameters.Add(New ReportParameter("TimeZone", ReportParameterType.String, ""))
                reportSchedules.Filters.Add(New Filter("=CStr(Fields.TimeZone_ID)", FilterOperator.Equal, "=Parameters.TimeZone.Value"))
                reportReaders.SubReportSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = reportSchedules}
                reportReaders.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("TimeZone", "=Cstr(Fields.TimeZone_ID)"))
            End If
        End If

        SetReport(reportGroup)
    End Sub

    'Alarm Watch Report
    Public Sub New(ByVal generatedReport As AlarmWatchReportGenerator)
        InitializeComponent()
        ' The generator is already a finished report, so it is passed straight to SetReport with
        ' no data call.
        SetReport(generatedReport)
    End Sub

    'Site Setup Report
    Friend Sub New(ByVal siteID As Guid, ByVal usersSelected As Boolean, ByVal panelsSelected As Boolean,
                   ByVal doorsSelected As Boolean, ByVal readersSelected As Boolean,
                   ByVal auxiliaryOutputsSelected As Boolean, ByVal inputsSelected As Boolean,
                   ByVal iocbInputsSelected As Boolean, ByVal iocbOutputsSelected As Boolean,
                   ByVal iocbRulesSelected As Boolean, ByVal globalIOsSelected As Boolean,
                   ByVal banksSelected As Boolean, ByVal schedulesSelected As Boolean,
                   ByVal doorSchedulesSelected As Boolean, ByVal readerSchedulesSelected As Boolean,
                   ByVal auxiliaryOutputSchedulesSelected As Boolean, ByVal inputSchedulesSelected As Boolean,
                   ByVal iocbInputSchedulesSelected As Boolean, ByVal iocbOutputSchedulesSelected As Boolean,
                   ByVal floorSchedulesSelected As Boolean, ByVal groupsSelected As Boolean,
                   ByVal doorGALsSelected As Boolean, ByVal elevatorGALsSelected As Boolean,
                   ByVal present3Selected As Boolean, ByVal holidaysSelected As Boolean)
        InitializeComponent()

        ' Every selection flag goes to CreateReport.SiteSetup, which decides which tables the
        ' DataSet holds. Each flag below then attaches only the subreport whose tables were
        ' requested.
        Dim ds As DataSet = CreateReport.SiteSetup(siteID, usersSelected, panelsSelected, doorsSelected, readersSelected, auxiliaryOutputsSelected, inputsSelected, iocbInputsSelected, iocbOutputsSelected, iocbRulesSelected, globalIOsSelected, banksSelected, schedulesSelected,
                                      doorSchedulesSelected, readerSchedulesSelected, auxiliaryOutputSchedulesSelected, inputSchedulesSelected, iocbInputSchedulesSelected, iocbOutputSchedulesSelected, floorSchedulesSelected,
                                      groupsSelected, doorGALsSelected, elevatorGALsSelected, present3Selected, holidaysSelected)
        If ds Is Nothing Then Exit Sub

        'Create report
        Dim SiteSetupReport As New SiteSetup()
        ' The Site table drives the master report. Unselected sections keep whatever ReportSource
        ' the SiteSetup class itself defines.
        SiteSetupReport.DataSource = ds.Tables("Site")

        'Users subreport
        Dim UsersReport As SiteUsers
        If usersSelected Then
            UsersReport = New SiteUsers
            UsersReport.DataSource = ds.Tables("Users")
            SiteSetupReport.SubReportUsers.ReportSource = New InstanceReportSource With {.ReportDocument = UsersReport}
        End If

        'Panels subreport
        Dim PanelsReport As SitePanels
        Dim ExecutiveGroupsReport As SitePanelExecutiveGroups
        If panelsSelected Then
            PanelsReport = New SitePanels
            PanelsReport.DataSource = ds.Tables("Panels")
            ExecutiveGroupsReport = New SitePanelExecutiveGroups
            ExecutiveGroupsReport.DataSource = ds.Tables("ExecutiveGroups")
            ' Executive groups are matched to each panel row by PanelID as text.
            PanelsReport.SubReportExecutiveGroups.ReportSource = New InstanceReportSource With {.ReportDocument = ExecutiveGroupsReport}
            PanelsReport.SubReportExecutiveGroups.ReportSource.Parameters.Add(New Parameter("PanelID", "= CStr(Fields.PanelID)"))
            SiteSetupReport.SubReportPanels.ReportSource = New InstanceReportSource With {.ReportDocument = PanelsReport}
        End If

        'Doors Subreports
        Dim DoorsReport As SiteDoors
        Dim EPlexDoorsReport As SiteEPlexDoors
        If doorsSelected Then
            DoorsReport = New SiteDoors
            DoorsReport.DataSource = ds.Tables("Doors")
            SiteSetupReport.SubReportDoors.ReportSource = New InstanceReportSource With {.ReportDocument = DoorsReport}

            ' Selecting doors also adds the EPlex doors subreport from the EPLexDoors table; there
            ' is no separate flag for it.
            EPlexDoorsReport = New SiteEPlexDoors
            EPlexDoorsReport.DataSource = ds.Tables("EPLexDoors")
            SiteSetupReport.SubReportEPlexDoors.ReportSource = New InstanceReportSource With {.ReportDocument = EPlexDoorsReport}
        End If

        'Readers Subreports
        Dim ReadersReport As SiteReaders
        If readersSelected Then
            ReadersReport = New SiteReaders
            ReadersReport.DataSource = ds.Tables("Readers")
            SiteSetupReport.SubReportReaders.ReportSource = New InstanceReportSource With {.ReportDocument = ReadersReport}
        End If

        'Auxiliary outputs subreport
        Dim AuxiliaryOutsReport As SiteAuxiliaryOutputs
        If auxiliaryOutputsSelected Then
            AuxiliaryOutsReport = New SiteAuxiliaryOutputs
            AuxiliaryOutsReport.DataSource = ds.Tables("AuxiliaryOutputs")
            SiteSetupReport.SubReportAuxiliaryOutputs.ReportSource = New InstanceReportSource With {.ReportDocument = AuxiliaryOutsReport}
        End If

        'Inputs subreport
        Dim InputsReport As SiteInputs
        If inputsSelected Then
            InputsReport = New SiteInputs
            InputsReport.DataSource = ds.Tables("Inputs")
            SiteSetupReport.SubReportInputs.ReportSource = New InstanceReportSource With {.ReportDocument = InputsReport}
        End If

        'IOCB Input subreport
        Dim IOCBInputReport As SiteIOCBs
        If iocbInputsSelected Then
            IOCBInputReport = New SiteIOCBs
            IOCBInputReport.DataSource = ds.Tables("IOCBs")
            IOCBInputReport.ReportTitle.Value = LocalizationExtension.GetResource("IOCBInputs", Nothing)
            SiteSetupReport.SubReportIOCBInputs.ReportSource = New InstanceReportSource With {.ReportDocument = IOCBInputReport}
            ' The IOCBs table feeds both the input and the output subreports. They differ by the
            ' IOCBType parameter, 1 for inputs and 0 for outputs, and by the localized title.
            SiteSetupReport.SubReportIOCBInputs.ReportSource.Parameters.Add("IOCBType", "=1")
        End If

        'IOCB Output subreport
        Dim IOCBOutputReport As SiteIOCBs
        If iocbOutputsSelected Then
            IOCBOutputReport = New SiteIOCBs
            IOCBOutputReport.DataSource = ds.Tables("IOCBs")
            IOCBOutputReport.ReportTitle.Value = LocalizationExtension.GetResource("IOCBOutputs", Nothing)
            SiteSetupReport.SubReportIOCBOutputs.ReportSource = New InstanceReportSource With {.ReportDocument = IOCBOutputReport}
            SiteSetupReport.SubReportIOCBOutputs.ReportSource.Parameters.Add("IOCBType", "=0")
        End If

        'IOCB Rules subreport
        Dim IOCBRulesReport As SiteIOCBRules
        If iocbRulesSelected Then
            IOCBRulesReport = New SiteIOCBRules
            IOCBRulesReport.DataSource = ds.Tables("IOCBRules")
            SiteSetupReport.SubReportIOCBRules.ReportSource = New InstanceReportSource With {.ReportDocument = IOCBRulesReport}
        End If

        'Global IOs subreport
        Dim GlobalIOsReport As SiteGlobalIOs
        If globalIOsSelected Then
            GlobalIOsReport = New SiteGlobalIOs
            GlobalIOsReport.DataSource = ds.Tables("GlobalIOs")
            SiteSetupReport.SubReportGlobalIOs.ReportSource = New InstanceReportSource With {.ReportDocument = GlobalIOsReport}
        End If

        'Banks subreports
        Dim BanksReport As SiteBanks
        Dim BankFloorsReport As SiteBankFloors
        Dim BankECUsReport As SiteBankECUs
        If banksSelected Then
            BanksReport = New SiteBanks
            BanksReport.DataSource = ds.Tables("Banks")
            BankFloorsReport = New SiteBankFloors
            BankFloorsReport.DataSource = ds.Tables("BankFloors")
            ' Floors and ECUs are both children of each bank row and are both matched by BankID as
            ' text.
            BanksReport.SubReportFloors.ReportSource = New InstanceReportSource With {.ReportDocument = BankFloorsReport}
            BanksReport.SubReportFloors.ReportSource.Parameters.Add(New Parameter("BankID", "= CStr(Fields.BankID)"))
            BankECUsReport = New SiteBankECUs
            BankECUsReport.DataSource = ds.Tables("BankECUs")
            BanksReport.SubReportECUs.ReportSource = New InstanceReportSource With {.ReportDocument = BankECUsReport}
            BanksReport.SubReportECUs.ReportSource.Parameters.Add(New Parameter("BankID", "= CStr(Fields.BankID)"))
            SiteSetupReport.SubReportBanks.ReportSource = New InstanceReportSource With {.ReportDocument = BanksReport}
        End If

        'Schedules subreport
        Dim SchedulesReport As SiteSchedules
        If schedulesSelected Then
            SchedulesReport = New SiteSchedules
            SchedulesReport.DataSource = ds.Tables("Schedules")
            SiteSetupReport.SubReportSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = SchedulesReport}
        End If

        'Door schedules subreport
        Dim DoorSchedulesReport As SiteDoorSchedules
        Dim EPlexDoorSchedulesReport As SiteEPlexDoorSchedules
        If doorSchedulesSelected Then
            DoorSchedulesReport = New SiteDoorSchedules
            ' Several schedule sections reuse the same tables as their configuration sections:
            ' Doors, Readers, AuxiliaryOutputs, Inputs, IOCBs and BankFloors. They show the same
            ' rows through a different report class.
            DoorSchedulesReport.DataSource = ds.Tables("Doors")
            SiteSetupReport.SubReportDoorSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = DoorSchedulesReport}
            EPlexDoorSchedulesReport = New SiteEPlexDoorSchedules
            EPlexDoorSchedulesReport.DataSource = ds.Tables("DoorGroups")
            ' The EPlex door schedules report takes its group schedules as a whole table through a
            ' property, not through a parameterised subreport.
            EPlexDoorSchedulesReport.DoorGroupSchedulesDT = ds.Tables("DoorGroupSchedules")
            SiteSetupReport.SubReportEPlexDoorSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = EPlexDoorSchedulesReport}
        End If

        'Reader schedules subreport
        Dim ReaderSchedulesReport As SiteReaderSchedules
        If readerSchedulesSelected Then
            ReaderSchedulesReport = New SiteReaderSchedules
            ReaderSchedulesReport.DataSource = ds.Tables("Readers")
            SiteSetupReport.SubReportReaderSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = ReaderSchedulesReport}
        End If

        'Auxiliary output schedules subreport
        Dim AuxiliaryOutSchedulesReport As SiteAuxiliaryOutputSchedules
        If auxiliaryOutputSchedulesSelected Then
            AuxiliaryOutSchedulesReport = New SiteAuxiliaryOutputSchedules
            AuxiliaryOutSchedulesReport.DataSource = ds.Tables("AuxiliaryOutputs")
            SiteSetupReport.SubReportAuxiliaryOutputSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = AuxiliaryOutSchedulesReport}
        End If

        'Input Schedules subreport
        Dim InputSchedulesReport As SiteInputSchedules
        If inputSchedulesSelected Then
            InputSchedulesReport = New SiteInputSchedules
            InputSchedulesReport.DataSource = ds.Tables("Inputs")
            SiteSetupReport.SubReportInputSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = InputSchedulesReport}
        End If

        'IOCB Input schedules subreports
        Dim IOCBInputSchedulesReport As SiteIOCBSchedules
        If iocbInputSchedulesSelected Then
            IOCBInputSchedulesReport = New SiteIOCBSchedules
            IOCBInputSchedulesReport.DataSource = ds.Tables("IOCBs")
            IOCBInputSchedulesReport.ReportTitle.Value = LocalizationExtension.GetResource("IOCBInputSchedules", Nothing)
            IOCBInputSchedulesReport.IOCBNameHeader.Value = LocalizationExtension.GetResource("IOCBInput", Nothing)
            SiteSetupReport.SubReportIOCBInputSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = IOCBInputSchedulesReport}
            ' The IOCB schedule reports repeat the IOCBType 1 and 0 split, with matching localized
            ' title and name-column header.
            SiteSetupReport.SubReportIOCBInputSchedules.ReportSource.Parameters.Add("IOCBType", "=1")
        End If

        'IOCB Output schedules subreports
        Dim IOCBOutputSchedulesReport As SiteIOCBSchedules
        If iocbOutputSchedulesSelected Then
            IOCBOutputSchedulesReport = New SiteIOCBSchedules
            IOCBOutputSchedulesReport.DataSource = ds.Tables("IOCBs")
            IOCBOutputSchedulesReport.ReportTitle.Value = LocalizationExtension.GetResource("IOCBOutputSchedules", Nothing)
            IOCBOutputSchedulesReport.IOCBNameHeader.Value = LocalizationExtension.GetResource("IOCBOutput", Nothing)
            SiteSetupReport.SubReportIOCBOutputSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = IOCBOutputSchedulesReport}
            SiteSetupReport.SubReportIOCBOutputSchedules.ReportSource.Parameters.Add("IOCBType", "=0")
        End If

        'Floor schedules subreports
        Dim BankFloorSchedulesReport As SiteBankFloorSchedules
        If floorSchedulesSelected Then
            BankFloorSchedulesReport = New SiteBankFloorSchedules
            BankFloorSchedulesReport.DataSource = ds.Tables("BankFloors")
            SiteSetupReport.SubReportFloorSchedules.ReportSource = New InstanceReportSource With {.ReportDocument = BankFloorSchedulesReport}
        End If

        'Groups subreport
        Dim GroupsReport As SiteGroups
        If groupsSelected Then
            GroupsReport = New SiteGroups
            GroupsReport.DataSource = ds.Tables("Groups")
            SiteSetupReport.SubReportGroups.ReportSource = New InstanceReportSource With {.ReportDocument = GroupsReport}
        End If

        'Door group access levels subreport
        Dim DoorGALsReport As SiteDoorGALs
        Dim DoorGALReadersReport As SiteDoorGALReaders
        If doorGALsSelected Then
            DoorGALsReport = New SiteDoorGALs
            DoorGALsReport.DataSource = ds.Tables("GALGroups")
            DoorGALReadersReport = New SiteDoorGALReaders
            DoorGALReadersReport.DataSource = ds.Tables("GALReaders")
            DoorGALsReport.SubReportDoorGALReaders.ReportSource = New InstanceReportSource With {.ReportDocument = DoorGALReadersReport}
            ' Door access-level readers are matched to each GALGroups row by GroupID.
            DoorGALsReport.SubReportDoorGALReaders.ReportSource.Parameters.Add(New Parameter("GroupID", "= CStr(Fields.GroupID)"))
            SiteSetupReport.SubReportDoorGALs.ReportSource = New InstanceReportSource With {.ReportDocument = DoorGALsReport}

            'EPlex Door group access levels subreport
            Dim EPlexDoorGALsReport As SiteEPlexDoorGALs
            Dim EPlexDoorGALReport As SiteEPlexDoorGAL
            EPlexDoorGALsReport = New SiteEPlexDoorGALs
            ' DataTable.Select returns the array of GALGroups rows whose IsEPlex column equals 1,
            ' so the EPlex access-level report lists only those groups. The plain door report
            ' above gets the whole table.
            EPlexDoorGALsReport.DataSource = ds.Tables("GALGroups").Select("IsEPlex = 1")
            EPlexDoorGALReport = New SiteEPlexDoorGAL
            EPlexDoorGALReport.DataSource = ds.Tables("GALEPlex")
            EPlexDoorGALsReport.SubReportEPlexDoorGAL.ReportSource = New InstanceReportSource With {.ReportDocument = EPlexDoorGALReport}
            EPlexDoorGALsReport.SubReportEPlexDoorGAL.ReportSource.Parameters.Add(New Parameter("GroupID", "= CStr(Fields.GroupID)"))
            SiteSetupReport.SubReportEPlexGroupAccessLevels.ReportSource = New InstanceReportSource With {.ReportDocument = EPlexDoorGALsReport}
        End If

        'Elevator group access levels subreport
        Dim ElevatorGALsReport As SiteElevatorGALs
        Dim ElevatorGALFloorsReport As SiteElevatorGALFloors
        If elevatorGALsSelected Then
            ElevatorGALsReport = New SiteElevatorGALs
            ' Elevator access levels also read the full GALGroups table, with floors matched by
            ' GroupID.
            ElevatorGALsReport.DataSource = ds.Tables("GALGroups")
            ElevatorGALFloorsReport = New SiteElevatorGALFloors
            ElevatorGALFloorsReport.DataSource = ds.Tables("GALFloors")
            ElevatorGALsReport.SubReportElevatorGALFloors.ReportSource = New InstanceReportSource With {.ReportDocument = ElevatorGALFloorsReport}
            ElevatorGALsReport.SubReportElevatorGALFloors.ReportSource.Parameters.Add(New Parameter("GroupID", "= CStr(Fields.GroupID)"))
            SiteSetupReport.SubReportElevatorGALs.ReportSource = New InstanceReportSource With {.ReportDocument = ElevatorGALsReport}
        End If

        'Present3 subreport
        Dim P3Report As SitePresent3s
        Dim P3GroupsReport As SitePresent3Groups
        Dim P3SchedulesReport As SitePresent3Schedules
        Dim P3PartitionsReport As SitePresent3Partitions
        ' The Present3 reader rows each get three child reports, groups, time zones and
        ' partitions, all matched by ReaderID as text.
        If present3Selected Then
            P3Report = New SitePresent3s
            P3Report.DataSource = ds.Tables("P3Readers")
            P3GroupsReport = New SitePresent3Groups
            P3GroupsReport.DataSource = ds.Tables("P3Groups")
            P3Report.SubReportP3Groups.ReportSource = New InstanceReportSource With {.ReportDocument = P3GroupsReport}
            P3Report.SubReportP3Groups.ReportSource.Parameters.Add(New Parameter("ReaderID", "= CStr(Fields.ReaderID)"))
            P3SchedulesReport = New SitePresent3Schedules
            P3SchedulesReport.DataSource = ds.Tables("P3TimeZones")
            P3Report.SubReportP3TimeZones.ReportSource = New InstanceReportSource With {.ReportDocument = P3SchedulesReport}
            P3Report.SubReportP3TimeZones.ReportSource.Parameters.Add(New Parameter("ReaderID", "= CStr(Fields.ReaderID)"))
            P3PartitionsReport = New SitePresent3Partitions
            P3PartitionsReport.DataSource = ds.Tables("P3Partitions")
            P3Report.SubReportP3Partitions.ReportSource = New InstanceReportSource With {.ReportDocument = P3PartitionsReport}
            P3Report.SubReportP3Partitions.ReportSource.Parameters.Add(New Parameter("ReaderID", "= CStr(Fields.ReaderID)"))
            SiteSetupReport.SubReportPresent3.ReportSource = New InstanceReportSource With {.ReportDocument = P3Report}
        End If

        'Holidays subreport
        Dim HolidaysReport As SiteHolidays
        If holidaysSelected Then
            HolidaysReport = New SiteHolidays
            HolidaysReport.DataSource = ds.Tables("Holidays")
            SiteSetupReport.SubReportHolidays.ReportSource = New InstanceReportSource With {.ReportDocument = HolidaysReport}
        End If

        SetReport(SiteSetupReport)
    End Sub

    ''' <summary>
    ''' System log report. The caller supplies the table, and only the settings footer is set here.
    ''' </summary>
    Public Sub New(ByVal dt As DataTable, ByVal includeReportSettings As Boolean, ByVal reportSettings As String)
        InitializeComponent()

        Dim report As New SystemLog
        report.DataSource = dt

        If includeReportSettings Then
            report.ReportSettings.Value = reportSettings
            report.ReportFooter.Visible = True
        Else
            report.ReportFooter.Visible = False
        End If

        SetReport(report)
    End Sub

    Public Sub New(ByVal reportSite As Site, ByVal reportTimeZone As TimeZone, ByVal hasFirstPersonIn As Boolean)
        InitializeComponent()
        ' The time-zone assignment data comes back as a DataView and is bound directly.
        Dim dv As DataView = CreateReport.TimeZoneAssignment(reportSite.ID, reportTimeZone)

        If dv Is Nothing Then Exit Sub
        Dim report As New ScheduleAssignment
        report.DataSource = dv
        report.SiteName.Value = reportSite.Name
        report.TimeZoneName.Value = reportTimeZone.Name
        report.TimeZoneType.Value = Utils.GetResource("Type") & ": " & Utils.GetEnumResource(reportTimeZone.Type.ToString)
        ' The first-person-in line appears only for Extended schedules and reads the label, a
        ' colon, then localized Yes or No. Other types blank it with String.Empty.
        If reportTimeZone.Type = Enums.ScheduleTypes.Extended Then
            report.FirstPersonIn.Value = LocalizationExtension.GetResource("FirstPersonIn", Nothing) & ": "
            If hasFirstPersonIn Then
                report.FirstPersonIn.Value &= Utils.GetResource("Yes")
            Else
                report.FirstPersonIn.Value &= Utils.GetResource("No")
            End If
        Else
            report.FirstPersonIn.Value = String.Empty
        End If

        SetReport(report)

    End Sub

    'Transaction report
    Public Sub New(ByVal generatedReport As TransactionReportGenerator)
        InitializeComponent()
        SetReport(generatedReport)
    End Sub

    Public Sub New(ByVal reportTransaction As Transaction)
        InitializeComponent()

        Dim ReportBuilder As New TransactionResponseComments
        ' The Transaction object itself is the data source, so the report's fields bind to its
        ' properties.
        ReportBuilder.DataSource = reportTransaction

        ' Without a Response the last-updated text is cleared.
        If reportTransaction.Response Is Nothing Then ReportBuilder.LastUpdated.Value = String.Empty

        If Not reportTransaction.ResponseInstruction Is Nothing Then

            If Not reportTransaction.ResponseInstruction.Contacts Is Nothing Then
                Dim ContactsReport As New ResponseContacts
                ContactsReport.DataSource = reportTransaction.ResponseInstruction.Contacts
                ' The site is reached as ResponseInstruction to its Parent, cast to
                ' TransactionSettings, then that Parent cast to Site. The code expects this parent
                ' chain.
                Dim responseSite As Site = CType(TryCast(reportTransaction.ResponseInstruction.Parent, TransactionSettings).Parent, Site)
                Dim responseContacts As New List(Of TransactionResponseReportContacts)
                ' Contacts and their optional fields are flattened into one row per pair. Two
                ' contacts with three optional fields each give six
                ' TransactionResponseReportContacts rows.
                For Each responseContact As Contact In reportTransaction.ResponseInstruction.Contacts
                    For Each contactField As OptionalField In responseContact.OptionalFields
                        ' use a template class to join person, optionalfield and site
                        responseContacts.Add(New TransactionResponseReportContacts(responseContact.Person, contactField, responseSite))
                    Next
                Next

                ContactsReport.OptionFieldsSubReport.ReportSource = New InstanceReportSource With {.ReportDocument = New ContactOptionalFields() With {.DataSource = responseContacts}}

                ' added person ID to the datasource to pass to the optional fields report
                ContactsReport.OptionFieldsSubReport.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.Person.ID)"))
                ReportBuilder.ContactSubReport.ReportSource = New InstanceReportSource With {.ReportDocument = ContactsReport}
            End If

            If Not reportTransaction.ResponseInstruction.EmergencyContacts Is Nothing Then
                ' Emergency contacts use a single-level subreport bound to the instruction's
                ' EmergencyContacts.
                ReportBuilder.EmergencyContactsSubReport.ReportSource = New InstanceReportSource With {.ReportDocument = New EmergencyContacts With {.DataSource = reportTransaction.ResponseInstruction.EmergencyContacts}}
            End If

        Else
            ' With no response instruction, the whole section is both hidden and given zero
            ' height.
            ReportBuilder.ResponseInstructionsSection.Visible = False
            ReportBuilder.ResponseInstructionsSection.Height = Unit.Cm(0)
        End If

        SetReport(ReportBuilder)

    End Sub

    Public Sub New(ByVal Panel_Name As String, ByVal Bank As Integer, ByVal MVList As MemoryViewList)
        InitializeComponent()
        Dim memoryView As MemoryViewReport
        Dim newMemory As New MemoryViewReport
        With newMemory
            .DataSource = MVList
            ' The panel name and the bank number (as text) become report parameters with those
            ' default values, while the MemoryViewList supplies the rows.
            .ReportParameters.Add(New ReportParameter("ACUName", ReportParameterType.String, Panel_Name))
            .ReportParameters.Add(New ReportParameter("BankNumber", ReportParameterType.String, Bank.ToString))
        End With
        memoryView = newMemory
        SetReport(memoryView)
    End Sub

    Public Sub New(ByVal siteIDs As List(Of Guid), ByVal readerIDs As List(Of Guid), ByVal fromDate As Date, ByVal toDate As Date)
        InitializeComponent()

        Dim dt As DataTable = CreateReport.DoorInOutSummary(siteIDs, readerIDs, fromDate, toDate)

        If dt Is Nothing Then Exit Sub
        Dim report As New DoorInOutSummary
        report.DataSource = dt
        ' Here the dates go through String.Format without ToShortDateString, so they print in the
        ' current culture's general format, time included.
        report.ReportPeriod.Value = String.Format("{0} {1} {2} {3}", LocalizationExtension.GetResource("From", Nothing), fromDate, LocalizationExtension.GetResource("To1", Nothing), toDate)
        SetReport(report)

    End Sub

    Public Sub New(ByVal readerIDs As List(Of Guid), ByVal fromDate As Date, ByVal toDate As Date)
        InitializeComponent()

        Dim dt As DataTable = CreateReport.DoorAccessSummary(readerIDs, fromDate, toDate)

        If dt Is Nothing Then Exit Sub
        Dim report As New DoorAccessSummary
        report.DataSource = dt
        report.ReportPeriod.Value = String.Format("{0} {1} {2} {3}", LocalizationExtension.GetResource("From", Nothing), fromDate, LocalizationExtension.GetResource("To1", Nothing), toDate)
        SetReport(report)

    End Sub

    'Total people by hour report
    Public Sub New(ByVal generatedReport As TotalPeopleByHourReportGenerator)
        InitializeComponent()
        SetReport(generatedReport)
    End Sub

    'EPlex Reports
    Public Sub New(ByVal reportSite As Site, ByVal DoorIDs As List(Of Guid), ByVal allDoorsSelected As Boolean)
        InitializeComponent()

        Dim ds As DataSet = CreateReport.EPlexDoorAccess(reportSite.ID, DoorIDs, allDoorsSelected)

        If ds Is Nothing Then Exit Sub
        Dim report As New EPlexDoorAccess
        report.DataSource = ds.Tables("EPlexDoors")
        report.SiteName.Value = reportSite.Name
        report.PeopleDT = ds.Tables("EPlexPeople")

        SetReport(report)
    End Sub

    Public Sub New()
        InitializeComponent()

        ' EPlex low-battery report. The lock information comes in a single LockInfo table.
        Dim ds As DataSet = CreateReport.EPlexLowBatteries()

        If ds Is Nothing Then Exit Sub
        Dim report As New EPlexLowBatteries
        ' ToTable(True, "Site_ID", "SiteName") keeps distinct pairs only, so the master report
        ' gets one row per site. The full LockInfo table is handed over separately for the
        ' per-site detail.
        report.DataSource = New DataView(ds.Tables("LockInfo")).ToTable(True, "Site_ID", "SiteName")
        report.InfoDT = ds.Tables("LockInfo")

        SetReport(report)

    End Sub

    Public Sub New(ByVal Gateways As List(Of Gateway))
        InitializeComponent()

        ' Only the gateway IDs are sent to CreateReport.GatewayReport, projected into a new list
        ' by LINQ.
        Dim ds As DataSet = CreateReport.GatewayReport(Gateways.Select(Function(g) g.ID).ToList)

        If ds Is Nothing Then Exit Sub
        Dim report As New GatewayInformation
        report.DataSource = ds.Tables("Gateway")
        report.RouterDT = ds.Tables("Router")
        report.EPlexDoorDT = ds.Tables("EPlexDoor")

        SetReport(report)
    End Sub

    'Communications
    Public Sub New(ByVal notAllSitesAssigned As Boolean)
        InitializeComponent()

        Dim totalCount As Integer = 0
        ' totalCount starts at 0 and goes to CreateReport.CommunicationBus with the flag. The
        ' value it holds after the call is used in both description texts.
        Dim dt As DataTable = CreateReport.CommunicationBus(notAllSitesAssigned, totalCount)

        If dt Is Nothing Then Exit Sub
        Dim report As New CommunicationBus
        report.DataSource = dt
        report.CommunicationBusDescription.Value = String.Format(Utils.GetResource("CommunicationBusDescription"), totalCount)

        If notAllSitesAssigned Then
            ' The warning reports the total and how many of it are missing from the returned rows.
            ' With totalCount 10 and 7 rows, the arguments are 10 and 3.
            report.CommunicationBusWarning.Value = String.Format(Utils.GetResource("CommunicationBusWarning"), totalCount, totalCount - dt.Rows.Count)
        End If

        SetReport(report)
    End Sub

#Region "Helpers"
    ''' <summary>
    ''' Every report path ends here. The parameter is Object so any report class or generator can be
    ''' passed; it is wrapped in a new InstanceReportSource, replacing any earlier source.
    ''' </summary>
    Private Sub SetReport(ByVal report As Object)
        ' The view mode is set before the source is assigned, so the report first appears in
        ' print-preview layout.
        ReportPreviewer.ViewMode = Telerik.ReportViewer.Wpf.ViewMode.PrintPreview
        Me.ReportPreviewer.ReportSource = New InstanceReportSource With {.ReportDocument = report}
    End Sub
#End Region

End Class
