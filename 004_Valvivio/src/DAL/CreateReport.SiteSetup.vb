' Gathers one site's configuration into a single DataSet for a setup report. It runs one
' parameterised query per section over a single open connection, and each query fills a named
' DataTable. The Site table is always filled. Every other table is filled only when its section's
' flag, or a related schedule flag, is True, so a caller must check that a table exists before
' reading it. Tables that belong together share key columns such as PanelID, BankID, GroupID and
' ReaderID, so a report can nest child rows under their parents. Nothing is returned when the
' database is already flagged unreachable or the connection fails to open.
Imports Valvivio.Enums, Valvivio.Structures, GenericToolBox, EPLEXKnownObjects, Valvivio.Objects, System.Data.SqlClient

Namespace DAL
Partial Friend Class CreateReport

#Region "Site Setup Report"

    ''' <summary>
    ''' Each Boolean switches on one report section. Several sections share a table: Doors, Readers,
    ''' AuxiliaryOutputs, Inputs, IOCBs and BankFloors are also loaded for their matching schedule
    ''' flags, and GALGroups is loaded for either GAL flag. The result is Nothing, not an empty
    ''' DataSet, when no connection can be made, so callers must handle both outcomes.
    ''' </summary>
    Friend Shared Function SiteSetup(ByVal siteID As Guid,
                                ByVal usersSelected As Boolean,
                                ByVal panelsSelected As Boolean,
                                ByVal doorsSelected As Boolean,
                                ByVal readersSelected As Boolean,
                                ByVal auxiliaryOutputsSelected As Boolean,
                                ByVal inputsSelected As Boolean,
                                ByVal iocbInputsSelected As Boolean,
                                ByVal iocbOutputsSelected As Boolean,
                                ByVal iocbRulesSelected As Boolean,
                                ByVal globalIOsSelected As Boolean,
                                ByVal banksSelected As Boolean,
                                ByVal schedulesSelected As Boolean,
                                ByVal doorSchedulesSelected As Boolean,
                                ByVal readerSchedulesSelected As Boolean,
                                ByVal auxiliaryOutputSchedulesSelected As Boolean,
                                ByVal inputSchedulesSelected As Boolean,
                                ByVal iocbInputSchedulesSelected As Boolean,
                                ByVal iocbOutputSchedulesSelected As Boolean,
                                ByVal floorSchedulesSelected As Boolean,
                                ByVal groupsSelected As Boolean,
                                ByVal doorGALsSelected As Boolean,
                                ByVal elevatorGALsSelected As Boolean,
                                ByVal present3Selected As Boolean,
                                ByVal holidaysSelected As Boolean) As DataSet

        ' The shared CanConnect flag works as a circuit breaker. After a failed open clears it,
        ' this call and later ones return Nothing at once without touching the database, for as
        ' long as the flag stays False.
        If Not DbExtensions.DatabaseState.CanConnect Then Return Nothing
        Dim sql As String

        ' Each Fill below adds a table to this DataSet under the name given as its second
        ' argument, creating the table if it is not there yet.
        Dim ds As New DataSet
        ' The connection is opened once and stays open for every query. Because Fill leaves an
        ' already-open connection open, each adapter reuses it instead of opening and closing its
        ' own. The Using block disposes it when the method ends, including when a query throws.
        Using conn = Common.GetNewConnection(True)
            Try
                ' Only this open is guarded. An exception from any later Fill is not caught in
                ' this method, so it propagates to the caller after the connection is disposed.
                conn.Open()
            Catch doh As Exception
                ErrorManagement.LogError(doh.ToString)
                ' Clearing the flag makes the first check above short-circuit on later calls, so a
                ' dead server is not retried on every report.
                DbExtensions.DatabaseState.CanConnect = False
                Return Nothing
            End Try

            'Site
            '-----------------------------------------------------------------------------------------------------------------------------------------
            sql = "SELECT [Site].*, TimeZone.Name AS TimeZoneName, ValvivioImage.Contents " & _
                "FROM [Site] " & _
                "LEFT JOIN TimeZone ON TimeZone.ID = [Site].DefaultTimeZone_ID " & _
                "LEFT JOIN ImageLookup ON ImageLookup.ObjectID = [Site].ID " & _
                "LEFT JOIN ValvivioImage ON ValvivioImage.ID = ImageLookup.ValvivioImage_ID " & _
                "WHERE [Site].ID = @ID"
            ' The LEFT JOINs keep the site row when it has no default time zone or no image,
            ' leaving TimeZoneName and Contents null. If the site has two ImageLookup rows, the
            ' site row appears twice. An unknown siteID gives an empty Site table rather than
            ' Nothing.
            Using command = Common.GetNewCommand(sql, conn, 90)
                ' Every query binds siteID as a uniqueidentifier parameter named @ID, and a fresh
                ' parameter is created for each command.
                command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                    da.Fill(ds, "Site")
                End Using
            End Using

            'Users
            '-----------------------------------------------------------------------------------------------------------------------------------------
            If usersSelected Then
                ' The role join is an outer join that matches only the two named roles, so every
                ' undeleted user linked to the site appears at least once. For example, a user
                ' with no such role gives one row with Role null, and a user holding both Master
                ' and Administrator gives two rows.
                sql = "SELECT ValvivioPrincipal.*, ValvivioPrincipalRoles.Role " & _
                    "FROM ValvivioPrincipal " & _
                    "INNER JOIN ValvivioPrincipalSites ON ValvivioPrincipalSites.ValvivioPrincipal_ID = ValvivioPrincipal.ID " & _
                    "LEFT OUTER JOIN ValvivioPrincipalRoles ON ValvivioPrincipalRoles.ValvivioPrincipal_ID = ValvivioPrincipal.ID AND " & _
                         "     (ValvivioPrincipalRoles.Role ='Master' OR ValvivioPrincipalRoles.Role ='Administrator') " & _
                    "WHERE ValvivioPrincipalSites.Site_ID = @ID AND ValvivioPrincipal.Deleted = 0"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "Users")
                    End Using
                End Using
            End If

            'Panels
            '-----------------------------------------------------------------------------------------------------------------------------------------
            If panelsSelected Then
                ' Panel.*, AntiPassback.* and CommunicationServers.* all bring columns with the
                ' same names, such as ID. Fill keeps the first and renames later duplicates with a
                ' numeric suffix, so the aliases PanelID and CommsName give fixed names to the
                ' panel's ID and the server's name. The self-join alias p supplies
                ' MasterSerialNumber, which is null for a panel with no comms master.
                sql = "SELECT Panel.*, " & _
                "Panel.ID AS PanelID, " & _
                "p.SerialNumber AS MasterSerialNumber, " & _
                "AntiPassback.*, " & _
                "CommunicationServers.*, " & _
                "CommunicationServers.Name AS CommsName " & _
                "FROM Panel " & _
                "LEFT OUTER JOIN ACU ON ACU.Panel_ID = Panel.ID " & _
                "LEFT OUTER JOIN AntiPassback ON AntiPassback.ID = ACU.AntiPassback_ID " & _
                "LEFT OUTER JOIN Panel p ON p.ID = Panel.CommsMasterPanel_ID " & _
                "LEFT OUTER JOIN CommunicationServers ON CommunicationServers.ID = Panel.CommsLocation " & _
                "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
                "ORDER BY CommunicationServers.ID, CommsIPAddress, CommsPort, Panel.Name"
                ' The ORDER BY sorts by comms server, then address, then port, then name, so
                ' panels that share a communication line come out next to each other.
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "Panels")
                    End Using
                End Using

                ' This reaches groups through anti-passback, then ACU, then panel, and tags each
                ' row with PanelID so it can be matched to Panels.PanelID. For example, group 5 on
                ' an anti-passback record used by ACUs on two panels gives two rows, one per
                ' panel. A panel with no ACU or anti-passback contributes no rows.
                sql = "SELECT [Group].Number, [Group].Name, Panel.ID AS PanelID " & _
                    "FROM [Group] " & _
                    "INNER JOIN AntiPassbackGroups ON AntiPassbackGroups.Group_ID = [Group].ID " & _
                    "INNER JOIN AntiPassback ON AntiPassback.ID = AntiPassbackGroups.AntiPassback_ID " & _
                    "INNER JOIN ACU ON ACU.AntiPassback_ID = AntiPassback.ID " & _
                    "INNER JOIN Panel ON Panel.ID = ACU.Panel_ID " & _
                    "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
                    "ORDER BY [Group].Number"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "ExecutiveGroups")
                    End Using
                End Using
            End If

            'Doors
            '-----------------------------------------------------------------------------------------------------------------------------------------
            If doorsSelected OrElse doorSchedulesSelected Then
                ' Doors are loaded for the door section or the door schedule section. The inner
                ' joins drop any door whose Panel or TimeZone row is missing. AuxiliaryOutput is
                ' joined twice, under the aliases DHO and FEO, so the held-open output and the
                ' forced-entry output each get their own name column.
                sql = "SELECT Door.*, " & _
                    "Panel.Name AS PanelName, " & _
                    "FEO.Name as FEOName, " & _
                    "DHO.Name AS DHOName, " & _
                    "[TimeZone].Name AS TimeZoneName " & _
                    "FROM Door " & _
                    "INNER JOIN Panel ON Panel.ID = Door.Panel_ID " & _
                    "INNER JOIN [TimeZone] ON [TimeZone].ID = Door.TimeZone_ID " & _
                    "LEFT OUTER JOIN AuxiliaryOutput DHO ON DHO.ID = Door.DoorHeldOpenOutput_ID " & _
                    "LEFT OUTER JOIN AuxiliaryOutput FEO ON FEO.ID = Door.ForcedEntryOutput_ID " & _
                    "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
                    "ORDER BY Panel.Name, Door.Number"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "Doors")
                    End Using
                End Using
            End If

            ' Both the EPlex door and its door group must be undeleted. The Gateway join is an
            ' outer join, so GatewayName is null for a door without a gateway.
            If doorsSelected Then
                'EPlex Doors
                '-----------------------------------------------------------------------------------------------------------------------------------------
                sql = "SELECT EPlexDoor.*, " _
            & "DoorGroup.Name AS DG_Name, " _
            & "Gateway.Name AS GatewayName " _
            & "FROM EPlexDoor " _
            & "INNER JOIN DoorGroup ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " _
            & "LEFT JOIN Gateway ON Gateway.ID = EPlexDoor.Gateway_ID " _
            & "WHERE DoorGroup.Site_ID = @ID AND EPlexDoor.Deleted = 0 " _
             & "AND DoorGroup.Deleted = 0 " _
            & "ORDER BY DoorGroup.Name, EPlexDoor.Name"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "EPLexDoors")
                    End Using
                End Using
            End If

            ' These two tables run only for door schedules. DGS.* includes DoorGroup_ID, which
            ' matches DoorGroups.ID, so schedule rows can be grouped under their door group. A
            ' door group with no schedule rows appears in DoorGroups but adds nothing to
            ' DoorGroupSchedules.
            If doorSchedulesSelected Then

                '-----------DoorGroups------------------------------------------------
                sql = "SELECT ID, " _
               & "Name AS DG_Name " _
               & "FROM DoorGroup " _
               & "WHERE Deleted = 0 " _
               & "AND Site_ID = @ID " _
               & "ORDER BY Name "

                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "DoorGroups")
                    End Using
                End Using

                '------------DoorGroupSchedules----------------------------------------
                sql = "SELECT TZ.Name AS TZ_Name, " _
                & "DGS.* " _
    & "FROM DoorGroup DG " _
    & "INNER JOIN DoorGroupSchedules DGS ON DGS.DoorGroup_ID = DG.ID " _
    & "INNER JOIN [TimeZone] TZ ON TZ.ID = DGS.TimeZone_ID " _
    & "WHERE DG.Deleted = 0 " _
    & "AND DG.Site_ID = @ID " _
    & "ORDER BY DG.Name, TZ.Name"

                ' The inner join on TZ drops any schedule row whose TimeZone_ID has no matching
                ' time zone.
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "DoorGroupSchedules")
                    End Using
                End Using
            End If
            'Readers
            '-----------------------------------------------------------------------------------------------------------------------------------------
            If readersSelected OrElse readerSchedulesSelected Then
                ' The door link is a LEFT JOIN, so a reader with no door is kept with DoorName
                ' null. A reader linked to two doors gives two rows. The panel and time zone joins
                ' are inner joins, so a reader is dropped if either is missing.
                sql = "SELECT Reader.*, " & _
                      "Reader.ID AS ReaderID, " & _
                      "Reader.TimeZone_ID, " & _
                      "Door.Name AS DoorName, " & _
                      "Panel.Name AS PanelName, " & _
                      "[TimeZone].Name AS TimeZoneName " & _
                      "FROM Reader " & _
                      "LEFT JOIN DoorReaders ON DoorReaders.Reader_ID = Reader.ID " & _
                      "LEFT JOIN Door ON Door.ID = DoorReaders.Door_ID " & _
                      "INNER JOIN Panel ON Panel.ID = Reader.Panel_ID " & _
                      "INNER JOIN [TimeZone] ON [TimeZone].ID = Reader.TimeZone_ID " & _
                      "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
                      "ORDER BY Panel.Name, Reader.Number"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "Readers")
                    End Using
                End Using
            End If

            'AuxiliaryOutputs
            '-----------------------------------------------------------------------------------------------------------------------------------------
            If auxiliaryOutputsSelected OrElse auxiliaryOutputSchedulesSelected Then
                ' Auxiliary outputs follow the same pattern as doors and readers. They are limited
                ' to undeleted panels of the site, need a matching time zone, and are ordered by
                ' panel name and then output number.
                sql = "SELECT AuxiliaryOutput.*, Panel.Name AS PanelName, " &
                      "[TimeZone].Name AS TimeZoneName " &
                      "FROM AuxiliaryOutput " &
                      "INNER JOIN Panel ON Panel.ID = AuxiliaryOutput.Panel_ID " &
                      "INNER JOIN [TimeZone] ON [TimeZone].ID = AuxiliaryOutput.TimeZone_ID " &
                      "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " &
                      "ORDER BY Panel.Name, AuxiliaryOutput.Number"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "AuxiliaryOutputs")
                    End Using
                End Using
            End If

            '-----------------------------------------------------------------------------------------------------------------------------------------
            If inputsSelected OrElse inputSchedulesSelected Then

                ' The query starts from Panel and requires a time zone for each input. The
                ' assigned output is an outer join, so OutputNumber and OutputName are null for an
                ' input with no assigned output.
                sql = "SELECT Input.*, AuxiliaryOutput.Number AS OutputNumber, " & _
                      "AuxiliaryOutput.Name AS OutputName, Panel.Name AS PanelName, " & _
                      "[TimeZone].Name AS TimeZoneName " & _
                      "FROM Panel " & _
                      "INNER JOIN Input ON Input.Panel_ID = Panel.ID " & _
                      "LEFT OUTER JOIN AuxiliaryOutput ON AuxiliaryOutput.ID = Input.AssignedOutput_ID " & _
                      "INNER JOIN [TimeZone] ON [TimeZone].ID = Input.TimeZone_ID " & _
                      "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
                      "ORDER BY Panel.Name, Input.Number"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "Inputs")
                    End Using
                End Using
            End If

            'IOCBs
            '-----------------------------------------------------------------------------------------------------------------------------------------
            If iocbInputsSelected OrElse iocbInputSchedulesSelected Or iocbOutputsSelected OrElse iocbOutputSchedulesSelected Then
                ' A single IOCBs table serves all four IOCB input and output flags, so the input
                ' and output sections both read from the same rows.
                sql = "SELECT IOCB.*, Panel.Name AS PanelName, " & _
                      "[TimeZone].Name AS TimeZoneName " & _
                      "FROM IOCB " & _
                      "INNER JOIN Panel ON Panel.ID = IOCB.Panel_ID " & _
                      "INNER JOIN [TimeZone] ON [TimeZone].ID = IOCB.TimeZone_ID " & _
                      "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
                      "ORDER BY Panel.Name, IOCB.Number"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "IOCBs")
                    End Using
                End Using
            End If

            'IOCB Rules
            '-----------------------------------------------------------------------------------------------------------------------------------------
            If iocbRulesSelected Then
                ' Each correlated subquery turns an IOCB ID into a name. A rule with no secondary
                ' input gets a null SIIOCB. The extra inner join on IOCB exists only to order by
                ' the primary input's number, and it also drops any rule whose primary input
                ' matches no IOCB. The panel's name comes through unaliased, as Name.
                sql = "SELECT IOCBRule.InputOperator, IOCBRule.Mode, Panel.Name, " & _
                  "(SELECT IOCB.Name FROM IOCB WHERE IOCB.ID = IOCBRule.PrimaryInput_ID) AS PIIOCB, " & _
                  "(SELECT IOCB.Name FROM IOCB WHERE IOCB.ID = IOCBRule.SecondaryInput_ID) AS SIIOCB, " & _
                  "(SELECT IOCB.Name FROM IOCB WHERE IOCB.ID = IOCBRule.Output_ID) AS OutIOCB " & _
                  "FROM IOCBRule " & _
                  "INNER JOIN Panel ON Panel.ID = IOCBRule.Panel_ID " & _
                  "INNER JOIN IOCB ON IOCB.ID = IOCBRule.PrimaryInput_ID " & _
                  "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
                  "ORDER BY Panel.Name, IOCB.Number"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "IOCBRules")
                    End Using
                End Using
            End If

            'Global IOs
            '-----------------------------------------------------------------------------------------------------------------------------------------
            If globalIOsSelected Then
                ' The input ID is looked up in Door, IOCB and Input, and the output ID in IOCB and
                ' AuxiliaryOutput. Whichever table holds the ID supplies a name, and the others
                ' give null. For example, a rule whose input is a door gets DoorName filled while
                ' IOCBInName and InputName stay null. Panel is the rule's own panel and PanelOut
                ' is its output panel, and both must be undeleted for the rule to appear.
                sql = "SELECT Panel.Name as PanelName, " _
                          & "PanelOut.Name AS PanelOutName, " _
                          & "(SELECT Door.Name FROM Door WHERE IORule.Input_ID = Door.ID) AS DoorName, " _
                          & "(SELECT IOCB.Name FROM IOCB WHERE IORule.Input_ID = IOCB.ID) AS IOCBInName, " _
                          & "(SELECT Input.Name FROM Input WHERE IORule.Input_ID = Input.ID) AS InputName, " _
                          & "(SELECT IOCB.Name FROM IOCB WHERE IORule.Output_ID = IOCB.ID) AS IOCBOutName, " _
                          & "(SELECT AuxiliaryOutput.Name FROM AuxiliaryOutput WHERE IORule.Output_ID = AuxiliaryOutput.ID) AS AOName " _
                          & "FROM IORule " _
                          & "INNER JOIN Panel ON Panel.ID = IORule.Panel_ID " _
                          & "INNER JOIN Panel PanelOut ON PanelOut.ID = IORule.OutputPanel_ID " _
                          & "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " _
                          & "AND PanelOut.Deleted = 0 " _
                          & "ORDER BY Panel.Name, PanelOut.Name"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "GlobalIOs")
                    End Using
                End Using
            End If

            'Banks
            '-----------------------------------------------------------------------------------------------------------------------------------------
            If banksSelected OrElse floorSchedulesSelected Then
                ' Banks and BankECUs are loaded only for the banks section. BankFloors, further
                ' down, is loaded for either banks or floor schedules.
                If banksSelected Then
                    sql = "SELECT Bank.Name, Bank.ID AS BankID " & _
                          "FROM Bank " & _
                          "WHERE Site_ID = @ID AND Bank.Deleted = 0 " & _
                          "ORDER BY Bank.Name"
                    Using command = Common.GetNewCommand(sql, conn, 90)
                        command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                        Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                            da.Fill(ds, "Banks")
                        End Using
                    End Using

                    ' Rows carry BankID so each panel can be nested under its bank in the Banks
                    ' table. Only undeleted ECUs of undeleted banks are included, and a bank with
                    ' no ECU adds no rows here.
                    sql = "SELECT Panel.Name, Panel.SerialNumber, Panel.[Type] AS PanelType, Bank.ID AS BankID " & _
                          "FROM Bank " & _
                          "INNER JOIN ECU ON ECU.Bank_ID = Bank.ID " & _
                          "INNER JOIN Panel ON Panel.ID = ECU.Panel_ID " & _
                          "WHERE Bank.Site_ID = @ID AND Bank.Deleted = 0 AND ECU.Deleted = 0 " & _
                          "ORDER BY Bank.Name, Panel.Name"
                    Using command = Common.GetNewCommand(sql, conn, 90)
                        command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                        Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                            da.Fill(ds, "BankECUs")
                        End Using
                    End Using
                End If
                ' A floor linked to two banks appears twice, once under each BankID. A bank with
                ' no floors, or a floor with no matching time zone, adds no rows.
                sql = "SELECT Bank.ID AS BankID, " & _
                      "Bank.Name AS BankName, " & _
                      "[Floor].*, " & _
                      "[TimeZone].Name AS TimeZoneName " & _
                      "FROM Bank " & _
                      "INNER JOIN BankFLoors ON BankFLoors.Bank_ID = Bank.ID " & _
                      "INNER JOIN [Floor] ON [Floor].ID = BankFloors.Floor_ID " & _
                      "INNER JOIN [TimeZone] ON [TimeZone].ID = [Floor].TimeZone_ID " & _
                      "WHERE Bank.Site_ID = @ID AND Bank.Deleted = 0 " & _
                      "ORDER BY Bank.Name, [Floor].Number"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "BankFloors")
                    End Using
                End Using
            End If

            'Schedules(TimeZones) 
            '-----------------------------------------------------------------------------------------------------------------------------------------
            If schedulesSelected Then
                ' Time zones reach the site through SiteTimeZones, and each schedule row of a time
                ' zone becomes its own row. For example, a time zone with three schedule rows
                ' appears three times with the same TimeZoneID, while one with no schedule rows
                ' does not appear. Rows are grouped by time zone type, then ordered by the
                ' TimeZoneName alias.
                sql = "SELECT [TimeZone].Name AS TimeZoneName, [TimeZone].ID AS TimeZoneID, Schedule.*, [TimeZone].Type " & _
                      "FROM [TimeZone] " & _
                      "INNER JOIN Schedule ON Schedule.TimeZone_ID = [TimeZone].ID " & _
                      "INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " & _
                      "INNER JOIN [Site] ON [Site].ID = SiteTimeZones.Site_ID " & _
                      "WHERE [Site].ID = @ID " & _
                      "ORDER BY [TimeZone].Type, TimeZoneName"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "Schedules")
                    End Using
                End Using
            End If

            'Groups
            '-----------------------------------------------------------------------------------------------------------------------------------------
            If groupsSelected Then
                ' SELECT * returns the SiteGroups columns alongside the Group columns. Only groups
                ' with Active = 1 are included.
                sql = "SELECT * FROM [Group] " & _
                      "INNER JOIN SiteGroups ON SiteGroups.Group_ID = [Group].ID " & _
                      "WHERE SiteGroups.Site_ID = @ID AND [Group].Active = 1 " & _
                      "ORDER BY [Group].Name"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "Groups")
                    End Using
                End Using
            End If

            '-----------------------------------------------------------------------------------------------------------------------------------------
            If doorGALsSelected Or elevatorGALsSelected Then
                ' GALGroups is the parent table for every access-level table below. Each child row
                ' carries GroupID, which matches this table's GroupID.
                sql = "SELECT [Group].ID AS GroupID, [Group].Name, [Group].Number, [Group].IsEPlex " & _
                      "FROM [Group] " & _
                      "INNER JOIN SiteGroups ON SiteGroups.Group_ID = [Group].ID " & _
                      "WHERE SiteGroups.Site_ID = @ID AND [Group].Active = 1 " & _
                      "ORDER BY [Group].Name"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "GALGroups")
                    End Using
                End Using

                If doorGALsSelected Then
                    ' The TOP 1 subquery returns a single door name even when a reader is linked
                    ' to several doors, so there stays one row per access-level row, and SQL
                    ' Server raises no error for a multi-row subquery. The LEFT JOINs keep
                    ' access-level rows whose reader, panel or time zone is missing, with nulls.
                    ' In SQL Server's ascending sort those null panel names come first.
                    sql = "SELECT DGAL.Group_ID AS GroupID, Reader.Number, Reader.Direction, " &
                          "Panel.Name AS PanelName, TimeZone.Name AS TimeZoneName, DGAL.TimeZone_ID, " &
                          "(SELECT TOP 1 Door.Name " &
                          "FROM Door " &
                          "INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID " &
                          "INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID " &
                          "WHERE Reader.ID = DGAL.Reader_ID) AS DoorName " &
                          "FROM DoorGroupAccessLevel DGAL " &
                          "LEFT JOIN Reader ON Reader.ID = DGAL.Reader_ID " &
                          "LEFT JOIN Panel ON Panel.ID =  Reader.Panel_ID " &
                          "LEFT JOIN TimeZone ON TimeZone.ID = DGAL.TimeZone_ID " &
                          "WHERE DGAL.Site_ID = @ID " &
                          "ORDER BY Panel.Name, Reader.Number"
                    Using command = Common.GetNewCommand(sql, conn, 90)
                        command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                        Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                            da.Fill(ds, "GALReaders")
                        End Using
                    End Using

                    ' The EPlex access levels are loaded together with the reader access levels,
                    ' only when door GALs are selected. A missing EPlex door or door group leaves
                    ' Name and DG_Name null rather than dropping the row.
                    sql = "SELECT EPGAL.Group_ID AS GroupID, EPlexDoor.Name, DoorGroup.Name AS DG_Name, " _
                        & "TimeZone.Name AS TimeZoneName, EPGAL.TimeZone_ID " _
                        & "FROM EPlexGroupAccessLevel EPGAL " _
                        & "LEFT JOIN EPlexDoor ON EPlexDoor.ID = EPGAL.EPlexDoor_ID " _
                        & "LEFT JOIN DoorGroup ON DoorGroup.ID =  EPlexDoor.DoorGroup_ID " _
                        & "LEFT JOIN TimeZone ON TimeZone.ID = EPGAL.TimeZone_ID " _
                        & "WHERE EPGAL.Site_ID = @ID " _
                        & "ORDER BY DoorGroup.Name, EPlexDoor.Name"
                    Using command = Common.GetNewCommand(sql, conn, 90)
                        command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                        Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                            da.Fill(ds, "GALEPlex")
                        End Using
                    End Using
                End If

                If elevatorGALsSelected Then
                    ' Floors are joined to banks through BankFloors with LEFT JOINs. A floor in
                    ' two banks gives two rows, and a floor in no bank keeps its row with BankName
                    ' null.
                    sql = "SELECT EGAL.Group_ID AS GroupID, [Floor].Number, [Floor].Name, TimeZone.Name AS TimeZoneName, " &
                          "EGAL.TimeZone_ID, Bank.Name AS BankName " &
                          "FROM ElevatorGroupAccessLevel EGAL " &
                          "LEFT JOIN [Floor] ON [Floor].ID = EGAL.Floor_ID " &
                          "LEFT JOIN BankFloors ON BankFloors.Floor_ID = [Floor].ID " &
                          "LEFT JOIN Bank ON Bank.ID = BankFloors.Bank_ID " &
                          "LEFT JOIN TimeZone ON TimeZone.ID = EGAL.TimeZone_ID " &
                          "WHERE EGAL.Site_ID = @ID " &
                          "ORDER BY Bank.Name, [Floor].Number"
                    Using command = Common.GetNewCommand(sql, conn, 90)
                        command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                        Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                            da.Fill(ds, "GALFloors")
                        End Using
                    End Using
                End If
            End If

            'Present3 Readers
            '-----------------------------------------------------------------------------------------------------------------------------------------
            If present3Selected Then
                ' The inner joins keep only readers that have a Present3 record and are linked to
                ' a door. A reader on two doors appears twice. The three tables that follow are
                ' keyed by ReaderID to match this one.
                sql = "SELECT Reader.ID AS ReaderID, " & _
                      "Reader.Number, " & _
                      "Reader.Direction, " & _
                      "Door.Name AS DoorName, " & _
                      "Panel.Name AS PanelName, " & _
                      "Present3.Mode " & _
                      "FROM Reader " & _
                      "INNER JOIN DoorReaders ON DoorReaders.Reader_ID = Reader.ID " & _
                      "INNER JOIN Door ON Door.ID = DoorReaders.Door_ID " & _
                      "INNER JOIN Panel ON Panel.ID = Reader.Panel_ID " & _
                      "INNER JOIN Present3 ON Present3.ID = Reader.Present3_ID " & _
                      "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
                      "ORDER BY Panel.Name, Reader.Number"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "P3Readers")
                    End Using
                End Using

                ' Groups are joined through the reader's Present3_ID, so readers sharing one
                ' Present3 record each list the same groups. This query does not require a door
                ' link, so it can return ReaderIDs that are absent from P3Readers.
                sql = "SELECT Reader.ID as ReaderID, " & _
                "[Group].Number, [Group].Name, Present3Groups.Type " & _
                "FROM Reader " & _
                "INNER JOIN Panel ON Panel.ID = Reader.Panel_ID " & _
                "INNER JOIN Present3Groups ON Present3Groups.Present3_ID = Reader.Present3_ID " & _
                "INNER JOIN [Group] ON [Group].ID = Present3Groups.Group_ID " & _
                "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0 " & _
                "ORDER BY Present3Groups.Type, [Group].Number"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "P3Groups")
                    End Using
                End Using

                ' This query has no ORDER BY, so its rows arrive in whatever order the server
                ' returns them.
                sql = "SELECT Reader.ID as ReaderID, " & _
                "[TimeZone].Name AS TimeZoneName " & _
                "FROM Reader " & _
                "INNER JOIN Panel ON Panel.ID = Reader.Panel_ID " & _
                "INNER JOIN Present3TimeZones ON Present3TimeZones.Present3_ID = Reader.Present3_ID " & _
                "INNER JOIN [TimeZone] ON [TimeZone].ID = Present3TimeZones.TimeZone_ID " & _
                "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "P3TimeZones")
                    End Using
                End Using

                ' The intrusion panel is joined as the outer-join alias p, so IntrusionPanelName
                ' is null when the partition link names no panel.
                sql = "SELECT Reader.ID as ReaderID, " & _
                "IntrusionPartition.Name AS PartitionName, p.Name AS IntrusionPanelName " & _
                "FROM Reader " & _
                "INNER JOIN Panel ON Panel.ID = Reader.Panel_ID " & _
                "INNER JOIN Present3IntrusionPartitions ON Present3IntrusionPartitions.Present3_ID = Reader.Present3_ID " & _
                "INNER JOIN IntrusionPartition ON IntrusionPartition.ID = Present3IntrusionPartitions.IntrusionPartition_ID " & _
                "LEFT OUTER JOIN Panel p ON p.ID = Present3IntrusionPartitions.IntrusionPanel_ID " & _
                "WHERE Panel.Site_ID = @ID AND Panel.Deleted = 0"
                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "P3Partitions")
                    End Using
                End Using
            End If

            If holidaysSelected Then
                ' HolidayType is read from the site link row, so the same holiday can have a
                ' different type at each site. Deleted holidays are omitted, and the rest are
                ' ordered by date, earliest first.
                sql = "SELECT SiteHolidays.HolidayType, Holiday.* FROM SiteHolidays " _
                    & "INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID " _
                    & "WHERE SiteHolidays.Site_ID = @ID AND Holiday.Deleted = 0 " _
                    & "ORDER BY Holiday.HolidayDate ASC"

                Using command = Common.GetNewCommand(sql, conn, 90)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, siteID))
                    Using da = Common.GetNewDataAdapter(command, ReportTimeout)
                        da.Fill(ds, "Holidays")
                    End Using
                End Using
            End If

        End Using 'connection

        ' The DataSet holds the Site table plus one table for each query whose flag was set. A
        ' section that was not selected has no table at all, while a selected section with no
        ' matches has an empty one.
        Return ds

    End Function

#End Region


End Class
End Namespace
