Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

    Partial Class CreateReport

        ''' <summary>
        ''' Whether a schedule holds its doors open (on) or shut (off) at a moment; Unknown when
        ''' there is nothing to tell it from.
        ''' </summary>
        Friend Enum ScheduleStatus
            IsOff = 0
            IsOn = 1
            Unknown = 2
        End Enum

        ''' <summary>
        ''' The transaction types that grant access.
        ''' </summary>
        Private Shared ReadOnly GrantedTransactionTypes As TransactionType() = {TransactionType.AccessGranted, TransactionType.AccessGrantedwithAntipassbackViolation,
                                                                                 TransactionType.AccessGrantedDualCustody, TransactionType.AccessGrantedDualCustodyWaiting}

        ''' <summary>
        ''' Adds one parameter per value (prefix0, prefix1, ...) and returns their names for an IN
        ''' list.
        ''' </summary>
        Private Shared Function AddInList(ByVal cmd As DbCommand, ByVal prefix As String, ByVal type As DbDataType, ByVal values As IEnumerable(Of Object)) As String
            Dim names As New List(Of String)
            For Each value As Object In values
                Dim name As String = prefix & names.Count.ToString
                cmd.Parameters.Add(CreateParameterCheckValue(name, type, value))
                names.Add(name)
            Next
            Return String.Join(",", names)
        End Function

#Region "Query helpers"

        ''' <summary>
        ''' The IDs as quoted literals for an IN list, for example 'a1b2...','c3d4...'.
        ''' </summary>
        Private Shared Function GetQueryStringFromArray(ByVal ids As Guid()) As String
            Return String.Join(",", ids.Select(Function(id) "'" & id.ToString & "'"))
        End Function

        ''' <summary>
        ''' Parameter names made from IDs, one per ID, so a list of IDs gives an IN list of
        ''' parameters: bcp and bcr for sites, bcq for people, bct for readers.
        ''' </summary>
        Private Shared Function bcp(ByVal id As Guid) As String
            Return "@Site" & id.ToString("N")
        End Function

        Private Shared Function bcq(ByVal id As Guid) As String
            Return "@Person" & id.ToString("N")
        End Function

        Private Shared Function bcr(ByVal id As Guid) As String
            Return "@SiteID" & id.ToString("N")
        End Function

        Private Shared Function bct(ByVal id As Guid) As String
            Return "@Reader" & id.ToString("N")
        End Function

        ''' <summary>
        ''' A credential over a row read by a report query.
        ''' </summary>
        Private Shared Function CredentialFromRow(ByVal row As DataRow) As Valvivio.Credential
            Return New Valvivio.Credential(row)
        End Function

        ''' <summary>
        ''' The readers saved for a site's report in the report's reader table (Site_ID, Reader_ID).
        ''' </summary>
        Private Shared Function SavedReaderIDs(ByVal conn As DbConnection, ByVal tableName As String, ByVal siteID As Guid) As List(Of Guid)
            Dim readerIDs As New List(Of Guid)
            Using cmd As DbCommand = GetNewCommand("SELECT Reader_ID FROM " & tableName & " WHERE Site_ID = @Site_ID", conn, 90)
                cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                Using dr As DbDataReader = cmd.ExecuteReader
                    While dr.Read
                        readerIDs.Add(CType(dr("Reader_ID"), Guid))
                    End While
                End Using
            End Using
            Return readerIDs
        End Function

#End Region

#Region "Alarm Watch"

        ''' <summary>
        ''' The people in/out list the alarm watch of a site mails when its input goes into alarm:
        ''' every person with a credential at the site, with the door, time (UTC) and direction
        ''' they were last seen at today (firstDate is today's midnight, lastDate now). Only people
        ''' last seen going the given direction at one of the readers are listed; with
        ''' notUsedReader, also those last seen elsewhere or not today. Without readers the site's
        ''' alarm watch readers are used. With includeReportSettings, reportSettings receives the
        ''' settings text. Columns: PersonName, IsActive, LastSeen, Direction, DoorName, SiteName.
        ''' Returns Nothing when the database can't be reached.
        ''' </summary>
        Friend Shared Function AlarmWatch(ByVal siteID As Guid, ByVal panelID As Guid, ByVal inputID As Guid, ByVal readerIDs As List(Of Guid),
                                          ByVal notUsedReader As Boolean, ByRef firstDate As Date, ByRef lastDate As Date,
                                          ByVal direction As Integer, ByVal activeOnly As Boolean, ByVal printMiddleName As Boolean,
                                          ByVal includeReportSettings As Boolean, ByRef reportSettings As String) As DataTable
            If Not DatabaseState.CanConnect Then Return Nothing

            lastDate = Now
            firstDate = lastDate.Date

            Dim dt As New DataTable
            Using conn As DbConnection = GetNewConnection()
                If Not OpenConnection(conn) Then Return Nothing

                If readerIDs Is Nothing OrElse readerIDs.Count = 0 Then readerIDs = SavedReaderIDs(conn, "AlarmWatchReaders", siteID)

                Using cmd As DbCommand = GetNewCommand(90)
                    cmd.Connection = conn
                    Dim readerList As String = If(readerIDs.Count = 0, "NULL", AddInList(cmd, "@Reader", DbDataType.UniqueIdentifier, readerIDs.Cast(Of Object)))

                    ' Last seen at a selected reader in the direction asked for; with notUsedReader
                    ' also anyone not last seen at a selected reader today.
                    Dim listed As String = "(PersonLastSeen.Reader_ID IN (" & readerList & ") AND Reader.Direction = @Direction)"
                    If notUsedReader Then listed = "(" & listed & " OR PersonLastSeen.Reader_ID IS NULL OR PersonLastSeen.Reader_ID NOT IN (" & readerList & "))"

                    cmd.CommandText = String.Format("SELECT DISTINCT Person.ID AS PersonID, Person.Surname, Person.MiddleName, Person.GivenName, {0} AS PersonName, Person.IsActive, " &
                                                    "PersonLastSeen.LastSeen, Reader.Direction, " &
                                                    "(SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID WHERE DoorReaders.Reader_ID = PersonLastSeen.Reader_ID) AS DoorName, " &
                                                    "[Site].Name AS SiteName " &
                                                    "FROM PersonCredentials " &
                                                    "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                                                    "INNER JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = PersonCredentials.Credential_ID " &
                                                    "INNER JOIN [Site] ON [Site].ID = CredentialSettingsBySite.Site_ID " &
                                                    "LEFT OUTER JOIN PersonLastSeen ON PersonLastSeen.Person_ID = Person.ID AND PersonLastSeen.Site_ID = @Site_ID " &
                                                    "    AND PersonLastSeen.LastSeen BETWEEN @StartDate AND @EndDate " &
                                                    "LEFT OUTER JOIN Reader ON Reader.ID = PersonLastSeen.Reader_ID " &
                                                    "WHERE Person.Deleted = 0 AND CredentialSettingsBySite.Site_ID = @Site_ID AND {1} {2}" &
                                                    "ORDER BY Person.Surname, Person.GivenName, Person.MiddleName",
                                                    GetPersonName(printMiddleName), listed, If(activeOnly, "AND Person.IsActive = 1 ", String.Empty))
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    cmd.Parameters.Add(CreateParameterWithValue("@Direction", DbDataType.Int, 4, direction))
                    cmd.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(firstDate)))
                    cmd.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(lastDate)))
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(dt)
                    End Using
                End Using

                If includeReportSettings Then
                    reportSettings = AlarmWatchSettings(conn, siteID, inputID, readerIDs, notUsedReader, firstDate, lastDate, direction, activeOnly)
                End If
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' The settings block of an alarm watch report: site, input, period, direction, options
        ''' and readers.
        ''' </summary>
        Private Shared Function AlarmWatchSettings(ByVal conn As DbConnection, ByVal siteID As Guid, ByVal inputID As Guid, ByVal readerIDs As List(Of Guid),
                                                   ByVal notUsedReader As Boolean, ByVal firstDate As Date, ByVal lastDate As Date,
                                                   ByVal direction As Integer, ByVal activeOnly As Boolean) As String
            Dim names As New List(Of String)
            Dim siteName As String = String.Empty
            Dim inputName As String = String.Empty
            Using cmd As DbCommand = GetNewCommand(90)
                cmd.Connection = conn
                Dim readerList As String = If(readerIDs.Count = 0, "NULL", AddInList(cmd, "@Reader", DbDataType.UniqueIdentifier, readerIDs.Cast(Of Object)))
                cmd.CommandText = "SELECT 0 AS Kind, Name FROM [Site] WHERE ID = @Site_ID " &
                                  "UNION ALL SELECT 1, Name FROM Input WHERE ID = @Input_ID " &
                                  "UNION ALL SELECT 2, Name FROM Reader WHERE ID IN (" & readerList & ")"
                cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                cmd.Parameters.Add(CreateParameterWithValue("@Input_ID", DbDataType.UniqueIdentifier, inputID))
                Using dr As DbDataReader = cmd.ExecuteReader
                    While dr.Read
                        Dim name As String = If(IsDBNull(dr("Name")), String.Empty, CStr(dr("Name")))
                        Select Case CInt(dr("Kind"))
                            Case 0 : siteName = name
                            Case 1 : inputName = name
                            Case Else : names.Add(name)
                        End Select
                    End While
                End Using
            End Using

            Dim settings As New Text.StringBuilder
            settings.AppendLine(String.Format("{0}: {1}", GetResource("Site"), siteName))
            settings.AppendLine(String.Format("{0}: {1}", GetResource("Input"), inputName))
            settings.AppendLine(String.Format("{0}: {1} {2} {3}", GetResource("DateRange"), firstDate, GetResource("To1").ToLower, lastDate))
            settings.AppendLine(String.Format("{0}: {1}", GetResource("Direction"), GetEnumResource(CType(direction, Direction))))
            settings.AppendLine(String.Format("{0}: {1}", GetResource("ActivePeopleOnly"), GetResource(If(activeOnly, "Selected", "NotSelected"))))
            settings.AppendLine(String.Format("{0}: {1}", GetResource("NotSelectedReader"), GetResource(If(notUsedReader, "Selected", "NotSelected"))))
            settings.AppendLine(String.Format("{0}: {1}", GetResource("SelectedReaders"), String.Join(", ", names)))
            Return settings.ToString
        End Function

#End Region

#Region "Total People by Hour"

        ''' <summary>
        ''' How many different people were granted access at the readers in each of the 24 hours up
        ''' to now (startDate and endDate receive the period). Without readers the site's report
        ''' readers are used, and the site's name is read when none is given. reportSettings
        ''' receives the period text. Columns: SiteName, GrantedHour, GrantedCounter. Returns
        ''' Nothing when the database can't be reached.
        ''' </summary>
        Friend Shared Function TotalPeopleByHour(ByVal siteID As Guid, ByVal siteName As String, ByVal readerIDs As List(Of Guid),
                                                 ByRef startDate As Date, ByRef endDate As Date, ByVal fromAgent As Boolean,
                                                 ByRef reportSettings As String) As DataTable
            If Not DatabaseState.CanConnect Then Return Nothing

            endDate = Now
            startDate = New Date(endDate.Year, endDate.Month, endDate.Day, endDate.Hour, 0, 0).AddHours(-23)

            Dim granted As New DataTable
            Using conn As DbConnection = GetNewConnection()
                If Not OpenConnection(conn) Then Return Nothing

                If readerIDs Is Nothing OrElse readerIDs.Count = 0 Then readerIDs = SavedReaderIDs(conn, "TotalPeopleByHourReportReaders", siteID)

                If String.IsNullOrEmpty(siteName) Then
                    Using cmd As DbCommand = GetNewCommand("SELECT Name FROM [Site] WHERE ID = @Site_ID", conn, 90)
                        cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                        Dim name As Object = cmd.ExecuteScalar
                        siteName = If(name Is Nothing OrElse IsDBNull(name), String.Empty, CStr(name))
                    End Using
                End If

                If readerIDs.Count > 0 Then
                    Using cmd As DbCommand = GetNewCommand(90)
                        cmd.Connection = conn
                        cmd.CommandText = "SELECT Person_ID, [DateTime] FROM Alarm " &
                                          "WHERE AccessType_ID IN (" & AddInList(cmd, "@Reader", DbDataType.UniqueIdentifier, readerIDs.Cast(Of Object)) & ") " &
                                          "AND TransType IN (" & AddInList(cmd, "@Type", DbDataType.Int, GrantedTransactionTypes.Select(Function(t) CObj(CInt(t)))) & ") " &
                                          "AND Person_ID IS NOT NULL AND [DateTime] >= @StartDate AND [DateTime] <= @EndDate"
                        cmd.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                        cmd.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))
                        Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                            da.Fill(granted)
                        End Using
                    End Using
                End If
            End Using

            reportSettings = String.Format("{0}: {1} {2} {3}", GetResource("DateRange"), startDate, GetResource("To1").ToLower, endDate)
            Return PeopleByHour(granted, startDate, siteName)
        End Function

        ''' <summary>
        ''' One row per hour from startDate (24 in all): the hour as "HH:00" and the number of
        ''' different people among the granted transactions (columns Person_ID and DateTime in
        ''' UTC) in that hour of local time.
        ''' </summary>
        Friend Shared Function PeopleByHour(ByVal granted As DataTable, ByVal startDate As Date, ByVal siteName As String) As DataTable
            Dim result As New DataTable
            result.Columns.Add("SiteName", GetType(String))
            result.Columns.Add("GrantedHour", GetType(String))
            result.Columns.Add("GrantedCounter", GetType(Integer))

            Dim people(23) As HashSet(Of Guid)
            For hour As Integer = 0 To 23
                people(hour) = New HashSet(Of Guid)
            Next
            For Each row As DataRow In granted.Rows
                Dim index As Integer = CInt(Math.Floor((Utils.ConvertDateFromUTCDate(CDate(row("DateTime"))) - startDate).TotalHours))
                If index >= 0 AndAlso index <= 23 Then people(index).Add(CType(row("Person_ID"), Guid))
            Next

            For hour As Integer = 0 To 23
                result.Rows.Add(siteName, startDate.AddHours(hour).ToString("HH:00"), people(hour).Count)
            Next
            Return result
        End Function

#End Region

#Region "People and readers for the report pages"

        ''' <summary>
        ''' The people the current user sees that the criteria find.
        ''' </summary>
        Friend Shared Function GetPeople(ByVal criteria As PersonSearchCriteria) As List(Of Valvivio.Person)
            Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            If principal Is Nothing Then Return New List(Of Valvivio.Person)
            Return principal.People.GetPeople(criteria)
        End Function

        ''' <summary>
        ''' The people a report may cover: those the criteria find among the people the current user
        ''' sees.
        ''' </summary>
        Friend Shared Function GetReportPeople(ByVal criteria As PersonSearchCriteria) As List(Of Valvivio.Person)
            Return GetPeople(criteria)
        End Function

        ''' <summary>
        ''' The deleted people whose name contains the criteria's name and, with SelectedDates, who
        ''' were deleted between its start and end dates; surname first.
        ''' </summary>
        Friend Shared Function GetDeletedPeople(ByVal criteria As PersonSearchCriteria) As List(Of Valvivio.Person)
            Dim people As New List(Of Valvivio.Person)
            If Not DatabaseState.CanConnect Then Return people

            Dim ids As New List(Of Guid)
            Using conn As DbConnection = GetNewConnection()
                If Not OpenConnection(conn) Then Return people
                Using cmd As DbCommand = GetNewCommand(90)
                    cmd.Connection = conn
                    Dim query As String = "SELECT ID FROM Person WHERE Deleted = 1 "
                    If Not String.IsNullOrWhiteSpace(criteria.Name) Then
                        query &= "AND (GivenName LIKE @PName OR MiddleName LIKE @PName OR Surname LIKE @PName OR (GivenName + ' ' + Surname) LIKE @PName) "
                        cmd.Parameters.Add(CreateParameterWithValue("@PName", DbDataType.NVarChar, 152, "%" & criteria.Name.Trim & "%"))
                    End If
                    If criteria.SelectedDates Then
                        query &= "AND LastUpdate BETWEEN @StartDate AND @EndDate "
                        cmd.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(criteria.StartDate)))
                        cmd.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(criteria.EndDate)))
                    End If
                    cmd.CommandText = query & "ORDER BY Surname, GivenName"
                    Using dr As DbDataReader = cmd.ExecuteReader
                        While dr.Read
                            ids.Add(CType(dr("ID"), Guid))
                        End While
                    End Using
                End Using
            End Using

            For Each id As Guid In ids
                people.Add(New Valvivio.Person(id))
            Next
            Return people
        End Function

        ''' <summary>
        ''' The readers of the sites that are not deleted: ID, Name, Direction, PanelName and
        ''' SiteName. For the in/out reports (CumulativeHoursReport) only readers with a direction
        ''' are listed. Returns Nothing when the database can't be reached.
        ''' </summary>
        Friend Shared Function GetReaders(ByVal reportName As String, ByVal siteIDs As List(Of Guid)) As DataTable
            If Not DatabaseState.CanConnect Then Return Nothing

            Dim dt As New DataTable
            If siteIDs Is Nothing OrElse siteIDs.Count = 0 Then Return dt
            Using conn As DbConnection = GetNewConnection()
                If Not OpenConnection(conn) Then Return Nothing
                Using cmd As DbCommand = GetNewCommand(90)
                    cmd.Connection = conn
                    cmd.CommandText = "SELECT Reader.ID, Reader.Name, Reader.Direction, Panel.Name AS PanelName, [Site].Name AS SiteName " &
                                      "FROM Reader INNER JOIN Panel ON Panel.ID = Reader.Panel_ID INNER JOIN [Site] ON [Site].ID = Panel.Site_ID " &
                                      "WHERE Reader.Deleted = 0 AND Panel.Deleted = 0 AND Panel.Site_ID IN (" & AddInList(cmd, "@Site", DbDataType.UniqueIdentifier, siteIDs.Cast(Of Object)) & ") " &
                                      If(reportName = "CumulativeHoursReport", "AND Reader.Direction IS NOT NULL ", String.Empty) &
                                      "ORDER BY SiteName, PanelName, Reader.Name"
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function

#End Region

#Region "Cumulative Hours"

        ''' <summary>
        ''' The time the people spent between the in and out readers from fromDate to toDate (local
        ''' times), from their granted transactions at those readers; see CumulativeHoursFrom for
        ''' the tables. Returns Nothing when the database can't be reached.
        ''' </summary>
        Friend Shared Function CumulativeHours(ByVal siteIDs As List(Of Guid), ByVal peopleIDs As List(Of Guid), ByVal readerIDs As List(Of Guid),
                                               ByVal fromDate As Date, ByVal toDate As Date) As DataSet
            If Not DatabaseState.CanConnect Then Return Nothing

            Dim transactions As New DataTable
            Using conn As DbConnection = GetNewConnection()
                If Not OpenConnection(conn) Then Return Nothing
                If peopleIDs.Count > 0 AndAlso readerIDs.Count > 0 AndAlso siteIDs.Count > 0 Then
                    Using cmd As DbCommand = GetNewCommand(90)
                        cmd.Connection = conn
                        cmd.CommandText = "SELECT Alarm.Person_ID, Person.GivenName + ' ' + Person.Surname AS PersonName, Alarm.[DateTime], Reader.Direction " &
                                          "FROM Alarm INNER JOIN Reader ON Reader.ID = Alarm.AccessType_ID INNER JOIN Person ON Person.ID = Alarm.Person_ID " &
                                          "WHERE Alarm.Site_ID IN (" & AddInList(cmd, "@Site", DbDataType.UniqueIdentifier, siteIDs.Cast(Of Object)) & ") " &
                                          "AND Alarm.Person_ID IN (" & AddInList(cmd, "@Person", DbDataType.UniqueIdentifier, peopleIDs.Cast(Of Object)) & ") " &
                                          "AND Alarm.AccessType_ID IN (" & AddInList(cmd, "@Reader", DbDataType.UniqueIdentifier, readerIDs.Cast(Of Object)) & ") " &
                                          "AND Alarm.TransType IN (" & AddInList(cmd, "@Type", DbDataType.Int, GrantedTransactionTypes.Select(Function(t) CObj(CInt(t)))) & ") " &
                                          "AND Alarm.[DateTime] BETWEEN @StartDate AND @EndDate " &
                                          "ORDER BY Person.Surname, Person.GivenName, Alarm.Person_ID, Alarm.[DateTime]"
                        cmd.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(fromDate)))
                        cmd.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(toDate)))
                        Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                            da.Fill(transactions)
                        End Using
                    End Using
                End If
            End Using
            Return CumulativeHoursFrom(transactions)
        End Function

        ''' <summary>
        ''' Pairs each person's in transaction with the next out transaction (columns Person_ID,
        ''' PersonName, DateTime in UTC and Direction). An in with no out after it, or an out with
        ''' no in before it, stands alone and counts no time. The tables: Person (PersonID,
        ''' PersonName), DayDetails (PersonID, CurrentDate, InTime, OutTime, TotalTime), DayTotals
        ''' (PersonID, CurrentDate, TotalTime), Totals (PersonID, TotalTime) and, for the export,
        ''' CumulativeHours (PersonName, InTime, OutTime, and TotalTime as hh:mm: the day details by
        ''' name, the columns whose headers DataTableWriter writes). PersonID is the ID as text, as
        ''' the subreports filter on it; times are local, and a stay counts to the day it began.
        ''' </summary>
        Friend Shared Function CumulativeHoursFrom(ByVal transactions As DataTable) As DataSet
            Dim ds As New DataSet
            Dim people As DataTable = ds.Tables.Add("Person")
            people.Columns.Add("PersonID", GetType(String))
            people.Columns.Add("PersonName", GetType(String))
            Dim details As DataTable = ds.Tables.Add("DayDetails")
            details.Columns.Add("PersonID", GetType(String))
            details.Columns.Add("CurrentDate", GetType(Date))
            details.Columns.Add("InTime", GetType(Date))
            details.Columns.Add("OutTime", GetType(Date))
            details.Columns.Add("TotalTime", GetType(TimeSpan))
            Dim days As DataTable = ds.Tables.Add("DayTotals")
            days.Columns.Add("PersonID", GetType(String))
            days.Columns.Add("CurrentDate", GetType(Date))
            days.Columns.Add("TotalTime", GetType(TimeSpan))
            Dim totals As DataTable = ds.Tables.Add("Totals")
            totals.Columns.Add("PersonID", GetType(String))
            totals.Columns.Add("TotalTime", GetType(TimeSpan))
            Dim hours As DataTable = ds.Tables.Add("CumulativeHours")
            hours.Columns.Add("PersonName", GetType(String))
            hours.Columns.Add("InTime", GetType(Date))
            hours.Columns.Add("OutTime", GetType(Date))
            hours.Columns.Add("TotalTime", GetType(String))

            For Each person In transactions.Rows.Cast(Of DataRow).GroupBy(Function(r) CType(r("Person_ID"), Guid))
                Dim personID As String = person.Key.ToString
                people.Rows.Add(personID, person.First()("PersonName"))

                Dim openIn As Date? = Nothing
                For Each row As DataRow In person.OrderBy(Function(r) CDate(r("DateTime")))
                    Dim time As Date = Utils.ConvertDateFromUTCDate(CDate(row("DateTime")))
                    Dim isIn As Boolean = Not IsDBNull(row("Direction")) AndAlso CInt(row("Direction")) = Direction.In
                    If isIn Then
                        If openIn.HasValue Then details.Rows.Add(personID, openIn.Value.Date, openIn.Value, DBNull.Value, TimeSpan.Zero)
                        openIn = time
                    ElseIf openIn.HasValue Then
                        details.Rows.Add(personID, openIn.Value.Date, openIn.Value, time, time - openIn.Value)
                        openIn = Nothing
                    Else
                        details.Rows.Add(personID, time.Date, DBNull.Value, time, TimeSpan.Zero)
                    End If
                Next
                If openIn.HasValue Then details.Rows.Add(personID, openIn.Value.Date, openIn.Value, DBNull.Value, TimeSpan.Zero)

                Dim personDetails = details.Rows.Cast(Of DataRow).Where(Function(r) CStr(r("PersonID")) = personID).ToList
                For Each dayRows In personDetails.GroupBy(Function(r) CDate(r("CurrentDate")))
                    days.Rows.Add(personID, dayRows.Key, New TimeSpan(dayRows.Sum(Function(r) CType(r("TotalTime"), TimeSpan).Ticks)))
                Next
                totals.Rows.Add(personID, New TimeSpan(personDetails.Sum(Function(r) CType(r("TotalTime"), TimeSpan).Ticks)))
                For Each detail In personDetails
                    Dim time As TimeSpan = CType(detail("TotalTime"), TimeSpan)
                    hours.Rows.Add(person.First()("PersonName"), detail("InTime"), detail("OutTime"), String.Format("{0:00}:{1:00}", Math.Floor(time.TotalHours), time.Minutes))
                Next
            Next
            Return ds
        End Function

#End Region

#Region "Person Reader Access"

        ''' <summary>
        ''' The readers one person may use, by site and credential, through the door groups of the
        ''' credentials' groups. Tables: Sites (SiteID, SiteName), Credentials (Site_ID, SiteID as text,
        ''' CredentialID, Number, IsActive), CYVORIALs (SiteID, CredentialID, ReaderID, ReaderName,
        ''' Direction, GroupName, TimeZoneID, TimeZoneName) and, with includeSchedule, Schedules
        ''' (the schedules of those time zones, with TimeZoneID). Returns Nothing when the database
        ''' can't be reached.
        ''' </summary>
        Friend Shared Function PersonReaderAccess(ByVal personID As Guid, ByVal siteIDs As List(Of Guid), ByVal includeSchedule As Boolean) As DataSet
            If Not DatabaseState.CanConnect Then Return Nothing

            Dim ds As New DataSet
            Using conn As DbConnection = GetNewConnection()
                If Not OpenConnection(conn) Then Return Nothing

                Using cmd As DbCommand = GetNewCommand(90)
                    cmd.Connection = conn
                    Dim siteList As String = If(siteIDs Is Nothing OrElse siteIDs.Count = 0, "NULL", AddInList(cmd, "@Site", DbDataType.UniqueIdentifier, siteIDs.Cast(Of Object)))
                    cmd.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, personID))

                    cmd.CommandText = "SELECT ID AS SiteID, Name AS SiteName FROM [Site] WHERE ID IN (" & siteList & ") ORDER BY Name"
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(ds, "Sites")
                    End Using

                    cmd.CommandText = "SELECT CSBS.Site_ID, [Credential].ID AS CredentialID, [Credential].Number, [Credential].IsActive " &
                                      "FROM PersonCredentials INNER JOIN [Credential] ON [Credential].ID = PersonCredentials.Credential_ID " &
                                      "INNER JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = [Credential].ID " &
                                      "WHERE PersonCredentials.Person_ID = @Person_ID AND [Credential].Deleted = 0 AND CSBS.Site_ID IN (" & siteList & ") " &
                                      "ORDER BY [Credential].Number"
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(ds, "Credentials")
                    End Using
                    ' The credentials subreport compares SiteID with the site's ID as CStr gives it.
                    Dim credentials As DataTable = ds.Tables("Credentials")
                    credentials.Columns.Add("SiteID", GetType(String))
                    For Each row As DataRow In credentials.Rows
                        row("SiteID") = CType(row("Site_ID"), Guid).ToString
                    Next

                    cmd.CommandText = "SELECT DISTINCT CSG.Site_ID AS SiteID, CSG.Credential_ID AS CredentialID, Reader.ID AS ReaderID, " &
                                      "(SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID WHERE DoorReaders.Reader_ID = Reader.ID) AS ReaderName, " &
                                      "Reader.Direction, [Group].Name AS GroupName, [TimeZone].ID AS TimeZoneID, [TimeZone].Name AS TimeZoneName " &
                                      "FROM PersonCredentials INNER JOIN CredentialSiteGroups CSG ON CSG.Credential_ID = PersonCredentials.Credential_ID " &
                                      "INNER JOIN [Group] ON [Group].ID = CSG.Group_ID " &
                                      "INNER JOIN DoorGroupAccessLevel DGAL ON DGAL.Group_ID = CSG.Group_ID AND DGAL.Site_ID = CSG.Site_ID " &
                                      "INNER JOIN Reader ON Reader.ID = DGAL.Reader_ID " &
                                      "INNER JOIN [TimeZone] ON [TimeZone].ID = DGAL.TimeZone_ID " &
                                      "WHERE PersonCredentials.Person_ID = @Person_ID AND CSG.Site_ID IN (" & siteList & ") AND [Group].Deleted = 0 AND Reader.Deleted = 0 " &
                                      "ORDER BY ReaderName"
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(ds, "CYVORIALs")
                    End Using
                End Using

                If includeSchedule Then
                    Dim timeZoneIDs As List(Of Object) = ds.Tables("CYVORIALs").Rows.Cast(Of DataRow).Select(Function(r) r("TimeZoneID")).Distinct.ToList
                    Dim schedules As New DataTable("Schedules")
                    If timeZoneIDs.Count > 0 Then
                        Using cmd As DbCommand = GetNewCommand(90)
                            cmd.Connection = conn
                            cmd.CommandText = "SELECT Schedule.*, TimeZone_ID AS TimeZoneID FROM Schedule WHERE Deleted = 0 AND TimeZone_ID IN (" &
                                              AddInList(cmd, "@TimeZone", DbDataType.UniqueIdentifier, timeZoneIDs) & ")"
                            Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                                da.Fill(schedules)
                            End Using
                        End Using
                    End If
                    ds.Tables.Add(schedules)
                End If
            End Using
            Return ds
        End Function

#End Region

#Region "The forms the client calls"

        ' The client leaves out whether names print with the middle name; it is the installation's
        ' MiddleNameEnabled setting.

        Friend Shared Function PeopleInOut(ByVal siteIDs As List(Of Guid), ByVal peopleIDs As List(Of Guid), ByVal startDate As Date, ByVal endDate As Date, ByVal direction As Integer) As DataTable
            Return PeopleInOut(siteIDs, peopleIDs, startDate, endDate, ApplicationSettings.AppSettings.MiddleNameEnabled, direction)
        End Function

        Friend Shared Function DeletedPeople(ByVal peopleIDs As List(Of Guid)) As DataSet
            Return DeletedPeople(peopleIDs, ApplicationSettings.AppSettings.MiddleNameEnabled)
        End Function

        Friend Shared Function CredentialActiveOrExpired(ByVal siteIDs As List(Of Guid), ByVal reportPeriod As Integer) As DataTable
            Return CredentialActiveOrExpired(siteIDs, reportPeriod, ApplicationSettings.AppSettings.MiddleNameEnabled)
        End Function

        Friend Shared Function CredentialUnusedSince(ByVal siteIDs As List(Of Guid), ByVal reportPeriod As Integer, ByVal includePictures As Boolean) As DataTable
            Return CredentialUnusedSince(siteIDs, reportPeriod, includePictures, ApplicationSettings.AppSettings.MiddleNameEnabled)
        End Function

        Friend Shared Function VisitorInformation(ByVal peopleIDs As List(Of Guid), ByVal includeCredentials As Boolean, ByVal includeOptionalFields As Boolean,
                                                  ByVal includeVisits As Boolean, ByVal includeHistory As Boolean, ByVal includePictures As Boolean) As DataSet
            Return VisitorInformation(peopleIDs, includeCredentials, includeOptionalFields, includeVisits, includeHistory, includePictures, ApplicationSettings.AppSettings.MiddleNameEnabled)
        End Function

        Friend Shared Function VisitorList(ByVal peopleIDs As List(Of Guid)) As DataTable
            Return VisitorList(peopleIDs, ApplicationSettings.AppSettings.MiddleNameEnabled)
        End Function

        Friend Shared Function VisitInformation(ByVal reportType As Integer, ByVal visitStatus As Integer, ByVal startDate As DateTime, ByVal endDate As DateTime,
                                                ByVal givenName As String, ByVal surname As String, ByVal reportOptionalField As OptionalField) As DataTable
            Return VisitInformation(reportType, visitStatus, startDate, endDate, givenName, surname, ApplicationSettings.AppSettings.MiddleNameEnabled, reportOptionalField)
        End Function

        Friend Shared Function ReaderAccess(ByVal siteID As Guid, ByVal readerIDs As List(Of Guid), ByVal allReadersSelected As Boolean, ByVal includeSchedule As Boolean,
                                            ByVal includePeople As Boolean, ByVal sortBySurname As Boolean, ByVal includeActiveGroups As Boolean) As DataSet
            Return ReaderAccess(siteID, readerIDs, allReadersSelected, includeSchedule, includePeople, sortBySurname, includeActiveGroups, ApplicationSettings.AppSettings.MiddleNameEnabled)
        End Function

        Friend Shared Function GroupAccess(ByVal siteID As Guid, ByVal groupIDs As List(Of Guid), ByVal allGroupsSelected As Boolean, ByVal includeReaders As Boolean,
                                           ByVal includeSchedule As Boolean, ByVal includeOptionalField As Boolean, ByVal optionalFieldID As Guid,
                                           ByVal sortBySurname As Boolean, ByVal isExport As Boolean) As DataSet
            Return GroupAccess(siteID, groupIDs, allGroupsSelected, includeReaders, includeSchedule, includeOptionalField, optionalFieldID, sortBySurname, isExport, ApplicationSettings.AppSettings.MiddleNameEnabled)
        End Function

        ''' <summary>
        ''' The assignment report of the schedule, by its ID and kind.
        ''' </summary>
        Friend Shared Function TimeZoneAssignment(ByVal siteID As Guid, ByVal timeZone As Global.Valvivio.TimeZone) As DataView
            Return TimeZoneAssignment(siteID, timeZone.ID, timeZone.Type)
        End Function

#End Region

#Region "People List"

        ''' <summary>
        ''' The people list report of the given people (tables People and Credentials; see
        ''' PeopleList1000), for the current user's session and the middle-name setting, and for the
        ''' export PeopleInformation (PersonName, PersonType, SiteName, CredentialNumber,
        ''' CredentialType, the columns whose headers DataTableWriter writes): a row for each of the
        ''' person's credentials of the site of each People row, or one without a credential. Returns
        ''' Nothing when the database can't be reached or no user is logged in.
        ''' </summary>
        Friend Shared Function PeopleList(ByVal peopleIDs As List(Of Guid), ByVal noSite As Boolean, ByVal siteID As Guid) As DataSet
            Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            If principal Is Nothing Then Return Nothing
            Dim ds As DataSet = PeopleList1000(peopleIDs, noSite, siteID, principal.ID, principal.SessionID, ApplicationSettings.AppSettings.MiddleNameEnabled)
            If ds Is Nothing Then Return Nothing

            Dim information As DataTable = ds.Tables.Add("PeopleInformation")
            For Each column In {"PersonName", "PersonType", "SiteName", "CredentialNumber", "CredentialType"}
                information.Columns.Add(column, GetType(String))
            Next
            For Each person As DataRow In ds.Tables("People").Rows
                Dim credentials = (From credential In ds.Tables("Credentials").Rows.Cast(Of DataRow)
                                   Where Equals(credential("PersonID"), person("PersonID")) AndAlso Equals(credential("SiteID"), person("SiteID"))).ToList
                If credentials.Count = 0 Then information.Rows.Add(person("PersonName"), person("PersonType"), person("SiteName"))
                For Each credential In credentials
                    information.Rows.Add(person("PersonName"), person("PersonType"), person("SiteName"), credential("Number"),
                                         If(IsDBNull(credential("Type")), String.Empty, Utils.GetEnumResource(CType(CInt(credential("Type")), CredentialType))))
                Next
            Next
            Return ds
        End Function

#End Region

#Region "People Information"

        ''' <summary>
        ''' The detailed people report. Tables: Person (PersonID, PersonName, PersonType, IsActive,
        ''' Accessibility, Comment and, with includePictures, Contents: the default photo),
        ''' OptionalFields with includeOptionalFields (PersonID, Name, Value), Credentials (PersonID,
        ''' SiteID, SiteName, CredentialID, CredentialNumber, CredentialName, CredentialType,
        ''' IsActive, IsTemporary, ValidFrom, ValidTo, LimitedUses, OriginalLimitedUses) and Groups
        ''' (PersonID, SiteID, CredentialID, GroupName). Unless noSite, credentials, groups and
        ''' site fields are those of siteID. Returns Nothing when the database can't be reached.
        ''' </summary>
        Friend Shared Function PeopleInformation(ByVal peopleIDs As List(Of Guid), ByVal noSite As Boolean, ByVal siteID As Guid,
                                                 ByVal includeOptionalFields As Boolean, ByVal includePictures As Boolean) As DataSet
            If Not DatabaseState.CanConnect Then Return Nothing

            Dim ds As New DataSet
            Using conn As DbConnection = GetNewConnection()
                If Not OpenConnection(conn) Then Return Nothing

                Using cmd As DbCommand = GetNewCommand(90)
                    cmd.Connection = conn
                    Dim peopleList As String = If(peopleIDs Is Nothing OrElse peopleIDs.Count = 0, "NULL", AddInList(cmd, "@Person", DbDataType.UniqueIdentifier, peopleIDs.Cast(Of Object)))
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    Dim siteFilter As String = If(noSite, String.Empty, " AND {0} = @Site_ID")

                    cmd.CommandText = String.Format("SELECT Person.ID AS PersonID, {0} AS PersonName, PersonType.Name AS PersonType, Person.IsActive, Person.Accessibility, Person.Comment{1} " &
                                                    "FROM Person LEFT JOIN PersonType ON PersonType.ID = Person.PersonType_ID " &
                                                    "WHERE Person.ID IN ({2}) ORDER BY Person.Surname, Person.GivenName",
                                                    GetPersonName(ApplicationSettings.AppSettings.MiddleNameEnabled),
                                                    If(includePictures, ", (SELECT TOP 1 ValvivioImage.Contents FROM ValvivioImage INNER JOIN ImageLookup ON ImageLookup.ValvivioImage_ID = ValvivioImage.ID " &
                                                                        "WHERE ImageLookup.ObjectID = Person.ID AND ImageLookup.[Default] = 1) AS Contents", String.Empty),
                                                    peopleList)
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(ds, "Person")
                    End Using

                    If includeOptionalFields Then
                        cmd.CommandText = "SELECT POF.Person_ID AS PersonID, OptionalField.Name, POF.Value " &
                                          "FROM PersonOptionalFields POF INNER JOIN OptionalField ON OptionalField.ID = POF.OptionalField_ID " &
                                          "WHERE POF.Person_ID IN (" & peopleList & ")" & String.Format(siteFilter, "ISNULL(POF.Site_ID, @Site_ID)") &
                                          " ORDER BY OptionalField.Name"
                        Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                            da.Fill(ds, "OptionalFields")
                        End Using
                    End If

                    cmd.CommandText = "SELECT PersonCredentials.Person_ID AS PersonID, CSBS.Site_ID AS SiteID, [Site].Name AS SiteName, [Credential].ID AS CredentialID, " &
                                      "[Credential].Number AS CredentialNumber, [Credential].Name AS CredentialName, [Credential].Type AS CredentialType, [Credential].IsActive, " &
                                      "CSBS.IsTemporary, CSBS.ValidFrom, CSBS.ValidTo, CSBS.LimitedUses, CSBS.OriginalLimitedUses " &
                                      "FROM PersonCredentials INNER JOIN [Credential] ON [Credential].ID = PersonCredentials.Credential_ID " &
                                      "INNER JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = [Credential].ID INNER JOIN [Site] ON [Site].ID = CSBS.Site_ID " &
                                      "WHERE [Credential].Deleted = 0 AND PersonCredentials.Person_ID IN (" & peopleList & ")" & String.Format(siteFilter, "CSBS.Site_ID") &
                                      " ORDER BY [Site].Name, [Credential].Number"
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(ds, "Credentials")
                    End Using

                    cmd.CommandText = "SELECT PersonCredentials.Person_ID AS PersonID, CSG.Site_ID AS SiteID, CSG.Credential_ID AS CredentialID, [Group].Name AS GroupName " &
                                      "FROM PersonCredentials INNER JOIN CredentialSiteGroups CSG ON CSG.Credential_ID = PersonCredentials.Credential_ID " &
                                      "INNER JOIN [Group] ON [Group].ID = CSG.Group_ID " &
                                      "WHERE [Group].Deleted = 0 AND PersonCredentials.Person_ID IN (" & peopleList & ")" & String.Format(siteFilter, "CSG.Site_ID") &
                                      " ORDER BY [Group].Name"
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(ds, "Groups")
                    End Using
                End Using
            End Using
            Return ds
        End Function

#End Region

#Region "Gateway Information"

        ''' <summary>
        ''' The gateway report. Tables: Gateway (the gateways), Router (the routers under them:
        ''' gateway rows whose ParentNumber is the gateway's Number, with the gateway's ID as
        ''' GatewayID) and EPlexDoor (the doors that are not deleted on the gateways or their
        ''' routers, with the gateway's ID as GatewayID). Returns Nothing when the database can't be
        ''' reached.
        ''' </summary>
        Friend Shared Function GatewayReport(ByVal gatewayIDs As List(Of Guid)) As DataSet
            If Not DatabaseState.CanConnect Then Return Nothing

            Dim ds As New DataSet
            Using conn As DbConnection = GetNewConnection()
                If Not OpenConnection(conn) Then Return Nothing

                Using cmd As DbCommand = GetNewCommand(90)
                    cmd.Connection = conn
                    Dim gatewayList As String = If(gatewayIDs Is Nothing OrElse gatewayIDs.Count = 0, "NULL", AddInList(cmd, "@Gateway", DbDataType.UniqueIdentifier, gatewayIDs.Cast(Of Object)))

                    cmd.CommandText = "SELECT * FROM Gateway WHERE ID IN (" & gatewayList & ") ORDER BY Name"
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(ds, "Gateway")
                    End Using

                    cmd.CommandText = "SELECT Router.*, Parent.ID AS GatewayID FROM Gateway Router INNER JOIN Gateway Parent ON Parent.Number = Router.ParentNumber " &
                                      "WHERE Parent.ID IN (" & gatewayList & ") AND Router.IsGateway = 0 ORDER BY Router.Name"
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(ds, "Router")
                    End Using

                    cmd.CommandText = "SELECT EPlexDoor.*, Parent.ID AS GatewayID FROM EPlexDoor " &
                                      "INNER JOIN Gateway Holder ON Holder.ID = EPlexDoor.Gateway_ID " &
                                      "INNER JOIN Gateway Parent ON Parent.ID = Holder.ID OR (Holder.IsGateway = 0 AND Parent.Number = Holder.ParentNumber) " &
                                      "WHERE Parent.ID IN (" & gatewayList & ") AND EPlexDoor.Deleted = 0 ORDER BY EPlexDoor.Name"
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(ds, "EPlexDoor")
                    End Using
                End Using
            End Using
            Return ds
        End Function

#End Region

#Region "Holiday schedules"

        ''' <summary>
        ''' The time zone's schedules that are not deleted.
        ''' </summary>
        Private Shared Function GetTimeZoneSchedules(ByVal cn As DbConnection, ByVal timezoneID As Guid) As DataTable
            Dim schedules As New DataTable
            Using cmd As DbCommand = GetNewCommand("SELECT * FROM Schedule WHERE TimeZone_ID = @TimeZone_ID AND Deleted = 0", cn, 90)
                cmd.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, timezoneID))
                Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                    da.Fill(schedules)
                End Using
            End Using
            Return schedules
        End Function

        ''' <summary>
        ''' The switching times of one day column pair (for example Monday, or Holiday1) over the
        ''' schedules: each start turns the schedule on and each stop off; a start equal to its
        ''' stop is no period. Sorted by time of day.
        ''' </summary>
        Private Shared Function DayEvents(ByVal schedules As DataTable, ByVal dayName As String) As List(Of KeyValuePair(Of TimeSpan, ScheduleStatus))
            Dim events As New List(Of KeyValuePair(Of TimeSpan, ScheduleStatus))
            For Each row As DataRow In schedules.Rows
                Dim start As Object = row(dayName & "Start")
                Dim [stop] As Object = row(dayName & "Stop")
                If Not IsDBNull(start) AndAlso Not IsDBNull([stop]) AndAlso CDate(start).TimeOfDay = CDate([stop]).TimeOfDay Then Continue For
                If Not IsDBNull(start) Then events.Add(New KeyValuePair(Of TimeSpan, ScheduleStatus)(CDate(start).TimeOfDay, ScheduleStatus.IsOn))
                If Not IsDBNull([stop]) Then events.Add(New KeyValuePair(Of TimeSpan, ScheduleStatus)(CDate([stop]).TimeOfDay, ScheduleStatus.IsOff))
            Next
            Return events.OrderBy(Function(e) e.Key).ToList
        End Function

        ''' <summary>
        ''' The day column pair that applies on a date: the holiday's (Holiday1 to Holiday3, by the
        ''' HolidayType of the Holidays table, which counts from 1) when the date is one, otherwise
        ''' the weekday's.
        ''' </summary>
        Private Shared Function DayName(ByVal holidays As DataTable, ByVal day As Date) As String
            If holidays IsNot Nothing Then
                For Each holiday As DataRow In holidays.Rows
                    If Not IsDBNull(holiday("HolidayDate")) AndAlso CDate(holiday("HolidayDate")).Date = day.Date Then
                        Return "Holiday" & CInt(holiday("HolidayType")).ToString
                    End If
                Next
            End If
            Return day.DayOfWeek.ToString
        End Function

        ''' <summary>
        ''' Whether the time zone is on or off as the holiday begins: the state its schedules leave
        ''' at the end of the nearest day before it, within a week, that switches at all (that
        ''' day's own holiday times when it is a holiday). Unknown without a date or schedules.
        ''' </summary>
        Friend Shared Function GetPreviousScheduleStatus(ByVal cn As DbConnection, ByVal siteID As Guid, ByVal timezoneID As Guid,
                                                         ByVal holidays As DataTable, ByVal holidayDate As Date) As ScheduleStatus
            If holidayDate = Nothing Then Return ScheduleStatus.Unknown

            Dim schedules As DataTable = GetTimeZoneSchedules(cn, timezoneID)
            If schedules.Rows.Count = 0 Then Return ScheduleStatus.Unknown

            For daysBack As Integer = 1 To 7
                Dim events = DayEvents(schedules, DayName(holidays, holidayDate.AddDays(-daysBack)))
                If events.Count > 0 Then Return events.Last.Value
            Next
            Return ScheduleStatus.IsOff
        End Function

        ''' <summary>
        ''' The holiday's day in on and off stretches for the report, starting in the given state at
        ''' 00:00: times receives "08:00  17:00 On" style texts and stats their states. holidayType
        ''' is the stored type (0 for Holiday1).
        ''' </summary>
        Friend Shared Sub GetSchedules(ByVal cn As DbConnection, ByVal timezoneID As Guid, ByVal holidayType As Integer, ByVal previousStatus As ScheduleStatus,
                                       ByRef times As List(Of String), ByRef stats As List(Of ScheduleStatus))
            times = New List(Of String)
            stats = New List(Of ScheduleStatus)

            Dim events = DayEvents(GetTimeZoneSchedules(cn, timezoneID), "Holiday" & (holidayType + 1).ToString)
            Dim status As ScheduleStatus = previousStatus
            Dim from As TimeSpan = TimeSpan.Zero

            For Each e In events
                If e.Key > from Then
                    AddStretch(times, stats, from, e.Key, status)
                    from = e.Key
                End If
                status = e.Value
            Next
            AddStretch(times, stats, from, TimeSpan.FromDays(1), status)
        End Sub

        ''' <summary>
        ''' Adds a stretch, or lengthens the last one when it has the same state.
        ''' </summary>
        Private Shared Sub AddStretch(ByVal times As List(Of String), ByVal stats As List(Of ScheduleStatus), ByVal from As TimeSpan, ByVal [to] As TimeSpan, ByVal status As ScheduleStatus)
            Dim text As String = If(status = ScheduleStatus.IsOn, GetResource("On1"), GetResource("Off"))
            Dim toText As String = New Date(TimeSpan.FromMinutes([to].TotalMinutes Mod (24 * 60)).Ticks).ToString("HH:mm")
            If stats.Count > 0 AndAlso stats.Last = status Then
                times(times.Count - 1) = times.Last.Substring(0, 5) & "  " & toText & " " & text
            Else
                times.Add(New Date(from.Ticks).ToString("HH:mm") & "  " & toText & " " & text)
                stats.Add(status)
            End If
        End Sub

#End Region

    End Class

End Namespace
