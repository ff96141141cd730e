' Gathers person, credential, optional-field and visit data for a chosen set of people into
' ADO.NET tables for reports, and lists people matched by site, visit status and arrival dates.
' Each query passes its ID list in the same way: a SQL batch creates a temp table, inserts one row
' per GUID, runs the select joined against that table, and drops it before the batch ends.
' VisitorInformation runs several such batches in order on one open connection and fills named
' tables in a single DataSet. It then feeds the visit IDs it has read into follow-up queries that
' list everyone on those visits. VisitorList and GetVisitors each run one batch, and GetVisitors
' also turns its rows into Person objects.
Imports System.Data.Common

Namespace DAL
Partial Class CreateReport

    ''' <summary>
    ''' Returns a DataSet whose "Person" table is always filled. "Credentials", "OptionalFields",
    ''' "Visits", "VisitPeople", "History" and "HistoryPeople" are added only when their flags, role
    ''' checks and row counts allow, so callers must check that a table exists before reading it.
    ''' Returns Nothing if the database cannot be reached or the connection will not open.
    ''' </summary>
    Friend Shared Function VisitorInformation(ByVal peopleIDs As List(Of Guid), ByVal includeCredentials As Boolean, ByVal includeOptionalFields As Boolean, ByVal includeVisits As Boolean, ByVal includeHistory As Boolean, ByVal includePictures As Boolean, ByVal printMiddleName As Boolean) As DataSet

        ' A quick check that avoids building SQL or opening a connection when the database is
        ' already known to be unreachable.
        If Not DbExtensions.DatabaseState.CanConnect Then Return Nothing

        ' The same name expression is formatted into the Person query and into both visit-people
        ' queries, so the middle-name choice applies the same way in every table.
        Dim sPersonName As String = GetPersonName(printMiddleName)
        ' TryCast gives Nothing for any other principal type. The credential and optional-field
        ' sections call IsInRole on it, so they need a ValvivioPrincipal whenever their flags are
        ' set.
        Dim kp As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' The opening create-and-insert part of the first batch is built before the connection
        ' exists, and the Person select is appended to it later.
        Dim sql As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
        Dim id As Guid
        For Each id In peopleIDs
            sql &= "INSERT INTO #PeopleIDs (ID) VALUES ('" & id.ToString & "');"
        Next id

        ' All sections fill this one DataSet, each under its own table name, and it is returned
        ' even when only the Person section ran.
        Dim ds As New DataSet

        Using conn As DbConnection = Common.GetNewConnection(True)
            If Not Common.OpenConnection(conn) Then Return Nothing

            'PERSON
            sql &= String.Format("SELECT {0} AS PersonName, Person.ID AS PersonID, PersonType.Name AS PersonType, Person.IsActive, Person.Accessibility ", sPersonName)
            ' With pictures, two LEFT JOINs bring in only the image marked as default. People with
            ' no default image still get a row, with Contents set to NULL.
            If includePictures Then
                sql &= ", ValvivioImage.Contents FROM Person JOIN #PeopleIDs p ON Person.ID = p.ID JOIN PersonType ON PersonType.ID = Person.PersonType_ID LEFT JOIN ImageLookup ON Person.ID = ImageLookup.ObjectID AND ImageLookup.[Default] = 1 LEFT JOIN ValvivioImage ON ValvivioImage.ID = ImageLookup.ValvivioImage_ID; "
            Else
                sql &= "FROM Person JOIN #PeopleIDs p ON Person.ID = p.ID JOIN PersonType ON PersonType.ID = Person.PersonType_ID; "
            End If
            ' Every batch drops its temp table at the end, so each later section has to create and
            ' fill #PeopleIDs again before its own select.
            sql &= "DROP TABLE #PeopleIDs;"

            Using cmd As DbCommand = Common.GetNewCommand(sql, conn, 90), adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                adp.Fill(ds, "Person")
            End Using

            'CREDENTIALS
            If includeCredentials AndAlso kp.IsInRole("View-Credentials") Then
                ' The previous batch dropped #PeopleIDs, so the table is rebuilt from the same
                ' peopleIDs list.
                sql = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
                For Each id In peopleIDs
                    sql &= "INSERT INTO #PeopleIDs (ID) VALUES ('" & id.ToString & "');"
                Next id
                ' Credentials flagged as deleted are left out. PersonID is kept on each row so the
                ' report can match credentials back to rows in the Person table.
                sql &= "SELECT Credential.ID AS CredentialID, Credential.Number AS CredentialNumber, Credential.Type AS CredentialType, Credential.Name AS CredentialName, Person.ID AS PersonID FROM Person JOIN #PeopleIDs p ON Person.ID = p.ID JOIN PersonCredentials ON Person.ID = PersonCredentials.Person_ID INNER JOIN Credential ON PersonCredentials.Credential_ID = Credential.ID WHERE Credential.Deleted = 0 ORDER BY Credential.Number; DROP TABLE #PeopleIDs;"

                Using cmd As DbCommand = Common.GetNewCommand(sql, conn, 90), adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                    adp.Fill(ds, "Credentials")
                End Using
            End If

            'OPTIONAL FIELDS
            If includeOptionalFields AndAlso kp.IsInRole("View-OptionalFieldValues") Then
                sql = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
                For Each id In peopleIDs
                    sql &= "INSERT INTO #PeopleIDs (ID) VALUES ('" & id.ToString & "');"
                Next id
                ' The UNION joins site-specific values, labelled with their site name, to values
                ' with no site, which get a NULL SiteName. UNION also merges rows that are exactly
                ' the same in both halves.
                sql &= "SELECT OptionalField.Name, PersonOptionalFields.Value, PersonOptionalFields.Person_ID AS PersonID, [Site].Name AS SiteName FROM PersonOptionalFields JOIN #PeopleIDs p ON PersonOptionalFields.Person_ID = p.ID JOIN OptionalField ON OptionalField.ID = PersonOptionalFields.OptionalField_ID JOIN [Site] ON [Site].ID = PersonOptionalFields.Site_ID " & _
                       "UNION SELECT OptionalField.Name, PersonOptionalFields.Value, PersonOptionalFields.Person_ID AS PersonID, NULL AS SiteName FROM PersonOptionalFields JOIN #PeopleIDs p ON PersonOptionalFields.Person_ID = p.ID INNER JOIN OptionalField ON OptionalField.ID = PersonOptionalFields.OptionalField_ID WHERE PersonOptionalFields.Site_ID IS NULL " & _
                       "ORDER BY SiteName, OptionalField.Name; DROP TABLE #PeopleIDs;"

                Using cmd As DbCommand = Common.GetNewCommand(sql, conn, 90), adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                    adp.Fill(ds, "OptionalFields")
                End Using
            End If

            'VISITS BY STATUS
            If includeVisits Then
                sql = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
                For Each id In peopleIDs
                    sql &= "INSERT INTO #PeopleIDs (ID) VALUES ('" & id.ToString & "');"
                Next id
                ' The Visits section keeps Status values below 3 and the History section keeps
                ' values above 2, so the two sections split visits at that value without overlap.
                ' A visit appears once for each selected person on it.
                sql &= "SELECT PeopleByVisit.Person_ID AS PersonID, Visit.*, Visit.ID AS VisitID FROM Visit JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID JOIN #PeopleIDs p ON PeopleByVisit.Person_ID = p.ID WHERE Visit.Status < 3 ORDER BY PeopleByVisit.Person_ID, Visit.Arrival Desc; DROP TABLE #PeopleIDs;"

                Using cmd As DbCommand = Common.GetNewCommand(sql, conn, 90), adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                    adp.Fill(ds, "Visits")
                End Using

                'visit people
                Dim table As IEnumerable(Of DataRow) = ds.Tables("Visits").AsEnumerable
                sql = "CREATE TABLE #VisitIDs (ID uniqueidentifier NOT NULL);"
                Dim dr As DataRow
                ' The HashSet stops duplicate inserts. If two selected people share a visit, that
                ' visit comes back in two Visits rows, and inserting its ID twice would make every
                ' person on it appear twice in VisitPeople.
                Dim seenVisits As New HashSet(Of Guid)
                For Each dr In table.ToArray
                    Dim id2 As Guid = CType(dr("VisitID"), Guid)
                    If seenVisits.Add(id2) Then sql &= "INSERT INTO #VisitIDs (ID) VALUES ('" & id2.ToString & "');"
                Next dr
                ' With no visit rows the batch is never run, so the VisitPeople table is not added
                ' and the #VisitIDs table is never created.
                If table.ToArray.Count > 0 Then
                    ' Lists every person on each found visit, including people who were not in
                    ' peopleIDs. Rows are grouped by visit and sorted by surname, then given name.
                    sql &= String.Format("SELECT {0} AS PersonName, Person.ID AS PersonID, PeopleByVisit.Visit_ID AS VisitID, PersonType.Name AS PersonType FROM PeopleByVisit JOIN #VisitIDs v ON PeopleByVisit.Visit_ID = v.ID JOIN Person ON Person.ID = PeopleByVisit.Person_ID JOIN PersonType ON PersonType.ID = Person.PersonType_ID ORDER BY PeopleByVisit.Visit_ID, Person.Surname, Person.GivenName; DROP TABLE #VisitIDs;", sPersonName)

                    Using cmd As DbCommand = Common.GetNewCommand(sql, conn, 90), adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                        adp.Fill(ds, "VisitPeople")
                    End Using

                End If
            End If

            'DEPARTED BY STATUS
            If includeHistory Then
                sql = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
                For Each id In peopleIDs
                    sql &= "INSERT INTO #PeopleIDs (ID) VALUES ('" & id.ToString & "');"
                Next id
                ' The same steps as the Visits section, but restricted to Status above 2. The
                ' results go into "History" and "HistoryPeople".
                sql &= "SELECT PeopleByVisit.Person_ID AS PersonID, Visit.*, Visit.ID AS VisitID FROM Visit JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID JOIN #PeopleIDs p ON PeopleByVisit.Person_ID = p.ID WHERE Visit.Status > 2 ORDER BY PeopleByVisit.Person_ID, Visit.Arrival Desc; DROP TABLE #PeopleIDs;"

                Using cmd As DbCommand = Common.GetNewCommand(sql, conn, 90), adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                    adp.Fill(ds, "History")
                End Using

                'visit people
                Dim table As IEnumerable(Of DataRow) = ds.Tables("History").AsEnumerable
                sql = "CREATE TABLE #VisitIDs (ID uniqueidentifier NOT NULL);"
                Dim dr As DataRow
                Dim seenVisits As New HashSet(Of Guid)
                For Each dr In table.ToArray
                    Dim id2 As Guid = CType(dr("VisitID"), Guid)
                    ' Removes duplicates in the same way as the Visits section, for visits shared
                    ' by several selected people.
                    If seenVisits.Add(id2) Then sql &= "INSERT INTO #VisitIDs (ID) VALUES ('" & id2.ToString & "');"
                Next dr
                ' If there are no history rows, the HistoryPeople query is skipped and that table
                ' is missing from the DataSet.
                If table.ToArray.Count > 0 Then
                    sql &= String.Format("SELECT {0} AS PersonName, Person.ID AS PersonID, PeopleByVisit.Visit_ID AS VisitID, PersonType.Name AS PersonType FROM PeopleByVisit JOIN #VisitIDs v ON PeopleByVisit.Visit_ID = v.ID JOIN Person ON Person.ID = PeopleByVisit.Person_ID JOIN PersonType ON PersonType.ID = Person.PersonType_ID ORDER BY PeopleByVisit.Visit_ID, Person.Surname, Person.GivenName; DROP TABLE #VisitIDs;", sPersonName)

                    Using cmd As DbCommand = Common.GetNewCommand(sql, conn, 90), adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                        adp.Fill(ds, "HistoryPeople")
                    End Using
                End If
            End If

        End Using

        Return ds

    End Function

    ''' <summary>
    ''' Returns one flat table for a list view, with one row for each pairing of a person and a
    ''' non-deleted credential. Returns Nothing when the database is unreachable or the connection
    ''' fails to open.
    ''' </summary>
    Friend Shared Function VisitorList(ByVal peopleIDs As List(Of Guid), ByVal printMiddleName As Boolean) As DataTable

        If Not DbExtensions.DatabaseState.CanConnect Then Return Nothing

        Dim sql As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
        Dim id As Guid
        For Each id In peopleIDs
            sql &= "INSERT INTO #PeopleIDs (ID) VALUES ('" & id.ToString & "');"
        Next id
        ' The LEFT OUTER JOINs keep people who have no credential. Their Deleted value is NULL,
        ' which the OR in the WHERE clause accepts, so they appear once with empty credential
        ' columns.
        sql &= String.Format("SELECT {0} AS PersonName, PersonType.Name AS PersonType, Person.IsActive, [Credential].Number AS CredentialNumber, [Credential].IsActive AS CredentialActive FROM Person JOIN #PeopleIDs p ON Person.ID = p.ID JOIN PersonType ON PersonType.ID = Person.PersonType_ID LEFT OUTER JOIN PersonCredentials ON Person.ID = PersonCredentials.Person_ID LEFT OUTER JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID WHERE ([Credential].Deleted = 0 OR [Credential].Deleted IS NULL) ORDER BY Person.Surname, Person.GivenName, CredentialNumber; DROP TABLE #PeopleIDs;", GetPersonName(printMiddleName))
        Dim dt As New DataTable

        Using conn As DbConnection = Common.GetNewConnection
            If Not Common.OpenConnection(conn) Then Return Nothing

            Using cmd As DbCommand = Common.GetNewCommand(sql, conn, 90), adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                adp.Fill(dt)
            End Using

        End Using

        Return dt

    End Function

    ''' <summary>
    ''' Finds non-deleted people who have visits, filtered by site, by an optional status and by an
    ''' optional arrival window. When noSite is set, people with no site settings are added as well.
    ''' </summary>
    Friend Shared Function GetVisitors(ByVal siteIDs As List(Of Guid), ByVal noSite As Boolean, ByVal visitStatus As Enums.VisitStatus, ByVal useDates As Boolean, ByVal startDate As Date, ByVal endDate As Date) As List(Of Valvivio.Person)

        If Not DbExtensions.DatabaseState.CanConnect Then Return Nothing

        Dim dt As New DataTable
        Dim sql As String = "CREATE TABLE #SiteIDs (ID uniqueidentifier NOT NULL);"
        Dim id As Guid
        For Each id In siteIDs
            sql &= "INSERT INTO #SiteIDs (ID) VALUES ('" & id.ToString & "');"
        Next id

        ' The inner JOIN to #SiteIDs after the LEFT JOIN means a person must have a settings row
        ' for one of the given sites. DISTINCT collapses the extra rows produced by the visit
        ' joins.
        sql &= "SELECT DISTINCT Person.* FROM Person LEFT JOIN PersonSettingsBySite ON Person.ID = PersonSettingsBySite.Person_ID JOIN #SiteIDs s ON PersonSettingsBySite.Site_ID = s.ID LEFT JOIN PeopleByVisit ON Person.ID = PeopleByVisit.Person_ID LEFT JOIN Visit ON PeopleByVisit.Visit_ID = Visit.ID WHERE Person.Deleted = 0 "
        ' This half picks people with no PersonSettingsBySite row at all. It is appended only when
        ' noSite is set, so the filters below are added to both halves while they are still
        ' separate strings.
        Dim sqlNoSite As String = "UNION SELECT DISTINCT Person.* FROM Person LEFT JOIN PersonSettingsBySite ON Person.ID = PersonSettingsBySite.Person_ID LEFT JOIN PeopleByVisit ON Person.ID = PeopleByVisit.Person_ID LEFT JOIN Visit ON PeopleByVisit.Visit_ID = Visit.ID WHERE Person.Deleted = 0 AND PersonSettingsBySite.Person_ID IS NULL "

        Using conn As DbConnection = Common.GetNewConnection
            ' Gives an empty list here, unlike the Nothing returned when the database cannot be
            ' reached.
            If Not Common.OpenConnection(conn) Then Return New List(Of Valvivio.Person)

            Using cmd As DbCommand = Common.GetNewCommand(90)
                If useDates Then
                    ' Both ends of the window are inclusive, and both are converted to UTC before
                    ' being bound. One set of parameters serves both halves of the UNION.
                    sql &= "AND Visit.Arrival >= @StartDate AND Visit.Arrival <= @EndDate "
                    sqlNoSite &= "AND Visit.Arrival >= @StartDate AND Visit.Arrival <= @EndDate "
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@StartDate", Enums.DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@EndDate", Enums.DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))
                Else
                    ' Without a date window, at least one visit with an arrival time is still
                    ' required. People who have never visited are therefore never returned.
                    sql &= "AND Visit.Arrival IS NOT NULL "
                    sqlNoSite &= "AND Visit.Arrival IS NOT NULL "
                End If
                ' A negative visitStatus turns the status filter off. Any value of zero or more
                ' must match Visit.Status exactly.
                If visitStatus >= 0 Then
                    sql &= "AND Visit.Status = @VisitStatus "
                    sqlNoSite &= "AND Visit.Status = @VisitStatus "
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@VisitStatus", Enums.DbDataType.Int, visitStatus))
                End If
                If noSite Then sql &= sqlNoSite
                ' The command text is set only after all filters are appended, so it includes the
                ' optional UNION half. The trailing DROP removes #SiteIDs in the same batch.
                cmd.CommandText = sql & "; DROP TABLE #SiteIDs;"
                cmd.Connection = conn

                Using adp As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                    adp.Fill(dt)
                End Using

            End Using

        End Using

        ' Each result row is passed to the Person constructor. If no rows matched, the result is
        ' an empty list, not Nothing.
        Return dt.AsEnumerable.Select(Function(row) New Valvivio.Person(row)).ToList

    End Function

End Class
End Namespace
