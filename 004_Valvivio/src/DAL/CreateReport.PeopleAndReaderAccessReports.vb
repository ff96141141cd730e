' Builds and runs the SQL behind the people, credential, in/out and reader-access reports, and
' returns the rows as DataSets with named tables or as single DataTables. Each function checks
' DatabaseState.CanConnect first and returns Nothing when it is False. Where a function opens its
' own connection, a failed Open logs the exception and sets that flag to False, so later calls
' here return Nothing while it stays False. Queries are built as strings with filter fragments
' appended by branch. Site, principal, session, date and list values are bound as parameters, and
' the adapters use ReportTimeout.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Partial Friend Class CreateReport

    ''' <summary>
    ''' Returns a "People" table and a "Credentials" table for the given person IDs. Both run on one
    ''' connection, and each query loads the IDs into its own #PeopleIDs temp table. With noSite,
    ''' only people and credentials with no per-site settings row are kept. With an empty siteID,
    ''' rows are kept when their site is in the working sites recorded for principalID and
    ''' sessionID, or when they have no site row. Otherwise rows are kept only for siteID.
    ''' </summary>
    Friend Shared Function PeopleList1000(ByVal peopleIDs As List(Of Guid), ByVal noSite As Boolean, ByVal siteID As Guid, ByVal principalID As Guid, ByVal sessionID As Guid, ByVal printMiddleName As Boolean) As DataSet
        If Not DatabaseState.CanConnect Then
            Return Nothing
        End If
        Dim pplTable As DataTable
        Dim crTable As DataTable
        Dim ds As DataSet

        ' When noSite is set, the SiteID column in both queries is filled from the text of
        ' Guid.Empty rather than the joined site's ID. Those rows have no site to take it from.
        Dim sitesFilter As String = "[Site].ID"
        If noSite Then sitesFilter = Guid.Empty.ToString

        ' The CREATE and INSERT script is the prefix of both batches, and each batch drops the
        ' table at its end. This keeps the two commands independent on the shared connection. An
        ' empty peopleIDs list leaves the temp table empty, so the inner join returns no rows in
        ' either table.
        Dim pplIDs As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
        For Each pid In peopleIDs
            pplIDs += "INSERT INTO #PeopleIDs (ID) VALUES ('" & pid.ToString & "');"
        Next

        'build people query
        Dim peopleReportQuery As String = pplIDs 'create our temp table here
        ' The left joins to PersonSettingsBySite and Site give one row per site a person has
        ' settings for. A person with no settings row still gets one row, with NULL SiteName.
        peopleReportQuery &= String.Format("SELECT DISTINCT Person.Surname, Person.GivenName, {0} AS PersonName, Person.ID AS PersonID, PersonType.Name AS PersonType, " &
                "Person.IsActive, [Site].Name AS SiteName, {1} AS SiteID FROM Person " &
                "JOIN #PeopleIDs p ON Person.ID = p.ID " &
                "JOIN PersonType ON PersonType.ID = Person.PersonType_ID " &
                "LEFT OUTER JOIN PersonSettingsBySite ON Person.ID = PersonSettingsBySite.Person_ID " &
                "LEFT OUTER JOIN [Site] ON PersonSettingsBySite.Site_ID = [Site].ID ", GetPersonName(printMiddleName), sitesFilter)
        ' Exactly one of the three branches opens the WHERE clause. The credential query below
        ' relies on that, because its Deleted filter begins with AND.
        If noSite Then
            peopleReportQuery &= "WHERE PersonSettingsBySite.Person_ID IS NULL "
        ElseIf siteID.Equals(Guid.Empty) Then
            ' The "OR PersonSettingsBySite.Person_ID IS NULL" arm keeps people with no site
            ' settings at all. Without it, the working-site condition would drop them.
            peopleReportQuery &= "LEFT JOIN ValvivioPrincipalWorkingSites ON PersonSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID WHERE ((ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID) OR PersonSettingsBySite.Person_ID IS NULL) "
        Else
            peopleReportQuery &= "WHERE PersonSettingsBySite.Site_ID = @Site_ID "
        End If
        ' The order is by surname, then given name, then site name, so a person's site rows come
        ' out together.
        peopleReportQuery &= "ORDER BY Person.Surname, Person.GivenName, SiteName; DROP TABLE #PeopleIDs;"

        'build credentials query
        Dim credentialReportQuery As String = pplIDs
        ' PersonCredentials is an inner join, so people without credentials add nothing to this
        ' table. Each credential yields one row per site it has settings for.
        credentialReportQuery &= String.Format("SELECT DISTINCT Person.ID AS PersonID, [Credential].Number, [Credential].Type, " &
                "[Credential].IsActive, [Credential].Name, [Site].Name AS SiteName, {0} AS SiteID FROM Person " &
                "JOIN #PeopleIDs p ON Person.ID = p.ID " &
                "JOIN PersonCredentials ON Person.ID = PersonCredentials.Person_ID " &
                "JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID " &
                "LEFT OUTER JOIN CredentialSettingsBySite ON [Credential].ID = CredentialSettingsBySite.Credential_ID " &
                "LEFT OUTER JOIN [Site] ON CredentialSettingsBySite.Site_ID = [Site].ID ", sitesFilter)
        If noSite Then
            credentialReportQuery &= "WHERE CredentialSettingsBySite.Credential_ID IS NULL "
        ElseIf siteID.Equals(Guid.Empty) Then
            credentialReportQuery &= "LEFT JOIN ValvivioPrincipalWorkingSites ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID WHERE ((ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID) OR CredentialSettingsBySite.Credential_ID IS NULL) "
        Else
            credentialReportQuery &= "WHERE CredentialSettingsBySite.Site_ID = @Site_ID "
        End If
        ' Soft-deleted credentials are excluded, and a NULL Deleted counts as not deleted.
        credentialReportQuery &= "AND ([Credential].Deleted = 0 OR [Credential].Deleted IS NULL) ORDER BY [Credential].Number, SiteName; DROP TABLE #PeopleIDs;"

        ds = New DataSet()
        pplTable = New DataTable("People")
        crTable = New DataTable("Credentials")

        ' A failed Open returns Nothing before any table is filled. Callers therefore get either
        ' both tables or no DataSet at all.
        Using conn As DbConnection = GetNewConnection(True)
            Try
                conn.Open()
            Catch e As Exception
                ErrorManagement.LogError(e.ToString)
                DatabaseState.CanConnect = False
                Return Nothing
            End Try

            ' All three parameters are bound whichever filter branch was chosen. The noSite branch
            ' references none of them.
            Using cmd As DbCommand = GetNewCommand(peopleReportQuery, conn, 90)
                cmd.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, principalID))
                cmd.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, sessionID))
                cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                    da.Fill(pplTable)
                End Using
            End Using

            Using cmd As DbCommand = GetNewCommand(credentialReportQuery, conn, 90)
                cmd.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, principalID))
                cmd.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, sessionID))
                cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                    da.Fill(crTable)
                End Using
            End Using

        End Using

        ' Tables are added after the connection is disposed. Their order in ds.Tables is People
        ' first, then Credentials.
        ds.Tables.Add(pplTable)
        ds.Tables.Add(crTable)
        Return ds
    End Function

    ''' <summary>
    ''' Returns a "People" table of persons holding an active credential of Type 1 at siteID, and a
    ''' "Credentials" table of person IDs with credential numbers at that site. When allGroups is
    ''' False, groupIDs must not be Nothing. Its values narrow only the Credentials table.
    ''' </summary>
    Friend Shared Function PeopleList(ByVal siteID As Guid, ByVal inactives As Boolean, ByVal allGroups As Boolean, ByVal groupIDs As List(Of Guid), ByVal printMiddleName As Boolean) As DataSet

        If Not DatabaseState.CanConnect Then
            Return Nothing

        End If

        Dim groupsQuery As String = ""
        Dim activesQuery As String = ""
        ' The same fragment goes into both queries. The people query also appends
        ' "[Credential].IsActive = 1" unconditionally. So with inactives True, inactive people can
        ' appear in People, but only through active credentials.
        If Not inactives Then activesQuery = " AND Person.IsActive = 1 AND [Credential].IsActive = 1 "

        If Not allGroups Then
            ' GetQueryStringFromArray's output is placed directly inside the IN list. The
            ' groupsQuery fragment is appended only to the credential query.
            Dim groupQString As String = GetQueryStringFromArray(groupIDs.ToArray)

            groupsQuery = " AND csg.Group_ID IN (" & groupQString & ") "
        End If

        Dim pplTable As DataTable
        Dim crTable As DataTable
        Dim ds As DataSet


        'build people query
        Dim peopleReportQuery As String =
            String.Format("SELECT DISTINCT Person.ID, Person.Surname, Person.MiddleName, Person.GivenName, {0} AS PersonName, " &
                "[PersonType].Name AS PersonType, Person.IsActive FROM Person " &
                "INNER JOIN PersonType ON PersonType.ID = Person.PersonType_ID " &
                "INNER JOIN PersonCredentials ON Person.ID = PersonCredentials.Person_ID " &
                "INNER JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID " &
                "INNER JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = [Credential].ID " &
                "LEFT OUTER JOIN (SELECT [Group].*, CredentialSiteGroups.Site_ID, CredentialSiteGroups.Credential_ID FROM [Group] INNER JOIN CredentialSiteGroups ON CredentialSiteGroups.Group_ID = [Group].ID)GROUPS ON GROUPS.Credential_ID = [Credential].ID WHERE (CredentialSettingsBySite.Site_ID = @Site_ID " &
                "AND GROUPS.Site_ID = @Site_ID)", GetPersonName(printMiddleName))

        ' The WHERE condition on GROUPS.Site_ID discards rows where the left join found no group.
        ' In effect, only credentials assigned to some group at this site make a person appear.
        peopleReportQuery &= activesQuery

        ' This restricts results to credentials whose Type column equals 1, whatever the inactives
        ' flag is.
        peopleReportQuery &= " AND [Credential].IsActive = 1 AND [credential].Type = 1 "
        peopleReportQuery &= "order by Person.Surname, Person.GivenName"

        'build credentials query
        Dim credentialReportQuery As String =
            String.Format("SELECT DISTINCT Person.ID, [Credential].Number FROM Person " &
                          "INNER JOIN PersonCredentials ON Person.ID = PersonCredentials.Person_ID " &
                          "INNER JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID " &
                          "INNER JOIN CredentialSiteGroups csg ON csg.Credential_ID = [Credential].ID WHERE csg.Site_ID = @Site_ID")

        ' When inactives is True and allGroups is True, the credential query keeps every
        ' credential with a group row at the site, active or not.
        credentialReportQuery &= activesQuery & groupsQuery


        ds = New DataSet()
        pplTable = New DataTable("People")
        crTable = New DataTable("Credentials")


        ' Unlike PeopleList1000 and ReaderAccess, this function calls GetNewConnection with no
        ' argument.
        Using conn As DbConnection = GetNewConnection()
            Try
                conn.Open()
            Catch e As Exception
                ErrorManagement.LogError(e.ToString)
                DatabaseState.CanConnect = False
                Return Nothing
            End Try
            ' Only @Site_ID is referenced by either query. The group IDs are already inside the
            ' SQL text.
            Using cmd As DbCommand = GetNewCommand(peopleReportQuery, conn, 900)
                cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                    da.Fill(pplTable)
                End Using
            End Using
            Using cmd As DbCommand = GetNewCommand(credentialReportQuery, conn, 900)
                cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                    da.Fill(crTable)
                End Using
            End Using
        End Using

        ds.Tables.Add(pplTable)
        ds.Tables.Add(crTable)
        Return ds
    End Function

    ''' <summary>
    ''' Returns one table of people with credentials at any of siteIDs, plus their PersonLastSeen
    ''' rows between startDate and endDate at those sites. Each row also carries reader direction,
    ''' door name and site name. An empty peopleIDs list means all people. The direction value
    ''' selects the filter: 0 keeps all rows, 1 keeps Reader.Direction 0, 2 keeps Reader.Direction
    ''' 1, and 3 keeps a NULL direction. Any other value adds no filter, the same as 0.
    ''' </summary>
    Friend Shared Function PeopleInOut(ByVal siteIDs As List(Of Guid), ByVal peopleIDs As List(Of Guid), ByVal startDate As Date, ByVal endDate As Date, ByVal printMiddleName As Boolean, ByVal direction As Integer) As DataTable
        If Not DatabaseState.CanConnect Then
            Return Nothing
        End If

        Dim directionQueryStr As String = String.Empty
        Select Case direction
            Case 0
                'then we want all credentials
                Exit Select
            Case 1
                directionQueryStr = "AND Reader.Direction = 0"
                Exit Select
            Case 2
                directionQueryStr = "AND Reader.Direction = 1"
                Exit Select
            Case 3
                directionQueryStr = "AND Reader.Direction IS NULL"
                Exit Select
        End Select

        ' Each string from bcp is written into the IN list and also used as the name of the
        ' parameter at the same index (see the loop after the query). The two arrays must stay in
        ' the same order as siteIDs.
        Dim siteID() As String = siteIDs.Select(AddressOf bcp).ToArray
        Dim siteQStr As String = String.Join(",", siteID)
        ' The strings from bcq are paired with peopleIDs by index in the same way as the site
        ' placeholders.
        Dim peoplequerystring As String() = peopleIDs.Select(AddressOf bcq).ToArray
        Dim peopleQStr As String = String.Join(",", peoplequerystring)

        Dim dt As New DataTable
        Using conn As DbConnection = GetNewConnection()
            Try
                conn.Open()
            Catch e As Exception
                ErrorManagement.LogError(e.ToString)
                DatabaseState.CanConnect = False
                Return Nothing
            End Try
            ' The command is created with only a timeout here. Its CommandText and Connection are
            ' assigned just before the fill.
            Using cmd As DbCommand = GetNewCommand(90)
                ' PersonLastSeen is left-joined from a subquery already filtered by date range and
                ' site. A person with no sighting in range still appears, with NULL LastSeen,
                ' Direction and DoorName. DoorName comes from Door through DoorReaders when the
                ' reader ID exists in Reader, and otherwise from EPlexDoor with the same ID. With
                ' direction 3, the IS NULL test keeps both unseen people and sightings whose
                ' reader is not in Reader.
                Dim queryString As String = String.Format("SELECT DISTINCT Person.ID AS PersonID, Person.Surname, Person.MiddleName, " &
                                                          "Person.GivenName, {0} AS PersonName, Person.IsActive, " &
                                                          "PersonLastSeen.LastSeen, Reader.Direction, (    " &
                                                          "CASE WHEN EXISTS (       SELECT * FROM Reader WHERE ID = PersonLastSeen.Reader_ID)    " &
                                                          "THEN        (SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID     " &
                                                          "    INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID     " &
                                                          "    WHERE Reader.ID = PersonLastSeen.Reader_ID)    " &
                                                          "ELSE (SELECT Name FROM EPlexDoor WHERE ID = PersonLastSeen.Reader_ID)  " &
                                                          "END) AS DoorName, " &
                                                          "(SELECT [Site].Name FROM [Site] WHERE Site.ID = PersonLastSeen.Site_ID) AS SiteName FROM PersonCredentials " &
                                                          "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                                                          "INNER JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = PersonCredentials.Credential_ID " &
                                                          "LEFT OUTER JOIN (SELECT PersonLastSeen.* FROM PersonLastSeen " &
                                                          "    WHERE PersonLastSeen.LastSeen BETWEEN @StartDate AND @EndDate AND " &
                                                          "PersonLastSeen.Site_ID IN ({1}))       " &
                                                          "PersonLastSeen ON PersonLastSeen.Person_ID = Person.ID " &
                                                          "LEFT OUTER JOIN Reader ON Reader.ID = PersonLastSeen.Reader_ID " &
                                                          "WHERE Person.Deleted = 0 AND CredentialSettingsBySite.Site_ID IN ({1}) {2} ",
                                                          GetPersonName(printMiddleName), siteQStr, directionQueryStr)
                ' Person parameters are bound only when their placeholders are in the SQL.
                If peopleIDs.Count > 0 Then
                    queryString &= String.Format("AND Person.ID IN ({0}) ", peopleQStr)
                    For index = 0 To peoplequerystring.Length - 1
                        cmd.Parameters.Add(CreateParameterCheckValue(peoplequerystring(index), DbDataType.UniqueIdentifier, peopleIDs(index)))
                    Next
                End If

                queryString &= "ORDER BY Person.Surname, Person.GivenName, Person.MiddleName"
                For index = 0 To siteID.Length - 1
                    cmd.Parameters.Add(CreateParameterCheckValue(siteID(index), DbDataType.UniqueIdentifier, siteIDs(index)))
                Next
                ' Both bounds pass through Utils.ConvertDateToUTCDate before binding. BETWEEN
                ' includes both ends, so a sighting exactly at endDate is reported.
                cmd.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                cmd.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))
                cmd.CommandText = queryString
                cmd.Connection = conn
                Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns active, non-deleted people with credentials at any of siteIDs, joined to their
    ''' PersonLastSeen rows since lookBackTime at those sites. The optional fields of psc narrow the
    ''' results further. There is no explicit Open or catch here; the command is run through
    ''' cmd.FillTable. The first column, Person.ID, becomes the table's primary key.
    ''' </summary>
    Friend Shared Function PeopleInOutStatus(siteIDs As List(Of Guid), lookBackTime As Date, psc As PersonSearchCriteria) As DataTable
        If Not DatabaseState.CanConnect Then
            Return Nothing
        End If

        Dim dt As New DataTable

        Dim siteID() As String = siteIDs.Select(AddressOf bcr).ToArray
        Dim siteQStr As String = String.Join(",", siteID)
        Using cmd As DbCommand = GetNewCommand(ReportTimeout)
            Dim queryString As String = "SELECT DISTINCT Person.ID, Person.Surname, Person.MiddleName, Person.GivenName, Person.IsActive, " &
                                        "PersonLastSeen.LastSeen, "
            'for IF code
            If ApplicationSettings.AppSettings.EPlexVisible Then
                ' When EPlexVisible is set, ReaderName falls back to EPlexDoor for reader IDs not
                ' found in Reader. Otherwise those rows get a NULL ReaderName.
                queryString &= "(CASE WHEN EXISTS (       SELECT * FROM Reader WHERE ID = PersonLastSeen.Reader_ID)    " &
                    "THEN        (SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID     " &
                    "    INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID     " &
                    "    WHERE Reader.ID = PersonLastSeen.Reader_ID)    " &
                    "ELSE (SELECT Name FROM EPlexDoor WHERE ID = PersonLastSeen.Reader_ID)  " &
                    "END) AS ReaderName, "
            Else
                queryString &= "(SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID" &
                    "     INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID  " &
                    "   WHERE Reader.ID = PersonLastSeen.Reader_ID) AS ReaderName, "
            End If

            ' Direction is read with a correlated subquery rather than a join. As a result, a
            ' missing reader yields NULL without affecting which rows are returned.
            queryString &= String.Format("(SELECT Reader.Direction FROM Reader WHERE Reader.ID = PersonLastSeen.Reader_ID) AS Direction, " &
                                          "(SELECT [Site].Name FROM [Site] WHERE Site.ID = PersonLastSeen.Site_ID) AS SiteName FROM PersonCredentials " &
                                          "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                                          "INNER JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = PersonCredentials.Credential_ID " &
                                          "LEFT OUTER JOIN (SELECT PersonLastSeen.* FROM PersonLastSeen " &
                                          "    WHERE PersonLastSeen.LastSeen >= @LookBackDate AND PersonLastSeen.Site_ID IN ({0}))       " &
                                          "PersonLastSeen ON PersonLastSeen.Person_ID = Person.ID ",
                                          siteQStr)

            ' The WHERE text is kept apart from queryString so that the group and optional-field
            ' criteria can still append JOINs to queryString. The two are concatenated at the end,
            ' so every JOIN comes before WHERE.
            Dim whereClause As String = String.Format("WHERE Person.Deleted = 0 AND Person.IsActive = 1 AND CredentialSettingsBySite.Site_ID IN ({0}) ",
                                                      siteQStr)

            ' The site placeholders occur twice in the SQL, in the subquery and in the WHERE
            ' clause, but each parameter is bound once by name.
            For index = 0 To siteID.Length - 1
                cmd.Parameters.Add(CreateParameterCheckValue(siteID(index), DbDataType.UniqueIdentifier, siteIDs(index)))
            Next

            ' PersonType filters by its ID only when a type object was supplied.
            If psc.PersonType IsNot Nothing Then
                whereClause &= "AND Person.PersonType_ID = @PersonType_ID "
                cmd.Parameters.Add(CreateParameterWithValue("@PersonType_ID", DbDataType.UniqueIdentifier, psc.PersonType.ID))
            End If
            ' The search text is lower-cased, wrapped in % and bound with size 52. It matches any
            ' single name part, "Given Surname", or "Given Middle Surname" when MiddleName is not
            ' NULL. For example, "ann smi" matches GivenName "Ann" with Surname "Smith" through
            ' the concatenation "Ann Smith".
            If Not String.IsNullOrWhiteSpace(psc.Name) Then
                whereClause &= "AND (Person.GivenName LIKE @PName OR Person.MiddleName LIKE @PName OR Person.Surname LIKE @PName OR (GivenName + ' ' + Surname) LIKE @PName OR " &
                               "(NOT(MiddleName IS NULL) AND (GivenName + ' ' + MiddleName + ' ' + Surname) LIKE @PName)) "
                cmd.Parameters.Add(CreateParameterWithValue("@PName", DbDataType.NVarChar, 52, "%" & psc.Name.ToLower & "%"))
            End If

            ' These are inner joins, so people with no group whose name matches are dropped.
            ' DISTINCT collapses several matching groups into one row. The group join is not
            ' restricted to the requested sites.
            If Not String.IsNullOrWhiteSpace(psc.GroupName) Then
                queryString &= "JOIN CredentialSiteGroups ON PersonCredentials.Credential_ID = CredentialSiteGroups.Credential_ID JOIN [Group] ON CredentialSiteGroups.Group_ID = [Group].ID "
                whereClause &= "AND [Group].Name LIKE @GName "
                cmd.Parameters.Add(CreateParameterWithValue("@GName", DbDataType.NVarChar, 52, "%" & psc.GroupName.ToLower & "%"))
            End If
            ' The optional-field text is wrapped in % but, unlike the name and group text, is not
            ' lower-cased.
            If Not String.IsNullOrWhiteSpace(psc.OptionalField) Then
                queryString &= "JOIN PersonOptionalFields ON Person.ID = PersonOptionalFields.Person_ID "
                whereClause &= "AND PersonOptionalFields.Value LIKE @OptionalFieldValue "
                cmd.Parameters.Add(CreateParameterWithValue("@OptionalFieldValue", DbDataType.NVarChar, 52, "%" & psc.OptionalField & "%"))
            End If


            ' @LookBackDate is bound last. Parameters are matched by name, so their order does not
            ' matter.
            cmd.Parameters.Add(CreateParameterWithValue("@LookBackDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(lookBackTime)))
            cmd.CommandText = String.Format("{0}{1}", queryString, whereClause)
            cmd.FillTable(dt)
        End Using

        ' Column 0 is Person.ID because of the SELECT order, so the key identifies rows by person.
        If dt.Columns.Count > 0 Then
            If dt.PrimaryKey IsNot Nothing OrElse dt.PrimaryKey.Length = 0 Then dt.PrimaryKey = {dt.Columns.Item(0)}
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Returns a DataSet for siteID. It always holds "CYVORIALs", with one row per
    ''' DoorGroupAccessLevel entry for active groups. It adds "Schedules" when includeSchedule is
    ''' set and "People" when includePeople is set. The People rows carry Group_ID, which links them
    ''' to the same column in CYVORIALs.
    ''' </summary>
    Friend Shared Function ReaderAccess(ByVal siteID As Guid, ByVal readerIDs As List(Of Guid), ByVal allReadersSelected As Boolean, ByVal includeSchedule As Boolean, ByVal includePeople As Boolean, ByVal sortBySurname As Boolean, ByVal includeActiveGroups As Boolean, ByVal printMiddleName As Boolean) As DataSet
        If Not DatabaseState.CanConnect Then
            Return Nothing
        End If

        Dim queryString As String

        'WAIRWARD SELECT PARAMETERS
        Dim qrStrings() As String = readerIDs.Select(AddressOf bct).ToArray
        Dim qrStr As String = String.Join(",", qrStrings)


        'DGALS (same for both readers and accessLevels)
        queryString = "SELECT DGAL.Group_ID, DGAL.TimeZone_ID, Reader.Direction, [Site].Name AS SiteName, " &
                      "Panel.Name AS Panel, [Group].Name AS GroupName, " &
                      "TimeZone.Name AS TimeZone, " &
                      "Format(Reader.Number,'#00')+'  '+(SELECT Door.Name FROM Door INNER JOIN DoorReaders " &
                      "ON DoorReaders.Door_ID = Door.ID INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID " &
                      "WHERE Reader.ID = DGAL.Reader_ID) AS Reader " &
                      "FROM DoorGroupAccessLevel DGAL INNER JOIN [Site] on [Site].ID = DGAL.Site_ID " &
                      "INNER JOIN Reader ON Reader.ID = DGAL.Reader_ID " &
                      "INNER JOIN Panel ON Panel.ID =  Reader.Panel_ID " &
                      "INNER JOIN [Group] on [Group].ID = Group_ID " &
                      "INNER JOIN TimeZone ON TimeZone.ID = DGAL.TimeZone_ID " &
                      "WHERE DGAL.Site_ID = @Site_ID AND [Group].Active = 1 "
        ' When includeActiveGroups is False, entries whose time zone is TimeZone.NATimeZoneID are
        ' left out. @TimeZone_ID is bound either way.
        If Not includeActiveGroups Then
            queryString &= "AND DGAL.TimeZone_ID <> @TimeZone_ID "
        End If
        ' The reader filter applies only when a subset is chosen. With all readers selected, the
        ' per-reader parameters are still bound but not referenced.
        If Not allReadersSelected Then
            queryString &= String.Format("AND Reader_ID IN ({0})", qrStr)
        End If

        ' Rows are grouped by panel, then reader number, then group name. The Reader column shows
        ' the number in two-digit form ahead of the door name.
        queryString &= "ORDER BY Panel.Name, Reader.Number, [Group].Name"

        Dim ds As New DataSet()

        Using conn As DbConnection = GetNewConnection(True)
            Try
                conn.Open()
            Catch e As Exception
                ErrorManagement.LogError(e.ToString)
                DatabaseState.CanConnect = False
                Return Nothing
            End Try

            Using cmd1 As DbCommand = GetNewCommand(queryString, conn, 90)
                For index = 0 To qrStrings.Length - 1
                    cmd1.Parameters.Add(CreateParameterCheckValue(qrStrings(index), DbDataType.UniqueIdentifier, readerIDs(index)))
                Next
                cmd1.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))

                cmd1.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))

                Using da As DbDataAdapter = GetNewDataAdapter(cmd1, ReportTimeout)
                    ' The first table is filled under the name "CYVORIALs", and the other tables
                    ' use their own names in the same DataSet.
                    da.Fill(ds, "CYVORIALs")
                End Using
            End Using


            If includeSchedule Then
                ' This selects every Schedule row whose time zone is linked to the site through
                ' SiteTimeZones, without filtering on the readers chosen.
                queryString = "SELECT Schedule.* FROM Schedule INNER JOIN SiteTimeZones ON " &
                              "SiteTimeZones.TimeZone_ID = Schedule.TimeZone_ID WHERE SiteTimeZones.Site_ID = @Site_ID"

                Using cmd3 As DbCommand = GetNewCommand(queryString, conn, 90)
                    cmd3.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd3, ReportTimeout)
                        da.Fill(ds, "Schedules")
                    End Using
                End Using
            End If

            If includePeople Then

                ' Each row is one person, credential and group at the site, for active people with
                ' active credentials. A person in several groups appears once per group.
                queryString = String.Format("SELECT {0} AS PersonName, [Credential].Number, " &
                                            "csg.Group_ID " &
                                            "FROM [Credential] INNER JOIN CredentialSiteGroups csg ON " &
                                            "csg.Credential_ID = [Credential].ID INNER JOIN PersonCredentials ON " &
                                            "PersonCredentials.Credential_ID = [Credential].ID INNER JOIN Person ON " &
                                            "Person.ID = PersonCredentials.Person_ID " &
                                            "WHERE csg.Site_ID = @Site_ID AND " &
                                            "Person.IsActive = 1 AND [Credential].IsActive = 1 ",
                                            GetPersonName(printMiddleName))
                ' sortBySurname chooses whether rows are ordered by name or by credential number.
                ' The other key breaks ties.
                If sortBySurname Then
                    queryString &= "ORDER BY Person.Surname, Person.GivenName, Credential.Number"
                Else
                    queryString &= "ORDER BY Credential.Number, Person.Surname, Person.GivenName"
                End If

                Using cmd4 As DbCommand = GetNewCommand(queryString, conn, 90)
                    cmd4.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd4, ReportTimeout)
                        da.Fill(ds, "People")
                    End Using
                End Using

            End If
        End Using

        ' Tables for options that were not requested are simply absent from ds rather than empty.
        Return ds
    End Function

End Class
End Namespace
