' Builds the data behind four reports: per-reader granted and denied counts over a date range,
' people by access group, group status per site, and a site's holidays. Every function first
' checks the shared DatabaseState.CanConnect flag and opens its own connection. If the connection
' fails to open, it logs the error, clears the flag so that later calls return Nothing at once,
' and returns Nothing. Lists of GUIDs become one named parameter each: the names are spliced into
' an SQL IN list, then bound by index in the same order they were built. Results come back as a
' DataTable or as a DataSet of named tables.
Imports Valvivio.Enums
Imports System.Data.Common
Imports Telerik.Reporting

Namespace DAL
    Partial Friend Class CreateReport

        ''' <summary>
        ''' Returns one row per door linked to each requested reader, with its site and panel and
        ''' the count of matching Alarm rows inside the date range. Returns Nothing when the
        ''' connection flag is already false or the connection cannot be opened; returns an empty
        ''' table when no reader matches.
        ''' </summary>
        Friend Shared Function DoorAccessSummary(ByVal readerIDs As List(Of Guid), ByVal startDate As Date, ByVal endDate As Date) As DataTable
            If DbExtensions.DatabaseState.CanConnect = False Then Return Nothing

            ' Reader.ID is read from the query but not copied into this table; it is only used to
            ' drive the per-reader count query.
            Dim readerTable As New DataTable("Readers")
            readerTable.Columns.Add(New DataColumn("Name", GetType(String)))
            readerTable.Columns.Add(New DataColumn("SiteID", GetType(Guid)))
            readerTable.Columns.Add(New DataColumn("SiteName", GetType(String)))
            readerTable.Columns.Add(New DataColumn("PanelName", GetType(String)))
            readerTable.Columns.Add(New DataColumn("Granted", GetType(Integer)))
            readerTable.Columns.Add(New DataColumn("Denied", GetType(Integer)))

            Dim sqlReaderIDs As String = String.Empty
            ' Each GUID becomes a parameter name with its dashes removed, e.g. 1a2b3c4d-0000-...
            ' becomes @riid1a2b3c4d0000...; the same list is used both in the IN clause and in the
            ' binding loop below.
            Dim args() As String = (From i As Guid In readerIDs Select String.Format("@riid{0}", i.ToString().Replace("-", String.Empty))).ToArray
            sqlReaderIDs = String.Join(",", args)

            ' These are inner joins, so a reader without a DoorReaders, Door, Panel or Site row is
            ' left out. A reader linked to two doors yields two rows, and each of those rows gets
            ' its own counts. Rows are ordered by panel name and then by door name.
            Dim sqlText As String = String.Format("SELECT Reader.ID, Door.Name, [Site].ID AS SiteID, [Site].Name AS SiteName, Panel.Name AS PanelName FROM Reader " & _
                "JOIN DoorReaders ON Reader.ID = DoorReaders.Reader_ID JOIN Door ON DoorReaders.Door_ID = Door.ID JOIN Panel ON Reader.Panel_ID = Panel.ID JOIN [Site] ON Panel.Site_ID = [Site].ID WHERE Reader.ID IN ({0}) " & _
                "ORDER BY Panel.Name, Door.Name", sqlReaderIDs)

            Using connection As DbConnection = GetNewConnection(True)
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' Clearing the shared flag makes this and every other function here return
                    ' Nothing at their first line until the flag is set again elsewhere.
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                Using command As DbCommand = GetNewCommand(sqlText, connection, ReportTimeout)

                    ' args was built from readerIDs in the same order, so args(i) and readerIDs(i)
                    ' always name and value the same parameter.
                    For i As Integer = 0 To args.Length - 1
                        command.Parameters.Add(CreateParameterWithValue(args(i), DbDataType.UniqueIdentifier, readerIDs(i)))
                    Next

                    Using reader As DbDataReader = command.ExecuteReader()
                        If reader.HasRows Then
                            ' The count command below runs on the same connection while this
                            ' reader is still open and positioned on the current row.
                            While reader.Read
                                Dim row As DataRow = readerTable.NewRow
                                row("Name") = reader("Name")
                                row("SiteID") = reader("SiteID")
                                row("SiteName") = reader("SiteName")
                                row("PanelName") = reader("PanelName")
                                ' Zero defaults matter because a reader with no matching alarms
                                ' gets no rows back from the grouped count query, so these values
                                ' would otherwise stay DBNull.
                                row("Granted") = 0
                                row("Denied") = 0

                                Using countCmd As DbCommand = GetNewCommand(ReportTimeout)
                                    ' Two grouped counts joined by UNION. Alarms for this reader
                                    ' whose TransType is in the first list are tagged AccessType
                                    ' 0; those in the second list are tagged AccessType 1. Each
                                    ' half groups on the single reader ID, so it yields one row or
                                    ' none. The result therefore has at most two rows.
                                    Dim cmdText As String = "SELECT COUNT(AccessType_ID) AS AccessCounter, 0 AS AccessType FROM Alarm WHERE AccessType_ID = @ReaderID AND TransType IN (1, 61, 79, 80) " & _
                                        "AND ([DateTime] BETWEEN @StartDate AND @EndDate) GROUP BY AccessType_ID " & _
                                        "UNION SELECT COUNT(AccessType_ID) AS AccessCounter, 1 AS AccessType FROM Alarm WHERE AccessType_ID = @ReaderID AND TransType IN (2, 26, 27, 28, 29, 30, 37, 38, 40, 81, 82, 83, 158)  " & _
                                        "AND ([DateTime] BETWEEN @StartDate AND @EndDate) GROUP BY AccessType_ID"

                                    ' Alarm.AccessType_ID is matched against the reader ID taken
                                    ' from the outer query's current row.
                                    countCmd.Parameters.Add(CreateParameterWithValue("@ReaderID", DbDataType.UniqueIdentifier, reader("ID")))

                                    ' Both bounds are converted to UTC before binding, and BETWEEN
                                    ' includes both ends of the range.
                                    countCmd.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, ConvertDateToUTCDate(startDate)))
                                    countCmd.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, ConvertDateToUTCDate(endDate)))

                                    countCmd.CommandText = cmdText
                                    countCmd.Connection = connection

                                    Using countReader As DbDataReader = countCmd.ExecuteReader()
                                        If countReader.HasRows Then
                                            While countReader.Read
                                                If countReader("AccessType") IsNot Nothing Then
                                                    ' Tag 0 fills Granted and tag 1 fills Denied. For
                                                    ' example, rows (12, 0) and (3, 1) give Granted 12
                                                    ' and Denied 3; a missing row leaves that column at
                                                    ' 0.
                                                    If countReader("AccessType") = 0 Then
                                                        row("Granted") = countReader("AccessCounter")
                                                    ElseIf countReader("AccessType") = 1 Then

                                                        row("Denied") = countReader("AccessCounter")
                                                    End If
                                                End If
                                            End While
                                        End If
                                    End Using
                                End Using
                                ' The row is added only after both counts are set, so the table
                                ' keeps the outer query's panel and door order.
                                readerTable.Rows.Add(row)
                            End While
                        End If
                    End Using
                End Using
            End Using

            Return readerTable
        End Function

        ''' <summary>
        ''' Always fills table GroupAccess with active people, credentials and groups. If
        ''' includeReaders is set and isExport is set, it adds GroupAccessWithReaders and returns at
        ''' once. If includeReaders is set without isExport, it adds Readers, plus Schedules when
        ''' includeSchedule is also set.
        ''' </summary>
        Friend Shared Function GroupAccess(ByVal siteID As Guid, ByVal groupIDs As List(Of Guid), ByVal allGroupsSelected As Boolean, ByVal includeReaders As Boolean, ByVal includeSchedule As Boolean, ByVal includeOptionalField As Boolean, ByVal optionalFieldID As Guid, ByVal sortBySurname As Boolean, ByVal isExport As Boolean, ByVal printMiddleName As Boolean) As DataSet
            If DbExtensions.DatabaseState.CanConnect = False Then Return Nothing

            Dim personSql As String = String.Empty
            ' Group parameters are named @gID followed by the dashless GUID and bound by index, in
            ' the same way as the reader parameters above.
            Dim groups() As String = (From i As Guid In groupIDs Select String.Format("@gID{0}", i.ToString().Replace("-", String.Empty))).ToArray
            Dim sqlGroupIDs As String = String.Join(",", groups)

            Dim readerSql As String = String.Empty
            ' readerSql is built only for an export with readers, and it is run only on that same
            ' path, so it stays empty otherwise.
            If isExport And includeReaders Then
                ' The first half of the UNION lists door readers reached through
                ' DoorGroupAccessLevel. The door name comes from a correlated subquery on the
                ' reader ID.
                readerSql = "SELECT DISTINCT Person.Surname, Person.GivenName, [Credential].Number, [Group].Number AS GroupNumber, [Group].Name AS GroupName, Reader.Number AS ReaderNumber, (SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID WHERE Reader.ID = DGAL.Reader_ID) AS ReaderName, TimeZone.Name AS TimeZoneName "
                If includeOptionalField Then
                    readerSql += ", (SELECT Value FROM PersonOptionalFields WHERE Person_ID = Person.ID AND OptionalField_ID = @OptionalField_ID) AS OptionalField "
                End If

                readerSql += "FROM [Credential] JOIN CredentialSiteGroups csg ON csg.Credential_ID = [Credential].ID JOIN [Group] ON csg.Group_ID = [Group].ID JOIN DoorGroupAccessLevel DGAL ON csg.Group_ID = DGAL.Group_ID JOIN Reader ON Reader.ID = DGAL.Reader_ID JOIN TimeZone ON TimeZone.ID = DGAL.TimeZone_ID JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID JOIN Person ON Person.ID = PersonCredentials.Person_ID "
                ' Access levels whose time zone equals @TimeZone_ID are excluded; that parameter
                ' is bound to TimeZone.NATimeZoneID further down.
                readerSql += "WHERE [Group].Active = 1 AND Person.IsActive = 1 AND [Credential].IsActive = 1 AND DGAL.TimeZone_ID <> @TimeZone_ID "

                ' Choosing all groups switches the filter from the group list to the credential's
                ' site.
                If allGroupsSelected = True Then
                    readerSql += "AND csg.Site_ID = @Site_ID "
                Else
                    readerSql += String.Format("AND csg.Group_ID IN ({0}) ", sqlGroupIDs)
                End If

                ' The second half lists elevator floors. Floor number and name are placed in the
                ' ReaderNumber and ReaderName columns so both halves have the same shape. The
                ' optional-field column has to be added to both halves or to neither.
                readerSql += "UNION SELECT DISTINCT Person.Surname, Person.GivenName, [Credential].Number, [Group].Number AS GroupNumber, [Group].Name AS GroupName, [Floor].Number AS ReaderNumber, [Floor].Name AS ReaderName, TimeZone.Name AS TimeZoneName "
                If includeOptionalField Then
                    readerSql += ",(SELECT Value FROM PersonOptionalFields WHERE Person_ID = Person.ID AND OptionalField_ID = @OptionalField_ID) AS OptionalField "
                End If

                readerSql += "FROM [Credential]  JOIN CredentialSiteGroups csg ON csg.Credential_ID = [Credential].ID JOIN [Group] ON csg.Group_ID = [Group].ID JOIN ElevatorGroupAccessLevel EGAL ON csg.Group_ID = EGAL.Group_ID JOIN [Floor] ON EGAL.Floor_ID = [Floor].ID JOIN TimeZone ON TimeZone.ID = EGAL.TimeZone_ID JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID JOIN Person ON Person.ID = PersonCredentials.Person_ID "
                readerSql += "WHERE [Group].Active = 1 AND Person.IsActive = 1 AND [Credential].IsActive = 1 AND EGAL.TimeZone_ID <> @TimeZone_ID "

                If allGroupsSelected = True Then
                    readerSql += "AND csg.Site_ID = @Site_ID "
                Else
                    readerSql += String.Format("AND csg.Group_ID IN ({0}) ", sqlGroupIDs)
                End If

                ' This ORDER BY comes after the second SELECT, so it sorts the whole UNION result.
                If sortBySurname Then
                    readerSql += "ORDER BY GroupNumber, Person.Surname, Person.GivenName"
                Else
                    readerSql += "ORDER BY GroupNumber, [Credential].Number"
                End If
            End If

            ' PersonName is whatever SQL expression GetPersonName returns for the middle-name
            ' choice. GroupName pads the number to at least two digits, then adds two spaces and
            ' the name, e.g. group 7 "Staff" gives "07  Staff".
            personSql = String.Format("SELECT DISTINCT {0} AS PersonName, Person.Surname, Person.GivenName, [Credential].Number, [Group].ID AS Group_ID, [Group].Number AS GroupNumber, [Group].Name, Format([Group].Number,'#00')+'  '+[Group].Name AS GroupName ", GetPersonName(printMiddleName))

            If includeOptionalField Then
                personSql += ", (SELECT Value FROM PersonOptionalFields WHERE Person_ID = Person.ID AND OptionalField_ID = @OptionalField_ID) AS OptionalField "
            Else
                ' A blank column keeps OptionalField present in the GroupAccess table whether or
                ' not a field was chosen.
                personSql += ", '' AS OptionalField "
            End If

            personSql += "FROM [Credential] JOIN CredentialSiteGroups csg ON csg.Credential_ID = [Credential].ID JOIN [Group] ON csg.Group_ID = [Group].ID JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID JOIN Person ON Person.ID = PersonCredentials.Person_ID "
            personSql += "WHERE [Group].Active = 1 AND Person.IsActive = 1 AND [Credential].IsActive = 1 "

            If allGroupsSelected Then
                personSql += "AND csg.Site_ID = @Site_ID "
            Else
                personSql += String.Format("AND csg.Group_ID IN ({0}) ", sqlGroupIDs)
            End If

            If sortBySurname Then
                personSql += "ORDER BY GroupNumber, Person.Surname, Person.GivenName"
            Else
                personSql += "ORDER BY GroupNumber, [Credential].Number"
            End If

            ' For every door reader and elevator floor at the site, lists the group, the time zone
            ' name and a padded label, e.g. reader 3 on door "Lobby" gives "03  Lobby". The query
            ' filters by site only, and the NA time zone is excluded as above. Group_ID is the
            ' same key the GroupAccess table exposes.
            Dim readerGroupsSql As String = "SELECT DGAL.Group_ID, DGAL.TimeZone_ID, TimeZone.Name AS TimeZoneName, Format(Reader.Number,'#00')+'  '+(SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID WHERE Reader.ID = DGAL.Reader_ID) AS ReaderName FROM DoorGroupAccessLevel DGAL " &
                                            "JOIN Reader ON Reader.ID = DGAL.Reader_ID JOIN TimeZone ON TimeZone.ID = DGAL.TimeZone_ID " &
                                            "WHERE DGAL.Site_ID = @Site_ID AND DGAL.TimeZone_ID <> @TimeZone_ID UNION " &
                                            "SELECT EGAL.Group_ID, EGAL.TimeZone_ID, TimeZone.Name AS TimeZoneName, Format([Floor].Number,'#00') + '  ' + [Floor].Name AS ReaderName FROM ElevatorGroupAccessLevel EGAL " &
                                            "JOIN [Floor] ON EGAL.Floor_ID = [Floor].ID JOIN TimeZone ON TimeZone.ID = EGAL.TimeZone_ID " &
                                            "WHERE EGAL.Site_ID = @Site_ID AND EGAL.TimeZone_ID <> @TimeZone_ID ORDER BY ReaderName"

            Dim ds As New DataSet

            Using connection As DbConnection = GetNewConnection(True)
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                ' The command gets a 90-second value here, while the adapter receives
                ' ReportTimeout.
                Using personsCommand As DbCommand = GetNewCommand(personSql, connection, 90)

                    For i As Integer = 0 To groups.Length - 1
                        personsCommand.Parameters.Add(CreateParameterWithValue(groups(i), DbDataType.UniqueIdentifier, groupIDs(i)))
                    Next

                    If includeOptionalField Then
                        personsCommand.Parameters.Add(CreateParameterWithValue("@OptionalField_ID", DbDataType.UniqueIdentifier, optionalFieldID))
                    End If

                    ' @Site_ID is bound whenever an optional field is included or all groups are
                    ' selected.
                    If includeOptionalField OrElse allGroupsSelected = True Then
                        personsCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    End If

                    Using adapter As DbDataAdapter = GetNewDataAdapter(personsCommand, ReportTimeout)
                        ' Fill creates the GroupAccess table inside ds from the person query's
                        ' columns.
                        adapter.Fill(ds, "GroupAccess")
                    End Using
                End Using

                If includeReaders Then

                    If isExport Then
                        Using groupsWithReadersCommand As DbCommand = GetNewCommand(readerSql, connection, 90)
                            For i As Integer = 0 To groups.Length - 1
                                groupsWithReadersCommand.Parameters.Add(CreateParameterCheckValue(groups(i), DbDataType.UniqueIdentifier, groupIDs(i)))
                            Next
                            groupsWithReadersCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                            groupsWithReadersCommand.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))

                            If includeOptionalField Then
                                groupsWithReadersCommand.Parameters.Add(CreateParameterWithValue("@OptionalField_ID", DbDataType.UniqueIdentifier, optionalFieldID))
                            End If

                            Using gwradapter As DbDataAdapter = GetNewDataAdapter(groupsWithReadersCommand, ReportTimeout)
                                gwradapter.Fill(ds, "GroupAccessWithReaders")
                                ' Returning inside the Using blocks disposes the adapter, the
                                ' command and the connection. On this path Readers and Schedules
                                ' are never loaded.
                                Return ds
                            End Using
                        End Using
                    End If

                    ' The group parameters are added here too, although readerGroupsSql filters
                    ' only on @Site_ID and @TimeZone_ID.
                    Using readerGroupCommand As DbCommand = GetNewCommand(readerGroupsSql, connection, 90)
                        For i As Integer = 0 To groups.Length - 1
                            readerGroupCommand.Parameters.Add(CreateParameterCheckValue(groups(i), DbDataType.UniqueIdentifier, groupIDs(i)))
                        Next

                        readerGroupCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                        readerGroupCommand.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))

                        Using readerAdapter As DbDataAdapter = GetNewDataAdapter(readerGroupCommand, ReportTimeout)
                            readerAdapter.Fill(ds, "Readers")
                        End Using
                    End Using

                    ' Because this block sits inside includeReaders, schedules are loaded only
                    ' when readers are included as well. It loads every Schedule row whose time
                    ' zone is linked to the site through SiteTimeZones.
                    If includeSchedule Then
                        Dim scheduleSql As String = "SELECT Schedule.* FROM Schedule INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = Schedule.TimeZone_ID WHERE SiteTimeZones.Site_ID = @Site_ID"
                        Using scheduleCommand As DbCommand = GetNewCommand(scheduleSql, connection, 90)
                            scheduleCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))

                            Using scheduleAdapter As DbDataAdapter = GetNewDataAdapter(scheduleCommand, ReportTimeout)
                                scheduleAdapter.Fill(ds, "Schedules")
                            End Using
                        End Using
                    End If
                End If
            End Using

            Return ds
        End Function

        ''' <summary>
        ''' Fills Sites and Groups for the requested sites, and GroupCount when a graph is wanted.
        ''' Returns Nothing under the same connection conditions as the other functions.
        ''' </summary>
        Friend Shared Function GroupStatus(ByVal siteIDs As List(Of Guid), ByVal showInactiveGroups As Boolean, ByVal includeGraph As Boolean) As DataSet
            If DbExtensions.DatabaseState.CanConnect = False Then Return Nothing

            ' Site parameters follow the same dashless naming, with the @sID prefix, and the same
            ' index order.
            Dim sites() As String = (From i As Guid In siteIDs Select String.Format("@sID{0}", i.ToString().Replace("-", String.Empty))).ToArray
            Dim sqlSiteIDs As String = String.Join(",", sites)

            ' One row per requested site that exists, ordered by name.
            Dim siteSql As String = String.Format("SELECT Name AS SiteName, ID AS SiteID FROM Site WHERE ID IN ({0}) ORDER BY Name", sqlSiteIDs)

            ' Each group row is prefixed with its site ID. A group linked to several requested
            ' sites appears once for each of them.
            Dim groupsSql As String = String.Format("SELECT Site.ID AS SiteID, [Group].* " & _
                                                    "FROM [Group] JOIN SiteGroups ON [Group].ID = SiteGroups.Group_ID JOIN Site ON SiteGroups.Site_ID = Site.ID " & _
                                                    "WHERE Site.ID IN ({0}) ", sqlSiteIDs)
            If Not showInactiveGroups Then
                groupsSql += "AND [Group].Active = 1 "
            End If
            ' Sorting by Active DESC puts active groups first when inactive ones are included,
            ' then orders by name.
            groupsSql += "ORDER BY [Group].Active DESC, [Group].Name"

            ' Counts only active groups per site. InactiveNo is the fixed 511 minus that count,
            ' e.g. 20 active gives 491. A site with no active groups produces no row at all.
            Dim activeInActiveCountSql As String = String.Format("SELECT Count([Group].Active) AS ActiveNo, 511 - Count([Group].Active) AS InactiveNo, Site.ID AS SiteID " & _
                                                                 "FROM [Group] JOIN SiteGroups ON [Group].ID = SiteGroups.Group_ID JOIN Site ON SiteGroups.Site_ID = Site.ID " & _
                                                                 "WHERE Site.ID IN ({0}) AND [Group].Active = 1 " & _
                                                                 "GROUP BY Site.ID", sqlSiteIDs)

            Dim ds As New DataSet

            Using connection As DbConnection = GetNewConnection(True)
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                Using sitesCommand As DbCommand = GetNewCommand(siteSql, connection, 90)
                    For i As Integer = 0 To sites.Length - 1
                        sitesCommand.Parameters.Add(CreateParameterCheckValue(sites(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    Using adapter As DbDataAdapter = GetNewDataAdapter(sitesCommand, ReportTimeout)
                        adapter.Fill(ds, "Sites")
                    End Using
                End Using

                Using groupsCommand As DbCommand = GetNewCommand(groupsSql, connection, 90)
                    For i As Integer = 0 To sites.Length - 1
                        groupsCommand.Parameters.Add(CreateParameterCheckValue(sites(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next
                    Using adapter As DbDataAdapter = GetNewDataAdapter(groupsCommand, ReportTimeout)
                        adapter.Fill(ds, "Groups")
                    End Using
                End Using
                ' GroupCount is filled only when the graph is requested.
                If includeGraph Then
                    Using activeCommand As DbCommand = GetNewCommand(activeInActiveCountSql, connection, 90)
                        For i As Integer = 0 To sites.Length - 1
                            activeCommand.Parameters.Add(CreateParameterCheckValue(sites(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                        Next
                        Using adapter As DbDataAdapter = GetNewDataAdapter(activeCommand, ReportTimeout)
                            adapter.Fill(ds, "GroupCount")
                        End Using
                    End Using

                End If
            End Using

            Return ds
        End Function

        ''' <summary>
        ''' Lists the site's holidays that are not deleted. Each holiday's upcoming date and
        ''' description are computed through Valvivio.Holiday, and past holidays are kept only when
        ''' asked for. The result is returned as a one-table DataSet sorted by the computed date.
        ''' </summary>
        Friend Shared Function Holidays(ByVal siteID As Guid, ByVal includePastHolidays As Boolean) As DataSet
            If DbExtensions.DatabaseState.CanConnect = False Then Return Nothing

            ' The ORDER BY here uses the stored date; the final order comes from the re-sort on
            ' the computed date at the end.
            Dim sqlQuery As String = "SELECT Holiday.*, SiteHolidays.HolidayType FROM Holiday INNER JOIN SiteHolidays ON SiteHolidays.Holiday_ID = Holiday.ID " & _
                                     "WHERE SiteHolidays.Site_ID = @ID AND Holiday.Deleted = 0 ORDER BY Holiday.HolidayDate"
            Dim ds As New DataSet
            Dim holidayTable As New DataTable("Holidays")
            holidayTable.Columns.Add(New DataColumn("HolidayID", GetType(Guid)))
            holidayTable.Columns.Add(New DataColumn("SiteID", GetType(Guid)))
            holidayTable.Columns.Add(New DataColumn("HolidayDate", GetType(Date)))
            holidayTable.Columns.Add(New DataColumn("Name", GetType(String)))
            holidayTable.Columns.Add(New DataColumn("DayObserved", GetType(String)))
            holidayTable.Columns.Add(New DataColumn("RecurrenceMode", GetType(String)))
            holidayTable.Columns.Add(New DataColumn("HolidayType", GetType(Integer)))

            Using connection As DbConnection = GetNewConnection()
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                Using command As DbCommand = GetNewCommand(sqlQuery, connection, ReportTimeout)
                    command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", siteID))
                    Using reader As DbDataReader = command.ExecuteReader()

                        If reader.HasRows Then
                            While reader.Read
                                ' Null recurrence fields are passed as -1, and a null HolidayDate
                                ' is passed as Nothing, which CDate turns into Date.MinValue. The
                                ' code treats a MinValue result as having no upcoming date.
                                Dim actualDate As Date = Valvivio.Holiday.GetUpcomingDate(CInt(reader("RecurrenceMode")), CInt(If(IsDBNull(reader("RecurrenceDay")), -1, reader("RecurrenceDay"))), CInt(If(IsDBNull(reader("RecurrenceWeek")), -1, reader("RecurrenceWeek"))), CInt(If(IsDBNull(reader("RecurrenceMonth")), -1, reader("RecurrenceMonth"))), CDate(If(IsDBNull(reader("HolidayDate")), Nothing, reader("HolidayDate"))))
                                'If holiday date is not Min value or Include past holidays is checked then add row.
                                If actualDate <> Date.MinValue OrElse includePastHolidays Then

                                    Dim row As DataRow = holidayTable.NewRow
                                    row("HolidayID") = reader("ID")
                                    row("SiteID") = siteID
                                    ' When there is no upcoming date, HolidayDate is left DBNull
                                    ' instead of being stored as MinValue.
                                    If (actualDate <> Date.MinValue) Then
                                        row("HolidayDate") = actualDate
                                    End If
                                    row("Name") = reader("Name")

                                    ' The description is computed from the same five values and
                                    ' the same null substitutions as the date above.
                                    row("DayObserved") = Valvivio.Holiday.GetHolidayDescription(CInt(reader("RecurrenceMode")), _
                                                                                  CInt(If(IsDBNull(reader("RecurrenceDay")), -1, reader("RecurrenceDay"))), _
                                                                                  CInt(If(IsDBNull(reader("RecurrenceWeek")), -1, reader("RecurrenceWeek"))), _
                                                                                  CInt(If(IsDBNull(reader("RecurrenceMonth")), -1, reader("RecurrenceMonth"))), _
                                                                                  CDate(If(IsDBNull(reader("HolidayDate")), Nothing, reader("HolidayDate"))))

                                    ' The stored integer is cast to the enum so its name can be
                                    ' looked up as display text through GetEnumResource.
                                    Dim recurMode As HolidayRecurrenceMode = CInt(reader("RecurrenceMode"))
                                    row("RecurrenceMode") = GetEnumResource(recurMode.ToString())
                                    ' The stored type is shifted up by one, so a stored 0 is shown
                                    ' as 1.
                                    row("HolidayType") = reader("HolidayType") + 1

                                    holidayTable.Rows.Add(row)
                                End If
                            End While
                        End If
                    End Using
                End Using
            End Using
            ' DataView sorting puts DBNull values first in ascending order, so kept past holidays
            ' without a date come before the dated ones.
            holidayTable.DefaultView.Sort = "HolidayDate asc"
            ' Setting the view's sort does not reorder Rows, so ToTable copies the rows into a new
            ' table in sorted order; the copy keeps the name Holidays.
            holidayTable = holidayTable.DefaultView.ToTable()
            ds.Tables.Add(holidayTable)
            Return ds
        End Function

    End Class
End Namespace
