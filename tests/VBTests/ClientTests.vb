Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Valvivio
Imports Valvivio.ResourceTools

Public Class ClientTests

    <Fact>
    Public Sub AKeyMissingFromTheClientsFilesFallsBackToTheLibraryThenToTheKey()
        ' Under the invariant culture, a known key resolves to its text. An unknown key gives
        ' Nothing from GetResource, while ProvideValue shows the key itself.
        LocalizationExtension.CurrentCulture = CultureInfo.InvariantCulture

        Assert.Equal("Access Denied", LocalizationExtension.GetResource("AccessDenied"))
        Assert.Null(LocalizationExtension.GetResource("NoSuchResourceKey"))
        Assert.Equal("NoSuchResourceKey", New LocalizationExtension("NoSuchResourceKey").ProvideValue(Nothing))
    End Sub

    <Fact>
    Public Sub TheMainWindowKeepsASupportedLanguageOfTheSystem()
        ' The thread's UI culture is saved and restored in Finally, so the change does not reach
        ' other tests.
        Dim uiCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        Try
            Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo("fr")
            Assert.Equal("fr", New MainWindowVM().CurrentCulture.Name)
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = uiCulture
        End Try
    End Sub

    <Fact>
    Public Sub ImportAndExportColumnsTakeTheFileColumnMatchingTheirNames()
        Dim import As New ImportColumn(1, "Badge", New List(Of String) From {"Badge", "Badge No"}, Guid.NewGuid)
        ' Matching ignores case, since "BADGE" and "badge no" both match. The later candidate,
        ' "badge no", becomes Type in the file's own spelling.
        import.Update(New List(Of String) From {"Surname", "BADGE", "badge no"})
        Assert.Equal("badge no", import.Type)

        Dim export As New ExportColumn(2, 0, "Name", New List(Of String) From {"First Name"}) With {.Type = "Name"}
        ' The export column keeps Type "Name" although no file column matches it. Types holds an
        ' empty entry followed by the file's columns.
        export.Update(New List(Of String) From {"Surname"})
        Assert.Equal("Name", export.Type)
        Assert.Equal({"", "Surname"}, export.Types)
    End Sub

    <Fact>
    Public Sub DataTableWriterQuotesEveryFieldAndDoublesEmbeddedQuotes()
        Dim table As New DataTable
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Note", GetType(String))
        ' "Lee, Ann" contains a comma and the note contains quotes. The DBNull in the second row
        ' becomes an empty quoted field.
        table.Rows.Add("Lee, Ann", "say ""hi""")
        table.Rows.Add("Bob", DBNull.Value)
        Dim writer As New StringWriter

        DataTableWriter.WriteDataTable(table, writer, True, {"Name", "Note"})

        ' The header line is not quoted, but every value is, with inner quotes doubled: say "hi"
        ' becomes "say ""hi""".
        Assert.Equal({"Name,Note", """Lee, Ann"",""say """"hi""""""", """Bob"","""""},
                     writer.ToString.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Public Sub ARequiredGroupRangeAsksForBothEndsAndAStartNotPastItsEnd()
        Dim table As New DataTable("Group")
        table.Columns.Add("ID", GetType(Guid))
        table.Columns.Add("Number", GetType(Integer))
        ' Each Group stands on a row with ID and Number; low has Number 3 and high has 7.
        Dim low As New Group(table.Rows.Add(Guid.NewGuid, 3), Nothing)
        Dim high As New Group(table.Rows.Add(Guid.NewGuid, 7), Nothing)
        ' True makes the range required, so both ends report themselves missing before either is
        ' set.
        Dim range As New AuroraGroupRange(True)

        Assert.Equal("Please provide a starting group for this group range", range.Item("BeginningGroup"))
        Assert.Equal("Please provide an ending group for this group range", range.Item("EndingGroup"))
        ' A start of 7 after an end of 3 gives an error on each end. Setting the start to 3 clears
        ' both, so each end's check reads the other end.
        range.BeginningGroup = high
        range.EndingGroup = low
        Assert.Equal("Please select a starting group that is less than the ending group for this group range", range.Item("BeginningGroup"))
        Assert.Equal("Please select an ending group that is greater than the starting group for this group range", range.Item("EndingGroup"))
        range.BeginningGroup = low
        Assert.Null(range.Item("BeginningGroup"))
        Assert.Null(range.Item("EndingGroup"))
    End Sub

    <Fact>
    Public Sub IncludeNotFoundTransactionsCanBeSetBeforeAPersonAndAnnouncesItself()
        Dim viewModel As New PersonTransactionViewModel
        Dim changed As New List(Of String)
        AddHandler viewModel.PropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)

        ' The view model has no person yet; the setter must still work and raise exactly one
        ' PropertyChanged, for its own name.
        viewModel.IncludeNotFoundTransactions = True

        Assert.Equal({"IncludeNotFoundTransactions"}, changed)
    End Sub

    ''' <summary>
    ''' The people in/out report prints its rows on the page of the column headers above them.
    ''' </summary>
    <Fact>
    Public Sub PeopleInOutPrintsItsRowsUnderTheirHeadersOnOnePage()
        Dim seen As New DataTable
        seen.Columns.Add("LastSeen", GetType(Date))
        seen.Columns.Add("Direction", GetType(Integer))
        For Each column As String In {"DoorName", "PersonName", "SiteName"}
            seen.Columns.Add(column, GetType(String))
        Next
        ' A single row suffices. In the rendered PDF the name must appear, and "/Count 1 " in the
        ' page tree shows one page.
        seen.Rows.Add(Date.UtcNow, 1, "Front door", "Alice Archer", "Main")

        Dim report As New PeopleInOutAll With {.DataSource = seen}
        ' The PDF bytes are read as ASCII so the test can search both text and PDF keys.
        Dim pdf As String = Encoding.ASCII.GetString(New Telerik.Reporting.Processing.ReportProcessor().RenderReport("PDF", New Telerik.Reporting.InstanceReportSource With {.ReportDocument = report}, Nothing).DocumentBytes)

        Assert.Contains("Alice Archer", pdf)
        Assert.Contains("/Count 1 ", pdf)
    End Sub

    <Fact>
    Public Sub AnOptionalGroupRangeWithOnlyAnEndReportsItsMissingStart()
        Dim table As New DataTable("Group")
        table.Columns.Add("ID", GetType(Guid))
        table.Columns.Add("Number", GetType(Integer))
        ' With no start and an end of 7, Error lists the property name, then the message indented
        ' by five spaces, each followed by a newline.
        Dim range As New AuroraGroupRange(Nothing, New Group(table.Rows.Add(Guid.NewGuid, 7), Nothing))

        Assert.Equal("BeginningGroup" & Environment.NewLine & "     Please provide a starting group for this group range" & Environment.NewLine, range.Error)
    End Sub

    ''' <summary>
    ''' The E-Plex door access report's ItemDataBinding keeps, under each door, only the PeopleDT
    ''' rows with that door's Door_ID.
    ''' </summary>
    <Fact>
    Public Sub EPlexDoorAccessListsEachPersonUnderTheirOwnDoor()
        Dim frontDoor As Guid = Guid.NewGuid
        Dim backDoor As Guid = Guid.NewGuid
        Dim doors As New DataTable
        doors.Columns.Add("Door_ID", GetType(Guid))
        doors.Columns.Add("Door_Name", GetType(String))
        doors.Rows.Add(frontDoor, "Front door")
        doors.Rows.Add(backDoor, "Back door")
        Dim people As New DataTable
        For Each column As String In {"Person_Name", "Number", "Group_Name", "TimeZone_Name"}
            people.Columns.Add(column, GetType(String))
        Next
        people.Columns.Add("Door_ID", GetType(Guid))
        people.Columns.Add("TimeZone_ID", GetType(Guid))
        people.Rows.Add("Alice Archer", "1001", "Staff", "Office hours", frontDoor, Guid.NewGuid)
        people.Rows.Add("Bob Baker", "1002", "Cleaners", "Evenings", backDoor, Guid.NewGuid)

        ' PeopleDT is supplied besides DataSource, and each person row carries its door's Door_ID.
        Dim report As New EPlexDoorAccess With {.DataSource = doors, .PeopleDT = people}
        Dim pdf As String = Encoding.ASCII.GetString(New Telerik.Reporting.Processing.ReportProcessor().RenderReport("PDF", New Telerik.Reporting.InstanceReportSource With {.ReportDocument = report}, Nothing).DocumentBytes)

        ' Each text's position in the PDF is taken. An ascending order means front door, Alice,
        ' back door and Bob appear in that sequence, and no -1 means all four are present.
        Dim order As Integer() = {"Front door", "Alice Archer", "Back door", "Bob Baker"}.Select(Function(text) pdf.IndexOf(text)).ToArray
        Assert.Equal(order.OrderBy(Function(i) i), order)
        Assert.DoesNotContain(-1, order)
        ' Equal first and last positions mean each name is printed once, so Alice does not repeat
        ' under the back door.
        Assert.Equal(pdf.IndexOf("Alice Archer"), pdf.LastIndexOf("Alice Archer"))
        Assert.Equal(pdf.IndexOf("Bob Baker"), pdf.LastIndexOf("Bob Baker"))
    End Sub

End Class
