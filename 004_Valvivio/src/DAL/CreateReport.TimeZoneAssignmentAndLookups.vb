' Loads ID-keyed lookup tables and builds two report data sets: where a time zone is assigned, and
' which credentials match a set of filters. The lookup helpers run on a connection the caller
' passes in and set the ID column as primary key so rows can be found by ID. TimeZoneAssignment
' opens its own connection and fills one four-column table from the queries for the schedule type.
' It then adds header rows whose RowType values sit just below those of the detail rows, so
' sorting by RowType puts each header above its section. TransactionsGetCredentials joins optional
' SQL fragments into one query, adding each fragment's parameter in the same branch, and turns the
' rows into credentials through CredentialFromRow.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Partial Friend Class CreateReport

#Region "Helpers"

    ''' <summary>
    ''' Fills ID and Name from every Site row using the caller's connection, so the caller owns the
    ''' connection's lifetime. Column 0 is ID because of the SELECT order, which is why the primary
    ''' key is taken by index.
    ''' </summary>
    Private Shared Function GetAllSiteNames(ByVal conn As DbConnection) As DataTable
        Dim dtSiteNames As New DataTable("SiteNames")
        Const q = "SELECT ID, Name FROM Site"
        Using comm = GetNewCommand(q, conn, 90)
            Using adapter = GetNewDataAdapter(comm, 90)
                adapter.Fill(dtSiteNames)
            End Using
        End Using
        With dtSiteNames
            ' Making ID the primary key lets callers use Rows.Find(id). A duplicate ID in the
            ' result would make this assignment throw instead of returning a table.
            .PrimaryKey = {dtSiteNames.Columns(0)}
        End With
        Return dtSiteNames
    End Function

    ''' <summary>
    ''' Same pattern as GetAllSiteNames, for the Panel table: ID and Name keyed on ID so a panel's
    ''' name can be found by its ID.
    ''' </summary>
    Private Shared Function GetPanelNames(ByVal conn As DbConnection) As DataTable
        Dim dtPanels As New DataTable("PanelNames")           'Panel names table so reports can use panel default site changes.
        Dim q = "SELECT ID, Name FROM Panel"
        Using comm = GetNewCommand(q, conn, 90)
            Using adapter = GetNewDataAdapter(comm, 90)
                adapter.Fill(dtPanels)
            End Using
        End Using
        With dtPanels
            .PrimaryKey = {dtPanels.Columns(0)}
        End With
        Return dtPanels
    End Function

    ''' <summary>
    ''' One ID-to-name table for every kind of device, so a single Rows.Find resolves an ID from any
    ''' of these tables. Readers take their door's name and carry Reader.Direction in the third
    ''' column; every other source puts 0 there. UNION drops rows that match in all three columns.
    ''' Two different rows that share an ID would both survive, and the primary key assignment below
    ''' would then throw.
    ''' </summary>
    Private Shared Function GetAllDeviceNames(ByVal conn As DbConnection) As DataTable
        Dim dtAllDevices As New DataTable("DeviceNames")
        Const q = "SELECT ID, [Name], 0 FROM TimeZone " & _
                        "UNION SELECT Reader_ID, Door.[Name], Reader.Direction " & _
                        "FROM Reader " & _
                        "INNER JOIN DoorReaders ON DoorReaders.Reader_ID = Reader.ID " & _
                        "INNER JOIN Door ON Door.ID = DoorReaders.Door_ID " & _
                        "UNION SELECT ID, [Name], 0 FROM Door " & _
                        "UNION SELECT ID, [Name], 0 FROM Input " & _
                        "UNION SELECT ID, [Name], 0 FROM AuxiliaryOutput " & _
                        "UNION SELECT ID, [Name], 0 FROM IOCB " & _
                        "UNION SELECT ID, [Name], 0 FROM [Floor] " & _
                        "UNION SELECT ID, [Name], 0 FROM IntrusionZone " & _
                        "UNION SELECT ID, [Name], 0 FROM IntrusionPartition " & _
                        "UNION SELECT ID, [Name], 0 FROM IntrusionArea " & _
                        "UNION SELECT ID, [Name], 0 FROM EPlexDoor"
        Using comm = GetNewCommand(q, conn, 90)
            Using adapter = GetNewDataAdapter(comm, ReportTimeout)  ' we noticed after translating a few get device report commands that it starts timing out at 90 seconds.
                adapter.Fill(dtAllDevices)
            End Using
        End Using
        With dtAllDevices
            .PrimaryKey = {dtAllDevices.Columns(0)}
        End With
        Return dtAllDevices
    End Function

    ''' <summary>
    ''' Starts from one row per TransactionType enum member, as built by EnumToDataTable, then
    ''' applies site-specific overrides from CustomTransactionName. The later loop reads the columns
    ''' "Value" and "Description", so the table from EnumToDataTable must have both.
    ''' </summary>
    Private Shared Function GetTransactionNames(ByVal conn As DbConnection) As DataTable

        'This query and the returned dataset include the device type
        Dim dtTransactionNames As New DataTable()
        dtTransactionNames = EnumToDataTable(GetType(TransactionType))
        ' The added DeviceType column is DBNull on every enum row. Only rows that get a custom
        ' name below receive a DeviceType.
        dtTransactionNames.Columns.Add("DeviceType", GetType(DeviceType))
        dtTransactionNames.TableName = "TransactionNames"

        'get all custom names from the database
        Dim dtCustomNames As New DataTable

        Dim q = "SELECT TransactionType, Name, DeviceType FROM CustomTransactionName"
        Using comm = Common.GetNewCommand(q, conn, 90)
            Using MDT = Common.GetNewDataAdapter(comm, 90)
                MDT.Fill(dtCustomNames)
            End Using
        End Using

        'replace default names with custom ones where necessary
        Dim drFound() As DataRow
        ' Skips the loop when there are no overrides, so the enum table is returned with its
        ' default descriptions and a null DeviceType.
        If dtCustomNames.Rows.Count > 0 Then
            For Each dr As DataRow In dtTransactionNames.Rows
                ' The filter text comes from the enum value. For example, Value 5 gives
                ' "TransactionType=5". If several custom rows share a type, only the first
                ' returned is used, for both the name and the device type.
                drFound = dtCustomNames.Select("TransactionType=" & dr.Item("Value"))
                If drFound.Length > 0 Then
                    dr.Item("Description") = drFound(0).Item("Name")
                    dr.Item("DeviceType") = drFound(0).Item("DeviceType")
                End If
            Next
        End If

        Return dtTransactionNames
    End Function

#End Region

    ''' <summary>
    ''' Returns a view sorted by RowType, then Name, with columns RowType, AssignedTo, Name and
    ''' Name2. Callers must handle Nothing, which comes back when the database is marked unreachable
    ''' or the connection fails to open. A schedule type that neither Case handles gives a view over
    ''' an empty table.
    ''' </summary>
    Friend Shared Function TimeZoneAssignment(ByVal siteID As Guid, timeZoneID As Guid, timeZoneType As ScheduleTypes) As DataView

        ' Short-circuits on the shared connection flag, which TransactionsGetCredentials sets to
        ' False when it cannot open a connection.
        If Not DatabaseState.CanConnect Then Return Nothing

        ' The column names match the aliases in the queries below, so Fill maps result columns
        ' onto these existing columns by name. The header rows added through AddRow use the same
        ' four columns.
        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn("RowType", GetType(Integer)))
        dt.Columns.Add(New DataColumn("AssignedTo", GetType(String)))
        dt.Columns.Add(New DataColumn("Name", GetType(String)))
        dt.Columns.Add(New DataColumn("Name2", GetType(String)))

        Select Case timeZoneType
            Case ScheduleTypes.ValvivioSchedule
                ' Holds the event-settings results separately, because they need their own RowType
                ' numbering before they are copied into dt.
                Dim dtEvents As New DataTable
                dtEvents.Columns.Add(New DataColumn("Name", GetType(String)))
                dtEvents.Columns.Add(New DataColumn("Name2", GetType(String)))

                'get general parameters valid for std system gtz and exception time zones - door times, reader times, lock times, auxout times etc.
                Dim q = "DECLARE @Readers TABLE (ID uniqueidentifier NOT NULL, TimeZone_ID uniqueidentifier NOT NULL, " &
                        "        Present3_ID uniqueidentifier NOT NULL, Name nvarchar(50) NOT NULL, Name2 nvarchar(50) NOT NULL); " &
                        "INSERT INTO @Readers  " &
                        vbTab & "SELECT Reader.ID, Reader.TimeZone_ID, Reader.Present3_ID, '#' + FORMAT(Reader.Number, '00') + ' - ' + Door.Name AS Name, Panel.Name AS Name2 " &
                        vbTab & "FROM Reader JOIN Panel ON Reader.Panel_ID = Panel.ID " &
                        vbTab & "JOIN DoorReaders ON Reader.ID = DoorReaders.Reader_ID " &
                        vbTab & "JOIN Door ON DoorReaders.Door_ID = Door.ID " &
                        vbTab & "WHERE Panel.Deleted = 0 AND Panel.Site_ID = @Site_ID; " &
                        "" &
                        "DECLARE @Panels TABLE (ID uniqueidentifier NOT NULL, Name nvarchar(50) NOT NULL); " &
                        "INSERT INTO @Panels " &
                        vbTab & "SELECT ID, Name FROM Panel WHERE Deleted = 0 AND Site_ID = @Site_ID; " &
                        "" &
                        "SELECT 10 AS RowType, '' AS AssignedTo, '#' + FORMAT(Door.Number, '00') + ' - ' + Door.Name AS Name, p.Name AS Name2 FROM Door JOIN @Panels p ON Door.Panel_ID = p.ID " &
                        "WHERE Door.TimeZone_ID = @TimeZone_ID " &
                        "UNION SELECT 20 AS RowType, '' AS AssignedTo, Name, Name2 FROM @Readers " &
                        "WHERE TimeZone_ID = @TimeZone_ID " &
                        "UNION SELECT 30 AS RowType, '' AS AssignedTo, '#' + FORMAT(AuxiliaryOutput.Number, '00') + ' - ' + AuxiliaryOutput.Name AS Name, p.Name AS Name2 FROM AuxiliaryOutput JOIN @Panels p ON AuxiliaryOutput.Panel_ID = p.ID " &
                        "WHERE TimeZone_ID = @TimeZone_ID " &
                        "UNION SELECT 40 AS RowType, '' AS AssignedTo, '#' + FORMAT(Input.Number, '000') + ' - ' + Input.Name AS Name, p.Name AS Name2 FROM Input JOIN @Panels p ON Input.Panel_ID = p.ID " &
                        "WHERE TimeZone_ID = @TimeZone_ID " &
                        "UNION SELECT 50 AS RowType, '' AS AssignedTo,'#' + FORMAT(IOCB.Number, '000') + ' - ' + IOCB.Name AS Name, p.Name AS Name2 FROM IOCB JOIN @Panels p ON IOCB.Panel_ID = p.ID " &
                        "WHERE TimeZone_ID = @TimeZone_ID AND [Type] = 1 " &
                        "UNION SELECT 60 AS RowType, '' AS AssignedTo,'#' + FORMAT(IOCB.Number, '000') + ' - ' + IOCB.Name AS Name, p.Name AS Name2 FROM IOCB JOIN @Panels p ON IOCB.Panel_ID = p.ID " &
                        "WHERE TimeZone_ID = @TimeZone_ID AND [Type] = 0 " &
                        "UNION SELECT 70 AS RowType, '' AS AssignedTo, '#' + FORMAT([Floor].Number, '00') + ' - ' + [Floor].Name AS Name, Bank.Name AS Name2 " &
                        "FROM [Floor] " &
                        " JOIN BankFloors ON [Floor].ID = BankFloors.Floor_ID " &
                        "JOIN Bank ON BankFloors.Bank_ID = Bank.ID " &
                        "WHERE TimeZone_ID = @TimeZone_ID AND [Floor].Deleted = 0 " &
                        "UNION SELECT 80 AS RowType, '' AS AssignedTo, '#' + FORMAT([Group].Number, '000') + ' - ' + [Group].Name AS Name, r.Name AS Name2 " &
                        "FROM DoorGroupAccessLevel JOIN @Readers r ON DoorGroupAccessLevel.Reader_ID = r.ID " &
                        "JOIN [Group] ON DoorGroupAccessLevel.Group_ID = [Group].ID " &
                        "WHERE DoorGroupAccessLevel.TimeZone_ID = @TimeZone_ID " &
                        "UNION SELECT 90 AS RowType, '' AS AssignedTo, '#' + FORMAT([Group].Number, '000') + ' - ' + [Group].Name AS Name, [Floor].Name AS Name2 " &
                        "FROM ElevatorGroupAccessLevel JOIN [Floor] ON ElevatorGroupAccessLevel.Floor_ID = [Floor].ID " &
                        "JOIN [Group] ON ElevatorGroupAccessLevel.Group_ID = [Group].ID " &
                        "WHERE ElevatorGroupAccessLevel.TimeZone_ID = @TimeZone_ID AND [Floor].Deleted = 0 " &
                        "UNION SELECT 100 AS RowType, '' AS AssignedTo, '#' + FORMAT(Door.Number, '000') + ' - ' + Door.Name AS Name, p.Name AS Name2  " &
                        "FROM Door JOIN @Panels p ON Door.Panel_ID = p.ID " &
                        "WHERE DualCustodyTimeZone_ID = @TimeZone_ID " &
                        "UNION SELECT 110 AS RowType, '' AS AssignedTo, r.Name, r.Name2 FROM Present3TimeZones  " &
                        "JOIN Present3 ON Present3TimeZones.Present3_ID = Present3.ID " &
                        "JOIN @Readers r ON Present3.ID = r.Present3_ID " &
                        "WHERE Present3TimeZones.TimeZone_ID = @TimeZone_ID; "


                'check if system uses event settings and if so include places where %system gtz is used
                Dim qSETTINGS = "IF EXISTS (SELECT TOP 1 ID FROM TransactionSettings WHERE Site_ID = @Site_ID) BEGIN" & vbTab &
                                " " & vbTab & "SELECT TransactionSettings.Name, 'CommandAction' AS Name2 " &
                                vbTab & "FROM CommandAction  " &
                                vbTab & "JOIN TransactionSettingsCommandActions ON TransactionSettingsCommandActions.CommandAction_ID = CommandAction.ID " &
                                vbTab & "JOIN TransactionSettings ON TransactionSettingsCommandActions.TransactionSettings_ID = TransactionSettings.ID " &
                                vbTab & "WHERE TimeZone_ID = @TimeZone_ID " &
                                vbTab & "UNION " &
                                vbTab & "SELECT TransactionSettings.Name, 'EmailAction' AS Name2 " &
                                vbTab & "FROM EmailAction  " &
                                vbTab & "JOIN TransactionSettingsEmailActions ON TransactionSettingsEmailActions.EmailAction_ID = EmailAction.ID " &
                                vbTab & "JOIN TransactionSettings ON TransactionSettingsEmailActions.TransactionSettings_ID = TransactionSettings.ID " &
                                vbTab & "WHERE TimeZone_ID = @TimeZone_ID " &
                                vbTab & "UNION " &
                                vbTab & "SELECT TransactionSettings.Name, 'MapAction' AS Name2 " &
                                vbTab & "FROM MapAction  " &
                                vbTab & "JOIN TransactionSettingsMapActions ON TransactionSettingsMapActions.MapAction_ID = MapAction.ID " &
                                vbTab & "JOIN TransactionSettings ON TransactionSettingsMapActions.TransactionSettings_ID = TransactionSettings.ID " &
                                vbTab & "WHERE TimeZone_ID = @TimeZone_ID " &
                                vbTab & "UNION " &
                                vbTab & "SELECT TransactionSettings.Name, 'VideoAction' AS Name2 " &
                                vbTab & "FROM VideoAction  " &
                                vbTab & "JOIN TransactionSettingsVideoActions ON TransactionSettingsVideoActions.VideoAction_ID = VideoAction.ID " &
                                vbTab & "JOIN TransactionSettings ON TransactionSettingsVideoActions.TransactionSettings_ID = TransactionSettings.ID " &
                                vbTab & "WHERE TimeZone_ID = @TimeZone_ID " &
                                vbTab & "UNION " &
                                vbTab & "SELECT TransactionSettings.Name, 'ViewFilter' AS Name2 " &
                                vbTab & "FROM ViewFilter  " &
                                vbTab & "JOIN TransactionSettingsViewFilters ON TransactionSettingsViewFilters.ViewFilter_ID = ViewFilter.ID " &
                                vbTab & "JOIN TransactionSettings ON TransactionSettingsViewFilters.TransactionSettings_ID = TransactionSettings.ID " &
                                vbTab & "WHERE TimeZone_ID = @TimeZone_ID " &
                                vbTab & "UNION " &
                                vbTab & "SELECT TransactionSettings.Name, 'Escalation' AS Name2 " &
                                vbTab & "FROM Escalation     " &
                                "JOIN TransactionSettingsEscalations ON TransactionSettingsEscalations.Escalation_ID = Escalation.ID " &
                                vbTab & "JOIN TransactionSettings ON TransactionSettingsEscalations.TransactionSettings_ID = TransactionSettings.ID " &
                                vbTab & "WHERE TimeZone_ID = @TimeZone_ID " &
                                vbTab & "UNION " &
                                vbTab & "SELECT TransactionSettings.Name, 'LoggingFilter' AS Name2 " &
                                vbTab & "FROM LoggingFilter  " &
                                vbTab & "JOIN TransactionSettings ON LoggingFilter.TransactionSettings_ID = TransactionSettings.ID " &
                                vbTab & "WHERE TimeZone_ID = @TimeZone_ID " &
                                "   ORDER BY Name " &
                                "END;"

                'execute queries!
                Using conn = GetNewConnection()
                    ' Both queries in this Case run on this one connection. If it cannot be
                    ' opened, the method returns Nothing rather than a partial report.
                    If Not OpenConnection(conn) Then Return Nothing
                    ' The batch first loads @Readers and @Panels with only non-deleted panels of
                    ' the site. It then unions detail rows tagged by category: 10 doors, 20
                    ' readers, 30 auxiliary outputs, 40 inputs, 50 and 60 IOCB rows with Type 1
                    ' and 0, 70 floors, 80 door group access, 90 elevator group access, 100 dual
                    ' custody doors, 110 Present3 readers. For example, door 7 named Lobby on
                    ' panel ACU1 gives (10, '', '#07 - Lobby', 'ACU1'). UNION also merges rows
                    ' that have the same display name and Name2.
                    Using comm = GetNewCommand(q, conn, 90)
                        ' @Site_ID is used only to fill the two table variables. Floor and
                        ' elevator rows do not join through @Panels, so only the time zone and the
                        ' Deleted flag filter them.
                        comm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                        comm.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, timeZoneID))
                        Using ad = GetNewDataAdapter(comm, ReportTimeout)  ' we noticed after translating a few get device report commands that it starts timing out at 90 seconds.
                            ad.Fill(dt)
                        End Using
                    End Using
                    ' Inside the IF EXISTS batch, the site only decides whether the lookup runs at
                    ' all. The unioned selects match on time zone alone and return each settings
                    ' name with the kind of action that uses the time zone. When the site has no
                    ' TransactionSettings, dtEvents stays empty and the EventSettings section
                    ' below is skipped.
                    Using commE = GetNewCommand(qSETTINGS, conn, 90)
                        commE.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                        commE.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, timeZoneID))
                        Using adE = GetNewDataAdapter(commE, ReportTimeout)  ' we noticed after translating a few get device report commands that it starts timing out at 90 seconds.
                            adE.Fill(dtEvents)
                        End Using
                    End Using
                End Using

                'add category header rows based on the row types returned above, disregarding the first row index, which is [TimeZoneAssignment]
                If dt.Select("RowType >= 10 AND RowType <= 70").Count > 0 Then
                    ' RowType 1 sorts above every detail row, so one overall title heads the
                    ' device sections 10 to 70. The later sections each get their own title
                    ' instead.
                    AddRow(dt, 1, "TimeZoneAssignment", String.Empty, String.Empty)
                End If
                If dt.Select("RowType = 10").Count > 0 Then
                    ' Each header takes the detail RowType minus 1, so the Door/ACU column
                    ' captions sort just above the door rows of type 10.
                    AddRow(dt, 9, String.Empty, "Door", "ACU")
                End If
                If dt.Select("RowType = 20").Count > 0 Then
                    AddRow(dt, 19, String.Empty, "Reader", "ACU")
                End If
                If dt.Select("RowType = 30").Count > 0 Then
                    AddRow(dt, 29, String.Empty, "AuxiliaryOutput", "ACU")
                End If
                If dt.Select("RowType = 40").Count > 0 Then
                    AddRow(dt, 39, String.Empty, "Input", "ACU")
                End If

                If dt.Select("RowType = 50").Count > 0 Then
                    AddRow(dt, 49, String.Empty, "IOCBInput", "ACU")
                End If
                If dt.Select("RowType = 60").Count > 0 Then
                    AddRow(dt, 59, String.Empty, "IOCBOutput", "ACU")
                End If
                If dt.Select("RowType = 70").Count > 0 Then
                    AddRow(dt, 69, String.Empty, "Floor", "Bank")
                End If
                If dt.Select("RowType = 80").Count > 0 Then
                    ' Sections from 80 up use two header rows: a title at detail type minus 3 and
                    ' column captions at minus 1. With door group rows present, the sorted view
                    ' reads 77 "DoorGroupAccess", 79 "Group | Reader", then the 80 rows.
                    AddRow(dt, 77, "DoorGroupAccess", String.Empty, String.Empty)
                    AddRow(dt, 79, String.Empty, "Group", "Reader")
                End If
                If dt.Select("RowType = 90").Count > 0 Then
                    AddRow(dt, 87, "ElevatorGroupAccess", String.Empty, String.Empty)
                    AddRow(dt, 89, String.Empty, "Group", "Floor")
                End If
                If dt.Select("RowType = 100").Count > 0 Then
                    AddRow(dt, 97, "DualCustody", String.Empty, String.Empty)
                    AddRow(dt, 99, String.Empty, "Door", "ACU")
                End If
                If dt.Select("RowType = 110").Count > 0 Then
                    AddRow(dt, 107, "Present3", String.Empty, String.Empty)
                    AddRow(dt, 109, String.Empty, "Reader", "ACU")
                End If
                ' The event section follows every device section: title at 115 and caption row at
                ' 116, both built from String.Empty for Name and Name2. The detail rows then start
                ' at 118.
                If dtEvents.Rows.Count > 0 Then
                    AddRow(dt, 115, "EventSettings", String.Empty, String.Empty)
                    AddRow(dt, 116, String.Empty, String.Empty, String.Empty)

                    ' Each event row gets its own RowType, stepping by 2: three rows become 118,
                    ' 120 and 122. Because the types are distinct, the final sort keeps the
                    ' query's ORDER BY Name order instead of re-sorting by Name. AssignedTo stays
                    ' DBNull on these rows.
                    Dim a = 118
                    Dim dr As DataRow
                    Dim firstName2 As String = CStr(dtEvents.Rows(0).Item("Name2"))
                    For Each drI As DataRow In dtEvents.Rows
                        Dim drII As DataRow = drI
                        dr = dt.NewRow()
                        dr.Item("RowType") = a
                        dr.Item("Name") = drII.Item("Name")
                        ' Name2 holds the action kind, such as "EmailAction", from the query. It
                        ' is passed to GetResource the way header text is in AddRow.
                        dr.Item("Name2") = GetResource(CStr(drII.Item("Name2")))
                        dt.Rows.Add(dr)
                        a += 2
                    Next
                End If

            ' For EPlex schedules, RowType 4 rows list each EPlex door with the group ("#NNN -
            ' name") that reaches it through this time zone. RowType 8 rows list door groups that
            ' have this time zone in DoorGroupSchedules.
            Case ScheduleTypes.EPlexSchedule

                'only the standard tz for eplex can be assigned to door groups and only within eplex group access levels.
                Dim qEpl As String = "SELECT 4 AS RowType, '' AS AssignedTo, EPlexDoor.Name, '#'+FORMAT([Group].Number, '000')+' - '+[Group].Name AS Name2 " &
                                     "FROM EPlexGroupAccessLevel " &
                                     "JOIN EPlexDoor ON EPlexGroupAccessLevel.EPlexDoor_ID = EPlexDoor.ID " &
                                     "JOIN [Group] ON EPlexGroupAccessLevel.Group_ID = [Group].ID WHERE EPlexGroupAccessLevel.TimeZone_ID = @TimeZone_ID"

                ' Returns only three columns, so Name2 stays DBNull on RowType 8 rows.
                Dim qEpGr = "SELECT 8 AS RowType, '' AS AssignedTo, DoorGroup.Name FROM DoorGroupSchedules JOIN DoorGroup ON DoorGroupSchedules.DoorGroup_ID = DoorGroup.ID WHERE TimeZone_ID = @TimeZone_ID"

                'execute queries!
                Using conn = GetNewConnection()
                    ' Same contract as the other Case: if the connection does not open, the method
                    ' returns Nothing.
                    If Not OpenConnection(conn) Then Return Nothing
                    Using comm = GetNewCommand(qEpl, conn, 90)
                        comm.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, timeZoneID))
                        Using ad = GetNewDataAdapter(comm, ReportTimeout)  ' we noticed after translating a few get device report commands that it starts timing out at 90 seconds.
                            ad.Fill(dt)
                        End Using
                    End Using
                    Using commI = GetNewCommand(qEpGr, conn, 90)
                        commI.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, timeZoneID))
                        Using adI = GetNewDataAdapter(commI, ReportTimeout)  ' we noticed after translating a few get device report commands that it starts timing out at 90 seconds.
                            ' The second Fill adds its rows to the same dt, after the type 4 rows.
                            adI.Fill(dt)
                        End Using
                    End Using
                End Using

                'add category header rows based on the row types returned above, disregarding the first row index, which is [TimeZoneAssignment]
                If dt.Select("RowType=4").Count > 0 Then
                    ' The same title and caption layout as the other Case: 1 and 3 head the type 4
                    ' rows, 5 and 7 head the type 8 rows.
                    AddRow(dt, 1, "EPlexGroupAccessLevel", String.Empty, String.Empty)
                    AddRow(dt, 3, String.Empty, "EPlexDoor", "EPlexDoorGroup")
                End If
                If dt.Select("RowType=8").Count > 0 Then
                    AddRow(dt, 5, "EPlexDoorGroupSchedule", String.Empty, String.Empty)
                    AddRow(dt, 7, String.Empty, "EPlexDoorGroup", String.Empty)
                End If

        End Select

        Dim dv As New DataView(dt)
        ' RowType orders the sections and puts each header above its rows. Name orders rows within
        ' a type. Numbers are zero-padded in the SQL, so this string sort follows numeric order up
        ' to the pad width: "#07" sorts before "#12", while "#7" would sort after it.
        dv.Sort = "RowType ASC, Name ASC"
        Return dv
    End Function

    ''' <summary>
    ''' 2700 added columns to this data table, so that it can be treated uniformly with timezone assignment report in the caller
    ''' no new sql joins or queries have been added.
    ''' </summary>
    Private Shared Sub AddRow(ByRef dt As DataTable, rowType As Integer, assignedTo As String, name As String, name2 As String)
        ' The three text values all pass through GetResource, so callers pass resource keys such
        ' as "Door" or "TimeZoneAssignment" rather than display text.
        Dim dr = dt.NewRow()
        dr.Item("RowType") = rowType
        dr.Item("AssignedTo") = GetResource(assignedTo)
        dr.Item("Name") = GetResource(name)
        dr.Item("Name2") = GetResource(name2)
        dt.Rows.Add(dr)
    End Sub

    ''' <summary>
    ''' Get a list of credentials that are active or inactive on the current site
    ''' </summary>
    Friend Shared Function TransactionsGetCredentials(ByVal siteID As Guid, principalID As Guid, sessionID As Guid, ByVal activeOnly As Boolean, ByVal includeDeleted As Boolean, Optional ByVal credentialFilter As String = Nothing, Optional ByVal groupFilter As String = Nothing) As IEnumerable(Of Valvivio.Credential)

        ' Returns an empty sequence rather than Nothing, so callers can always enumerate the
        ' result.
        If Not DatabaseState.CanConnect Then Return Enumerable.Empty(Of Valvivio.Credential)
        Dim ds As New DataSet

        ' The command is built before any connection exists. Each optional SQL fragment adds its
        ' parameter in the same branch, so every placeholder in the final text has a value.
        Using MCOMM = GetNewCommand(90)
            Dim CSite$ = String.Empty
            Dim CSiteF$ = String.Empty
            ' An empty siteID means the sites the principal has as working sites in this session.
            ' Without includeDeleted, a credential needs a matching working-site row for that
            ' principal and session. With includeDeleted, rows where the LEFT JOIN found no
            ' working-site row are also accepted.
            If siteID = Guid.Empty Then
                CSite = "LEFT JOIN ValvivioPrincipalWorkingSites ON ValvivioPrincipalWorkingSites.Site_ID = CredentialSettingsBySite.Site_ID"
                If includeDeleted Then
                    CSiteF = "((ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @PrincipalID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID) OR ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID IS NULL)"
                Else
                    CSiteF = "ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @PrincipalID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID"
                End If
                MCOMM.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, principalID))
                MCOMM.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, sessionID))
            Else
                ' For a specific site, includeDeleted also accepts credentials with no
                ' CredentialSettingsBySite row, because that LEFT JOIN leaves Site_ID null.
                If includeDeleted Then
                    CSiteF = "(CredentialSettingsBySite.Site_ID = @SiteID OR CredentialSettingsBySite.Site_ID IS NULL)"
                Else
                    CSiteF = "CredentialSettingsBySite.Site_ID = @SiteID"
                End If
                MCOMM.Parameters.Add(CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, siteID))
            End If

            Dim CNCRED$ = String.Empty
            ' The first character sets the match mode: "^12" becomes "12%" (starts with), "~12"
            ' becomes "%12" (ends with), and "12" becomes "%12%" (contains). Other LIKE wildcards
            ' in the text are passed through as pattern characters.
            If Not String.IsNullOrEmpty(credentialFilter) Then
                CNCRED = "AND [Credential].Number LIKE @Number"
                Select Case Left(credentialFilter, 1)
                    Case "^" : MCOMM.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.NVarChar, 51, Right(credentialFilter, credentialFilter.Length - 1) & "%"))
                    Case "~" : MCOMM.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.NVarChar, 51, "%" & Right(credentialFilter, credentialFilter.Length - 1)))
                    Case Else : MCOMM.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.NVarChar, 52, "%" & credentialFilter & "%"))
                End Select
            End If

            Dim CNG1$ = String.Empty
            Dim CNG2$ = String.Empty
            ' A group filter adds inner joins through CredentialSiteGroups to Group, so
            ' credentials with no group membership drop out. The same ^ and ~ rules apply to the
            ' group name.
            If Not String.IsNullOrEmpty(groupFilter) Then
                CNG2 = "AND [Group].Name LIKE @Name"
                CNG1 = "JOIN CredentialSiteGroups ON CredentialSiteGroups.Credential_ID = PersonCredentialsHistory.Credential_ID JOIN [Group] ON [Group].ID = CredentialSiteGroups.Group_ID "
                Select Case Left(groupFilter, 1)
                    Case "^" : MCOMM.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 51, Right(groupFilter, groupFilter.Length - 1) & "%"))
                    Case "~" : MCOMM.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 51, "%" & Right(groupFilter, groupFilter.Length - 1)))
                    Case Else : MCOMM.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 52, "%" & groupFilter & "%"))
                End Select
            End If

            Dim C1$ = String.Empty
            ' Optional clauses start with AND, so each one can follow the site condition directly.
            If activeOnly Then
                C1 = "AND [Credential].IsActive = 1"
            End If

            Dim C2$ = String.Empty
            ' Deleted credentials are removed here unless includeDeleted is set, in which case the
            ' site conditions above are also widened to null matches.
            If Not includeDeleted Then
                C2 = "AND [Credential].Deleted = 0"
            End If

            ' {0} and {1} are joins and {2} is the site condition. The site condition is never
            ' empty, so the WHERE clause is always valid. The inner join to
            ' PersonCredentialsHistory keeps only credentials with history rows. DISTINCT
            ' collapses the duplicate credential rows that the history, group and site joins
            ' create.
            Dim q = String.Format("SELECT DISTINCT [Credential].* FROM [Credential] LEFT JOIN CredentialSettingsBySite ON [Credential].ID = CredentialSettingsBySite.Credential_ID JOIN PersonCredentialsHistory ON PersonCredentialsHistory.Credential_ID = [Credential].ID {0} {1} WHERE {2} {3} {4} {5} {6}", CSite, CNG1, CSiteF, CNCRED, CNG2, C1, C2)
            MCOMM.CommandText = q

            Using DB = GetNewConnection()
                MCOMM.Connection = DB
                ' If opening fails, the error is logged and the shared flag is cleared.
                ' TimeZoneAssignment and later calls of this method then return early at their
                ' first check.
                Try
                    DB.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return Enumerable.Empty(Of Valvivio.Credential)
                End Try

                ' The DataSet is fully loaded before the connection is disposed. The
                ' CredentialFromRow projection that follows is deferred, but it only reads the
                ' DataSet, not the closed connection.
                Using MADAP = GetNewDataAdapter(MCOMM, ReportTimeout)
                    MADAP.Fill(ds)
                End Using

            End Using
        End Using

        ' Convert the rows to credentials
        Return ds.Tables(0).AsEnumerable().Select(AddressOf CredentialFromRow)

    End Function

End Class
End Namespace
