' Builds the transaction report data set. One filtered query pulls matching Alarm rows for the
' chosen sites and date range. In-memory lookup tables then resolve site, panel, device and
' transaction names, and the raw rows are reshaped into a flat "Transactions" table of display
' strings. Each ID list becomes a comma-joined list of positional SQL parameter names, reused by
' the main query, the graph count query and the settings name lookups, so every list and its names
' must stay aligned by index. All queries and lookups share one connection, opened once and
' disposed at the end.
Imports Valvivio.Enums

Namespace DAL
Partial Class CreateReport
#Region " Methods "

#Region " Transactions "

    ''' <summary>
    ''' Returns Nothing when the database is known to be unreachable or the connection fails to
    ''' open. Otherwise it returns a DataSet holding the "Transactions" table, plus a
    ''' "TransactionCounter" table only when includeGraph is set and the main query found rows. An
    ''' empty filter list means no restriction for that filter, except siteIDs, which always feeds
    ''' an IN clause and so must hold at least one ID for the SQL to parse. On the early Nothing
    ''' returns, reportSettings is left as the caller passed it.
    ''' </summary>
    Friend Shared Function Transactions(siteIDs As List(Of Guid), startDate As Date, endDate As Date, transactionTypes As List(Of TransactionType), scheduleIDs As List(Of Guid), peopleIDs As List(Of Guid), credentialIDs As List(Of Guid),
                                        deviceIDs As List(Of Guid), panelIDs As List(Of Guid), doorIDs As List(Of Guid), readerIDs As List(Of Guid), auxiliaryOutputIDs As List(Of Guid), inputIDs As List(Of Guid), iocbIDs As List(Of Guid),
                                        floorIDs As List(Of Guid), partitionIDs As List(Of Guid), zoneIDs As List(Of Guid), areaIDs As List(Of Guid), commonOptionalFieldIDs As List(Of Guid),
                                        includeGraph As Boolean, includeReportSettings As Boolean, printMiddleName As Boolean, ByRef reportSettings As String, includeCategory As Boolean, selectedTimeOnly As Boolean) As DataSet

        ' Checked before any SQL is built, so a database already known to be unreachable costs
        ' nothing; callers must handle the Nothing result.
        If DbExtensions.DatabaseState.CanConnect = False Then Return Nothing

        ' returnValue collects every output table. dt_TransactionList receives the raw Alarm rows,
        ' and the lookup tables are filled later from the same open connection.
        Dim returnValue As New DataSet
        Dim dt_TransactionList As New DataTable
        Dim dt_Sites, dt_Panels, dt_Devices, dt_Transactions As DataTable

        Dim endDateTime, startDateTime As Date
        ' Both bounds are converted to UTC because the Alarm [DateTime] values are compared and
        ' later converted back from UTC for display. The original local startDate and endDate are
        ' kept only for the report-settings text.
        startDateTime = Utils.ConvertDateToUTCDate(startDate)
        endDateTime = Utils.ConvertDateToUTCDate(endDate)

        ' Each ID gets a parameter name from its position. For example, two site IDs give @siteID0
        ' and @siteID1, joined at the next step into "@siteID0,@siteID1" for an IN clause. The
        ' value for the name at position i is later taken from siteIDs(i), so the list must not
        ' change between here and parameter creation.
        Dim siteIDArray = siteIDs.Select(Function(siteID, position) String.Format("@siteID{0}", position)).ToArray

        Dim siteIDList = String.Join(",", siteIDArray)

        ' Person and credential names follow the same positional scheme. They feed the main query
        ' only when neither list exceeds 1000 entries, and they are reused for the settings
        ' lookups of names and numbers.
        Dim peopleIDArray = peopleIDs.Select(Function(personID, position) String.Format("@personID{0}", position)).ToArray

        Dim personIDList = String.Join(",", peopleIDArray)

        Dim credentialIDArray = credentialIDs.Select(Function(credentialID, position) String.Format("@credentialID{0}", position)).ToArray

        Dim credentialIDList = String.Join(",", credentialIDArray)

        ' Transaction types are bound as Int parameters, so @transaction0 carries the enum value
        ' of transactionTypes(0).
        Dim transactionTypeArray = transactionTypes.Select(Function(transactionType, position) String.Format("@transaction{0}", position)).ToArray

        Dim transactionList = String.Join(",", transactionTypeArray)

        Dim panelIDArray = panelIDs.Select(Function(panelID, position) String.Format("@panelID{0}", position)).ToArray

        Dim panelIDList = String.Join(",", panelIDArray)

        ' Union merges device and schedule IDs and drops duplicates, so an ID present in both
        ' lists yields one parameter. The positions used for the names come from this merged list,
        ' not from either input; e.g. devices {A, B} and schedules {B, C} give
        ' @deviceOrScheduleID0 to @deviceOrScheduleID2.
        Dim deviceAndScheduleIDArray As List(Of Guid) = deviceIDs.Union(scheduleIDs).ToList

        Dim deviceAndScheduleIDArrayList = deviceAndScheduleIDArray.Select(Function(deviceOrScheduleID, position) String.Format("@deviceOrScheduleID{0}", position)).ToArray

        Dim deviceAndScheduleIDList = String.Join(",", deviceAndScheduleIDArrayList)

        Dim readerIDArray = readerIDs.Select(Function(readerID, position) String.Format("@readerID{0}", position)).ToArray

        Dim readerIDList = String.Join(",", readerIDArray)

        ' Optional field IDs get @cofID names used only by the settings name lookup. The main
        ' query binds its own @cof1 and @cof2 parameters instead.
        Dim commonOptionalFieldIDArray = commonOptionalFieldIDs.Select(Function(cofID, position) String.Format("@cofID{0}", position)).ToArray

        Dim commonOptionalFieldIDList = String.Join(",", commonOptionalFieldIDArray)

        Dim commonOptionalFieldList As New List(Of String)
        For index = 1 To commonOptionalFieldIDs.Count Step 1
            commonOptionalFieldList.Add(String.Concat("OptionalField", index))
        Next

        ' Transactions

        Using dbConnection = Common.GetNewConnection

            ' If the connection does not open, Nothing is returned and the Using block still
            ' disposes the connection.
            If Common.OpenConnection(dbConnection) = False Then
                Return Nothing
            End If

            Using dbCommand = Common.GetNewCommand(90)
                ' The select list is built first because the optional field subqueries must sit
                ' between Alarm.* and FROM.
                Dim commandText As String = "SELECT Alarm.*, "

                ' Only one or two optional fields are projected. With zero or more than two IDs,
                ' both columns come back as empty strings. Every branch yields OptionalField1 and
                ' OptionalField2 columns, so the reshaping loop below can read them whenever it
                ' needs them.
                Select Case commonOptionalFieldIDs.Count

                    Case 1
                        ' Each value is a correlated subquery run per Alarm row, reading that
                        ' person's value for the selected field. Rows with no person or no stored
                        ' value get NULL, which the reshaping loop turns into an empty string.
                        commandText &= "(SELECT Value FROM PersonOptionalFields WHERE OptionalField_ID = @cof1 AND Person_ID = Alarm.Person_ID) AS OptionalField1, '' AS OptionalField2 "

                        dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:="@cof1", DbDataType:=DbDataType.UniqueIdentifier, Value:=commonOptionalFieldIDs(0)))

                    Case 2
                        commandText &= "(SELECT Value FROM PersonOptionalFields WHERE OptionalField_ID = @cof1 AND Person_ID = Alarm.Person_ID) AS OptionalField1, (SELECT Value FROM PersonOptionalFields WHERE OptionalField_ID = @cof2 AND Person_ID = Alarm.Person_ID) AS OptionalField2 "

                        dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:="@cof1", DbDataType:=DbDataType.UniqueIdentifier, Value:=commonOptionalFieldIDs(0)))
                        dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:="@cof2", DbDataType:=DbDataType.UniqueIdentifier, Value:=commonOptionalFieldIDs(1)))

                    Case Else
                        commandText &= "'' AS OptionalField1, '' AS OptionalField2 "

                End Select

                ' Only Alarm rows with Type 1 or 2 whose UTC time falls in the range are read;
                ' BETWEEN includes both bounds. The NOLOCK hint lets the read proceed without
                ' waiting on locks held by writers.
                commandText &= String.Format("FROM Alarm WITH (NOLOCK) WHERE Type IN (1, 2) AND Site_ID IN ({0}) AND ([DateTime] BETWEEN @StartDate AND @EndDate) ", siteIDList)

                ' Site parameters are paired by index: siteIDArray(i) names the value siteIDs(i).
                For index As Integer = 0 To siteIDArray.Length - 1 Step 1
                    dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=siteIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=siteIDs(index)))
                Next

                ' Selected-time-only applies the same hour window to every day in the range. Only
                ' whole hours are compared, so the minutes of the bounds have no effect.
                If selectedTimeOnly Then
                    ' Hours are taken from the UTC-converted values. Equal start and end hours
                    ' take the BETWEEN branch and keep just that one hour.
                    If DatePart("h", startDateTime) > DatePart("h", endDateTime) Then      'e.g. Start Time = 10pm and End Time = 4am

                        ' Both ends are inclusive, so with an end hour of 4 an event at 04:59
                        ' still passes, because only its hour is compared. For example, start 22
                        ' and end 4 keep hours 22, 23 and 0 through 4.
                        commandText &= "AND ((DATEPART(hh, [datetime]) >= DATEPART(hh, @StartDate)) OR (DATEPART(hh, [datetime]) <= DATEPART(hh, @EndDate))) "
                    Else                                            'e.g. Start Time = 4am and End Time = 10pm

                        commandText &= "AND (DATEPART(hh, [datetime]) BETWEEN DATEPART(hh, @StartDate) AND DATEPART(hh, @EndDate)) "
                    End If
                End If

                ' Once either list passes 1000 IDs, both non-empty lists move into session temp
                ' tables instead of parameters. Their CREATE and INSERT statements are prefixed to
                ' the batch so the tables exist before the SELECT runs. No person or credential
                ' parameters are added on this path, and an empty list gets no table and no
                ' filter.
                If peopleIDs.Count > 1000 Or credentialIDs.Count > 1000 Then            'if going to be doing an IN with this many values, use temp tables
                    If peopleIDs.Count > 0 Then
                        Dim peopleIDTempTable As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"

                        ' Each ID is written into the batch as a quoted GUID string with its own
                        ' INSERT. For example, 1500 people add 1500 INSERT statements ahead of the
                        ' SELECT.
                        For Each personID In peopleIDs
                            peopleIDTempTable &= "INSERT INTO #PeopleIDs (ID) VALUES ('" & personID.ToString & "');"
                        Next

                        If credentialIDs.Count > 0 Then
                            Dim credIDTempTable As String = "CREATE TABLE #CredentialIDs (ID uniqueidentifier NOT NULL);"

                            For Each credID In credentialIDs
                                credIDTempTable &= "INSERT INTO #CredentialIDs (ID) VALUES ('" & credID.ToString & "');"
                            Next

                            ' With both lists present, a row matches if either its person or its
                            ' credential is selected; the two filters combine with OR, not AND.
                            commandText = peopleIDTempTable & credIDTempTable & commandText & "AND (Person_ID IN (SELECT ID FROM #PeopleIDs) OR Credential_ID IN (SELECT ID FROM #CredentialIDs)) "
                        Else
                            commandText = peopleIDTempTable & commandText & "AND Person_ID IN (SELECT ID FROM #PeopleIDs) "
                        End If
                    Else
                        If credentialIDs.Count > 0 Then
                            Dim credIDTempTable As String = "CREATE TABLE #CredentialIDs (ID uniqueidentifier NOT NULL);"

                            For Each credID In credentialIDs
                                credIDTempTable &= "INSERT INTO #CredentialIDs (ID) VALUES ('" & credID.ToString & "');"
                            Next

                            commandText = credIDTempTable & commandText & "AND Credential_ID IN (SELECT ID FROM #CredentialIDs) "
                        End If
                    End If
                Else
                    ' Parameterised path: the person and credential IN lists use the positional
                    ' names built earlier.
                    If peopleIDs.Count > 0 Then

                        If credentialIDs.Count > 0 Then
                            ' Credential parameters are added here only when people are also
                            ' selected. The people-free branch below adds them on its own, so each
                            ' credential name is added exactly once.
                            commandText &= String.Format("AND (Person_ID IN ({0}) OR Credential_ID IN ({1})) ", personIDList, credentialIDList)

                            For index As Integer = 0 To credentialIDArray.Length - 1 Step 1
                                dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=credentialIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=credentialIDs(index)))
                            Next
                        Else
                            commandText &= String.Format("AND Person_ID IN ({0}) ", personIDList)
                        End If

                        ' People parameters are added after either form of the condition, since
                        ' both forms reference every @personID name.
                        For index As Integer = 0 To peopleIDArray.Length - 1 Step 1
                            dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=peopleIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=peopleIDs(index)))
                        Next
                    Else
                        If credentialIDs.Count > 0 Then
                            commandText &= String.Format("AND Credential_ID IN ({0}) ", credentialIDList)
                        End If

                        ' When credentialIDs is empty this loop adds nothing, matching the absence
                        ' of any credential condition.
                        For index As Integer = 0 To credentialIDArray.Length - 1 Step 1
                            dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=credentialIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=credentialIDs(index)))
                        Next
                    End If
                End If

                ' An empty transactionTypes list adds no condition, so all transaction types are
                ' included.
                If transactionTypes.Count > 0 Then
                    commandText &= String.Format("AND TransType IN ({0}) ", transactionList)

                    For index As Integer = 0 To transactionTypeArray.Length - 1 Step 1
                        dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=transactionTypeArray(index), DbDataType:=DbDataType.Int, Value:=transactionTypes(index)))
                    Next
                End If

                ' Device, schedule and reader filters all test AccessType_ID. A selected panel
                ' also matches rows on that panel that have no AccessType_ID. The branches below
                ' build the condition for each mix of panels, devices or schedules, and readers,
                ' adding only the parameters that mix references.
                If panelIDs.Count > 0 Then
                    For index As Integer = 0 To panelIDArray.Length - 1 Step 1
                        dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=panelIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=panelIDs(index)))
                    Next

                    If deviceAndScheduleIDArray.Count > 0 Then
                        For index As Integer = 0 To deviceAndScheduleIDArrayList.Length - 1 Step 1
                            dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=deviceAndScheduleIDArrayList(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=deviceAndScheduleIDArray(index)))
                        Next

                        If readerIDs.Count > 0 Then
                            For index As Integer = 0 To readerIDArray.Length - 1 Step 1
                                dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=readerIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=readerIDs(index)))
                            Next

                            ' For example, one panel, one device and one reader give AND
                            ' ((AccessType_ID IN (@deviceOrScheduleID0) OR AccessType_ID IN
                            ' (@readerID0)) OR (Panel_ID IN (@panelID0) AND AccessType_ID IS
                            ' NULL)). Panel-level rows are kept alongside the device and reader
                            ' rows.
                            commandText &= String.Format("AND ((AccessType_ID IN ({0}) OR AccessType_ID IN ({1})) OR (Panel_ID IN ({2}) AND AccessType_ID IS NULL)) ", deviceAndScheduleIDList, readerIDList, panelIDList)
                        Else
                            commandText &= String.Format("AND (AccessType_ID IN ({0}) OR (Panel_ID IN ({1}) AND AccessType_ID IS NULL)) ", deviceAndScheduleIDList, panelIDList)
                        End If
                    ElseIf readerIDs.Count > 0 Then
                        For index As Integer = 0 To readerIDArray.Length - 1 Step 1
                            dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=readerIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=readerIDs(index)))
                        Next

                        ' Readers take the place of devices here: rows for those readers, plus
                        ' panel-level rows on the selected panels.
                        commandText &= String.Format("AND (AccessType_ID IN ({0}) OR (Panel_ID IN ({1}) AND AccessType_ID IS NULL)) ", readerIDList, panelIDList)
                    Else
                        ' With panels only, rows tied to any specific AccessType_ID are excluded,
                        ' and only panel-level rows on those panels remain.
                        commandText &= String.Format("AND Panel_ID IN ({0}) AND AccessType_ID IS NULL ", panelIDList)
                    End If
                ElseIf deviceAndScheduleIDArray.Count > 0 Then
                    ' Without panels, the device, schedule and reader IDs restrict AccessType_ID
                    ' alone, so rows whose AccessType_ID is null never match.
                    For index As Integer = 0 To deviceAndScheduleIDArrayList.Length - 1 Step 1
                        dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=deviceAndScheduleIDArrayList(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=deviceAndScheduleIDArray(index)))
                    Next

                    If readerIDs.Count > 0 Then
                        For index As Integer = 0 To readerIDArray.Length - 1 Step 1
                            dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=readerIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=readerIDs(index)))
                        Next

                        commandText &= String.Format("AND (AccessType_ID IN ({0}) OR AccessType_ID IN ({1})) ", deviceAndScheduleIDList, readerIDList)
                    Else
                        commandText &= String.Format("AND AccessType_ID IN ({0}) ", deviceAndScheduleIDList)
                    End If
                ElseIf readerIDs.Count > 0 Then
                    For index As Integer = 0 To readerIDArray.Length - 1 Step 1
                        dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=readerIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=readerIDs(index)))
                    Next

                    commandText &= String.Format("AND AccessType_ID IN ({0}) ", readerIDList)
                End If

                ' The date parameters carry the UTC bounds and serve both the range test and the
                ' hour-of-day test.
                dbCommand.Parameters.Add(Common.CreateParameterWithValue(ParameterName:="@StartDate", DbDataType:=DbDataType.DateTime, Value:=startDateTime))
                dbCommand.Parameters.Add(Common.CreateParameterWithValue(ParameterName:="@EndDate", DbDataType:=DbDataType.DateTime, Value:=endDateTime))

                ' Newest rows first. This order carries into the reshaped table, because rows are
                ' copied in sequence.
                commandText &= "ORDER BY [DateTime] DESC;"

                ' ReportTimeout is the default. The temp-table path below replaces it with 0,
                ' which in ADO.NET means no time limit, so the longer batch of inserts is not cut
                ' off.
                dbCommand.CommandTimeout = ReportTimeout

                If peopleIDs.Count > 1000 Or credentialIDs.Count > 1000 Then            'added drop command for temp tables
                    ' The drops run after the SELECT in the same batch. The OBJECT_ID checks let
                    ' the same text work whichever of the two temp tables was created.
                    commandText &= "IF OBJECT_ID('tempdb..#PeopleIDs') IS NOT NULL DROP TABLE #PeopleIDs;" & _
                                     "IF OBJECT_ID('tempdb..#CredentialIDs') IS NOT NULL DROP TABLE #CredentialIDs;"
                    dbCommand.CommandTimeout = 0
                End If

                ' Text and connection are set only after every parameter exists. Each @name in the
                ' text needs a matching entry in Parameters, and vice versa.
                dbCommand.CommandText = commandText
                dbCommand.Connection = dbConnection

                Using dbDataAdapter = Common.GetNewDataAdapter(dbCommand, 90)
                    ' Fill loads the result and its schema into dt_TransactionList. The reshaping
                    ' loop relies on that schema: the Alarm.* columns plus the two optional field
                    ' columns.
                    dbDataAdapter.Fill(dt_TransactionList)
                End Using
            End Using

            ' The lookup tables load after the main query, on the same open connection. Each is
            ' searched in memory by ID instead of being joined in SQL, and the code expects ID and
            ' Name columns.
            dt_Sites = GetAllSiteNames(dbConnection)

            Dim selectedSiteNameList = New List(Of String)

            ' Site names are collected in siteIDs order. An ID with no matching row adds Nothing,
            ' because ElementAtOrDefault(0) yields the default on an empty query.
            For Each siteID In siteIDs
                Dim selectedSiteName = (From row In dt_Sites
                                        Where CType(row("ID"), Guid) = siteID Select row("Name")).ElementAtOrDefault(0)

                selectedSiteNameList.Add(selectedSiteName)
            Next

            dt_Panels = GetPanelNames(dbConnection)
            ' dt_Devices is the name source for doors, readers, outputs, inputs, IOCBs, floors,
            ' partitions, zones, areas and schedules below, and for AccessType_ID in the reshaping
            ' loop.
            dt_Devices = GetAllDeviceNames(dbConnection)
            dt_Transactions = GetTransactionNames(dbConnection)

            'Report Settings
            If includeReportSettings = True Then
                Dim reportSettingsBuilder As New Text.StringBuilder

                ' Uses the original local dates, not the UTC ones, so the summary shows the range
                ' as the caller gave it. Each setting goes on its own line.
                reportSettingsBuilder.AppendLine(String.Format("{0}: {1} {2} {3}", Utils.GetResource("DateRange"), startDate, Utils.GetResource("To1").ToLower, endDate))

                If selectedTimeOnly Then
                    reportSettingsBuilder.AppendLine($"{Utils.GetResource("SelectedTimeOnly")}")
                End If

                reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Sites"), String.Join(", ", selectedSiteNameList)))

                ' Names are read from the database ordered by name, so their order may differ from
                ' commonOptionalFieldIDs. IDs with no matching row are simply not listed.
                If commonOptionalFieldIDs.Count > 0 Then
                    Dim selectedCOFNames As New List(Of String)
                    Dim commandText As String

                    ' This reader and the ones below reuse the open connection. Each reader is
                    ' disposed before the next command executes, since a connection allows only
                    ' one open reader unless multiple active result sets are enabled.
                    Using dbCommand = Common.GetNewCommand(90)
                        commandText = String.Format("SELECT Name FROM OptionalField WHERE ID IN ({0}) ORDER BY Name", commonOptionalFieldIDList)

                        For index As Integer = 0 To commonOptionalFieldIDArray.Length - 1 Step 1
                            dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=commonOptionalFieldIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=commonOptionalFieldIDs(index)))
                        Next

                        dbCommand.CommandText = commandText
                        dbCommand.Connection = dbConnection

                        Using dbDataReader = dbCommand.ExecuteReader

                            ' HasRows is checked first, though Read alone would also stop at once
                            ' on an empty result.
                            If dbDataReader.HasRows Then
                                While dbDataReader.Read
                                    selectedCOFNames.Add(CType(dbDataReader("Name"), String))
                                End While
                            End If

                        End Using
                    End Using

                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("IncludeOptionalFields"), String.Join(", ", selectedCOFNames)))
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("IncludeOptionalFields"), Utils.GetResource("NotSelected")))
                End If

                ' Append rather than AppendLine keeps the label and its value on one line.
                reportSettingsBuilder.Append(String.Format("{0}: ", Utils.GetResource("IncludeGraph")))

                If includeGraph Then
                    reportSettingsBuilder.AppendLine(Utils.GetResource("Selected"))
                Else
                    reportSettingsBuilder.AppendLine(Utils.GetResource("NotSelected"))
                End If

                reportSettingsBuilder.Append(String.Format("{0}: ", Utils.GetResource("SelectedTransactionTypes")))

                If transactionTypes.Count > 0 Then
                    Dim selectedTransactionList = New List(Of String)

                    For Each selectedTransaction In transactionTypes
                        ' Each row's Value is cast to TransactionType to compare with the selected
                        ' enum. A type with no description row adds Nothing, which String.Join
                        ' writes as an empty entry.
                        Dim selectedTransactionText = (From row In dt_Transactions
                                                       Where CType(row("Value"), TransactionType) = selectedTransaction Select row("Description")).ElementAtOrDefault(0)

                        selectedTransactionList.Add(selectedTransactionText)
                    Next

                    reportSettingsBuilder.AppendLine(String.Join(", ", selectedTransactionList))
                Else
                    reportSettingsBuilder.AppendLine(Utils.GetResource("All"))
                End If

                If peopleIDs.Count > 0 Then
                    ' Uses the same 1000 threshold as the main query. Beyond it the summary shows
                    ' only a count, e.g. the label followed by " #: 1500", instead of running a
                    ' lookup with that many parameters.
                    If peopleIDs.Count > 1000 Then
                        reportSettingsBuilder.AppendLine(String.Format("{0} #: {1}", Utils.GetResource("SelectedPeople"), peopleIDs.Count))
                    Else
                        Dim selectedPeopleNames As New List(Of String)
                        Dim commandText As String

                        Using dbCommand = Common.GetNewCommand(ReportTimeout)
                            ' GetPersonName(printMiddleName) supplies the SQL expression for the
                            ' name column, and ORDER BY Name sorts on that alias. The same
                            ' @personID names from the main query are bound again on this new
                            ' command, since parameters belong to one command.
                            commandText = String.Format("SELECT {0} AS Name FROM Person WHERE ID IN ({1}) ORDER BY Name", GetPersonName(printMiddleName), personIDList)

                            For index As Integer = 0 To peopleIDArray.Length - 1 Step 1
                                dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=peopleIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=peopleIDs(index)))
                            Next

                            dbCommand.CommandText = commandText
                            dbCommand.Connection = dbConnection

                            Using dbDataReader = dbCommand.ExecuteReader

                                If dbDataReader.HasRows Then
                                    While dbDataReader.Read
                                        selectedPeopleNames.Add(CType(dbDataReader("Name"), String))
                                    End While
                                End If

                            End Using
                        End Using

                        reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedPeople"), String.Join(", ", selectedPeopleNames)))
                    End If
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedPeople"), Utils.GetResource("All")))
                End If

                If credentialIDs.Count > 0 Then
                    ' Credential numbers follow the same 1000 threshold as people. Below it they
                    ' are read from the database sorted by Number.
                    If credentialIDs.Count > 1000 Then
                        reportSettingsBuilder.AppendLine(String.Format("{0} #: {1}", Utils.GetResource("SelectedCredentials"), credentialIDs.Count))
                    Else
                        Dim selectedCredentialNumbers As New List(Of String)
                        Dim commandText As String

                        Using dbCommand = Common.GetNewCommand(ReportTimeout)
                            commandText = String.Format("SELECT Number FROM [Credential] WHERE ID IN ({0}) ORDER BY Number", credentialIDList)

                            For index As Integer = 0 To credentialIDArray.Length - 1 Step 1
                                dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=credentialIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=credentialIDs(index)))
                            Next

                            dbCommand.CommandText = commandText
                            dbCommand.Connection = dbConnection

                            Using dbDataReader = dbCommand.ExecuteReader

                                If dbDataReader.HasRows Then
                                    While dbDataReader.Read
                                        selectedCredentialNumbers.Add(CType(dbDataReader("Number"), String))
                                    End While
                                End If

                            End Using
                        End Using

                        reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedCredentials"), String.Join(", ", selectedCredentialNumbers)))
                    End If
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedCredentials"), Utils.GetResource("All")))
                End If

                If panelIDs.Count > 0 Then
                    Dim selectedAccessControlUnitNames As New List(Of String)

                    ' Panel names come from the in-memory dt_Panels table, in the order the IDs
                    ' were given; unmatched IDs add Nothing.
                    For Each selectedAcuID In panelIDs
                        Dim selectedAcuName = (From row In dt_Panels
                                               Where CType(row("ID"), Guid) = selectedAcuID Select row("Name")).ElementAtOrDefault(0)

                        selectedAccessControlUnitNames.Add(selectedAcuName)
                    Next

                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedAccessControlUnits"), String.Join(", ", selectedAccessControlUnitNames)))
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedAccessControlUnits"), Utils.GetResource("All")))
                End If

                ' Doors and readers are reported together under one label. Reader IDs are appended
                ' to doorIDs before the name lookups in dt_Devices.
                If readerIDs.Count > 0 OrElse doorIDs.Count > 0 Then
                    Dim selectedDoorNames As New List(Of String)

                    doorIDs.AddRange(readerIDs)

                    For Each selectedDoorID In doorIDs
                        Dim selectedDoorName = (From row In dt_Devices
                                                Where CType(row("ID"), Guid) = selectedDoorID Select row("Name")).ElementAtOrDefault(0)

                        selectedDoorNames.Add(selectedDoorName)
                    Next

                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedDoors"), String.Join(", ", selectedDoorNames)))
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedDoors"), Utils.GetResource("All")))
                End If

                ' Auxiliary outputs, inputs, IOCBs, floors, partitions, zones and areas follow one
                ' pattern. When IDs are given, their names are looked up in dt_Devices in input
                ' order; otherwise the All label is shown. In this method these lists are used
                ' only for the summary.
                If auxiliaryOutputIDs.Count > 0 Then
                    Dim selectedAuxiliaryOutputNames As New List(Of String)

                    For Each selectedAUXID In auxiliaryOutputIDs
                        Dim selectedAuxiliaryOutputName = (From row In dt_Devices
                                                           Where CType(row("ID"), Guid) = selectedAUXID Select row("Name")).ElementAtOrDefault(0)

                        selectedAuxiliaryOutputNames.Add(selectedAuxiliaryOutputName)
                    Next

                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedAuxiliaryOutputs"), String.Join(", ", selectedAuxiliaryOutputNames)))
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedAuxiliaryOutputs"), Utils.GetResource("All")))
                End If

                If inputIDs.Count > 0 Then
                    Dim selectedInputNames As New List(Of String)

                    For Each selectedINPID In inputIDs
                        Dim selectedInputName = (From row In dt_Devices
                                                 Where CType(row("ID"), Guid) = selectedINPID Select row("Name")).ElementAtOrDefault(0)

                        selectedInputNames.Add(selectedInputName)
                    Next

                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedInputs"), String.Join(", ", selectedInputNames)))
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedInputs"), Utils.GetResource("All")))
                End If

                If iocbIDs.Count > 0 Then
                    Dim selectedIOCBNames As New List(Of String)

                    For Each selectedIOCBID In iocbIDs
                        Dim selectedIOCBName = (From row In dt_Devices
                                                Where CType(row("ID"), Guid) = selectedIOCBID Select row("Name")).ElementAtOrDefault(0)

                        selectedIOCBNames.Add(selectedIOCBName)
                    Next

                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIOCBs"), String.Join(", ", selectedIOCBNames)))
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIOCBs"), Utils.GetResource("All")))
                End If

                If floorIDs.Count > 0 Then
                    Dim selectedFloorNames As New List(Of String)

                    For Each selectedFloorID In floorIDs
                        Dim selectedFloorName = (From row In dt_Devices
                                                 Where CType(row("ID"), Guid) = selectedFloorID Select row("Name")).ElementAtOrDefault(0)

                        selectedFloorNames.Add(selectedFloorName)
                    Next

                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedFloors"), String.Join(", ", selectedFloorNames)))
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedFloors"), Utils.GetResource("All")))
                End If

                If partitionIDs.Count > 0 Then
                    Dim selectedPartitionNames As New List(Of String)

                    For Each selectedPartitionID In partitionIDs
                        Dim selectedPartitionName = (From row In dt_Devices
                                                     Where CType(row("ID"), Guid) = selectedPartitionID Select row("Name")).ElementAtOrDefault(0)

                        selectedPartitionNames.Add(selectedPartitionName)
                    Next

                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIntrusionPartitions"), String.Join(", ", selectedPartitionNames)))
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIntrusionPartitions"), Utils.GetResource("All")))
                End If

                If zoneIDs.Count > 0 Then
                    Dim selectedZoneNames As New List(Of String)

                    For Each selectedZoneID In zoneIDs
                        Dim selectedZoneName = (From row In dt_Devices
                                                Where CType(row("ID"), Guid) = selectedZoneID Select row("Name")).ElementAtOrDefault(0)

                        selectedZoneNames.Add(selectedZoneName)
                    Next

                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIntrusionZones"), String.Join(", ", selectedZoneNames)))
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIntrusionZones"), Utils.GetResource("All")))
                End If

                If areaIDs.Count > 0 Then
                    Dim selectedAreaNames As New List(Of String)

                    For Each selectedAreaID In areaIDs
                        Dim selectedAreaName = (From row In dt_Devices
                                                Where CType(row("ID"), Guid) = selectedAreaID Select row("Name")).ElementAtOrDefault(0)

                        selectedAreaNames.Add(selectedAreaName)
                    Next

                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIntrusionAreas"), String.Join(", ", selectedAreaNames)))
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIntrusionAreas"), Utils.GetResource("All")))
                End If

                ' Schedules are also looked up in dt_Devices, the same table that resolves the
                ' merged device and schedule IDs used by the query.
                If scheduleIDs.Count > 0 Then
                    Dim selectedScheduleNames As New List(Of String)

                    For Each selectedScheduleID In scheduleIDs
                        Dim selectedScheduleName = (From row In dt_Devices
                                                    Where CType(row("ID"), Guid) = selectedScheduleID Select row("Name")).ElementAtOrDefault(0)

                        selectedScheduleNames.Add(selectedScheduleName)
                    Next

                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedSchedules"), String.Join(", ", selectedScheduleNames)))
                Else
                    reportSettingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedSchedules"), Utils.GetResource("All")))
                End If

                ' The finished summary goes back through the ByRef parameter, with a trailing line
                ' break after the schedules entry.
                reportSettings = reportSettingsBuilder.ToString

            Else
                ' Assigned explicitly, so with settings turned off the caller always gets an empty
                ' string once the connection has opened.
                reportSettings = String.Empty
            End If

            'Graph Data
            If includeGraph Then
                ' The count query is skipped when the main query returned no rows. In that case no
                ' TransactionCounter table exists, so consumers must check for it before use.
                If dt_TransactionList.Rows.Count > 0 Then
                    Using dbCommand = Common.GetNewCommand(90)
                        ' Repeats the main query's filters on a fresh command, because parameters
                        ' cannot be shared between commands. Any change to the filters above must
                        ' be mirrored here, or the graph counts will not match the listed rows.
                        Dim commandText As String = String.Format("SELECT COUNT(TransType) AS TransNo, TransType FROM Alarm WITH (NOLOCK) WHERE (Type = 1 OR Type = 2) AND Site_ID IN ({0}) AND ([DateTime] BETWEEN @StartDate AND @EndDate) ", siteIDList)

                        For index As Integer = 0 To siteIDArray.Length - 1 Step 1
                            dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=siteIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=siteIDs(index)))
                        Next

                        If selectedTimeOnly Then
                            If DatePart("h", startDateTime) > DatePart("h", endDateTime) Then
                                commandText &= "AND ((DATEPART(hh, [datetime]) >= DATEPART(hh, @StartDate)) OR (DATEPART(hh, [datetime]) <= DATEPART(hh, @EndDate))) "
                            Else
                                commandText &= "AND (DATEPART(hh, [datetime]) BETWEEN DATEPART(hh, @StartDate) AND DATEPART(hh, @EndDate)) "
                            End If
                        End If

                        ' Here the transaction type condition comes before the person and
                        ' credential conditions, the reverse of the main query. The order of AND
                        ' conditions does not change which rows match.
                        If transactionTypes.Count > 0 Then
                            commandText &= String.Format("AND TransType IN ({0}) ", transactionList)

                            For index As Integer = 0 To transactionTypeArray.Length - 1 Step 1
                                dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=transactionTypeArray(index), DbDataType:=DbDataType.Int, Value:=transactionTypes(index)))
                            Next
                        End If

                        ' The temp tables are created and filled again for this batch, because the
                        ' main query's batch dropped them at its end.
                        If peopleIDs.Count > 1000 Or credentialIDs.Count > 1000 Then            'if going to be doing an IN with this many values, use temp tables
                            If peopleIDs.Count > 0 Then
                                Dim peopleIDTempTable As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"

                                For Each personID In peopleIDs
                                    peopleIDTempTable &= "INSERT INTO #PeopleIDs (ID) VALUES ('" & personID.ToString & "');"
                                Next

                                If credentialIDs.Count > 0 Then
                                    Dim credIDTempTable As String = "CREATE TABLE #CredentialIDs (ID uniqueidentifier NOT NULL);"

                                    For Each credID In credentialIDs
                                        credIDTempTable &= "INSERT INTO #CredentialIDs (ID) VALUES ('" & credID.ToString & "');"
                                    Next

                                    commandText = peopleIDTempTable & credIDTempTable & commandText & "AND (Person_ID IN (SELECT ID FROM #PeopleIDs) OR Credential_ID IN (SELECT ID FROM #CredentialIDs)) "
                                Else
                                    commandText = peopleIDTempTable & commandText & "AND Person_ID IN (SELECT ID FROM #PeopleIDs) "
                                End If
                            Else
                                If credentialIDs.Count > 0 Then
                                    Dim credIDTempTable As String = "CREATE TABLE #CredentialIDs (ID uniqueidentifier NOT NULL);"

                                    For Each credID In credentialIDs
                                        credIDTempTable &= "INSERT INTO #CredentialIDs (ID) VALUES ('" & credID.ToString & "');"
                                    Next

                                    commandText = credIDTempTable & commandText & "AND Credential_ID IN (SELECT ID FROM #CredentialIDs) "
                                End If
                            End If
                        Else
                            If peopleIDs.Count > 0 Then

                                If credentialIDs.Count > 0 Then
                                    commandText &= String.Format("AND (Person_ID IN ({0}) OR Credential_ID IN ({1})) ", personIDList, credentialIDList)

                                    For index As Integer = 0 To credentialIDArray.Length - 1 Step 1
                                        dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=credentialIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=credentialIDs(index)))
                                    Next
                                Else
                                    commandText &= String.Format("AND Person_ID IN ({0}) ", personIDList)
                                End If

                                For index As Integer = 0 To peopleIDArray.Length - 1 Step 1
                                    dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=peopleIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=peopleIDs(index)))
                                Next
                            Else
                                If credentialIDs.Count > 0 Then
                                    commandText &= String.Format("AND Credential_ID IN ({0}) ", credentialIDList)
                                End If

                                For index As Integer = 0 To credentialIDArray.Length - 1 Step 1
                                    dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=credentialIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=credentialIDs(index)))
                                Next
                            End If
                        End If

                        If panelIDs.Count > 0 Then
                            For index As Integer = 0 To panelIDArray.Length - 1 Step 1
                                dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=panelIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=panelIDs(index)))
                            Next

                            If deviceAndScheduleIDArray.Count > 0 Then
                                For index As Integer = 0 To deviceAndScheduleIDArrayList.Length - 1 Step 1
                                    dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=deviceAndScheduleIDArrayList(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=deviceAndScheduleIDArray(index)))
                                Next

                                If readerIDs.Count > 0 Then
                                    For index As Integer = 0 To readerIDArray.Length - 1 Step 1
                                        dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=readerIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=readerIDs(index)))
                                    Next

                                    commandText &= String.Format("AND ((AccessType_ID IN ({0}) OR AccessType_ID IN ({1})) OR (Panel_ID IN ({2}) AND AccessType_ID IS NULL)) ", deviceAndScheduleIDList, readerIDList, panelIDList)
                                Else
                                    commandText &= String.Format("AND (AccessType_ID IN ({0}) OR (Panel_ID IN ({1}) AND AccessType_ID IS NULL)) ", deviceAndScheduleIDList, panelIDList)
                                End If
                            ElseIf readerIDs.Count > 0 Then
                                For index As Integer = 0 To readerIDArray.Length - 1 Step 1
                                    dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=readerIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=readerIDs(index)))
                                Next

                                commandText &= String.Format("AND (AccessType_ID IN ({0}) OR (Panel_ID IN ({1}) AND AccessType_ID IS NULL)) ", readerIDList, panelIDList)
                            Else
                                commandText &= String.Format("AND Panel_ID IN ({0}) AND AccessType_ID IS NULL ", panelIDList)
                            End If
                        ElseIf deviceAndScheduleIDArray.Count > 0 Then
                            For index As Integer = 0 To deviceAndScheduleIDArrayList.Length - 1 Step 1
                                dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=deviceAndScheduleIDArrayList(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=deviceAndScheduleIDArray(index)))
                            Next

                            If readerIDs.Count > 0 Then
                                For index As Integer = 0 To readerIDArray.Length - 1 Step 1
                                    dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=readerIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=readerIDs(index)))
                                Next

                                commandText &= String.Format("AND (AccessType_ID IN ({0}) OR AccessType_ID IN ({1})) ", deviceAndScheduleIDList, readerIDList)
                            Else
                                commandText &= String.Format("AND AccessType_ID IN ({0}) ", deviceAndScheduleIDList)
                            End If
                        ElseIf readerIDs.Count > 0 Then
                            For index As Integer = 0 To readerIDArray.Length - 1 Step 1
                                dbCommand.Parameters.Add(Common.CreateParameterCheckValue(ParameterName:=readerIDArray(index), DbDataType:=DbDataType.UniqueIdentifier, Value:=readerIDs(index)))
                            Next

                            commandText &= String.Format("AND AccessType_ID IN ({0}) ", readerIDList)
                        End If

                        ' The UTC bounds are recomputed from the local dates and equal
                        ' startDateTime and endDateTime used above.
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue(ParameterName:="@StartDate", DbDataType:=DbDataType.DateTime, Value:=Utils.ConvertDateToUTCDate(startDate)))
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue(ParameterName:="@EndDate", DbDataType:=DbDataType.DateTime, Value:=Utils.ConvertDateToUTCDate(endDate)))

                        ' Produces one row per TransType with its count in TransNo. The leading
                        ' space separates the clause from the previous condition.
                        commandText &= " GROUP BY TransType;"

                        dbCommand.CommandTimeout = ReportTimeout

                        If peopleIDs.Count > 1000 Or credentialIDs.Count > 1000 Then            'added drop command for temp tables
                            commandText &= "IF OBJECT_ID('tempdb..#PeopleIDs') IS NOT NULL DROP TABLE #PeopleIDs;" & _
                                             "IF OBJECT_ID('tempdb..#CredentialIDs') IS NOT NULL DROP TABLE #CredentialIDs;"
                            dbCommand.CommandTimeout = 0
                        End If

                        dbCommand.CommandText = commandText
                        dbCommand.Connection = dbConnection

                        Using dbDataAdapter = Common.GetNewDataAdapter(dbCommand, 90)
                            ' Fill with a table name creates the TransactionCounter table inside
                            ' returnValue, alongside the Transactions table added at the end.
                            dbDataAdapter.Fill(returnValue, "TransactionCounter")
                        End Using
                    End Using
                End If
            End If

        End Using

        'Fix dt_TransactionList data so column headers are removed and so the report design contains no repeated code
        Dim dt_TransactionData As New DataTable("Transactions")
        ' The output table has fixed display columns, all strings, so report layouts bind to these
        ' names rather than to the raw Alarm schema.
        dt_TransactionData.Columns.Add(New DataColumn("Site", GetType(String)))
        dt_TransactionData.Columns.Add(New DataColumn("Panel", GetType(String)))
        dt_TransactionData.Columns.Add(New DataColumn("Device", GetType(String)))
        dt_TransactionData.Columns.Add(New DataColumn("Transaction", GetType(String)))
        dt_TransactionData.Columns.Add(New DataColumn("Person", GetType(String)))
        dt_TransactionData.Columns.Add(New DataColumn("Credential", GetType(String)))
        dt_TransactionData.Columns.Add(New DataColumn("TransactionDate", GetType(String)))

        ' OptionalField1 is added for one or more selected fields, OptionalField2 only for exactly
        ' two. With three or more fields the query returned empty strings, so only an empty
        ' OptionalField1 appears.
        If commonOptionalFieldIDs.Count > 0 Then
            dt_TransactionData.Columns.Add(New DataColumn("OptionalField1", GetType(String)))

            If commonOptionalFieldIDs.Count = 2 Then
                dt_TransactionData.Columns.Add(New DataColumn("OptionalField2", GetType(String)))
            End If
        End If

        ' AlarmType is the only non-string column, and it exists only when includeCategory is set.
        If includeCategory Then
            dt_TransactionData.Columns.Add(New DataColumn("AlarmType", GetType(Integer)))
        End If

        Dim dr_NewRow As DataRow = Nothing

        ' Rows are copied in the query's newest-first order. Each ID is resolved by a linear
        ' search of its in-memory lookup table, so a missing site, panel, device or description
        ' gives no name in that cell.
        For Each row As DataRow In dt_TransactionList.Rows
            dr_NewRow = dt_TransactionData.NewRow

            dr_NewRow("Site") = (From dtRow In dt_Sites
                                 Where CType(dtRow("ID"), Guid) = CType(row("Site_ID"), Guid) Select dtRow("Name")).ElementAtOrDefault(0)

            dr_NewRow("Panel") = (From dtRow In dt_Panels
                                  Where CType(dtRow("ID"), Guid) = CType(row("Panel_ID"), Guid) Select dtRow("Name")).ElementAtOrDefault(0)

            ' Location text, when present, takes priority over the device lookup. The device cell
            ' is empty only when both Location and AccessType_ID are null.
            If IsDBNull(row("Location")) Then
                If IsDBNull(row("AccessType_ID")) Then
                    dr_NewRow("Device") = String.Empty
                Else
                    dr_NewRow("Device") = (From dtRow In dt_Devices
                                           Where CType(dtRow("ID"), Guid) = CType(row("AccessType_ID"), Guid) Select dtRow("Name")).ElementAtOrDefault(0)
                End If
            Else
                dr_NewRow("Device") = row("Location")
            End If

            ' TransType is matched against the enum's Value as an integer to get the display name.
            dr_NewRow("Transaction") = (From dtRow In dt_Transactions
                                        Where CType(dtRow("Value"), Integer) = CInt(row("TransType")) Select dtRow("Description")).ElementAtOrDefault(0)

            ' Both name parts are required; if either is null the cell is empty rather than
            ' showing half a name. Unlike the settings lookup, middle names are never used here.
            If IsDBNull(row("GivenName")) OrElse IsDBNull(row("Surname")) Then
                dr_NewRow("Person") = String.Empty
            Else
                dr_NewRow("Person") = row("GivenName") & " " & row("Surname")
            End If

            ' A credential number whose text is "0" is handled the same as a null and shown empty.
            If IsDBNull(row("Credential_Number")) OrElse row("Credential_Number").ToString = "0" Then
                dr_NewRow("Credential") = String.Empty
            Else
                dr_NewRow("Credential") = row("Credential_Number")
            End If

            ' The stored UTC timestamp is converted back from UTC for display before going into
            ' the string column.
            dr_NewRow("TransactionDate") = Utils.ConvertDateFromUTCDate(DirectCast(row("DateTime"), Date))

            If commonOptionalFieldIDs.Count > 0 Then
                If IsDBNull(row("OptionalField1")) Then
                    dr_NewRow("OptionalField1") = String.Empty
                Else
                    dr_NewRow("OptionalField1") = row("OptionalField1")
                End If

                If commonOptionalFieldIDs.Count = 2 Then
                    If IsDBNull(row("OptionalField2")) Then
                        dr_NewRow("OptionalField2") = String.Empty
                    Else
                        dr_NewRow("OptionalField2") = row("OptionalField2")
                    End If
                End If
            End If

            ' A null Type becomes 0, so the integer column always holds a value when present.
            If includeCategory Then
                If IsDBNull(row("Type")) Then
                    dr_NewRow("AlarmType") = 0
                Else
                    dr_NewRow("AlarmType") = row("Type")
                End If
            End If

            ' NewRow only creates a row with the table's schema; it becomes part of the table only
            ' when added here.
            dt_TransactionData.Rows.Add(dr_NewRow)
        Next

        ' Transactions is added last, so with a graph the data set holds TransactionCounter first
        ' and Transactions second; consumers should reach the tables by name.
        returnValue.Tables.Add(dt_TransactionData)

        Return returnValue
    End Function

#End Region

#End Region

End Class
End Namespace
