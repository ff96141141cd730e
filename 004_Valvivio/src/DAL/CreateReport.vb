' Builds report data sets from access-control tables (panels, credentials, people, doors and alarm
' events) by composing SQL text and running it through the Common helpers into DataTables or a
' DataSet. Each report checks DbExtensions.DatabaseState.CanConnect first and returns Nothing when
' it is False; most reports also set that flag to False when their own connection fails to open,
' so later calls skip the database. Site, person and reader ID lists become numbered parameters
' whose joined names fill an IN clause through String.Format, so the SQL text and the parameter
' collection must come from the same key array. GetPersonName supplies the shared name expression,
' and the current thread principal, cast to ValvivioPrincipal, narrows some results by enrolled
' sites or a visitor-only role.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

#Region "Create Report"

    Partial Friend Class CreateReport
        ''' <summary>
        ''' Passed as the timeout argument to every data adapter, and to the commands in
        ''' DoorInOutSummary; the other commands are created with 90 instead.
        ''' </summary>
        Private Const ReportTimeout As Integer = 600

        ''' <summary>
        ''' Returns SQL text, not a name, and is spliced into SELECT lists as PersonName. With
        ''' printMiddleName, the IIF falls back to the two-part form when MiddleName is NULL;
        ''' otherwise under SQL Server's default concatenation a NULL middle part would make the
        ''' whole name NULL. For example, G, NULL and S give 'G S', and G, M and S give 'G M S'.
        ''' </summary>
        Private Shared Function GetPersonName(ByVal printMiddleName As Boolean) As String
            If (printMiddleName) Then
                Return "IIF(Person.MiddleName IS NULL, Person.GivenName  + ' ' + Person.Surname, Person.GivenName + ' ' + Person.MiddleName + ' ' + Person.Surname)"
            End If
            Return "Person.GivenName + ' ' + Person.Surname"

        End Function

#Region "Operator"

#Region "4.1 Communication issues"

        ''' <summary>
        ''' Lists the panels on the most widely shared communication channel and trims them to the
        ''' current principal's enrolled sites. panelsNo receives the untrimmed panel count, and
        ''' notAllSitesAssigned is True only when the trimmed list is a non-empty strict subset.
        ''' </summary>
        Friend Shared Function CommunicationBus(ByRef notAllSitesAssigned As Boolean, ByRef panelsNo As Integer) As DataTable
            ' Outputs are reset first so every early Nothing or empty return leaves them at False
            ' and 0.
            notAllSitesAssigned = False
            panelsNo = 0
            If (DbExtensions.DatabaseState.CanConnect = False) Then Return Nothing

            Dim SQLString As String
            Dim dt As New DataTable

            ' The table variable holds one row: grouping non-deleted panels of Type other than 3
            ' by location, type, IP and port, then TOP 1 by COUNT DESC keeps the combination used
            ' by the most panels. With groups of 5 and 3 panels, the 5-panel combination wins. The
            ' outer SELECT joins back to panels that match all four fields. Because it uses
            ' equality, a panel with a NULL IP address never matches.
            SQLString = "DECLARE @Comms TABLE ( " &
                        "	CommsNo			int				 NOT NULL, " &
                        "	CommsLocation	uniqueidentifier NOT NULL, " &
                        "	CommsType		int				 NOT NULL, " &
                        "	CommsIPAddress	nvarchar(50)	 NULL, " &
                        "	CommsPort		int				 NOT NULL); " &
                        "INSERT INTO @Comms (CommsNo, CommsLocation, CommsType, CommsIPAddress, CommsPort) " &
                        "	SELECT TOP 1 COUNT(ID), CommsLocation, CommsType, CommsIPAddress, CommsPort " &
                        "	FROM Panel WHERE Deleted = 0 AND Type <> 3 " &
                        "	GROUP BY CommsLocation, CommsType, CommsIPAddress, CommsPort " &
                        "	ORDER BY COUNT(ID) DESC; " &
                        "SELECT Panel.ID, Panel.Name AS PanelName, Panel.[Type], Panel.SerialNumber, [Site].ID AS SiteID, [Site].Name AS SiteName, CommunicationServers.Name AS ServerName, " &
                        "c.CommsType, c.CommsIPAddress, c.CommsPort FROM @Comms c " &
                        "JOIN Panel ON c.CommsLocation = Panel.CommsLocation " &
                        "JOIN CommunicationServers ON c.CommsLocation = CommunicationServers.ID " &
                        "JOIN [Site] ON Panel.Site_ID = [Site].ID " &
                        "WHERE Panel.CommsType = c.CommsType AND Panel.CommsIPAddress = c.CommsIPAddress AND Panel.CommsPort = c.CommsPort " &
                        "AND Panel.Deleted = 0 AND Panel.[Type] <> 3 " &
                        "ORDER BY [Site].Name, Panel.Name"

            Using sqlConnection As DbConnection = Common.GetNewConnection
                ' OpenConnection reports failure as False, and the method then returns Nothing
                ' with the outputs still at their reset values.
                If (Common.OpenConnection(sqlConnection) = False) Then
                    Return Nothing
                Else

                    ' The command gets 90 while the adapter gets ReportTimeout, so both helpers
                    ' receive a timeout.
                    Using sqlCommand As DbCommand = Common.GetNewCommand(SQLString, sqlConnection, 90)
                        Using dataAdapt As DbDataAdapter = Common.GetNewDataAdapter(sqlCommand, CreateReport.ReportTimeout)
                            dataAdapt.Fill(dt)
                        End Using
                    End Using

                End If

            End Using

            ' No panels on the chosen channel: the empty table returns and panelsNo stays 0.
            If dt.Rows.Count = 0 Then Return dt

            Dim dtResult As DataTable
            ' Keys the table on Panel.ID, the first selected column. panelsNo is taken before any
            ' site filtering, so it counts panels in every site.
            dt.PrimaryKey = {dt.Columns(0)}
            panelsNo = dt.Rows.Count
            ' Clone copies only the schema, so dtResult starts empty and collects rows site by
            ' site.
            dtResult = dt.Clone()
            ' The current principal must be a ValvivioPrincipal; otherwise TryCast yields Nothing
            ' and this loop throws.
            For Each site In TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites
                ' The site GUID is quoted into a DataTable filter expression against the SiteID
                ' column. ImportRow then copies each matching row into dtResult.
                For Each dr In dt.Select("SiteID = '" & site.ID.ToString() & "'")
                    dtResult.ImportRow(dr)
                Next
            Next

            ' If none of the panels lie in enrolled sites, the full list returns and
            ' notAllSitesAssigned stays False.
            If dtResult.Rows.Count = 0 Then Return dt

            ' With 10 panels of which 7 are in enrolled sites, the flag becomes True and the 7
            ' rows return. If all 10 match, the full table returns.
            If dt.Rows.Count <> dtResult.Rows.Count Then
                notAllSitesAssigned = True
                Return dtResult
            Else
                Return dt
            End If

        End Function

#End Region

#Region "4.3 Credentials time restricted: active or expired"

        ''' <summary>
        ''' Lists temporary credential settings in the given sites whose ValidFrom or ValidTo falls
        ''' between local midnight today and the end of the day reportPeriod days ahead, with person
        ''' and credential state.
        ''' </summary>
        Friend Shared Function CredentialActiveOrExpired(ByVal siteIDs As List(Of Guid), ByVal reportPeriod As Integer, ByVal printMiddleName As Boolean) As DataTable
            If (DbExtensions.DatabaseState.CanConnect = False) Then Return Nothing

            Dim SQLString As String
            Dim dt As New DataTable
            Dim dateFrom As DateTime
            Dim dateTo As DateTime

            ' Produces @SiteID0 through @SiteID(n-1); paramKey joins them as "@SiteID0,@SiteID1"
            ' for the IN clause.
            Dim paramKeys() As String = siteIDs.Select(Function(item, index) "@SiteID" & index).ToArray()
            Dim paramKey As String = String.Join(",", paramKeys)

            ' Both bounds are built in local time and then converted to UTC. For reportPeriod 7 on
            ' day D, the window runs from D 00:00:00 to D+7 23:59:59 local.
            dateFrom = Utils.ConvertDateToUTCDate(New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0))
            dateTo = Utils.ConvertDateToUTCDate(DateAdd(DateInterval.Day, reportPeriod, New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)))

            Dim peopleJoin As String = String.Empty
            Dim peopleCondition As String = String.Empty
            ' Holders of the ViewVisitorsOnly role see only visitor people. The cast requires the
            ' principal to be a ValvivioPrincipal.
            If (TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("ViewVisitorsOnly") = True) Then
                peopleJoin = "INNER JOIN PersonType ON PersonType.ID = Person.PersonType_ID"
                peopleCondition = "AND PersonType.IsVisitor = 1"
            End If

            ' This first String.Format fills {0} to {2} before the IN clause is appended. The
            ' "{0}" added next therefore survives and is filled with paramKey when the command is
            ' created.
            SQLString = String.Format("SELECT {0} AS PersonName, [Site].Name AS SiteName, Person.IsActive AS PersonActive, " _
                            & "[Credential].Number, [Credential].IsActive AS CredentialActive, CredentialSettingsBySite.* FROM CredentialSettingsBySite " _
                            & "INNER JOIN [Credential] ON [Credential].ID = CredentialSettingsBySite.Credential_ID " _
                            & "INNER JOIN [Site] ON [Site].ID = CredentialSettingsBySite.Site_ID " _
                            & " INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID " _
                            & "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID {1} " _
                            & "WHERE [Credential].Deleted = 0 AND CredentialSettingsBySite.IsTemporary = 1 {2} ", GetPersonName(printMiddleName), peopleJoin, peopleCondition)
            ' A row is included when either endpoint of its validity falls in the window. A
            ' validity that starts before the window and ends after it matches neither test.
            SQLString &= "AND CredentialSettingsBySite.Site_ID IN ({0}) " _
                         & "AND ((CredentialSettingsBySite.ValidFrom >= @StartDate AND CredentialSettingsBySite.ValidFrom <= @EndDate) OR (CredentialSettingsBySite.ValidTo >= @StartDate AND CredentialSettingsBySite.Validto <= @EndDate)) " _
                         & "ORDER BY [Site].Name, [Credential].Number"
            Using sqlConnection As DbConnection = Common.GetNewConnection()
                ' On open failure the error is logged and CanConnect is cleared, so later report
                ' calls return Nothing without trying the database.
                Try
                    sqlConnection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                Using sqlCommand As DbCommand = Common.GetNewCommand(String.Format(SQLString, paramKey), sqlConnection, 90)
                    ' The key at index i is paired with siteIDs(i), matching the names already
                    ' placed in the IN clause.
                    For i As Integer = 0 To paramKeys.Length - 1
                        sqlCommand.Parameters.Add(Common.CreateParameterWithValue(paramKeys(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, dateFrom))
                    sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, dateTo))
                    Using dataAdapt As DbDataAdapter = Common.GetNewDataAdapter(sqlCommand, CreateReport.ReportTimeout)
                        dataAdapt.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function

#End Region

#Region "4.15 Credentials last used"

        ''' <summary>
        ''' Lists credentials in the given sites that no Alarm row has referenced since local
        ''' midnight reportPeriod days ago, optionally with each holder's default picture.
        ''' </summary>
        Friend Shared Function CredentialUnusedSince(ByVal siteIDs As List(Of Guid), ByVal reportPeriod As Integer, ByVal includePictures As Boolean, ByVal printMiddleName As Boolean) As DataTable
            If DbExtensions.DatabaseState.CanConnect = False Then Return Nothing

            Dim SQLString As String
            Dim dt As New DataTable
            Dim dateFrom As DateTime

            Dim paramKeys() As String = siteIDs.Select(Function(item, index) "@SiteID" & index).ToArray()
            Dim paramKey As String = String.Join(",", paramKeys)
            Dim pictureSelect As String = String.Empty

            ' A scalar subquery that must yield at most one row per person. It relies on a single
            ' ImageLookup row marked Default for each ObjectID.
            If includePictures Then
                pictureSelect = ", (SELECT Contents FROM ValvivioImage INNER JOIN ImageLookup ON ImageLookup.ValvivioImage_ID = ValvivioImage.ID WHERE ImageLookup.[Default] = 1 AND ImageLookup.ObjectID = Person.ID) AS Contents"
            End If

            ' For reportPeriod 30 on day D, the cutoff is D-30 at 00:00 local, converted to UTC.
            dateFrom = Utils.ConvertDateToUTCDate(DateAdd(DateInterval.Day, -reportPeriod, New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)))
            Dim peopleJoin As String = String.Empty
            Dim peopleCondition As String = String.Empty
            If (TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("ViewVisitorsOnly") = True) Then
                peopleJoin = "INNER JOIN PersonType ON PersonType.ID = Person.PersonType_ID"
                peopleCondition = "AND PersonType.IsVisitor = 1"
            End If

            ' The LEFT joins keep credentials with no person, whose name columns are then NULL.
            ' The visitor-only INNER JOIN on PersonType removes those rows again. DISTINCT
            ' collapses duplicates produced by several CredentialSettingsBySite rows for one
            ' credential.
            SQLString = String.Format("SELECT DISTINCT [Credential].Number, [Credential].IsActive AS CredentialActive, Person.Surname, " _
                            & "Person.GivenName, Person.MiddleName, Person.IsActive AS PersonActive, {0} AS PersonName {1} " _
                            & "FROM [Credential] " _
                            & "LEFT OUTER JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID " _
                            & "LEFT OUTER JOIN Person ON Person.ID = PersonCredentials.Person_ID " _
                            & "JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = [Credential].ID {2} " _
                            & "WHERE [Credential].Deleted = 0 {3} ", GetPersonName(printMiddleName), pictureSelect, peopleJoin, peopleCondition)
            ' The IS NOT NULL filter matters: if the NOT IN list held a NULL, the NOT IN test
            ' could never be true and the report would return no rows.
            SQLString &= "AND CredentialSettingsBySite.Site_ID IN ({0}) " _
                         & "AND [Credential].ID NOT IN (SELECT DISTINCT Alarm.Credential_ID FROM Alarm                             WHERE Alarm.[DateTime] >= @StartDate AND Alarm.Credential_ID IS NOT NULL) " _
                         & "ORDER BY Person.Surname, Person.GivenName, [Credential].Number"
            Using sqlConnection As DbConnection = Common.GetNewConnection()
                Try
                    sqlConnection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                Using sqlCommand As DbCommand = Common.GetNewCommand(String.Format(SQLString, paramKey), sqlConnection, 90)
                    For i As Integer = 0 To paramKeys.Length - 1
                        sqlCommand.Parameters.Add(Common.CreateParameterCheckValue(paramKeys(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, dateFrom))

                    Using dataAdapt As DbDataAdapter = Common.GetNewDataAdapter(sqlCommand, CreateReport.ReportTimeout)
                        dataAdapt.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function

#End Region

#Region "4.18 Deleted People"

        ''' <summary>
        ''' Returns a DataSet with a "People" table of the requested people that are marked deleted,
        ''' and a "Credentials" table of their deleted credentials from the credential history. The
        ''' two tables relate through PersonID.
        ''' </summary>
        Friend Shared Function DeletedPeople(ByVal peopleIDs As List(Of Guid), ByVal printMiddleName As Boolean) As DataSet
            If (DbExtensions.DatabaseState.CanConnect = False) Then Return Nothing

            Dim SQLString As String
            Dim ds As New DataSet

            ' Produces @PersonID0 through @PersonID(n-1). The same names are used in both queries.
            Dim paramKeys() As String = peopleIDs.Select(Function(item, index) "@PersonID" & index).ToArray()
            Dim paramKey As String = String.Join(",", paramKeys)

            ' CredCount is not correlated to the outer row. It counts distinct deleted credential
            ' numbers across all requested people, so every People row carries the same total.
            SQLString = String.Format("SELECT {0} AS PersonName, ", GetPersonName(printMiddleName))
            ' UserName is the principal in Person.LastUpdateBy, surname first. The inner join
            ' drops people whose LastUpdateBy matches no ValvivioPrincipal.
            SQLString &= "Person.ID AS PersonID, Person.LastUpdate, PersonType.Name AS PersonType, ValvivioPrincipal.Surname  + ' ' + ValvivioPrincipal.GivenName AS UserName, " _
                         & "(SELECT COUNT(DISTINCT Credential.Number) FROM Person INNER JOIN PersonCredentialsHistory ON Person.ID = PersonCredentialsHistory.Person_ID INNER JOIN Credential ON PersonCredentialsHistory.Credential_ID = Credential.ID WHERE Credential.Deleted = 1 AND Person.ID IN ({0})) AS CredCount " _
                         & "FROM Person INNER JOIN PersonType ON Person.PersonType_ID = " _
                         & "PersonType.ID INNER JOIN ValvivioPrincipal ON Person.LastUpdateBy = ValvivioPrincipal.ID " _
                         & "WHERE Person.Deleted = 1 AND Person.ID IN ({0})"
            Dim personSQLString As String
            ' Lists one row per history link to a deleted credential. PersonID lets callers group
            ' credentials under the People rows.
            personSQLString = "SELECT Credential.Number, Credential.Pin, Credential.Type, Credential.Name, Person.ID AS PersonID FROM " _
                         & "Person INNER JOIN PersonCredentialsHistory ON Person.ID = PersonCredentialsHistory.Person_ID " _
                         & "INNER JOIN Credential ON PersonCredentialsHistory.Credential_ID = Credential.ID " _
                         & "WHERE Credential.Deleted = 1 AND Person.ID IN ({0})"

            Using sqlConnection As DbConnection = Common.GetNewConnection
                Try
                    sqlConnection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                ' Each command needs its own parameter set, so the second command rebuilds the
                ' same keys and values. The size argument 16 matches a GUID's byte length.
                Using sqlCommand As DbCommand = Common.GetNewCommand(String.Format(SQLString, paramKey), sqlConnection, 90)
                    For i As Integer = 0 To paramKeys.Length - 1
                        sqlCommand.Parameters.Add(Common.CreateParameterCheckValue(paramKeys(i), DbDataType.UniqueIdentifier, 16, peopleIDs(i)))
                    Next

                    Using dataAdapt As DbDataAdapter = Common.GetNewDataAdapter(sqlCommand, CreateReport.ReportTimeout)
                        ' Fill creates the "People" table inside the DataSet, or adds rows to it
                        ' if it already exists.
                        dataAdapt.Fill(ds, "People")
                    End Using
                End Using

                Using sqlCommand As DbCommand = Common.GetNewCommand(String.Format(personSQLString, paramKey), sqlConnection, 90)
                    For i As Integer = 0 To paramKeys.Length - 1
                        sqlCommand.Parameters.Add(Common.CreateParameterCheckValue(paramKeys(i), DbDataType.UniqueIdentifier, 16, peopleIDs(i)))
                    Next

                    Using dataAdapt As DbDataAdapter = Common.GetNewDataAdapter(sqlCommand, CreateReport.ReportTimeout)
                        dataAdapt.Fill(ds, "Credentials")
                    End Using
                End Using
            End Using
            Return ds
        End Function

#End Region

#Region "4.23 Door access granted summary"

        ''' <summary>
        ''' Counts alarms with TransType 1 or 61 for each reader of every non-deleted door in the
        ''' given sites. The cutoff is the current time minus reportPeriod days, not midnight, so
        ''' reportPeriod 1 covers the last 24 hours.
        ''' </summary>
        Friend Shared Function DoorAccessGrantedSummary(ByVal siteIDs As List(Of Guid), ByVal reportPeriod As Integer) As DataTable
            If DbExtensions.DatabaseState.CanConnect = False Then Return Nothing

            Dim SQLString As String
            Dim Totals As New DataTable
            Dim myDateTime As DateTime

            Dim paramKeys() As String = siteIDs.Select(Function(item, index) "@SiteID" & index).ToArray()
            Dim paramKey As String = String.Join(",", paramKeys)

            myDateTime = Utils.ConvertDateToUTCDate(DateAdd(DateInterval.Day, -reportPeriod, Now))
            ' There is one row per door reader, so a door with two readers appears twice under the
            ' same names. Each row counts only its own reader's alarms.
            SQLString = "SELECT [Site].Name AS SiteName, Panel.Name AS PanelName, " _
                & "Door.Name AS DoorName, " _
                & "(SELECT COUNT (TransType) FROM Alarm WHERE (TransType = 1 OR TransType = 61) AND Alarm.AccessType_ID = DoorReaders.Reader_ID AND Alarm.[DateTime] >= @StartDate) AS Totals " _
                & "FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID  INNER JOIN Panel ON Panel.ID = Door.Panel_ID INNER JOIN [Site] ON [Site].ID = Panel.Site_ID WHERE [Site].ID IN ({0}) AND Door.Deleted = 0 " _
                & "ORDER BY SiteName, PanelName, DoorName"

            Using sqlConnection As DbConnection = Common.GetNewConnection
                Try
                    sqlConnection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                Using sqlCommand As DbCommand = Common.GetNewCommand(String.Format(SQLString, paramKey), sqlConnection, 90)
                    For i As Integer = 0 To paramKeys.Length - 1
                        sqlCommand.Parameters.Add(Common.CreateParameterCheckValue(paramKeys(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next
                    sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, myDateTime))

                    Using dataAdapt As DbDataAdapter = Common.GetNewDataAdapter(sqlCommand, CreateReport.ReportTimeout)
                        dataAdapt.Fill(Totals)
                    End Using
                End Using
            End Using
            Return Totals
        End Function

#End Region

#Region "4.45 Door In /Out Summary"

        ''' <summary>
        ''' Builds one row per requested reader that has a door, panel and site, then counts its
        ''' granted alarms by direction within startDate to endDate.
        ''' </summary>
        Friend Shared Function DoorInOutSummary(ByVal siteIDs As List(Of Guid), ByVal readerIDs As List(Of Guid), ByVal startDate As DateTime, ByVal endDate As DateTime) As DataTable
            If (DbExtensions.DatabaseState.CanConnect = False) Then Return Nothing

            ' The schema is defined here because rows are filled by hand from a reader. InCount
            ' and OutCount default to 0 for readers with no matching alarms.
            Dim doorsTable As New DataTable("Readers")
            doorsTable.Columns.Add(New DataColumn("ID", GetType(Guid)))
            doorsTable.Columns.Add(New DataColumn("Name", GetType(String)))
            doorsTable.Columns.Add(New DataColumn("SiteID", GetType(Guid)))
            doorsTable.Columns.Add(New DataColumn("SiteName", GetType(String)))
            doorsTable.Columns.Add(New DataColumn("PanelName", GetType(String)))
            doorsTable.Columns.Add(New DataColumn("InCount", GetType(Integer)))
            doorsTable.Columns.Add(New DataColumn("OutCount", GetType(Integer)))

            ' Produces @ReaderID0 through @ReaderID(n-1) for the IN clause.
            Dim paramKeys() As String = readerIDs.Select(Function(item, index) "@ReaderID" & index).ToArray()
            Dim paramKey As String = String.Join(",", paramKeys)

            Dim sql As String = String.Format("SELECT Reader.ID, Door.Name, [Site].ID AS SiteID, [Site].Name AS SiteName, " _
                                              & "Panel.Name AS PanelName FROM Reader " _
                                              & "JOIN DoorReaders ON Reader.ID = DoorReaders.Reader_ID " _
                                              & "JOIN Door ON DoorReaders.Door_ID = Door.ID " _
                                              & "JOIN Panel ON Reader.Panel_ID = Panel.ID " _
                                              & "JOIN [Site] ON Panel.Site_ID = [Site].ID " _
                                              & "WHERE Reader.ID IN ({0}) " _
                                              & "ORDER BY Panel.Name, Door.Name", paramKey)

            ' The per-reader count query below runs on this connection while the outer reader is
            ' still open, so the connection must allow more than one active result set.
            Using sqlConnection As DbConnection = Common.GetNewConnection(True)
                Try
                    sqlConnection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                ' This command is created with ReportTimeout rather than 90, unlike the other
                ' reports.
                Using sqlCommand As DbCommand = Common.GetNewCommand(sql, sqlConnection, CreateReport.ReportTimeout)
                    For i As Integer = 0 To paramKeys.Length - 1
                        sqlCommand.Parameters.Add(Common.CreateParameterWithValue(paramKeys(i), DbDataType.UniqueIdentifier, readerIDs(i)))
                    Next

                    Using reader As DbDataReader = sqlCommand.ExecuteReader()
                        Dim dr As DataRow

                        ' With no matching readers, the table returns with its schema and no rows.
                        If reader.HasRows Then
                            While (reader.Read())
                                dr = doorsTable.NewRow()
                                dr("ID") = reader("ID")
                                dr("Name") = reader("Name")
                                dr("SiteID") = reader("SiteID")
                                dr("SiteName") = reader("SiteName")
                                dr("PanelName") = reader("PanelName")
                                dr("InCount") = 0
                                dr("OutCount") = 0

                                ' This overload takes only the timeout. The text and connection
                                ' are assigned after the parameters are added.
                                Using accSqlCommand As DbCommand = Common.GetNewCommand(CreateReport.ReportTimeout)
                                    ' BETWEEN includes both endpoints. Grouping by Direction
                                    ' yields at most one count row per direction value for this
                                    ' reader.
                                    Dim accSqlString As String = "SELECT COUNT(AccessType_ID) AS GrantedCounter, Direction FROM Alarm " _
                                                                 & "WHERE AccessType_ID = @ReaderID AND TransType IN (1, 61, 79, 80) " _
                                                                 & "AND ([DateTime] BETWEEN @StartDate AND @EndDate) " _
                                                                 & "GROUP BY AccessType_ID, Direction"

                                    accSqlCommand.Parameters.Add(Common.CreateParameterWithValue("@ReaderID", DbDataType.UniqueIdentifier, reader("ID")))
                                    ' The bounds are converted to UTC on each pass, so every
                                    ' reader uses the same window.
                                    accSqlCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                                    accSqlCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))
                                    accSqlCommand.CommandText = accSqlString
                                    accSqlCommand.Connection = sqlConnection

                                    Using accReader As DbDataReader = accSqlCommand.ExecuteReader
                                        If accReader.HasRows Then

                                            While (accReader.Read())
                                                ' Rows with a NULL Direction are skipped, and
                                                ' direction values other than In or Out leave the
                                                ' counts at 0. For example, rows (12, In) and (5,
                                                ' Out) set InCount 12 and OutCount 5.
                                                If Not accReader("Direction") Is Nothing AndAlso Not IsDBNull(accReader("Direction")) Then
                                                    If accReader("Direction") = Direction.In Then
                                                        dr("InCount") = accReader("GrantedCounter")
                                                    ElseIf accReader("Direction") = Direction.Out Then
                                                        dr("OutCount") = accReader("GrantedCounter")
                                                    End If
                                                End If
                                            End While
                                        End If
                                    End Using
                                End Using
                                ' The row is added only after both counts are settled. The order
                                ' follows the outer query: panel name, then door name.
                                doorsTable.Rows.Add(dr)
                            End While
                        End If
                    End Using
                End Using
            End Using

            Return doorsTable
        End Function

#End Region

#End Region

    End Class

#End Region

End Namespace
