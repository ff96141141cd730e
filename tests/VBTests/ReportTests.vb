Imports Valvivio

''' <summary>
''' The xUnit "Database" collection keeps these tests from running in parallel with other tests of
''' that collection, which share the same database.
''' </summary>
<Collection("Database")>
Public Class ReportTests

    <Fact>
    Public Sub PeopleByHourCountsEachPersonOncePerHour()
        Dim reader As Guid = Guid.NewGuid
        Dim person As Guid = Guid.NewGuid
        Dim hourAgo As Date = Date.UtcNow.AddHours(-1)
        ' Three granted events at one reader: the same person twice a second apart, and another
        ' person at the same moment. So the hour holds three events but only two distinct people.
        For Each seed In {New With {.Person = person, .Time = hourAgo}, New With {.Person = person, .Time = hourAgo.AddSeconds(1)}, New With {.Person = Guid.NewGuid, .Time = hourAgo}}
            TestData.Execute("INSERT INTO Alarm (ID, TransType, [DateTime], AccessType_ID, Person_ID) VALUES (@ID, @Type, @Time, @Reader, @Person)",
                             "@ID", Guid.NewGuid, "@Type", CInt(Enums.TransactionType.AccessGranted), "@Time", seed.Time, "@Reader", reader, "@Person", seed.Person)
        Next
        ' Both dates are left at Date's default value and passed as they are; the assertions below
        ' use only the returned table.
        Dim startDate, endDate As Date

        ' The reader list holds only the reader seeded above, so events from other tests at other
        ' readers stay out of the counts.
        Dim hours As DataTable = DAL.CreateReport.TotalPeopleByHour(Guid.NewGuid, "Main", New List(Of Guid) From {reader}, startDate, endDate, False, Nothing)

        ' The table is expected to have 24 rows, one per hour of the day, including hours with no
        ' events.
        Assert.Equal(24, hours.Rows.Count)
        ' Single throws unless exactly one hour has a positive count, so this also checks that all
        ' three seeds landed in the same hour.
        Dim counted As DataRow = hours.Rows.Cast(Of DataRow).Single(Function(r) CInt(r("GrantedCounter")) > 0)
        ' The count is 2 and not 3, because the person seen twice in the hour is counted once.
        Assert.Equal(2, counted("GrantedCounter"))
        ' Events are stored in UTC, so the hour label is compared in converted time. For example,
        ' a converted time of 14:37 formats as "14:00".
        Assert.Equal(Utils.ConvertDateFromUTCDate(hourAgo).ToString("HH:00"), counted("GrantedHour"))
    End Sub

    ''' <summary>
    ''' The filters the transaction report page's handlers build: a site and a person added, a door
    ''' added then deselected, a transaction type chosen; saved and read back.
    ''' </summary>
    <Fact>
    Public Sub TheTransactionReportKeepsTheFiltersOfThePageSelections()
        ' A plain user holding the CanRunReports right is signed in before any report is built or
        ' saved.
        TestData.SignIn(Enums.UserType.User, "CanRunReports")
        Dim siteID As Guid = Guid.NewGuid
        Dim personID As Guid = Guid.NewGuid
        Dim report As New TransactionReport With {.Name = "Night shift"}

        report.AddFilter(Enums.ReportFilterType.Site, siteID, Nothing)
        report.AddFilter(Enums.ReportFilterType.Person, personID, Nothing)
        ' AddFilter returns the filter it added, so removing that object from Filters mimics a
        ' door picked and then deselected. That filter is gone before Save runs.
        report.Filters.Remove(report.AddFilter(Enums.ReportFilterType.Door, Guid.NewGuid, Nothing))
        ' A transaction filter carries no Filter_ID. Its value goes in the third argument instead.
        report.AddFilter(Enums.ReportFilterType.Transaction, Nothing, Enums.TransactionType.AccessGranted)
        report.Save()

        ' Reloading by the ID the report got on Save makes the checks below run against stored
        ' filters, not the in-memory list.
        Dim stored As TransactionReport = TransactionReport.GetReport(report.ID)
        ' Filter_ID is nullable, so .Value unwraps it for comparison with the plain Guid array.
        Assert.Equal({siteID}, stored.SiteFilters.Select(Function(f) f.Filter_ID.Value))
        Assert.Equal({personID}, stored.Filters.Where(Function(f) f.FilterType = Enums.ReportFilterType.Person).Select(Function(f) f.Filter_ID.Value))
        ' TransactionType is a nullable Integer, so the expected array is built as Integer? to
        ' match the element type of the compared sequence.
        Assert.Equal(New Integer?() {Enums.TransactionType.AccessGranted}, stored.Filters.Where(Function(f) f.FilterType = Enums.ReportFilterType.Transaction).Select(Function(f) f.TransactionType))
        ' Three filters: site, person and transaction. The deselected door was never stored.
        Assert.Equal(3, stored.Filters.Count)
    End Sub

    ''' <summary>
    ''' The page's "All devices" box: devices of two kinds chosen, then the box ticked; every
    ''' device filter goes, the site, person and transaction filters stay, also once saved.
    ''' </summary>
    <Fact>
    Public Sub TickingAllDevicesDropsEveryDeviceFilterOfTheReport()
        TestData.SignIn(Enums.UserType.User, "CanRunReports")
        ' The two device filters below are of different kinds (Door and EPlexDoor), so ticking the
        ' box must clear both.
        Dim report As New TransactionReport With {.Name = "Doors"}
        report.AddFilter(Enums.ReportFilterType.Site, Guid.NewGuid, Nothing)
        report.AddFilter(Enums.ReportFilterType.Person, Guid.NewGuid, Nothing)
        report.AddFilter(Enums.ReportFilterType.Door, Guid.NewGuid, Nothing)
        report.AddFilter(Enums.ReportFilterType.EPlexDoor, Guid.NewGuid, Nothing)
        report.AddFilter(Enums.ReportFilterType.Transaction, Nothing, Enums.TransactionType.AccessGranted)
        ' While device filters are present, AllDevices reads False.
        Assert.False(report.AllDevices)

        ' Setting AllDevices removes the device filters before the save.
        report.AllDevices = True
        report.Save()

        Dim stored As TransactionReport = TransactionReport.GetReport(report.ID)
        ' The flag is read back from the reloaded report, so it must survive the save.
        Assert.True(stored.AllDevices)
        ' The person filter stays, so AllPeople stays False on the reloaded report.
        Assert.False(stored.AllPeople)
        ' Five filters were added. Door and EPlexDoor are dropped, leaving site, person and
        ' transaction.
        Assert.Equal(3, stored.Filters.Count)
    End Sub

    ''' <summary>
    ''' A saved report with a filter added since is deleted, filters and all.
    ''' </summary>
    <Fact>
    Public Sub AReportWithAnUnsavedFilterIsDeleted()
        TestData.SignIn(Enums.UserType.User, "CanRunReports")
        Dim report As New TransactionReport With {.Name = "Gate"}
        report.AddFilter(Enums.ReportFilterType.Site, Guid.NewGuid, Nothing)
        report.AddFilter(Enums.ReportFilterType.Transaction, Nothing, Enums.TransactionType.AccessGranted)
        ' The report and its first two filters reach the database here.
        report.Save()
        ' This person filter exists only in memory when Delete runs, so deletion must cope with a
        ' filter that was never stored.
        report.AddFilter(Enums.ReportFilterType.Person, Guid.NewGuid, Nothing)

        ' Deletion goes through ApplicationSettings.TransactionReports, not through the report
        ' object itself.
        ApplicationSettings.TransactionReports.Delete(report)

        ' GetReport is expected to return Nothing for a deleted ID.
        Assert.Null(TransactionReport.GetReport(report.ID))
        ' No filter rows may remain for the report's ID. TestData.Execute returns the scalar
        ' count, which CInt converts for the comparison.
        Assert.Equal(0, CInt(TestData.Execute("SELECT COUNT(*) FROM TransactionReportFilter WHERE TransactionReport_ID = @ID", "@ID", report.ID)))
    End Sub

    ''' <summary>
    ''' A rejected email address leaves no change behind: saving then writes no audit record.
    ''' </summary>
    <Fact>
    Public Sub ARejectedPeopleByHourEmailWritesNoAuditRecord()
        ' SignIn's result feeds SeedSite, so the site belongs to the signed-in user.
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "CanRunReports"))
        ' The report row is inserted directly with a valid address, so the test starts from a
        ' stored, active report.
        TestData.Execute("INSERT INTO TotalPeopleByHourReport (Site_ID, Active, Email) VALUES (@Site, 1, N'guard@example.com')", "@Site", site.ID)
        ' The report is reached through the site, and it is the row inserted above.
        Dim report As TotalPeopleByHourReport = site.TotalPeopleByHourReport

        ' Assigning an empty address must throw ValidationException, which leaves the stored value
        ' unchanged.
        Assert.Throws(Of ComponentModel.DataAnnotations.ValidationException)(Sub() report.Email = "")
        ' Save runs after the rejected assignment. With nothing changed, it must write no record.
        report.Save()

        ' No SystemTransaction row may exist for the site, which is how the absence of an audit
        ' record is checked.
        Assert.Equal(0, CInt(TestData.Execute("SELECT COUNT(*) FROM SystemTransaction WHERE Site_ID = @Site", "@Site", site.ID)))
    End Sub

    ''' <summary>
    ''' The export of the transaction report page: each event row names its site, panel and
    ''' transaction.
    ''' </summary>
    <Fact>
    Public Sub TheTransactionReportExportNamesTheSitePanelAndTransactionOfEachEvent()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "CanRunReports"))
        Dim panelID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO Panel (ID, Site_ID, Name, Deleted) VALUES (@ID, @Site, N'Lobby ACU', 0)", "@ID", panelID, "@Site", site.ID)
        ' The event is stored at the current UTC time with Location "Front". That location is what
        ' the export's Device column must show.
        TestData.Execute("INSERT INTO Alarm (ID, Type, Site_ID, Panel_ID, TransType, [DateTime], Location) VALUES (@ID, 1, @Site, @Panel, @Type, @Time, N'Front')",
                         "@ID", Guid.NewGuid, "@Site", site.ID, "@Panel", panelID, "@Type", CInt(Enums.TransactionType.AccessGranted), "@Time", Date.UtcNow)
        ' From and To are local times one hour either side of now, so the range covers the UTC
        ' event whatever the local offset.
        Dim report As New TransactionReport With {.Name = "Lobby", .FromDate = Date.Now.AddHours(-1), .ToDate = Date.Now.AddHours(1)}
        report.AddFilter(Enums.ReportFilterType.Site, site.ID, Nothing)
        report.AddFilter(Enums.ReportFilterType.Transaction, Nothing, Enums.TransactionType.AccessGranted)

        ' MakeCsvReport returns a DataTable, and Single checks that the filters match exactly the
        ' one seeded event.
        Dim export As DataRow = report.MakeCsvReport(False).Rows.Cast(Of DataRow).Single

        ' The Transaction column holds the resource text for the type, so it is compared with
        ' GetEnumResource and not the enum name.
        Assert.Equal({site.Name, "Lobby ACU", "Front", Utils.GetEnumResource("AccessGranted")}, {export("Site"), export("Panel"), export("Device"), export("Transaction")})
    End Sub

    ''' <summary>
    ''' The transaction report page's Run: the report as the viewer renders it lists each event
    ''' with its person and transaction.
    ''' </summary>
    <Fact>
    Public Sub TheTransactionReportShowsThePersonAndTransactionOfEachEvent()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "CanRunReports"))
        Dim panelID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO Panel (ID, Site_ID, Name, Deleted) VALUES (@ID, @Site, N'Gate ACU', 0)", "@ID", panelID, "@Site", site.ID)
        Dim eva As New With {.ID = Guid.NewGuid, .Given = "Eva", .Surname = "Falk"}
        Dim gus As New With {.ID = Guid.NewGuid, .Given = "Gus", .Surname = "Holm"}
        ' The first person gets two events and the second gets one. That gives the counts checked
        ' after rendering.
        For Each seed In {eva, eva, gus}
            TestData.Execute("INSERT INTO Alarm (ID, Type, Site_ID, Panel_ID, TransType, [DateTime], Location, Person_ID, GivenName, Surname) VALUES (@ID, 1, @Site, @Panel, @Type, @Time, N'Gate', @Person, @Given, @Surname)",
                             "@ID", Guid.NewGuid, "@Site", site.ID, "@Panel", panelID, "@Type", CInt(Enums.TransactionType.AccessGranted), "@Time", Date.UtcNow, "@Person", seed.ID, "@Given", seed.Given, "@Surname", seed.Surname)
        Next
        Dim report As New TransactionReport With {.Name = "Front desk", .FromDate = Date.Now.AddHours(-1), .ToDate = Date.Now.AddHours(1)}
        report.AddFilter(Enums.ReportFilterType.Site, site.ID, Nothing)
        report.AddFilter(Enums.ReportFilterType.Transaction, Nothing, Enums.TransactionType.AccessGranted)

        ' The report from MakeReport is rendered to PDF bytes through the Telerik ReportProcessor,
        ' the same path the viewer takes.
        Dim pdf As Byte() = New Telerik.Reporting.Processing.ReportProcessor().RenderReport("PDF", New Telerik.Reporting.InstanceReportSource With {.ReportDocument = report.MakeReport}, Nothing).DocumentBytes

        ' Reading the bytes as ASCII lets the test search for text that the PDF writes as
        ' parenthesized string literals. The checks depend on the text surviving this read.
        Dim rendered As String = System.Text.Encoding.ASCII.GetString(pdf)
        ' The parentheses are escaped because Regex treats them as a group. One match per event of
        ' the first person gives 2.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(rendered, "\(Eva Falk\)").Count)
        Assert.Contains("(Gus Holm)", rendered)
        ' Three events give three matches. The resource text is put into the pattern unescaped, so
        ' it must contain no regex special characters.
        Assert.Equal(3, Text.RegularExpressions.Regex.Matches(rendered, "\(" & Utils.GetEnumResource("AccessGranted") & "\)").Count)
        ' No field of the rendered report may show the #ERROR# text in place of a value.
        Assert.DoesNotContain("#ERROR#", rendered)
    End Sub

    ''' <summary>
    ''' The cumulative hours page's export: a line for the person's stay from the in reader to the
    ''' out reader.
    ''' </summary>
    <Fact>
    Public Sub TheCumulativeHoursExportListsEachStayOfThePeople()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "CanRunReports"))
        Dim personID As Guid = Guid.NewGuid
        ' The person's name is what the export's first column must show, joined as given name then
        ' surname.
        TestData.Execute("INSERT INTO Person (ID, GivenName, Surname, Deleted) VALUES (@ID, N'Ann', N'Lee', 0)", "@ID", personID)
        Dim readerIn As Guid = Guid.NewGuid
        Dim readerOut As Guid = Guid.NewGuid
        ' The arrival is in local time. The out event comes 90 minutes later, so the stay is
        ' exactly an hour and a half.
        Dim arrived As Date = Date.Now.AddHours(-3)
        ' Each reader gets its direction and one granted event. The in reader's event marks the
        ' start of the stay and the out reader's event marks its end.
        For Each reader In {New With {.ID = readerIn, .Direction = Enums.Direction.In, .Time = arrived}, New With {.ID = readerOut, .Direction = Enums.Direction.Out, .Time = arrived.AddMinutes(90)}}
            TestData.Execute("INSERT INTO Reader (ID, Direction, Deleted) VALUES (@ID, @Direction, 0)", "@ID", reader.ID, "@Direction", CInt(reader.Direction))
            ' Times are converted to UTC before storing, matching the UTC storage the other tests
            ' use for events.
            TestData.Execute("INSERT INTO Alarm (ID, Site_ID, TransType, [DateTime], AccessType_ID, Person_ID) VALUES (@ID, @Site, @Type, @Time, @Reader, @Person)",
                             "@ID", Guid.NewGuid, "@Site", site.ID, "@Type", CInt(Enums.TransactionType.AccessGranted), "@Time", Utils.ConvertDateToUTCDate(reader.Time), "@Reader", reader.ID, "@Person", personID)
        Next
        Dim export As New IO.StringWriter

        ' The range starts an hour before the arrival and ends now, so it covers both events of
        ' the stay.
        Dim hours As DataSet = DAL.CreateReport.CumulativeHours({site.ID}.ToList, {personID}.ToList, {readerIn, readerOut}.ToList, arrived.AddHours(-1), Date.Now)
        DataTableWriter.WriteDataTable(hours.Tables("CumulativeHours"), export, True)

        ' RemoveEmptyEntries keeps a trailing newline from counting as an extra line.
        Dim lines() As String = export.ToString.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        ' Two lines are expected: a heading line first, then the single stay.
        Assert.Equal(2, lines.Length)
        Assert.StartsWith("""Ann Lee""", lines(1))
        ' 90 minutes between the in and out events is written as "01:30".
        Assert.Contains("""01:30""", lines(1))
    End Sub

    ''' <summary>
    ''' The people information page's export: a line for each person, with the person's
    ''' credential numbers.
    ''' </summary>
    <Fact>
    Public Sub ThePeopleInformationExportListsEachPersonWithCredentials()
        TestData.SignIn(Enums.UserType.User, "CanRunReports")
        ' The helper links one active credential with this number to a new person.
        Dim personID As Guid = SeedPersonWithCredential("Bo", "Berg", "10042")

        ' Only the seeded person's ID is passed, so the export should hold just that person.
        Dim people As DataSet = DAL.CreateReport.PeopleList({personID}.ToList, True, Guid.Empty)
        Dim export As New IO.StringWriter
        DataTableWriter.WriteDataTable(people.Tables("PeopleInformation"), export, True)

        Dim lines() As String = export.ToString.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        ' One heading line plus one line for the person.
        Assert.Equal(2, lines.Length)
        Assert.Contains("""Bo Berg""", lines(1))
        ' The credential number appears on the person's own line, so credentials are joined to
        ' people in the export.
        Assert.Contains("""10042""", lines(1))
    End Sub

    ''' <summary>
    ''' The people information page's short report (not detailed) as the report viewer renders it:
    ''' each person with the numbers of his credentials.
    ''' </summary>
    <Fact>
    Public Sub ThePeopleListReportShowsEachPersonsCredentials()
        TestData.SignIn(Enums.UserType.User, "CanRunReports")
        Dim personID As Guid = SeedPersonWithCredential("Cy", "Dahl", "20077")
        ' The same PeopleList call as the export test. Here its People and Credentials tables feed
        ' the report separately.
        Dim people As DataSet = DAL.CreateReport.PeopleList({personID}.ToList, True, Guid.Empty)
        Dim report As New PeopleList
        report.DataSource = people.Tables("People")
        ' Credentials are handed over as their own table, so the report has to match them to each
        ' person itself.
        report.Credentials = people.Tables("Credentials")

        Dim pdf As Byte() = New Telerik.Reporting.Processing.ReportProcessor().RenderReport("PDF", New Telerik.Reporting.InstanceReportSource With {.ReportDocument = report}, Nothing).DocumentBytes

        Dim rendered As String = System.Text.Encoding.ASCII.GetString(pdf)
        Assert.Contains("(Cy Dahl)", rendered)
        Assert.Contains("(20077)", rendered)
        Assert.DoesNotContain("#ERROR#", rendered)
    End Sub

    ''' <summary>
    ''' The low batteries report as the viewer builds it: each door group's nested lock table lists
    ''' that group's own locks.
    ''' </summary>
    <Fact>
    Public Sub TheLowBatteriesReportListsEachDoorGroupsOwnLocks()
        ' The lock table is built by hand with the column names and types the report reads, so no
        ' database is needed.
        Dim locks As New DataTable("LockInfo")
        For Each column In {"Name", "DGName", "SiteName"}
            locks.Columns.Add(column, GetType(String))
        Next
        For Each column In {"LockModel", "BatteryStatus"}
            locks.Columns.Add(column, GetType(Integer))
        Next
        For Each column In {"DG_ID", "Site_ID"}
            locks.Columns.Add(column, GetType(Guid))
        Next
        Dim siteID As Guid = Guid.NewGuid
        For Each group In {New With {.ID = Guid.NewGuid, .Name = "North wing", .Lock = "Room 101"}, New With {.ID = Guid.NewGuid, .Name = "South wing", .Lock = "Room 202"}}
            ' Values follow the order the columns were added: Name, DGName, SiteName, LockModel,
            ' BatteryStatus, DG_ID, Site_ID. Both groups share one site.
            locks.Rows.Add(group.Lock, group.Name, "Main", 0, 2, group.ID, siteID)
        Next
        ' ToTable with True keeps distinct Site_ID and SiteName pairs, giving one site row for the
        ' report. InfoDT gets the full lock table for the nested lists.
        Dim report As New EPlexLowBatteries With {.DataSource = New DataView(locks).ToTable(True, "Site_ID", "SiteName"), .InfoDT = locks}

        Dim pdf As Byte() = New Telerik.Reporting.Processing.ReportProcessor().RenderReport("PDF", New Telerik.Reporting.InstanceReportSource With {.ReportDocument = report}, Nothing).DocumentBytes

        Dim rendered As String = System.Text.Encoding.ASCII.GetString(pdf)
        ' Each IndexOf gives the position of a text in the rendered PDF, or -1 if it is missing.
        Dim order As Integer() = {"(North wing)", "(Room 101)", "(South wing)", "(Room 202)"}.Select(Function(text) rendered.IndexOf(text)).ToArray
        Assert.DoesNotContain(-1, order)
        ' Ascending positions mean each group's name comes before its own lock, and the first
        ' group's block ends before the second begins.
        Assert.Equal(order.OrderBy(Function(i) i), order)
        ' The first group's lock appears once, so it is not repeated under the other group.
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(rendered, "\(Room 101\)").Count)
    End Sub

    ''' <summary>
    ''' The site setup report's users subreport as the viewer renders it: an administrator's type
    ''' shows as Administrator.
    ''' </summary>
    <Fact>
    Public Sub TheSiteSetupReportShowsTheTypeOfEachUser()
        ' An Administrator-type user with the Administrator and CanRunReports rights is signed in.
        ' That user is the one the Users table should list.
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.Administrator, "Administrator", "CanRunReports"))
        ' Of the boolean switches, only the first is True.
        Dim setup As DataSet = DAL.CreateReport.SiteSetup(site.ID, True, False, False, False, False, False, False, False, False, False, False, False,
                                                          False, False, False, False, False, False, False, False, False, False, False, False)
        ' Only the Users subreport is rendered, bound directly to the Users table.
        Dim report As New SiteUsers With {.DataSource = setup.Tables("Users")}

        Dim pdf As Byte() = New Telerik.Reporting.Processing.ReportProcessor().RenderReport("PDF", New Telerik.Reporting.InstanceReportSource With {.ReportDocument = report}, Nothing).DocumentBytes

        Dim rendered As String = System.Text.Encoding.ASCII.GetString(pdf)
        ' The type is compared with its resource text, as the report is expected to show it.
        Assert.Contains("(" & Utils.GetEnumResource("Administrator") & ")", rendered)
        Assert.DoesNotContain("#ERROR#", rendered)
    End Sub

    ''' <summary>
    ''' The schedule assignment report shows the title of a section (an odd row type whose AssignedTo
    ''' holds the title) above its column heading and entries.
    ''' </summary>
    <Fact>
    Public Sub TheScheduleAssignmentReportShowsTheTitleOfEachSection()
        ' The rows are built by hand, with the RowType, AssignedTo, Name and Name2 columns the
        ' report reads.
        Dim rows As New DataTable
        rows.Columns.Add("RowType", GetType(Integer))
        For Each column As String In {"AssignedTo", "Name", "Name2"}
            rows.Columns.Add(column, GetType(String))
        Next
        ' The section row keeps its title in AssignedTo and leaves the name columns empty.
        rows.Rows.Add(77, "Door group access", "", "")
        ' This row carries the column heading texts in Name and Name2.
        rows.Rows.Add(79, "", "Group", "Reader")
        rows.Rows.Add(80, "", "#001 - Cleaners", "#01 - Front door")
        Dim report As New ScheduleAssignment With {.DataSource = rows}

        ' The PDF is rendered and decoded in one step, as in the other rendering tests.
        Dim pdf As String = System.Text.Encoding.ASCII.GetString(New Telerik.Reporting.Processing.ReportProcessor().RenderReport("PDF", New Telerik.Reporting.InstanceReportSource With {.ReportDocument = report}, Nothing).DocumentBytes)

        ' The title text comes from AssignedTo, which only the section row fills.
        Assert.Contains("(Door group access)", pdf)
        Assert.Contains("(#001 - Cleaners)", pdf)
    End Sub

    ''' <summary>
    ''' The system log report filtered by action lists only entries of that action.
    ''' </summary>
    <Fact>
    Public Sub TheSystemLogReportFilteredByActionListsOnlyThatAction()
        ' A Master-type user is signed in, and a site is seeded for that user.
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.Master))

        ' The named transactionType argument restricts the log to LogIn entries.
        Dim log As DataTable = DAL.CreateReport.SystemLog({site.ID}.ToList, True, False, False, False, True, False, False, False, 100,
                                                          transactionType:=CInt(Enums.SystemTransactionType.LogIn))

        ' NotEmpty stops the All check below from passing on an empty table.
        Assert.NotEmpty(log.Rows)
        ' Every returned row must carry the LogIn type in its Type column.
        Assert.All(log.Rows.Cast(Of DataRow), Sub(row) Assert.Equal(CInt(Enums.SystemTransactionType.LogIn), CInt(row("Type"))))
    End Sub

    ''' <summary>
    ''' The holiday report with past holidays included lists a holiday whose one date is past.
    ''' </summary>
    <Fact>
    Public Sub TheHolidayReportWithPastHolidaysListsAHolidayThatHasPassed()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "CanRunReports"))
        Dim holidayID As Guid = Guid.NewGuid
        ' The holiday occurs once, one year ago, so it is entirely in the past.
        TestData.Execute("INSERT INTO Holiday (ID, IsMaster, Name, HolidayDate, RecurrenceMode, Deleted) VALUES (@ID, 0, N'Old fair', @Date, @Mode, 0)",
                         "@ID", holidayID, "@Date", Date.Today.AddYears(-1), "@Mode", CInt(Enums.HolidayRecurrenceMode.Once))
        ' SiteHolidays links the holiday to the seeded site. Without that row, HolidayDetails for
        ' the site would not see it.
        TestData.Execute("INSERT INTO SiteHolidays (Site_ID, Holiday_ID, HolidayType) VALUES (@Site, @ID, 0)", "@Site", site.ID, "@ID", holidayID)

        ' The holiday's ID is the only one passed.
        Dim details As DataSet = DAL.CreateReport.HolidayDetails(site.ID, {holidayID}.ToList, True, True)

        ' Single checks that exactly one holiday row comes back, and it must be the past one.
        Assert.Equal("Old fair", details.Tables("Holidays").Rows.Cast(Of DataRow).Single()("Name"))
    End Sub

    ''' <summary>
    ''' The door in/out summary counts a reader's entries beside its events without a direction.
    ''' </summary>
    <Fact>
    Public Sub TheDoorInOutSummaryCountsEntriesBesideEventsWithoutDirection()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "CanRunReports"))
        Dim panelID As Guid = Guid.NewGuid
        Dim doorID As Guid = Guid.NewGuid
        Dim readerID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO Panel (ID, Site_ID, Name, Deleted) VALUES (@ID, @Site, N'Hall ACU', 0)", "@ID", panelID, "@Site", site.ID)
        TestData.Execute("INSERT INTO Door (ID, Panel_ID, Number, Name, Deleted) VALUES (@ID, @Panel, 1, N'Hall', 0)", "@ID", doorID, "@Panel", panelID)
        ' The reader's own Direction column is 0. The direction the summary counts comes from each
        ' event.
        TestData.Execute("INSERT INTO Reader (ID, Panel_ID, Number, Name, Direction, Deleted) VALUES (@ID, @Panel, 1, N'Hall in', 0, 0)", "@ID", readerID, "@Panel", panelID)
        ' DoorReaders ties the reader to the door, so the summary can place the reader's events
        ' under a door.
        TestData.Execute("INSERT INTO DoorReaders (Door_ID, Reader_ID) VALUES (@Door, @Reader)", "@Door", doorID, "@Reader", readerID)
        ' One event records an In direction and one has none (DBNull), which is stored as NULL.
        For Each direction As Object In New Object() {CInt(Enums.Direction.In), DBNull.Value}
            TestData.Execute("INSERT INTO Alarm (ID, Type, Site_ID, Panel_ID, TransType, [DateTime], AccessType_ID, Direction) VALUES (@ID, 1, @Site, @Panel, @Type, @Time, @Reader, @Direction)",
                             "@ID", Guid.NewGuid, "@Site", site.ID, "@Panel", panelID, "@Type", CInt(Enums.TransactionType.AccessGranted), "@Time", Date.UtcNow, "@Reader", readerID, "@Direction", direction)
        Next

        Dim summary As DataTable = DAL.CreateReport.DoorInOutSummary({site.ID}.ToList, {readerID}.ToList, Date.Now.AddHours(-1), Date.Now.AddHours(1))

        ' InCount is 1: only the event with an In direction counts as an entry, and the event
        ' without a direction does not add to it. Single checks that both events fall on one
        ' summary row.
        Assert.Equal(1, summary.Rows.Cast(Of DataRow).Single()("InCount"))
    End Sub

    ''' <summary>
    ''' The transaction report with the graph and the selected hours only: the graph counts only
    ''' the events the rows list, those in the hours of the start and end.
    ''' </summary>
    <Fact>
    Public Sub TheTransactionGraphCountsOnlyTheEventsOfTheSelectedHours()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "CanRunReports"))
        Dim panelID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO Panel (ID, Site_ID, Name, Deleted) VALUES (@ID, @Site, N'Yard ACU', 0)", "@ID", panelID, "@Site", site.ID)
        ' Two days ago at midnight UTC is the base for the event times and the range.
        Dim dayBefore As Date = Date.UtcNow.Date.AddDays(-2)
        ' The +34 hour event falls at 10:00 on the second day, and the +15 hour event at 15:00 on
        ' the first day.
        For Each time As Date In {dayBefore.AddHours(34), dayBefore.AddHours(15)}
            TestData.Execute("INSERT INTO Alarm (ID, Type, Site_ID, Panel_ID, TransType, [DateTime], Location) VALUES (@ID, 1, @Site, @Panel, @Type, @Time, N'Yard')",
                             "@ID", Guid.NewGuid, "@Site", site.ID, "@Panel", panelID, "@Type", CInt(Enums.TransactionType.AccessGranted), "@Time", time)
        Next
        ' The range runs from 09:00 on the first day to 11:00 on the second, given in converted
        ' time. With SelectedTimeOnly, only events between those hours on each day qualify.
        Dim report As New TransactionReport With {.Name = "Mornings", .IncludeGraph = True, .SelectedTimeOnly = True,
                                                  .FromDate = Utils.ConvertDateFromUTCDate(dayBefore.AddHours(9)), .ToDate = Utils.ConvertDateFromUTCDate(dayBefore.AddHours(35))}
        report.AddFilter(Enums.ReportFilterType.Site, site.ID, Nothing)
        report.AddFilter(Enums.ReportFilterType.Transaction, Nothing, Enums.TransactionType.AccessGranted)

        ' MakeReport builds the generator, whose DataSource holds the rows and whose Graph1 holds
        ' the chart data.
        Dim generator As TransactionReportGenerator = report.MakeReport()

        ' Only the 10:00 event is inside the selected hours. The 15:00 event is within the dates
        ' but outside the hours.
        Assert.Single(DirectCast(generator.DataSource, DataTable).Rows)
        ' The graph's single row counts 1, so the excluded event is left out of the graph as well.
        Assert.Equal(1, DirectCast(generator.Graph1.DataSource, DataTable).Rows.Cast(Of DataRow).Single()("TransNo"))
    End Sub

    ''' <summary>
    ''' The visitor counts per month and per week count a visit in the period of its arrival: one on
    ''' a month's last day, and one on the Sunday after the hour the report starts at.
    ''' </summary>
    <Fact>
    Public Sub TheVisitorCountsPerMonthAndWeekCountAVisitInThePeriodItArrivesIn()
        ' Each seeded visitor has a surname of their own. Passing that surname restricts the count
        ' to that one visit.
        Dim monthEnd As String = SeedVisitor(New Date(2025, 3, 31, 8, 0, 0))
        Dim sunday As String = SeedVisitor(New Date(2025, 3, 16, 12, 0, 0))

        ' This range lies in the middle of the visit's month, yet the visit is expected to count
        ' in that month's row.
        Dim months As DataTable = DAL.CreateReport.VisitInformation(2, -1, Utils.ConvertDateFromUTCDate(New Date(2025, 3, 10)), Utils.ConvertDateFromUTCDate(New Date(2025, 3, 20)), "", monthEnd, False, Nothing)
        ' This range ends on the visit's Sunday, hours after its arrival time, so the visit must
        ' fall in that week.
        Dim weeks As DataTable = DAL.CreateReport.VisitInformation(3, -1, Utils.ConvertDateFromUTCDate(New Date(2025, 3, 12, 10, 0, 0)), Utils.ConvertDateFromUTCDate(New Date(2025, 3, 16, 20, 0, 0)), "", sunday, False, Nothing)

        ' The month row is expected to count exactly one visitor.
        Assert.Equal(1, months.Rows.Cast(Of DataRow).Single()("TotalVisitors"))
        Assert.Equal(1, weeks.Rows.Cast(Of DataRow).Single()("TotalVisitors"))
    End Sub

    ''' <summary>
    ''' A person of a surname of his own with one visit of an hour from the arrival (UTC); returns
    ''' the surname.
    ''' </summary>
    Private Shared Function SeedVisitor(ByVal arrival As Date) As String
        Dim personID As Guid = Guid.NewGuid
        Dim visitID As Guid = Guid.NewGuid
        ' The first 12 hex digits of the ID in "N" form (no hyphens) make the surname unique, so
        ' filtering by it finds only this visitor.
        Dim surname As String = "Visitor" & personID.ToString("N").Substring(0, 12)
        TestData.Execute("INSERT INTO Person (ID, GivenName, Surname, Deleted) VALUES (@ID, N'Vic', @Surname, 0)", "@ID", personID, "@Surname", surname)
        ' The visit lasts one hour from its arrival. Both times are stored exactly as given.
        TestData.Execute("INSERT INTO Visit (ID, Arrival, Departure, Status, Deleted) VALUES (@ID, @Arrival, @Departure, 0, 0)", "@ID", visitID, "@Arrival", arrival, "@Departure", arrival.AddHours(1))
        ' PeopleByVisit ties the visitor to the visit.
        TestData.Execute("INSERT INTO PeopleByVisit (Visit_ID, Person_ID) VALUES (@Visit, @Person)", "@Visit", visitID, "@Person", personID)
        Return surname
    End Function

    ''' <summary>
    ''' An active person of a new person type, with no site settings, holding an active credential
    ''' of the number; returns the person's ID.
    ''' </summary>
    Private Shared Function SeedPersonWithCredential(ByVal givenName As String, ByVal surname As String, ByVal number As String) As Guid
        Dim personID As Guid = Guid.NewGuid
        Dim typeID As Guid = Guid.NewGuid
        Dim credentialID As Guid = Guid.NewGuid
        ' Each call creates its own person type, so seeded people do not share one.
        TestData.Execute("INSERT INTO PersonType (ID, Name) VALUES (@ID, N'Staff')", "@ID", typeID)
        TestData.Execute("INSERT INTO Person (ID, GivenName, Surname, PersonType_ID, IsActive, Deleted) VALUES (@ID, @Given, @Surname, @Type, 1, 0)",
                         "@ID", personID, "@Given", givenName, "@Surname", surname, "@Type", typeID)
        ' The credential is stored active, with the given number as a string.
        TestData.Execute("INSERT INTO [Credential] (ID, Number, Type, IsActive, Deleted) VALUES (@ID, @Number, 0, 1, 0)", "@ID", credentialID, "@Number", number)
        ' PersonCredentials links the credential to the person.
        TestData.Execute("INSERT INTO PersonCredentials (Person_ID, Credential_ID) VALUES (@Person, @Credential)", "@Person", personID, "@Credential", credentialID)
        Return personID
    End Function

End Class
