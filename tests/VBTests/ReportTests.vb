Imports Valvivio

<Collection("Database")>
Public Class ReportTests

    <Fact>
    Public Sub PeopleByHourCountsEachPersonOncePerHour()
        Dim reader As Guid = Guid.NewGuid
        Dim person As Guid = Guid.NewGuid
        Dim hourAgo As Date = Date.UtcNow.AddHours(-1)
        For Each seed In {New With {.Person = person, .Time = hourAgo}, New With {.Person = person, .Time = hourAgo.AddSeconds(1)}, New With {.Person = Guid.NewGuid, .Time = hourAgo}}
            TestData.Execute("INSERT INTO Alarm (ID, TransType, [DateTime], AccessType_ID, Person_ID) VALUES (@ID, @Type, @Time, @Reader, @Person)",
                             "@ID", Guid.NewGuid, "@Type", CInt(Enums.TransactionType.AccessGranted), "@Time", seed.Time, "@Reader", reader, "@Person", seed.Person)
        Next
        Dim startDate, endDate As Date

        Dim hours As DataTable = DAL.CreateReport.TotalPeopleByHour(Guid.NewGuid, "Main", New List(Of Guid) From {reader}, startDate, endDate, False, Nothing)

        Assert.Equal(24, hours.Rows.Count)
        Dim counted As DataRow = hours.Rows.Cast(Of DataRow).Single(Function(r) CInt(r("GrantedCounter")) > 0)
        Assert.Equal(2, counted("GrantedCounter"))
        Assert.Equal(Utils.ConvertDateFromUTCDate(hourAgo).ToString("HH:00"), counted("GrantedHour"))
    End Sub

    ''' <summary>
    ''' The filters the transaction report page's handlers build: a site and a person added, a door
    ''' added then deselected, a transaction type chosen; saved and read back.
    ''' </summary>
    <Fact>
    Public Sub TheTransactionReportKeepsTheFiltersOfThePageSelections()
        TestData.SignIn(Enums.UserType.User, "CanRunReports")
        Dim siteID As Guid = Guid.NewGuid
        Dim personID As Guid = Guid.NewGuid
        Dim report As New TransactionReport With {.Name = "Night shift"}

        report.AddFilter(Enums.ReportFilterType.Site, siteID, Nothing)
        report.AddFilter(Enums.ReportFilterType.Person, personID, Nothing)
        report.Filters.Remove(report.AddFilter(Enums.ReportFilterType.Door, Guid.NewGuid, Nothing))
        report.AddFilter(Enums.ReportFilterType.Transaction, Nothing, Enums.TransactionType.AccessGranted)
        report.Save()

        Dim stored As TransactionReport = TransactionReport.GetReport(report.ID)
        Assert.Equal({siteID}, stored.SiteFilters.Select(Function(f) f.Filter_ID.Value))
        Assert.Equal({personID}, stored.Filters.Where(Function(f) f.FilterType = Enums.ReportFilterType.Person).Select(Function(f) f.Filter_ID.Value))
        Assert.Equal(New Integer?() {Enums.TransactionType.AccessGranted}, stored.Filters.Where(Function(f) f.FilterType = Enums.ReportFilterType.Transaction).Select(Function(f) f.TransactionType))
        Assert.Equal(3, stored.Filters.Count)
    End Sub

    ''' <summary>
    ''' The page's "All devices" box: devices of two kinds chosen, then the box ticked; every
    ''' device filter goes, the site, person and transaction filters stay, also once saved.
    ''' </summary>
    <Fact>
    Public Sub TickingAllDevicesDropsEveryDeviceFilterOfTheReport()
        TestData.SignIn(Enums.UserType.User, "CanRunReports")
        Dim report As New TransactionReport With {.Name = "Doors"}
        report.AddFilter(Enums.ReportFilterType.Site, Guid.NewGuid, Nothing)
        report.AddFilter(Enums.ReportFilterType.Person, Guid.NewGuid, Nothing)
        report.AddFilter(Enums.ReportFilterType.Door, Guid.NewGuid, Nothing)
        report.AddFilter(Enums.ReportFilterType.EPlexDoor, Guid.NewGuid, Nothing)
        report.AddFilter(Enums.ReportFilterType.Transaction, Nothing, Enums.TransactionType.AccessGranted)
        Assert.False(report.AllDevices)

        report.AllDevices = True
        report.Save()

        Dim stored As TransactionReport = TransactionReport.GetReport(report.ID)
        Assert.True(stored.AllDevices)
        Assert.False(stored.AllPeople)
        Assert.Equal(3, stored.Filters.Count)
    End Sub

End Class
