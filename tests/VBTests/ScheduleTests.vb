Imports System.ComponentModel.DataAnnotations
Imports System.Globalization
Imports System.Threading
Imports Valvivio

''' <summary>
''' SignIn sets Thread.CurrentPrincipal and several tests change the shared ApplicationSettings
''' lists, so the Database collection keeps these tests from running in parallel with the others in
''' it.
''' </summary>
<Collection("Database")>
Public Class ScheduleTests

    ''' <summary>
    ''' The day of the month that is the nth (5: the last) given weekday of the month.
    ''' </summary>
    Private Shared Function NthWeekday(ByVal year As Integer, ByVal month As Integer, ByVal weekday As DayOfWeek, ByVal week As Integer) As Date
        ' Lists each date of the month that falls on the weekday, in calendar order, so index week
        ' - 1 is the nth occurrence.
        Dim days As List(Of Date) = Enumerable.Range(1, Date.DaysInMonth(year, month)).Select(Function(d) New Date(year, month, d)).Where(Function(d) d.DayOfWeek = weekday).ToList
        ' Week 5 takes the last entry instead of index 4, so it works when the weekday occurs only
        ' four times; for example, Mondays on the 1st, 8th, 15th, 22nd and 29th give the 29th for
        ' week 5 and the 8th for week 2.
        Return If(week = 5, days.Last, days(week - 1))
    End Function

    <Fact>
    Public Sub HolidaysFallOnTheirNextDate()
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' The culture is pinned for the calls below and restored in Finally, so later code on this
        ' thread keeps the culture it had.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            Dim today As Date = Date.Today
            ' A single date: upcoming while not past.
            Assert.Equal(today.AddDays(10), Holiday.GetUpcomingDate(0, 0, 0, 0, today.AddDays(10)))
            ' With the first four arguments zero, yesterday yields Date.MinValue rather than any
            ' later date.
            Assert.Equal(Date.MinValue, Holiday.GetUpcomingDate(0, 0, 0, 0, today.AddDays(-1)))

            ' The fourth Thursday and the last Monday of a month, this year's unless passed.
            For Each rule In {New With {.Week = 4, .Day = DayOfWeek.Thursday, .Month = 11}, New With {.Week = 5, .Day = DayOfWeek.Monday, .Month = 5}}
                Dim expected As Date = NthWeekday(today.Year, rule.Month, rule.Day, rule.Week)
                ' Only a date strictly before today moves to next year, so an occurrence falling
                ' on today is still expected this year.
                If expected < today Then expected = NthWeekday(today.Year + 1, rule.Month, rule.Day, rule.Week)
                ' The first argument is 2 and no date is passed, so the expected value comes from
                ' weekday, week and month alone.
                Assert.Equal(expected, Holiday.GetUpcomingDate(2, rule.Day, rule.Week, rule.Month))
            Next
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>
    ''' A yearly holiday on 29 February falls on 28 February in a year without that day.
    ''' </summary>
    <Fact>
    Public Sub AYearlyHolidayOnTheLeapDayFallsOnItsNextDate()
        ' March 1 minus one day is February 29 in a leap year and February 28 otherwise, e.g. 2025
        ' gives 28 February.
        Dim lastOfFebruary = Function(year As Integer) New Date(year, 3, 1).AddDays(-1)
        Dim expected As Date = lastOfFebruary(Date.Today.Year)
        ' An end of February already behind today moves to next year, which may itself be a leap
        ' year giving the 29th.
        If expected < Date.Today Then expected = lastOfFebruary(Date.Today.Year + 1)

        ' The stored date is 29 February 2024; with first argument 1 the result must be the coming
        ' last day of February, whatever year it falls in.
        Assert.Equal(expected, Holiday.GetUpcomingDate(1, 0, 0, 0, New Date(2024, 2, 29)))
    End Sub

    <Fact>
    Public Sub AGroupRangeRefusesAStartPastItsEnd()
        Dim table As New DataTable("Group")
        table.Columns.Add("ID", GetType(Guid))
        table.Columns.Add("Number", GetType(Integer))
        ' A bare table with ID and Number is enough for Group to wrap each row; the groups are
        ' numbered 3, 5 and 7 in list order.
        Dim groups As List(Of Group) = {3, 5, 7}.Select(Function(n) New Group(table.Rows.Add(Guid.NewGuid, n), Nothing)).ToList
        Dim range As New GroupRange(groups(0))

        range.BeginningGroup = groups(1)
        ' With the beginning at 5, an end of 3 would put the start past the end, so the setter
        ' throws ValidationException.
        Assert.Throws(Of ValidationException)(Sub() range.EndingGroup = groups(0))
        range.EndingGroup = groups(1)
        ' With both ends at 5, moving the beginning to 7 is refused the same way.
        Assert.Throws(Of ValidationException)(Sub() range.BeginningGroup = groups(2))

        ' The refused assignments leave both ends on group 5.
        Assert.Same(groups(1), range.BeginningGroup)
        Assert.Same(groups(1), range.EndingGroup)
    End Sub

    <Fact>
    Public Sub AnEPlexScheduleTakesOnePeriodADayWhileATimeZoneMergesTouchingPeriods()
        Dim ordinary As New TimeZone(Enums.ScheduleTypes.ValvivioSchedule)
        ' The TimeSpan day count matches the DayOfWeek value (Monday is 1), so times count from
        ' the start of the week; these two periods touch at noon.
        ordinary.AddTimePeriod(New TimePeriod(DayOfWeek.Monday, New TimeSpan(1, 8, 0, 0), New TimeSpan(1, 12, 0, 0)))
        ordinary.AddTimePeriod(New TimePeriod(DayOfWeek.Monday, New TimeSpan(1, 12, 0, 0), New TimeSpan(1, 13, 0, 0)))

        ' The second add merges into the first, leaving one period from Monday 08:00 to 13:00.
        Dim merged As TimePeriod = Assert.Single(ordinary.TimeZoneTimePeriods)
        Assert.Equal(New TimeSpan(1, 8, 0, 0), merged.StartTime)
        Assert.Equal(New TimeSpan(1, 13, 0, 0), merged.EndTime)

        Dim ePlex As New TimeZone(Enums.ScheduleTypes.EPlexSchedule)
        ePlex.AddTimePeriod(New TimePeriod(DayOfWeek.Monday, New TimeSpan(1, 8, 0, 0), New TimeSpan(1, 12, 0, 0)))
        ' An EPlex schedule takes one period a day, so a second Monday period is refused even
        ' though it does not touch the first.
        Assert.Throws(Of ValidationException)(Sub() ePlex.AddTimePeriod(New TimePeriod(DayOfWeek.Monday, New TimeSpan(1, 14, 0, 0), New TimeSpan(1, 16, 0, 0))))
        Assert.Single(ePlex.TimeZoneTimePeriods)
    End Sub

    ''' <summary>
    ''' A period added to a holiday of the time zone gets its own appointment on the client's
    ''' calendar, and the appointments of the holiday's other periods are kept.
    ''' </summary>
    <Fact>
    Public Sub AnAddedHolidayPeriodKeepsTheAppointmentsOfTheHolidaysOtherPeriods()
        Dim zone As New TimeZone(Enums.ScheduleTypes.ValvivioSchedule)
        ' Holiday index 0 gets a Sunday period before the view model exists, so the calendar
        ' starts with exactly one appointment built from it.
        zone.AddHolidayTimePeriod(New TimePeriod(DayOfWeek.Sunday, New TimeSpan(0, 8, 0, 0), New TimeSpan(0, 10, 0, 0)), 0)
        Dim calendar As New TimeZoneViewModel(zone)
        ' The reference is kept to check that the later add does not replace this appointment
        ' object.
        Dim morning As TimeZoneAppointment = Assert.Single(calendar.Holiday1.Appointments)

        ' The afternoon period is added to the zone, not to the view model, and the calendar's
        ' Holiday1 list must still show it.
        zone.AddHolidayTimePeriod(New TimePeriod(DayOfWeek.Sunday, New TimeSpan(0, 14, 0, 0), New TimeSpan(0, 16, 0, 0)), 0)

        Assert.Equal(2, calendar.Holiday1.Appointments.Count)
        ' Identity, not equality, is checked: the morning appointment object itself must survive
        ' the update.
        Assert.Contains(calendar.Holiday1.Appointments, Function(appointment) appointment Is morning)
    End Sub

    ''' <summary>
    ''' The calendar's list removes the block whose start and end both match, not another block of
    ''' the same start.
    ''' </summary>
    <Fact>
    Public Sub RemovingACalendarBlockLeavesAnotherOfTheSameStart()
        Dim morning As New TimePeriod(DayOfWeek.Monday, New TimeSpan(1, 8, 0, 0), New TimeSpan(1, 12, 0, 0))
        Dim workday As New TimePeriod(DayOfWeek.Monday, New TimeSpan(1, 8, 0, 0), New TimeSpan(1, 17, 0, 0))
        ' Both blocks start Monday 08:00; only their ends, 12:00 and 17:00, differ.
        Dim blocks As New TimeZoneAppointmentsList From {New TimeZoneAppointment(morning), New TimeZoneAppointment(workday)}

        ' The appointment passed is a new object, so Remove cannot find its target by reference;
        ' it must pick the 17:00 block and leave the morning one.
        blocks.Remove(New TimeZoneAppointment(workday))

        Assert.Same(morning, Assert.Single(blocks).TimePeriod)
    End Sub

    ''' <summary>
    ''' Seeds an active ACU of the site (panels queue nothing while disabled) and returns its ID.
    ''' </summary>
    Private Shared Function SeedActivePanel(ByVal site As Site) As Guid
        Dim panelID As Guid = Guid.NewGuid
        ' The serial is the first seven hex digits of the panel ID, so it changes with every
        ' seeded panel.
        TestData.Execute("INSERT INTO Panel (ID, Site_ID, Type, Name, Number, Password, OldPassword, SerialNumber, CommsType, CommsBaudRate, CommsPort, ReaderJumpers, IOCBComms, CardCountdown, LockdownLED, ReaderLED, ExtendedEntryRelay, CardLockoutSkip, SupervisionMode, ExtendedMemory, Deleted) " &
                         "VALUES (@ID, @Site, @Type, N'ACU', 1, N'VALVIVIO', N'VALVIVIO', @Serial, @Comms, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0)",
                         "@ID", panelID, "@Site", site.ID, "@Type", CInt(Enums.PanelType.CA4000), "@Serial", panelID.ToString("N").Substring(0, 7), "@Comms", CInt(Enums.PanelCommunicationType.Serial))
        ' The ACU row uses the panel's ID as its Panel_ID.
        TestData.Execute("INSERT INTO ACU (Panel_ID) VALUES (@ID)", "@ID", panelID)
        ' Status Active is what lets the saves in the tests below queue packages for this panel.
        TestData.Execute("INSERT INTO DeviceStatus (Device_ID, Status) VALUES (@ID, @Status)", "@ID", panelID, "@Status", CInt(Enums.PanelStatus.Active))
        Return panelID
    End Function

    <Fact>
    Public Sub AnAddedTimeZoneQueuesTheSitesTimeZonePackageOnSave()
        ' The user holds the Add-TimeZones role and is enrolled in the seeded site.
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Add-TimeZones"))
        Dim panelID As Guid = SeedActivePanel(site)

        Dim added As TimeZoneSettingsBySite = site.TimeZones.Create(Enums.ScheduleTypes.ValvivioSchedule)
        added.TimeZone.AddTimePeriod(New TimePeriod(DayOfWeek.Monday, New TimeSpan(1, 8, 0, 0), New TimeSpan(1, 17, 0, 0)))
        ' Saving through the site's list is what must queue the package for the site's active
        ' panel.
        site.TimeZones.Save()

        ' Execute returns the first column of the first row, so this reads the RequestedAction of
        ' the panel's queued package, expected to be 40.
        Assert.Equal(40, TestData.Execute("SELECT RequestedAction FROM ServerPackage WHERE Panel_ID = @ID", "@ID", panelID))
    End Sub

    <Fact>
    Public Sub ASiteHolidaySaveQueuesTheHolidayPackage()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Add-Holidays"))
        Dim panelID As Guid = SeedActivePanel(site)
        Dim holidayID As Guid = Guid.NewGuid
        ' The holiday is dated next year so it is upcoming whatever today is; the row is written
        ' directly, not through the model.
        TestData.Execute("INSERT INTO Holiday (ID, IsMaster, Name, HolidayDate, RecurrenceMode, Deleted) VALUES (@ID, 1, N'Fourth', @Date, @Mode, 0)",
                         "@ID", holidayID, "@Date", New Date(Date.Today.Year + 1, 7, 4), "@Mode", CInt(Enums.HolidayRecurrenceMode.Once))
        ' The master list is reloaded so the inserted row can be found by ID below.
        ApplicationSettings.MasterHolidays.Refresh(False)

        ' The site holiday is built from the cached master holiday, added to the site's list and
        ' saved.
        site.Holidays.Add(New SiteHoliday(site, ApplicationSettings.MasterHolidays.Single(Function(h) h.ID = holidayID)))
        site.Holidays.Save()

        ' The package queued for the panel under RequestedAction 22 must begin with the characters
        ' of code 4 then 7.
        Assert.StartsWith(ChrW(4) & ChrW(7), CStr(TestData.Execute("SELECT Package FROM ServerPackage WHERE Panel_ID = @ID AND RequestedAction = 22", "@ID", panelID)))
    End Sub

    <Fact>
    Public Sub ANewMasterHolidayIsSaved()
        TestData.SignIn(Enums.UserType.User, "Add-Holidays")
        Dim holiday As New MasterHoliday
        ' The holiday joins the list before its name and date are set, so the save must pick up
        ' properties changed after Add.
        ApplicationSettings.MasterHolidays.Add(holiday)
        ' A random suffix keeps the name distinct across runs against the same database.
        holiday.Name = "Founders " & Guid.NewGuid.ToString("N").Substring(0, 8)
        holiday.HolidayDate = Date.Today.AddDays(30)

        ApplicationSettings.MasterHolidays.Save()

        ' The saved row must be a master holiday, not deleted, carrying the name set above.
        Assert.Equal(holiday.Name, TestData.Execute("SELECT Name FROM Holiday WHERE ID = @ID AND IsMaster = 1 AND Deleted = 0", "@ID", holiday.ID))
    End Sub

    <Fact>
    Public Sub ADisposedHolidayNoLongerHearsOfItsDeletion()
        TestData.SignIn(Enums.UserType.User)
        Dim holidayID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO Holiday (ID, IsMaster, Name, HolidayDate, RecurrenceMode, Deleted) VALUES (@ID, 1, N'Easter', @Date, @Mode, 0)",
                         "@ID", holidayID, "@Date", New Date(Date.Today.Year + 1, 4, 1), "@Mode", CInt(Enums.HolidayRecurrenceMode.Once))
        ' Populate loads the holidays into the data layer so Find can return the seeded row.
        DAL.Holiday.Populate(Nothing)
        Dim holiday As New MasterHoliday(DAL.Holiday.Find(holidayID))
        Dim heard As Boolean = False
        AddHandler holiday.HolidayDeleted, Sub(item) heard = True
        ' The handler is attached before Dispose, so any event raised afterwards would set heard.
        holiday.Dispose()

        TestData.Execute("UPDATE Holiday SET Deleted = 1 WHERE ID = @ID", "@ID", holidayID)
        ' The deletion is made in the database and then reloaded, so the event could only come
        ' from this repopulate.
        DAL.Holiday.Populate(Nothing)

        Assert.False(heard)
    End Sub

    <Fact>
    Public Sub ADisposedSiteHolidayNoLongerHearsOfItsDeletion()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        Dim holidayID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO Holiday (ID, IsMaster, Name, HolidayDate, RecurrenceMode, Deleted) VALUES (@ID, 0, N'Closure', @Date, @Mode, 0)",
                         "@ID", holidayID, "@Date", New Date(Date.Today.Year + 1, 8, 1), "@Mode", CInt(Enums.HolidayRecurrenceMode.Once))
        ' The holiday is site-owned (IsMaster 0) and joined to the seeded site, so site.Holidays
        ' loads it as its single entry.
        TestData.Execute("INSERT INTO SiteHolidays (Site_ID, Holiday_ID, HolidayType) VALUES (@Site, @ID, 0)", "@Site", site.ID, "@ID", holidayID)
        Dim siteHoliday As SiteHoliday = site.Holidays.Single
        Dim heard As Boolean = False
        AddHandler siteHoliday.SiteHolidayDeleted, Sub(item) heard = True
        ' Disposed before the join row is deleted and the site's holidays are repopulated, so that
        ' reload must not raise the event on it.
        siteHoliday.Dispose()

        TestData.Execute("DELETE FROM SiteHolidays WHERE Holiday_ID = @ID", "@ID", holidayID)
        DAL.JoinSiteHolidays.Populate(site)

        Assert.False(heard)
    End Sub

    ''' <summary>
    ''' A master holiday removed and not yet saved stays removed through a refresh that keeps the
    ''' changes, and the save then deletes it.
    ''' </summary>
    <Fact>
    Public Sub ARemovedMasterHolidaySurvivesARefreshThatKeepsTheChanges()
        TestData.SignIn(Enums.UserType.User, "Delete-Holidays")
        Dim holidayID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO Holiday (ID, IsMaster, Name, HolidayDate, RecurrenceMode, Deleted) VALUES (@ID, 1, N'Boxing', @Date, @Mode, 0)",
                         "@ID", holidayID, "@Date", New Date(Date.Today.Year + 1, 12, 26), "@Mode", CInt(Enums.HolidayRecurrenceMode.Once))
        ' Loads the seeded row so it can be removed in memory before any save.
        ApplicationSettings.MasterHolidays.Refresh(False)
        ApplicationSettings.MasterHolidays.Remove(ApplicationSettings.MasterHolidays.Single(Function(h) h.ID = holidayID))

        ' A reload here still finds the row in the database, so only the kept change stops it from
        ' coming back.
        ApplicationSettings.MasterHolidays.Refresh(True)
        ApplicationSettings.MasterHolidays.Save()

        Assert.DoesNotContain(ApplicationSettings.MasterHolidays, Function(h) h.ID = holidayID)
        ' The save flags the Holiday row as Deleted instead of dropping it; the bit column reads
        ' back as Boolean True.
        Assert.Equal(True, TestData.Execute("SELECT Deleted FROM Holiday WHERE ID = @ID", "@ID", holidayID))
    End Sub

    ''' <summary>
    ''' A site's own holiday removed and not yet saved stays removed through a refresh that keeps
    ''' the changes, and the save then deletes it.
    ''' </summary>
    <Fact>
    Public Sub ARemovedSiteHolidaySurvivesARefreshThatKeepsTheChanges()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Delete-Holidays"))
        Dim holidayID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO Holiday (ID, IsMaster, Name, HolidayDate, RecurrenceMode, Deleted) VALUES (@ID, 0, N'Closure', @Date, @Mode, 0)",
                         "@ID", holidayID, "@Date", New Date(Date.Today.Year + 1, 8, 1), "@Mode", CInt(Enums.HolidayRecurrenceMode.Once))
        TestData.Execute("INSERT INTO SiteHolidays (Site_ID, Holiday_ID, HolidayType, IncludeInEPlex) VALUES (@Site, @ID, 1, 0)", "@Site", site.ID, "@ID", holidayID)
        site.Holidays.Remove(site.Holidays.Single)

        site.Holidays.Refresh(True)
        site.Holidays.Save()

        Assert.Empty(site.Holidays)
        ' As with master holidays, the Holiday row itself stays, flagged Deleted.
        Assert.Equal(True, TestData.Execute("SELECT Deleted FROM Holiday WHERE ID = @ID", "@ID", holidayID))
    End Sub

    <Fact>
    Public Sub ASavedScheduledTaskCanBeDeleted()
        TestData.SignIn(Enums.UserType.User, "Master")
        Dim task As ScheduledTask = ApplicationSettings.ScheduledTasks.Create(Enums.ScheduleType.TransactionReport)
        task.Email = "guard@example.com"
        task.Save()
        ' The ID is kept so the row can still be queried once the task has left the list.
        Dim taskID As Guid = task.ID
        Assert.Equal(1, CInt(TestData.Execute("SELECT COUNT(*) FROM ScheduledTask WHERE ID = @ID", "@ID", taskID)))

        ' Removing a saved task deletes its row at once, with no separate save, and drops the
        ' object from the list.
        ApplicationSettings.ScheduledTasks.Remove(task)

        Assert.Equal(0, CInt(TestData.Execute("SELECT COUNT(*) FROM ScheduledTask WHERE ID = @ID", "@ID", taskID)))
        Assert.DoesNotContain(ApplicationSettings.ScheduledTasks, Function(t) t Is task)
    End Sub

    <Fact>
    Public Sub AReportTaskWithoutAMailHostLeavesTheNextTaskToRun()
        ' Both tasks are transaction reports with a mail recipient, run with no mail host
        ' configured; the first one failing to send must not stop the second.
        Dim tasks As New List(Of RunTask) From {
            New RunTask(Guid.NewGuid, Enums.ScheduleType.TransactionReport, Guid.NewGuid, "guard@example.com", "First", False, False),
            New RunTask(Guid.NewGuid, Enums.ScheduleType.TransactionReport, Guid.NewGuid, "guard@example.com", "Second", False, False)}

        DAL.Agent.RunScheduledTasks(tasks, Date.Now)

        ' The second task must still get its ScheduledTaskLastRun row.
        Assert.Equal(1, CInt(TestData.Execute("SELECT COUNT(*) FROM ScheduledTaskLastRun WHERE ScheduledTask_ID = @ID", "@ID", tasks(1).ID)))
    End Sub

    <Fact>
    Public Sub AHolidayDateChangesWhileAnotherHolidayOfTheSiteIsRemoved()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-Holidays"))
        For Each name As String In {"Removed", "Moved"}
            Dim holidayID As Guid = Guid.NewGuid
            TestData.Execute("INSERT INTO Holiday (ID, IsMaster, Name, HolidayDate, RecurrenceMode, Deleted) VALUES (@ID, 0, @Name, @Date, @Mode, 0)",
                             "@ID", holidayID, "@Name", name, "@Date", New Date(Date.Today.Year + 1, 3, name.Length), "@Mode", CInt(Enums.HolidayRecurrenceMode.Once))
            TestData.Execute("INSERT INTO SiteHolidays (Site_ID, Holiday_ID, HolidayType) VALUES (@Site, @ID, 0)", "@Site", site.ID, "@ID", holidayID)
        Next
        Dim moved As Holiday = site.Holidays.Single(Function(h) h.Holiday.Name = "Moved").Holiday
        ' Removing one holiday leaves the site's list with a pending change while the other
        ' holiday is edited.
        site.Holidays.Remove(site.Holidays.Single(Function(h) h.Holiday.Name = "Removed"))

        Try
            ' The date change on the kept holiday must take effect while the sibling's removal is
            ' still pending.
            moved.HolidayDate = New Date(Date.Today.Year + 1, 4, 1)
            Assert.Equal(New Date(Date.Today.Year + 1, 4, 1), moved.HolidayDate.Value)
        Finally
            ' RejectChanges undoes the pending removal and the date change whether or not the
            ' assertion passes.
            site.Holidays.RejectChanges()
        End Try
    End Sub


    ''' <summary>
    ''' A holiday period is keyed on its holiday's own day, so the check of the second holiday
    ''' finds a period running all of that holiday.
    ''' </summary>
    <Fact>
    Public Sub ASecondHolidayPeriodRunningAllDayKeepsTheScheduleOn()
        Dim zone As New TimeZone(Enums.ScheduleTypes.ValvivioSchedule)
        ' The period spans a full day, 1.00:00 to 2.00:00, and AddHolidayTimePeriod takes a
        ' zero-based index, so 1 is the second holiday.
        zone.AddHolidayTimePeriod(New TimePeriod(DayOfWeek.Monday, New TimeSpan(1, 0, 0, 0), New TimeSpan(2, 0, 0, 0), DayOfWeek.Tuesday), 1)

        ' ShouldBeOnInHolidayHours takes the one-based number, so 2 asks about the same holiday
        ' stored at index 1.
        Assert.True(zone.ShouldBeOnInHolidayHours(2))
    End Sub

    <Fact>
    Public Sub UnsavedTimeZonesLeaveThePoolWhenItsChangesAreRejected()
        TestData.SignIn(Enums.UserType.User, "Add-TimeZones", "Delete-TimeZones")
        Dim kept As TimeZone = ApplicationSettings.TimeZones.CreateTimeZone(Enums.ScheduleTypes.ValvivioSchedule)
        Dim removed As TimeZone = ApplicationSettings.TimeZones.CreateTimeZone(Enums.ScheduleTypes.ValvivioSchedule)
        ' Both zones exist only in the shared pool, and one is removed before any save.
        ApplicationSettings.TimeZones.Remove(removed)

        ' Rejecting changes must drop both unsaved zones, the removed one and the kept one, since
        ' neither was ever stored.
        ApplicationSettings.TimeZones.RejectChanges()

        Assert.DoesNotContain(removed, ApplicationSettings.TimeZones)
        Assert.DoesNotContain(kept, ApplicationSettings.TimeZones)
    End Sub

    <Fact>
    Public Sub DeletingASavedTimeZoneTakesItsSchedulesOffTheSiteCount()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Add-TimeZones", "Delete-TimeZones"))
        Dim added As TimeZoneSettingsBySite = site.TimeZones.Create(Enums.ScheduleTypes.ValvivioSchedule)
        added.TimeZone.AddTimePeriod(New TimePeriod(DayOfWeek.Monday, New TimeSpan(1, 8, 0, 0), New TimeSpan(1, 17, 0, 0)))
        site.TimeZones.Save()
        ' After the save the site counts at least one schedule; CInt converts NumberOfSchedules
        ' for the comparison.
        Assert.NotEqual(0, CInt(site.TimeZones.NumberOfSchedules))

        ' The saved zone is found again by its ID and deleted, which must bring the count back to
        ' zero without a separate save.
        site.TimeZones.Delete(site.TimeZones.Single(Function(t) t.TimeZone.ID = added.TimeZone.ID))

        Assert.Equal(0, CInt(site.TimeZones.NumberOfSchedules))
    End Sub

End Class
