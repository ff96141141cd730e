' Builds the DataSet for a holiday report at one site, with four tables. Holidays lists every
' non-deleted holiday of the site with a computed upcoming date. Holiday holds only the requested
' holidays. Doors lists the site's doors with their time zones. Schedules gives the status lines
' for each requested holiday and door. All queries run on one connection opened here, and the
' Schedules step reads the three tables filled before it, so that order must stay. Nothing is
' returned when the database is already flagged unreachable or the connection fails to open.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

    Partial Class CreateReport

        Friend Shared Function HolidayDetails(ByVal siteID As Guid, ByVal holidayIDs As List(Of Guid), _
                                              ByVal includePastHolidays As Boolean, _
                                              ByVal includeNASchedules As Boolean) As System.Data.DataSet
            ' CanConnect is cleared below when opening fails, so once a connection fails every
            ' later call returns Nothing at once without touching the database.
            If Not DatabaseState.CanConnect Then Return Nothing

            Const HolidaysTable As String = "Holidays"
            Const DoorsTable As String = "Doors"
            Const SchedulesTable As String = "Schedules"

            ' Each holiday ID becomes its own parameter name: "@Holiday" plus the Guid with its
            ' hyphens removed, which is 32 hex characters. Distinct IDs therefore give distinct
            ' names, and only these names are placed in the SQL text.
            Dim queryParamNames() As String = (From item In holidayIDs Select "@Holiday" & item.ToString.Replace("-", "")).ToArray
            ' The joined names, such as "@HolidayA,@HolidayB", fill the IN (...) list of the
            ' detail query; the IDs themselves are bound as values further down.
            Dim queryParameterValues As String = String.Join(",", queryParamNames)

            ' Declared outside the loops and reassigned for each requested holiday before its
            ' doors are processed; it is the date passed to GetPreviousScheduleStatus.
            Dim holidayDates As DateTime
            ' Built by hand rather than filled from the reader, because HolidayDate, DayObserved,
            ' RecurrenceMode and HolidayType are computed values, not raw columns.
            Dim tableHol As New DataTable(HolidaysTable)
            tableHol.Columns.Add(New DataColumn("HolidayID", GetType(Guid)))
            tableHol.Columns.Add(New DataColumn("SiteID", GetType(Guid)))
            tableHol.Columns.Add(New DataColumn("HolidayDate", GetType(Date)))
            tableHol.Columns.Add(New DataColumn("Name", GetType(String)))
            tableHol.Columns.Add(New DataColumn("DayObserved", GetType(String)))
            tableHol.Columns.Add(New DataColumn("RecurrenceMode", GetType(String)))
            tableHol.Columns.Add(New DataColumn("HolidayType", GetType(Int32)))
            Dim ds As New System.Data.DataSet
            Using cn As System.Data.Common.DbConnection = GetNewConnection(True)
                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                'Holidays
                Dim commandText As String = "SELECT Holiday.*, SiteHolidays.HolidayType FROM Holiday INNER JOIN SiteHolidays ON SiteHolidays.Holiday_ID = Holiday.ID WHERE SiteHolidays.Site_ID = @Site_ID AND Holiday.Deleted = 0 ORDER BY Holiday.HolidayDate"
                Using cmd As DbCommand = GetNewCommand(commandText, cn, ReportTimeout)
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    Using dr As DbDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            While dr.Read
                                ' Null recurrence parts are passed as -1 and a null HolidayDate as
                                ' the default Date. A result equal to the default Date (compared
                                ' with Nothing below) means the holiday has no upcoming date.
                                Dim upcomingDate As DateTime = Valvivio.Holiday.GetUpcomingDate(CType(dr("RecurrenceMode"), HolidayRecurrenceMode), _
                                                        CType(If(IsDBNull(dr("RecurrenceDay")), -1, dr("RecurrenceDay")), Integer), _
                                                        CType(If(IsDBNull(dr("RecurrenceWeek")), -1, dr("RecurrenceWeek")), Integer), _
                                                        CType(If(IsDBNull(dr("RecurrenceMonth")), -1, dr("RecurrenceMonth")), Integer), _
                                                        CType(If(IsDBNull(dr("HolidayDate")), Nothing, dr("HolidayDate")), Date))
                                ' A holiday with no upcoming date is kept only when past holidays
                                ' are wanted. Its HolidayDate cell is then left null, because the
                                ' next assignment is skipped.
                                If upcomingDate <> Nothing OrElse includePastHolidays Then
                                    Dim row As DataRow = tableHol.NewRow
                                    row("HolidayID") = dr("ID")
                                    row("SiteID") = siteID
                                    If upcomingDate <> Nothing Then row("HolidayDate") = upcomingDate
                                    row("Name") = dr("Name")
                                    row("DayObserved") = Valvivio.Holiday.GetHolidayDescription(CType(dr("RecurrenceMode"), HolidayRecurrenceMode), _
                                                        CType(If(IsDBNull(dr("RecurrenceDay")), -1, dr("RecurrenceDay")), Integer), _
                                                        CType(If(IsDBNull(dr("RecurrenceWeek")), -1, dr("RecurrenceWeek")), Integer), _
                                                        CType(If(IsDBNull(dr("RecurrenceMonth")), -1, dr("RecurrenceMonth")), Integer), _
                                                        CType(If(IsDBNull(dr("HolidayDate")), Nothing, dr("HolidayDate")), Date))
                                    Dim RecurrenceMode As HolidayRecurrenceMode = CType(dr("RecurrenceMode"), HolidayRecurrenceMode)
                                    row("RecurrenceMode") = GetEnumResource(RecurrenceMode.ToString)
                                    ' Stored one above the database value, so 0 becomes 1. The
                                    ' Holiday and Schedules tables keep the raw value, so the same
                                    ' holiday differs by one between tables.
                                    row("HolidayType") = dr("HolidayType") + 1
                                    tableHol.Rows.Add(row)
                                End If
                            End While
                        End If
                    End Using

                    ' ToTable copies the rows in sorted order into a new table that replaces
                    ' tableHol. The later lookups by the name "Holidays" rely on the copy keeping
                    ' that table name.
                    tableHol.DefaultView.Sort = "HolidayDate asc"
                    tableHol = tableHol.DefaultView.ToTable
                    ds.Tables.Add(tableHol)
                End Using

                'holiday details
                Dim holTextDetail As String = String.Format("SELECT Holiday.*, Holiday.ID AS HolidayID, SiteHolidays.HolidayType FROM Holiday INNER JOIN " & _
                                                            "SiteHolidays ON SiteHolidays.Holiday_ID = Holiday.ID WHERE Holiday.ID IN ({0}) AND SiteHolidays.Site_ID = @Site_ID", queryParameterValues)
                Using holCommand As DbCommand = GetNewCommand(holTextDetail, cn, 90)
                    For i As Integer = 0 To queryParamNames.Length - 1
                        ' Parameter names and holidayIDs share an index, because the names were
                        ' built from the list in the same order.
                        holCommand.Parameters.Add(CreateParameterCheckValue(queryParamNames(i), DbDataType.UniqueIdentifier, holidayIDs(i)))
                    Next
                    holCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    Using da As DbDataAdapter = GetNewDataAdapter(holCommand, ReportTimeout)
                        ' Fills a table named "Holiday", which is separate from "Holidays". It
                        ' keeps every Holiday column plus the HolidayID alias and the raw
                        ' HolidayType, and only for requested IDs linked to this site.
                        da.Fill(ds, "Holiday")
                    End Using
                End Using

                Using doorCommand As DbCommand = GetNewCommand(90)
                    'door details
                    Dim doorText As String = "SELECT Panel.Name AS PanelName, Door.ID AS DoorID, Door.Name AS DoorName, " & _
                                                "[TimeZone].ID AS TimeZoneID, [TimeZone].Name AS TimeZoneName " & _
                                                "FROM Door " & _
                                                "INNER JOIN [TimeZone] ON Door.TimeZone_ID = [TimeZone].ID " & _
                                                "INNER JOIN Panel ON Door.Panel_ID = Panel.ID " & _
                                                "WHERE Panel.Site_ID = @Site_ID AND Panel.Deleted = 0 "
                    ' Unless N/A schedules are requested, doors whose time zone is the N/A zone
                    ' are left out of the Doors table, so they get no schedule rows.
                    If Not includeNASchedules Then
                        doorText += "AND Door.TimeZone_ID <> @TimeZone_ID "
                        doorCommand.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))
                    End If
                    doorCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    ' The text is assigned only after the optional clause is decided, and the
                    ' connection is attached here because this command was created with just a
                    ' timeout.
                    doorCommand.CommandText = doorText
                    doorCommand.Connection = cn
                    Using da As DbDataAdapter = GetNewDataAdapter(doorCommand, ReportTimeout)
                        da.Fill(ds, DoorsTable)
                    End Using
                End Using

                'schedule details
                Dim tableSch As New DataTable(SchedulesTable)
                ' The six columns are written by position (0 to 5) below, so their order must
                ' match those writes.
                tableSch.Columns.Add(New DataColumn("StatusTimes", GetType(String)))
                tableSch.Columns.Add(New DataColumn("HolidayID", GetType(Guid)))
                tableSch.Columns.Add(New DataColumn("HolidayType", GetType(Int32)))
                tableSch.Columns.Add(New DataColumn("TimeZoneID", GetType(Guid)))
                tableSch.Columns.Add(New DataColumn("DoorID", GetType(Guid)))
                tableSch.Columns.Add(New DataColumn("Status", GetType(Integer)))

                ' Each requested holiday is paired with every door, producing at least one
                ' schedule row per holiday and door.
                Dim queryHoliday As EnumerableRowCollection(Of DataRow) = ds.Tables("Holiday").AsEnumerable
                Dim queryDoor As EnumerableRowCollection(Of DataRow)
                Dim queryHolidays As EnumerableRowCollection(Of DataRow)

                For Each holRow As DataRow In queryHoliday
                    Dim IDHol As Guid = CType(holRow("HolidayID"), Guid)
                    Dim holType As Integer = CType(holRow("HolidayType"), Integer)

                    ' the query is getting the day of the holiday here
                    queryHolidays = From hol As DataRow In ds.Tables(HolidaysTable)
                                    Where CType(hol("HolidayID"), Guid) = IDHol
                    ' Takes the date from the matching Holidays row. A null date, such as a kept
                    ' past holiday, becomes the default Date.
                    For Each holidayrow As DataRow In queryHolidays
                        holidayDates = If(IsDBNull(holidayrow("HolidayDate")), Nothing, CType(holidayrow("HolidayDate"), DateTime))
                    Next
                    queryDoor = ds.Tables(DoorsTable).AsEnumerable
                    Dim scheduleRow As DataRow = Nothing
                    Dim timezoneID As Guid
                    Dim doorID As Guid
                    For Each doorRow As DataRow In queryDoor
                        timezoneID = CType(doorRow("TimeZoneID"), Guid)
                        doorID = CType(doorRow("DoorID"), Guid)
                        ' The two fixed time zones produce one fixed "00:00  00:00" line, Off or
                        ' On, without further queries; any other zone has its status looked up.
                        Select Case timezoneID
                            Case Valvivio.TimeZone.NotApplicable.ID
                                scheduleRow = tableSch.NewRow
                                scheduleRow(0) = "00:00  00:00 " & GetResource("Off")
                                scheduleRow(1) = IDHol
                                scheduleRow(2) = holType
                                scheduleRow(3) = timezoneID
                                scheduleRow(4) = doorID
                                scheduleRow(5) = ScheduleStatus.IsOff
                                tableSch.Rows.Add(scheduleRow)
                            Case Valvivio.TimeZone.AllDay.ID
                                scheduleRow = tableSch.NewRow
                                scheduleRow(0) = "00:00  00:00 " & GetResource("On1")
                                scheduleRow(1) = IDHol
                                scheduleRow(2) = holType
                                scheduleRow(3) = timezoneID
                                scheduleRow(4) = doorID
                                scheduleRow(5) = ScheduleStatus.IsOn
                                tableSch.Rows.Add(scheduleRow)
                            Case Else
                                ' The status in force before the holiday is derived from the zone,
                                ' the site's Holidays table and the holiday's date. Unknown yields
                                ' a single "Unknown" row for that door.
                                Dim Status As ScheduleStatus = CreateReport.GetPreviousScheduleStatus(cn, siteID, timezoneID, ds.Tables("Holidays"), holidayDates)
                                If Status = ScheduleStatus.Unknown Then
                                    scheduleRow = tableSch.NewRow
                                    scheduleRow(0) = GetResource("Unknown")
                                    scheduleRow(1) = IDHol
                                    scheduleRow(2) = holType
                                    scheduleRow(3) = timezoneID
                                    scheduleRow(4) = doorID
                                    scheduleRow(5) = ScheduleStatus.Unknown
                                    tableSch.Rows.Add(scheduleRow)
                                Else
                                    Dim times As List(Of String) = Nothing
                                    Dim stats As List(Of ScheduleStatus) = Nothing

                                    ' times and stats go in as Nothing, and the loop below relies
                                    ' on this call assigning both with equal length. Entry i of
                                    ' each then forms one row.
                                    GetSchedules(cn, timezoneID, holType, Status, times, stats)
                                    For i As Integer = 0 To times.Count - 1
                                        scheduleRow = tableSch.NewRow
                                        scheduleRow(0) = times(i)
                                        scheduleRow(1) = IDHol
                                        scheduleRow(2) = holType
                                        scheduleRow(3) = timezoneID
                                        scheduleRow(4) = doorID
                                        scheduleRow(5) = stats(i)
                                        tableSch.Rows.Add(scheduleRow)
                                    Next
                                End If
                        End Select
                    Next
                Next
                ' Added only after every holiday and door pair has been processed, so the table is
                ' complete when it joins the DataSet.
                ds.Tables.Add(tableSch)
            End Using
            ' The DataSet holds the Holidays, Holiday, Doors and Schedules tables, linked by
            ' HolidayID, DoorID and TimeZoneID.
            Return ds
        End Function

    End Class

End Namespace
